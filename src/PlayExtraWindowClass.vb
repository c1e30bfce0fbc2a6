''' <summary>
''' The default bottom panel of the classic play screen (the whole width, 210 high): the selected
''' unit (its HQ, officer, readiness, morale, experience, supply and troops) on the left and the
''' selected hex with its location and production on the right. It gives no orders; the order bar
''' swaps other bottom panels in its place and they return to this one (add 20) when closed.
''' </summary>
Public Class PlayExtraWindowClass
    Inherits WindowClass

    Dim sfListId As Integer
    Dim SFListObj As ListClass
    Dim w As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBackBitmap As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, tGame.ScreenWidth, 210, -1, -1, False, 0, True, "", True, tBackBitmap, bx, by)
        w = tGame.ScreenWidth
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    Public Sub View()
        Dim g As Graphics
        Dim unr As Integer
        Dim his As Integer
        Dim i As Integer
        Dim sfnr As Integer
        Dim x As Integer
        Dim y As Integer
        Dim map As Integer
        Dim loc As Integer
        Dim reg As Integer
        Dim s As String
        Dim seen As Integer

        RemoveAllSubParts()
        NewBackGroundAndClearAll(w, 210)
        g = Graphics.FromImage(OwnBitmap)
        ' The panel's background is filled first, then a border line along the top edge. A
        ' vertical divider at x 620 separates the unit side from the hex side, whose text starts
        ' at x 630.
        DrawBlock(g, 0, 0, w, 210, 15, 15, 20, 235)
        drawLine(g, 0, 0, w, 0, 90, 90, 100, 255)
        drawLine(g, 620, 10, 620, 200, 90, 90, 100, 255)

        ' The selected unit.
        unr = game.EditObj.UnitSelected
        ' seen stays 0 unless unr is a valid unit index (0 to UnitCounter). When it is,
        ' CanWeSeeUnit grades the detail: above 0 shows the name, HQ mark and regime, and above 1
        ' adds the HQ, officer, averages and troops.
        seen = 0
        If unr > -1 And unr <= game.Data.UnitCounter Then seen = game.HandyFunctionsObj.CanWeSeeUnit(unr, game.Data.Turn)
        ' A new list is made on every View, so it stays empty whenever no troops are shown. The
        ' ListCount check near the end relies on this.
        SFListObj = New ListClass
        If seen > 0 Then
            s = game.Data.UnitObj(unr).Name
            If game.Data.UnitObj(unr).IsHQ Then s = s & " (HQ)"
            DrawTextColouredBradatro(g, s, game.BradatroFont2, 10, 8, Color.White, True)
            ' y moves down 18 pixels per line, so a line that is skipped leaves no gap.
            y = 40
            If game.Data.UnitObj(unr).Regime > -1 Then
                DrawTextColouredBradatro(g, "Regime: " & game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).Name, game.BradatroFont4, 10, y, Color.LightGray)
                y = y + 18
            End If
            If seen > 1 Then
                If game.Data.UnitObj(unr).HQ > -1 Then
                    DrawTextColouredBradatro(g, "HQ: " & game.Data.UnitObj(game.Data.UnitObj(unr).HQ).Name, game.BradatroFont4, 10, y, Color.LightGray)
                    y = y + 18
                End If
                his = game.Data.UnitObj(unr).Historical
                If his > -1 And his <= game.Data.HistoricalUnitCounter Then
                    If Not IsNothing(game.Data.HistoricalUnitObj(his).CommanderName) Then
                        If game.Data.HistoricalUnitObj(his).CommanderName.Length > 0 Then
                            DrawTextColouredBradatro(g, "Officer: " & game.Data.HistoricalUnitObj(his).CommanderName, game.BradatroFont4, 10, y, Color.LightGray)
                            y = y + 18
                        End If
                    End If
                End If
                ' Each row holds two values: the left one at x 10 and the right one at x 160.
                DrawTextColouredBradatro(g, "Readiness: " & Trim(Str(game.HandyFunctionsObj.GetAverageRdn(unr))) & "%", game.BradatroFont4, 10, y, Color.White)
                DrawTextColouredBradatro(g, "Morale: " & Trim(Str(game.HandyFunctionsObj.GetAverageMor(unr))) & "%", game.BradatroFont4, 160, y, Color.White)
                y = y + 18
                DrawTextColouredBradatro(g, "Experience: " & Trim(Str(game.HandyFunctionsObj.GetAverageXp(unr))), game.BradatroFont4, 10, y, Color.White)
                DrawTextColouredBradatro(g, "Entrench: " & Trim(Str(game.HandyFunctionsObj.GetAverageEntrench(unr))), game.BradatroFont4, 160, y, Color.White)
                y = y + 18
                ' AP and supply are shown only for a unit of the regime whose turn it is.
                If game.Data.UnitObj(unr).Regime = game.Data.Turn Then
                    DrawTextColouredBradatro(g, "AP: " & Trim(Str(game.HandyFunctionsObj.GetLowestAp(unr))), game.BradatroFont4, 10, y, Color.White)
                    DrawTextColouredBradatro(g, "Supply: " & Trim(Str(game.Data.UnitObj(unr).Supply)), game.BradatroFont4, 160, y, Color.White)
                    y = y + 18
                End If
                ' The loop runs up to SFCount inclusive, so an SFCount of -1 adds no rows.
                For i = 0 To game.Data.UnitObj(unr).SFCount
                    sfnr = game.Data.UnitObj(unr).SFList(i)
                    ' Each row carries the troop type name, then the unit's entry number as its
                    ' data, then the quantity and the readiness with a percent sign.
                    SFListObj.add(game.Data.SFTypeObj(game.Data.SFObj(sfnr).Type).Name, sfnr, Trim(Str(game.Data.SFObj(sfnr).Qty)), Trim(Str(game.Data.SFObj(sfnr).Rdn)) & "%")
                Next i
            End If
        Else
            DrawTextColouredBradatro(g, "No unit selected", game.BradatroFont2, 10, 8, Color.Gray, True)
        End If

        ' The selected hex.
        x = game.SelectX
        ' A hex counts as selected only when both coordinates are above -1. Otherwise the
        ' right-hand side stays blank.
        y = game.SelectY
        map = game.EditObj.MapSelected
        If x > -1 And y > -1 Then
            DrawTextColouredBradatro(g, game.HandyFunctionsObj.GetHexName(x, y, map, True), game.BradatroFont2, 630, 8, Color.White, True)
            DrawTextColouredBradatro(g, game.Data.LandscapeTypeObj(game.Data.MapObj(map).HexObj(x, y).LandscapeType).Name, game.BradatroFont4, 630, 40, Color.LightGray)
            reg = game.Data.MapObj(map).HexObj(x, y).Regime
            ' The owner line is drawn only for a hex that has a regime (above -1).
            If reg > -1 Then DrawTextColouredBradatro(g, "Owner: " & game.Data.RegimeObj(reg).Name, game.BradatroFont4, 630, 58, Color.LightGray)
            loc = game.Data.MapObj(map).HexObj(x, y).Location
            If loc > -1 Then
                DrawTextColouredBradatro(g, game.Data.LocObj(loc).Name & " (" & game.Data.LocTypeObj(game.Data.LocObj(loc).Type).Name & ")", game.BradatroFont4, 630, 80, Color.White)
                ' This shows the location's current structural points over the maximum of its
                ' location type.
                DrawTextColouredBradatro(g, "Structure: " & Trim(Str(game.Data.LocObj(loc).StructuralPts)) & " / " & Trim(Str(game.Data.LocTypeObj(game.Data.LocObj(loc).Type).StructuralPts)), game.BradatroFont4, 630, 98, Color.White)
                ' Production is listed only when the hex belongs to the regime whose turn it is.
                ' Each of the four slots keeps its own row at 120 + i * 18, so slot 2 lands at y
                ' 156 even when slots 0 and 1 are empty (-1).
                If reg = game.Data.Turn Then
                    For i = 0 To 3
                        If game.Data.LocObj(loc).Production(i) > -1 Then
                            s = "Producing: " & game.Data.ItemTypeObj(game.Data.LocObj(loc).Production(i)).Name & " " & Trim(Str(game.Data.LocObj(loc).ProdPercent(i))) & "%"
                            DrawTextColouredBradatro(g, s, game.BradatroFont4, 630, 120 + i * 18, Color.White)
                        End If
                    Next i
                End If
            End If
        End If
        ' The copy is taken from the finished drawing before the troops list is added, so it holds
        ' the panel without the list.
        BackBitmap = OwnBitmap.Clone
        ' ListCount is the index of the last row, so -1 means the list is empty and no sub-part is
        ' added.
        If SFListObj.ListCount > -1 Then
            ' The troops list shows 9 rows, is 290 wide and sits at x 320, y 8. Its hit box is 11
            ' * 16 = 176 pixels high.
            sfListId = AddSubPart(New ListSubPartClass(SFListObj, 9, 290, -1, game, False, "Troops", True, False, 0, True, 50, False, OwnBitmap, 320, 8), 320, 8, 290, 11 * 16)
        Else
            ' A value of 0 marks that no troops list is shown.
            sfListId = 0
        End If
        g.Dispose()
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        ' Hit tests use strict inequalities, so a click exactly on a sub-part's edge misses it.
        ' The click is passed to the list in the list's own coordinates.
        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                If SubPartID(i) = sfListId Then
                    SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                    SubPartFlag(i) = True
                    ' The row the list returns is not used, because this panel gives no orders.
                    ' The flag only asks for a repaint.
                    wr.SetFlag(True)
                End If
            End If
        Next i
        ' A click outside the list returns an unflagged result.
        Return wr
    End Function
End Class
