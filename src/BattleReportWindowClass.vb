''' <summary>
''' Shows a full-screen battle report console for one BattleReportClass. The constructor walks the
''' report's battle steps once, keeps only what the viewing regime may see, and fills per-side,
''' per-unit and per-troop-type tallies held in the class fields. dostuff then clears and redraws
''' the window with mode and side buttons, a BACK button and a text area whose content comes from
''' MakeBattleReport. MakeBattleReport writes a header and picks the Overview, Units, Troops or Mods
''' text builder from game.EditObj.battleReport_Mode; each builder reads the tallies and the report
''' steps. HandleMouseClick changes the stored mode or side and calls dostuff again, so switching
''' views only reformats the same tallies. The BACK button, or Escape and Space through HandleKeyup,
''' returns a command that leaves the screen.
''' </summary>
Public Class BattleReportWindowClass
    Inherits WindowClass
    ''' <summary>
    ''' Subpart id of the BACK button; 0 means no button is placed, which dostuff and HandleKeyup
    ''' both test before using it.
    ''' </summary>
    Dim okid As Integer
    ''' <summary>
    ''' Subpart ids of the mode buttons (Overview, Units, Troops, Mods); HandleMouseClick maps a
    ''' click on each to battleReport_Mode 1 to 4.
    ''' </summary>
    Dim but1id As Integer
    Dim but2id As Integer
    Dim but3id As Integer
    Dim but4id As Integer
    ''' <summary>
    ''' Id compared in HandleMouseClick for mode 5; dostuff only removes it when it is above 0.
    ''' </summary>
    Dim but5id As Integer
    ''' <summary>
    ''' Subpart ids of the Attacker and Defender buttons, mapped to battleReport_Side 1 and 2.
    ''' </summary>
    Dim but11id As Integer
    Dim but12id As Integer
    ''' <summary>
    ''' Subpart id of the text area that shows the string built by MakeBattleReport.
    ''' </summary>
    Dim TAid As Integer
    Dim Ta2Id As Integer
    ''' <summary>
    ''' Option list ids and objects that HandleMouseClick checks; a click on one stores the chosen
    ''' row in the matching detailnr field.
    ''' </summary>
    Dim OptionsListId As Integer
    Dim OptionsListObj As ListClass
    Dim OptionsList1Id As Integer
    Dim OptionsList1Obj As ListClass
    Dim OptionsList2Id As Integer
    Dim OptionsList2Obj As ListClass
    Dim OptionsList3Id As Integer
    Dim OptionsList3Obj As ListClass
    Dim OptionsList4Id As Integer
    Dim OptionsList4Obj As ListClass
    Dim OptionsList5Id As Integer
    Dim OptionsList5Obj As ListClass
    Dim OptionsList6Id As Integer
    Dim OptionsList6Obj As ListClass
    ''' <summary>
    ''' Selected row of each option list, with -1 meaning nothing selected; a pick in list 2 resets
    ''' detailnr4 and a pick in list 4 resets detailnr2, so only one of those two holds a selection
    ''' at a time.
    ''' </summary>
    Dim detailnr As Integer = -1
    Dim detailnr2 As Integer = -1
    Dim detailnr3 As Integer = -1
    Dim detailnr4 As Integer = -1
    Dim detailnr1 As Integer = -1
    ''' <summary>
    ''' Window size in pixels; dostuff draws the frame and places the BACK button from these values.
    ''' </summary>
    Dim useWidth As Integer = 1280
    Dim useHeight As Integer = 768

    ''' <summary>
    ''' Which side the viewer is on, recomputed by every MakeBattleReport call in the same way the
    ''' constructor sets viewerAttacker: 1 attacker, 0 defender, -1 neither.
    ''' </summary>
    Dim viewerIs As Integer

    ''' <summary>
    ''' Stat arrays shared by index layout: 0 and 1 hold side totals (1 attacker, 0 defender), 100 +
    ''' unit id holds one unit, 1000 + troop type index holds an attacker type and 21000 + type
    ''' index holds a defender type. For example a defender troop of type index 3 lands at 1003 +
    ''' 20000 = 21003.
    ''' </summary>
    Dim startRdn(30000 + game.Data.SFTypeCounter) As Integer
    Dim startXp(30000 + game.Data.SFTypeCounter) As Integer
    Dim startMor(30000 + game.Data.SFTypeCounter) As Integer
    Dim startEntr(30000 + game.Data.SFTypeCounter) As Integer
    Dim startQty(30000 + game.Data.SFTypeCounter) As Integer
    ''' <summary>
    ''' End-of-battle values with the same index layout, taken from the last round each unit appears
    ''' in.
    ''' </summary>
    Dim endRdn(30000 + game.Data.SFTypeCounter) As Integer
    Dim endXp(30000 + game.Data.SFTypeCounter) As Integer
    Dim endMor(30000 + game.Data.SFTypeCounter) As Integer
    Dim endEntr(30000 + game.Data.SFTypeCounter) As Integer
    Dim endQty(30000 + game.Data.SFTypeCounter) As Integer
    ''' <summary>
    ''' Troop counts per index: initial (visible at the first round), front (neither dead nor
    ''' retreated at the end), dead, retreat, and alive, which is front plus retreat.
    ''' </summary>
    Dim troopsInitial(30000 + game.Data.SFTypeCounter) As Integer
    Dim troopsFront(30000 + game.Data.SFTypeCounter) As Integer
    Dim troopsDead(30000 + game.Data.SFTypeCounter) As Integer
    Dim troopsRetreat(30000 + game.Data.SFTypeCounter) As Integer
    Dim troopsAlive(30000 + game.Data.SFTypeCounter) As Integer
    ''' <summary>
    ''' One row per unit seen in a type 12 step: Id is the unit id, Data1 its side, Data2 the first
    ''' step index, Data3 the last step index, Data4 set to 1 when the unit may be listed in the
    ''' Units report.
    ''' </summary>
    Dim UnitList As SimpleList
    ''' <summary>
    ''' Per side, one row per attacker type and target type pair from type 31 steps: Id attacker
    ''' type, Data1 target type, and Data2 to Data5 count results 0, 4, 3 and 1, which the Troops
    ''' report shows as MISS, PIN, RETR and KILL.
    ''' </summary>
    Dim TroopsList(2) As SimpleList
    ''' <summary>
    ''' One row per attacking unit, attacker type, target unit and target type: Id attacking unit,
    ''' Data1 its type, Data2 target unit, Data3 target type, Data4 count of result 1 and Data5
    ''' count of result 3.
    ''' </summary>
    Dim UnitTroopsList As SimpleList
    ''' <summary>
    ''' Per side, each troop type's visible troop count as the list weight; id -1 gathers troops the
    ''' viewer cannot see.
    ''' </summary>
    Dim totTroopsList(2) As SimpleList
    ''' <summary>
    ''' Per side, modifier name rows keyed by troop type: Data1 type, Data2 summed and later
    ''' averaged value, Data3 number of hits it appeared in. The Att lists hold attacker modifiers
    ''' and the Hp lists target modifiers.
    ''' </summary>
    Dim troopModListAtt(2) As SimpleStringList
    Dim troopModListHp(2) As SimpleStringList
    ''' <summary>
    ''' Highest battle round of any counted type 31 step; the Mods header prints it as the number of
    ''' combat rounds.
    ''' </summary>
    Dim lastCombatStepRound As Integer = 0
    ''' <summary>
    ''' Battle round of the type 2 step, read in the constructor.
    ''' </summary>
    Dim victoryRound As Integer = 0
    ''' <summary>
    ''' Viewer's side for visibility checks: 1 when the viewing regime attacks, 0 when it defends,
    ''' -1 otherwise. The visibility functions treat any value other than 0 like 1.
    ''' </summary>
    Dim viewerAttacker As Integer = 0

    Dim battleReportRef As BattleReportClass = Nothing


    ''' <summary>
    ''' Decides whether a type 21 or 22 step may be shown: a defending viewer needs a positive
    ''' variable 570 and any other viewer a positive variable 571.
    ''' </summary>
    Function canWeSeeBattleStepType21or22(ByRef bs As BattleStepClass) As Boolean
        Dim a As Integer
        If viewerAttacker = 0 Then
            a = bs.FindVarValue(570)
            If a > 0 Then
                Return True
            End If
        Else
            a = bs.FindVarValue(571)
            If a > 0 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Same check for a type 31 combat step, asked separately for the attacking individual (1070 or
    ''' 1071) and the defending individual (1170 or 1171), with the number picked by viewerAttacker
    ''' as in the 21/22 check. Passing both flags returns True when either one is visible.
    ''' </summary>
    Function canWeSeeBattleStepType31(ByRef bs As BattleStepClass, ByVal attackingIndividual As Boolean, ByVal defendingIndividual As Boolean) As Boolean
        Dim a As Integer
        If viewerAttacker = 0 Then
            If attackingIndividual = True Then
                a = bs.FindVarValue(1070)
                If a > 0 Then
                    Return True
                End If
            End If
            If defendingIndividual = True Then
                a = bs.FindVarValue(1170)
                If a > 0 Then
                    Return True
                End If
            End If
        Else
            If attackingIndividual = True Then
                a = bs.FindVarValue(1071)
                If a > 0 Then
                    Return True
                End If
            End If
            If defendingIndividual = True Then
                a = bs.FindVarValue(1171)
                If a > 0 Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Builds every tally in two passes over the steps. The first pass finds each unit's first and
    ''' last rounds; the second reads start and end troop stats, outcomes and the type 31 combat
    ''' results with their modifiers. It then averages the per-troop figures and sorts the troop
    ''' lists. The report must not change afterwards, because dostuff and the builders only reformat
    ''' these fields.
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass, ByRef tBattleReportRef As BattleReportClass)
        MyBase.New(tGame, 1280, 768, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)
        battleReportRef = tBattleReportRef

        ' Stored mode and side start at 1 (Overview, Attacker) when unset, so dostuff always
        ' highlights one button of each group.
        If game.EditObj.battleReport_Mode < 1 Then
            game.EditObj.battleReport_Mode = 1
        End If
        If game.EditObj.battleReport_Side < 1 Then
            game.EditObj.battleReport_Side = 1
        End If

        Dim i As Integer
        With battleReportRef
            ' The step of type 2 carries the battle result; its round is kept here.
            Dim bs As BattleStepClass = .FindBattleStepObject(2)
            victoryRound = bs.BattleRound

            bs = .FindBattleStepObject(1)
            Dim j As Integer
            Dim k As Integer
            Dim m As Integer
            Dim m2 As Integer
            Dim s As String
            Dim unitId As Integer
            Dim unitId2 As Integer
            Dim id1 As Integer
            Dim id2 As Integer
            Dim side As Integer
            Dim bs1Index As Integer
            Dim bs2Index As Integer
            Dim typeIndex As Integer
            Dim keepEntr As Integer
            Dim stepId As Integer
            Dim entr As Integer
            Dim prevEntr As Integer
            Dim outcome As Integer
            Dim varNr As Integer

            ' Step type 1 holds the attacking regime (105) and defending regime (106); a missing
            ' step gives -1 for both, which matches no regime.
            Dim attackRegimeId As Integer = If(IsNothing(bs), -1, bs.FindVarValue(105))
            Dim defendRegimeId As Integer = If(IsNothing(bs), -1, bs.FindVarValue(106))
            ' The viewer is found by comparing those ids with the current regime: product 7 uses
            ' EditObj.RealTurn and other products use Data.Turn. If both ids match, the defender
            ' check runs last and wins.
            viewerAttacker = -1
            If game.Data.Product = 7 Then
                If attackRegimeId = game.Data.RegimeObj(game.EditObj.RealTurn).id Then
                    viewerAttacker = 1
                End If
                If defendRegimeId = game.Data.RegimeObj(game.EditObj.RealTurn).id Then
                    viewerAttacker = 0
                End If
            Else
                If attackRegimeId = game.Data.RegimeObj(game.Data.Turn).id Then
                    viewerAttacker = 1
                End If
                If defendRegimeId = game.Data.RegimeObj(game.Data.Turn).id Then
                    viewerAttacker = 0
                End If
            End If

            ' The lists are created before the missing-header exit, so the text builders and
            ' dostuff still find empty lists when there is no type 1 step.
            UnitList = New SimpleList
            TroopsList(0) = New SimpleList
            TroopsList(1) = New SimpleList
            UnitTroopsList = New SimpleList
            totTroopsList(0) = New SimpleList
            totTroopsList(1) = New SimpleList
            troopModListAtt(0) = New SimpleStringList
            troopModListAtt(1) = New SimpleStringList
            troopModListHp(0) = New SimpleStringList
            troopModListHp(1) = New SimpleStringList
            If IsNothing(bs) Then
                dostuff()
                Exit Sub
            End If

            ' First pass: each type 12 step after round 0 registers its unit once, with its side
            ' from the unit's type 11 step (variable 301) and the step index in Data2; later steps
            ' of the same unit only raise Data3.
            For i = 0 To .battleStepCounter
                bs = .battleSteps(i)
                If bs.Type = 12 And bs.BattleRound > 0 Then
                    unitId = bs.FindVarValue(400)
                    m = UnitList.FindNr(unitId, -1, -1, -1, -1, -1)
                    If m = -1 Then
                        side = .FindBattleStepObject(11, 300, unitId).FindVarValue(301)
                        UnitList.Add(unitId, 0, side, i, 0, 0, 0, False, False)
                        UnitList.Data2(UnitList.Counter) = i
                        ' A unit on the viewer's own side is always reportable; an enemy unit is
                        ' marked in the second pass only once a visible step is found for it.
                        If side = 0 And viewerAttacker = 0 Then
                            UnitList.Data4(UnitList.Counter) = 1
                        End If
                        If side = 1 And viewerAttacker = 1 Then
                            UnitList.Data4(UnitList.Counter) = 1
                        End If
                    Else
                        If i > UnitList.Data3(m) Then
                            UnitList.Data3(m) = i
                        End If
                    End If
                End If
            Next

            ' Second pass, per unit: the first and last step indexes are turned into battle
            ' rounds, then every step owned by the unit (variable 587) is checked against those
            ' rounds.
            For i = 0 To UnitList.Counter
                unitId = UnitList.Id(i)
                side = UnitList.Data1(i)
                bs1Index = UnitList.Data2(i)
                bs2Index = UnitList.Data3(i)
                ' A unit seen in one type 12 step keeps its Data3 from the Add call, which can be
                ' below Data2, so the last index falls back to the first and start and end use the
                ' same round.
                If bs2Index < bs1Index Then bs2Index = bs1Index
                bs1Index = .battleSteps(bs1Index).BattleRound
                bs2Index = .battleSteps(bs2Index).BattleRound

                For j = 0 To .battleStepCounter
                    bs = .battleSteps(j)
                    id2 = bs.FindVarValue(587)
                    ' Variable 500 identifies one troop across rounds; the type 21 and type 22
                    ' steps of the same troop share it.
                    id1 = bs.FindVarValue(500)

                    If id2 = unitId Then
                        ' Start stats come from type 21 steps in the unit's first round only.
                        If bs.Type = 21 And bs.BattleRound = bs1Index Then
                            Dim canSeeIt As Boolean = False
                            If canWeSeeBattleStepType21or22(bs) = True Then
                                canSeeIt = True
                            End If
                            ' When the type 21 step is hidden, any type 22 step of the same troop
                            ' (same variable 500) that is visible makes it count; the search stops
                            ' at the first one.
                            If canSeeIt = False Then
                                For m = 0 To .battleStepCounter
                                    If .battleSteps(m).FindVarValue(500) = id1 Then
                                        If .battleSteps(m).Type = 22 Then
                                            Dim bs3 As BattleStepClass = .battleSteps(m)
                                            If canWeSeeBattleStepType21or22(bs3) = True Then
                                                canSeeIt = True
                                            End If
                                            If canSeeIt = True Then
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                            ' A visible troop adds readiness (501), morale (502), experience (503)
                            ' and entrenchment (504) to the side, type and unit slots, and one to
                            ' each count; these sums become averages after both passes.
                            If canSeeIt = True Then
                                startRdn(side) += bs.FindVarValue(501)
                                startMor(side) += bs.FindVarValue(502)
                                startXp(side) += bs.FindVarValue(503)
                                startEntr(side) += bs.FindVarValue(504)
                                startQty(side) += 1
                                ' Variable 580 is the troop type id, turned into an index into
                                ' SFTypeObj; for example index 5 goes to slot 1005 for an attacker
                                ' and 21005 for a defender.
                                typeIndex = game.HandyFunctionsObj.GetSFTypeByID(bs.FindVarValue(580))
                                totTroopsList(side).AddWeight(typeIndex, 1, 0, 0, 0, 0, 0, True, False, False)
                                typeIndex += 1000
                                If side = 0 Then typeIndex += 20000
                                startRdn(typeIndex) += bs.FindVarValue(501)
                                startMor(typeIndex) += bs.FindVarValue(502)
                                startXp(typeIndex) += bs.FindVarValue(503)
                                startEntr(typeIndex) += bs.FindVarValue(504)
                                startQty(typeIndex) += 1
                                troopsInitial(side) += 1
                                troopsInitial(typeIndex) += 1
                                ' Unit slots sit at 100 + unit id and share the arrays with the
                                ' type slots at 1000 and up.
                                troopsInitial(100 + unitId) += 1
                                startRdn(100 + unitId) += bs.FindVarValue(501)
                                startMor(100 + unitId) += bs.FindVarValue(502)
                                startXp(100 + unitId) += bs.FindVarValue(503)
                                startEntr(100 + unitId) += bs.FindVarValue(504)
                                startQty(100 + unitId) += 1
                                ' Seeing any troop of the unit makes it reportable even when it
                                ' belongs to the enemy.
                                m = UnitList.FindNr(unitId, -1, -1, -1, -1, -1)
                                If m > -1 Then
                                    UnitList.Data4(m) = 1
                                End If
                            Else
                                ' Hidden troops still count toward the side's total, under type
                                ' -1, so the Mods and Troops views can show an Unknown block.
                                totTroopsList(side).AddWeight(-1, 1, 0, 0, 0, 0, 0, True, False, False)
                            End If

                        End If
                        ' End entrenchment comes from the unit's last round. A troop is left out
                        ' when its entrenchment there is higher than in its type 22 step of the
                        ' round before, so a rise is not reported as the end value.
                        If bs.Type = 22 And bs.BattleRound = bs2Index Then
                            If canWeSeeBattleStepType21or22(bs) = True Then
                                keepEntr = 1
                                stepId = bs.FindVarValue(500)
                                entr = bs.FindVarValue(504)
                                For m = 0 To .battleStepCounter
                                    If .battleSteps(m).Type = 22 And .battleSteps(m).BattleRound = bs2Index - 1 Then
                                        id1 = .battleSteps(m).FindVarValue(500)
                                        If id1 = stepId Then
                                            prevEntr = .battleSteps(m).FindVarValue(504)
                                            If entr > prevEntr Then
                                                keepEntr = 0
                                            End If
                                        End If
                                    End If
                                Next
                                If keepEntr = 1 Then
                                    endEntr(side) += bs.FindVarValue(504)
                                    typeIndex = game.HandyFunctionsObj.GetSFTypeByID(bs.FindVarValue(580))
                                    typeIndex += 1000
                                    If side = 0 Then typeIndex += 20000
                                    endEntr(typeIndex) += bs.FindVarValue(504)
                                    endEntr(100 + unitId) += bs.FindVarValue(504)
                                End If
                            End If
                        End If

                        ' Other end stats and outcomes come from the visible type 22 steps of the
                        ' last round. endQty counts these troops and is later the divisor for all
                        ' four end averages, entrenchment included.
                        If bs.Type = 22 And bs.BattleRound = bs2Index Then
                            If canWeSeeBattleStepType21or22(bs) = True Then
                                endRdn(side) += bs.FindVarValue(501)
                                endMor(side) += bs.FindVarValue(502)
                                endXp(side) += bs.FindVarValue(503)
                                endQty(side) += 1
                                typeIndex = game.HandyFunctionsObj.GetSFTypeByID(bs.FindVarValue(580))
                                typeIndex += 1000
                                If side = 0 Then typeIndex += 20000
                                endRdn(typeIndex) += bs.FindVarValue(501)
                                endMor(typeIndex) += bs.FindVarValue(502)
                                endXp(typeIndex) += bs.FindVarValue(503)
                                endQty(typeIndex) += 1
                                endRdn(100 + unitId) += bs.FindVarValue(501)
                                endMor(100 + unitId) += bs.FindVarValue(502)
                                endXp(100 + unitId) += bs.FindVarValue(503)
                                endQty(100 + unitId) += 1
                                m = UnitList.FindNr(unitId, -1, -1, -1, -1, -1)
                                If m > -1 Then
                                    UnitList.Data4(m) = 1
                                End If

                                ' Outcome order: a positive 509 counts the troop as dead;
                                ' otherwise a positive 510 counts it as retreated and anything
                                ' else as still at the front, and both of those also count as
                                ' alive.
                                outcome = bs.FindVarValue(509)
                                If outcome > 0 Then
                                    troopsDead(side) += 1
                                    troopsDead(typeIndex) += 1
                                    troopsDead(100 + unitId) += 1
                                Else
                                    outcome = bs.FindVarValue(510)
                                    If outcome > 0 Then
                                        troopsRetreat(side) += 1
                                        troopsRetreat(typeIndex) += 1
                                        troopsRetreat(100 + unitId) += 1
                                    Else
                                        troopsFront(side) += 1
                                        troopsFront(typeIndex) += 1
                                        troopsFront(100 + unitId) += 1
                                    End If
                                    troopsAlive(side) += 1
                                    troopsAlive(typeIndex) += 1
                                    troopsAlive(100 + unitId) += 1
                                End If
                            End If
                        End If

                    End If
                Next
            Next

            ' Sums become averages by dividing by the troop count in each slot. Slots with no
            ' troops keep their zero sums, so the Overview tests startQty before showing numbers.
            i = startRdn.GetUpperBound(0) - 1
            For j = 0 To i
                If startQty(j) > 0 Then
                    ' The quotient is stored back into an Integer array, so the average is rounded
                    ' to a whole number; readiness 150 over 4 troops gives 37.5, stored as 38.
                    startRdn(j) /= CDbl(startQty(j))
                    startMor(j) /= CDbl(startQty(j))
                    startXp(j) /= CDbl(startQty(j))
                    startEntr(j) /= CDbl(startQty(j))
                End If
            Next
            i = endRdn.GetUpperBound(0) - 1
            For j = 0 To i
                If endQty(j) > 0 Then
                    endRdn(j) /= CDbl(endQty(j))
                    endMor(j) /= CDbl(endQty(j))
                    endXp(j) /= CDbl(endQty(j))
                    endEntr(j) /= CDbl(endQty(j))
                End If
            Next

            ' Hit counts per side (first index) and troop type index shifted by one, so type -1
            ' has column 0: TByTroops counts hits made by a type and TomTroops hits taken by a
            ' type. They are the divisors for the modifier averages below.
            Dim TomTroops(2, 10 + game.Data.SFTypeCounter) As Integer
            Dim TByTroops(2, 10 + game.Data.SFTypeCounter) As Integer
            For j = 0 To .battleStepCounter
                bs = .battleSteps(j)
                ' Type 31 steps are single hits: 1000 and 2000 name the attacking and defending
                ' troop by their variable 500, and both troops' type 21 steps must name an owning
                ' unit (587) for the hit to count.
                If bs.Type = 31 Then
                    bs1Index = bs.FindVarValue(1000)
                    bs2Index = bs.FindVarValue(2000)
                    If .FindBattleStepObject(21, 500, bs1Index).HasVarValue(587) = True And .FindBattleStepObject(21, 500, bs2Index).HasVarValue(587) = True Then
                        id1 = .FindBattleStepObject(21, 500, bs1Index).FindVarValue(587)
                        id2 = .FindBattleStepObject(21, 500, bs2Index).FindVarValue(587)

                        unitId = .FindBattleStepObject(21, 500, bs1Index).FindVarValue(580)
                        unitId2 = .FindBattleStepObject(21, 500, bs2Index).FindVarValue(580)
                        ' A hit whose attacking or defending individual the viewer may not see
                        ' records that troop's type as -1 before the SFTypeObj lookup.
                        If canWeSeeBattleStepType31(bs, True, False) = False Then unitId = -1
                        If canWeSeeBattleStepType31(bs, False, True) = False Then unitId2 = -1

                        ' Variable 588 of each troop's type 21 step gives the side index (0 or 1)
                        ' used for every per-side array below.
                        m = .FindBattleStepObject(21, 500, bs1Index).FindVarValue(588)
                        m2 = .FindBattleStepObject(21, 500, bs2Index).FindVarValue(588)
                        unitId = game.HandyFunctionsObj.GetSFTypeByID(unitId)
                        unitId2 = game.HandyFunctionsObj.GetSFTypeByID(unitId2)
                        TomTroops(m2, unitId2 + 1) += 1
                        TByTroops(m, unitId + 1) += 1
                        ' Only counted hits raise the last combat round, so the Mods header
                        ' reports rounds in which visible or hidden hits were recorded.
                        If bs.BattleRound > lastCombatStepRound Then
                            lastCombatStepRound = bs.BattleRound
                        End If
                        ' Variable 1001 is the hit result: 1 and 3 are tallied per unit pair in
                        ' UnitTroopsList, and 0, 1, 3 and 4 are tallied per type pair in
                        ' TroopsList.
                        side = bs.FindVarValue(1001)

                        ' The four-key lookup adds to an existing row when present; a new row
                        ' starts with a count of 1 in the matching column and the round in Weight.
                        If side = 1 Then
                            k = UnitTroopsList.FindNrIncludingData1AndData3Minus1(id1, unitId, id2, unitId2, -1, -1)
                            If k > -1 Then
                                UnitTroopsList.Data4(k) += 1
                            Else
                                UnitTroopsList.Add(id1, bs.BattleRound, unitId, id2, unitId2, 1, 0, False, False)
                            End If
                        ElseIf side = 3 Then
                            k = UnitTroopsList.FindNrIncludingData1AndData3Minus1(id1, unitId, id2, unitId2, -1, -1)
                            If k > -1 Then
                                UnitTroopsList.Data5(k) += 1
                            Else
                                UnitTroopsList.Add(id1, bs.BattleRound, unitId, id2, unitId2, 0, 1, False, False)
                            End If
                        End If
                        ' Rows are keyed by attacker type and target type within the attacker's
                        ' side; a new row starts with the current hit in its result column, the
                        ' same column an existing row increments.
                        k = TroopsList(m).FindNrIncludingIdAndData1Minus1(unitId, unitId2, -1, -1, -1, -1)
                        If k = -1 Then
                            If side = 1 Then
                                TroopsList(m).Add(unitId, bs.BattleRound, unitId2, 0, 0, 0, 1, False, False)
                            End If
                            If side = 3 Then
                                TroopsList(m).Add(unitId, bs.BattleRound, unitId2, 0, 0, 1, 0, False, False)
                            End If
                            If side = 4 Then
                                TroopsList(m).Add(unitId, bs.BattleRound, unitId2, 0, 1, 0, 0, False, False)
                            End If
                            If side = 0 Then
                                TroopsList(m).Add(unitId, bs.BattleRound, unitId2, 1, 0, 0, 0, False, False)
                            End If
                        Else
                            If side = 1 Then
                                TroopsList(m).Data5(k) += 1
                            End If
                            If side = 3 Then
                                TroopsList(m).Data4(k) += 1
                            End If
                            If side = 4 Then
                                TroopsList(m).Data3(k) += 1
                            End If
                            If side = 0 Then
                                TroopsList(m).Data2(k) += 1
                            End If
                        End If
                        ' Attacker modifiers: names in string variables 1100 to 1160 with values
                        ' at the number plus 100. Names shorter than two characters and zero
                        ' values are skipped, and each name is summed per attacker type of side m.
                        For varNr = 1100 To 1160
                            s = bs.FindVarString(varNr)
                            If s.Length > 1 Then
                                i = bs.FindVarValue(varNr + 100)
                                If i <> 0 Then
                                    k = troopModListAtt(m).FindNrIncludingData1IsMinus1(s, unitId, -1, -1, -1, -1)
                                    If k = -1 Then
                                        troopModListAtt(m).Add(s, 0, unitId, i, 1, 0, 0, False, False)
                                    Else
                                        troopModListAtt(m).Data2(k) += i
                                        troopModListAtt(m).Data3(k) += 1
                                    End If
                                End If
                            End If
                        Next

                        ' Target modifiers use 2100 to 2160 with values at 2200 to 2260, keyed by
                        ' the target type and its side m2.
                        For varNr = 2100 To 2160
                            s = bs.FindVarString(varNr)
                            If s.Length > 1 Then
                                i = bs.FindVarValue(varNr + 100)
                                If i <> 0 Then
                                    k = troopModListHp(m2).FindNrIncludingData1IsMinus1(s, unitId2, -1, -1, -1, -1)
                                    If k = -1 Then
                                        troopModListHp(m2).Add(s, 0, unitId2, i, 1, 0, 0, False, False)
                                    Else
                                        troopModListHp(m2).Data2(k) += i
                                        troopModListHp(m2).Data3(k) += 1
                                    End If
                                End If
                            End If
                        Next

                    End If
                End If
            Next
            ' Each modifier sum is divided by all hits of that type, not only by the hits where it
            ' appeared: a +20 seen in 3 of 6 hits sums to 60 and averages to 10. The result is
            ' rounded back into the integer list.
            For i = 0 To 1
                For j = 0 To troopModListAtt(i).Counter
                    If troopModListAtt(i).Data3(j) >= 1 Then
                        If troopModListAtt(i).Data1(j) >= -1 Then
                            If TByTroops(i, troopModListAtt(i).Data1(j) + 1) > 0 Then
                                troopModListAtt(i).Data2(j) /= CDbl(TByTroops(i, troopModListAtt(i).Data1(j) + 1))
                            End If
                        End If
                    End If
                Next
                For j = 0 To troopModListHp(i).Counter
                    If troopModListHp(i).Data3(j) >= 1 Then
                        If troopModListHp(i).Data1(j) >= -1 Then
                            If TomTroops(i, troopModListHp(i).Data1(j) + 1) > 0 Then
                                troopModListHp(i).Data2(j) /= CDbl(TomTroops(i, troopModListHp(i).Data1(j) + 1))
                            End If
                        End If
                    End If
                Next
            Next

            ' Each side's troop type list is put in reverse order of its weight, which sets the
            ' order of the type blocks in the Troops and Mods views.
            For i = 0 To 1
                totTroopsList(i).ReverseSortHighSpeed(False)
            Next

        End With

        dostuff()
    End Sub
    ''' <summary>
    ''' Tooltip comes first from a subpart under the cursor that has a description; if none applies,
    ''' the first mouse rectangle hit supplies title and text.
    ''' </summary>
    Public Overrides Sub HandleToolTip(ByVal x As Integer, ByVal y As Integer)
        MyBase.HandleToolTip(x, y)
        If SubPartCounter > -1 Then
            Dim i As Integer
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then

                        ' The subpart gets coordinates relative to its own corner and fills its
                        ' Descript; an empty description falls through to the next subpart.
                        SubPartList(i).DescriptInfo(x - SubPartX(i), y - SubPartY(i))
                        If SubPartList(i).Descript > "" Then
                            game.EditObj.TipButton = True
                            game.EditObj.TipTitle = ""
                            game.EditObj.TipText = SubPartList(i).Descript
                            Exit Sub
                        End If
                    End If
                End If
            Next
        End If

        Dim j As Integer
        For j = 0 To MouseCounter
            If x > MouseRect(j).X And x < MouseRect(j).X + MouseRect(j).Width Then
                If y > MouseRect(j).Y And y < MouseRect(j).Y + MouseRect(j).Height Then
                    ' Only rectangles with positive MouseData set TipButton; any hit rectangle
                    ' still sets title and text and ends the search.
                    If MouseData(j) > 0 Then
                        game.EditObj.TipButton = True
                    End If
                    game.EditObj.TipTitle = MouseTitle(j)
                    game.EditObj.TipText = MouseText(j)
                    Exit Sub
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the whole window. It removes the old buttons and text area, draws the background,
    ''' the left menu and the title, then adds the buttons with the current mode and side shown as
    ''' selected, and the text area filled from MakeBattleReport. Every click that changes mode or
    ''' side calls it again.
    ''' </summary>
    Sub dostuff()

        ' Each subpart is removed before its id is reset to 0, so repeated calls leave one copy of
        ' each control.
        If okid > 0 Then
            RemoveSubPart(okid)
            okid = 0
        End If
        If TAid > 0 Then
            RemoveSubPart(TAid)
            TAid = 0
        End If

        If but1id > 0 Then
            RemoveSubPart(but1id)
            but1id = 0
        End If
        If but2id > 0 Then
            RemoveSubPart(but2id)
            but2id = 0
        End If
        If but3id > 0 Then
            RemoveSubPart(but3id)
            but3id = 0
        End If
        If but4id > 0 Then
            RemoveSubPart(but4id)
            but4id = 0
        End If
        If but5id > 0 Then
            RemoveSubPart(but5id)
            but5id = 0
        End If

        If but11id > 0 Then
            RemoveSubPart(but11id)
            but11id = 0
        End If
        If but12id > 0 Then
            RemoveSubPart(but12id)
            but12id = 0
        End If

        Dim g As System.Drawing.Graphics
        Dim s As String
        Dim sizef As New System.Drawing.SizeF
        ' A fresh background replaces the old picture; BackBitmap keeps a copy of the frame before
        ' the buttons and text are drawn.
        NewBackGroundAndClearAll(useWidth, useHeight, -1)
        g = Graphics.FromImage(OwnBitmap)
        DrawMod.DrawMessFrame(OwnBitmap, g, 0, 0, useWidth, useHeight, -1)
        BackBitmap = OwnBitmap.Clone

        ' Dark translucent panel behind the left-hand mode and side buttons, 140 wide and 718 high
        ' from (20,20).
        DrawMod.DrawBlock(g, 20, 20, 140, 718, 0, 0, 0, 128)

        Dim l As Integer
        Dim i As Integer
        Dim w, h As Integer
        Dim mode As Integer
        Dim ob As SubPartClass
        Dim x As Integer

        w = 30
        h = 30

        DrawMod.DrawTextColouredBradatro(g, "Mode", game.BradatroFont4, w, h, Color.White, False)
        h += 22

        ' mode 0 marks the button matching the stored setting and is passed both to the button's
        ' selected flags and to AddSubPart; every other button gets 1.
        mode = 1
        If game.EditObj.battleReport_Mode = 1 Then mode = 0
        but1id = AddSubPart(New TextButtonPartClass("Overview", 120, "", OwnBitmap, w, h, mode = 0, mode = 0, 35, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), w, h, 120, 35, mode)
        h += 35

        mode = 1
        If game.EditObj.battleReport_Mode = 2 Then mode = 0
        but2id = AddSubPart(New TextButtonPartClass("Units", 120, "", OwnBitmap, w, h, mode = 0, mode = 0, 35, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), w, h, 120, 35, mode)
        h += 35

        mode = 1
        If game.EditObj.battleReport_Mode = 3 Then mode = 0
        but3id = AddSubPart(New TextButtonPartClass("Troops", 120, "", OwnBitmap, w, h, mode = 0, mode = 0, 35, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), w, h, 120, 35, mode)
        h += 35

        mode = 1
        If game.EditObj.battleReport_Mode = 4 Then mode = 0
        but4id = AddSubPart(New TextButtonPartClass("Mods", 120, "", OwnBitmap, w, h, mode = 0, mode = 0, 35, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), w, h, 120, 35, mode)
        ' The larger gap separates the mode group from the side group.
        h += 50

        DrawMod.DrawTextColouredBradatro(g, "Side", game.BradatroFont4, w, h, Color.White, False)
        h += 22

        mode = 1
        If game.EditObj.battleReport_Side = 1 Then mode = 0
        but11id = AddSubPart(New TextButtonPartClass("Attacker", 120, "", OwnBitmap, w, h, mode = 0, mode = 0, 35, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), w, h, 120, 35, mode)
        h += 35

        mode = 1
        If game.EditObj.battleReport_Side = 2 Then mode = 0
        but12id = AddSubPart(New TextButtonPartClass("Defender", 120, "", OwnBitmap, w, h, mode = 0, mode = 0, 35, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), w, h, 120, 35, mode)

        DrawMod.DrawTextColouredBradatro(g, "BATTLE REPORT CONSOLE", game.BradatroFont4, 180, 18, Color.White, False)


        ' The text is rebuilt on each redraw, because the mode and side can change between calls.
        s = MakeBattleReport()
        ' The text area sits right of the menu at (180,20) and is 1070 by 640 pixels.
        TAid = AddSubPart(New TextAreaClass2(game, 1070, 32, game.shadowFontConsole2, s, 20, OwnBitmap, 180, 20, False, False, 0, False, 0, 0, 0, 0, True, False, False, True, False, False), 180, 20, 1070, 640, 0)

        ' Centres the 200-pixel BACK button 70 pixels right of the window's middle: 1280 / 2 - 100
        ' + 70 = 610.
        x = CInt(useWidth / 2 - 100 + 70)

        ' BACK sits 50 pixels above the bottom edge; its tooltip text says a key press also
        ' returns, which HandleKeyup provides.
        okid = AddSubPart(New TextButtonPartClass("BACK", 200, "Click to return to regular combat screen" & vbNewLine & "Or press any key instead.", OwnBitmap, x, useHeight - 50, False, False, 30, 13, game.BradatroFont4, True, True, "", Nothing, False, 0, 0, 0, 0, ""), x, useHeight - 50, 200, 30, 1)
        g.Dispose()

    End Sub

    ''' <summary>
    ''' Returns the header plus the section for the stored mode; modes 4 and 5 both use the Mods
    ''' builder, 5 with its all flag set. Without a type 1 step it returns a fixed apology line
    ''' instead.
    ''' </summary>
    Function MakeBattleReport() As String
        Dim s As String = "Battle Report" & vbNewLine

        With battleReportRef
            Dim bs As BattleStepClass = .FindBattleStepObject(1)
            If IsNothing(bs) Then
                s = "Invalid Report. Our aplogies."
                Return s
            End If

            Dim j As Integer
            Dim x As Integer

            Dim attackRegimeId As Integer = bs.FindVarValue(105)
            Dim defendRegimeId As Integer = bs.FindVarValue(106)
            ' Sets viewerIs from the regime ids with the same rule the constructor uses for
            ' viewerAttacker.
            viewerIs = -1
            If game.Data.Product = 7 Then
                If attackRegimeId = game.Data.RegimeObj(game.EditObj.RealTurn).id Then
                    viewerIs = 1
                End If
                If defendRegimeId = game.Data.RegimeObj(game.EditObj.RealTurn).id Then
                    viewerIs = 0
                End If
            Else
                If attackRegimeId = game.Data.RegimeObj(game.Data.Turn).id Then
                    viewerIs = 1
                End If
                If defendRegimeId = game.Data.RegimeObj(game.Data.Turn).id Then
                    viewerIs = 0
                End If
            End If

            ' The header replaces the initial title line.
            s = MakeBattleReport_Header()
            s += vbNewLine

            If game.EditObj.battleReport_Mode = 1 Then
                s += MakeBattleReport_Overview(game.EditObj.battleReport_Side)
            ElseIf game.EditObj.battleReport_Mode = 2 Then
                s += MakeBattleReport_Units(game.EditObj.battleReport_Side, False)
            ElseIf game.EditObj.battleReport_Mode = 3 Then
                s += MakeBattleReport_Troops(game.EditObj.battleReport_Side)
            ElseIf game.EditObj.battleReport_Mode = 4 Then
                s += MakeBattleReport_Mods(game.EditObj.battleReport_Side, False)
            ElseIf game.EditObj.battleReport_Mode = 5 Then
                s += MakeBattleReport_Mods(game.EditObj.battleReport_Side, True)
            End If
        End With

        Return s
    End Function

    ''' <summary>
    ''' Two troop tables, the chosen side first and then the other, followed by a two-column
    ''' comparison of average start and end stats. Side 2 (defender) is mapped to index 0 to match
    ''' the side slots of the stat arrays.
    ''' </summary>
    Function MakeBattleReport_Overview(ByVal side As Integer) As String
        If side = 2 Then side = 0
        Dim j As Integer

        ' Columns are 10 characters wide and the type name column 30, built by padding each value
        ' with Space.
        Dim spacer As String = Space(10)
        Dim spacercount As Integer = 10

        Dim s As String
        Dim st As String
        Dim billi As String
        Dim x As Integer
        Dim i As Integer
        Dim l As Integer
        Dim m, n, o, p As Integer
        Dim total As Integer
        Dim alive As Integer

        Dim totInitial As Integer
        Dim totFront As Integer
        Dim totDead As Integer
        Dim totRetreat As Integer
        Dim totAlive As Integer

        ' side2 is the opposite side, used for the second table and the right half of the
        ' comparison.
        Dim side1 As Integer = side
        Dim side2 As Integer
        If side = 0 Then side2 = 1
        If side = 1 Then side2 = 0

        s = ""
        For j = 1 To 2
            If j = 2 Then
                s += vbNewLine
            End If
            If j = 1 Then side = side1
            If j = 2 Then side = side2
            If side = 1 Then
                s += "ATTACKER" & vbNewLine
            End If
            If side = 0 Then
                s += "DEFENDER" & vbNewLine
            End If
            ' Header row padding: 30 - 9 after "TROOPTYPE" and 10 minus each label's length after
            ' the others, so labels line up with the values below.
            s += "TROOPTYPE" & Space(spacercount + spacercount + spacercount - 9) & "INITIAL" & Space(spacercount - 7) & "@FRONT" & Space(spacercount - 6) & "DEAD" & Space(spacercount - 4) & "RETREAT" & Space(spacercount - 7) & "ALIVE" & vbNewLine

            ' Selects the type slots of the side: 1000 + type for attackers, 21000 + type for
            ' defenders.
            x = 1000
            If side = 0 Then x += 20000
            totInitial = 0
            totFront = 0
            totDead = 0
            totRetreat = 0
            totAlive = 0

            Dim sl As New SimpleStringList
            ' Starts at -1 so troops of unknown type (slot 999 or 20999) get a row named Unknown.
            For m = -1 To game.Data.SFTypeCounter
                n = x + m
                If troopsInitial(n) > 0 Then
                    ' Each counted entry stands for Ratio men of its type; the Unknown row uses a
                    ' ratio of 1.
                    o = 1
                    If m >= 0 Then
                        st = game.Data.SFTypeObj(m).Name
                        o = game.Data.SFTypeObj(m).Ratio
                    Else
                        st = "Unknown"
                    End If
                    ' Shown numbers are entries times ratio: 4 entries of a type with Ratio 10
                    ' show 40.
                    p = troopsInitial(n) * o
                    l = troopsFront(n) * o
                    total = troopsDead(n) * o
                    i = troopsRetreat(n) * o
                    alive = troopsAlive(n) * o
                    totInitial += p
                    totFront += l
                    totDead += total
                    totRetreat += i
                    totAlive += alive

                    ' Names are cut to 28 characters so the name column keeps at least two spaces
                    ' of padding.
                    If st.Length > spacercount + spacercount + spacercount - 2 Then
                        st = Left(st, spacercount + spacercount + spacercount - 2)
                    End If
                    billi = st & Space(spacercount + spacercount + spacercount - st.Length)
                    billi += p.ToString & Space(spacercount - p.ToString.Length)
                    billi += l.ToString & Space(spacercount - l.ToString.Length)
                    billi += total.ToString & Space(spacercount - total.ToString.Length)
                    billi += i.ToString & Space(spacercount - i.ToString.Length)
                    billi += alive.ToString & Space(spacercount - alive.ToString.Length)

                    ' Rows are collected with the dead count as weight and reverse sorted on it
                    ' before printing.
                    sl.Add(billi, total, 0, 0, 0, 0, 0, True, False)
                End If
            Next
            sl.ReverseSortHighSpeed(False)
            Dim allDead As Boolean = False
            ' No visible type at all prints a single Unknown row of question marks and no TOTAL
            ' line.
            If sl.Counter = -1 Then
                allDead = True
                st = "Unknown"
                billi = st & Space(spacercount + spacercount + spacercount - "Unknown".Length)
                billi += "?" & Space(spacercount - "?".Length)
                billi += "?" & Space(spacercount - "?".Length)
                billi += "?" & Space(spacercount - "?".Length)
                billi += "?" & Space(spacercount - "?".Length)
                billi += "?" & Space(spacercount - "?".Length)

                sl.Add(billi, 0, 0, 0, 0, 0, 0, True, False)
            End If
            For m = 0 To sl.Counter
                s += sl.Id(m) & vbNewLine
            Next
            ' TOTAL sums the scaled figures of all rows and prints them in brackets; the padding
            ' is reduced by two for the brackets.
            If allDead = False Then
                st = "TOTAL"
                x = totInitial
                n = totFront
                o = totDead
                p = totRetreat
                l = totAlive


                s += st & Space(spacercount + spacercount + spacercount - st.Length)
                s += "(" & x.ToString & ")" & Space(spacercount - 2 - x.ToString.Length)
                s += "(" & n.ToString & ")" & Space(spacercount - 2 - n.ToString.Length)
                s += "(" & o.ToString & ")" & Space(spacercount - 2 - o.ToString.Length)
                s += "(" & p.ToString & ")" & Space(spacercount - 2 - p.ToString.Length)
                s += "(" & l.ToString & ")" & Space(spacercount - 2 - l.ToString.Length)
                s += vbNewLine
            End If
        Next
        ' The comparison uses the chosen side on the left and the opposite side on the right, with
        ' the averages from the constructor.
        side = side1
        s += vbNewLine
        If side = 1 Then
            s += "ATTACKER" & Space(6)
        Else
            s += "DEFENDER" & Space(6)
        End If
        s += "START" & Space(spacercount - 5) & "END" & Space(spacercount + spacercount - 3)

        If side2 = 1 Then
            s += "ATTACKER" & Space(6)
        Else
            s += "DEFENDER" & Space(6)
        End If
        s += "START" & Space(spacercount - 5) & "END" & vbNewLine

        ' Averages are shown only when the side had at least one visible starting troop; otherwise
        ' both its start and end columns show a question mark.
        m = startRdn(side)
        n = endRdn(side)
        o = startRdn(side2)
        p = endRdn(side2)
        If startQty(side) < 1 Then
            s += "Readiness" & Space(5) & "?" & Space(spacercount - "?".Length) & "?".ToString & Space(spacercount + spacercount - "?".Length)
        Else
            s += "Readiness" & Space(5) & m.ToString & Space(spacercount - m.ToString.Length) & n.ToString & Space(spacercount + spacercount - n.ToString.Length)
        End If
        If startQty(side2) < 1 Then
            s += "Readiness" & Space(5) & "?".ToString & Space(spacercount - "?".Length) & "?".ToString & vbNewLine
        Else
            s += "Readiness" & Space(5) & o.ToString & Space(spacercount - o.ToString.Length) & p.ToString & vbNewLine
        End If
        m = startXp(side)
        n = endXp(side)
        o = startXp(side2)
        p = endXp(side2)
        If startQty(side) < 1 Then
            s += "Experience" & Space(4) & "?" & Space(spacercount - "?".Length) & "?".ToString & Space(spacercount + spacercount - "?".Length)
        Else
            s += "Experience" & Space(4) & m.ToString & Space(spacercount - m.ToString.Length) & n.ToString & Space(spacercount + spacercount - n.ToString.Length)
        End If
        If startQty(side2) < 1 Then
            s += "Experience" & Space(4) & "?".ToString & Space(spacercount - "?".Length) & "?".ToString & vbNewLine
        Else
            s += "Experience" & Space(4) & o.ToString & Space(spacercount - o.ToString.Length) & p.ToString & vbNewLine
        End If

        m = startMor(side)
        n = endMor(side)
        o = startMor(side2)
        p = endMor(side2)
        If startQty(side) < 1 Then
            s += "Morale" & Space(8) & "?" & Space(spacercount - "?".Length) & "?".ToString & Space(spacercount + spacercount - "?".Length)
        Else
            s += "Morale" & Space(8) & m.ToString & Space(spacercount - m.ToString.Length) & n.ToString & Space(spacercount + spacercount - n.ToString.Length)
        End If
        If startQty(side2) < 1 Then
            s += "Morale" & Space(8) & "?".ToString & Space(spacercount - "?".Length) & "?".ToString & vbNewLine
        Else
            s += "Morale" & Space(8) & o.ToString & Space(spacercount - o.ToString.Length) & p.ToString & vbNewLine
        End If

        m = startEntr(side)
        n = endEntr(side)
        o = startEntr(side2)
        p = endEntr(side2)
        If startQty(side) < 1 Then
            s += "Entrenchment" & Space(2) & "?" & Space(spacercount - "?".Length) & "?".ToString & Space(spacercount + spacercount - "?".Length)
        Else
            s += "Entrenchment" & Space(2) & m.ToString & Space(spacercount - m.ToString.Length) & n.ToString & Space(spacercount + spacercount - n.ToString.Length)
        End If
        If startQty(side2) < 1 Then
            s += "Entrenchment" & Space(2) & "?".ToString & Space(spacercount - "?".Length) & "?".ToString & vbNewLine
        Else
            s += "Entrenchment" & Space(2) & o.ToString & Space(spacercount - o.ToString.Length) & p.ToString & vbNewLine
        End If

        Return s
    End Function
    ''' <summary>
    ''' Lists every reportable unit of the chosen side with its kills, losses, retreat or
    ''' destruction events and, for attackers, AP spent. When not nested it then appends the same
    ''' listing for the other side by calling itself once with isNested True, which stops further
    ''' recursion.
    ''' </summary>
    Function MakeBattleReport_Units(ByVal side As Integer, Optional ByVal isNested As Boolean = False) As String
        ' Side 2 (defender) maps to side index 0 as in the other builders.
        If side = 2 Then side = 0
        Dim s As String = ""

        With battleReportRef
            Dim hadOne As Boolean = False
            Dim k1 As Integer
            Dim k2 As Integer
            Dim unitId As Integer
            Dim m As Integer
            Dim i As Integer
            Dim j As Integer
            Dim bs As BattleStepClass
            Dim unitName As String
            Dim reportUnits As New SimpleList
            ' Units come from type 11 steps (unit id 300, side 301) and are kept only when the
            ' constructor marked them reportable in UnitList.
            For m = 0 To .battleStepCounter
                If .battleSteps(m).Type = 11 Then
                    unitId = .battleSteps(m).FindVarValue(300)
                    If UnitList.FindData(unitId, 4) > 0 Then
                        reportUnits.Add(unitId, 0, .battleSteps(m).FindVarValue(301), 0, 0, 0, 0, False, False)
                    End If
                End If
            Next

            hadOne = False
            ' A blank line separates units after the first one found for the side.
            For m = 0 To reportUnits.Counter
                If reportUnits.Data1(m) = side Then
                    If hadOne = True Then
                        s += vbNewLine
                    End If
                    hadOne = True
                    bs = .FindBattleStepObject(11, 300, reportUnits.Id(m))
                    unitName = bs.FindVarString(304)
                    ' A positive variable 308 changes a defending unit's label to the intercept
                    ' fire label; attacking units always use the attacking label.
                    Dim was310 As Integer = bs.FindVarValue(308)

                    If reportUnits.Data1(m) = 1 Then
                        s += "ATTACKING UNIT: "
                    Else
                        If was310 > 0 Then
                            s += "DEFENSIVE INTERCEPT FIRE UNIT: "
                        Else
                            s += "DEFENDING UNIT: "
                        End If
                    End If
                    s += unitName
                    ' Variables 302 and 303 are printed as a coordinate pair after the name, and
                    ' 305 as the slot within a multi-part historical unit.
                    Dim targetId As Integer = bs.FindVarValue(302)
                    Dim targetIndex As Integer = bs.FindVarValue(303)
                    Dim targetSlot As Integer = bs.FindVarValue(305)
                    Dim unitTypeId As Integer = bs.FindVarValue(304)
                    ' Variable 304 is looked up as a historical unit; counting its SubParts
                    ' entries above -1 gives the part count. A unit in slot 0 of 3 parts shows
                    ' "[1/3]".
                    If unitTypeId > 0 Then
                        Dim uid As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(unitTypeId)
                        If uid > -1 Then
                            j = 0
                            For i = 0 To 9
                                If game.Data.HistoricalUnitObj(uid).SubParts(i) > -1 Then
                                    j += 1
                                End If
                            Next
                            If j > 1 Then
                                s += " [" & (targetSlot + 1).ToString & "/" & j.ToString & "]"
                            End If
                        End If
                    End If
                    s += " (" & targetId.ToString & "," & targetIndex.ToString & ")"
                    s += vbNewLine

                    Dim bs31 As BattleStepClass = Nothing
                    Dim sidefound As Boolean = False
                    Dim real18 As Boolean = False
                    Dim endFound As Boolean = False
                    Dim l18 As New SimpleList
                    Dim r18 As New SimpleList
                    Dim l6 As New SimpleList
                    Dim r6 As New SimpleList

                    ' UnitTroopsList rows where this unit attacked feed the kill lists, keyed by
                    ' target type with the result-1 count as weight; rows where it was the target
                    ' feed the loss lists keyed by its own troop type.
                    For k1 = 0 To UnitTroopsList.Counter
                        If UnitTroopsList.Id(k1) = reportUnits.Id(m) Then
                            If UnitTroopsList.Data4(k1) > 0 Then
                                l6.AddWeight(UnitTroopsList.Data3(k1), UnitTroopsList.Data4(k1), 0, 0, 0, 0, 0, True, False, False)
                                l18.AddWeight(UnitTroopsList.Data3(k1), UnitTroopsList.Data4(k1), 0, 0, 0, 0, 0, True, False, False)
                            End If
                        Else
                            ' A row whose attacker is this unit goes only to the kill side, even
                            ' if the unit also appears as its target.
                            If UnitTroopsList.Data2(k1) = reportUnits.Id(m) Then
                                If UnitTroopsList.Data4(k1) > 0 Then
                                    r6.AddWeight(UnitTroopsList.Data3(k1), UnitTroopsList.Data4(k1), 0, 0, 0, 0, 0, True, False, False)
                                    r18.AddWeight(UnitTroopsList.Data3(k1), UnitTroopsList.Data4(k1), 0, 0, 0, 0, 0, True, False, False)
                                End If
                            End If
                        End If
                    Next
                    ' The sorted copies give the print order; counts are read back from the
                    ' unsorted l6 and r6 lists by type.
                    l18.ReverseSortHighSpeed(False)
                    r18.ReverseSortHighSpeed(False)
                    sidefound = False
                    ' Type -1 (hidden troops) is skipped, and each count is scaled by the type's
                    ' Ratio, so 3 hits on a type with Ratio 5 reads "Killed 15 enemy".
                    For k2 = 0 To l18.Counter
                        unitId = l18.Id(k2)
                        If unitId > -1 Then
                            k1 = l6.FindNr(unitId, -1, -1, -1, -1, -1)
                            targetId = 0
                            If k1 > -1 Then
                                targetId = l6.Weight(k1) * game.Data.SFTypeObj(unitId).Ratio
                            End If
                            If targetId > 0 Then
                                s += "• Killed " & targetId.ToString & " enemy " & game.Data.SFTypeObj(unitId).Name & vbNewLine
                                sidefound = True
                            End If
                        End If
                    Next
                    ' Losses are printed the same way, with the unit's own troop type and its
                    ' Ratio.
                    For k2 = 0 To r18.Counter
                        targetSlot = r18.Id(k2)
                        If targetSlot > -1 Then
                            k1 = r6.FindNr(targetSlot, -1, -1, -1, -1, -1)
                            targetId = 0
                            If k1 > -1 Then
                                targetId = r6.Weight(k1) * game.Data.SFTypeObj(targetSlot).Ratio
                            End If
                            If targetId > 0 Then
                                s += "• " & targetId.ToString & " " & game.Data.SFTypeObj(targetSlot).Name & " lost." & vbNewLine
                                sidefound = True
                            End If
                        End If
                    Next

                    ' Type 12 steps of this unit are scanned in step order. Only the first
                    ' retreat-or-broken event (real18) and the first finish-or-destroyed event
                    ' (endFound) are printed; the last matching step is kept for the AP line.
                    For k1 = 0 To .battleStepCounter
                        If .battleSteps(k1).Type = 12 Then
                            bs = .battleSteps(k1)
                            unitTypeId = bs.FindVarValue(400)
                            If reportUnits.Id(m) = unitTypeId Then
                                Dim var405 As Integer = bs.FindVarValue(405)
                                Dim var406 As Integer = bs.FindVarValue(406)
                                Dim var407 As Integer = bs.FindVarValue(407)
                                Dim var408 As Integer = bs.FindVarValue(408)
                                ' A positive 405 prints Broken; otherwise 406 selects the retreat
                                ' text: 1 orderly, 2 out of AP, 5 panic, any other positive value
                                ' plain Retreat.
                                If (var406 > 0 Or var405 > 0) And real18 = False Then
                                    real18 = True
                                    If var405 > 0 Then
                                        s += "• Broken in Combat Round " & bs.BattleRound.ToString & vbNewLine
                                        sidefound = True
                                    Else
                                        If var406 = 1 Then
                                            s += "• Orderly Retreat in Combat Round " & bs.BattleRound.ToString & vbNewLine
                                            sidefound = True
                                        Else
                                            If var406 = 2 Then
                                                s += "• Ran out of AP in Combat Round " & bs.BattleRound.ToString & vbNewLine
                                                sidefound = True
                                            Else
                                                If var406 = 5 Then
                                                    s += "• Panick Retreat in Combat Round " & bs.BattleRound.ToString & vbNewLine
                                                    sidefound = True
                                                Else
                                                    s += "• Retreat in Combat Round " & bs.BattleRound.ToString & vbNewLine
                                                    sidefound = True
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                                ' A positive 407 is checked before 408, so a step carrying both
                                ' prints only the finished-retreat line.
                                If var407 > 0 And endFound = False Then
                                    endFound = True
                                    s += "• Retreat finished in Combat Round " & bs.BattleRound.ToString & vbNewLine
                                    sidefound = True
                                Else
                                    If var408 > 0 And endFound = False Then
                                        endFound = True
                                        s += "• Unit destroyed in Combat Round " & bs.BattleRound.ToString & vbNewLine
                                        sidefound = True
                                    End If
                                End If

                                ' Overwritten on each matching step, so it ends as the unit's last
                                ' type 12 step.
                                bs31 = bs

                            End If
                        End If
                    Next

                    ' Only attacking units get the AP line: 402 spent, 403 maximum and 401 move
                    ' cost, read from that last step.
                    If IsNothing(bs31) = False Then
                        If reportUnits.Data1(m) = 1 Then
                            Dim var401 As Integer = bs31.FindVarValue(401)
                            Dim var402 As Integer = bs31.FindVarValue(402)
                            Dim var403 As Integer = bs31.FindVarValue(403)
                            s += "• Spent " & var402.ToString & " AP of maximum " & var403.ToString & " AP (Move Cost=" & var401.ToString & ")" & vbNewLine
                            sidefound = True
                        End If
                    End If

                    ' A unit with nothing printed still gets a line saying no reports are
                    ' available.
                    If sidefound = False Then
                        s += "• No reports available" & vbNewLine
                    End If
                End If
            Next
            ' With no reportable unit on the side, a placeholder header and line are printed
            ' instead.
            If hadOne = False Then
                If side = 1 Then
                    s += "ATTACKING UNIT(s): Unknown"
                Else
                    s += "DEFENDING UNIT(s): Unknown"
                End If
                s += vbNewLine
                s += "• No reports available" & vbNewLine
            End If
        End With

        If isNested = False Then
            s += vbNewLine
            If side = 0 Then
                s += MakeBattleReport_Units(1, True)
            End If
            If side = 1 Then
                s += MakeBattleReport_Units(0, True)
            End If
        End If

        Return s
    End Function
    ''' <summary>
    ''' Per troop type of the chosen side, prints the combined attack and hitpoint modifier and then
    ''' the individual averaged modifiers in two 40-character columns. Types come from totTroopsList
    ''' in its sorted order and modifier values from the lists averaged in the constructor.
    ''' </summary>
    Function MakeBattleReport_Mods(ByVal side As Integer, ByVal all As Boolean) As String
        If side = 2 Then side = 0
        Dim s As String


        With battleReportRef
            Dim j As Integer
            Dim hadOne As Boolean = False
            Dim m, m1, rside As Integer
            Dim n As Integer
            Dim t As String
            Dim tt As String
            Dim st As String
            Dim i As Integer
            Dim ss As String
            Dim unitTypeId As Integer
            ' Marks types already printed; index is type + 1 so the Unknown type -1 uses slot 0.
            Dim sideFound(game.Data.SFTypeCounter + 1000) As Boolean

            rside = 0
            If side = 1 Then rside = 0
            If side = 0 Then rside = 1
            ' The header gives the highest counted combat round from the constructor.
            If side = 1 Then
                s = "Attacker's Average combat modifiers over " & lastCombatStepRound.ToString & " Combat Rounds." & vbNewLine & vbNewLine
            End If
            If side = 0 Then
                s = "Defender's Average combat modifiers over " & lastCombatStepRound.ToString & " Combat Rounds." & vbNewLine & vbNewLine
            End If
            For j = 0 To totTroopsList(side).Counter
                If sideFound(totTroopsList(side).Id(j) + 1) = False Then
                    If hadOne = True Then
                        s += vbNewLine
                    End If
                    hadOne = True
                    sideFound(totTroopsList(side).Id(j) + 1) = True
                    If totTroopsList(side).Id(j) > -1 Then
                        ' Count shown is the list weight times the type's Ratio, as in the other
                        ' views.
                        unitTypeId = totTroopsList(side).Weight(j) * game.Data.SFTypeObj(totTroopsList(side).Id(j)).Ratio
                        s += unitTypeId.ToString & "x " & game.Data.SFTypeObj(totTroopsList(side).Id(j)).Name & vbNewLine
                    Else
                        s += "Unknown" & vbNewLine
                    End If
                    ' Column headings are padded to 40 characters, the width used for the left
                    ' column below.
                    s += "IMPORTANT ATTACK MODS" & Space(40 - "IMPORTANT ATTACK MODS".Length) & "IMPORTANT HITPOINT MODS" & vbNewLine

                    Dim posmod As Integer
                    Dim negmod As Integer
                    Dim posmod2 As Integer
                    Dim negmod2 As Integer
                    Dim count As Integer


                    Dim sl As New SimpleStringList
                    Dim sl2 As New SimpleStringList
                    ' Total modifiers compound from 10000, which stands for 100.00 percent: +20
                    ' then -10 gives 10000 × 1.2 = 12000, then 12000 × 0.9 = 10800, printed as
                    ' (+8%). A factor below zero is clamped to zero.
                    Dim modatt As Integer = 10000
                    Dim modhp As Integer = 10000
                    For m = 0 To troopModListAtt(side).Counter
                        If totTroopsList(side).Id(j) = troopModListAtt(side).Data1(m) Then
                            sl.AddWeight(troopModListAtt(side).Id(m), troopModListAtt(side).Data2(m), 0, 0, 0, 0, 0, True, False)
                            ' Each step is rounded to an integer, so many small modifiers can
                            ' drift slightly from the exact product.
                            modatt = CInt(modatt * Math.Max(0, 100 + troopModListAtt(side).Data2(m)) / 100.0)
                        End If
                    Next

                    For m = 0 To troopModListHp(side).Counter
                        If totTroopsList(side).Id(j) = troopModListHp(side).Data1(m) Then
                            sl2.AddWeight(troopModListHp(side).Id(m), troopModListHp(side).Data2(m), 0, 0, 0, 0, 0, True, False)
                            modhp = CInt(modhp * Math.Max(0, 100 + troopModListHp(side).Data2(m)) / 100.0)
                        End If
                    Next

                    ss = ""
                    ss += "TOTAL MOD"
                    ss += Space(30 - "TOTAL MOD".Length)

                    ss += "("
                    ' The difference from 10000 divided by 100 gives whole percent; a plus sign is
                    ' added only above zero.
                    If CInt((modatt - 10000) / 100.0) > 0 Then
                        ss += "+"
                    End If
                    ss += CInt((modatt - 10000) / 100.0).ToString
                    ss += "%)"

                    ' Pads the attack part to 40 characters so the hitpoint total starts in the
                    ' right column; "TOTAL MOD" padded to 30 plus "(+8%)" is 35, so 5 spaces
                    ' follow.
                    ss += Space(40 - ss.Length)
                    ss += "TOTAL MOD"
                    ss += Space(30 - "TOTAL MOD".Length)

                    ss += "("
                    If CInt((modhp - 10000) / 100.0) > 0 Then
                        ss += "+"
                    End If
                    ss += CInt((modhp - 10000) / 100.0).ToString
                    ss += "%)"

                    s += ss & vbNewLine

                    Dim slL As New SimpleStringList
                    Dim slR As New SimpleStringList

                    Dim l6 As Integer = 2
                    ' l6 bounds both scans: the first covers indexes 0 to 99 of the sorted list,
                    ' the second the last 100 entries. Printed entries have their weight set to 0
                    ' so an entry inside both ranges is listed once.
                    l6 = 99
                    sl.ReverseSortHighSpeed(False)
                    ' Zero averages are skipped; names are cut to 28 characters and padded to 30
                    ' before the signed percent.
                    For m = 0 To Math.Min(l6, sl.Counter)
                        If sl.Weight(m) <> 0 Then
                            ss = ""
                            st = sl.Id(m)
                            If st.Length > 28 Then
                                st = Left(st, 28)
                            End If
                            ss += st
                            ss += Space(30 - st.Length)
                            st = sl.Weight(m)
                            If sl.Weight(m) > 0 Then st = "+" & st
                            st += "%"
                            ss += st
                            ' Zeroing the weight here is what stops the second scan from printing
                            ' the same line again.
                            sl.Weight(m) = 0
                            slL.Add(ss, 1, 0, 0, 0, 0, 0, False, False)
                        End If
                    Next
                    For m = Math.Max(0, sl.Counter - l6) To sl.Counter
                        If sl.Weight(m) <> 0 Then
                            ss = ""
                            st = sl.Id(m)
                            If st.Length > 28 Then
                                st = Left(st, 28)
                            End If
                            ss += st
                            ss += Space(30 - st.Length)
                            st = sl.Weight(m)
                            If sl.Weight(m) > 0 Then st = "+" & st
                            st += "%"
                            ss += st
                            sl.Weight(m) = 0
                            slL.Add(ss, 1, 0, 0, 0, 0, 0, False, False)
                        End If
                    Next
                    ' Hitpoint modifiers are sorted and listed with the same two scans into the
                    ' right column.
                    sl2.ReverseSortHighSpeed(False)
                    For m = 0 To Math.Min(l6, sl2.Counter)
                        If sl2.Weight(m) <> 0 Then
                            ss = ""
                            st = sl2.Id(m)
                            If st.Length > 28 Then
                                st = Left(st, 28)
                            End If
                            ss += st
                            ss += Space(30 - st.Length)
                            st = sl2.Weight(m)
                            If sl2.Weight(m) > 0 Then st = "+" & st
                            st += "%"
                            ss += st
                            sl2.Weight(m) = 0
                            slR.Add(ss, 1, 0, 0, 0, 0, 0, False, False)
                        End If
                    Next
                    For m = Math.Max(0, sl2.Counter - l6) To sl2.Counter
                        If sl2.Weight(m) <> 0 Then
                            ss = ""
                            st = sl2.Id(m)
                            If st.Length > 28 Then
                                st = Left(st, 28)
                            End If
                            ss += st
                            ss += Space(30 - st.Length)
                            st = sl2.Weight(m)
                            If sl2.Weight(m) > 0 Then st = "+" & st
                            st += "%"
                            ss += st
                            sl2.Weight(m) = 0
                            slR.Add(ss, 1, 0, 0, 0, 0, 0, False, False)
                        End If
                    Next
                    Dim had As Boolean = False
                    ' Joins the two columns row by row. When one column is empty, its first row
                    ' says no known modifiers; with both empty the loop runs from 0 to -1 and does
                    ' not execute, and the fallback below prints that text in both columns.
                    For m = 0 To Math.Max(slL.Counter, slR.Counter)
                        ss = ""
                        had = True
                        If slL.Counter >= m Then
                            ss += slL.Id(m)
                            ss += Space(40 - ss.Length)
                        Else
                            If m = 0 Then
                                ss += "No known modifiers"
                                ss += Space(40 - "No known modifiers".Length)
                            Else
                                ss += Space(40)
                            End If
                        End If
                        If slR.Counter >= m Then
                            ss += slR.Id(m)
                        Else
                            If m = 0 Then
                                ss += "No known modifiers"
                            End If
                        End If
                        s += ss & vbNewLine
                    Next
                    If had = False Then
                        ss = "No known modifiers"
                        ss += Space(40 - ss.Length)
                        ss += "No known modifiers"
                        s += ss & vbNewLine
                    End If

                End If
            Next
        End With

        Return s
    End Function
    ''' <summary>
    ''' Escape or Space acts like clicking the BACK button by sending a click one pixel inside its
    ''' rectangle through HandleMouseClick. Exceptions are caught and the plain return object is
    ''' used.
    ''' </summary>
    Public Overrides Function HandleKeyup(ByVal nr As Integer) As WindowReturnClass
        Dim ca As New WindowReturnClass
        Try
            If nr = Keys.Escape Or nr = Keys.Space Then
                If okid > 0 Then
                    ca = HandleMouseClick(SubPartX(SubpartNr(okid)) + 1, SubPartY(SubpartNr(okid)) + 1, 1)
                    ' The flag is set on the returned object after the simulated click.
                    ca.SetFlag(True)
                End If
            End If
        Catch ex As Exception
        End Try
        Return ca
    End Function
    ''' <summary>
    ''' For each troop type of the chosen side, lists every known target type with the counts of
    ''' misses, pins, retreats and kills from TroopsList, and a TOT.HITS column that adds pins,
    ''' retreats and kills but not misses.
    ''' </summary>
    Function MakeBattleReport_Troops(ByVal side As Integer) As String
        If side = 2 Then side = 0
        Dim s As String
        If side = 1 Then
            s = "Attacker's Hits & Misses scored on the different targets." & vbNewLine & vbNewLine
        End If
        If side = 0 Then
            s = "Defender's Hits & Misses scored on the different targets." & vbNewLine & vbNewLine
        End If


        With battleReportRef
            Dim j As Integer
            Dim k As Integer
            Dim hadOne As Boolean = False
            Dim m As Integer
            Dim n As Integer
            Dim t As String
            Dim i As Integer

            ' Marks printed types; index is type + 1 so type -1 uses slot 0.
            Dim sideFound(game.Data.SFTypeCounter + 1000) As Boolean


            ' rside is the opposite side index.
            Dim rside As Integer = 0
            If side = 1 Then rside = 0
            If side = 0 Then rside = 1

            For j = 0 To totTroopsList(side).Counter
                If totTroopsList(side).Id(j) >= -1 Then
                    If sideFound(totTroopsList(side).Id(j) + 1) = False Then
                        If hadOne = True Then
                            s += vbNewLine
                        End If
                        hadOne = True
                        sideFound(totTroopsList(side).Id(j) + 1) = True
                        m = 0
                        If totTroopsList(side).Id(j) > -1 Then
                            ' The block title shows the type's list weight times its Ratio; hidden
                            ' troops (type -1) get an Unknown Troops title without a count.
                            m = totTroopsList(side).FindWeight(totTroopsList(side).Id(j), -1, -1, -1, -1, -1) * game.Data.SFTypeObj(totTroopsList(side).Id(j)).Ratio
                            s += m.ToString & "x " & game.Data.SFTypeObj(totTroopsList(side).Id(j)).Name & vbNewLine
                        Else
                            s += "Unknown Troops" & vbNewLine
                        End If

                        ' Column headings match the widths used below: 30 for the target name and
                        ' 8 for each count.
                        s += "VS" & Space(28) & "MISS" & Space(4) & "PIN" & Space(5) & "RETR" & Space(4) & "KILL" & Space(4) & "TOT.HITS" & vbNewLine
                        Dim tm As Integer = 0
                        Dim tp As Integer = 0
                        Dim tr As Integer = 0
                        Dim [to] As Integer = 0
                        Dim te As Integer = 0
                        For k = 0 To TroopsList(side).Counter
                            If TroopsList(side).Id(k) >= -1 Then
                                ' Only rows whose attacker type matches the current block are
                                ' printed.
                                If totTroopsList(side).Id(j) = TroopsList(side).Id(k) Then
                                    ' Target type -1 (hidden target) rows are not printed, and
                                    ' their counts do not reach the block totals.
                                    If TroopsList(side).Data1(k) > -1 Then
                                        n = totTroopsList(rside).FindWeight(TroopsList(side).Data1(k), -1, -1, -1, -1, -1) * game.Data.SFTypeObj(TroopsList(side).Data1(k)).Ratio
                                        t = game.Data.SFTypeObj(TroopsList(side).Data1(k)).Name
                                        ' Names longer than 28 characters are cut to 18 before
                                        ' padding to 30.
                                        If t.Length > 28 Then
                                            t = Left(t, 18)
                                        End If
                                        s += t & Space(30 - t.Length)
                                        t = TroopsList(side).Data2(k).ToString
                                        tm += TroopsList(side).Data2(k)
                                        ' Zero counts print as a dash while their value still adds
                                        ' to the running totals.
                                        If TroopsList(side).Data2(k) < 1 Then
                                            t = "-"
                                        End If
                                        s += t & Space(8 - t.Length)
                                        t = TroopsList(side).Data3(k).ToString
                                        tp += TroopsList(side).Data3(k)
                                        If TroopsList(side).Data3(k) < 1 Then
                                            t = "-"
                                        End If
                                        s += t & Space(8 - t.Length)
                                        t = TroopsList(side).Data4(k).ToString
                                        tr += TroopsList(side).Data4(k)
                                        If TroopsList(side).Data4(k) < 1 Then
                                            t = "-"
                                        End If
                                        s += t & Space(8 - t.Length)
                                        t = TroopsList(side).Data5(k).ToString
                                        [to] += TroopsList(side).Data5(k)
                                        If TroopsList(side).Data5(k) < 1 Then
                                            t = "-"
                                        End If
                                        s += t & Space(8 - t.Length)
                                        ' Example: 2 pins, 1 retreat and 3 kills give TOT.HITS 6,
                                        ' whatever the miss count.
                                        t = (TroopsList(side).Data3(k) + TroopsList(side).Data4(k) + TroopsList(side).Data5(k)).ToString
                                        te += TroopsList(side).Data3(k) + TroopsList(side).Data4(k) + TroopsList(side).Data5(k)
                                        If TroopsList(side).Data3(k) + TroopsList(side).Data4(k) + TroopsList(side).Data5(k) < 1 Then
                                            t = "-"
                                        End If
                                        s += t & Space(8 - t.Length)
                                        s += vbNewLine
                                    End If
                                End If
                            End If
                        Next
                        ' The totals row brackets each sum and shows a dash for zero.
                        t = "Total"
                        If t.Length > 28 Then
                            t = Left(t, 18)
                        End If
                        s += t & Space(30 - t.Length)
                        If tm > 0 Then
                            t = "(" & tm.ToString & ")"
                        Else
                            t = "-"
                        End If
                        s += t & Space(8 - t.Length)
                        If tp > 0 Then
                            t = "(" & tp.ToString & ")"
                        Else
                            t = "-"
                        End If
                        s += t & Space(8 - t.Length)
                        If tr > 0 Then
                            t = "(" & tr.ToString & ")"
                        Else
                            t = "-"
                        End If
                        s += t & Space(8 - t.Length)
                        If [to] > 0 Then
                            t = "(" & [to].ToString & ")"
                        Else
                            t = "-"
                        End If
                        s += t & Space(8 - t.Length)
                        If te > 0 Then
                            t = "(" & te.ToString & ")"
                        Else
                            t = "-"
                        End If
                        s += t & Space(8 - t.Length)
                        s += vbNewLine

                    End If
                End If
            Next
        End With

        Return s
    End Function
    ''' <summary>
    ''' Builds the header from the type 1 step (engagement kind, coordinates, side names) and the
    ''' result from the type 2 step.
    ''' </summary>
    Function MakeBattleReport_Header() As String
        Dim s As String = "BATTLE REPORT" & vbNewLine


        With battleReportRef
            Dim bs As BattleStepClass = .FindBattleStepObject(1)
            Dim as0, as1, ds0, ds1, gt, at, dt, ct2, ct1, ct3 As Integer
            ' Of the values read here, the text uses 101 (kind of engagement), 103 (intercept fire
            ' test), 107 and 108 (coordinates) and strings 105 and 106 (side names).
            gt = bs.FindVarValue(101)
            at = bs.FindVarValue(102)
            dt = bs.FindVarValue(103)
            ct3 = bs.FindVarValue(104)
            as0 = bs.FindVarValue(105)
            ds0 = bs.FindVarValue(106)
            ct1 = bs.FindVarValue(107)
            ct2 = bs.FindVarValue(108)
            ds1 = bs.FindVarValue(109)
            Dim j, name1 As String

            name1 = bs.FindVarString(105)
            j = bs.FindVarString(106)
            ' An empty defender name is replaced by a fixed word, a different one for product 7.
            If j.Length < 1 Then
                j = "Uknown"
                If game.Data.Product = 7 Then
                    j = "Unaligned"
                End If
            End If


            ' A positive 103 overrides the engagement kind; otherwise 101 selects the label, and
            ' numbers without a label fall back to the general operations text.
            If dt > 0 Then
                s = "Intercept Fire on "
            Else
                If gt = 1 Then
                    s = "Regular Attack on "
                ElseIf gt = 2 Then
                    s = "Naval Attack on "
                ElseIf gt = 3 Then
                    s = "Ranged Attack on "
                ElseIf gt = 4 Then
                    s = "Naval Ranged Attack on "
                ElseIf gt = 5 Then
                    s = "Airstrike on "
                ElseIf gt = 6 Then
                    s = "Bombing run on "
                ElseIf gt = 8 Then
                    s = "Airdrop on "
                ElseIf gt = 10 Then
                    s = "Amphibious Attack on "
                ElseIf gt = 11 Then
                    s = "Attacker gets ambushed on "
                ElseIf gt = 12 Then
                    s = "Rebel Attack on "
                ElseIf gt = 14 Then
                    s = "Air Supply on "
                ElseIf gt = 15 Then
                    s = "Air Lift on "
                ElseIf gt = 16 Then
                    s = "Air Bridge on "
                Else
                    s = "Operations on "
                End If
            End If
            ' The two coordinates are printed as "x,y" after the label.
            s += ct1.ToString & "," & ct2.ToString
            s += vbNewLine

            s += "Attacker: " & name1 & vbNewLine
            s += "Defender: " & j & vbNewLine

            ' Variable 201 of the type 2 step gives the result line for 1, 2 or 3; other values
            ' print no result line.
            bs = .FindBattleStepObject(2)
            gt = bs.FindVarValue(201)
            If gt = 1 Then
                s += "Result: ATTACKER WON" & vbNewLine
            ElseIf gt = 2 Then
                s += "Result: DEFENDER HELD" & vbNewLine
            ElseIf gt = 3 Then
                s += "Result: STAND OFF" & vbNewLine
            End If

        End With

        Return s
    End Function
    ''' <summary>
    ''' Finds the subpart under the click by strict bounds and acts on its id: mode and side buttons
    ''' store the new setting and redraw, the text area and option lists get the click in local
    ''' coordinates, and BACK returns a leave command. A click on nothing returns with the flag
    ''' cleared.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim i As Integer
        Dim r As WindowReturnClass
        r = New WindowReturnClass
        If SubPartCounter > -1 Then
            Dim t As Integer
            For i = 0 To SubPartCounter
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) Then
                    If y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                        t = SubPartID(i)

                        ' Each mode or side button writes the stored setting in game.EditObj, so
                        ' the choice carries over to the next report window, then rebuilds the
                        ' window.
                        If t = but1id Then
                            game.EditObj.battleReport_Mode = 1
                            dostuff()
                            r.SetFlag(True)
                            Return r
                        End If
                        If t = but2id Then
                            game.EditObj.battleReport_Mode = 2
                            dostuff()
                            r.SetFlag(True)
                            Return r
                        End If
                        If t = but3id Then
                            game.EditObj.battleReport_Mode = 3
                            dostuff()
                            r.SetFlag(True)
                            Return r
                        End If
                        If t = but4id Then
                            game.EditObj.battleReport_Mode = 4
                            dostuff()
                            r.SetFlag(True)
                            Return r
                        End If
                        If t = but5id Then
                            game.EditObj.battleReport_Mode = 5
                            dostuff()
                            r.SetFlag(True)
                            Return r
                        End If
                        If t = but11id Then
                            game.EditObj.battleReport_Side = 1
                            dostuff()
                            r.SetFlag(True)
                            Return r
                        End If
                        If t = but12id Then
                            game.EditObj.battleReport_Side = 2
                            dostuff()
                            r.SetFlag(True)
                            Return r
                        End If

                        ' The text area handles its own click and is flagged so its subpart is
                        ' redrawn.
                        If t = TAid Then
                            SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                            SubPartFlag(i) = True
                            r.SetFlag(True)
                            Return r
                        End If
                        ' A list click returns the picked row or -1; only a real pick stores it
                        ' and redraws.
                        If t = OptionsListId Then
                            Dim k As Integer
                            k = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                            SubPartFlag(i) = True
                            If k > -1 Then
                                detailnr = k
                                dostuff()
                            End If
                            r.SetFlag(True)
                            Return r
                        End If
                        If t = OptionsList1Id Then
                            Dim k As Integer
                            k = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                            SubPartFlag(i) = True
                            If k > -1 Then
                                detailnr1 = k
                                dostuff()
                            End If
                            r.SetFlag(True)
                            Return r
                        End If
                        ' Picks in list 2 and list 4 each clear the other's selection.
                        If t = OptionsList2Id Then
                            Dim k As Integer
                            k = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                            SubPartFlag(i) = True
                            If k > -1 Then
                                detailnr2 = k
                                detailnr4 = -1
                                dostuff()
                            End If
                            r.SetFlag(True)
                            Return r
                        End If
                        If t = OptionsList3Id Then
                            Dim k As Integer
                            k = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                            SubPartFlag(i) = True
                            If k > -1 Then
                                detailnr3 = k
                                dostuff()
                            End If
                            r.SetFlag(True)
                            Return r
                        End If
                        If t = OptionsList4Id Then
                            Dim k As Integer
                            k = SubPartList(i).Click(x - SubPartX(i), y - SubPartY(i), 1)
                            SubPartFlag(i) = True
                            If k > -1 Then
                                detailnr4 = k
                                detailnr2 = -1
                                dostuff()
                            End If
                            r.SetFlag(True)
                            Return r
                        End If

                        ' BACK: without HisDefBattleReportForHisWindow it sets PopupValue 7 and
                        ' returns command 5,14 without setting the flag; otherwise it returns
                        ' command 6,0 with the flag set.
                        If t = okid Then
                            If IsNothing(game.EditObj.HisDefBattleReportForHisWindow) = True Then
                                game.EditObj.PopupValue = 7
                                r.AddCommand(5, 14)
                                Return r
                            Else
                                r.AddCommand(6, 0)
                                r.SetFlag(True)
                                Return r
                            End If
                        End If

                    End If
                End If
            Next
            ' No subpart contained the click, so nothing changed.
            r.SetFlag(False)
            Return r
        End If
        r.SetFlag(False)
        Return r
    End Function

End Class
