' Runs one regime's military coup check and, when it fires, the coup itself. It first builds an
' OPL score from three parts: the fall in hex size since its best recent round, the fall in
' comparative victory score, and the casualty-to-manpower ratio. It damps and clamps that score,
' stores it as "coupOPL", and logs each step to the list in revDetailedReportPointer. Unless
' quitAfterOPL is set, it then gives every leader of the regime a "coupReady" value, derives a
' troop-weighted coupMCP from them, stores both, and rolls a coup chance. If the coup's supporters
' win the capital's zone, it fights out every zone, removes or damages units, moves leaders, zones
' and loyal units to rebelRegimeId, shifts factions and the regime toward autocracy, posts a
' cinematic and a report, and returns True; every other path returns False.
Option Strict Off
Option Explicit On

Partial Public Class RepublicaClass

    ''' <summary>
    ''' Returns True only through the final Return, after a coup has run and taken the capital zone;
    ''' every Exit Function and fall-through leaves the default False. quitAfterOPL stops once
    ''' coupOPL is stored. forceCoup skips the random roll only: the exit for a political system
    ''' change within the last 20 rounds and the capital-zone test still apply. Only debug mode
    ''' skips the capital-zone test.
    ''' </summary>
    Public Function MilitaryCoupEvent(regId As Integer, Optional quitAfterOPL As Boolean = False, Optional useAI As Boolean = False, Optional forceCoup As Boolean = False) As Boolean
        Dim locationX As Integer
        Dim coupMCP As Integer
        Dim coupChance As Integer
        Dim tmpId As Integer, tmpI As Integer
        Dim soldierNumListPointer As Integer

        Dim seData As String = "SE_Data"
        ' Each pointer is the index of a string list found by its SE_Data or SE_Politics id.
        ' Columns in those lists are read by position throughout the method, so a change to any
        ' list's layout has to be mirrored in every Data(row, col) and GetData call that reads it.
        Dim cabPointer As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(seData, 200, 0, 0))
        Dim vListPointer As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(seData, 143, 0, 0))
        Dim relListPointer As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(seData, 210, 0, 0))
        Dim profileListPointer As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(seData, 306, 0, 0))

        Dim pol_achievementListPointer As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 572, 0, 0))
        Dim pol_powerListPointer As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 573, 0, 0))

        Dim imperialVictoryListPointer As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 169, 0, 0))
        Dim repFavorListPointer As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 168, 0, 0))
        Dim revDetailedReportPointer As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 372, 0, 0))
        Dim leaderLogListPointer As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 255, 0, 0))
        Dim mainPointer As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 292, 0, 0))
        Dim pointer As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 340, 0, 0))
        Dim profileModPointer As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 196, 0, 0))
        Dim profilePointer As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 197, 0, 0))
        ' leaderListPointer is a second name for profileModPointer, so reads and writes through
        ' either name reach the same list. Per leader row, the method uses id in column 0,
        ' position in 3, name in 4, regime in 5, leaderValue in 6, unit historical id in 7,
        ' faction in 13, and virtus in 46.
        Dim leaderListPointer As Integer = profileModPointer
        Dim troopPointer As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 123, 0, 0))
        ' coupChance is reset to 0 before any work, so each early exit below (no rebel regime,
        ' quitAfterOPL, recent system change, failed roll) leaves 0 stored for this regime. The
        ' real chance is written only just before the coup is or is not executed.
        game.Data.StringListObj(relListPointer).SetData2(0, regId, 1, "coupChance", 2, 0, True)

        Dim debugFree As Boolean = False
        ' When UserDebugAct1 is 3, debugFree forces the coup after the roll and also lets it
        ' succeed even if the capital zone was not won.
        If game.UserDebugAct1 = 3 Then debugFree = True

        ' Column 11 of the regime's row gives the regime that receives lost zones, loyal units and
        ' defecting leaders. When it is -1, or when compuEventDecision is positive, the method
        ' skips everything, stores nothing beyond the reset coupChance, and returns False.
        Dim rebelRegimeId As Integer = Val(game.Data.StringListObj(vListPointer).GetData(0, regId, 11))
        Dim coupEventDecision As Integer = Val(game.Data.StringListObj(relListPointer).GetData2(0, regId, 1, "compuEventDecision", 2))
        If coupEventDecision <= 0 AndAlso rebelRegimeId <> -1 Then

            Dim closestCapital As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 160, 0, 0))
            Dim shadyPoints_Weight As Integer = 0
            Dim shadyPoints_WeightByHex As Integer = 0
            Dim shadyPoints_WeightCounter As Integer = 0
            'get TroopPointer data
            Dim newHexRulerId As Integer
            ' Shady points are averaged over the troopPointer rows whose column 8 equals regId.
            ' For each such row, the zone id in column 0 keys the closestCapital list, and that
            ' zone's shadyPoints are weighted by its pop plus worker.
            For tmpI = 0 To game.Data.StringListObj(troopPointer).Length
                locationX = Val(game.Data.StringListObj(troopPointer).Data(tmpI, 8))
                If locationX = regId Then
                    'calculate shady points based on pops and workers in that hex
                    newHexRulerId = Val(game.Data.StringListObj(troopPointer).Data(tmpI, 0))
                    Dim vListTMPValue As Integer
                    vListTMPValue = Val(game.Data.StringListObj(closestCapital).GetData2(0, newHexRulerId, 1, "pop", 2))
                    Dim vListTMPValue1 As Integer
                    Dim vListTMPValue2 As Integer
                    vListTMPValue1 = Val(game.Data.StringListObj(closestCapital).GetData2(0, newHexRulerId, 1, "worker", 2))
                    vListTMPValue2 = Val(game.Data.StringListObj(closestCapital).GetData2(0, newHexRulerId, 1, "shadyPoints", 2))
                    ' Worked example: zone A has pop 100, worker 50 and shadyPoints 10, adding
                    ' 1500 to the weight and 150 to the counter. Zone B has pop 300, worker 0 and
                    ' shadyPoints 2, adding 600 and 300. The totals are 2100 and 450.
                    shadyPoints_Weight = shadyPoints_Weight + (vListTMPValue2 * (vListTMPValue + vListTMPValue1))
                    shadyPoints_WeightCounter = shadyPoints_WeightCounter + (vListTMPValue + vListTMPValue1)
                End If
            Next tmpI
            'average out shadyPoints and add to OPL
            If shadyPoints_Weight > 0 Then
                ' The division yields a Double that is stored in an Integer, and under Option
                ' Strict Off that conversion rounds half to even. In the example, 2100 / 450 =
                ' 4.67 becomes 5. When no zone has positive weighted shady points the value stays
                ' 0, and the shady modifiers for OPL and for each leader's readiness are skipped.
                shadyPoints_Weight = shadyPoints_Weight / shadyPoints_WeightCounter
                shadyPoints_WeightByHex = shadyPoints_Weight
            End If

            'get Zone Data
            Dim zoneDataPointer As Integer
            zoneDataPointer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 388, 0, 0))
            Dim zoneNum As Integer
            zoneNum = 10
            Dim defaultProvinceId As Integer
            Dim qcDemocracy As Boolean = False
            Dim qcMeritocracy As Boolean = False
            Dim useProductionProvince As Boolean = False
            ' Each FindRow2 lookup returns a row index, or -1 when no row matches regId. A hit
            ' sets qcDemocracy, qcMeritocracy or useProductionProvince. Only the first two are
            ' read again: without either, leaders are not scored, every coupReady is set to 0, and
            ' coupMCP is forced to 0.
            defaultProvinceId = Val(game.Data.StringListObj(zoneDataPointer).FindRow2(1, 11, 0, regId))
            Dim scienceProvinceId As Integer
            Dim productionProvinceId As Integer
            scienceProvinceId = Val(game.Data.StringListObj(zoneDataPointer).FindRow2(1, 28, 0, regId))
            productionProvinceId = Val(game.Data.StringListObj(zoneDataPointer).FindRow2(1, 29, 0, regId))
            If defaultProvinceId > -1 Then
                qcDemocracy = True
            End If
            If scienceProvinceId > -1 Then
                qcMeritocracy = True
            End If
            If productionProvinceId > -1 Then
                useProductionProvince = True
            End If

            'get virtus
            Dim primaryCabinetVirtus As Integer
            ' The regime's virtus is read once here and used twice in the OPL damping below: once
            ' above 500 and again above 700.
            primaryCabinetVirtus = Val(game.Data.StringListObj(relListPointer).GetData2(0, regId, 1, "virtus", 2))
            'get previous OPL and last time
            Dim lastOPLTurn As Integer
            Dim lastOPL As Integer
            Dim lastSystemChange As Integer
            ' lastOPLTurn keeps the OPL stored by the previous run and anchors the divergence
            ' limit near the end. lastOPL is rebuilt from scratch, so its assignment on the next
            ' line is overwritten before it is read.
            lastOPLTurn = Val(game.Data.StringListObj(relListPointer).GetData2(0, regId, 1, "coupOPL", 2))
            lastOPL = lastOPLTurn
            lastSystemChange = Val(game.Data.StringListObj(relListPointer).GetData2(0, regId, 1, "lastSystemChange", 2))

            ' The scoring window ends at the current round. It starts 50 rounds back, or at the
            ' last system change if that is later. Example: at round 120 with a change at round
            ' 90, the window is 90..120.
            Dim OPLTimeS As Integer = game.Data.Round - 50
            If lastSystemChange > OPLTimeS Then OPLTimeS = lastSystemChange
            Dim OPLTimeE As Integer = game.Data.Round

            ' In young games the start is pushed forward so that the first rounds are ignored.
            ' Example: at round 30 the raw start is -20, and since the round is above 25 the start
            ' becomes 8. At round 3 no branch applies, so the floor below sets the start to 1.
            If OPLTimeS < 8 And game.Data.Round > 25 Then
                OPLTimeS = 8
            ElseIf OPLTimeS < 6 And game.Data.Round > 16 Then
                OPLTimeS = 6
            ElseIf OPLTimeS < 4 And game.Data.Round > 10 Then
                OPLTimeS = 4
            ElseIf OPLTimeS < 2 And game.Data.Round > 5 Then
                OPLTimeS = 2
            End If
            If OPLTimeS < 1 Then OPLTimeS = 1
            ' The _Glob copies let each of the three scoring passes restart from the same window;
            ' the casualty pass in particular moves OPLTimeS forward.
            Dim OPLTimeS_Glob As Integer = OPLTimeS
            Dim OPLTimeE_Glob As Integer = OPLTimeE

            Dim casualty_OPL_Glob As Integer = 0

            'Hex Size
            Dim hexSizeScore As Integer = 0
            Dim normBestRound As Integer = 0
            Dim winningInterval As Integer = OPLTimeS
            Dim normBestRoundValue As Integer = 0
            Dim chartTMPValue As Integer = 0
            Dim victoryScoreScore As Integer = 0
            Dim casualtyScore As Integer = 0

            'sort from highest to lowest
            Dim mySimpleList1 As New SimpleList
            ' Reads one chart value per round in the window, keyed by the acting regime
            ' (game.Data.Turn), the "National" and "SizeHex" labels, and the round number. Each
            ' round is stored as the Id and its value as the weight.
            For tmpI = OPLTimeS To OPLTimeE
                chartTMPValue = Val(game.Data.StringListObj(mainPointer).GetData4(0, "National", 1, game.Data.Turn.ToString, 2, "SizeHex", 3, tmpI.ToString, 4))
                mySimpleList1.Add(tmpI, chartTMPValue, 0, 0, 0, 0, 0, True, False)
            Next
            ' After TakeOutExtremesAndSort, the remaining entries are scanned for the largest
            ' weight. Because the search starts at 0 and needs a strictly larger value, only
            ' positive values can be chosen, and normBestRound stays 0 if none remain.
            mySimpleList1.TakeOutExtremesAndSort(10, 10)
            For tmpI = 0 To mySimpleList1.Counter
                chartTMPValue = mySimpleList1.Weight(tmpI)
                If chartTMPValue > normBestRoundValue Then
                    normBestRoundValue = chartTMPValue
                    normBestRound = mySimpleList1.Id(tmpI)
                End If
            Next
            ' A positive normBestRound implies a positive normBestRoundValue, which keeps the
            ' division below away from zero. The drop is measured only when the previous round
            ' (Round - 1) comes after the peak round; otherwise this part logs 0.
            If normBestRound > 0 Then
                winningInterval = normBestRound
                Dim qpoints As Integer = game.Data.Round - 1
                If qpoints > winningInterval Then
                    Dim singleTurnValue As Integer = Val(game.Data.StringListObj(mainPointer).GetData4(0, "National", 1, game.Data.Turn.ToString, 2, "SizeHex", 3, qpoints.ToString, 4))
                    If singleTurnValue < normBestRoundValue Then
                        ' The drop is scored as a fraction of the peak, in units of 1/10000, and
                        ' capped at 3000. Example: a peak of 200 hexes that is now 150 gives 50 /
                        ' 200 * 10000 = 2500.
                        hexSizeScore = CInt((normBestRoundValue - singleTurnValue) / normBestRoundValue * 10000)
                        If hexSizeScore > 3000 Then hexSizeScore = 3000
                        ' Small absolute losses are damped relative to map area. On a 100x100 map
                        ' the bands are 50, 100 and 200 hexes. The 50-hex loss in the example is
                        ' not below 50 but is below 100, so 2500 is divided by 4, giving 625.
                        If normBestRoundValue - singleTurnValue < game.Data.MapObj(0).MapWidth * game.Data.MapObj(0).MapHeight * (0.005) Then
                            hexSizeScore = CInt(hexSizeScore / 8)
                        ElseIf normBestRoundValue - singleTurnValue < game.Data.MapObj(0).MapWidth * game.Data.MapObj(0).MapHeight * (0.01) Then
                            hexSizeScore = CInt(hexSizeScore / 4)
                        ElseIf normBestRoundValue - singleTurnValue < game.Data.MapObj(0).MapWidth * game.Data.MapObj(0).MapHeight * (0.02) Then
                            hexSizeScore = CInt(hexSizeScore / 2)
                        End If
                    End If

                    game.Data.StringListObj(revDetailedReportPointer).AddRowWithData(regId.ToString, "42", "Hex Size OPL part is " + hexSizeScore.ToString + ". Because at Round " + winningInterval.ToString + " it was " + normBestRoundValue.ToString + " and now it is " + singleTurnValue.ToString + ".", "0", "0")
                Else
                    game.Data.StringListObj(revDetailedReportPointer).AddRowWithData(regId.ToString, "42", "Hex Size OPL part is 0.", "0", "0")
                End If
            Else
                game.Data.StringListObj(revDetailedReportPointer).AddRowWithData(regId.ToString, "42", "Hex Size OPL part is 0.", "0", "0")
            End If
            ' An early-game divisor applies by round: /8 below round 5, /4 below 10, /2 below 15,
            ' /1.5 below 20. Example: 625 at round 12 becomes 312, because CInt(312.5) rounds half
            ' to even.
            If game.Data.Round < 5 Then
                hexSizeScore = CInt(hexSizeScore / 8)
            ElseIf game.Data.Round < 10 Then
                hexSizeScore = CInt(hexSizeScore / 4)
            ElseIf game.Data.Round < 15 Then
                hexSizeScore = CInt(hexSizeScore / 2)
            ElseIf game.Data.Round < 20 Then
                hexSizeScore = CInt(hexSizeScore / 1.5)
            End If
            If game.Data.Round < 20 Then
                game.Data.StringListObj(revDetailedReportPointer).AddRowWithData(regId.ToString, "42", "Hex Size OPL part modified for early game (round<20) is " + hexSizeScore.ToString + ".", "0", "0")
            End If

            'Victory Score
            normBestRoundValue = 0
            normBestRound = 0
            OPLTimeS = OPLTimeS_Glob
            OPLTimeE = OPLTimeE_Glob

            'sort from highest to lowest
            mySimpleList1 = New SimpleList
            For tmpI = OPLTimeS To OPLTimeE
                ' Same peak-versus-previous-round method as the hex-size part, but on the acting
                ' regime's "Comparative Victory Score" series, keyed by the regime name.
                chartTMPValue = Val(game.Data.StringListObj(mainPointer).GetData4(0, "Comparative Victory Score", 1, game.Data.Turn.ToString, 2, game.Data.RegimeObj(game.Data.Turn).Name, 3, tmpI.ToString, 4))
                mySimpleList1.Add(tmpI, chartTMPValue, 0, 0, 0, 0, 0, True, False)
            Next
            mySimpleList1.TakeOutExtremesAndSort(10, 10)
            For tmpI = 0 To mySimpleList1.Counter
                chartTMPValue = mySimpleList1.Weight(tmpI)
                If chartTMPValue > normBestRoundValue Then
                    normBestRoundValue = chartTMPValue
                    normBestRound = mySimpleList1.Id(tmpI)
                End If
            Next
            If normBestRound > 0 Then
                winningInterval = normBestRound
                Dim qpoints As Integer = game.Data.Round - 1
                If qpoints > winningInterval Then
                    Dim singleTurnValue As Integer = Val(game.Data.StringListObj(mainPointer).GetData4(0, "Comparative Victory Score", 1, game.Data.Turn.ToString, 2, game.Data.RegimeObj(game.Data.Turn).Name, 3, qpoints.ToString, 4))
                    If singleTurnValue < normBestRoundValue Then
                        ' Same percentage-of-peak formula and 3000 cap as the hex-size part,
                        ' without the map-size damping. Example: a peak of 400 that is now 340
                        ' gives 60 / 400 * 10000 = 1500.
                        victoryScoreScore = CInt((normBestRoundValue - singleTurnValue) / normBestRoundValue * 10000)
                        If victoryScoreScore > 3000 Then victoryScoreScore = 3000
                    End If

                    game.Data.StringListObj(revDetailedReportPointer).AddRowWithData(regId.ToString, "42", "Victory Score Size OPL part is " + victoryScoreScore.ToString + ". Because at Round " + winningInterval.ToString + " it was " + normBestRoundValue.ToString + " and now it is " + singleTurnValue.ToString + ".", "0", "0")
                Else
                    game.Data.StringListObj(revDetailedReportPointer).AddRowWithData(regId.ToString, "42", "Victory Score Size OPL part is 0.", "0", "0")
                End If
            Else
                game.Data.StringListObj(revDetailedReportPointer).AddRowWithData(regId.ToString, "42", "Victory Score Size OPL part is 0.", "0", "0")
            End If
            If game.Data.Round < 5 Then
                victoryScoreScore = CInt(victoryScoreScore / 8)
            ElseIf game.Data.Round < 10 Then
                victoryScoreScore = CInt(victoryScoreScore / 4)
            ElseIf game.Data.Round < 15 Then
                victoryScoreScore = CInt(victoryScoreScore / 2)
            ElseIf game.Data.Round < 20 Then
                victoryScoreScore = CInt(victoryScoreScore / 1.5)
            End If
            If game.Data.Round < 20 Then
                game.Data.StringListObj(revDetailedReportPointer).AddRowWithData(regId.ToString, "42", "Victory Score Size OPL part modified for early game (round<20) is " + victoryScoreScore.ToString + ".", "0", "0")
            End If

            'Casualty
            normBestRoundValue = 0
            normBestRound = 0

            Dim casualtyTMPValue As Integer
            Dim manpowerTMPValue As Integer

            OPLTimeS = OPLTimeS_Glob
            OPLTimeE = OPLTimeE_Glob
            ' The casualty window leaves out the current round when the window ends on it, so only
            ' completed rounds are averaged.
            If game.Data.Round = OPLTimeE Then
                OPLTimeE = game.Data.Round - 1
            End If
            ' Long windows are shortened toward their recent end in steps. Example: a window of
            ' 150..199 passes the 40-round test, so the start moves up by CInt(49 * 0.3) = 15 to
            ' 165. It then passes the 20-round test and moves up by CInt(34 * 0.2) = 7 to 172,
            ' leaving 28 rounds.
            If OPLTimeE - 150 > OPLTimeS Then OPLTimeS += CInt((OPLTimeE - OPLTimeS) * 0.8)
            If OPLTimeE - 100 > OPLTimeS Then OPLTimeS += CInt((OPLTimeE - OPLTimeS) * 0.6)
            If OPLTimeE - 80 > OPLTimeS Then OPLTimeS += CInt((OPLTimeE - OPLTimeS) * 0.5)
            If OPLTimeE - 60 > OPLTimeS Then OPLTimeS += CInt((OPLTimeE - OPLTimeS) * 0.4)
            If OPLTimeE - 40 > OPLTimeS Then OPLTimeS += CInt((OPLTimeE - OPLTimeS) * 0.3)
            If OPLTimeE - 20 > OPLTimeS Then OPLTimeS += CInt((OPLTimeE - OPLTimeS) * 0.2)
            ' If the start is no longer below the end, no round is averaged; casualtyScore stays
            ' 0, but the same report line is still written with the start round.
            If OPLTimeS < OPLTimeE Then
                'casualtyScore
                For tmpI = OPLTimeS To OPLTimeE
                    casualtyTMPValue = Val(game.Data.StringListObj(mainPointer).GetData4(0, "Casualties", 1, game.Data.Turn.ToString, 2, "Casualties", 3, tmpI.ToString, 4))
                    manpowerTMPValue = Val(game.Data.StringListObj(mainPointer).GetData4(0, "Manpower", 1, game.Data.Turn.ToString, 2, "Soldiers", 3, tmpI.ToString, 4))
                    casualtyTMPValue = casualtyTMPValue * 100
                    ' Each round's casualties are expressed relative to soldiers, scaled by 100
                    ' twice. Example: 30 casualties against 1000 soldiers gives 3000 / 1000 * 100
                    ' = 300. Math.Max keeps the divisor at least 1 when manpower is zero.
                    casualtyTMPValue = CInt(casualtyTMPValue / Math.Max(1, manpowerTMPValue) * 100)
                    casualty_OPL_Glob = casualty_OPL_Glob + casualtyTMPValue
                Next
                ' The per-round values are averaged over the inclusive window length. The average
                ' is then scaled by 100/15 and capped at 3000. Example: an average of 300 gives
                ' 300 / 15 * 100 = 2000.
                casualty_OPL_Glob = CInt(casualty_OPL_Glob / (OPLTimeE - OPLTimeS + 1))
                casualtyScore = CInt(casualty_OPL_Glob / 15 * 100)
                If casualtyScore > 3000 Then casualtyScore = 3000
                game.Data.StringListObj(revDetailedReportPointer).AddRowWithData(regId.ToString, "42", "Casualty OPL part is " + casualtyScore.ToString + ". Based on casualty : manpower ratio average since round " + OPLTimeS.ToString + ".", "0", "0")
            Else
                game.Data.StringListObj(revDetailedReportPointer).AddRowWithData(regId.ToString, "42", "Casualty OPL part is " + casualtyScore.ToString + ". Based on casualty : manpower ratio average since round " + OPLTimeS.ToString + ".", "0", "0")
            End If

            'main OPL
            lastOPL = CInt((casualtyScore + victoryScoreScore + hexSizeScore) / 3)
            game.Data.StringListObj(revDetailedReportPointer).AddRowWithData(regId.ToString, "42", "(" + casualtyScore.ToString + " + " + victoryScoreScore.ToString + " + " + hexSizeScore.ToString + ") / 3 = " + lastOPL.ToString, "0", "0")

            game.Data.StringListObj(revDetailedReportPointer).AddRowWithData(regId.ToString, "42", "Raw unmodified OPL is " + lastOPL.ToString + ".", "0", "0")

            'Virtus
            If primaryCabinetVirtus > 500 Then
                ' Virtus above 500 scales OPL by (1000 - virtus) / 500. Virtus 600 gives 0.8, so
                ' 1375 becomes 1100. Virtus 1000 would bring OPL to 0.
                lastOPL = CInt(lastOPL * (1000 - primaryCabinetVirtus) / 500)
                game.Data.StringListObj(revDetailedReportPointer).AddRowWithData(regId.ToString, "42", "OPL modified for Virtus is " + lastOPL.ToString + ".", "0", "0")
            End If

            'Early games modifiers
            If game.Data.Round < 20 Then
                ' Both early-game scalings apply together below round 20. Example at round 10:
                ' 1100 * 10 / 20 = 550. The round-40 rule then gives CInt(275) + CInt(550 * 0.5 *
                ' 10 / 40 = 68.75) = 275 + 69 = 344.
                lastOPL = CInt(lastOPL * game.Data.Round / 20)
                game.Data.StringListObj(revDetailedReportPointer).AddRowWithData(regId.ToString, "42", "OPL modified for very early game (round<20) is " + lastOPL.ToString + ".", "0", "0")
            End If
            If game.Data.Round < 40 Then
                lastOPL = CInt(lastOPL * 0.5) + CInt(lastOPL * 0.5 * game.Data.Round / 40)
                game.Data.StringListObj(revDetailedReportPointer).AddRowWithData(regId.ToString, "42", "OPL modified for early game (round<40) is " + lastOPL.ToString + ".", "0", "0")
            End If

            'Decrease OPL for high virtus
            If primaryCabinetVirtus > 700 Then
                Dim decreasingModifier As Single
                ' Above 700 virtus, OPL is divided by 1 + (virtus - 700) / 150. Virtus 850 gives a
                ' divisor of 2, so 344 becomes 172. Regimes above 500 virtus have already been
                ' scaled once by the earlier rule.
                decreasingModifier = 1.0! + CSng((primaryCabinetVirtus - 700) / 150)
                lastOPL = CInt(lastOPL / decreasingModifier)
                game.Data.StringListObj(revDetailedReportPointer).AddRowWithData(regId.ToString, "42", "OPL modified for Virtus above 70 is: " + lastOPL.ToString + ".", "0", "0")
            End If

            'Shady Points OPL modifier
            If shadyPoints_WeightByHex > 0 Then
                ' Shady points raise OPL by shadyPoints / 30 of itself. An average of 15 adds 50%,
                ' so 172 becomes 258.
                lastOPL = lastOPL + CInt(lastOPL * shadyPoints_WeightByHex / 30)
                game.Data.StringListObj(revDetailedReportPointer).AddRowWithData(regId.ToString, "42", "OPL modified for Shady Points is: " + lastOPL.ToString + ".", "0", "0")
            End If

            'Last power cycle/decrease
            If lastSystemChange > 0 And lastSystemChange > game.Data.Round - 20 Then
                Dim lastChangeCounter As Integer
                lastChangeCounter = game.Data.Round - lastSystemChange
                lastOPL = CInt(lastOPL * lastChangeCounter / 20)
                If lastOPL > 800 Then lastOPL = 800
                game.Data.StringListObj(revDetailedReportPointer).AddRowWithData(regId.ToString, "42", "Due to recent Political System Change BDL is limited and maximized to: " + lastOPL.ToString + ".", "0", "0")
            End If

            'limit the OPL divergence
            game.Data.StringListObj(revDetailedReportPointer).AddRowWithData(regId.ToString, "42", "Old OPL is " + lastOPLTurn.ToString + ".", "0", "0")
            ' OPL may move only a limited amount from the stored value. A rise is held to the
            ' larger of +100 or +10%: from 500, 900 is held to 600. A fall is allowed down to the
            ' smaller of -200 or -20%: from 500, 100 stops at 300.
            If lastOPL > lastOPLTurn Then
                lastOPL = Math.Min(Math.Max(lastOPLTurn + 100, CInt(lastOPLTurn * 1.1)), lastOPL)
            ElseIf lastOPL < lastOPLTurn Then
                lastOPL = Math.Max(Math.Min(lastOPLTurn - 200, CInt(lastOPLTurn * 0.8)), lastOPL)
            End If
            ' Negative results, possible from the virtus formula, are floored at 0 before storing.
            If lastOPL < 0 Then lastOPL = 0
            game.Data.StringListObj(revDetailedReportPointer).AddRowWithData(regId.ToString, "42", "OPL modified for limited divergence with Old OPL is " + lastOPL.ToString + ".", "0", "0")

            game.Data.StringListObj(revDetailedReportPointer).AddRowWithData(regId.ToString, "42", "Final OPL is " + lastOPL.ToString + ".", "0", "0")
            ' coupOPL is written here, before the quitAfterOPL exit, so OPL-only callers still
            ' persist the new value.
            game.Data.StringListObj(relListPointer).SetData2(0, regId, 1, "coupOPL", 2, lastOPL, True)

            '+++++++++++++++++++++++MCP

            If quitAfterOPL Then Exit Function

            Dim coupModificator As Integer
            Dim coupRebelStrength As Integer
            Dim coupRebelStrengthCounter As Integer
            Dim coupSoldierNum As Integer
            coupMCP = Val(game.Data.StringListObj(relListPointer).GetData2(0, regId, 1, "coupMCP", 2))
            coupMCP = 0
            coupRebelStrength = 0
            coupRebelStrengthCounter = 0
            ' coupSoldierNum is read from a fixed row of the list in soldierNumListPointer and is
            ' used only for the AI readiness bonus further down.
            soldierNumListPointer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 156, 0, 0))
            coupSoldierNum = Val(game.Data.StringListObj(soldierNumListPointer).GetData(0, 42, 2))
            Dim leaderProfile As String
            Dim leaderId As Integer
            Dim leaderPosition As String
            Dim leaderName As String
            Dim leaderRegimeId As Integer
            Dim leaderValue As Integer
            Dim leaderVirtus As Integer
            Dim secondaryCabinetVirtus As Integer
            Dim targetLeaderCounter As Integer
            Dim targetLeaderSL As Integer
            Dim targetLeaderProfile As String
            Dim targetLeaderProfileValue As Integer
            ' When both lookups hit, leaderProfile ends as "meritocracy" because that assignment
            ' comes second.
            If qcDemocracy Or qcMeritocracy Then
                If qcDemocracy Then
                    leaderProfile = "democracy"
                End If
                If qcMeritocracy Then
                    leaderProfile = "meritocracy"
                End If
                ' Every leader whose column 5 equals regId receives a stored coupReady value. Only
                ' leaders with leaderValue 3 or 4 can change profiles or add to coup strength.
                For tmpId = 0 To game.Data.StringListObj(leaderListPointer).Length
                    leaderId = Val(game.Data.StringListObj(leaderListPointer).Data(tmpId, 0))
                    leaderPosition = game.Data.StringListObj(leaderListPointer).Data(tmpId, 3)
                    leaderName = game.Data.StringListObj(leaderListPointer).Data(tmpId, 4)
                    leaderRegimeId = Val(game.Data.StringListObj(leaderListPointer).Data(tmpId, 5))
                    leaderValue = Val(game.Data.StringListObj(leaderListPointer).Data(tmpId, 6))
                    leaderVirtus = Val(game.Data.StringListObj(leaderListPointer).Data(tmpId, 46))
                    secondaryCabinetVirtus = Val(game.Data.StringListObj(leaderListPointer).Data(tmpId, 47))
                    If leaderRegimeId = regId Then
                        coupModificator = 0
                        ' Random.Next excludes its upper bound. The virtus roll is 0..100, so
                        ' virtus above 100 always passes it. The OPL roll is 500..1999, so OPL of
                        ' 2000 or more always passes it and OPL of 500 or less never does. Both
                        ' rolls use the shared DrawMod.RandyNumber sequence, in leader order.
                        If (leaderValue = 3 Or leaderValue = 4) AndAlso leaderVirtus > DrawMod.RandyNumber.Next(0, 101) AndAlso lastOPL > DrawMod.RandyNumber.Next(500, 2000) Then
                            Dim profileIsRemoved As Boolean = False
                            ' Profile rows are walked from the last to the first, so a RemoveRow
                            ' inside the loop cannot move an unvisited row under the cursor. Every
                            ' matching row for the leader is handled, not only the first.
                            For targetLeaderCounter = game.Data.StringListObj(profilePointer).Length To 0 Step -1
                                targetLeaderSL = Val(game.Data.StringListObj(profilePointer).Data(targetLeaderCounter, 0))
                                If targetLeaderSL = leaderId Then
                                    targetLeaderProfile = game.Data.StringListObj(profilePointer).Data(targetLeaderCounter, 1)
                                    targetLeaderProfileValue = Val(game.Data.StringListObj(profilePointer).Data(targetLeaderCounter, 2))
                                    ' A matching profile at exactly 4 is deleted. One above 4 is
                                    ' lowered by one: 6 becomes 5. Profiles at 3 or below are left
                                    ' as they are.
                                    If targetLeaderProfile.ToLower = leaderProfile AndAlso targetLeaderProfileValue >= 4 Then
                                        If targetLeaderProfileValue = 4 Then
                                            profileIsRemoved = True
                                            game.Data.StringListObj(profilePointer).RemoveRow(targetLeaderCounter)
                                            game.EventRelatedObj.AddLeaderLog(leaderId, "Profile '" + targetLeaderProfile + "' lost due to high OPL.")
                                        Else
                                            profileIsRemoved = True
                                            targetLeaderProfileValue -= 1
                                            game.Data.StringListObj(profilePointer).Data(targetLeaderCounter, 2) = targetLeaderProfileValue.ToString
                                            game.EventRelatedObj.AddLeaderLog(leaderId, "Profile '" + targetLeaderProfile + "' diminished due to high OPL.")
                                        End If
                                    End If
                                End If
                            Next
                            ' If no democratic or meritocratic profile could be reduced, an
                            ' existing autocracy profile valued 1..5 is raised by one; a value of
                            ' 6 is left unchanged.
                            If Not profileIsRemoved Then
                                For targetLeaderCounter = game.Data.StringListObj(profilePointer).Length To 0 Step -1
                                    targetLeaderSL = Val(game.Data.StringListObj(profilePointer).Data(targetLeaderCounter, 0))
                                    If targetLeaderSL = leaderId Then
                                        targetLeaderProfile = game.Data.StringListObj(profilePointer).Data(targetLeaderCounter, 1)
                                        targetLeaderProfileValue = Val(game.Data.StringListObj(profilePointer).Data(targetLeaderCounter, 2))
                                        If targetLeaderProfile.ToLower = "autocracy" AndAlso targetLeaderProfileValue > 0 AndAlso targetLeaderProfileValue < 6 Then
                                            profileIsRemoved = True
                                            targetLeaderProfileValue += 1
                                            game.Data.StringListObj(profilePointer).Data(targetLeaderCounter, 2) = targetLeaderProfileValue.ToString
                                            game.EventRelatedObj.AddLeaderLog(leaderId, "Profile 'autocracy' increased due to high OPL.")
                                        End If
                                    End If
                                Next
                            End If

                            ' If nothing else changed, an autocracy row for the leader is written
                            ' with value 4 through SetData2. This happens, for example, when the
                            ' leader has no autocracy profile or has one at 6.
                            If Not profileIsRemoved Then
                                profileIsRemoved = True
                                game.Data.StringListObj(profilePointer).SetData2(0, leaderId, 1, "autocracy", 2, 4, True)
                                game.EventRelatedObj.AddLeaderLog(leaderId, "Profile 'autocracy' increased due to high OPL.")
                            End If
                        End If

                        Dim leaderCoupHint As Integer
                        ' The coupHint stored for the leader in the list at pointer adds 25 per
                        ' point below, counting at most 4 points, so the bonus is at most 100.
                        leaderCoupHint = Val(game.Data.StringListObj(pointer).GetData2(0, leaderId, 1, "coupHint", 2))
                        'check his career profiles
                        Dim leaderDemocracyWeight As Integer = 0
                        Dim leaderAristocracyWeight As Integer = 0
                        ' Profile values above 3 count as weight (value - 3) in two sums: one for
                        ' the regime's own system (democracy or meritocracy) and one for
                        ' autocracy. Example: meritocracy 5 adds 2; autocracy 6 adds 3.
                        For targetLeaderCounter = game.Data.StringListObj(profilePointer).Length To 0 Step -1
                            targetLeaderSL = Val(game.Data.StringListObj(profilePointer).Data(targetLeaderCounter, 0))
                            If targetLeaderSL = leaderId Then
                                targetLeaderProfile = game.Data.StringListObj(profilePointer).Data(targetLeaderCounter, 1)
                                targetLeaderProfileValue = Val(game.Data.StringListObj(profilePointer).Data(targetLeaderCounter, 2))
                                If targetLeaderProfile.ToLower = leaderProfile And targetLeaderProfileValue > 3 Then
                                    leaderDemocracyWeight = leaderDemocracyWeight + (targetLeaderProfileValue - 3)
                                End If
                                If targetLeaderProfile.ToLower = "autocracy" And targetLeaderProfileValue > 3 Then
                                    leaderAristocracyWeight = leaderAristocracyWeight + (targetLeaderProfileValue - 3)
                                End If
                            End If
                        Next
                        ' Any positive weight for the regime's own system zeroes readiness.
                        ' Otherwise the base is 25 + virtus/2, or 75 + 25 per autocracy weight +
                        ' virtus/2, plus the hint bonus. Example: virtus 60, autocracy 5 (weight
                        ' 2) and hint 2 give 75 + 50 + 30 + 50 = 205. The value is not capped at
                        ' 100.
                        If leaderDemocracyWeight <= 0 Then
                            If leaderAristocracyWeight <= 0 Then
                                coupModificator = 25 + CInt(leaderVirtus / 2)
                            Else
                                coupModificator = (75 + (leaderAristocracyWeight * 25)) + CInt(leaderVirtus / 2)
                            End If
                            coupModificator += (Math.Min(4, leaderCoupHint)) * 25
                        Else
                            coupModificator = 0
                        End If

                        'decrease placement
                        If game.Data.Round < 20 Then
                            ' Same early-game scaling as OPL. At round 10, 205 becomes CInt(102.5)
                            ' = 102. The round-40 rule then gives 51 + CInt(12.75) = 51 + 13 = 64.
                            coupModificator = CInt(coupModificator * game.Data.Round / 20)
                        End If
                        If game.Data.Round < 40 Then
                            coupModificator = CInt(coupModificator * 0.5) + CInt(coupModificator * 0.5 * game.Data.Round / 40)
                        End If

                        ' coupReady is stored before the random cut, the shady bonus and the AI
                        ' bonus. The unit readiness, executions and faction shifts later in a coup
                        ' all read this stored value, not the rolled coupModificator.
                        game.Data.StringListObj(pointer).SetData2(0, leaderId, 1, "coupReady", 2, coupModificator.ToString, True)

                        ' The generator is seeded from regId and leaderId, so the same leader in
                        ' the same regime gets the same first draw on every call. A leader who
                        ' fails the cut keeps failing until his coupModificator rises.
                        Dim leaderRandy As New Random(regId * 9500 + leaderId)
                        If leaderValue = 3 Or leaderValue = 4 Then
                            ' For leaderValue 3 or 4 the draw is 1..75, so readiness of 75 or more
                            ' always survives. For other leaders the draw is 1..100. On a failed
                            ' draw the modifier becomes 0, and the later shady multiplier keeps it
                            ' at 0.
                            If leaderRandy.Next(1, 76) > coupModificator Then
                                coupModificator = 0
                            End If
                        Else
                            If leaderRandy.Next(1, 101) > coupModificator Then
                                coupModificator = 0
                            End If
                        End If

                        ' Shady points scale readiness by the same shadyPoints / 30 factor as OPL.
                        ' With an average of 15, 64 becomes 96.
                        If shadyPoints_WeightByHex > 0 Then
                            coupModificator = coupModificator + CInt(coupModificator * shadyPoints_WeightByHex / 30)
                        End If

                        'add bonus for AI
                        If game.Data.RegimeObj(game.Data.Turn).AI AndAlso coupSoldierNum > 0 Then
                            If coupSoldierNum <= 10 Then
                                If DrawMod.RandyNumber.Next(0, 100) < 40 Then coupModificator = 100
                            ElseIf coupSoldierNum <= 20 Then
                                If DrawMod.RandyNumber.Next(0, 100) < 60 Then coupModificator = 100
                            Else
                                If DrawMod.RandyNumber.Next(0, 100) < 80 Then coupModificator = 100
                            End If
                        End If

                        'get his power
                        Dim supporterBasePower As Integer = 0
                        Dim supporterModPower As Integer = 0
                        ' coupRebelStrength becomes a mean of readiness weighted by
                        ' Helper_LeaderTroopPromilage. Leaders at readiness 0 add 0 to both sums,
                        ' so they do not dilute the mean. Example: 100 at 300 and 50 at 100 give
                        ' 35000 / 400 = 87.5, which CInt rounds to 88.
                        If leaderValue = 3 Or leaderValue = 4 Then
                            If coupModificator > 0 Then
                                supporterBasePower = coupModificator
                                supporterModPower = game.EventRelatedObj.Helper_LeaderTroopPromilage(leaderId)
                            End If
                            coupRebelStrength = coupRebelStrength + (supporterBasePower * supporterModPower)
                            coupRebelStrengthCounter = coupRebelStrengthCounter + supporterModPower
                        End If
                    End If
                Next
            Else
                ' Without a democracy or meritocracy marker, every leader of the regime is given
                ' coupReady 0. That later makes each led unit loyal and exposes leaderValue 5 and
                ' 6 to execution.
                For tmpId = 0 To game.Data.StringListObj(leaderListPointer).Length
                    leaderId = Val(game.Data.StringListObj(leaderListPointer).Data(tmpId, 0))
                    leaderPosition = game.Data.StringListObj(leaderListPointer).Data(tmpId, 3)
                    leaderName = game.Data.StringListObj(leaderListPointer).Data(tmpId, 4)
                    leaderRegimeId = Val(game.Data.StringListObj(leaderListPointer).Data(tmpId, 5))
                    leaderValue = Val(game.Data.StringListObj(leaderListPointer).Data(tmpId, 6))
                    leaderVirtus = Val(game.Data.StringListObj(leaderListPointer).Data(tmpId, 46))
                    secondaryCabinetVirtus = Val(game.Data.StringListObj(leaderListPointer).Data(tmpId, 47))
                    If leaderRegimeId = regId Then
                        game.Data.StringListObj(pointer).SetData2(0, leaderId, 1, "coupReady", 2, 0.ToString, True)
                    End If
                Next
            End If

            ' Math.Max avoids division by zero when no leader contributed; the MCP is then 0.
            coupRebelStrength = CInt(coupRebelStrength / Math.Max(1, coupRebelStrengthCounter))
            coupMCP = coupRebelStrength
            ' Without a democracy or meritocracy marker, coupMCP is 0. A coup can then still come
            ' from the AI +50 below, from debug mode, or from forceCoup.
            If Not qcMeritocracy And Not qcDemocracy Then coupMCP = 0
            game.Data.StringListObj(relListPointer).SetData2(0, regId, 1, "coupOPL", 2, lastOPL, True)
            'set values
            game.Data.StringListObj(relListPointer).SetData2(0, regId, 1, "coupMCP", 2, coupMCP, True)

            '++++++++++++++++++++++++++ decision
            If lastSystemChange > 0 And lastSystemChange > game.Data.Round - 20 Then Exit Function
            Dim execCoup As Boolean = False
            coupChance = 0
            ' AI regimes get +50 MCP. This makes the 50 threshold reachable on OPL alone, and the
            ' boosted value also sets the readiness of leaderless units in the battle (coupMCP +
            ' 10).
            If game.Data.RegimeObj(game.Data.Turn).AI Then coupMCP = coupMCP + 50
            ' The chance is 5 plus a tenth of MCP, scaled by OPL / 1000 and capped at 100.
            ' Example: MCP 80 and OPL 1500 give 13 * 1.5 = 19.5, which CInt rounds to 20, and the
            ' roll of 0..99 fires 20% of the time. Below OPL 1000 or MCP 50 the chance stays 0.
            If lastOPL >= 1000 And coupMCP >= 50 Then
                'calculate the coup chance
                coupChance = 5 + CInt(coupMCP / 10)
                coupChance = CInt(coupChance * lastOPL / 1000)
                coupChance = Math.Min(100, coupChance)
                ' Next(0, 100) returns 0..99, so a chance of 100 always fires and a chance of 0
                ' never does.
                If coupChance > DrawMod.RandyNumber.Next(0, 100) Then
                    execCoup = True
                End If
            End If
            If debugFree Then execCoup = True
            If forceCoup Then
                execCoup = True
            End If

            ' The stored chance is the rolled value; it stays 0 when the thresholds were missed,
            ' even if debug mode or forceCoup executes the coup.
            game.Data.StringListObj(relListPointer).SetData2(0, regId, 1, "coupChance", 2, coupChance, True)
            'exec coup
            If Not execCoup Then Exit Function
            Dim rebelList As New SimpleList
            ' The capital's location id comes from column 12 of the regime row. The capital zone
            ' is the troopPointer row whose column 6 holds that location, and its column 0 gives
            ' the zone id.
            Dim capitalLocationId As Integer = Val(game.Data.StringListObj(vListPointer).GetData(0, regId, 12))
            Dim capitalZoneId As Integer = Val(game.Data.StringListObj(troopPointer).GetData(6, capitalLocationId, 0))
            Dim capitalLocNr As Integer = game.HandyFunctionsObj.GetLocationByID(capitalLocationId)
            ' When the capital location cannot be found, the coup does nothing further and the
            ' method returns False after having stored its values.
            If capitalLocNr >= 0 Then
                Dim zonesLibVar As Integer = game.Data.FindLibVar("Zones", seData)
                Dim totalPowerPts As Integer = 0
                Dim leaderlessPowerPts As Integer = 0
                Dim hqList As New SimpleList
                Dim unitHq As Integer
                Dim hqHistorical As Integer
                Dim jobType As Integer
                Dim hqLeaderId As Integer

                'power of units without a military leader
                For tmpI = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(tmpI).Regime = game.Data.Turn And game.Data.UnitObj(tmpI).PreDef = -1 And game.Data.UnitObj(tmpI).Historical > -1 Then
                        If game.Data.UnitObj(tmpI).IsHQ Then
                            unitHq = tmpI
                        Else
                            unitHq = game.Data.UnitObj(tmpI).HQ
                        End If
                        If unitHq > -1 Then
                            hqList.AddWeight(unitHq, 1, 0, 0, 0, 0, 0, True, False, False)
                            hqHistorical = game.Data.UnitObj(unitHq).Historical
                            jobType = 4
                            If game.Data.HistoricalUnitObj(hqHistorical).Type = 5 Then
                                jobType = 3
                            End If
                            hqLeaderId = game.EventRelatedObj.CheckHardcoded_JobLeader(jobType, game.Data.HistoricalUnitObj(hqHistorical).ID, regId)
                            If hqLeaderId <= 0 Then
                                leaderlessPowerPts += game.HandyFunctionsObj.GetPowerPtsAbsolute(tmpI, False, True)
                            End If
                            totalPowerPts += game.HandyFunctionsObj.GetPowerPtsAbsolute(tmpI, False, True)
                        End If
                    End If
                Next tmpI

                Dim revModNumber As Single
                Dim revPtsModPercent As Integer = 0
                If leaderlessPowerPts > 0 Then
                    revModNumber = CSng(leaderlessPowerPts / totalPowerPts)
                    If hqList.Counter = 0 Then
                        revModNumber = CSng((2.0F + revModNumber) / 3.0F)
                    ElseIf hqList.Counter <= 2 Then
                        revModNumber = CSng((1.0F + revModNumber) / 2.0F)
                    ElseIf hqList.Counter <= 4 Then
                        revModNumber = CSng((0.5F + revModNumber) / 1.5F)
                    End If
                    If revModNumber < 0.15 Then
                        revPtsModPercent = coupMCP + 10
                    ElseIf revModNumber < 0.3 Then
                        revPtsModPercent = coupMCP - 10
                    ElseIf revModNumber < 0.45 Then
                        revPtsModPercent = CInt(coupMCP * 0.66)
                    ElseIf revModNumber < 0.6 Then
                        revPtsModPercent = CInt(coupMCP * 0.5)
                    ElseIf revModNumber < 0.75 Then
                        revPtsModPercent = CInt(coupMCP * 0.33)
                    ElseIf revModNumber < 0.9 Then
                        revPtsModPercent = CInt(coupMCP * 0.25)
                    Else
                        revPtsModPercent = 0
                    End If

                    If revPtsModPercent < 0 Then revPtsModPercent = 0
                End If

                'list all units with their loyalty, power and zone
                Dim unitCoupReady As Integer
                Dim unitPowerPts As Integer
                Dim unitZoneId As Integer
                ' Builds one rebelList entry for each unit of the acting regime that has a
                ' historical unit, has PreDef -1, and has an HQ (itself or its parent). Units
                ' without an HQ take no part in the fighting.
                For tmpI = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(tmpI).Regime = game.Data.Turn And game.Data.UnitObj(tmpI).PreDef = -1 And game.Data.UnitObj(tmpI).Historical > -1 Then
                        If game.Data.UnitObj(tmpI).IsHQ Then
                            unitHq = tmpI
                        Else
                            unitHq = game.Data.UnitObj(tmpI).HQ
                        End If
                        If unitHq > -1 Then
                            hqHistorical = game.Data.UnitObj(unitHq).Historical
                            jobType = 4
                            If game.Data.HistoricalUnitObj(hqHistorical).Type = 5 Then
                                jobType = 3
                            End If
                            hqLeaderId = game.EventRelatedObj.CheckHardcoded_JobLeader(jobType, game.Data.HistoricalUnitObj(hqHistorical).ID, regId)
                            If hqLeaderId > 0 Then
                                ' A unit led through its HQ by a leader takes that leader's stored
                                ' coupReady. A unit whose HQ has no leader takes coupMCP + 10, so
                                ' it sides with the coup when coupMCP is 0 or more.
                                unitCoupReady = Val(game.Data.StringListObj(pointer).GetData2(0, hqLeaderId, 1, "coupReady", 2))
                            Else
                                unitCoupReady = coupMCP + 10
                            End If
                            unitPowerPts = game.HandyFunctionsObj.GetPowerPtsAbsolute(tmpI, False, True)
                            ' The unit's zone is the value of the "Zones" hex library variable on
                            ' its hex, found once through FindLibVar.
                            unitZoneId = game.Data.MapObj(0).HexObj(game.Data.UnitObj(tmpI).X, game.Data.UnitObj(tmpI).Y).GetHexLibVarValue(zonesLibVar)
                            ' The entry holds Id = unit number (later used as the -999 destroyed
                            ' marker), Weight = readiness, Data1/Data2 = hex X/Y, Data3 = power
                            ' points, Data4 = zone, Data5 = historical unit ID.
                            rebelList.Add(tmpI, unitCoupReady, game.Data.UnitObj(tmpI).X, game.Data.UnitObj(tmpI).Y, unitPowerPts, unitZoneId, game.Data.HistoricalUnitObj(game.Data.UnitObj(tmpI).Historical).ID, True, False)
                        End If
                    End If
                Next tmpI

                Dim loyalistZoneVictories As String = ""
                Dim rebelZoneVictories As String = ""
                Dim loyalistUnitsDestroyed As String = ""
                Dim rebelUnitsDestroyed As String = ""
                Dim loyalistUnitsLosses As String = ""
                Dim rebelUnitsLosses As String = ""
                Dim loyalistZoneList As New SimpleStringList
                Dim rebelZoneList As New SimpleStringList
                Dim zoneList As New SimpleList
                Dim reportText As String

                'fight out each zone
                Dim unitX As Integer
                Dim unitY As Integer
                Dim zoneId As Integer
                Dim otherZoneId As Integer
                Dim rebelZoneStrength As Integer
                Dim loyalZoneStrength As Integer
                Dim zoneWon As Integer
                ' Each zone is fought once, when the first unit standing in it is reached. All
                ' units in the same zone are then summed into a rebel strength and a loyal
                ' strength.
                For tmpI = 0 To rebelList.Counter
                    unitX = rebelList.Data1(tmpI)
                    unitY = rebelList.Data2(tmpI)
                    rebelZoneStrength = 0
                    loyalZoneStrength = 0
                    zoneId = game.Data.MapObj(0).HexObj(unitX, unitY).GetHexLibVarValue(zonesLibVar)
                    ' Zones with id 0 or below are never fought over, so units there get no
                    ' zoneList entry and are skipped by the later destruction and loss passes.
                    If zoneList.FindNr(zoneId, -1, -1, -1, -1, -1) = -1 And zoneId > 0 Then
                        For tmpId = 0 To rebelList.Counter
                            otherZoneId = game.Data.MapObj(0).HexObj(rebelList.Data1(tmpId), rebelList.Data2(tmpId)).GetHexLibVarValue(zonesLibVar)
                            If zoneId = otherZoneId Then
                                unitCoupReady = rebelList.Weight(tmpId)
                                If unitCoupReady > 0 Then
                                    ' A positive readiness adds power * readiness / 100 to the
                                    ' rebels, so readiness above 100 adds more than the unit's
                                    ' power. Below 50 it also adds 25% of the power to the
                                    ' loyalists. Zero readiness adds the full power to the
                                    ' loyalists. Example: 1000 points at readiness 40 give 400
                                    ' rebel and 250 loyal.
                                    rebelZoneStrength += CInt(rebelList.Data3(tmpId) * unitCoupReady / 100)
                                    If unitCoupReady < 50 Then
                                        loyalZoneStrength += CInt(rebelList.Data3(tmpId) * 25 / 100)
                                    End If
                                Else
                                    loyalZoneStrength += rebelList.Data3(tmpId)
                                End If
                            End If
                        Next tmpId
                        zoneWon = 0
                        ' Ties go to the rebels, as does a zone with less than 1 loyal point.
                        ' Example: 400 rebel points against 250 + 800 = 1050 loyal points is a
                        ' loyalist win.
                        If rebelZoneStrength >= loyalZoneStrength Or loyalZoneStrength < 1 Then
                            zoneWon = 1
                            If rebelZoneVictories.Length > 0 Then
                                rebelZoneVictories += ", "
                            End If
                            ' The zone's display name is column 7 of its troopPointer row. The
                            ' same text feeds both the comma-joined summary and the per-zone list
                            ' used for the bulleted report.
                            reportText = game.Data.StringListObj(troopPointer).GetData(0, zoneId, 7) + " had " + rebelZoneStrength.ToString + " strength pts of revolutionary forces VS " + loyalZoneStrength.ToString + " loyalist strength pts"
                            rebelZoneVictories += reportText
                            rebelZoneList.Add(reportText, 1, 0, 0, 0, 0, 0, False, False)
                        Else
                            zoneWon = 0
                            If loyalistZoneVictories.Length > 0 Then
                                loyalistZoneVictories += ", "
                            End If
                            reportText = game.Data.StringListObj(troopPointer).GetData(0, zoneId, 7) + " had " + rebelZoneStrength.ToString + " strength pts of revolutionary forces VS " + loyalZoneStrength.ToString + " loyalist strength pts"
                            loyalistZoneVictories += reportText
                            loyalistZoneList.Add(reportText, 1, 0, 0, 0, 0, 0, False, False)
                        End If
                        ' zoneList holds Id = zone, Weight = 1 if the rebels won and 0 if the
                        ' loyalists won, Data1 = rebel strength, Data2 = loyal strength. Later
                        ' loss ratios and handovers all read these fields.
                        zoneList.Add(zoneId, zoneWon, rebelZoneStrength, loyalZoneStrength, 0, 0, 0, True, False)
                    End If
                Next tmpI

                Dim capitalZoneNr As Integer = zoneList.FindNr(capitalZoneId, -1, -1, -1, -1, -1)
                ' The coup succeeds only if the capital zone was fought and won by the rebels,
                ' unless debug mode is on. A capital zone with no units has no entry, so the coup
                ' fails. A failed coup changes nothing beyond the values already stored, and the
                ' method returns False.
                If debugFree OrElse (capitalZoneNr <> -1 AndAlso zoneList.Weight(capitalZoneNr) <> 0) Then
                    troopPointer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 123, 0, 0))

                    'mark destroyed units
                    Dim unitNr As Integer
                    Dim unitZoneNr As Integer
                    Dim unitIsDestroyed As Boolean
                    Dim hexHasEnemies As Boolean
                    Dim hexUnitHistorical As Integer
                    Dim hexUnitHistoricalId As Integer
                    Dim innerNr As Integer
                    Dim zoneCapitalLocationId As Integer
                    Dim zoneCapitalLocNr As Integer
                    For tmpI = 0 To rebelList.Counter
                        ' Unit numbers are resolved from the stored historical ID through
                        ' GetHistoricalUnitByID and GetUnitByHistorical on each pass, rather than
                        ' taken from rebelList.Id.
                        unitNr = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(rebelList.Data5(tmpI)))
                        If unitNr > -1 Then
                            unitZoneId = rebelList.Data4(tmpI)
                            unitZoneNr = zoneList.FindNr(unitZoneId, -1, -1, -1, -1, -1)
                            unitX = rebelList.Data1(tmpI)
                            unitY = rebelList.Data2(tmpI)
                            unitPowerPts = rebelList.Data3(tmpI)
                            If unitZoneNr > -1 Then
                                unitIsDestroyed = False
                                hexHasEnemies = False
                                ' A hex has enemies when any unit on it, matched by historical ID,
                                ' is on the other side from this unit. Sides are decided only by
                                ' the sign of the readiness.
                                For tmpId = 0 To game.Data.MapObj(0).HexObj(unitX, unitY).UnitCounter
                                    hexUnitHistorical = game.Data.UnitObj(game.Data.MapObj(0).HexObj(unitX, unitY).UnitList(tmpId)).Historical
                                    If hexUnitHistorical > -1 Then
                                        hexUnitHistoricalId = game.Data.HistoricalUnitObj(hexUnitHistorical).ID
                                        For innerNr = 0 To rebelList.Counter
                                            If rebelList.Data5(innerNr) = hexUnitHistoricalId Then
                                                If rebelList.Weight(innerNr) > 0 And rebelList.Weight(tmpI) <= 0 Then hexHasEnemies = True
                                                If rebelList.Weight(innerNr) <= 0 And rebelList.Weight(tmpI) > 0 Then hexHasEnemies = True
                                            End If
                                        Next innerNr
                                    End If
                                Next tmpId
                                ' Units that meet enemies on their hex are destroyed if their side
                                ' lost the zone: loyal units in a rebel-won zone, rebel units in a
                                ' loyalist-won zone. The winning side's units there survive.
                                If hexHasEnemies Then
                                    If zoneList.Weight(unitZoneNr) > 0 Then
                                        If rebelList.Weight(tmpI) <= 0 Then unitIsDestroyed = True
                                        If unitIsDestroyed Then
                                            If loyalistUnitsDestroyed.Length > 0 Then loyalistUnitsDestroyed += ", "
                                            loyalistUnitsDestroyed += game.Data.UnitObj(unitNr).Name
                                        End If
                                    Else
                                        If rebelList.Weight(tmpI) > 0 Then unitIsDestroyed = True
                                        If unitIsDestroyed Then
                                            If rebelUnitsDestroyed.Length > 0 Then rebelUnitsDestroyed += ", "
                                            rebelUnitsDestroyed += game.Data.UnitObj(unitNr).Name
                                        End If
                                    End If
                                End If
                                ' A unit standing on its zone's capital location is destroyed by
                                ' the same side rule even with no enemy on the hex. The zone
                                ' capital comes from column 6 of the zone's troopPointer row.
                                zoneCapitalLocationId = Val(game.Data.StringListObj(troopPointer).GetData(0, zoneList.Id(unitZoneNr), 6))
                                zoneCapitalLocNr = game.HandyFunctionsObj.GetLocationByID(zoneCapitalLocationId)
                                If (zoneCapitalLocNr > -1 And Not unitIsDestroyed) AndAlso (unitX = game.Data.LocObj(zoneCapitalLocNr).X And unitY = game.Data.LocObj(zoneCapitalLocNr).Y) Then
                                    If zoneList.Weight(unitZoneNr) > 0 Then
                                        If rebelList.Weight(tmpI) <= 0 Then unitIsDestroyed = True
                                        If unitIsDestroyed Then
                                            If loyalistUnitsDestroyed.Length > 0 Then loyalistUnitsDestroyed += ", "
                                            loyalistUnitsDestroyed += game.Data.UnitObj(unitNr).Name
                                        End If
                                    Else
                                        If rebelList.Weight(tmpI) > 0 Then unitIsDestroyed = True
                                        If unitIsDestroyed Then
                                            If rebelUnitsDestroyed.Length > 0 Then rebelUnitsDestroyed += ", "
                                            rebelUnitsDestroyed += game.Data.UnitObj(unitNr).Name
                                        End If
                                    End If
                                End If
                                If unitIsDestroyed Then
                                    ' -999 marks the entry as destroyed. The HQ handover below may
                                    ' replace it with a live unit number again.
                                    rebelList.Id(tmpI) = -999
                                End If
                            End If
                        End If
                    Next tmpI

                    'destroyed HQs hand over to one of their surviving units
                    Dim hqSubUnits As SimpleList
                    Dim subUnitNr As Integer
                    For tmpI = 0 To rebelList.Counter
                        ' Destroyed HQs whose historical type is 5 may survive by moving onto one
                        ' of their own subordinates on the same side. All other destroyed units
                        ' stay marked.
                        If rebelList.Id(tmpI) = -999 Then
                            unitNr = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(rebelList.Data5(tmpI)))
                            If unitNr > -1 AndAlso (game.Data.UnitObj(unitNr).IsHQ And game.Data.UnitObj(unitNr).Historical > -1) AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(unitNr).Historical).Type = 5 Then
                                hqSubUnits = New SimpleList
                                For tmpId = 0 To rebelList.Counter
                                    If rebelList.Id(tmpId) <> -999 Then
                                        subUnitNr = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(rebelList.Data5(tmpId)))
                                        ' Candidates are live entries whose unit has this HQ and
                                        ' whose readiness has the same sign as the HQ's. Each is
                                        ' weighted by its power points.
                                        If game.Data.UnitObj(subUnitNr).HQ = unitNr AndAlso ((rebelList.Weight(tmpI) > 0 And rebelList.Weight(tmpId) > 0) Or (rebelList.Weight(tmpI) <= 0 And rebelList.Weight(tmpId) <= 0)) Then
                                            hqSubUnits.Add(subUnitNr, rebelList.Data3(tmpId), 0, 0, 0, 0, 0, True, False)
                                        End If
                                    End If
                                Next tmpId
                                If hqSubUnits.Counter > -1 Then
                                    ' GetRandomIdbasedOnWeight picks a candidate, so stronger
                                    ' subordinates are likelier hosts. The HQ is moved on the hex
                                    ' unit lists and in its X/Y, so both views agree on its
                                    ' location.
                                    subUnitNr = hqSubUnits.GetRandomIdbasedOnWeight()
                                    If subUnitNr > -1 Then
                                        game.Data.MapObj(0).HexObj(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y).RemoveUnitFromList(unitNr)
                                        game.Data.MapObj(0).HexObj(game.Data.UnitObj(subUnitNr).X, game.Data.UnitObj(subUnitNr).Y).AddUnitToList(unitNr)
                                        game.Data.UnitObj(unitNr).X = game.Data.UnitObj(subUnitNr).X
                                        game.Data.UnitObj(unitNr).Y = game.Data.UnitObj(subUnitNr).Y
                                        ' Putting the unit number back into Id clears the -999
                                        ' mark, so the removal loop keeps the HQ and it is treated
                                        ' as a survivor afterwards.
                                        rebelList.Id(tmpI) = unitNr
                                    End If
                                End If
                            End If
                        End If
                    Next tmpI

                    'remove destroyed units and apply losses
                    closestCapital = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 160, 0, 0))
                    Dim removedZoneId As Integer
                    Dim removedPowerPts As Integer
                    Dim zonePop As Integer
                    Dim loyalLossRatio As Single
                    Dim rebelLossRatio As Single
                    Dim lossUnitNr As Integer
                    For tmpI = 0 To rebelList.Counter
                        If rebelList.Id(tmpI) = -999 Then
                            unitNr = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(rebelList.Data5(tmpI)))
                            If unitNr > -1 Then
                                ' A destroyed unit's power points are added to the "pop" of the
                                ' zone it stood in (through the closestCapital list), so the
                                ' removed troops become population there. Units on zone 0 or below
                                ' are removed without this.
                                removedZoneId = game.Data.MapObj(0).HexObj(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y).GetHexLibVarValue(zonesLibVar)
                                If removedZoneId > 0 Then
                                    removedPowerPts = game.HandyFunctionsObj.GetPowerPtsAbsolute(unitNr, False, True)
                                    zonePop = Val(game.Data.StringListObj(closestCapital).GetData2(0, removedZoneId, 1, "pop", 2))
                                    zonePop += removedPowerPts
                                    game.Data.StringListObj(closestCapital).SetData2(0, removedZoneId, 1, "pop", 2, zonePop, True)
                                End If
                                game.Data.RemoveUnit(unitNr, Nothing, False)
                            End If
                        Else
                            unitNr = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(rebelList.Data5(tmpI)))
                            If unitNr > -1 Then
                                unitZoneId = rebelList.Data4(tmpI)
                                unitZoneNr = zoneList.FindNr(unitZoneId, -1, -1, -1, -1, -1)
                                If unitZoneNr > -1 Then
                                    If rebelList.Weight(tmpI) <= 0 Then
                                        ' Survivors lose a share equal to the opposing strength
                                        ' over their own, divided by 5 and capped at 50%. In the
                                        ' 400-versus-1050 zone, loyal units lose 400 / 1050 / 5 =
                                        ' 0.076, or 8%. Rebel units lose 2.625 / 5 = 0.525, capped
                                        ' to 50%.
                                        loyalLossRatio = CSng(zoneList.Data1(unitZoneNr) / Math.Max(1, zoneList.Data2(unitZoneNr)))
                                        loyalLossRatio /= 5.0F
                                        If loyalLossRatio > 0.5 Then
                                            loyalLossRatio = 0.5F
                                        End If
                                        If loyalLossRatio > 0.0F Then
                                            game.EventRelatedObj.ExecRemoveTroopsHistorical(-1, rebelList.Data5(tmpI), -1, CInt(loyalLossRatio * 100.0F), "")
                                        End If
                                        ' The unit is looked up again after
                                        ' ExecRemoveTroopsHistorical, and a loss line is added
                                        ' only if it still resolves.
                                        lossUnitNr = game.HandyFunctionsObj.GetHistoricalUnitByID(rebelList.Data5(tmpI))
                                        If lossUnitNr > -1 Then
                                            lossUnitNr = game.HandyFunctionsObj.GetUnitByHistorical(lossUnitNr)
                                            If lossUnitNr > -1 Then
                                                If loyalistUnitsLosses.Length > 0 Then loyalistUnitsLosses += ", "
                                                loyalistUnitsLosses = loyalistUnitsLosses + game.Data.UnitObj(lossUnitNr).Name + " lost " + CInt(loyalLossRatio * 100.0F).ToString + "%."
                                            End If
                                        End If
                                    Else
                                        rebelLossRatio = CSng(zoneList.Data2(unitZoneNr) / Math.Max(1, zoneList.Data1(unitZoneNr)))
                                        rebelLossRatio /= 5.0F
                                        If rebelLossRatio > 0.5 Then
                                            rebelLossRatio = 0.5F
                                        End If
                                        If rebelLossRatio > 0.0F Then
                                            game.EventRelatedObj.ExecRemoveTroopsHistorical(-1, rebelList.Data5(tmpI), -1, CInt(rebelLossRatio * 100.0F), "")
                                        End If
                                        lossUnitNr = game.HandyFunctionsObj.GetHistoricalUnitByID(rebelList.Data5(tmpI))
                                        If lossUnitNr > -1 Then
                                            lossUnitNr = game.HandyFunctionsObj.GetUnitByHistorical(lossUnitNr)
                                            If lossUnitNr > -1 Then
                                                If rebelUnitsLosses.Length > 0 Then rebelUnitsLosses += ", "
                                                rebelUnitsLosses = rebelUnitsLosses + game.Data.UnitObj(lossUnitNr).Name + " lost " + CInt(rebelLossRatio * 100.0F).ToString + "%."
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next tmpI

                    'leaders: execute, join rebels or stay
                    Dim leaderKillList As New SimpleList
                    Dim leaderNewFollowersList As New SimpleList
                    Dim leaderStayList As New SimpleList
                    Dim leaderUnitHistoricalId As Integer
                    Dim joinRebels As Integer
                    Dim leaderCoupReady As Integer
                    Dim leaderZoneNr As Integer
                    ' Decides each leader's fate. Leaders with leaderValue 3 or 4 follow the side
                    ' of their own unit, leaders with 5 or 6 depend on coupReady, and leaders with
                    ' 10 depend on both the zone result and coupReady.
                    For tmpId = 0 To game.Data.StringListObj(leaderListPointer).Length
                        leaderId = Val(game.Data.StringListObj(leaderListPointer).Data(tmpId, 0))
                        leaderPosition = game.Data.StringListObj(leaderListPointer).Data(tmpId, 3)
                        leaderName = game.Data.StringListObj(leaderListPointer).Data(tmpId, 4)
                        leaderRegimeId = Val(game.Data.StringListObj(leaderListPointer).Data(tmpId, 5))
                        leaderValue = Val(game.Data.StringListObj(leaderListPointer).Data(tmpId, 6))
                        leaderUnitHistoricalId = Val(game.Data.StringListObj(leaderListPointer).Data(tmpId, 7))
                        If leaderRegimeId = regId Then
                            If (leaderValue = 3 Or leaderValue = 4) And leaderUnitHistoricalId > 0 Then
                                unitNr = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(leaderUnitHistoricalId))
                                If unitNr > -1 Then
                                    joinRebels = 0
                                    For innerNr = 0 To rebelList.Counter
                                        ' A leader with leaderValue 3 or 4 whose unit entry has
                                        ' readiness 0 or below, meaning it fought for the
                                        ' government, goes over to the regime in rebelRegimeId.
                                        If rebelList.Data5(innerNr) = leaderUnitHistoricalId AndAlso rebelList.Weight(innerNr) <= 0 Then
                                            joinRebels = 1
                                        End If
                                    Next innerNr
                                    If joinRebels = 1 Then
                                        ' A defecting leader gets rebelRegimeId in column 5,
                                        ' columns 6 and 7 cleared, the old regime in column 26 and
                                        ' the round in column 25. Helper_RemoveAllTraceOfLeader
                                        ' then runs for him.
                                        game.Data.StringListObj(leaderListPointer).Data(tmpId, 5) = rebelRegimeId.ToString
                                        game.Data.StringListObj(leaderListPointer).Data(tmpId, 6) = "0"
                                        game.Data.StringListObj(leaderListPointer).Data(tmpId, 7) = "0"
                                        game.Data.StringListObj(leaderListPointer).Data(tmpId, 26) = regId.ToString
                                        game.Data.StringListObj(leaderListPointer).Data(tmpId, 25) = game.Data.Round.ToString
                                        game.EventRelatedObj.Helper_RemoveAllTraceOfLeader(leaderId)
                                        leaderNewFollowersList.Add(leaderId, 1, 0, 0, 0, 0, 0, True, False)
                                    Else
                                        leaderStayList.Add(leaderId, 1, 0, 0, 0, 0, 0, True, False)
                                    End If
                                End If
                            End If
                            ' Leaders with leaderValue 5 or 6 and stored coupReady 0 or below are
                            ' executed: their advisor slot is reset, columns 5 to 7 are cleared,
                            ' and they are counted in the kill list for the report.
                            If leaderValue = 5 Or leaderValue = 6 Then
                                leaderCoupReady = Val(game.Data.StringListObj(pointer).GetData2(0, leaderId, 1, "coupReady", 2))
                                If leaderCoupReady <= 0 Then
                                    game.EventRelatedObj.HelperResetAdvisorFor(leaderId, False, regId)
                                    game.Data.StringListObj(leaderListPointer).Data(tmpId, 5) = "0"
                                    game.Data.StringListObj(leaderListPointer).Data(tmpId, 6) = "0"
                                    game.Data.StringListObj(leaderListPointer).Data(tmpId, 7) = "0"
                                    game.Data.StringListObj(leaderListPointer).Data(tmpId, 25) = game.Data.Round.ToString
                                    game.Data.StringListObj(leaderListPointer).Data(tmpId, 26) = regId.ToString
                                    game.EventRelatedObj.Helper_RemoveAllTraceOfLeader(leaderId)
                                    leaderKillList.Add(leaderId, 1, 0, 0, 0, 0, 0, True, False)
                                End If
                            End If
                            If leaderValue = 10 Then
                                leaderCoupReady = Val(game.Data.StringListObj(pointer).GetData2(0, leaderId, 1, "coupReady", 2))
                                ' For leaderValue 10, column 7 is used as a zone id and looked up
                                ' in zoneList. Leaders whose zone was not fought are left
                                ' unchanged.
                                leaderZoneNr = zoneList.FindNr(leaderUnitHistoricalId, -1, -1, -1, -1, -1)
                                If leaderZoneNr > -1 Then
                                    ' In a rebel-won zone, a leader with coupReady 0 or below is
                                    ' executed. In a loyalist-won zone, a leader with positive
                                    ' coupReady stays with leaderValue set to 1. Any other leader
                                    ' defects to rebelRegimeId.
                                    If zoneList.Weight(leaderZoneNr) > 0 Then
                                        If leaderCoupReady <= 0 Then
                                            game.EventRelatedObj.HelperResetAdvisorFor(leaderId, False, regId)
                                            game.Data.StringListObj(leaderListPointer).Data(tmpId, 5) = "0"
                                            game.Data.StringListObj(leaderListPointer).Data(tmpId, 6) = "0"
                                            game.Data.StringListObj(leaderListPointer).Data(tmpId, 7) = "0"
                                            game.Data.StringListObj(leaderListPointer).Data(tmpId, 25) = game.Data.Round.ToString
                                            game.Data.StringListObj(leaderListPointer).Data(tmpId, 26) = regId.ToString
                                            game.EventRelatedObj.Helper_RemoveAllTraceOfLeader(leaderId)
                                            leaderKillList.Add(leaderId, 1, 0, 0, 0, 0, 0, True, False)
                                        End If
                                    ElseIf leaderCoupReady > 0 Then
                                        game.Data.StringListObj(leaderListPointer).Data(tmpId, 6) = "1"
                                        game.Data.StringListObj(leaderListPointer).Data(tmpId, 7) = "0"
                                        leaderStayList.Add(leaderId, 1, 0, 0, 0, 0, 0, True, False)
                                    Else
                                        game.Data.StringListObj(leaderListPointer).Data(tmpId, 5) = rebelRegimeId.ToString
                                        game.Data.StringListObj(leaderListPointer).Data(tmpId, 6) = "0"
                                        game.Data.StringListObj(leaderListPointer).Data(tmpId, 7) = "0"
                                        game.Data.StringListObj(leaderListPointer).Data(tmpId, 26) = regId.ToString
                                        game.Data.StringListObj(leaderListPointer).Data(tmpId, 25) = game.Data.Round.ToString
                                        game.EventRelatedObj.Helper_RemoveAllTraceOfLeader(leaderId)
                                        leaderNewFollowersList.Add(leaderId, 1, 0, 0, 0, 0, 0, True, False)
                                    End If
                                End If
                            End If
                        End If
                    Next tmpId

                    'hand over lost zones to the rebels
                    Dim zonesTaken As Integer = 0
                    Dim zonesLost As Integer = 0
                    Dim rebelRegimeNr As Integer = game.HandyFunctionsObj.GetRegimeByID(rebelRegimeId)
                    Dim hexZoneId As Integer
                    For tmpI = 0 To zoneList.Counter
                        ' Each loyalist-won zone goes to the rebel regime: its troopPointer column
                        ' 8 is set to rebelRegimeId, and every hex whose Zones value matches is
                        ' reassigned. The whole map is scanned once per lost zone.
                        If zoneList.Weight(tmpI) <= 0 Then
                            zonesLost += 1
                            game.Data.StringListObj(troopPointer).SetData(0, zoneList.Id(tmpI), 8, rebelRegimeId, False)
                            For unitX = 0 To game.Data.MapObj(0).MapWidth
                                For unitY = 0 To game.Data.MapObj(0).MapHeight
                                    hexZoneId = game.Data.MapObj(0).HexObj(unitX, unitY).GetHexLibVarValue(zonesLibVar)
                                    If hexZoneId = zoneList.Id(tmpI) Then
                                        game.Data.MapObj(0).HexObj(unitX, unitY).Regime = rebelRegimeNr
                                    End If
                                Next unitY
                            Next unitX
                        Else
                            zonesTaken += 1
                        End If
                    Next tmpI
                    ' Surviving coup units claim their own hex for the acting regime, even inside
                    ' a lost zone. Surviving loyal units, and their hexes, move to the rebel
                    ' regime.
                    For tmpI = 0 To rebelList.Counter
                        If rebelList.Id(tmpI) <> -999 Then
                            unitNr = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(rebelList.Data5(tmpI)))
                            If unitNr > -1 Then
                                unitX = game.Data.UnitObj(unitNr).X
                                unitY = game.Data.UnitObj(unitNr).Y
                                If rebelList.Weight(tmpI) > 0 Then
                                    game.Data.MapObj(0).HexObj(unitX, unitY).Regime = game.Data.Turn
                                Else
                                    game.Data.MapObj(0).HexObj(unitX, unitY).Regime = rebelRegimeNr
                                    game.Data.UnitObj(unitNr).Regime = rebelRegimeNr
                                End If
                            End If
                        End If
                    Next tmpI
                    ' Runs after the regime changes, so any unit whose HQ now belongs to another
                    ' regime is cut loose with HQ -1.
                    For tmpI = 0 To rebelList.Counter
                        If rebelList.Id(tmpI) <> -999 Then
                            unitNr = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(rebelList.Data5(tmpI)))
                            If unitNr > -1 Then
                                unitHq = game.Data.UnitObj(unitNr).HQ
                                If unitHq > -1 AndAlso game.Data.UnitObj(unitHq).Regime <> game.Data.UnitObj(unitNr).Regime Then
                                    game.Data.UnitObj(unitNr).HQ = -1
                                End If
                            End If
                        End If
                    Next tmpI

                    'dissolve factions without members
                    Dim factionPass As Integer
                    Dim factionCountList As SimpleList
                    Dim factionRegimeId As Integer
                    Dim factionId As Integer
                    Dim factionRegime As Integer
                    Dim memberCount As Integer
                    Dim leaderFactionId As Integer
                    Dim factionName As String
                    ' Each pass dissolves at most one empty faction, so at most nine disappear.
                    ' Factions are regime rows of the list at cabPointer with column 3 equal to
                    ' regId.
                    For factionPass = 1 To 9
                        factionCountList = New SimpleList
                        factionRegimeId = regId
                        For tmpI = 0 To game.Data.StringListObj(cabPointer).Length
                            factionId = Val(game.Data.StringListObj(cabPointer).Data(tmpI, 0))
                            factionRegime = Val(game.Data.StringListObj(cabPointer).Data(tmpI, 3))
                            If factionRegime = factionRegimeId Then
                                ' memberCount comes from GetData2Count over column 5 (regime) and
                                ' column 13 (faction) of the leader list, for this faction.
                                memberCount = game.Data.StringListObj(leaderListPointer).GetData2Count(5, factionRegimeId, 13, factionId)
                                factionCountList.Add(factionId, memberCount, 0, 0, 0, 0, 0, True, False)
                            End If
                        Next tmpI
                        ' After Sort, entry 0 is treated as the faction with the fewest members.
                        factionCountList.Sort()
                        factionId = factionCountList.Id(0)
                        ' A faction is dissolved only when it has fewer than 1 member, at least
                        ' two factions exist (Counter above 0), and the acting regime is not AI.
                        ' The last faction is therefore never dissolved.
                        If factionCountList.Weight(0) < 1 And factionCountList.Counter > 0 AndAlso Not game.Data.RegimeObj(game.Data.Turn).AI Then
                            For tmpId = game.Data.StringListObj(leaderListPointer).Length To 0 Step -1
                                leaderId = Val(game.Data.StringListObj(leaderListPointer).Data(tmpId, 0))
                                leaderRegimeId = Val(game.Data.StringListObj(leaderListPointer).Data(tmpId, 5))
                                leaderFactionId = Val(game.Data.StringListObj(leaderListPointer).Data(tmpId, 13))
                                If leaderRegimeId = factionRegimeId And leaderFactionId = factionId Then
                                    game.Data.StringListObj(leaderListPointer).Data(tmpId, 13) = "0"
                                    factionName = game.Data.StringListObj(cabPointer).GetData(0, factionId, 4)
                                    game.EventRelatedObj.AddLeaderLog(leaderId, "Left the " + factionName)
                                End If
                            Next tmpId
                            Dim factionRow As Integer = game.Data.StringListObj(cabPointer).FindRow(0, factionId)
                            If factionRow > -1 Then
                                reportText = game.Data.StringListObj(cabPointer).Data(factionRow, 4)
                                game.EventRelatedObj.Helper_AddDetailedReport(DetailType.Faction, factionId, reportText + " has ceased to exist due to lack of members.", -1)
                                game.Data.StringListObj(cabPointer).RemoveRow(factionRow)
                                Dim factionRelationPointer As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 398, 0, 0))
                                Dim relFactionId As Integer
                                Dim relType As Integer
                                ' Relation rows whose column 8 names the dissolved faction are
                                ' deleted when column 9 is 99 or below; rows above 99 are kept.
                                ' The loop runs from the last row down for the same reason as the
                                ' profile loops.
                                For tmpId = game.Data.StringListObj(factionRelationPointer).Length To 0 Step -1
                                    relFactionId = Val(game.Data.StringListObj(factionRelationPointer).Data(tmpId, 8))
                                    relType = Val(game.Data.StringListObj(factionRelationPointer).Data(tmpId, 9))
                                    If relFactionId > 0 And relFactionId = factionId And relType < 99 Then
                                        game.Data.StringListObj(factionRelationPointer).RemoveRow(tmpId)
                                    ElseIf relFactionId > 0 And relFactionId = factionId And relType = 99 Then
                                        game.Data.StringListObj(factionRelationPointer).RemoveRow(tmpId)
                                    End If
                                Next tmpId
                            End If
                        End If
                    Next factionPass

                    'shift faction profiles towards autocracy
                    Dim factionProfilePointer As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(seData, 202, 0, 0))
                    Dim factionProfiles As SimpleStringList
                    Dim memberProfiles As SimpleStringList
                    Dim profileName As String
                    Dim profileValue As Integer
                    Dim memberId As Integer
                    Dim memberFactionId As Integer
                    Dim memberRegimeId As Integer
                    Dim memberCoupReady As Integer
                    Dim positiveCount As Integer
                    Dim factionWeight As Integer
                    Dim memberWeight As Integer
                    Dim profileRow As Integer
                    For tmpI = 0 To game.Data.StringListObj(cabPointer).Length
                        factionId = Val(game.Data.StringListObj(cabPointer).Data(tmpI, 0))
                        factionRegime = Val(game.Data.StringListObj(cabPointer).Data(tmpI, 3))
                        If factionRegime = regId Then
                            factionProfiles = New SimpleStringList
                            memberProfiles = New SimpleStringList
                            For tmpId = 0 To game.Data.StringListObj(factionProfilePointer).Length
                                leaderId = Val(game.Data.StringListObj(factionProfilePointer).Data(tmpId, 0))
                                If factionId = leaderId Then
                                    profileName = game.Data.StringListObj(factionProfilePointer).Data(tmpId, 1)
                                    profileValue = Val(game.Data.StringListObj(factionProfilePointer).Data(tmpId, 2))
                                    ' Profile values are re-centred: 3 and below become negative
                                    ' (3 gives -1, 0 gives -4), and 4 and above become positive (4
                                    ' gives 1, 6 gives 3). A positive weight therefore means the
                                    ' profile is held at 4 or more.
                                    If profileValue <= 3 Then profileValue -= 4
                                    If profileValue >= 4 Then profileValue -= 3
                                    factionProfiles.AddWeight(profileName, profileValue, 0, 0, 0, 0, 0, True, False)
                                End If
                            Next tmpId
                            For innerNr = 0 To game.Data.StringListObj(leaderListPointer).Length
                                memberFactionId = Val(game.Data.StringListObj(leaderListPointer).Data(innerNr, 13))
                                If memberFactionId = factionId Then
                                    memberId = Val(game.Data.StringListObj(leaderListPointer).Data(innerNr, 0))
                                    memberRegimeId = Val(game.Data.StringListObj(leaderListPointer).Data(innerNr, 5))
                                    If memberRegimeId = regId Then
                                        For tmpId = 0 To game.Data.StringListObj(profilePointer).Length
                                            leaderId = Val(game.Data.StringListObj(profilePointer).Data(tmpId, 0))
                                            If memberId = leaderId Then
                                                profileName = game.Data.StringListObj(profilePointer).Data(tmpId, 1)
                                                profileValue = Val(game.Data.StringListObj(profilePointer).Data(tmpId, 2))
                                                If profileValue <= 3 Then profileValue -= 4
                                                If profileValue >= 4 Then profileValue -= 3
                                                memberProfiles.AddWeight(profileName, profileValue, 0, 0, 0, 0, 0, True, False)
                                            End If
                                        Next tmpId
                                        memberCoupReady = Val(game.Data.StringListObj(pointer).GetData2(0, memberId, 1, "coupReady", 2))
                                        ' Each member of the regime adds an autocracy push.
                                        ' Readiness above 50 plus a 0..99 roll gives autocracy +3
                                        ' or +2, and democracy and meritocracy -2. Readiness above
                                        ' a plain 0..99 roll gives +2 and -1. Any other member
                                        ' still adds +1 and -1.
                                        If memberCoupReady > 50 + DrawMod.RandyNumber.Next(0, 100) Then
                                            If DrawMod.RandyNumber.Next(0, 100) > 50 Then
                                                memberProfiles.AddWeight("autocracy", 3, 0, 0, 0, 0, 0, True, False)
                                            Else
                                                memberProfiles.AddWeight("autocracy", 2, 0, 0, 0, 0, 0, True, False)
                                            End If
                                            memberProfiles.AddWeight("democracy", -2, 0, 0, 0, 0, 0, True, False)
                                            memberProfiles.AddWeight("meritocracy", -2, 0, 0, 0, 0, 0, True, False)
                                        ElseIf memberCoupReady > DrawMod.RandyNumber.Next(0, 100) Then
                                            memberProfiles.AddWeight("autocracy", 2, 0, 0, 0, 0, 0, True, False)
                                            memberProfiles.AddWeight("democracy", -1, 0, 0, 0, 0, 0, True, False)
                                            memberProfiles.AddWeight("meritocracy", -1, 0, 0, 0, 0, 0, True, False)
                                        Else
                                            memberProfiles.AddWeight("autocracy", 1, 0, 0, 0, 0, 0, True, False)
                                            memberProfiles.AddWeight("democracy", -1, 0, 0, 0, 0, 0, True, False)
                                            memberProfiles.AddWeight("meritocracy", -1, 0, 0, 0, 0, 0, True, False)
                                        End If
                                    End If
                                End If
                            Next innerNr
                            ' The reshaping runs only when the faction has at least one profile
                            ' and its members produce at least one summed profile, and then only
                            ' if some member profile is net positive.
                            If memberProfiles.Counter > -1 And factionProfiles.Counter > -1 Then
                                positiveCount = 0
                                For tmpId = 0 To memberProfiles.Counter
                                    If memberProfiles.Weight(tmpId) > 0 Then
                                        positiveCount += 1
                                    End If
                                Next tmpId
                                If positiveCount > 0 Then
                                    For tmpId = factionProfiles.Counter To 0 Step -1
                                        profileName = factionProfiles.Id(tmpId)
                                        factionWeight = factionProfiles.Weight(tmpId)
                                        memberWeight = memberProfiles.FindWeightById(profileName)
                                        ' A faction profile held positively is dropped, from the
                                        ' working list and from the list at factionProfilePointer,
                                        ' when its members' summed weight for it is below 1.
                                        If factionWeight > 0 AndAlso memberWeight < 1 Then
                                            factionProfiles.RemoveNr(tmpId)
                                            profileRow = game.Data.StringListObj(factionProfilePointer).FindRow2(0, factionId, 1, profileName)
                                            If profileRow > -1 Then
                                                game.Data.StringListObj(factionProfilePointer).RemoveRow(profileRow)
                                            End If
                                        End If
                                    Next tmpId
                                    ' After ReverseSortHighSpeed, entry 0 is treated as the
                                    ' members' strongest profile.
                                    memberProfiles.ReverseSortHighSpeed(False)
                                    For tmpId = 0 To memberProfiles.Counter
                                        profileName = memberProfiles.Id(tmpId)
                                        memberWeight = memberProfiles.Weight(tmpId)
                                        factionWeight = factionProfiles.FindWeightById(profileName)
                                        ' At most one new profile is added per faction. It must be
                                        ' positive among members and missing from the faction, and
                                        ' the faction must hold fewer than three profiles. It is
                                        ' written at 5 when it is the top member profile,
                                        ' otherwise at 4.
                                        If memberWeight > 0 AndAlso (factionWeight = 0 And factionProfiles.Counter < 2) Then
                                            If tmpId = 0 Then
                                                game.Data.StringListObj(factionProfilePointer).SetData2(0, factionId, 1, profileName, 2, 5, True)
                                                Exit For
                                            End If
                                            game.Data.StringListObj(factionProfilePointer).SetData2(0, factionId, 1, profileName, 2, 4, True)
                                            Exit For
                                        End If
                                    Next tmpId
                                End If
                            End If
                        End If
                    Next tmpI

                    'regime leans towards autocracy
                    Dim autocracyValue As Integer = Val(game.Data.StringListObj(relListPointer).GetData2(0, regId, 1, "autocracy", 2))
                    Dim democracyValue As Integer = Val(game.Data.StringListObj(relListPointer).GetData2(0, regId, 1, "democracy", 2))
                    Dim meritocracyValue As Integer = Val(game.Data.StringListObj(relListPointer).GetData2(0, regId, 1, "meritocracy", 2))
                    ' The regime moves halfway toward full autocracy, and democracy and
                    ' meritocracy are halved. Example: autocracy 40 becomes 70; democracy 45
                    ' becomes CInt(22.5) = 22.
                    autocracyValue += CInt((100 - autocracyValue) / 2)
                    democracyValue = CInt(democracyValue / 2)
                    meritocracyValue = CInt(meritocracyValue / 2)
                    game.Data.StringListObj(relListPointer).SetData2(0, regId, 1, "autocracy", 2, autocracyValue, False)
                    game.Data.StringListObj(relListPointer).SetData2(0, regId, 1, "democracy", 2, democracyValue, False)
                    game.Data.StringListObj(relListPointer).SetData2(0, regId, 1, "meritocracy", 2, meritocracyValue, False)
                    game.EventRelatedObj.Helper_ResetSecretary(regId)

                    ' The cinematic value is one more than a tenth of the highest value in the
                    ' list named by rule variable 971, floored at 1. Example: a highest value of
                    ' 57 gives CInt(5.7) + 1 = 7.
                    Dim ruleListPointer As Integer = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
                    Dim cinematicValue As Integer = game.Data.StringListObj(ruleListPointer).GetHighestValue(0, False)
                    cinematicValue = CInt(cinematicValue / 10)
                    If cinematicValue < 0 Then
                        cinematicValue = 0
                    End If
                    cinematicValue += 1
                    If cinematicValue < 1 Then
                        cinematicValue = 1
                    End If

                    reportText = "Majority of the military Commanders is disgusted with the current government. They have assembled their troops and allies and have taken the capital. "
                    ' zonesTaken counts rebel-won zones and zonesLost counts loyalist-won zones,
                    ' so the total is every zone fought over, not every zone of the regime.
                    reportText = reportText + zonesTaken.ToString + " out of " + (zonesLost + zonesTaken).ToString + " Zones were taken. Coup members have prepared a politburo for you. May things turn around for our nation!"
                    game.EventRelatedObj.Helper_AddCinematic(cinematicValue, "Military Coup d'Etat", reportText, "", "shadow/complex1/coup.jpg", 3, -1, Nothing, -1, -1, "", "")

                    reportText = "Majority of the military Commanders is disgusted with the current government. They have assembled their troops and allies and have taken the capital. "
                    reportText = reportText + vbNewLine
                    If rebelZoneVictories.Length > 0 Then
                        reportText = reportText + vbNewLine
                        ' The detailed report lists each zone result as a bullet, then the
                        ' destroyed and damaged units as the comma-joined strings built during the
                        ' fighting.
                        reportText = reportText + "Revolutionary ZONE victories:".ToUpper + vbNewLine
                        For tmpI = 0 To rebelZoneList.Counter
                            reportText = reportText + "• " + rebelZoneList.Id(tmpI) + vbNewLine
                        Next
                    End If
                    If loyalistZoneVictories.Length > 0 Then
                        reportText = reportText + vbNewLine
                        reportText = reportText + "Loyalist ZONE victories:".ToUpper + vbNewLine
                        For tmpI = 0 To loyalistZoneList.Counter
                            reportText = reportText + "• " + loyalistZoneList.Id(tmpI) + vbNewLine
                        Next
                    End If
                    If rebelUnitsDestroyed.Length > 0 Then
                        reportText = reportText + vbNewLine
                        reportText = reportText + "Revolutionary UNITS destroyed: ".ToUpper + vbNewLine
                        reportText = reportText + rebelUnitsDestroyed
                        reportText = reportText + vbNewLine
                    End If
                    If rebelUnitsLosses.Length > 0 Then
                        reportText = reportText + vbNewLine
                        reportText = reportText + "Revolutionary UNITS taking losses: ".ToUpper + vbNewLine
                        reportText = reportText + rebelUnitsLosses
                        reportText = reportText + vbNewLine
                    End If
                    If loyalistUnitsDestroyed.Length > 0 Then
                        reportText = reportText + vbNewLine
                        reportText = reportText + "Loyalist UNITS destroyed: ".ToUpper + vbNewLine
                        reportText = reportText + loyalistUnitsDestroyed
                        reportText = reportText + vbNewLine
                    End If
                    If loyalistUnitsLosses.Length > 0 Then
                        reportText = reportText + vbNewLine
                        reportText = reportText + "Loyalist UNITS taking losses: ".ToUpper + vbNewLine
                        reportText = reportText + loyalistUnitsLosses
                        reportText = reportText + vbNewLine
                    End If
                    reportText = reportText + vbNewLine
                    reportText = reportText + zonesTaken.ToString + " out of " + (zonesLost + zonesTaken).ToString + " Zones were taken during the fighting."
                    reportText = reportText + vbNewLine
                    reportText = reportText + vbNewLine
                    reportText = reportText + "Coup members have prepared a politburo for you. May things turn around for our nation!"
                    reportText = reportText + vbNewLine
                    ' Leader names for the report are read back from the leader list by id. The
                    ' defection and execution steps changed columns 5 to 7 but left position and
                    ' name in place.
                    If leaderKillList.Counter > -1 Then
                        reportText = reportText + "Coup members have executed " + (leaderKillList.Counter + 1).ToString + " Leaders. " + vbNewLine
                    End If
                    If leaderNewFollowersList.Counter > -1 Then
                        reportText = reportText + (leaderNewFollowersList.Counter + 1).ToString + " Leaders joined the Rebels. " + vbNewLine
                    End If
                    If leaderKillList.Counter > -1 Then
                        reportText = reportText + vbNewLine
                        reportText = reportText + "Executed Leaders:" + vbNewLine
                        For tmpI = 0 To leaderKillList.Counter
                            leaderPosition = game.Data.StringListObj(leaderListPointer).GetData(0, leaderKillList.Id(tmpI), 3)
                            leaderName = game.Data.StringListObj(leaderListPointer).GetData(0, leaderKillList.Id(tmpI), 4)
                            reportText = reportText + "• " + leaderPosition + " " + leaderName + vbNewLine
                        Next
                    End If
                    If leaderNewFollowersList.Counter > -1 Then
                        reportText = reportText + vbNewLine
                        reportText = reportText + "Leaders that joined Rebels:" + vbNewLine
                        For tmpI = 0 To leaderNewFollowersList.Counter
                            leaderPosition = game.Data.StringListObj(leaderListPointer).GetData(0, leaderNewFollowersList.Id(tmpI), 3)
                            leaderName = game.Data.StringListObj(leaderListPointer).GetData(0, leaderNewFollowersList.Id(tmpI), 4)
                            reportText = reportText + "• " + leaderPosition + " " + leaderName + vbNewLine
                        Next
                    End If

                    ' The detailed report uses the RegimeRevolutionWithoutCinematic type, since
                    ' the cinematic was already added above.
                    game.EventRelatedObj.Helper_AddDetailedReport(DetailType.RegimeRevolutionWithoutCinematic, regId, reportText, -1)

                    '++++++++++++++++++++++++++  UnplugEvents
                    Dim coupUnplugLevel As Integer
                    coupUnplugLevel = Val(game.Data.StringListObj(relListPointer).GetData2(0, regId, 1, "compuLevel", 2))
                    ' Any active compu, feudal or fanatic state of the regime is ended through its
                    ' own routine. Each is called only when its stored level is positive.
                    If coupUnplugLevel > 0 Then CompuUnplugEvent(regId, True, False)

                    '++++++++++++++++++++++++++  Aristocracy
                    Dim feudalLevel As Integer
                    feudalLevel = Val(game.Data.StringListObj(relListPointer).GetData2(0, regId, 1, "feudalLevel", 2))
                    If feudalLevel > 0 Then EndAristocracy(regId)

                    '++++++++++++++++++++++++++  Cult
                    Dim culLevel As Integer
                    culLevel = Val(game.Data.StringListObj(relListPointer).GetData2(0, regId, 1, "fanaticLevel", 2))
                    If culLevel > 0 Then EndFanatic(regId)

                    '++++++++++++++++++++++++++  New Power Flip
                    Dim powerLevelPop As Integer
                    Dim powerLevelWorker As Integer
                    Dim powerLevelSoldiers As Integer
                    Dim powerLevelLeaders As Integer
                    Dim powerLevelCounter As Integer
                    powerLevelPop = Val(game.Data.StringListObj(relListPointer).GetData2(0, regId, 1, "votePop", 2))
                    powerLevelWorker = Val(game.Data.StringListObj(relListPointer).GetData2(0, regId, 1, "voteWorker", 2))
                    powerLevelSoldiers = Val(game.Data.StringListObj(relListPointer).GetData2(0, regId, 1, "voteSoldier", 2))
                    powerLevelLeaders = Val(game.Data.StringListObj(relListPointer).GetData2(0, regId, 1, "voteLeader", 2))
                    ' Every active vote type is passed to ExecPoliticalSystemChangeFx in the order
                    ' pop, worker, soldier, leader. The last argument is True while more calls
                    ' follow. Example: with pop and leader active, the counter 2 drops to 1 for
                    ' pop (True) and to 0 for leader (False).
                    powerLevelCounter = 0
                    If powerLevelPop > 0 Then powerLevelCounter = powerLevelCounter + 1
                    If powerLevelWorker > 0 Then powerLevelCounter = powerLevelCounter + 1
                    If powerLevelSoldiers > 0 Then powerLevelCounter = powerLevelCounter + 1
                    If powerLevelLeaders > 0 Then powerLevelCounter = powerLevelCounter + 1
                    If powerLevelPop > 0 Then
                        powerLevelCounter = powerLevelCounter - 1
                        ExecPoliticalSystemChangeFx(game.Data.Turn, 1, 0, powerLevelCounter > 0)
                    End If
                    If powerLevelWorker > 0 Then
                        powerLevelCounter = powerLevelCounter - 1
                        ExecPoliticalSystemChangeFx(game.Data.Turn, 2, 0, powerLevelCounter > 0)
                    End If
                    If powerLevelSoldiers > 0 Then
                        powerLevelCounter = powerLevelCounter - 1
                        ExecPoliticalSystemChangeFx(game.Data.Turn, 4, 0, powerLevelCounter > 0)
                    End If
                    If powerLevelLeaders > 0 Then
                        powerLevelCounter = powerLevelCounter - 1
                        ExecPoliticalSystemChangeFx(game.Data.Turn, 6, 0, powerLevelCounter > 0)
                    End If

                    ' Advisor cleanup and removal of rebel-regime HQs run only after all leaders
                    ' and units have been reassigned.
                    Helper_SeperateWrongAdvisors(regId)
                    Helper_RemoveRebelHQs(rebelRegimeId)

                    '++++++++++++++++++++++++++  rewards
                    ShadyRevolutionReward(regId)
                    ' Reached only after a successful coup, once the reward has been applied; this
                    ' is the only path that returns True.
                    Return True
                End If
            End If
        End If
    End Function

End Class
