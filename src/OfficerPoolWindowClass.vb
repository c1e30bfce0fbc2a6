''' <summary>
''' The officer panel of the classic play screen (1024 by 200 in the bottom slot, code 61). The order
''' bar or a map click in OrderType 45 makes an own HQ the OrderUnit. The panel shows its officer and
''' the regime's pool of named officers (HistoricalUnitObj with Pool set and TempRegime the regime);
''' Appoint swaps the chosen pool officer in through ProcessingObj.SwapOfficer, Recruit adds a new
''' officer to the pool through ProcessingObj.RecruitOfficer for RuleVar(345) political points.
''' </summary>
Public Class OfficerPoolWindowClass
    Inherits WindowClass

    ''' <summary>
    ''' Each id comes from AddSubPart and is matched against SubPartID in HandleMouseClick. View
    ''' clears all sub parts and adds them again, so every id is reassigned on each redraw.
    ''' </summary>
    Dim listId As Integer
    Dim appointId As Integer
    Dim recruitId As Integer
    Dim closeId As Integer
    Dim ListObj As ListClass
    ''' <summary>
    ''' The pool officer chosen in the list, as a HistoricalUnitObj index, or -1 for none. View sets
    ''' it back to -1 once IsPoolOfficer no longer accepts it, for example after another regime's
    ''' turn begins.
    ''' </summary>
    Dim detailHis As Integer

    Public Sub New(ByRef tGame As GameClass, ByRef tBackBitmap As Bitmap, ByVal bx As Integer, ByVal by As Integer)
        MyBase.New(tGame, 1024, 200, -1, -1, False, 0, True, "", True, tBackBitmap, bx, by)
        ' This must be set before View, because View reads it straight away.
        detailHis = -1
        View()
    End Sub

    Public Overrides Sub DoRefresh()
        View()
    End Sub

    ''' <summary>
    ''' The HQ whose officer is changed, -1 when the order unit is not an own HQ.
    ''' </summary>
    Private Function HQ() As Integer
        Dim unr As Integer
        unr = game.EditObj.OrderUnit
        ' Both bounds are checked before UnitObj is indexed, so a cleared OrderUnit of -1 gives no
        ' HQ instead of failing.
        If unr < 0 Or unr > game.Data.UnitCounter Then Return -1
        If Not game.Data.UnitObj(unr).IsHQ Or game.Data.UnitObj(unr).Regime <> game.Data.Turn Then Return -1
        Return unr
    End Function

    ''' <summary>
    ''' The political points SwapOfficer charges for putting pool officer his2 in place of his1.
    ''' </summary>
    Private Function SwapCost(ByVal his1 As Integer, ByVal his2 As Integer) As Integer
        Dim cost As Integer
        ' Round 0 costs nothing. Otherwise the base is RuleVar(904), plus the absolute value of a
        ' negative PP on the outgoing officer, plus a positive PP on the incoming one. Example:
        ' base 5, outgoing PP -3, incoming PP 4 gives 5 + 3 + 4 = 12. A positive outgoing PP or a
        ' negative incoming PP adds nothing.
        If game.Data.Round = 0 Then Return 0
        cost = game.Data.RuleVar(904)
        ' his1 is -1 when the HQ has no officer, and then only the incoming officer counts.
        If his1 > -1 Then
            If game.Data.HistoricalUnitObj(his1).PP < 0 Then cost = cost + Math.Abs(game.Data.HistoricalUnitObj(his1).PP)
        End If
        If game.Data.HistoricalUnitObj(his2).PP > 0 Then cost = cost + game.Data.HistoricalUnitObj(his2).PP
        Return cost
    End Function

    Private Function OfficerText(ByVal his As Integer) As String
        Return "Xp " & Trim(Str(game.Data.HistoricalUnitObj(his).Xp)) & ", combat " & Trim(Str(game.Data.HistoricalUnitObj(his).CombatMod)) & ", morale " & Trim(Str(game.Data.HistoricalUnitObj(his).MoraleMod)) & ", staff " & Trim(Str(game.Data.HistoricalUnitObj(his).StaffSize))
    End Function

    Private Function IsPoolOfficer(ByVal his As Integer) As Boolean
        If his < 0 Or his > game.Data.HistoricalUnitCounter Then Return False
        ' The index is range checked first, so both fields can be read safely here.
        If Not game.Data.HistoricalUnitObj(his).Pool Or game.Data.HistoricalUnitObj(his).TempRegime <> game.Data.Turn Then Return False
        ' Entries without a name are never listed. The Nothing test has to come before the Length
        ' read on the next line.
        If IsNothing(game.Data.HistoricalUnitObj(his).CommanderName) Then Return False
        Return game.Data.HistoricalUnitObj(his).CommanderName.Length >= 1
    End Function

    Public Sub View()
        Dim g As Graphics
        Dim i As Integer
        Dim sel As Integer
        Dim unr As Integer
        Dim cur As Integer
        Dim s As String
        Dim canAppoint As Boolean

        RemoveAllSubParts()
        ' A stale choice is dropped before anything reads it.
        If Not IsPoolOfficer(detailHis) Then detailHis = -1
        NewBackGroundAndClearAll(1024, 200)
        g = Graphics.FromImage(OwnBitmap)
        DrawMessFrame(OwnBitmap, g, 0, 0, 1024, 200)
        DrawTextColouredBradatro(g, "Officers", game.BradatroFont3, 20, 10, Color.White, True)
        unr = HQ()
        ' cur stays -1 when there is no HQ or no valid officer. SwapCost relies on that to skip
        ' the outgoing officer.
        cur = -1
        If unr = -1 Then
            DrawTextColouredBradatro(g, "Click one of your HQs on the map.", game.BradatroFont4, 20, 44, Color.Orange)
        Else
            DrawTextColouredBradatro(g, game.Data.UnitObj(unr).Name, game.BradatroFont3, 20, 40, Color.White)
            cur = game.Data.UnitObj(unr).Historical
            s = "No officer"
            ' An out-of-range Historical is shown as "No officer" and is treated as no officer for
            ' the cost.
            If cur > -1 And cur <= game.Data.HistoricalUnitCounter Then
                If Not IsNothing(game.Data.HistoricalUnitObj(cur).CommanderName) Then
                    If game.Data.HistoricalUnitObj(cur).CommanderName.Length > 0 Then s = game.Data.HistoricalUnitObj(cur).CommanderName
                End If
                DrawTextColouredBradatro(g, OfficerText(cur), game.BradatroFont4, 20, 90, Color.LightGray)
            Else
                cur = -1
            End If
            DrawTextColouredBradatro(g, "Officer: " & s, game.BradatroFont4, 20, 68, Color.White)
        End If
        ' Appoint is enabled only when an HQ, a chosen pool officer and enough ResPts are all
        ' present.
        canAppoint = False
        If detailHis > -1 Then
            DrawTextColouredBradatro(g, game.Data.HistoricalUnitObj(detailHis).CommanderName, game.BradatroFont4, 20, 120, Color.White)
            DrawTextColouredBradatro(g, OfficerText(detailHis), game.BradatroFont4, 20, 138, Color.LightGray)
            If unr > -1 Then
                DrawTextColouredBradatro(g, "Appointing costs " & Trim(Str(SwapCost(cur, detailHis))) & " political points.", game.BradatroFont4, 20, 160, Color.White)
                If SwapCost(cur, detailHis) <= game.Data.RegimeObj(game.Data.Turn).ResPts Then canAppoint = True
            End If
        End If
        ' The background is copied after the text is drawn and before the sub parts are added, so
        ' the buttons and list draw on top of the finished panel.
        BackBitmap = OwnBitmap.Clone
        g.Dispose()

        ' The list is rebuilt on every View. Each entry carries the officer's HistoricalUnitObj
        ' index, and the list click returns that index.
        ListObj = New ListClass
        sel = -1
        For i = 0 To game.Data.HistoricalUnitCounter
            If IsPoolOfficer(i) Then
                ListObj.add(game.Data.HistoricalUnitObj(i).CommanderName, i, Trim(Str(game.Data.HistoricalUnitObj(i).Xp)))
                ' Reading ListCount straight after the add marks the entry just added, so the
                ' chosen officer stays highlighted.
                If i = detailHis Then sel = ListObj.ListCount
            End If
        Next i
        listId = AddSubPart(New ListSubPartClass(ListObj, 8, 300, sel, game, False, "Officer pool", True, True, 0, False, 50, False, OwnBitmap, 480, 20), 480, 20, 300, 160)
        appointId = AddSubPart(New TextButtonPartClass("Appoint", 180, "Give the HQ the chosen officer; its officer goes to the pool.", OwnBitmap, 820, 40, Not canAppoint, False, 30, 13, game.BradatroFont4), 820, 40, 180, 30, 1)
        ' Recruit is disabled when RuleVar(345) is more than the regime's ResPts.
        recruitId = AddSubPart(New TextButtonPartClass("Recruit (" & Trim(Str(game.Data.RuleVar(345))) & " PP)", 180, "Add a new officer to the pool.", OwnBitmap, 820, 80, game.Data.RuleVar(345) > game.Data.RegimeObj(game.Data.Turn).ResPts, False, 30, 13, game.BradatroFont4), 820, 80, 180, 30, 1)
        closeId = AddSubPart(New TextButtonPartClass("Close", 180, "", OwnBitmap, 820, 150, False, False, 30, 13, game.BradatroFont4), 820, 150, 180, 30, 1)
    End Sub

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim wr As New WindowReturnClass
        Dim i As Integer
        Dim nr As Integer
        Dim unr As Integer

        For i = 0 To SubPartCounter
            If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) And y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                wr.SetFlag(True)
                Select Case SubPartID(i)
                    Case listId
                        nr = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), b)
                        SubPartFlag(i) = True
                        ' Only a returned officer index changes the choice; -1 is ignored.
                        If nr > -1 Then
                            detailHis = nr
                            View()
                        End If
                        Return wr
                    Case appointId
                        unr = HQ()
                        ' The checks View used to enable the button are repeated here. State can
                        ' change between drawing and clicking, so SwapOfficer is never called
                        ' without an HQ, a choice and enough points.
                        If unr = -1 Or detailHis = -1 Then Return wr
                        If SwapCost(game.Data.UnitObj(unr).Historical, detailHis) > game.Data.RegimeObj(game.Data.Turn).ResPts Then Return wr
                        ' The HQ's current Historical is passed as the officer to replace, and it
                        ' may be -1.
                        game.ProcessingObj.SwapOfficer(game.Data.Turn, game.Data.UnitObj(unr).Historical, detailHis, unr)
                        ' The choice is cleared before the redraw, so the panel opens with nothing
                        ' chosen.
                        detailHis = -1
                        View()
                        wr.AddCommand(4, 18)
                        wr.AddCommand(4, 66)
                        wr.AddCommand(4, 12)
                        Return wr
                    Case recruitId
                        ' The same points test that disables the button also guards this action.
                        If game.Data.RuleVar(345) > game.Data.RegimeObj(game.Data.Turn).ResPts Then Return wr
                        game.ProcessingObj.RecruitOfficer(game.Data.Turn, True)
                        View()
                        wr.AddCommand(4, 66)
                        Return wr
                    Case closeId
                        ' Setting OrderType back to 0 ends the officer order mode before the panel
                        ' closes.
                        game.EditObj.OrderType = 0
                        wr.AddCommand(1, 5)
                        wr.AddCommand(2, 20)
                        wr.AddCommand(4, 44)
                        Return wr
                End Select
                ' A click on any other sub part is still marked as handled, but it does nothing.
                Return wr
            End If
        Next i
        ' A click outside every sub part returns without the flag being set.
        Return wr
    End Function
End Class
