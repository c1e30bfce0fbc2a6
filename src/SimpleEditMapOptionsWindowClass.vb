''' <summary>
''' The options bar of the map editor screen (SimpleMapScreenClass, the whole width, 50 high): the
''' map dashboard (107) and the terrain replacements (112) in the panel below, and Editor, which
''' puts the simple editor's own bar (94) and dashboard (95) in their place. Codes as in
''' SimpleEditOptionsWindowClass; EditObj.SimpleEditWindow keeps the open tab.
''' </summary>
Public Class SimpleEditMapOptionsWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Sub-part ids from AddSubPart. Each View clears all parts and re-adds them, so these ids are
    ''' reassigned on every redraw.
    ''' </summary>
    Dim dashId As Integer
    Dim replId As Integer
    Dim editorId As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBackBitmap As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, tGame.ScreenWidth, 50, -1, -1, False, 0, True, "", True, tBackBitmap, bx, by)
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    Public Sub View()
        Dim g As Graphics

        RemoveAllSubParts()
        NewBackGroundAndClearAll(game.ScreenWidth, 50)
        g = Graphics.FromImage(OwnBitmap)
        DrawBlock(g, 0, 0, game.ScreenWidth, 50, 25, 25, 30, 255)
        drawLine(g, 0, 49, game.ScreenWidth, 49, 90, 90, 100, 255)
        DrawTextColouredBradatro(g, "Map Tools", game.BradatroFont3, 10, 14, Color.White, True)
        ' These glyphs are only drawn. No sub-part covers them, so a click there comes back from
        ' this window with its flag unset.
        DrawTextColouredBradatro(g, "_", game.BradatroFont3, game.ScreenWidth - 45, 2, Color.White)
        DrawTextColouredBradatro(g, "X", game.BradatroFont3, game.ScreenWidth - 21, 4, Color.White)
        ' The bitmap is cloned before the buttons are added, so BackBitmap holds the bare bar and
        ' the buttons paint over it.
        BackBitmap = OwnBitmap.Clone
        g.Dispose()
        ' A tab is highlighted when it matches the open tab. Editor always passes False, so it is
        ' never highlighted.
        dashId = AddSubPart(New TextButtonPartClass("Dashboard", 120, "", OwnBitmap, 140, 8, False, game.EditObj.SimpleEditWindow = 107, 34, 13, game.BradatroFont4), 140, 8, 120, 34, 1)
        replId = AddSubPart(New TextButtonPartClass("Replacements", 120, "Replace one terrain by another over the whole map.", OwnBitmap, 264, 8, False, game.EditObj.SimpleEditWindow = 112, 34, 13, game.BradatroFont4), 264, 8, 120, 34, 1)
        editorId = AddSubPart(New TextButtonPartClass("Editor", 120, "Back to the editor.", OwnBitmap, 404, 8, False, False, 34, 13, game.BradatroFont4), 404, 8, 120, 34, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer

        For i = 0 To SubPartCounter
            ' The comparisons are strict, so a click on a button's border misses it. For Dashboard
            ' at x 140, width 120, only x 141 to 259 hit.
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                Select Case SubPartID(i)
                    ' A tab click records its code and then swaps panels. For example,
                    ' Replacements stores 112, the panel and map slots are removed, (2, 112) adds
                    ' the new panel and (4, 94) redraws this bar so the highlight moves.
                    Case dashId, replId
                        If SubPartID(i) = dashId Then
                            game.EditObj.SimpleEditWindow = 107
                        Else
                            game.EditObj.SimpleEditWindow = 112
                        End If
                        wr.AddCommand(1, 4)
                        wr.AddCommand(1, 5)
                        wr.AddCommand(2, game.EditObj.SimpleEditWindow)
                        wr.AddCommand(4, 94)
                    Case editorId
                        ' SimpleEditWindow is set to 95 before (2, 94) builds the simple editor's
                        ' bar, so that bar opens with Dashboard highlighted. The (1, 13) command
                        ' removes this bar first.
                        game.EditObj.SimpleEditWindow = 95
                        wr.AddCommand(1, 4)
                        wr.AddCommand(1, 5)
                        wr.AddCommand(1, 13)
                        wr.AddCommand(2, 94)
                        wr.AddCommand(2, 95)
                End Select
                Return wr
            End If
        Next i
        ' A click that hits no part returns with the flag unset.
        Return wr
    End Function
End Class
