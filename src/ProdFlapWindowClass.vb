''' <summary>
''' The production overview of the classic play screen: with EditObj.ProdFlap set it takes the map
''' slot over the whole width (code 52). One row per producing location of the regime whose turn it
''' is, with what its slots make and the items expected this turn. A click on a row picks that
''' location for the production panel below (OrderLoc, refresh 25); Close gives the map and the side
''' panels back.
''' </summary>
Public Class ProdFlapWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' SubPart ids that AddSubPart returns in View. Each rebuild assigns new ones, and
    ''' HandleMouseClick matches SubPartID against them.
    ''' </summary>
    Dim listId As Integer
    Dim closeId As Integer
    Dim ListObj As ListClass
    ''' <summary>
    ''' The window size is kept from the constructor so that every View redraws the background at
    ''' the same width and height.
    ''' </summary>
    Dim w As Integer
    Dim h As Integer
    ''' <summary>
    ''' This is the LocObj index whose row is preselected. A value of -1, or a location that gets no
    ''' row, leaves no row selected.
    ''' </summary>
    Dim detailLoc As Integer

    ''' <summary>
    ''' The window is as wide as the screen and tMinHeight shorter. tList1 is the location shown
    ''' chosen (-1 for OrderLoc); tList2 and tList3 are accepted for the callers' argument list.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tMinHeight As Integer, ByRef tBackBitmap As Bitmap, ByVal bx As Integer, ByVal by As Integer, ByVal tList1 As Integer, ByVal tList2 As Integer, ByVal tList3 As Integer)
        MyBase.New(tGame, tGame.ScreenWidth, tGame.ScreenHeight - tMinHeight, -1, -1, False, 0, True, "", True, tBackBitmap, bx, by)
        w = tGame.ScreenWidth
        h = tGame.ScreenHeight - tMinHeight
        detailLoc = tList1
        If detailLoc = -1 Then detailLoc = game.EditObj.OrderLoc
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        ' OrderLoc is set by the production panel's location list and by this window's own list,
        ' so the highlighted row follows the panel's choice.
        detailLoc = game.EditObj.OrderLoc
        View()
    End Sub

    ''' <summary>
    ''' Rebuilds the window from scratch. RemoveAllSubParts drops the old list and button, so listId
    ''' and closeId are new after every call.
    ''' </summary>
    Public Sub View()
        Dim g As Graphics
        Dim i As Integer
        Dim j As Integer
        Dim sel As Integer
        Dim rows As Integer
        Dim s As String
        Dim est As String

        RemoveAllSubParts()
        NewBackGroundAndClearAll(w, h)
        g = Graphics.FromImage(OwnBitmap)
        DrawBlock(g, 0, 0, w, h, 15, 15, 20, 245)
        DrawRectangle(g, 0, 0, w - 1, h - 1, 90, 90, 100, 255, 1)
        DrawTextColouredBradatro(g, "Production Overview", game.BradatroFont2, 20, 10, Color.White, True)
        DrawTextColouredBradatro(g, "Location", game.BradatroFont4, 20, 46, Color.LightGray)
        DrawTextColouredBradatro(g, "Producing", game.BradatroFont4, w - 820, 46, Color.LightGray)
        DrawTextColouredBradatro(g, "Items this turn", game.BradatroFont4, w - 420, 46, Color.LightGray)
        ' The clone is taken after the frame and headings are drawn but before any subpart is
        ' added, so BackBitmap holds neither the list nor the button.
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        ListObj = New ListClass
        sel = -1
        ' LocCounter is the highest index, so the loop includes it. A row needs a location type
        ' with MaxProd above 0 and a hex that belongs to the regime whose turn it is.
        For i = 0 To game.Data.LocCounter
            If game.Data.LocTypeObj(game.Data.LocObj(i).Type).MaxProd > 0 Then
                If game.Data.MapObj(game.Data.LocObj(i).Map).HexObj(game.Data.LocObj(i).X, game.Data.LocObj(i).Y).Regime = game.Data.Turn Then
                    s = ""
                    est = ""
                    ' Slots 0 to 3 hold an item type index, or -1 when empty. s and est get their
                    ' separators together, so the nth entry of each column belongs to the same
                    ' slot. For example, slots 0 and 2 filled give "A 60%, B 40%" and "3, 2".
                    For j = 0 To 3
                        If game.Data.LocObj(i).Production(j) > -1 Then
                            If s.Length > 0 Then
                                s = s & ", "
                                est = est & ", "
                            End If
                            s = s & game.Data.ItemTypeObj(game.Data.LocObj(i).Production(j)).Name & " " & Trim(Str(game.Data.LocObj(i).ProdPercent(j))) & "%"
                            ' Int drops the fraction, so an estimate of 2.7 shows as 2.
                            est = est & Trim(Str(Int(game.HandyFunctionsObj.GetEstimatedProduction(j, i))))
                        End If
                    Next j
                    ' A location with all four slots empty still gets a row, with an empty items
                    ' column.
                    If s.Length = 0 Then s = "nothing"
                    ' The row data is the LocObj index i. HandleMouseClick uses the value Click
                    ' returns as that index.
                    ListObj.add(game.Data.LocObj(i).Name & " (" & game.Data.LocTypeObj(game.Data.LocObj(i).Type).Name & ")", i, s, est)
                    ' sel takes ListCount right after this row is added, which marks the row just
                    ' added.
                    If i = detailLoc Then sel = ListObj.ListCount
                End If
            End If
        Next i
        ' This counts rows of 16 pixels below the list's 66-pixel top. For h = 600: Int(480 / 16)
        ' = 30, minus 1 gives 29 rows, and the list area is (29 + 1) * 16 = 480 high. A very short
        ' window still gets 1 row.
        rows = Int((h - 120) / 16) - 1
        If rows < 1 Then rows = 1
        listId = AddSubPart(New ListSubPartClass(ListObj, rows, w - 40, sel, game, False, "", True, True, 0, True, 400, False, OwnBitmap, 20, 66), 20, 66, w - 40, (rows + 1) * 16)
        closeId = AddSubPart(New TextButtonPartClass("Close Overview", 160, "Back to the map.", OwnBitmap, w - 180, 8, False, False, 30, 13, game.BradatroFont4), w - 180, 8, 160, 30, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim nr As Integer

        ' The comparisons are strict, so a click on a subpart's border pixel misses it. The first
        ' subpart that contains the point handles the click.
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                Select Case SubPartID(i)
                    Case listId
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        If nr > -1 Then
                            detailLoc = nr
                            ' The map selection moves to the location too. Command 4, 25 makes the
                            ' panel run DoRefresh, which reads the new OrderLoc.
                            game.EditObj.OrderLoc = nr
                            game.SelectX = game.Data.LocObj(nr).X
                            game.SelectY = game.Data.LocObj(nr).Y
                            wr.AddCommand(4, 25)
                        End If
                        Return wr
                    Case closeId
                        ' ProdFlap goes false first. The next five commands match those the
                        ' panel's Close sends when ProdFlap is set, and the last one refreshes the
                        ' panel.
                        game.EditObj.ProdFlap = False
                        wr.AddCommand(1, 3)
                        wr.AddCommand(2, 12)
                        wr.AddCommand(2, 18)
                        wr.AddCommand(1, 66)
                        wr.AddCommand(2, 66)
                        wr.AddCommand(4, 25)
                        Return wr
                End Select
                ' A hit on a subpart that is neither the list nor Close still returns with the
                ' flag set.
                Return wr
            End If
        Next i
        ' A click outside every subpart returns without SetFlag being called.
        Return wr
    End Function
End Class
