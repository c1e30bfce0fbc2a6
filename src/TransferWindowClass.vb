''' <summary>
''' The transfer panel of the classic play screen (1024 by 200 in the bottom slot, code 30). The order
''' bar starts OrderType 9 with the selected unit as OrderUnit; a click on another own unit on the
''' map makes it OrderTarget and refreshes this panel (30). The troops of the source are listed; a
''' chosen quantity of the chosen troops goes to the target through ProcessingObj.DoTransfer, by the
''' theater of the troop type. Losses on the way are reported from EditObj.TransferLostQty.
''' </summary>
Public Class TransferWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' The panel keeps its own state only in detailSF and qty and reads the source and target from
    ''' game.EditObj.OrderUnit and OrderTarget. View rebuilds everything on each call: it redraws
    ''' the static text, refills both lists and creates every button again. HandleMouseClick changes
    ''' that state and then calls View again, so a redraw is the only way a change appears. View
    ''' also corrects stale state, dropping a troop that is no longer in the source and clamping
    ''' qty.
    ''' </summary>
    Dim sourceListId As Integer
    Dim targetListId As Integer
    Dim lessId As Integer
    Dim moreId As Integer
    Dim allId As Integer
    Dim transferId As Integer
    Dim closeId As Integer
    Dim SourceListObj As ListClass
    Dim TargetListObj As ListClass
    ''' <summary>
    ''' Index of the chosen troop in game.Data.SFObj, or -1 when none is chosen.
    ''' </summary>
    Dim detailSF As Integer
    Dim qty As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBackBitmap As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, -1, -1, False, 0, True, "", True, tBackBitmap, bx, by)
        ' View reads detailSF and qty, so both must be set before it runs.
        detailSF = -1
        qty = 1
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    ''' <summary>
    ''' True while the chosen troops are still in the source unit.
    ''' </summary>
    Private Function SFInSource() As Boolean
        Dim i As Integer
        Dim unr As Integer
        unr = game.EditObj.OrderUnit
        ' Bounds are checked before UnitObj is indexed; no unit or no chosen troop counts as not
        ' in the source.
        If unr < 0 Or unr > game.Data.UnitCounter Or detailSF < 0 Then Return False
        For i = 0 To game.Data.UnitObj(unr).SFCount
            If game.Data.UnitObj(unr).SFList(i) = detailSF Then Return True
        Next i
        Return False
    End Function

    Private Sub FillList(ByVal unr As Integer, ByRef tList As ListClass)
        Dim i As Integer
        Dim sfnr As Integer
        ' A new list is made on every call, so an out-of-range unit such as -1 for a missing
        ' target gives an empty list instead of the previous rows.
        tList = New ListClass
        If unr < 0 Or unr > game.Data.UnitCounter Then Exit Sub
        For i = 0 To game.Data.UnitObj(unr).SFCount
            sfnr = game.Data.UnitObj(unr).SFList(i)
            ' Each row carries the troop index as its data, so a click on the list gives back the
            ' troop, not the row.
            tList.add(game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Name, sfnr, Trim(Str(game.Data.SFObj(sfnr).Qty)))
        Next i
    End Sub

    Public Sub View()
        Dim g As Graphics
        Dim i As Integer
        Dim sel As Integer
        Dim src As Integer
        Dim tar As Integer
        Dim ok As Boolean

        ' The subparts are recreated on every call, so their ids change, and HandleMouseClick
        ' compares them against the ids stored at the last View.
        RemoveAllSubParts()
        src = game.EditObj.OrderUnit
        tar = game.EditObj.OrderTarget
        If src > game.Data.UnitCounter Then src = -1
        If tar > game.Data.UnitCounter Then tar = -1
        If Not SFInSource() Then detailSF = -1
        ' qty is clamped into 1..Qty of the chosen troop; for example, with Qty 5, a qty of 7
        ' becomes 5, and a qty of 0 becomes 1. With no troop chosen, qty is only raised to 1.
        If detailSF > -1 Then
            If qty > game.Data.SFObj(detailSF).Qty Then qty = game.Data.SFObj(detailSF).Qty
        End If
        If qty < 1 Then qty = 1

        NewBackGroundAndClearAll(1024, 200)
        g = Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, g, 0, 0, 1024, 200)
        DrawTextColouredBradatro(g, "Transfer", game.BradatroFont3, 20, 10, Color.White, True)
        If src > -1 Then DrawTextColouredBradatro(g, "From " & game.Data.UnitObj(src).Name, game.BradatroFont4, 20, 38, Color.LightGray)
        If tar > -1 Then
            DrawTextColouredBradatro(g, "To " & game.Data.UnitObj(tar).Name, game.BradatroFont4, 330, 38, Color.LightGray)
        Else
            DrawTextColouredBradatro(g, "Click the unit to transfer to on the map.", game.BradatroFont4, 330, 38, Color.Orange)
        End If
        If detailSF > -1 Then
            DrawTextColouredBradatro(g, Trim(Str(qty)) & " x " & game.Data.SFTypeObj(game.Data.SFObj(detailSF).Type).Name, game.BradatroFont4, 640, 44, Color.White)
        End If
        If game.EditObj.TransferLostQty > 0 And game.EditObj.TransferLostType > -1 Then
            DrawTextColouredBradatro(g, "Lost on the way: " & Trim(Str(game.EditObj.TransferLostQty)) & " x " & game.Data.SFTypeObj(game.EditObj.TransferLostType).Name, game.BradatroFont4, 640, 150, Color.Orange)
        End If
        ' The copy is taken before any subpart exists, so it holds the frame and texts only.
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        FillList(src, SourceListObj)
        ' Finds the row of the chosen troop so the rebuilt source list still shows it selected.
        sel = -1
        For i = 0 To SourceListObj.ListCount
            If SourceListObj.ListData(i) = detailSF Then sel = i
        Next i
        FillList(tar, TargetListObj)
        ' Each part gets OwnBitmap and its own position, so it copies the panel drawn above as its
        ' background.
        sourceListId = AddSubPart(New ListSubPartClass(SourceListObj, 7, 290, sel, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 20, 58), 20, 58, 290, 128)
        targetListId = AddSubPart(New ListSubPartClass(TargetListObj, 7, 290, -1, game, False, "", True, False, 0, False, 50, False, OwnBitmap, 330, 58), 330, 58, 290, 128)

        ' The Transfer button is drawn inactive unless both units exist, differ, and a troop is
        ' chosen.
        ok = src > -1 And tar > -1 And detailSF > -1 And src <> tar
        lessId = AddSubPart(New TextButtonPartClass("-", 50, "One less.", OwnBitmap, 640, 70, detailSF = -1, False, 28, 13, game.BradatroFont4), 640, 70, 50, 28, 1)
        moreId = AddSubPart(New TextButtonPartClass("+", 50, "One more.", OwnBitmap, 700, 70, detailSF = -1, False, 28, 13, game.BradatroFont4), 700, 70, 50, 28, 1)
        allId = AddSubPart(New TextButtonPartClass("All", 50, "All of them.", OwnBitmap, 760, 70, detailSF = -1, False, 28, 13, game.BradatroFont4), 760, 70, 50, 28, 1)
        transferId = AddSubPart(New TextButtonPartClass("Transfer", 180, "Move the troops to the target unit.", OwnBitmap, 820, 60, Not ok, False, 30, 13, game.BradatroFont4), 820, 60, 180, 30, 1)
        closeId = AddSubPart(New TextButtonPartClass("Close", 180, "", OwnBitmap, 820, 150, False, False, 30, 13, game.BradatroFont4), 820, 150, 180, 30, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim nr As Integer
        Dim theater As Integer

        ' A hit needs the point strictly inside a part; the first part hit handles the click.
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                Select Case SubPartID(i)
                    Case sourceListId
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        ' A value of -1 or below leaves the choice unchanged; any other value
                        ' selects that troop and resets qty to 1.
                        If nr > -1 Then
                            detailSF = nr
                            qty = 1
                            View()
                        End If
                        Return wr
                    Case targetListId
                        SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        Return wr
                    Case lessId
                        ' qty may leave its range here; the View call that follows clamps it back.
                        qty = qty - 1
                        View()
                        Return wr
                    Case moreId
                        qty = qty + 1
                        View()
                        Return wr
                    Case allId
                        If detailSF > -1 Then qty = game.Data.SFObj(detailSF).Qty
                        View()
                        Return wr
                    Case transferId
                        ' This handler acts on the id whether the button is inactive or not, so
                        ' the conditions behind ok are checked again here.
                        If game.EditObj.OrderUnit < 0 Or game.EditObj.OrderTarget < 0 Or Not SFInSource() Then Return wr
                        If game.EditObj.OrderUnit = game.EditObj.OrderTarget Then Return wr
                        theater = game.Data.SFTypeObj(game.Data.SFObj(detailSF).Type).Theater
                        game.ProcessingObj.DoTransfer(game.EditObj.OrderUnit, game.EditObj.OrderTarget, theater, detailSF, qty)
                        ' The choice is cleared because the troops may no longer be in the source
                        ' after the transfer.
                        detailSF = -1
                        qty = 1
                        View()
                        wr.AddCommand(4, 12)
                        wr.AddCommand(4, 18)
                        wr.AddCommand(4, 44)
                        Return wr
                    Case closeId
                        ' Ends the transfer order and drops the target; OrderUnit is left as it
                        ' was.
                        game.EditObj.OrderType = 0
                        game.EditObj.OrderTarget = -1
                        wr.AddCommand(1, 5)
                        wr.AddCommand(2, 20)
                        wr.AddCommand(4, 44)
                        wr.AddCommand(4, 12)
                        Return wr
                End Select
                ' A hit on any part not matched above still returns with the flag set.
                Return wr
            End If
        Next i
        Return wr
    End Function
End Class
