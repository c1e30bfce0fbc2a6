' Picks one hex of the current front and at most one front unit to send there, fills MoveList with
' the resulting move, and sets Score for the caller. A first scan scores every matrix hex the
' front may use as defended strength minus importance, adjusted for randomness, retreat distance,
' crowding and enemy stacks. It keeps the lowest score among hexes that some non-excluded unit can
' reach and that no pass list holds under 2. A second pass weighs each eligible unit's cost of
' moving against what its current hex keeps and what the target gains, and picks the cheapest unit
' that passes. With MoveToFrontline the move is shortened to a hex reachable this turn along the
' MoveFromMove path; if no unit qualifies, the hex goes into passList so later calls skip it.
' Front unit slots share their index s with MoveCostMove and MoveFromMove, and matrix coordinates
' become map coordinates through GetRealX and Top.
Imports System.Math
Partial Public Class AITheater
    Public Sub SetDefendMove(ByRef passList As PassHexList, ByRef tempPassList As PassHexList,
                       ByRef tryPassList As PassHexList, stimulateDefend As Integer, Optional MoveToFrontline As Boolean = False,
                       Optional ByRef excludeUnitAiId As SimpleList = Nothing, Optional extraMoveIncentive As Integer = 0,
                       Optional RandomHex As Boolean = False, Optional RetreatToEnmDist As Integer = -1, Optional iterationCounter As Integer = -1, Optional onlyUnitSlot As Integer = -1)
        ' A fresh list on every call, so moves from an earlier call never carry over; Score, by
        ' contrast, is only rewritten when this call produces a move.
        MoveList = New AIMoveList
        ' attempt caps how many units the selection loop may gather; at 1, that loop ends after
        ' its first pass.
        Dim attempt As Integer = 1
        Dim bestX, bestY, bestValue As Integer
        Dim x, y, z, s, i, j, r As Integer
        Dim enm, retreatToEnmDistbase As Integer
        ' entrenchBase divides a unit's average entrench when pricing its departure: at 4,
        ' entrench 100 adds 25 to the unit's cost; at 1.25 it adds 80.
        Dim entrenchBase As Single = 4
        Dim realhexValid As Boolean

        ' Starts above any real score; after the scan, a value still at 9999 or more means no hex
        ' was chosen.
        bestValue = 99999
        ' triedX/triedY stay -1 unless a target hex is chosen below.
        triedX = -1
        triedY = -1
        If front.FrontID = 741 Then
            z = z
        End If
        If front.Stance = 2 Then
            entrenchBase = 1.25 'omdat we moeten retreaten, waarderen we entrench minder
        End If

        If front.FrontID = 24581 Then
            y = y
        End If
        If front.FrontID = 16891 Then
            y = y
        End If

        ' eerst de minimale defend eisen vaststellen, risk-reward
        For x = 0 To Width
            For y = 0 To Height
                ' With onlyUnitSlot set, only hexes that this one slot reaches at cost under 299,
                ' and that no pass list holds for that slot, are considered.
                realhexValid = True
                If onlyUnitSlot > -1 Then
                    realhexValid = False
                    If Me.MoveCostMove(onlyUnitSlot).Value(x, y) < 299 AndAlso
                        Not passList.Exists(x, y, 2, onlyUnitSlot) AndAlso
                         Not tempPassList.Exists(x, y, 2, onlyUnitSlot) AndAlso
                          Not tryPassList.Exists(x, y, 2, onlyUnitSlot) Then
                        realhexValid = True
                    End If
                End If
                ' A hex qualifies when it is ours or within troop reach; when it is ours, owner 3,
                ' or an owner 0 or 2 hex with no troops and zero strength; and when it lies in
                ' this front's defend, attack or extra-defend area.
                If realhexValid = True And
                    ((Owner.Value(x, y) = 1) Or TroopsReach.Value(x, y) > 0) AndAlso
                     (Owner.Value(x, y) = 1 Or Owner.Value(x, y) = 3 Or
                    ((Owner.Value(x, y) = 2 Or Owner.Value(x, y) = 0) And allTroops.Value(x, y) = 0 And
                     troopsstrength.Value(x, y) = 0)) AndAlso
                    (FrontArea.Value(x, y) = front.FrontID Or FrontAreaForAttack.Value(x, y) = front.FrontID Or frontAreaForExtraDefend.Value(x, y) = front.FrontID) Then
                    ' Base score is defended strength minus importance, divided by 10; the /= goes
                    ' through Double division and rounds back to Integer, so 1234 becomes 123.
                    i = HexDefendedScore(x, y, -1, -1, 0, 0, True)
                    i -= HexDefendImportance(x, y)
                    i /= 10

                    ' RandomHex replaces the computed score with a random value from 100 to 4999,
                    ' so the pick is random among qualifying hexes.
                    If RandomHex = True Then
                        i = DrawMod.RandyNumber.Next(100, 5000)
                    End If

                    ' The retreat matrix is read with map coordinates. Being exactly at
                    ' RetreatToEnmDist scales the score by 16, one off by 8, two off by 4, three
                    ' off by 2; a negative score becomes more likely to win, a positive one less.
                    If RetreatToEnmDist > -1 And (ai.VAR_MATRIX_RETREAT.Value(GetRealX(x), y + Top) = 0 _
                                                      Or ai.VAR_MATRIX_RETREAT.Value(GetRealX(x), y + Top) >= 100) Then ' alleen retreat hexes doen moet
                        'retreatToEnmDist is de afstand tot vijand die we willen hebben
                        If Abs(enemyDistance.Value(x, y) - RetreatToEnmDist) = 0 Then
                            i *= 16
                        End If
                        If Abs(enemyDistance.Value(x, y) - RetreatToEnmDist) = 1 Then
                            i *= 8
                        End If
                        If Abs(enemyDistance.Value(x, y) - RetreatToEnmDist) = 2 Then
                            i *= 4
                        End If
                        If Abs(enemyDistance.Value(x, y) - RetreatToEnmDist) = 3 Then
                            i *= 2
                        End If
                    End If

                    ' Crowding penalty ((UnitCounter + 1) * 5)^2: UnitCounter 0 adds 25 and
                    ' UnitCounter 2 adds 225, steering the pick toward thinly held hexes.
                    If MoveToFrontline = True Then
                        i += CInt(Pow((ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter + 1) * 5, 2))
                    End If

                    ' A hex held under 2 in any pass list is skipped, but with onlyUnitSlot these
                    ' per-hex checks give way to the per-slot ones above.
                    If i < bestValue AndAlso (passList.Exists(x, y, 2) = False Or onlyUnitSlot > -1) AndAlso
                          (tempPassList.Exists(x, y, 2) = False Or onlyUnitSlot > -1) AndAlso
                          (tryPassList.Exists(x, y, 2) = False Or onlyUnitSlot > -1) Then
                        Dim pointMoveFound As Boolean = False

                        ' is er wel een unit die hier heen kan
                        For s = 0 To front.units.counter
                            ' The hex only counts if a slot with a live unit reaches it at cost
                            ' under 999 and that unit is not listed in excludeUnitAiId.
                            r = front.units.unr(s)
                            If r > -1 AndAlso Me.MoveCostMove(s).Value(x, y) < 999 Then 'onbereikbaar anders
                                If IsNothing(excludeUnitAiId) Then
                                    pointMoveFound = True
                                ElseIf excludeUnitAiId.FindNr(front.units.AIid(s), -1, -1, -1, -1, -1) = -1 Then 'niet uitsluiten unit
                                    pointMoveFound = True
                                End If
                            End If
                        Next s

                        ' als er geen units zijn die de hex bereiken vervalt de hex
                        If pointMoveFound Then
                            ' A hostile-owned hex of a regime not actually at war gets -99999,
                            ' which the > -99999 test below rejects.
                            If Me.Owner.Value(x, y) = 2 Then
                                If ai.CustomCalls.TargetRegimeRelationIsActuallyNotWar(ai.game.Data.Turn, ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).Regime, True) Then
                                    i = -99999
                                End If
                            Else
                                ' Otherwise the hex stack points are compared with RuleVar(30).
                                ' Above three times, the hex is dropped. Above 2, 1.4 or 1 times,
                                ' the score is lowered by twice, half or a fifth of its size: i =
                                ' 50 becomes -50 above 2 times and 25 above 1.4 times.
                                enm = ai.game.HandyFunctionsObj.GetHexStackPts(GetRealX(x), y + Top, 0)
                                retreatToEnmDistbase = ai.game.Data.RuleVar(30)
                                If enm > retreatToEnmDistbase * 3 Then
                                    i = -9999999
                                ElseIf enm > retreatToEnmDistbase * 2 Then
                                    i -= Abs(i) * 2
                                ElseIf enm > retreatToEnmDistbase * 1.4 Then
                                    i -= CInt(Abs(i) / 2)
                                ElseIf enm > retreatToEnmDistbase * 1 Then
                                    i -= CInt(Abs(i) / 5)
                                End If
                            End If

                            ' Only here does the minimum move, so rejected hexes never displace an
                            ' earlier pick; the stack adjustment comes after the < bestValue test,
                            ' so the lowered score is what is stored.
                            If i > -99999 Then
                                bestValue = i
                                bestX = x
                                bestY = y
                            End If
                        End If
                    End If
                End If
                i = i
            Next y
        Next x

        ' aangeraden hex gaan we echt defenders voor zetten
        Dim sumTemp As Integer = 0
        ' triedX/triedY keep the original target, while bestX/bestY may later be moved to an
        ' intermediate hex.
        If bestValue < 9999 Then
            triedX = bestX
            triedY = bestY

            If GetRealX(bestX) = 8 And bestY + Top = 19 Then
                s = s
            End If
            If enemyDistance.Value(triedX, triedY) > 5 Then
                bestX = bestX
            End If

            Dim unitList As New UnitList
            ' Collects unit power per matrix hex; the entry for a unit's own hex is passed to
            ' HexDefendedScore.
            Dim tempEntrenchMatrix(Me.Width, Me.Height) As Integer
            Dim isBesteDefender As Boolean
            Dim defendPriority As Integer
            Dim entrenchScore As Integer
            Dim entrenchScore2 As Integer
            Dim maxEntrench As Integer
            Dim wycondi As Integer
            Dim enhancer As Single
            Dim bestDefendId As Integer
            Dim bestMoveCost As Integer
            Dim cameFrom As Coordinate
            Dim bestA As Integer
            Dim usedhexslots As Boolean
            Dim wyplus As Single
            Dim bestmove As AIMove
            Dim extraAppeal As Integer
            Dim tempfixstack As Integer

            ' Each pass scans all front units and keeps the one with the lowest defendPriority
            ' that passes every test; with attempt at 1, the loop exits after one pass whether or
            ' not a unit was found.
            Do
                usedhexslots = False
                defendPriority = 9999999
                For s = 0 To front.units.counter
                    r = front.units.unr(s)
                    ' A unit is dropped (r = -1) if excluded, if its tempCoords already list this
                    ' target, or, for a hostile-owned target, if its TempCategory is 2, 4 or 5 or
                    ' its TempCategory2 is 14.
                    If IsNothing(excludeUnitAiId) = False Then
                        If excludeUnitAiId.FindNr(front.units.AIid(s), -1, -1, -1, -1, -1) > -1 Then
                            r = -1
                        End If
                    End If
                    If r > -1 AndAlso ai.game.Data.UnitObj(r).tempCoords IsNot Nothing AndAlso ai.game.Data.UnitObj(r).tempCoords.FindSlot(GetRealX(triedX), triedY + Me.Top, 0) > -1 Then
                        r = -1 ' dubbeling voorkomen
                    End If
                    If r > -1 AndAlso Me.Owner.Value(bestX, bestY) = 2 Then
                        If ai.game.Data.UnitObj(r).TempCategory = 2 Or (ai.game.Data.UnitObj(r).TempCategory = 5 Or ai.game.Data.UnitObj(r).TempCategory2 = 14) Then
                            r = -1
                        End If
                        If r > -1 AndAlso ai.game.Data.UnitObj(r).TempCategory = 4 Then
                            r = -1
                        End If
                    End If
                    If r > -1 Then
                        If r = 194 Then
                            r = r
                        End If
                        ' bestA starts as the move cost to the target; units already in unitList
                        ' or unable to reach it are skipped.
                        If unitList.CheckIfPresent(r) = False AndAlso Me.MoveCostMove(s).Value(bestX, bestY) < 999 Then 'onbereikbaar anders
                            bestA = Me.MoveCostMove(s).Value(bestX, bestY)
                            isBesteDefender = True
                            ' isBesteDefender decides whether the entrench penalty below applies.
                            ' It is cleared for a unit standing where the enemy move limit is
                            ' under 50 on front type 1 or under 10 on front type 2, and always
                            ' when extraMoveIncentive is set.
                            If EnemyUnitCounter > -1 Then
                                If Me.front.FrontType = 1 Then
                                    If Me.BaseEnemyMoveLimit.Value(GetMatrixX(ai.game.Data.UnitObj(r).X), ai.game.Data.UnitObj(r).Y - Me.Top) < 50 Then
                                        isBesteDefender = False
                                    End If
                                ElseIf Me.front.FrontType = 2 Then
                                    If Me.BaseEnemyMoveLimit.Value(GetMatrixX(ai.game.Data.UnitObj(r).X), ai.game.Data.UnitObj(r).Y - Me.Top) < 10 Then
                                        isBesteDefender = False
                                    End If
                                End If
                            End If
                            If extraMoveIncentive > 0 Then
                                isBesteDefender = False
                            End If

                            ' In retreat mode, for a unit standing on a retreat matrix value of 0
                            ' or 100 or more, the penalty applies only if the unit is already at
                            ' least RetreatToEnmDist from the enemy; i is reused as that distance.
                            If RetreatToEnmDist > -1 AndAlso (ai.VAR_MATRIX_RETREAT.Value(ai.game.Data.UnitObj(r).X, ai.game.Data.UnitObj(r).Y) = 0 _
                                                              Or ai.VAR_MATRIX_RETREAT.Value(ai.game.Data.UnitObj(r).X, ai.game.Data.UnitObj(r).Y) >= 100) Then ' alleen retreat hexes doen moet
                                'retreatToEnmDist is de afstand tot vijand die we willen hebben
                                isBesteDefender = False
                                i = enemyDistance.Value(GetMatrixX(ai.game.Data.UnitObj(r).X), ai.game.Data.UnitObj(r).Y - Top)
                                If i - RetreatToEnmDist >= 0 Then
                                    isBesteDefender = True
                                End If
                            End If

                            ' Penalty for leaving a position, skipped when the unit already stands
                            ' on the target: entrench/entrenchBase once, twice if the unit is
                            ' adjacent to the enemy, three times if stance is also 2. Entrench 100
                            ' in stance 2 next to the enemy adds 80 three times, 240.
                            If isBesteDefender AndAlso Not (bestX = GetMatrixX(ai.game.Data.UnitObj(r).X) And bestY = ai.game.Data.UnitObj(r).Y - Top) Then
                                bestA += CInt(ai.game.HandyFunctionsObj.GetAverageEntrench(r) / entrenchBase)
                                If enemyDistance.Value(GetMatrixX(ai.game.Data.UnitObj(r).X), ai.game.Data.UnitObj(r).Y - Top) = 1 Then
                                    bestA += CInt(ai.game.HandyFunctionsObj.GetAverageEntrench(r) / entrenchBase)
                                    If front.Stance = 2 Then
                                        bestA += CInt(ai.game.HandyFunctionsObj.GetAverageEntrench(r) / entrenchBase)
                                    End If
                                End If
                            End If

                            ' With extraMoveIncentive every unit is re-examined whatever its cost,
                            ' so the last one passing wins; otherwise only a strictly cheaper unit
                            ' replaces the current choice. TempProtector units can be chosen only
                            ' under extraMoveIncentive.
                            If (extraMoveIncentive > 0) Or bestA < defendPriority Then
                                If ai.game.Data.UnitObj(r).TempProtector = False Or extraMoveIncentive >= 1 Then ' protected leiders kunnen niet verplaatst worden
                                    x = GetMatrixX(ai.game.Data.UnitObj(r).X)
                                    y = ai.game.Data.UnitObj(r).Y - Top
                                    ' Under MoveToFrontline, a unit inside this front's area that
                                    ' already moved or attacked stays where it is.
                                    If Not MoveToFrontline Or (Not ai.game.Data.UnitObj(r).DidMove And Not ai.game.Data.UnitObj(r).DidAttack) Or FrontArea.Value(x, y) <> front.FrontID Then
                                        realhexValid = True
                                        ' Under MoveToFrontline, a unit on a hex with enemy
                                        ' pressure is also kept, unless enemies are known and that
                                        ' hex's enemy move limit is below 10.
                                        If MoveToFrontline = True AndAlso Me.enemyPressureFull.Value(x, y) > 0 Then
                                            realhexValid = False
                                        End If
                                        If MoveToFrontline = True AndAlso EnemyUnitCounter > -1 AndAlso Me.BaseEnemyMoveLimit.Value(x, y) < 10 Then
                                            realhexValid = True
                                        End If

                                        ' RandomHex skips every value comparison and accepts the
                                        ' unit at once; in the other branch, a unit already on the
                                        ' target is never accepted.
                                        If realhexValid = True And RandomHex = True Then
                                            defendPriority = bestA
                                            bestDefendId = r
                                            cameFrom = Me.MoveFromMove(s).Value(bestX, bestY)
                                            bestMoveCost = s
                                        ElseIf realhexValid = True AndAlso (x <> bestX Or y <> bestY) Then
                                            ' j values the unit's current hex when called with the
                                            ' unit as fourth argument and its tempEntrenchMatrix
                                            ' entry; i values the same hex without them. Both are
                                            ' reduced by the hex importance.
                                            j = Me.HexDefendedScore(x, y, -1, r, tempEntrenchMatrix(x, y), 0, False)
                                            i = Me.HexDefendedScore(x, y, -1, -1, 0, 0, False)
                                            entrenchScore = Me.HexDefendImportance(x, y)
                                            j -= entrenchScore
                                            i -= entrenchScore ' dit is het waarde van de hex met minimale defense

                                            ' Supply bonus: each threshold passed adds 200, 100 or
                                            ' 50, then multiplies by 2, 1.5 or 1.25. Past all
                                            ' three, j = 100 becomes 450, 900, 1350 and then
                                            ' 1687.5, stored as 1688.
                                            If friendlySupplyIdeal.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                j += 200
                                            End If
                                            If friendlySupplyIdeal.Value(x, y) > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                                j += 100
                                            End If
                                            If friendlySupplyIdeal.Value(x, y) > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                                                j += 50
                                            End If
                                            If friendlySupplyIdeal.Value(x, y) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                j *= 2
                                            End If
                                            If friendlySupplyIdeal.Value(x, y) > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                                j *= 1.5
                                            End If
                                            If friendlySupplyIdeal.Value(x, y) > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                                                j *= 1.25
                                            End If

                                            ' wycondi values the target with the unit as third
                                            ' argument and z, the power already sent there, as
                                            ' sixth; enm is the target's bare value. Both get the
                                            ' same importance and supply treatment as j and i.
                                            wycondi = Me.HexDefendedScore(bestX, bestY, r, -1, 0, z, False)
                                            enm = Me.HexDefendedScore(bestX, bestY, -1, -1, 0, 0, False)
                                            entrenchScore2 = Me.HexDefendImportance(bestX, bestY)
                                            wycondi -= entrenchScore2
                                            enm -= entrenchScore2
                                            If r = 118 Then
                                                r = r
                                            End If
                                            If friendlySupplyIdeal.Value(bestX, bestY) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                wycondi += 200
                                            End If
                                            If friendlySupplyIdeal.Value(bestX, bestY) > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                                wycondi += 100
                                            End If
                                            If friendlySupplyIdeal.Value(bestX, bestY) > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                                                wycondi += 50
                                            End If
                                            If friendlySupplyIdeal.Value(bestX, bestY) > ai.VAR_SUPPLY_25PERCENT_RANGE Then
                                                wycondi *= 2
                                            End If
                                            If friendlySupplyIdeal.Value(bestX, bestY) > ai.VAR_SUPPLY_50PERCENT_RANGE Then
                                                wycondi *= 1.5
                                            End If
                                            If friendlySupplyIdeal.Value(bestX, bestY) > ai.VAR_SUPPLY_75PERCENT_RANGE Then
                                                wycondi *= 1.25
                                            End If
                                            If GetRealX(x) = 8 And y + Top = 6 And bestX = 7 And bestY = 5 And r = 118 Then
                                                x = x
                                            End If
                                            ' Where enemies can reach the target, the bar drops to
                                            ' the bare target value when j is below wycondi and
                                            ' the bare target is under 95% of the bare current
                                            ' hex.
                                            If EnemyUnitCounter > -1 AndAlso Me.BaseEnemyMoveLimit.Value(bestX, bestY) > 0 Then
                                                If (j < wycondi) AndAlso (enm < i * 0.95) Then
                                                    wycondi = enm
                                                    j = j
                                                End If
                                            End If
                                            ' Stack crowding rescales wycondi by the combined
                                            ' stack over a divisor. With VAR_HEX_STACK_REGULAR at
                                            ' 100, stack 350 gives x350/925 (about 0.38), stack
                                            ' 250 gives x250/325 (about 0.77) and stack 150 gives
                                            ' x150/125 (1.2).
                                            tempfixstack = ai.game.HandyFunctionsObj.GetHexStackPts(GetRealX(bestX), bestY + Top, 0) + ai.game.HandyFunctionsObj.GetUnitStackPts(r)
                                            If tempfixstack > ai.VAR_HEX_STACK_REGULAR * 3 Then
                                                wycondi = CInt(wycondi * tempfixstack / (ai.VAR_HEX_STACK_REGULAR * 9.25))
                                            ElseIf tempfixstack > ai.VAR_HEX_STACK_REGULAR * 2 Then
                                                wycondi = CInt(wycondi * tempfixstack / (ai.VAR_HEX_STACK_REGULAR * 3.25))
                                            ElseIf tempfixstack > ai.VAR_HEX_STACK_REGULAR * 1 Then
                                                wycondi = CInt(wycondi * tempfixstack / (ai.VAR_HEX_STACK_REGULAR * 1.25))
                                            End If

                                            ' extraAppeal acts only as a veto: it starts at
                                            ' stimulateDefend, and the move is refused whenever it
                                            ' ends below zero.
                                            extraAppeal = stimulateDefend
                                            ' In stance 3 with the target in the front area, a
                                            ' target i hexes closer to the enemy raises j by i*30
                                            ' and then by i tenths of the result: j = 200 with i =
                                            ' 2 gives 260, then 312.
                                            If (front.Stance = 3 And FrontArea.Value(bestX, bestY) = front.FrontID) Then
                                                i = enemyDistance.Value(x, y) - enemyDistance.Value(bestX, bestY)
                                                If i > 0 Then
                                                    j += i * 30
                                                    j += CInt(j * i / 10)
                                                End If
                                            End If
                                            ' In stance 2, for a unit hex of this front with
                                            ' UnitCounter 0 or less and a nonzero retreatBackup,
                                            ' the move is vetoed when the target's retreatBackup
                                            ' is higher and both the unit hex value and
                                            ' LowestRetreatModifierAllowed are at most 50.
                                            If extraMoveIncentive < 1 AndAlso (front.Stance = 2 And FrontArea.Value(x, y) = front.FrontID) AndAlso ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter <= 0 AndAlso Me.retreatBackup.Value(x, y) <> 0 Then
                                                If Me.retreatBackup.Value(x, y) < Me.retreatBackup.Value(bestX, bestY) Then
                                                    If Me.retreatBackup.Value(x, y) <= 50 And Me.LowestRetreatModifierAllowed <= 50 Then
                                                        extraAppeal = -9999999
                                                    End If
                                                ElseIf (Me.retreatBackup.Value(x, y) - 25) <= Me.retreatBackup.Value(bestX, bestY) Then
                                                    If Me.retreatBackup.Value(x, y) <= 50 And Me.LowestRetreatModifierAllowed <= 50 Then
                                                        If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).Location > -1 AndAlso ai.game.Data.MapObj(0).HexObj(GetRealX(bestX), bestY + Top).Location = -1 Then
                                                            extraAppeal = -9999999
                                                        End If
                                                        If ai.game.HandyFunctionsObj.GetAverageEntrench(r) >= 100 Then
                                                            extraAppeal = -9999999
                                                        End If
                                                        If (ai.game.HandyFunctionsObj.HasHexBridge(GetRealX(x), y + Top, 0) Or ai.game.HandyFunctionsObj.HasHexBrokenBridge(GetRealX(x), y + Top, 0)) AndAlso
                                                            (Not ai.game.HandyFunctionsObj.HasHexBridge(GetRealX(bestX), bestY + Top, 0) And Not ai.game.HandyFunctionsObj.HasHexBrokenBridge(GetRealX(bestX), bestY + Top, 0)) Then
                                                            extraAppeal = -9999999
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            ' When the unit is no farther from the enemy than the
                                            ' target and both values exceed 100, entrench above 50
                                            ' raises the bar by enhancer times that excess.
                                            ' enhancer is (j + wycondi - 200)/500 capped at 1 in
                                            ' stance 3, else /200 capped at 2: j = 300, wycondi =
                                            ' 200 and entrench 90 give 1.5 x 40 = 60.
                                            If enemyDistance.Value(x, y) <= enemyDistance.Value(bestX, bestY) Then
                                                maxEntrench = ai.game.HandyFunctionsObj.GetAverageEntrench(r)
                                                If j > 100 And wycondi > 100 And maxEntrench > 50 Then
                                                    maxEntrench -= 50
                                                    If front.Stance = 3 Then
                                                        enhancer = (j + wycondi - 200) / 500
                                                        If enhancer > 1 Then
                                                            enhancer = 1
                                                        End If
                                                    Else
                                                        enhancer = (j + wycondi - 200) / 200
                                                        If enhancer > 2 Then
                                                            enhancer = 2
                                                        End If
                                                    End If

                                                    wycondi += CInt(enhancer * maxEntrench)
                                                End If
                                            End If

                                            ' wyplus shrinks the unit's side in stance 2 near
                                            ' enemy reach. The average enemy move limit of both
                                            ' hexes, clamped to 0..40 and divided by 120, is
                                            ' subtracted, so at most a third; an average of 60
                                            ' gives 1 - 40/120, about 0.67.
                                            wyplus = 1
                                            If EnemyUnitCounter > -1 And front.Stance = 2 AndAlso (Me.BaseEnemyMoveLimit.Value(bestX, bestY) > 0 Or Me.BaseEnemyMoveLimit.Value(x, y) > 0) Then
                                                ' don't pull out of enemytimer hexes als we aan het retreaten zijn.
                                                i = (BaseEnemyMoveLimit.Value(bestX, bestY) + BaseEnemyMoveLimit.Value(x, y)) / 2 ' high enemy pressure, don't want to move
                                                If i > 40 Then
                                                    i = 40
                                                End If
                                                If i < 0 Then
                                                    i = 0
                                                End If
                                                wyplus -= CSng(i / 120)
                                            End If
                                            ' In stance 3, where the target's enemy move limit is
                                            ' under 10, i is 20 per hex the target lies closer to
                                            ' the enemy plus the Advance difference. A positive i
                                            ' raises j by i percent, scaled down by the unit hex's
                                            ' enemy move limit capped at 20: j = 300, i = 40 and
                                            ' limit 10 give +60.
                                            If front.Stance = 3 And EnemyUnitCounter > -1 AndAlso (Me.BaseEnemyMoveLimit.Value(bestX, bestY) < 10) Then
                                                i = (enemyDistance.Value(x, y) * 20) - (enemyDistance.Value(bestX, bestY) * 20)
                                                enm = Advance.Value(bestX, bestY) - Advance.Value(x, y)
                                                i += enm
                                                If i > 0 Then
                                                    If EnemyUnitCounter > -1 Then
                                                        enm = Me.BaseEnemyMoveLimit.Value(x, y)
                                                        If enm > 20 Then
                                                            enm = 20
                                                        End If
                                                        j += CInt(j * i / 100 * (20 - enm) / 20)
                                                    Else
                                                        j += CInt(j * i / 100)
                                                    End If
                                                End If
                                            End If
                                            If r = 205 And extraMoveIncentive > 0 Then
                                                r = r
                                            End If
                                            ' The move is taken when the unit's adjusted value
                                            ' plus stimulateDefend and extraMoveIncentive, scaled
                                            ' by wyplus, reaches the bar: j = 300, stimulateDefend
                                            ' 50 and wyplus 0.8 give 280, enough against wycondi
                                            ' 250.
                                            If extraAppeal >= 0 AndAlso (j + stimulateDefend + extraMoveIncentive) * wyplus >= wycondi Then
                                                If IsLastUnit(r, front) = False And troopsstrength.Value(bestX, bestY) = 0 Then
                                                    x = x
                                                End If
                                                defendPriority = bestA
                                                bestDefendId = r
                                                ' cameFrom is the hex the unit's path enters the
                                                ' target from; bestMoveCost records the unit's front
                                                ' slot.
                                                cameFrom = Me.MoveFromMove(s).Value(bestX, bestY)
                                                bestMoveCost = s
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next s 'unit

                ' defendPriority under 999 means a unit was chosen this pass; a unit whose
                ' penalties pushed its cost to 999 or more is not added. The data field stores the
                ' front slot, so the path matrices can be read later.
                If defendPriority < 999 Then
                    sumTemp += defendPriority
                    unitList.add(bestDefendId, bestMoveCost, -1, -1)
                    x = ai.game.Data.UnitObj(bestDefendId).X
                    y = ai.game.Data.UnitObj(bestDefendId).Y

                    ' Unless the path's last step starts from the unit's own hex, its power is
                    ' added to tempEntrenchMatrix at that hex.
                    If Not (GetRealX(cameFrom.x) = x And cameFrom.y + Top = y) Then
                        tempEntrenchMatrix(GetMatrixX(x), y - Top) += ai.game.Data.UnitObj(bestDefendId).TempUnitPower
                    End If
                    ' z sums the chosen power divided by the larger of 1 and (60 + entrench)/100:
                    ' power 300 with entrench 80 adds 214, with entrench 20 the full 300.
                    z += CInt(ai.game.Data.UnitObj(bestDefendId).TempUnitPower / (Max(100, 60 + ai.game.HandyFunctionsObj.GetAverageEntrench(bestDefendId)) / 100))
                    usedhexslots = True
                End If
                If unitList.counter + 1 >= attempt Then usedhexslots = False
                If RandomHex = True Then
                    usedhexslots = False
                End If
            Loop Until usedhexslots = False

            If unitList.counter = -1 And GetRealX(bestX) = 17 And bestY + Top = 8 And front.FrontID = 1749 Then
                s = s
            End If
            If unitList.counter > -1 Then
                Dim distanceToFront As Integer
                For s = 0 To unitList.counter
                    r = unitList.unr(s)
                    x = unitList.data(s)

                    Dim MoveHex As Coordinate
                    Dim oldHex As Coordinate
                    MoveHex.onmap = True
                    MoveHex.x = bestX
                    MoveHex.y = bestY
                    oldHex.x = bestX
                    oldHex.y = bestY
                    ' MoveToFrontline walks back from the target along the MoveFromMove
                    ' predecessors until it reaches a hex within the unit's lowest AP. It gives up
                    ' after 99 steps or on leaving the matrix or map. The hex found replaces
                    ' bestX/bestY, while oldHex keeps the target for finalTo.
                    If MoveToFrontline Then
                        distanceToFront = 0
                        While MoveHex.onmap = True And MoveHex.x > -1 And MoveHex.y > -1 And MoveHex.x <= Me.Width And MoveHex.y <= Me.Height And distanceToFront < 99
                            distanceToFront += 1
                            If Me.MoveCostMove(x).Value(MoveHex.x, MoveHex.y) <= ai.game.HandyFunctionsObj.GetLowestAp(r, False) Then
                                Exit While
                            End If
                            MoveHex = Me.MoveFromMove(x).Value(MoveHex.x, MoveHex.y)
                        End While
                        bestX = MoveHex.x
                        bestY = MoveHex.y
                    End If
                    ' If the walk ran off the map, no move is created for this unit.
                    If MoveHex.onmap = True Then
                        bestmove = New AIMove
                        If r = 150 Then
                            r = r
                        End If
                        bestmove.UnitAIid = ai.game.Data.UnitObj(r).AIid
                        bestmove.MoveTo.x = GetRealX(bestX)
                        bestmove.MoveTo.y = bestY + Top
                        bestmove.MoveTo.onmap = True
                        If MoveToFrontline = True And oldHex.x > -1 Then
                            bestmove.finalTo.x = GetRealX(oldHex.x)
                            bestmove.finalTo.y = oldHex.y + Top
                            bestmove.finalTo.onmap = True
                        End If
                        Me.MoveList.AddMove(bestmove)
                    End If
                Next
            Else
                ' With no usable unit, the target is stored under 2 in passList, so later scans
                ' skip it unless onlyUnitSlot is set.
                passList.AddCoord(bestX, bestY, 2)
            End If
        End If

        ' Score is computed only when a move exists; otherwise the previous Score stays.
        If MoveList.Counter > -1 Then
            ' In stances 2 and 3, the chosen unit's cost (doubled in stance 2) is added to the hex
            ' score, so costlier moves end with a lower Score.
            If front.Stance = 2 Then
                bestValue += 2 * sumTemp
            End If
            If front.Stance = 3 Then
                bestValue += 1 * sumTemp
            End If
            ' Compression: above 200, the excess is square-rooted and multiplied by 10; above 400,
            ' it is rooted again and multiplied by 2. So 300 stays 300, while 1200 becomes 516 and
            ' then 422.
            If bestValue > 200 Then
                bestValue = 200 + CInt(Sqrt(bestValue - 200) * 10)
            End If
            If bestValue > 400 Then
                bestValue = 400 + CInt(Sqrt(bestValue - 400) * 2)
            End If

            ' Score falls as the hex score and stimulateDefend rise. It is floored at 0, raised by
            ' 25 (and 75 more for RandomHex), then divided by 5 with rounding: bestValue 300 with
            ' stimulateDefend 25 gives 150, then 175, then 35.
            Score = 500 - bestValue - (stimulateDefend * 2)
            If Score < 0 Then
                Score = 0
            End If
            Score += 25

            If RandomHex Then Score += 75
            Score /= 5
            If 0 > Score Then
                Score = 0
            End If
            Score += 0
        End If
    End Sub
End Class
