' Runs the palace-revolution check for one regime. First it derives a destabilisation value,
' stored as palaceBDL, from how far bureaucratic-point and apparatchik history has fallen below a
' recent peak, then adjusts it for game round, virtus, population-weighted shady points and a
' recent system change, and rolls a coup chance from it. When the coup fires, the regime's units
' are split into revolutionary and loyalist sides by the ranking of the leader holding each HQ's
' job, and every zone holding such units is fought out by summed strength. Units, hexes, zones and
' leaders are then split between the regime on turn and the rebel regime named in its regime row,
' and factions, faction traits and political variables are reshaped. Finally reports and a
' cinematic are written and the political system is rebuilt through ExecPoliticalSystemChangeFx.
' All state lives in the game's string lists, so each step reads what earlier steps wrote.
Imports System.Math
Imports WindowsApplication1.DrawMod

Partial Public Class RepublicaClass


    ''' <summary>
    ''' Returns True only after the whole revolution has run; every early exit leaves through Exit
    ''' Function or the AN label with the result still False. With quitAfterBDL set, the function
    ''' stops once palaceBDL and palaceChance are stored, so a caller can refresh those two values
    ''' without any coup being rolled.
    ''' </summary>
    Function PalaceRevolutionEvent(ByVal regId As Integer, Optional ByVal quitAfterBDL As Boolean = False, Optional ByVal useAI As Boolean = False, Optional ByVal forceCoup As Boolean = False) As Boolean
        'put a provision for useAI later, so an AI controlled regime will use an AI decision system
        PalaceRevolutionEvent = False
        Dim seData As String = "SE_Data"
        Dim sePolitics As String = "SE_Politics"
        Dim slotSettings As Integer
        Dim idx, idx2, idx3, pass As Integer
        Dim tempA, tempB, tempC As Integer

        ' Each slot turns a string-list ID into an index into game.Data.StringListObj, and every
        ' read and write below goes through these indexes rather than through the IDs.
        Dim slotFactions As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(seData, 200, 0, 0))
        Dim slotRegimes As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(seData, 143, 0, 0))
        Dim slotRegimeVars As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(seData, 210, 0, 0))
        Dim slotList306 As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(seData, 306, 0, 0))
        Dim slotList572 As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sePolitics, 572, 0, 0))
        Dim slotList573 As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sePolitics, 573, 0, 0))
        Dim slotList169 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 169, 0, 0))
        Dim slotList168 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 168, 0, 0))
        Dim slotReportLog As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 372, 0, 0))
        Dim slotList255 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 255, 0, 0))
        Dim slotHistory As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 292, 0, 0))
        Dim slotLeaderVars As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 340, 0, 0))
        Dim slotLeadersBase As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 196, 0, 0))
        Dim slotLeaderTraits As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 197, 0, 0))
        ' slotLeaders is the same index as slotLeadersBase; the ranking loop, the leader review
        ' loop and the faction clean-up all read and write the roster through slotLeaders.
        Dim slotLeaders As Integer = slotLeadersBase
        Dim slotZones As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 123, 0, 0))
        Dim slotZoneVars As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 160, 0, 0))

        ' Column 11 of this regime's row gives the ID of the regime that receives the loyalist
        ' zones, units and leaders; -1 means there is none and the event ends at once.
        Dim rebelRegimeId As Integer = Val(game.Data.StringListObj(slotRegimes).GetData(0, regId, 11))
        ' palaceChance is cleared before any exit, so a regime that leaves early, or one inside
        ' the twenty-round window after a system change, is left showing a chance of 0.
        game.Data.StringListObj(slotRegimeVars).SetData2(0, regId, 1, "palaceChance", 2, 0, True)
        Dim compuDecision As Integer = Val(game.Data.StringListObj(slotRegimeVars).GetData2(0, regId, 1, "compuEventDecision", 2))

        ' A positive compuEventDecision also blocks the event; both exits return False before
        ' palaceBDL is read or written.
        If compuDecision > 0 OrElse rebelRegimeId = -1 Then Exit Function

        Dim debugCoup As Boolean = False
        ' The debug flag only counts while a non-AI regime is on turn; it later bypasses the 1000
        ' BDL threshold, the dice roll and the capital-zone test.
        If game.UserDebugAct1 = 1 And Not game.Data.RegimeObj(game.Data.Turn).AI Then debugCoup = True

        'average shady points of the regime zones, weighted by population
        Dim shadySum As Integer = 0
        ' popSum adds pop plus worker for every zone whose column 8 owner is regId, and divides
        ' the weighted shady sum. Example: a zone of 100 people at 10 shady points and one of 300
        ' at 2 give (1000 + 600) / 400 = 4.
        Dim popSum As Integer = 0
        Dim shadyAverage As Integer = 0
        Dim zoneRegime, zoneId, popValue, workerValue, shadyPoints As Integer
        For idx = 0 To game.Data.StringListObj(slotZones).Length
            zoneRegime = Val(game.Data.StringListObj(slotZones).Data(idx, 8))
            If zoneRegime = regId Then
                zoneId = Val(game.Data.StringListObj(slotZones).Data(idx, 0))
                popValue = Val(game.Data.StringListObj(slotZoneVars).GetData2(0, zoneId, 1, "pop", 2))
                workerValue = Val(game.Data.StringListObj(slotZoneVars).GetData2(0, zoneId, 1, "worker", 2))
                shadyPoints = Val(game.Data.StringListObj(slotZoneVars).GetData2(0, zoneId, 1, "shadyPoints", 2))
                shadySum += shadyPoints * (popValue + workerValue)
                popSum += popValue + workerValue
            End If
        Next
        ' Only a positive weighted sum produces an average; otherwise shadyAverage stays 0 and the
        ' shady-point step further down is skipped.
        If shadySum > 0 Then
            shadySum = CInt(shadySum / popSum)
            shadyAverage = shadySum
        End If

        Dim slotRegimeTraits As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 388, 0, 0))
        Dim hasTrait11, hasAmbition, hasTrait29 As Boolean
        ' FindRow2 searches the regime trait list for the trait number in column 1 and this regime
        ' in column 0, giving -1 when the pair is absent, so each flag is set only when a matching
        ' row exists.
        tempA = Val(game.Data.StringListObj(slotRegimeTraits).FindRow2(1, 11, 0, regId))
        tempB = Val(game.Data.StringListObj(slotRegimeTraits).FindRow2(1, 28, 0, regId))
        tempC = Val(game.Data.StringListObj(slotRegimeTraits).FindRow2(1, 29, 0, regId))
        If tempA > -1 Then hasTrait11 = True
        If tempB > -1 Then hasAmbition = True
        If tempC > -1 Then hasTrait29 = True

        ' virtus divides the BDL twice further down, and a value above 700 divides it once more.
        Dim virtus As Integer = Val(game.Data.StringListObj(slotRegimeVars).GetData2(0, regId, 1, "virtus", 2))
        Dim bdl As Integer = Val(game.Data.StringListObj(slotRegimeVars).GetData2(0, regId, 1, "palaceBDL", 2))
        ' oldBdl keeps the palaceBDL stored by the previous call, so the new value can move only a
        ' bounded step away from it.
        Dim oldBdl As Integer = bdl
        Dim lastSystemChange As Integer = Val(game.Data.StringListObj(slotRegimeVars).GetData2(0, regId, 1, "lastSystemChange", 2))

        ' The history window covers at most the last 50 rounds, starts no earlier than the last
        ' political system change and never before round 1, and ends at the previous round.
        Dim firstRound As Integer = game.Data.Round - 50
        If lastSystemChange > firstRound Then firstRound = lastSystemChange
        Dim lastRound As Integer = game.Data.Round - 1
        If firstRound < 1 Then firstRound = 1
        Dim bpPart As Integer = 0
        Dim highestValue As Integer = 0
        Dim highestRound As Integer = 0
        Dim roundValue, lawCosts, currentValue As Integer
        Dim roundList As New SimpleList
        For idx = firstRound To lastRound
            ' Each round's value is the national BP of the regime on turn plus that round's
            ' law-cost BP when positive, both read from the history list by category, regime, key
            ' and round number.
            roundValue = Val(game.Data.StringListObj(slotHistory).GetData4(0, "National", 1, game.Data.Turn.ToString, 2, "BP", 3, idx.ToString, 4))
            lawCosts = Val(game.Data.StringListObj(slotHistory).GetData4(0, "Law Costs", 1, game.Data.Turn.ToString, 2, "Law Costs BP", 3, idx.ToString, 4))
            If lawCosts > 0 Then roundValue += lawCosts
            roundList.Add(idx, roundValue, 0, 0, 0, 0, 0, True, False)
        Next
        ' TakeOutExtremesAndSort(10, 10) trims the round list before the peak search, so the peak
        ' is taken from the remaining entries and not from the raw maximum.
        roundList.TakeOutExtremesAndSort(10, 10)
        'now pick highest
        For idx = 0 To roundList.Counter
            roundValue = roundList.Weight(idx)
            ' Only values above 0 replace the peak, so when every remaining round is 0 or less
            ' highestRound stays 0 and the BP part ends up 0.
            If roundValue > highestValue Then
                highestValue = roundValue
                highestRound = roundList.Id(idx)
            End If
        Next

        Dim reportText As String
        ' The fall is measured from the peak round to the latest round; a peak found in the latest
        ' round itself leaves nothing to compare and logs a part of 0.
        If highestRound > 0 Then
            firstRound = highestRound
            lastRound = game.Data.Round - 1
            If lastRound > firstRound Then
                currentValue = Val(game.Data.StringListObj(slotHistory).GetData4(0, "National", 1, game.Data.Turn.ToString, 2, "BP", 3, lastRound.ToString, 4))
                lawCosts = Val(game.Data.StringListObj(slotHistory).GetData4(0, "Law Costs", 1, game.Data.Turn.ToString, 2, "Law Costs BP", 3, lastRound.ToString, 4))
                If lawCosts > 0 Then currentValue += lawCosts
                If currentValue < highestValue Then
                    ' The part is the fall from the peak as a fraction in ten-thousandths, capped
                    ' at 3000. Example: a peak of 2000 and a current 1500 give 500 / 2000 * 10000
                    ' = 2500.
                    bpPart = CInt((highestValue - currentValue) / highestValue * 10000)
                    If bpPart > 3000 Then bpPart = 3000
                    ' Small absolute falls are damped against map area: on a 100 by 80 map the
                    ' limits are 40, 80 and 160, so a fall under 40 is divided by 8, under 80 by 4
                    ' and under 160 by 2; the 500-point fall above stays 2500.
                    If (highestValue - currentValue) < (game.Data.MapObj(0).MapWidth * game.Data.MapObj(0).MapHeight * 0.005) Then
                        bpPart = CInt(bpPart / 8)
                    ElseIf (highestValue - currentValue) < (game.Data.MapObj(0).MapWidth * game.Data.MapObj(0).MapHeight * 0.01) Then
                        bpPart = CInt(bpPart / 4)
                    ElseIf (highestValue - currentValue) < (game.Data.MapObj(0).MapWidth * game.Data.MapObj(0).MapHeight * 0.02) Then
                        bpPart = CInt(bpPart / 2)
                    End If
                End If
                reportText = "Bureaucratic Points BDL part is " & bpPart.ToString & ". Because at Round " & highestRound.ToString & " it was " & highestValue.ToString & " and now it is " & currentValue.ToString & "."
                ' Every BDL step writes a row to the report log with this regime and the fixed
                ' category "41", so the log traces how the final value was reached.
                game.Data.StringListObj(slotReportLog).AddRowWithData(regId.ToString, "41", reportText, "0", "0")
            Else
                reportText = "Bureaucratic Points part is 0."
                game.Data.StringListObj(slotReportLog).AddRowWithData(regId.ToString, "41", reportText, "0", "0")
            End If
        Else
            reportText = "Bureaucratic Points part is 0."
            game.Data.StringListObj(slotReportLog).AddRowWithData(regId.ToString, "41", reportText, "0", "0")
        End If

        '2
        highestValue = 0
        highestRound = 0
        Dim apparatchikPart As Integer = 0
        ' The apparatchik part repeats the BP method on the National Apparatchik history, without
        ' any law-cost addition. Its window uses firstRound and lastRound as the BP part left
        ' them, so after a BP peak was found it starts at that peak round.
        roundList = New SimpleList
        For idx = firstRound To lastRound
            roundValue = Val(game.Data.StringListObj(slotHistory).GetData4(0, "National", 1, game.Data.Turn.ToString, 2, "Apparatchik", 3, idx.ToString, 4))
            roundList.Add(idx, roundValue, 0, 0, 0, 0, 0, True, False)
        Next
        roundList.TakeOutExtremesAndSort(10, 10)
        For idx = 0 To roundList.Counter
            roundValue = roundList.Weight(idx)
            If roundValue > highestValue Then
                highestValue = roundValue
                highestRound = roundList.Id(idx)
            End If
        Next
        If highestRound > 0 Then
            firstRound = highestRound
            lastRound = game.Data.Round - 1
            If lastRound > firstRound Then
                currentValue = Val(game.Data.StringListObj(slotHistory).GetData4(0, "National", 1, game.Data.Turn.ToString, 2, "Apparatchik", 3, lastRound.ToString, 4))
                If currentValue < highestValue Then
                    ' Same scale as the BP part: ten-thousandths of the peak, capped at 3000, then
                    ' divided by 8, 4 or 2 when the absolute fall is small against the map area.
                    apparatchikPart = CInt((highestValue - currentValue) / highestValue * 10000)
                    If apparatchikPart > 3000 Then apparatchikPart = 3000
                    If (highestValue - currentValue) < (game.Data.MapObj(0).MapWidth * game.Data.MapObj(0).MapHeight * 0.005) Then
                        apparatchikPart = CInt(apparatchikPart / 8)
                    ElseIf (highestValue - currentValue) < (game.Data.MapObj(0).MapWidth * game.Data.MapObj(0).MapHeight * 0.01) Then
                        apparatchikPart = CInt(apparatchikPart / 4)
                    ElseIf (highestValue - currentValue) < (game.Data.MapObj(0).MapWidth * game.Data.MapObj(0).MapHeight * 0.02) Then
                        apparatchikPart = CInt(apparatchikPart / 2)
                    End If
                End If
                reportText = "Apparatchik BDL part is " & apparatchikPart.ToString & ". Because at Round " & highestRound.ToString & " it was " & highestValue.ToString & " and now it is " & currentValue.ToString & "."
                game.Data.StringListObj(slotReportLog).AddRowWithData(regId.ToString, "41", reportText, "0", "0")
            Else
                reportText = "Apparatchik BDL part is 0."
                game.Data.StringListObj(slotReportLog).AddRowWithData(regId.ToString, "41", reportText, "0", "0")
            End If
        Else
            reportText = "Apparatchik BDL part is 0."
            game.Data.StringListObj(slotReportLog).AddRowWithData(regId.ToString, "41", reportText, "0", "0")
        End If

        ' The larger of the two parts becomes the raw BDL; the two are not added.
        bdl = Math.Max(bpPart, apparatchikPart)
        reportText = "highest of " & bpPart.ToString & " + " & apparatchikPart.ToString & " = " & bdl.ToString
        game.Data.StringListObj(slotReportLog).AddRowWithData(regId.ToString, "41", reportText, "0", "0")

        'now further adjust it with round factor, virtus, shadypoints
        reportText = "Raw, unadjusted BDL is " & bdl.ToString & "."
        game.Data.StringListObj(slotReportLog).AddRowWithData(regId.ToString, "41", reportText, "0", "0")
        ' Early rounds shrink the value, and below round 20 both reductions apply. Example: a raw
        ' 2000 at round 10 becomes 2000 * 10 / 20 = 1000, then 500 + 500 * 10 / 40 = 625.
        If game.Data.Round < 20 Then
            bdl = CInt(bdl * game.Data.Round / 20)
            reportText = "Adjusted for very early game (round<20): " & bdl.ToString & "."
            game.Data.StringListObj(slotReportLog).AddRowWithData(regId.ToString, "41", reportText, "0", "0")
        End If
        If game.Data.Round < 40 Then
            bdl = CInt(bdl * 0.5) + CInt((bdl * 0.5) * game.Data.Round / 40)
            reportText = "Adjusted for early game (round<40): " & bdl.ToString & "."
            game.Data.StringListObj(slotReportLog).AddRowWithData(regId.ToString, "41", reportText, "0", "0")
        End If
        ' Each of the two virtus lines scales the BDL by 666 / virtus: virtus 666 leaves a line's
        ' input unchanged, 333 doubles it and 1332 halves it.
        bdl = CInt((bdl * 666) / virtus)
        bdl = CInt((bdl * 666) / virtus)
        reportText = "Adjusted for Virtus: " & bdl.ToString & "."
        game.Data.StringListObj(slotReportLog).AddRowWithData(regId.ToString, "41", reportText, "0", "0")

        If virtus > 700 Then
            'change by 1+DiffToMod/150
            Dim virtusFactor As Single = 1.0F + CSng((virtus - 700) / 150)
            ' Above 700 virtus the value is divided once more by 1 + (virtus - 700) / 150; virtus
            ' 850 gives a factor of 2 and halves the BDL.
            bdl = CInt(bdl / virtusFactor)
            reportText = "BDL modified for Virtus above 70 is: " & bdl.ToString & "."
            game.Data.StringListObj(slotReportLog).AddRowWithData(regId.ToString, "41", reportText, "0", "0")
        End If

        If shadyAverage > 0 Then
            ' Shady points raise the BDL by shadyAverage / 30 of itself, so an average of 15 adds
            ' 50% and an average of 30 doubles it.
            bdl += CInt(bdl * shadyAverage / 30)
            reportText = "Adjusted for Shady Points: " & bdl.ToString & "."
            game.Data.StringListObj(slotReportLog).AddRowWithData(regId.ToString, "41", reportText, "0", "0")
        End If

        ' Within twenty rounds after a system change the BDL is scaled by rounds passed / 20 and
        ' capped at 800. Example: five rounds after the change a BDL of 2000 becomes 500.
        If lastSystemChange > 0 And lastSystemChange > (game.Data.Round - 20) Then
            Dim roundsSinceChange As Integer = game.Data.Round - lastSystemChange
            bdl = CInt((bdl * roundsSinceChange) / 20)
            If bdl > 800 Then bdl = 800
            reportText = "Due to recent Political System Change BDL is limited and maximized to: " & bdl.ToString & "."
            game.Data.StringListObj(slotReportLog).AddRowWithData(regId.ToString, "41", reportText, "0", "0")
        End If

        reportText = "Old BDL is: " & oldBdl.ToString & "."
        game.Data.StringListObj(slotReportLog).AddRowWithData(regId.ToString, "41", reportText, "0", "0")
        ' The step from the stored value is bounded: a rise ends at the larger of old + 100 and
        ' old * 1.1, a fall stops at the larger of old - 200 and old * 0.8. Example: from 1000 the
        ' new value lands between 800 and 1100 whatever the raw result.
        If bdl > oldBdl Then
            'limit divergence to +10% or +100 --whatever is higher--
            bdl = Min(Max(oldBdl + 100, CInt(oldBdl * 1.1)), bdl)
        ElseIf bdl < oldBdl Then
            'limit divergence to -20% or -200 --whatever is higher--
            bdl = Max(Max(oldBdl - 200, CInt(oldBdl * 0.8)), bdl)
        End If
        ' The clamp keeps palaceBDL at 0 or more even when the bounded step comes out negative.
        If bdl < 0 Then bdl = 0

        reportText = "Final limited divergence from Old BDL rule results in a BDL of: " & bdl.ToString & "."
        game.Data.StringListObj(slotReportLog).AddRowWithData(regId.ToString, "41", reportText, "0", "0")

        ' palaceBDL is stored before any coup test, so every call that reaches this line updates
        ' it whether or not a coup follows.
        game.Data.StringListObj(slotRegimeVars).SetData2(0, regId, 1, "palaceBDL", 2, bdl, True)
        ' Inside the twenty-round window after a system change no roll happens, and palaceChance
        ' keeps the 0 written at the start.
        If lastSystemChange > 0 And lastSystemChange > (game.Data.Round - 20) Then GoTo AN
        Dim coupSucceeds As Boolean = False
        Dim chance As Integer = 0
        ' Below 1000 BDL there is no roll and the chance stays 0. From 1000 up the chance is bdl /
        ' 50 percent, capped at 100; 1000 gives 20.
        If bdl >= 1000 Or debugCoup = True Then
            'get palace revolution chance percent
            chance = Math.Min(100, CInt(100 * bdl / 5000))
            ' RandyNumber.Next(0, 100) yields 0 to 99, so a chance of 20 succeeds on 20 of the 100
            ' outcomes and a chance of 100 always succeeds.
            If chance > RandyNumber.Next(0, 100) Or debugCoup = True Then coupSucceeds = True
        End If
        ' The chance is stored before the quitAfterBDL exit, so callers that stop here still get
        ' an up-to-date palaceChance.
        game.Data.StringListObj(slotRegimeVars).SetData2(0, regId, 1, "palaceChance", 2, chance, True)
        If quitAfterBDL = True Then GoTo AN

        ' The ambition trait and a failed roll both end the event here, after palaceBDL and
        ' palaceChance are already stored.
        If hasAmbition = True Then GoTo AN
        If coupSucceeds = False Then GoTo AN

        'rank the leaders of the regime
        Dim leaderRanking As New SimpleList
        Dim leaderId, leaderRegime, leaderRole, leaderFaction As Integer
        Dim leaderWeight, autocracy, democracy, enforcement, fist, clearance, factionValue As Integer
        ' Every leader of this regime with a role from 1 to 10 starts at weight 100, which
        ' clearance, leader traits and faction standing then grow or shrink. Example: clearance 2
        ' gives 104, and autocracy 5 then adds 2 * 104 * 2 to reach 520.
        For idx2 = 0 To game.Data.StringListObj(slotLeaders).Length
            leaderId = Val(game.Data.StringListObj(slotLeaders).Data(idx2, 0))
            leaderRegime = Val(game.Data.StringListObj(slotLeaders).Data(idx2, 5))
            leaderRole = Val(game.Data.StringListObj(slotLeaders).Data(idx2, 6))
            leaderFaction = Val(game.Data.StringListObj(slotLeaders).Data(idx2, 13))
            If leaderRegime = regId And leaderRole > 0 And leaderRole <= 10 Then
                leaderWeight = 100
                autocracy = Val(game.Data.StringListObj(slotLeaderTraits).GetData2(0, leaderId, 1, "autocracy", 2))
                democracy = Val(game.Data.StringListObj(slotLeaderTraits).GetData2(0, leaderId, 1, "democracy", 2))
                enforcement = Val(game.Data.StringListObj(slotLeaderTraits).GetData2(0, leaderId, 1, "enforcement", 2))
                fist = Val(game.Data.StringListObj(slotLeaderTraits).GetData2(0, leaderId, 1, "fist", 2))
                clearance = Val(game.Data.StringListObj(slotLeaderVars).GetData2(0, leaderId, 1, "clearanceLevel", 2))
                ' Positive clearance adds its square; negative clearance divides by three times
                ' its size, so -2 turns 100 into 17.
                If clearance > 0 Then leaderWeight += clearance * clearance
                If clearance < 0 Then leaderWeight = CInt(leaderWeight / (Math.Abs(clearance) * 3))
                ' Trait values of 4 or more multiply the weight up, with autocracy and democracy
                ' counting twice as much as enforcement and fist counting half; these run before
                ' the shrinking rules below, which act on the grown value.
                If autocracy >= 4 Then leaderWeight += 2 * leaderWeight * (autocracy - 3)
                If democracy >= 4 Then leaderWeight += 2 * leaderWeight * (democracy - 3)
                If enforcement >= 4 Then leaderWeight += leaderWeight * (enforcement - 3)
                If fist >= 4 Then leaderWeight += CInt(0.5 * leaderWeight * (fist - 3))
                ' Trait values from 1 to 3 shrink the weight to value / 6 of itself; a value of 0
                ' leaves it unchanged.
                If autocracy > 0 And autocracy <= 3 Then leaderWeight = CInt(leaderWeight * (autocracy / 6))
                If democracy > 0 And democracy <= 3 Then leaderWeight = CInt(leaderWeight * (democracy / 6))
                If enforcement > 0 And enforcement <= 3 Then leaderWeight = CInt(leaderWeight * (enforcement / 6))
                ' Low fist values only cut the upper half of the weight: fist 3 keeps 50% + 25% =
                ' 75%.
                If fist > 0 And fist <= 3 Then leaderWeight = CInt(leaderWeight * 0.5) + CInt(leaderWeight * 0.5 * (fist / 6))
                factionValue = Val(game.Data.StringListObj(slotFactions).GetData(0, leaderFaction, 17))
                ' A faction column 17 value f above 0 multiplies the weight by (1 + f) * f, so f =
                ' 2 gives six times; any value below 1 halves it.
                If factionValue > 0 Then leaderWeight *= (1 + factionValue) * factionValue
                If factionValue < 1 Then leaderWeight = CInt(leaderWeight / 2)

                leaderRanking.Add(leaderId, leaderWeight, 0, 0, 0, 0, 0, True, False)
            End If
        Next
        ' After sorting, each leader's weight is replaced by its position as a percentile,
        ' (position + 1) * 100 / count. Example: three leaders get 33, 67 and 100, so with three
        ' leaders nobody falls in the 34 to 66 band.
        leaderRanking.SortHighSpeed()
        For idx = 0 To leaderRanking.Counter
            tempA = CInt(((idx + 1) * 100) / (leaderRanking.Counter + 1))
            leaderRanking.Weight(idx) = tempA
        Next

        ' unitList keeps one entry per unit: Id is the unit index, Weight its side (100, 50 or 0),
        ' Data1 and Data2 its hex, Data3 its power points, Data4 its zone and Data5 its historical
        ' unit ID.
        Dim unitList As New SimpleList
        ' Column 12 of the regime row is the capital location ID, and the zone row holding it in
        ' column 6 is the capital zone; a capital that is not a location on the map ends the event
        ' with False.
        Dim capitalLocId As Integer = Val(game.Data.StringListObj(slotRegimes).GetData(0, regId, 12))
        Dim capitalZone As Integer = Val(game.Data.StringListObj(slotZones).GetData(6, capitalLocId, 0))
        Dim capitalLocNr As Integer = game.HandyFunctionsObj.GetLocationByID(capitalLocId)
        If capitalLocNr < 0 Then GoTo AN
        Dim zoneLibVar As Integer = game.Data.FindLibVar("Zones", seData)
        slotSettings = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 156, 0, 0))
        ' Row 42 of the settings list is the AI level read in the side assignment below.
        Dim aiLevel As Integer = Val(game.Data.StringListObj(slotSettings).GetData(0, 42, 2))
        Dim hqNr, hqHistorical, weight, zoneValue As Integer
        For idx = 0 To game.Data.UnitCounter
            ' Only units of the regime on turn that are not predefined and have a historical
            ' record take part; an HQ is judged by itself, any other unit by its HQ, and units
            ' without an HQ are left out.
            If game.Data.UnitObj(idx).Regime = game.Data.Turn And game.Data.UnitObj(idx).PreDef = -1 And game.Data.UnitObj(idx).Historical > -1 Then
                If game.Data.UnitObj(idx).IsHQ = True Then
                    hqNr = idx
                Else
                    hqNr = game.Data.UnitObj(idx).HQ
                End If
                If hqNr > -1 Then
                    hqHistorical = game.Data.UnitObj(hqNr).Historical
                    tempB = 4
                    If game.Data.HistoricalUnitObj(hqHistorical).Type = 5 Then tempB = 3
                    ' CheckHardcoded_JobLeader gives the leader holding the HQ's job, asked with 3
                    ' for type-5 HQs and 4 otherwise; a result of 0 or less makes the unit
                    ' loyalist.
                    tempA = game.EventRelatedObj.CheckHardcoded_JobLeader(tempB, game.Data.HistoricalUnitObj(hqHistorical).ID, regId)
                    If tempA > 0 Then
                        tempC = leaderRanking.FindWeight(tempA, -1, -1, -1, -1, -1)
                        ' The job leader's percentile picks the side: up to 33 gives full
                        ' revolutionary weight 100, up to 66 half weight 50, and above 66 loyalist
                        ' weight 0.
                        If tempC <= 33 Then
                            weight = 100
                        ElseIf tempC <= 66 Then
                            weight = 50
                        Else
                            weight = 0
                        End If
                    Else
                        weight = 0
                    End If
                    ' When the regime on turn is AI-run with a positive AI level, each unit has a
                    ' 40%, 60% or 80% chance to be forced to weight 100, by level bands up to 10,
                    ' up to 20 and above 20.
                    If game.Data.RegimeObj(game.Data.Turn).AI = True AndAlso aiLevel > 0 Then
                        If aiLevel <= 10 Then
                            If RandyNumber.Next(0, 100) < 40 Then weight = 100
                        ElseIf aiLevel <= 20 Then
                            If RandyNumber.Next(0, 100) < 60 Then weight = 100
                        Else
                            If RandyNumber.Next(0, 100) < 80 Then weight = 100
                        End If
                    End If

                    ' Power points and the hex's zone are captured now, before any unit moves or
                    ' is removed, and the zone fights below use these stored values.
                    tempC = game.HandyFunctionsObj.GetPowerPtsAbsolute(idx, False, True)
                    zoneValue = game.Data.MapObj(0).HexObj(game.Data.UnitObj(idx).X, game.Data.UnitObj(idx).Y).GetHexLibVarValue(zoneLibVar)
                    unitList.Add(idx, weight, game.Data.UnitObj(idx).X, game.Data.UnitObj(idx).Y, tempC, zoneValue, game.Data.HistoricalUnitObj(game.Data.UnitObj(idx).Historical).ID, True, False)
                End If
            End If
        Next

        Dim loyalZonesText As String = ""
        Dim rebelZonesText As String = ""
        Dim loyalDestroyed As String = ""
        Dim rebelDestroyed As String = ""
        Dim loyalLosses As String = ""
        Dim rebelLosses As String = ""
        Dim loyalZoneList As New SimpleStringList
        Dim rebelZoneList As New SimpleStringList
        Dim survivorList As New SimpleStringList
        Dim zoneResults As New SimpleList
        Dim hexX, hexY, otherX, otherY As Integer
        ' Each zone is fought once, when the first listed unit in it is reached; zoneResults
        ' already holding the zone skips it, and zone 0 never fights.
        For idx = 0 To unitList.Counter
            hexX = unitList.Data1(idx)
            hexY = unitList.Data2(idx)
            tempA = 0
            tempB = 0
            tempC = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(zoneLibVar)
            If zoneResults.FindNr(tempC, -1, -1, -1, -1, -1) = -1 And tempC > 0 Then
                'get total pts of revolutionary and loyalist forces in the zone
                For idx2 = 0 To unitList.Counter
                    otherX = unitList.Data1(idx2)
                    otherY = unitList.Data2(idx2)
                    zoneValue = game.Data.MapObj(0).HexObj(otherX, otherY).GetHexLibVarValue(zoneLibVar)
                    If tempC = zoneValue Then
                        ' Revolutionary strength adds power * weight / 100; loyalist strength adds
                        ' full power for weight 0 and a quarter of the power for weight 50.
                        ' Example: a 40-point unit at weight 50 adds 20 to the revolutionaries and
                        ' 10 to the loyalists.
                        weight = unitList.Weight(idx2)
                        If weight > 0 Then
                            tempA += CInt(unitList.Data3(idx2) * weight / 100)
                            If weight <= 50 Then
                                tempB += CInt(unitList.Data3(idx2) * 25 / 100)
                            End If
                        Else
                            tempB += unitList.Data3(idx2)
                        End If
                    End If
                Next

                'add defense power
                tempA += Val(game.Data.StringListObj(slotZoneVars).GetData2(0, tempC, 1, "worker", 2))
                'now check revolutionary and loyalist power
                weight = 0
                ' The zone's worker value is added to the revolutionary side first. The
                ' revolutionaries take a zone when at least equal, when loyalists have under 1
                ' point, and always in the capital zone; result weight 1 marks a revolutionary
                ' zone and 0 a loyalist one.
                If tempA >= tempB Or tempB < 1 Or tempC = capitalZone Then
                    weight = 1
                    If rebelZonesText.Length > 0 Then rebelZonesText &= ", "
                    reportText = game.Data.StringListObj(slotZones).GetData(0, tempC, 7) & " had " & tempA.ToString & " strength pts of revolutionary forces VS " & tempB.ToString & " loyalist strength pts"
                    rebelZonesText &= reportText
                    rebelZoneList.Add(reportText, 1, 0, 0, 0, 0, 0, False, False)
                Else
                    weight = 0
                    If loyalZonesText.Length > 0 Then loyalZonesText &= ", "
                    reportText = game.Data.StringListObj(slotZones).GetData(0, tempC, 7) & " had " & tempA.ToString & " strength pts of revolutionary forces VS " & tempB.ToString & " loyalist strength pts"
                    loyalZonesText &= reportText
                    loyalZoneList.Add(reportText, 1, 0, 0, 0, 0, 0, False, False)
                End If
                'remember result
                zoneResults.Add(tempC, weight, tempA, tempB, 0, 0, 0, True, False)
            End If
        Next

        'now use result
        tempA = zoneResults.FindNr(capitalZone, -1, -1, -1, -1, -1)
        ' The revolution goes on only if the capital zone was fought and won, which by the capital
        ' rule needs one listed unit standing there; the debug flag skips this test.
        If Not (debugCoup = True OrElse (tempA <> -1 AndAlso zoneResults.Weight(tempA) <> 0)) Then GoTo AN

        slotZones = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 123, 0, 0))

        Dim unitNr, otherUnit, unitHistorical, historicalId, zoneLocId, zoneLocNr As Integer
        Dim mixedHex, markedForRemoval As Boolean
        ' A unit is marked for removal by setting its Id to -999 when its zone went to the other
        ' side and either its hex also holds a listed unit of the opposing side, or it stands on
        ' the hex of the zone's location.
        For idx = 0 To unitList.Counter
            unitNr = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(unitList.Data5(idx)))
            If unitNr > -1 Then
                zoneValue = unitList.Data4(idx)
                tempB = zoneResults.FindNr(zoneValue, -1, -1, -1, -1, -1)
                hexX = unitList.Data1(idx)
                hexY = unitList.Data2(idx)
                If tempB > -1 Then
                    markedForRemoval = False
                    mixedHex = False
                    'check if the hex holds units of the other side
                    For idx2 = 0 To game.Data.MapObj(0).HexObj(hexX, hexY).UnitCounter
                        ' Units in the hex are matched to unitList by historical ID; units outside
                        ' the list do not make a hex mixed.
                        unitHistorical = game.Data.UnitObj(game.Data.MapObj(0).HexObj(hexX, hexY).UnitList(idx2)).Historical
                        If unitHistorical > -1 Then
                            historicalId = game.Data.HistoricalUnitObj(unitHistorical).ID
                            For idx3 = 0 To unitList.Counter
                                If unitList.Data5(idx3) = historicalId Then
                                    ' A hex counts as mixed when any listed unit in it has the
                                    ' opposite weight sign, with weight 50 counting as
                                    ' revolutionary.
                                    If unitList.Weight(idx3) > 0 And unitList.Weight(idx) <= 0 Then mixedHex = True
                                    If unitList.Weight(idx3) <= 0 And unitList.Weight(idx) > 0 Then mixedHex = True
                                End If
                            Next
                        End If
                    Next
                    If mixedHex = True Then
                        If zoneResults.Weight(tempB) > 0 Then
                            If unitList.Weight(idx) <= 0 Then markedForRemoval = True
                            If markedForRemoval = True Then
                                If loyalDestroyed.Length > 0 Then loyalDestroyed &= ", "
                                loyalDestroyed &= game.Data.UnitObj(unitNr).Name
                            End If
                        Else
                            If unitList.Weight(idx) > 0 Then markedForRemoval = True
                            If markedForRemoval = True Then
                                If rebelDestroyed.Length > 0 Then rebelDestroyed &= ", "
                                rebelDestroyed &= game.Data.UnitObj(unitNr).Name
                            End If
                        End If
                    End If

                    ' Column 6 of the zone row is the zone's location ID; a unit already marked by
                    ' the mixed-hex rule skips this test, so its name is reported only once.
                    zoneLocId = Val(game.Data.StringListObj(slotZones).GetData(0, zoneResults.Id(tempB), 6))
                    zoneLocNr = game.HandyFunctionsObj.GetLocationByID(zoneLocId)
                    If zoneLocNr > -1 And markedForRemoval <> True Then
                        If hexX = game.Data.LocObj(zoneLocNr).X And hexY = game.Data.LocObj(zoneLocNr).Y Then
                            If zoneResults.Weight(tempB) > 0 Then
                                If unitList.Weight(idx) <= 0 Then markedForRemoval = True
                                If markedForRemoval = True Then
                                    If loyalDestroyed.Length > 0 Then loyalDestroyed &= ", "
                                    loyalDestroyed &= game.Data.UnitObj(unitNr).Name
                                End If
                            Else
                                If unitList.Weight(idx) > 0 Then markedForRemoval = True
                                If markedForRemoval = True Then
                                    If rebelDestroyed.Length > 0 Then rebelDestroyed &= ", "
                                    rebelDestroyed &= game.Data.UnitObj(unitNr).Name
                                End If
                            End If
                        End If
                    End If
                    ' The -999 marker is the only record of removal; later loops find units again
                    ' through the historical ID in Data5, not through Id.
                    If markedForRemoval = True Then unitList.Id(idx) = -999
                End If
            End If
        Next

        'move HQs that are to be removed to a random subordinate of the same side
        For idx = 0 To unitList.Counter
            ' A marked HQ of historical type 5 with unmarked same-side subordinates is moved onto
            ' one of them, picked at random with power as the weight, and its Id is set back to
            ' its unit number, so the next loop neither destroys it nor reports losses for it.
            If unitList.Id(idx) = -999 Then
                unitNr = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(unitList.Data5(idx)))
                If unitNr > -1 Then
                    If game.Data.UnitObj(unitNr).IsHQ = True And game.Data.UnitObj(unitNr).Historical > -1 Then
                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(unitNr).Historical).Type = 5 Then
                            Dim hqCandidates As New SimpleList
                            For idx2 = 0 To unitList.Counter
                                If unitList.Id(idx2) <> -999 Then
                                    otherUnit = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(unitList.Data5(idx2)))
                                    If game.Data.UnitObj(otherUnit).HQ = unitNr Then
                                        ' Subordinates qualify only when on the same side as the
                                        ' HQ, with weight above 0 on both or 0 or less on both.
                                        If (unitList.Weight(idx) > 0 And unitList.Weight(idx2) > 0) Or (unitList.Weight(idx) <= 0 And unitList.Weight(idx2) <= 0) Then hqCandidates.Add(otherUnit, unitList.Data3(idx2), 0, 0, 0, 0, 0, True, False)
                                    End If
                                End If
                            Next
                            ' With no qualifying subordinate, the HQ stays marked and is destroyed
                            ' in the next loop.
                            If hqCandidates.Counter > -1 Then
                                otherUnit = hqCandidates.GetRandomIdbasedOnWeight()
                                If otherUnit > -1 Then
                                    ' The HQ is moved in both places, out of its old hex list and
                                    ' into the subordinate's hex list, and its own X and Y are
                                    ' updated to match.
                                    game.Data.MapObj(0).HexObj(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y).RemoveUnitFromList(unitNr)
                                    game.Data.MapObj(0).HexObj(game.Data.UnitObj(otherUnit).X, game.Data.UnitObj(otherUnit).Y).AddUnitToList(unitNr)
                                    game.Data.UnitObj(unitNr).X = game.Data.UnitObj(otherUnit).X
                                    game.Data.UnitObj(unitNr).Y = game.Data.UnitObj(otherUnit).Y
                                    unitList.Id(idx) = unitNr
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        'destroy marked units and let the other units of the rebellious zones take losses
        Dim unitZoneId, unitPower, zonePop, lossUnit, lossUnitRebel As Integer
        Dim lossFactor, lossFactorRebel As Single
        ' Marked units are destroyed after their power is added to their zone's pop; every other
        ' listed unit in a fought zone loses troops.
        For idx = 0 To unitList.Counter
            If unitList.Id(idx) = -999 Then
                unitNr = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(unitList.Data5(idx)))
                If unitNr > -1 Then
                    'their power is added to the population of the zone they are in
                    unitZoneId = game.Data.MapObj(0).HexObj(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y).GetHexLibVarValue(zoneLibVar)
                    If unitZoneId > 0 Then
                        unitPower = game.HandyFunctionsObj.GetPowerPtsAbsolute(unitNr, False, True)
                        zonePop = Val(game.Data.StringListObj(slotZoneVars).GetData2(0, unitZoneId, 1, "pop", 2))
                        zonePop += unitPower
                        ' The survivor text shows the zone's new pop followed by two zeros.
                        If zonePop > 0 Then survivorList.Add(game.Data.StringListObj(slotZones).GetData(0, unitZoneId, 7) & " gains " & zonePop.ToString & "00 from destroyed Unit.", 1, 0, 0, 0, 0, 0, False, False)
                        game.Data.StringListObj(slotZoneVars).SetData2(0, unitZoneId, 1, "pop", 2, zonePop, True)
                    End If
                    'destroy it
                    game.Data.RemoveUnit(unitNr, Nothing, False)
                End If
            Else
                unitNr = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(unitList.Data5(idx)))
                If unitNr > -1 Then
                    zoneValue = unitList.Data4(idx)
                    tempB = zoneResults.FindNr(zoneValue, -1, -1, -1, -1, -1)
                    If tempB > -1 Then
                        If unitList.Weight(idx) <= 0 Then
                            ' Losses scale with the opposing zone strength over the unit's own
                            ' side strength, divided by 5 and capped at 50%. Example:
                            ' revolutionaries 300 against loyalists 100 give 3 / 5 = 0.6, capped
                            ' to 0.5, so loyalist units lose 50% while revolutionary units lose
                            ' about 7%.
                            lossFactor = zoneResults.Data1(tempB) / Max(1, zoneResults.Data2(tempB))
                            lossFactor /= 5
                            If lossFactor > 0.5 Then lossFactor = 0.5F
                            ' Both sides take losses in every fought zone whichever side won it; a
                            ' rate of 0 skips the troop removal.
                            If lossFactor > 0 Then game.EventRelatedObj.ExecRemoveTroopsHistorical(-1, unitList.Data5(idx), -1, CInt(lossFactor * 100), "")
                            ' The unit is looked up again after the troop removal and named in the
                            ' losses text only when the lookup still finds it.
                            lossUnit = game.HandyFunctionsObj.GetHistoricalUnitByID(unitList.Data5(idx))
                            If lossUnit > -1 Then
                                lossUnit = game.HandyFunctionsObj.GetUnitByHistorical(lossUnit)
                                If lossUnit > -1 Then
                                    If loyalLosses.Length > 0 Then loyalLosses &= ", "
                                    loyalLosses = loyalLosses & game.Data.UnitObj(lossUnit).Name & " lost " & CInt(lossFactor * 100).ToString & "%."
                                End If
                            End If
                        Else
                            lossFactorRebel = zoneResults.Data2(tempB) / Max(1, zoneResults.Data1(tempB))
                            lossFactorRebel /= 5
                            If lossFactorRebel > 0.5 Then lossFactorRebel = 0.5F
                            If lossFactorRebel > 0 Then game.EventRelatedObj.ExecRemoveTroopsHistorical(-1, unitList.Data5(idx), -1, CInt(lossFactorRebel * 100), "")
                            lossUnitRebel = game.HandyFunctionsObj.GetHistoricalUnitByID(unitList.Data5(idx))
                            If lossUnitRebel > -1 Then
                                lossUnitRebel = game.HandyFunctionsObj.GetUnitByHistorical(lossUnitRebel)
                                If lossUnitRebel > -1 Then
                                    If rebelLosses.Length > 0 Then rebelLosses &= ", "
                                    rebelLosses = rebelLosses & game.Data.UnitObj(lossUnitRebel).Name & " lost " & CInt(lossFactorRebel * 100).ToString & "%."
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        'review the leaders
        Dim executedLeaders As New SimpleList
        Dim blockedLeaders As New SimpleList
        Dim joinedLeaders As New SimpleList
        Dim keptLeaders As New SimpleList
        Dim leaderStat1, leaderStat2, charZone As Integer
        Dim zoneLost As Boolean
        ' The review loop first clears membership for any leader in any regime whose faction has a
        ' positive column 17 value. Then this regime's role 1 to 10 leaders are sorted out by
        ' percentile and by whether their zone fell to the loyalists.
        For idx2 = 0 To game.Data.StringListObj(slotLeaders).Length
            leaderId = Val(game.Data.StringListObj(slotLeaders).Data(idx2, 0))
            leaderRegime = Val(game.Data.StringListObj(slotLeaders).Data(idx2, 5))
            leaderRole = Val(game.Data.StringListObj(slotLeaders).Data(idx2, 6))
            leaderFaction = Val(game.Data.StringListObj(slotLeaders).Data(idx2, 13))
            If leaderFaction > 0 Then
                tempA = Val(game.Data.StringListObj(slotFactions).GetData(0, leaderFaction, 17))
                If tempA > 0 Then
                    leaderFaction = 0
                    game.Data.StringListObj(slotLeaders).Data(idx2, 13) = leaderFaction.ToString
                End If
            End If
            leaderStat1 = Val(game.Data.StringListObj(slotLeaders).Data(idx2, 19))
            leaderStat2 = Val(game.Data.StringListObj(slotLeaders).Data(idx2, 20))
            If leaderRegime = regId AndAlso leaderRole > 0 And leaderRole <= 10 Then
                tempA = leaderRanking.FindWeight(leaderId, -1, -1, -1, -1, -1)
                ' CheckHardcoded_CharZoneId gives the leader's zone; zoneLost is set when that
                ' zone's result weight is 0 or less.
                charZone = game.EventRelatedObj.CheckHardcoded_CharZoneId(leaderId)
                zoneLost = False
                If zoneResults.FindWeight(charZone, -1, -1, -1, -1, -1) <= 0 Then
                    zoneLost = True
                End If
                ' Percentiles 34 to 66 stay in the regime when their zone held, but lose voting
                ' rights for a while; otherwise they join the rebel regime.
                If tempA > 33 And tempA <= 66 Then
                    If zoneLost = False Then
                        'remains leader but loses voting rights for a while
                        game.Data.StringListObj(slotLeaders).Data(idx2, 6) = "1"
                        ' A staying leader gets role 1, columns 7 and 34 cleared, and columns 19
                        ' and 20 cut to 66% of their values.
                        game.Data.StringListObj(slotLeaders).Data(idx2, 7) = "0"
                        game.Data.StringListObj(slotLeaders).Data(idx2, 34) = "0"
                        game.Data.StringListObj(slotLeaders).Data(idx2, 19) = CInt(leaderStat1 * 0.66).ToString
                        game.Data.StringListObj(slotLeaders).Data(idx2, 20) = CInt(leaderStat2 * 0.66).ToString
                        ' The block lasts 21 to percentile - 13 rounds. Example: at percentile 50,
                        ' RandyNumber.Next(1, 18) gives 1 to 17, so the block ends 21 to 37 rounds
                        ' from now.
                        tempB = game.Data.Round + 20 + RandyNumber.Next(1, tempA - 32)
                        blockedLeaders.Add(leaderId, 1, tempB, 0, 0, 0, 0, True, False)
                    Else
                        'joins the rebels
                        game.Data.StringListObj(slotLeaders).Data(idx2, 5) = rebelRegimeId.ToString
                        ' Columns 26 and 25 record the regime left and the round it happened;
                        ' column 5 now holds the rebel regime ID.
                        game.Data.StringListObj(slotLeaders).Data(idx2, 26) = regId.ToString
                        game.Data.StringListObj(slotLeaders).Data(idx2, 25) = game.Data.Round.ToString
                        joinedLeaders.Add(leaderId, 1, 0, 0, 0, 0, 0, True, False)
                        game.Data.StringListObj(slotLeaders).Data(idx2, 6) = 0.ToString
                        game.Data.StringListObj(slotLeaders).Data(idx2, 7) = 0.ToString
                        ' Helper_RemoveAllTraceOfLeader runs after the roster row is rewritten,
                        ' for each leader leaving the regime.
                        game.EventRelatedObj.Helper_RemoveAllTraceOfLeader(leaderId)
                    End If
                ElseIf tempA > 66 Then
                    ' Percentiles above 66 are removed from the regime when their zone held, with
                    ' regime and role set to 0 and their advisor post reset, and are reported as
                    ' executed; otherwise they also join the rebels.
                    If zoneLost = False Then
                        'removed from the regime
                        game.EventRelatedObj.HelperResetAdvisorFor(leaderId, False, regId)
                        game.Data.StringListObj(slotLeaders).Data(idx2, 5) = 0.ToString
                        game.Data.StringListObj(slotLeaders).Data(idx2, 6) = 0.ToString
                        game.Data.StringListObj(slotLeaders).Data(idx2, 7) = 0.ToString
                        game.Data.StringListObj(slotLeaders).Data(idx2, 25) = game.Data.Round.ToString
                        game.Data.StringListObj(slotLeaders).Data(idx2, 26) = regId.ToString
                        game.EventRelatedObj.Helper_RemoveAllTraceOfLeader(leaderId)
                        executedLeaders.Add(leaderId, 1, 0, 0, 0, 0, 0, True, False)
                    Else
                        'joins the rebels
                        game.Data.StringListObj(slotLeaders).Data(idx2, 5) = rebelRegimeId.ToString
                        joinedLeaders.Add(leaderId, 1, 0, 0, 0, 0, 0, True, False)
                        game.Data.StringListObj(slotLeaders).Data(idx2, 6) = 0.ToString
                        game.Data.StringListObj(slotLeaders).Data(idx2, 7) = 0.ToString
                        game.Data.StringListObj(slotLeaders).Data(idx2, 26) = regId.ToString
                        game.Data.StringListObj(slotLeaders).Data(idx2, 25) = game.Data.Round.ToString
                        game.EventRelatedObj.Helper_RemoveAllTraceOfLeader(leaderId)
                    End If
                ElseIf zoneLost = True Then
                    'joins the rebels
                    game.Data.StringListObj(slotLeaders).Data(idx2, 5) = rebelRegimeId.ToString
                    ' A leader at percentile 33 or less whose zone fell joins the rebel regime
                    ' like the others.
                    joinedLeaders.Add(leaderId, 1, 0, 0, 0, 0, 0, True, False)
                    game.Data.StringListObj(slotLeaders).Data(idx2, 6) = 0.ToString
                    game.Data.StringListObj(slotLeaders).Data(idx2, 7) = 0.ToString
                    game.Data.StringListObj(slotLeaders).Data(idx2, 26) = regId.ToString
                    game.Data.StringListObj(slotLeaders).Data(idx2, 25) = game.Data.Round.ToString
                    game.EventRelatedObj.Helper_RemoveAllTraceOfLeader(leaderId)
                Else
                    ' Leaders at percentile 33 or less whose zone held keep their role and seat
                    ' and are only counted.
                    keptLeaders.Add(leaderId, 1, 0, 0, 0, 0, 0, True, False)
                End If
            End If
        Next

        'lost zones go to the rebels
        Dim zonesTaken As Integer = 0
        Dim zonesLost As Integer = 0
        ' Zones the revolution lost pass to the rebel regime twice: in the zone list by regime ID
        ' and on every hex of that zone by regime number. Zones it won are counted as taken.
        Dim rebelRegimeNr As Integer = game.HandyFunctionsObj.GetRegimeByID(rebelRegimeId)
        For idx = 0 To zoneResults.Counter
            If zoneResults.Weight(idx) <= 0 Then
                zonesLost += 1
                game.Data.StringListObj(slotZones).SetData(0, zoneResults.Id(idx), 8, rebelRegimeId, False)
                ' The hex scan covers the whole map for each lost zone, setting hex ownership by
                ' the zone value stored on each hex.
                For hexX = 0 To game.Data.MapObj(0).MapWidth
                    For hexY = 0 To game.Data.MapObj(0).MapHeight
                        tempA = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(zoneLibVar)
                        If tempA = zoneResults.Id(idx) Then game.Data.MapObj(0).HexObj(hexX, hexY).Regime = rebelRegimeNr
                    Next
                Next
            Else
                zonesTaken += 1
            End If
        Next
        'set the owner of the remaining units and their hexes
        For idx = 0 To unitList.Counter
            ' Units that were not destroyed set their hex owner: revolutionary units mark their
            ' hex for the regime on turn, while loyalist units pass with their hex to the rebel
            ' regime.
            If unitList.Id(idx) <> -999 Then
                unitNr = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(unitList.Data5(idx)))
                If unitNr > -1 Then
                    hexX = game.Data.UnitObj(unitNr).X
                    hexY = game.Data.UnitObj(unitNr).Y
                    If unitList.Weight(idx) > 0 Then
                        game.Data.MapObj(0).HexObj(hexX, hexY).Regime = game.Data.Turn
                    Else
                        game.Data.MapObj(0).HexObj(hexX, hexY).Regime = rebelRegimeNr
                        game.Data.UnitObj(unitNr).Regime = rebelRegimeNr
                    End If
                End If
            End If
        Next
        'reset HQs that now belong to another regime
        For idx = 0 To unitList.Counter
            ' An HQ link is cut when the HQ now belongs to a different regime than the unit, so no
            ' unit keeps a superior across the split.
            If unitList.Id(idx) <> -999 Then
                unitNr = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(unitList.Data5(idx)))
                If unitNr > -1 Then
                    hqNr = game.Data.UnitObj(unitNr).HQ
                    If hqNr > -1 AndAlso game.Data.UnitObj(hqNr).Regime <> game.Data.UnitObj(unitNr).Regime Then
                        game.Data.UnitObj(unitNr).HQ = -1
                    End If
                End If
            End If
        Next

        'remove factions without members
        Dim regimeKey, factionId, factionRegime, societyFaction, societyLevel, slotSocieties As Integer
        Dim factionName As String
        ' Up to nine passes each build this regime's factions with their member counts, sort them,
        ' and examine the first entry. When that faction has no members and the regime on turn is
        ' not AI-run, it is removed with its society rows, so at most nine factions go per event.
        For pass = 1 To 9
            Dim factionMembers As New SimpleList
            regimeKey = regId
            For idx = 0 To game.Data.StringListObj(slotFactions).Length
                factionId = Val(game.Data.StringListObj(slotFactions).Data(idx, 0))
                factionRegime = Val(game.Data.StringListObj(slotFactions).Data(idx, 3))
                If factionRegime = regimeKey Then
                    ' GetData2Count counts roster rows with this regime in column 5 and this
                    ' faction in column 13.
                    tempA = game.Data.StringListObj(slotLeaders).GetData2Count(5, regimeKey, 13, factionId)
                    factionMembers.Add(factionId, tempA, 0, 0, 0, 0, 0, True, False)
                End If
            Next
            factionMembers.Sort()
            factionId = factionMembers.Id(0)
            If factionMembers.Weight(0) < 1 AndAlso game.Data.RegimeObj(game.Data.Turn).AI = False Then
                For idx2 = game.Data.StringListObj(slotLeaders).Length To 0 Step -1
                    leaderId = Val(game.Data.StringListObj(slotLeaders).Data(idx2, 0))
                    leaderRegime = Val(game.Data.StringListObj(slotLeaders).Data(idx2, 5))
                    ' leaderRole here holds column 13, the faction; matching leaders are cleared
                    ' from it and get a leave entry in their log.
                    leaderRole = Val(game.Data.StringListObj(slotLeaders).Data(idx2, 13))
                    If leaderRegime = regimeKey And leaderRole = factionId Then
                        game.Data.StringListObj(slotLeaders).Data(idx2, 13) = "0"
                        factionName = game.Data.StringListObj(slotFactions).GetData(0, factionId, 4)
                        game.EventRelatedObj.AddLeaderLog(leaderId, "Left the " & factionName)
                    End If
                Next
                tempA = game.Data.StringListObj(slotFactions).FindRow(0, factionId)
                If tempA > -1 Then
                    reportText = game.Data.StringListObj(slotFactions).Data(tempA, 4)
                    ' The faction name is taken for the report before its row is removed.
                    game.EventRelatedObj.Helper_AddDetailedReport(DetailType.Faction, factionId, reportText & " has ceased to exist due to lack of members.", -1)
                    game.Data.StringListObj(slotFactions).RemoveRow(tempA)
                    slotSocieties = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 398, 0, 0))
                    ' Society rows tied to the faction in column 8 with a level of 99 or less in
                    ' column 9 are removed, scanning backwards so removals do not skip rows.
                    For idx2 = game.Data.StringListObj(slotSocieties).Length To 0 Step -1
                        societyFaction = Val(game.Data.StringListObj(slotSocieties).Data(idx2, 8))
                        societyLevel = Val(game.Data.StringListObj(slotSocieties).Data(idx2, 9))
                        If societyFaction > 0 And societyFaction = factionId And societyLevel < 99 Then
                            game.Data.StringListObj(slotSocieties).RemoveRow(idx2)
                        ElseIf societyFaction > 0 And societyFaction = factionId And societyLevel = 99 Then
                            game.Data.StringListObj(slotSocieties).RemoveRow(idx2)
                        End If
                    Next
                End If
            End If
        Next

        '----------Review Faction traits
        Dim slotFactionTraits As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(seData, 202, 0, 0))
        Dim traitName As String
        Dim traitValue, memberId, memberFaction, memberRegime, positiveWishes, traitWeight, wishWeight, wishValue, currentWeight As Integer
        ' For each faction of this regime, the faction's traits and its members' leader traits are
        ' read on a scale centred on zero: stored 1 to 3 become -3 to -1 and 4 and up become 1 and
        ' up. Example: 2 becomes -2 and 5 becomes 2.
        For idx = 0 To game.Data.StringListObj(slotFactions).Length
            factionId = Val(game.Data.StringListObj(slotFactions).Data(idx, 0))
            factionRegime = Val(game.Data.StringListObj(slotFactions).Data(idx, 3))
            If factionRegime = regId Then
                Dim factionTraitList As New SimpleStringList
                Dim memberWishes As New SimpleStringList
                For idx2 = 0 To game.Data.StringListObj(slotFactionTraits).Length
                    leaderId = Val(game.Data.StringListObj(slotFactionTraits).Data(idx2, 0))
                    If factionId = leaderId Then
                        traitName = game.Data.StringListObj(slotFactionTraits).Data(idx2, 1)
                        traitValue = Val(game.Data.StringListObj(slotFactionTraits).Data(idx2, 2))
                        If traitValue <= 3 Then traitValue -= 4
                        If traitValue >= 4 Then traitValue -= 3
                        factionTraitList.AddWeight(traitName, traitValue, 0, 0, 0, 0, 0, True, False)
                    End If
                Next
                For idx3 = 0 To game.Data.StringListObj(slotLeaders).Length
                    memberFaction = Val(game.Data.StringListObj(slotLeaders).Data(idx3, 13))
                    If memberFaction = factionId Then
                        memberId = Val(game.Data.StringListObj(slotLeaders).Data(idx3, 0))
                        memberRegime = Val(game.Data.StringListObj(slotLeaders).Data(idx3, 5))
                        If memberRegime = regId Then
                            For idx2 = 0 To game.Data.StringListObj(slotLeaderTraits).Length
                                leaderId = Val(game.Data.StringListObj(slotLeaderTraits).Data(idx2, 0))
                                If memberId = leaderId Then
                                    traitName = game.Data.StringListObj(slotLeaderTraits).Data(idx2, 1)
                                    traitValue = Val(game.Data.StringListObj(slotLeaderTraits).Data(idx2, 2))
                                    If traitValue <= 3 Then traitValue -= 4
                                    If traitValue >= 4 Then traitValue -= 3
                                    memberWishes.AddWeight(traitName, traitValue, 0, 0, 0, 0, 0, True, False)
                                End If
                            Next
                            ' Each member also wishes for meritocracy, more strongly the lower its
                            ' ranking percentile, while wishing democracy and autocracy down.
                            ' Above 66 plus a roll of 0 to 65 the wish is 3 or 2 with -2;
                            ' otherwise a roll decides between 2 and 1, each with -1.
                            tempA = 100 - leaderRanking.FindWeight(memberId, -1, -1, -1, -1, -1)
                            If tempA > 66 + RandyNumber.Next(0, 66) Then
                                If RandyNumber.Next(0, 100) > 50 Then
                                    memberWishes.AddWeight("meritocracy", 3, 0, 0, 0, 0, 0, True, False)
                                Else
                                    memberWishes.AddWeight("meritocracy", 2, 0, 0, 0, 0, 0, True, False)
                                End If
                                memberWishes.AddWeight("democracy", -2, 0, 0, 0, 0, 0, True, False)
                                memberWishes.AddWeight("autocracy", -2, 0, 0, 0, 0, 0, True, False)
                            ElseIf tempA > RandyNumber.Next(0, 100) Then
                                memberWishes.AddWeight("meritocracy", 2, 0, 0, 0, 0, 0, True, False)
                                memberWishes.AddWeight("democracy", -1, 0, 0, 0, 0, 0, True, False)
                                memberWishes.AddWeight("autocracy", -1, 0, 0, 0, 0, 0, True, False)
                            Else
                                memberWishes.AddWeight("meritocracy", 1, 0, 0, 0, 0, 0, True, False)
                                memberWishes.AddWeight("democracy", -1, 0, 0, 0, 0, 0, True, False)
                                memberWishes.AddWeight("autocracy", -1, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    End If
                Next
                'now pass the wishes to the faction traits

                If memberWishes.Counter > -1 And factionTraitList.Counter > -1 Then
                    ' Wishes are applied only when some member wish is positive. Positive faction
                    ' traits with no positive member wish are dropped first; then at most one
                    ' wished trait with a current weight of 0 is added, and only while the faction
                    ' holds two traits or fewer.
                    positiveWishes = 0
                    For idx2 = 0 To memberWishes.Counter
                        If memberWishes.Weight(idx2) > 0 Then positiveWishes += 1
                    Next
                    If positiveWishes > 0 Then
                        ' The backward scan keeps RemoveNr from shifting entries not yet visited;
                        ' each dropped trait is also deleted from the faction trait list.
                        For idx2 = factionTraitList.Counter To 0 Step -1
                            traitName = factionTraitList.Id(idx2)
                            traitWeight = factionTraitList.Weight(idx2)
                            wishWeight = memberWishes.FindWeightById(traitName)
                            If traitWeight > 0 AndAlso wishWeight < 1 Then
                                factionTraitList.RemoveNr(idx2)
                                tempB = game.Data.StringListObj(slotFactionTraits).FindRow2(0, factionId, 1, traitName)
                                If tempB > -1 Then
                                    game.Data.StringListObj(slotFactionTraits).RemoveRow(tempB)
                                End If
                            End If
                        Next
                        memberWishes.ReverseSortHighSpeed(False)
                        For idx2 = 0 To memberWishes.Counter
                            traitName = memberWishes.Id(idx2)
                            wishValue = memberWishes.Weight(idx2)
                            currentWeight = factionTraitList.FindWeightById(traitName)
                            If wishValue > 0 AndAlso currentWeight = 0 And factionTraitList.Counter < 2 Then
                                ' The top entry of the sorted wishes is stored at 5, any later one
                                ' at 4; the loop stops after the first trait it adds.
                                If idx2 = 0 Then
                                    game.Data.StringListObj(slotFactionTraits).SetData2(0, factionId, 1, traitName, 2, 5, True)
                                    Exit For
                                End If
                                game.Data.StringListObj(slotFactionTraits).SetData2(0, factionId, 1, traitName, 2, 4, True)
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
        Next
        tempA = Val(game.Data.StringListObj(slotRegimeVars).GetData2(0, regId, 1, "autocracy", 2))
        tempB = Val(game.Data.StringListObj(slotRegimeVars).GetData2(0, regId, 1, "democracy", 2))
        tempC = Val(game.Data.StringListObj(slotRegimeVars).GetData2(0, regId, 1, "meritocracy", 2))
        ' After the coup autocracy and democracy are halved and meritocracy moves halfway to 100.
        ' Example: autocracy 40 becomes 20 while meritocracy 40 becomes 70.
        tempC += CInt((100 - tempC) / 2)
        tempA = CInt(tempA / 2)
        tempB = CInt(tempB / 2)
        game.Data.StringListObj(slotRegimeVars).SetData2(0, regId, 1, "autocracy", 2, tempA, False)
        game.Data.StringListObj(slotRegimeVars).SetData2(0, regId, 1, "democracy", 2, tempB, False)
        game.Data.StringListObj(slotRegimeVars).SetData2(0, regId, 1, "meritocracy", 2, tempC, False)

        game.EventRelatedObj.Helper_ResetSecretary(regId)

        ' The cinematic number is one more than a tenth of the highest column 0 value in the list
        ' named by rule var 971, and at least 1. Example: a highest value of 57 gives CInt(5.7) =
        ' 6, so the number is 7.
        Dim slotCinematics As Integer = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
        Dim cinematicNr As Integer = game.Data.StringListObj(slotCinematics).GetHighestValue(0, False)
        cinematicNr = CInt(cinematicNr / 10)
        If cinematicNr < 0 Then cinematicNr = 0
        cinematicNr = cinematicNr + 1
        If cinematicNr < 1 Then cinematicNr = 1
        reportText = "Majority of the Apparatchiks is fed up with the mismanagement they are subject to. And have risen up in a Palace Revolution. "
        ' Taken counts zones the revolution won out of all zones fought; zones without listed
        ' units are not counted.
        reportText = reportText & zonesTaken.ToString & " out of " & (zonesLost + zonesTaken).ToString & " Zones were taken. "
        ' Leader counts come from the list counters, which are -1 when empty, hence the + 1 and
        ' the checks against -1.
        If executedLeaders.Counter > -1 Then reportText = reportText & "Coup members have executed " & (executedLeaders.Counter + 1).ToString & " Leaders. "
        If blockedLeaders.Counter > -1 Then reportText = reportText & "Coup members have excluded " & (blockedLeaders.Counter + 1).ToString & " Leaders from voting. "
        If joinedLeaders.Counter > -1 Then reportText = reportText & (joinedLeaders.Counter + 1).ToString & " Leaders joined the Rebels. "
        game.EventRelatedObj.Helper_AddCinematic(cinematicNr, "Palace Revolution", reportText, "", "shadow/complex1/palacerevolution.jpg", 3, -1, Nothing, -1, -1, "", "")

        ' The detailed report repeats the opening, then lists zone results, destroyed units,
        ' losses and survivors, then the leader changes by group with the round each vote block
        ' ends.
        reportText = "Majority of the Apparatchiks is fed up with the mismanagement they are subject to. And have risen up in a Palace Revolution. "
        reportText &= vbNewLine
        If rebelZonesText.Length > 0 Then
            reportText &= vbNewLine
            reportText = reportText & "Revolutionary ZONE victories:".ToUpper & vbNewLine
            For idx = 0 To rebelZoneList.Counter
                reportText = reportText & "• " & rebelZoneList.Id(idx) & vbNewLine
            Next
        End If
        If loyalZonesText.Length > 0 Then
            reportText &= vbNewLine
            reportText = reportText & "Loyalist ZONE victories:".ToUpper & vbNewLine
            For idx = 0 To loyalZoneList.Counter
                reportText = reportText & "• " & loyalZoneList.Id(idx) & vbNewLine
            Next
        End If

        If rebelDestroyed.Length > 0 Then
            reportText &= vbNewLine
            reportText = reportText & "Revolutionary UNITS destroyed: ".ToUpper & vbNewLine
            reportText &= rebelDestroyed
            reportText &= vbNewLine
        End If
        If rebelLosses.Length > 0 Then
            reportText &= vbNewLine
            reportText = reportText & "Revolutionary UNITS taking losses: ".ToUpper & vbNewLine
            reportText &= rebelLosses
            reportText &= vbNewLine
        End If

        If loyalDestroyed.Length > 0 Then
            reportText &= vbNewLine
            reportText = reportText & "Loyalist UNITS destroyed: ".ToUpper & vbNewLine
            reportText &= loyalDestroyed
            reportText &= vbNewLine
        End If
        If loyalLosses.Length > 0 Then
            reportText &= vbNewLine
            reportText = reportText & "Loyalist UNITS taking losses: ".ToUpper & vbNewLine
            reportText &= loyalLosses
            reportText &= vbNewLine
        End If

        If survivorList.Counter > -1 Then
            reportText &= vbNewLine
            reportText = reportText & "Survivors from destroyed UNITS:".ToUpper & vbNewLine
            For idx = 0 To survivorList.Counter
                ' Survivor lines are appended without line breaks between them; a single break
                ' follows the whole group.
                reportText = reportText & "• " & survivorList.Id(idx)
            Next
            reportText &= vbNewLine
        End If
        reportText &= vbNewLine

        reportText = reportText & zonesTaken.ToString & " out of " & (zonesLost + zonesTaken).ToString & " Zones were taken. "
        reportText &= vbNewLine
        Dim namePart1, namePart2 As String
        If executedLeaders.Counter > -1 Then
            reportText &= vbNewLine
            reportText &= "Executed Leaders:" & vbNewLine
            For idx = 0 To executedLeaders.Counter
                ' Leader names are columns 3 and 4 of the roster row found by leader ID, read
                ' after the review loop, so they reflect the updated roster.
                namePart1 = game.Data.StringListObj(slotLeaders).GetData(0, executedLeaders.Id(idx), 3)
                namePart2 = game.Data.StringListObj(slotLeaders).GetData(0, executedLeaders.Id(idx), 4)
                reportText = reportText & "• " & namePart1 & " " & namePart2 & vbNewLine
            Next
        End If

        If joinedLeaders.Counter > -1 Then
            reportText &= vbNewLine
            reportText &= "Leaders that joined Rebels:" & vbNewLine
            For idx = 0 To joinedLeaders.Counter
                namePart1 = game.Data.StringListObj(slotLeaders).GetData(0, joinedLeaders.Id(idx), 3)
                namePart2 = game.Data.StringListObj(slotLeaders).GetData(0, joinedLeaders.Id(idx), 4)
                reportText = reportText & "• " & namePart1 & " " & namePart2 & vbNewLine
            Next
        End If

        If blockedLeaders.Counter > -1 Then
            reportText &= vbNewLine
            reportText &= "Leaders that lost Voting Rights:" & vbNewLine
            For idx = 0 To blockedLeaders.Counter
                namePart1 = game.Data.StringListObj(slotLeaders).GetData(0, blockedLeaders.Id(idx), 3)
                namePart2 = game.Data.StringListObj(slotLeaders).GetData(0, blockedLeaders.Id(idx), 4)
                reportText = reportText & "• " & namePart1 & " " & namePart2 & " (till round " & blockedLeaders.Data1(idx).ToString & ")" & vbNewLine
            Next
        End If

        game.EventRelatedObj.Helper_AddDetailedReport(DetailType.RegimeRevolutionWithoutCinematic, regId, reportText, -1)

        ' Compu, feudal and fanatic states with a positive level are ended before the political
        ' system is rebuilt below.
        Dim compuLevel As Integer = Val(game.Data.StringListObj(slotRegimeVars).GetData2(0, regId, 1, "compuLevel", 2))
        If compuLevel > 0 Then
            CompuUnplugEvent(regId, True, False)
        End If
        Dim feudalLevel As Integer = Val(game.Data.StringListObj(slotRegimeVars).GetData2(0, regId, 1, "feudalLevel", 2))
        If feudalLevel > 0 Then
            EndAristocracy(regId)
        End If
        Dim fanaticLevel As Integer = Val(game.Data.StringListObj(slotRegimeVars).GetData2(0, regId, 1, "fanaticLevel", 2))
        If fanaticLevel > 0 Then EndFanatic(regId)

        '-------------------------VOTING
        Dim votePop, voteWorker, voteSoldier, voteLeader As Integer
        votePop = Val(game.Data.StringListObj(slotRegimeVars).GetData2(0, regId, 1, "votePop", 2))
        voteWorker = Val(game.Data.StringListObj(slotRegimeVars).GetData2(0, regId, 1, "voteWorker", 2))
        voteSoldier = Val(game.Data.StringListObj(slotRegimeVars).GetData2(0, regId, 1, "voteSoldier", 2))
        voteLeader = Val(game.Data.StringListObj(slotRegimeVars).GetData2(0, regId, 1, "voteLeader", 2))

        ' voteCount counts the system changes to come: one each for a positive votePop, voteWorker
        ' and voteSoldier, and one when voteLeader is below 1. Each ExecPoliticalSystemChangeFx
        ' call gets True while another change follows. Example: votePop and voteSoldier set with
        ' voteLeader 0 give three calls with True, True and False.
        Dim voteCount As Integer = 0
        If votePop > 0 Then voteCount += 1
        If voteWorker > 0 Then voteCount += 1
        If voteSoldier > 0 Then voteCount += 1
        If voteLeader < 1 Then voteCount += 1
        Dim blockedId, blockedTill As Integer
        ' Vote blocks of demoted leaders are written to voteBlockTill before the system changes
        ' and again after them, so once the changes are done the stored rounds are the ones set
        ' here.
        For idx = 0 To blockedLeaders.Counter
            blockedId = blockedLeaders.Id(idx)
            blockedTill = blockedLeaders.Data1(idx)
            If blockedTill > 0 Then game.Data.StringListObj(slotLeaderVars).SetData2(0, blockedId, 1, "voteBlockTill", 2, blockedTill.ToString, True)
        Next
        If votePop > 0 Then
            voteCount -= 1
            ExecPoliticalSystemChangeFx(game.Data.Turn, 1, 0, (voteCount > 0))
        End If
        If voteWorker > 0 Then
            voteCount -= 1
            ExecPoliticalSystemChangeFx(game.Data.Turn, 2, 0, (voteCount > 0))
        End If
        If voteSoldier > 0 Then
            voteCount -= 1
            ExecPoliticalSystemChangeFx(game.Data.Turn, 4, 0, (voteCount > 0))
        End If
        If voteLeader < 1 Then
            voteCount -= 1
            ' The leader-vote change is the only call passing 1 as its third argument.
            ExecPoliticalSystemChangeFx(game.Data.Turn, 6, 1, (voteCount > 0))
        End If
        For idx = 0 To blockedLeaders.Counter
            blockedId = blockedLeaders.Id(idx)
            blockedTill = blockedLeaders.Data1(idx)
            If blockedTill > 0 Then game.Data.StringListObj(slotLeaderVars).SetData2(0, blockedId, 1, "voteBlockTill", 2, blockedTill.ToString, True)
        Next

        ' Clean-up then runs for advisors of this regime, rebel HQs and the shady reward, before
        ' SetDSSrelatedStuff and the True result.
        Helper_SeperateWrongAdvisors(regId)
        Helper_RemoveRebelHQs(rebelRegimeId)
        ShadyRevolutionReward(regId)

        SetDSSrelatedStuff(True, False)
        PalaceRevolutionEvent = True

' AN is the single target of every GoTo; the result is still False there unless the full event
' reached the line above.
AN:
    End Function

End Class
