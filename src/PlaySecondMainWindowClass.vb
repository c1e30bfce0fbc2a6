''' <summary>
''' The left-hand column of the classic play screen in Layout 1 (220 wide, beside the map): the
''' units in the selected hex, to pick one, and the troops of the selected unit. PlayScreenClass
''' refreshes it together with the right-hand column (code 18).
''' </summary>
Public Class PlaySecondMainWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' HandleMouseClick compares SubPartID against these ids to tell which list was clicked. View
    ''' reassigns them on every run, because it removes all sub-parts first.
    ''' </summary>
    Dim unitListId As Integer
    Dim UnitListObj As ListClass
    Dim sfListId As Integer
    Dim SFListObj As ListClass
    ''' <summary>
    ''' The panel size, kept equal to the size passed to the base constructor: 220 wide and
    ''' ScreenHeight - 305 high.
    ''' </summary>
    Dim w As Integer
    Dim h As Integer

    ''' <summary>
    ''' tMode is accepted for the callers' argument list (they all pass 0).
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByVal tMode As Integer)
        MyBase.New(tGame, 220, tGame.ScreenHeight - 305)
        w = 220
        h = tGame.ScreenHeight - 305
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    Public Sub View()
        Dim g As Graphics
        Dim i As Integer
        Dim unr As Integer
        Dim sfnr As Integer
        Dim sel As Integer
        Dim rows As Integer
        Dim rows2 As Integer
        Dim s As String

        ' Every refresh rebuilds the panel from scratch, so the stored list ids always belong to
        ' the parts added in this run.
        RemoveAllSubParts()
        NewBackGroundAndClearAll(w, h)
        g = Graphics.FromImage(OwnBitmap)
        DrawBlock(g, 0, 0, w, h, 20, 20, 25, 255)
        DrawRectangle(g, 0, 0, w - 1, h - 1, 90, 90, 100, 255, 1)
        DrawTextColouredBradatro(g, "Units in hex", game.BradatroFont4, 10, 6, Color.LightGray)
        ' The background copy holds only the frame and the first heading. The troops heading
        ' further down is drawn onto OwnBitmap after this copy is taken.
        BackBitmap = OwnBitmap.Clone

        UnitListObj = New ListClass
        ' sel stays -1, meaning no highlighted row, unless the selected unit is among the listed
        ' units.
        sel = -1
        ' Without a selected hex the unit list stays empty. UnitCounter is the last index, so
        ' UnitCounter + 1 units are checked.
        If game.SelectX > -1 And game.SelectY > -1 Then
            For i = 0 To game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitCounter
                unr = game.Data.MapObj(game.EditObj.MapSelected).HexObj(game.SelectX, game.SelectY).UnitList(i)
                ' Own units are always listed, and others only when CanWeSeeUnit returns above 0.
                ' The troops list below needs above 1, so a unit can be listed here while its
                ' troops stay hidden.
                If game.Data.UnitObj(unr).Regime = game.Data.Turn Or game.HandyFunctionsObj.CanWeSeeUnit(unr, game.Data.Turn) > 0 Then
                    s = ""
                    ' A unit with regime -1 gets an empty regime text.
                    If game.Data.UnitObj(unr).Regime > -1 Then s = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).Name
                    UnitListObj.add(game.Data.UnitObj(unr).Name, unr, s)
                    ' sel takes ListCount right after this unit's row was added, which marks that
                    ' row for the list part.
                    If unr = game.EditObj.UnitSelected Then sel = UnitListObj.ListCount
                End If
            Next i
        End If
        ' The unit list gets about half the height in 16-pixel rows. For example, screen height
        ' 1000 gives h = 695, so (347.5 - 30) / 16 = 19.84, Int gives 19 rows, and the part is (19
        ' + 1) * 16 = 320 high.
        rows = Int((h / 2 - 30) / 16)
        If rows < 1 Then rows = 1
        unitListId = AddSubPart(New ListSubPartClass(UnitListObj, rows, 200, sel, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 10, 26), 10, 26, 200, (rows + 1) * 16)

        ' The troops of the selected unit, when it is the own regime's or spotted.
        SFListObj = New ListClass
        unr = game.EditObj.UnitSelected
        ' Skips the troops when no unit is selected (-1) or the index lies past UnitCounter.
        If unr > -1 And unr <= game.Data.UnitCounter Then
            If game.Data.UnitObj(unr).Regime = game.Data.Turn Or game.HandyFunctionsObj.CanWeSeeUnit(unr, game.Data.Turn) > 1 Then
                For i = 0 To game.Data.UnitObj(unr).SFCount
                    sfnr = game.Data.UnitObj(unr).SFList(i)
                    SFListObj.add(game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Name, sfnr, Trim(Str(game.Data.SFObj(sfnr).Qty)))
                Next i
            End If
        End If
        ' The troops list takes what remains below the unit list, less 70 pixels for headings and
        ' margins. With h = 695 and 19 rows, (695 - 320 - 70) / 16 = 19.06, which gives 19 rows.
        rows2 = Int((h - (rows + 1) * 16 - 70) / 16)
        If rows2 < 1 Then rows2 = 1
        DrawTextColouredBradatro(g, "Troops of selected unit", game.BradatroFont4, 10, 36 + (rows + 1) * 16, Color.LightGray)
        sfListId = AddSubPart(New ListSubPartClass(SFListObj, rows2, 200, -1, game, False, "", True, False, 0, False, 40, False, OwnBitmap, 10, 56 + (rows + 1) * 16), 10, 56 + (rows + 1) * 16, 200, (rows2 + 1) * 16)
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim nr As Integer

        ' The hit test uses strict comparisons, so a click exactly on a part's edge reaches no
        ' part. The first part containing the point handles the click.
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                Select Case SubPartID(i)
                    Case unitListId
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        wr.SetFlag(True)
                        ' When a row was picked, the unit becomes selected and command 4 goes back
                        ' with codes 18, 20, 44 and 12. Only then does anything outside this panel
                        ' change.
                        If nr > -1 Then
                            game.EditObj.UnitSelected = nr
                            wr.AddCommand(4, 18)
                            wr.AddCommand(4, 20)
                            wr.AddCommand(4, 44)
                            wr.AddCommand(4, 12)
                        End If
                        Return wr
                    ' A click in the troops list only updates that list part. It changes no
                    ' selection and returns no commands.
                    Case sfListId
                        SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        wr.SetFlag(True)
                        Return wr
                End Select
            End If
        Next i
        Return wr
    End Function
End Class
