' Computes a regime's PDL score and its leaders' PCS scores on each call, and may roll for and
' resolve a popular uprising that ends in either a failure report or a revolution. PDL is built
' from drops in three recorded histories, scaled by virtus, round, shady points and recent system
' changes, and then limited in how far it may move from the stored value. PCS comes from each
' leader's profiles, discontent, rank, faction and traits, and is nonzero only under the regime
' systems matched as autocracy or meritocracy. When the roll succeeds, unit strength decides each
' zone, and the capital zone's result picks the outcome. A revolution hands lost zones, units and
' leaders to the regime id held in culture column 11, reshapes factions and political values, and
' files reports. All state lives in shared game string lists, so each step reads what earlier
' steps stored.
Partial Public Class RepublicaClass
    ''' <summary>
    ''' Returns True only after a revolution has been fully applied; every other exit leaves the
    ''' Boolean function at its default of False. quitAfterPDL stops right after the PDL is stored,
    ''' and forceCoup makes the uprising start whatever the roll. regId selects the regime whose
    ''' list rows are read and written, while unit ownership, hex ownership and the AI checks all
    ''' use game.Data.Turn.
    ''' </summary>
    Public Function PopularUprisingEvent(ByVal regId As Integer, Optional ByVal quitAfterPDL As Boolean = False, Optional ByVal useAI As Boolean = False, Optional forceCoup As Boolean = False) As Boolean
        Dim rulingProfile As String
        Dim meritocracyActive As Boolean
        Dim autocracyActive As Boolean
        Dim hasSystem11 As Boolean

        Dim n As Integer
        Dim n2 As Integer
        Dim n3 As Integer

        Dim entryID As Integer
        Dim zoneRegID As Integer
        Dim tempInt1 As Integer
        Dim tempInt2 As Integer
        Dim tempInt3 As Integer
        Dim tempInt4 As Integer
        Dim tempInt5 As Integer
        Dim tempInt6 As Integer
        Dim tempInt7 As Integer
        Dim tempInt8 As Integer
        Dim tempInt9 As Integer

        Dim libNameData As String = "SE_Data"

        Dim r_SE_d As Integer
        Dim r_SE_d_Culture As Integer
        Dim r_SE_Scripts As Integer
        Dim r_SE_i_CultureScore As Integer

        Dim libNamePolitics As String = "SE_Politics"

        Dim r_Pol_PropagandaPop As Integer
        Dim r_Pol_PropagandaWorkers As Integer
        Dim r_SE_d_Zone As Integer
        Dim r_SE_h_Zone As Integer
        Dim r_SE_d_getNine As Integer
        Dim r_culture_i_PDL As Integer
        Dim r_SE_i_ShadyPoints As Integer
        Dim r_culture_i_Shady As Integer
        Dim r_SE_Leader_d_BookkeepingBase As Integer
        Dim r_SE_LeaderProfiles As Integer
        Dim r_SE_Agenda_misc_Scripts_LeaderList As Integer
        Dim r_SE_Agenda_misc_Scripts_Minutes As Integer
        Dim r_SE_d_HistoricalUnitDefinitions As Integer
        Dim r_SE_ZoneVars As Integer
        Dim r_SE_RegimeSystems As Integer
        Dim r_Politics_Rules As Integer
        Dim r_SE_FactionProfiles As Integer
        Dim r_SE_FactionLinks As Integer

        Dim remainsRegimeID As Integer
        Dim remainsRegimeNr As Integer
        Dim compuEventDecision As Integer
        Dim debugMode As Boolean

        Dim shadyAverage As Integer
        Dim tenValue As Integer
        Dim virtus As Integer
        Dim uprisingPDL As Integer
        Dim oldPDL As Integer
        Dim lastSystemChange As Integer
        Dim lastUprising As Integer
        Dim startNr As Integer
        Dim startNr2 As Integer
        Dim startNrOrg As Integer
        Dim startNr2Org As Integer
        Dim pdlCivilisation As Integer
        Dim pdlPopulation As Integer
        Dim pdlSalary As Integer
        Dim highestValue As Integer
        Dim highestID As Integer
        Dim sList As SimpleList
        Dim roundValue As Integer
        Dim currentValue As Integer
        Dim text As String
        Dim lossesText As String
        Dim virtusFactor As Single
        Dim roundsSinceChange As Integer

        Dim aiUprisingSetting As Integer
        Dim uprisingPCS As Integer
        Dim pcsSum As Integer
        Dim pcsWeightSum As Integer

        Dim leaderID As Integer
        Dim leaderName As String
        Dim leaderName2 As String
        Dim leaderRegime As Integer
        Dim leaderJob As Integer
        Dim leaderDiscontent As Integer
        Dim leaderData47 As Integer
        Dim leaderUnitHisId As Integer
        Dim leaderData19 As Integer
        Dim leaderData20 As Integer

        Dim leaderPCS As Integer
        Dim uprisingHint As Integer
        Dim rulingProfilePts As Integer
        Dim democracyPts As Integer
        Dim profileLeaderID As Integer
        Dim profileName As String
        Dim profileLevel As Integer
        Dim leaderRankValue As Integer
        Dim ssRank As Integer
        Dim factionID As Integer
        Dim feudalLevel As Integer
        Dim factionOverrules As Boolean
        Dim factionData16 As Integer
        Dim oligarchyScore As Integer
        Dim oligarchyTraitRow As Integer
        Dim storedPCS As Integer
        Dim seededRandom As Random
        Dim blockTraitRow As Integer
        Dim factionData17 As Integer
        Dim seniorPCS As Integer
        Dim seniorWeight As Integer
        Dim profileChanged As Boolean

        Dim uprisingStarts As Boolean
        Dim uprisingChance As Integer

        Dim unitList As SimpleList
        Dim capitalLocationID As Integer
        Dim capitalZoneID As Integer
        Dim capitalLocNr As Integer
        Dim capitalX As Integer
        Dim capitalY As Integer
        Dim zoneLibVar As Integer
        Dim hqNr As Integer
        Dim hisNr As Integer
        Dim unitPCS As Integer

        Dim successfulZoneCount As Integer
        Dim failedZoneCount As Integer
        Dim totalCasualtiesCivilian2 As Integer
        Dim totalCasualtiesSoldier2 As Integer
        Dim totalCasualtiesCivilian As Integer
        Dim totalCasualtiesSoldier As Integer
        Dim totalSuccessRatio As Single
        Dim totalFightPts As Integer
        Dim zoneResults As SimpleList
        Dim disbandedUnitNames As String
        Dim text3 As String
        Dim text4 As String
        Dim text5 As String
        Dim text6 As String
        Dim text7 As String
        Dim rebelZonesGained As SimpleStringList
        Dim loyalistZonesGained As SimpleStringList
        Dim loyalistZoneLosses As SimpleStringList
        Dim reportZoneLosses As SimpleStringList
        Dim rebelUnitsDisbanded As SimpleStringList
        Dim loyalistUnitsReceivingDisbanded As SimpleStringList

        Dim zoneID As Integer
        Dim fightRatio As Single
        Dim capitalRebelWin As Boolean
        Dim failCinematicList As Integer
        Dim failCinematicRound As Integer

        Dim unitNr As Integer
        Dim disbandUnit As Boolean
        Dim mixedHex As Boolean
        Dim hexX As Integer
        Dim hexY As Integer
        Dim hexX2 As Integer
        Dim hexY2 As Integer
        Dim zoneLocationID As Integer
        Dim zoneLocNr As Integer
        Dim candidateIDList As SimpleList
        Dim otherUnitNr As Integer
        Dim disbandedPowerPts As Integer
        Dim unitZoneID As Integer
        Dim unitPowerPts As Integer
        Dim zonePop As Integer

        Dim leaderExiled As SimpleList
        Dim leaderReserve As SimpleList
        Dim loyalZoneCount As Integer
        Dim lostZoneCount As Integer

        Dim FactionIDsByReg As SimpleList
        Dim factionRegID As Integer
        Dim factionRegime As Integer
        Dim factionName As String

        Dim tempSClist As SimpleStringList
        Dim tempSC2list As SimpleStringList
        Dim profileName2 As String
        Dim profileWeight As Integer
        Dim memberFaction As Integer
        Dim memberID As Integer
        Dim memberRegime As Integer
        Dim positiveCount As Integer
        Dim factionWeight As Integer
        Dim memberWeight As Integer
        Dim memberWeight2 As Integer
        Dim factionWeight2 As Integer

        Dim cinematicList As Integer
        Dim cinematicRound As Integer

        Dim compuLevelLocal As Integer
        Dim aristocracyLevelLocal As Integer
        Dim fanaticLevelLocal As Integer
        Dim voteLeader As Integer
        Dim voteWorker As Integer
        Dim votePop As Integer
        Dim voteSoldier As Integer
        Dim systemChangesLost As Integer

        ' Each handle is resolved from a library name plus a numeric list id through
        ' CheckStringlistID and GetStringListByID. The resulting index is what every later
        ' StringListObj access uses.
        r_SE_d = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(libNameData, 200, 0, 0))
        r_SE_d_Culture = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(libNameData, 143, 0, 0))
        r_SE_Scripts = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(libNameData, 210, 0, 0))
        r_SE_i_CultureScore = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(libNameData, 306, 0, 0))

        r_Pol_PropagandaPop = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(libNamePolitics, 572, 0, 0))
        r_Pol_PropagandaWorkers = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(libNamePolitics, 573, 0, 0))

        r_SE_d_Zone = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(libNameData, 169, 0, 0))
        r_SE_h_Zone = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(libNameData, 168, 0, 0))
        r_SE_d_getNine = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(libNameData, 372, 0, 0))
        r_culture_i_PDL = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(libNameData, 255, 0, 0))

        ' These two lists are resolved from the same data library by its literal name. The first
        ' holds the per-round history scanned for the PDL parts below. The second holds per-leader
        ' values such as uprisingHint, ssRank and uprisingPCS.
        r_SE_i_ShadyPoints = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 292, 0, 0))
        r_culture_i_Shady = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 340, 0, 0))
        r_SE_Leader_d_BookkeepingBase = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(libNameData, 196, 0, 0))

        'leader profiles
        r_SE_LeaderProfiles = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(libNameData, 197, 0, 0))
        ' The leader list and the bookkeeping base are one string list under two variables, so
        ' writes through either land in the same table.
        r_SE_Agenda_misc_Scripts_LeaderList = r_SE_Leader_d_BookkeepingBase

        r_SE_Agenda_misc_Scripts_Minutes = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(libNameData, 123, 0, 0))
        ' The historical unit definitions list is searched later for the two leader trait ids. The
        ' rules list supplies the AI uprising setting.
        r_SE_d_HistoricalUnitDefinitions = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(libNameData, 376, 0, 0))
        r_Politics_Rules = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(libNameData, 156, 0, 0))

        ' remainsRegimeID is read from column 11 of the culture row for regId. After a successful
        ' uprising it receives the zones the rebels lost, the units that stayed there, and some
        ' leaders.
        remainsRegimeID = CInt(Val(game.Data.StringListObj(r_SE_d_Culture).GetData(0, regId, 11)))
        ' The stored uprising chance is cleared before any early exit. A call that stops before
        ' the roll therefore leaves 0 there rather than a value from an earlier call.
        game.Data.StringListObj(r_SE_Scripts).SetData2(0, regId, 1, "uprisingChance", 2, 0, True)
        compuEventDecision = CInt(Val(game.Data.StringListObj(r_SE_Scripts).GetData2(0, regId, 1, "compuEventDecision", 2)))
        ' Any stored compuEventDecision above zero skips the whole process, and the function
        ' returns False.
        If compuEventDecision <= 0 Then
            debugMode = False
            ' Debug mode applies only when the user debug setting equals 2 and the turn regime is
            ' human. It later bypasses the early-game PCS scaling and forces the uprising to
            ' start.
            If game.UserDebugAct1 = 2 And Not game.Data.RegimeObj(game.Data.Turn).AI Then
                debugMode = True
            End If
            ' All PDL, PCS and uprising work sits inside this test. A column 11 value of -1 leaves
            ' the function returning False with nothing stored except the cleared chance.
            If remainsRegimeID <> -1 Then
                ' The zone variables list serves two steps: the shady average here, and adding
                ' disbanded units' power to zone pop after a revolution.
                r_SE_ZoneVars = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(libNameData, 160, 0, 0))
                tempInt1 = 0
                tempInt2 = 0
                shadyAverage = 0
                ' shadyAverage is the population-weighted mean of each zone's shadyPoints,
                ' weighted by pop plus worker, over zones whose column 8 equals regId. Example:
                ' one zone with pop 10, worker 10 and shady 3, and another with pop 5, worker 5
                ' and shady 6, give (3*20 + 6*10)/30 = 4. If the weighted sum is not above 0, the
                ' average stays 0.
                For n = 0 To game.Data.StringListObj(r_SE_Agenda_misc_Scripts_Minutes).Length
                    zoneRegID = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_Minutes).Data(n, 8)))
                    If zoneRegID = regId Then
                        entryID = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_Minutes).Data(n, 0)))
                        tempInt3 = CInt(Val(game.Data.StringListObj(r_SE_ZoneVars).GetData2(0, entryID, 1, "pop", 2)))
                        tempInt4 = CInt(Val(game.Data.StringListObj(r_SE_ZoneVars).GetData2(0, entryID, 1, "worker", 2)))
                        tempInt5 = CInt(Val(game.Data.StringListObj(r_SE_ZoneVars).GetData2(0, entryID, 1, "shadyPoints", 2)))
                        tempInt1 += tempInt5 * (tempInt3 + tempInt4)
                        tempInt2 += tempInt3 + tempInt4
                    End If
                Next
                If tempInt1 > 0 Then
                    tempInt1 = CInt(tempInt1 / tempInt2)
                    shadyAverage = tempInt1
                End If
                r_SE_RegimeSystems = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(libNameData, 388, 0, 0))
                tenValue = 10
                ' Each flag is set when FindRow2 finds a row (index above -1) for the number 11,
                ' 28 or 29 together with regId in the regime-systems list. If both autocracy and
                ' meritocracy are set, meritocracy becomes the ruling profile because it is
                ' assigned second.
                tempInt1 = CInt(Val(game.Data.StringListObj(r_SE_RegimeSystems).FindRow2(1, 11, 0, regId)))
                tempInt2 = CInt(Val(game.Data.StringListObj(r_SE_RegimeSystems).FindRow2(1, 28, 0, regId)))
                tempInt3 = CInt(Val(game.Data.StringListObj(r_SE_RegimeSystems).FindRow2(1, 29, 0, regId)))
                If tempInt1 > -1 Then
                    hasSystem11 = True
                End If
                If tempInt2 > -1 Then
                    meritocracyActive = True
                End If
                If tempInt3 > -1 Then
                    autocracyActive = True
                End If
                ' virtus and the previously stored uprisingPDL come from the per-regime script
                ' values. oldPDL keeps the stored PDL so the new value can be limited against it
                ' at the end.
                virtus = CInt(Val(game.Data.StringListObj(r_SE_Scripts).GetData2(0, regId, 1, "virtus", 2)))
                uprisingPDL = CInt(Val(game.Data.StringListObj(r_SE_Scripts).GetData2(0, regId, 1, "uprisingPDL", 2)))
                oldPDL = uprisingPDL
                lastSystemChange = CInt(Val(game.Data.StringListObj(r_SE_Scripts).GetData2(0, regId, 1, "lastSystemChange", 2)))
                lastUprising = CInt(Val(game.Data.StringListObj(r_SE_Scripts).GetData2(0, regId, 1, "lastUprising", 2)))
                ' The history window starts at 50 rounds ago or at the last system change,
                ' whichever is later, and never before round 1; it ends at the current round.
                ' Example: at round 80 with the last change at round 60 the window is 60..80; at
                ' round 30 with no change it is 1..30. The bounds are saved so each of the three
                ' history scans restarts from the same window.
                startNr = game.Data.Round - 50
                If lastSystemChange > startNr Then
                    startNr = lastSystemChange
                End If
                startNr2 = game.Data.Round
                If startNr < 1 Then
                    startNr = 1
                End If
                startNrOrg = startNr
                startNr2Org = startNr2
                pdlCivilisation = 0
                pdlPopulation = 0
                pdlSalary = 0
                highestValue = 0
                highestID = 0

                ' Collects the civilisation-level history for each round of the window into a
                ' SimpleList that maps round to value. The list is passed through
                ' TakeOutExtremesAndSort(10, 10), and the round with the highest remaining value
                ' is then taken as the peak.
                sList = New SimpleList
                For n = startNr To startNr2
                    ' Each round's value is read with GetData4 by four keys: the category name,
                    ' game.Data.Turn as text, the regime name and the round number. The value is
                    ' taken from column 4, and Val turns non-numeric text into 0.
                    roundValue = CInt(Val(game.Data.StringListObj(r_SE_i_ShadyPoints).GetData4(0, "Comparative Civilisation Level<REGIMES>", 1, game.Data.Turn.ToString(), 2, game.Data.RegimeObj(game.Data.Turn).Name, 3, n.ToString(), 4)))
                    sList.Add(n, roundValue, 0, 0, 0, 0, 0, True, False)
                Next
                sList.TakeOutExtremesAndSort(10, 10)
                ' The peak search uses a strict greater-than. Among equal values, the first one
                ' met in the order left by TakeOutExtremesAndSort wins. A history of only zeros or
                ' negatives leaves highestID at 0 and the part at 0.
                For n = 0 To sList.Counter
                    roundValue = sList.Weight(n)
                    If roundValue > highestValue Then
                        highestValue = roundValue
                        highestID = sList.Id(n)
                    End If
                Next
                ' The peak is compared only against the previous round's value, and only when that
                ' round lies after the peak. A peak at the previous or current round yields a part
                ' of 0.
                If highestID > 0 Then
                    startNr = highestID
                    startNr2 = game.Data.Round - 1
                    If startNr2 > startNr Then
                        currentValue = CInt(Val(game.Data.StringListObj(r_SE_i_ShadyPoints).GetData4(0, "Comparative Civilisation Level<REGIMES>", 1, game.Data.Turn.ToString(), 2, game.Data.RegimeObj(game.Data.Turn).Name, 3, startNr2.ToString(), 4)))
                        If currentValue < highestValue Then
                            ' The part is the drop from the peak in hundredths of a percent,
                            ' capped at 3000, and small absolute drops are then damped relative to
                            ' map area. Example: peak 200 and previous round 150 give 50/200*10000
                            ' = 2500. On a 100 by 80 map the thresholds are 40, 80 and 160, so a
                            ' drop of 50 falls in the second band and the part becomes 2500/4 =
                            ' 625.
                            pdlCivilisation = CInt((highestValue - currentValue) / highestValue * 10000)
                            If pdlCivilisation > 3000 Then
                                pdlCivilisation = 3000
                            End If
                            If highestValue - currentValue < game.Data.MapObj(0).MapWidth * game.Data.MapObj(0).MapHeight * 0.005 Then
                                pdlCivilisation = CInt(pdlCivilisation / 8)
                            ElseIf highestValue - currentValue < game.Data.MapObj(0).MapWidth * game.Data.MapObj(0).MapHeight * 0.01 Then
                                pdlCivilisation = CInt(pdlCivilisation / 4)
                            ElseIf highestValue - currentValue < game.Data.MapObj(0).MapWidth * game.Data.MapObj(0).MapHeight * 0.02 Then
                                pdlCivilisation = CInt(pdlCivilisation / 2)
                            End If
                        End If
                        ' Each step writes an explanatory line to the getNine list under regId
                        ' with the code "44". These lines record how the final PDL was reached;
                        ' nothing in this method reads them back.
                        text = "Comparative Civilisation PDL part is " & pdlCivilisation.ToString() & ". Because at Round " & highestID.ToString() & " it was " & highestValue.ToString() & " and now it is " & currentValue.ToString() & "."
                        game.Data.StringListObj(r_SE_d_getNine).AddRowWithData(regId.ToString(), "44", text, "0", "0")
                    Else
                        text = "Comparative Civilisation PDL part is 0."
                        game.Data.StringListObj(r_SE_d_getNine).AddRowWithData(regId.ToString(), "44", text, "0", "0")
                    End If
                Else
                    text = "Comparative Civilisation PDL part is 0."
                    game.Data.StringListObj(r_SE_d_getNine).AddRowWithData(regId.ToString(), "44", text, "0", "0")
                End If

                ' The population history is handled the same way as the civilisation history, over
                ' the same window. Its part gets no map-size damping, only the 3000 cap.
                highestValue = 0
                highestID = 0
                startNr = startNrOrg
                startNr2 = startNr2Org
                sList = New SimpleList
                For n = startNr To startNr2
                    ' The population figure is read under the Manpower and Population keys, not
                    ' under the regime name as the civilisation history is.
                    roundValue = CInt(Val(game.Data.StringListObj(r_SE_i_ShadyPoints).GetData4(0, "Manpower", 1, game.Data.Turn.ToString(), 2, "Population", 3, n.ToString(), 4)))
                    sList.Add(n, roundValue, 0, 0, 0, 0, 0, True, False)
                Next
                sList.TakeOutExtremesAndSort(10, 10)
                For n = 0 To sList.Counter
                    roundValue = sList.Weight(n)
                    If roundValue > highestValue Then
                        highestValue = roundValue
                        highestID = sList.Id(n)
                    End If
                Next
                If highestID > 0 Then
                    startNr = highestID
                    startNr2 = game.Data.Round - 1
                    If startNr2 > startNr Then
                        currentValue = CInt(Val(game.Data.StringListObj(r_SE_i_ShadyPoints).GetData4(0, "Manpower", 1, game.Data.Turn.ToString(), 2, "Population", 3, startNr2.ToString(), 4)))
                        If currentValue < highestValue Then
                            pdlPopulation = CInt((highestValue - currentValue) / highestValue * 10000)
                            If pdlPopulation > 3000 Then
                                pdlPopulation = 3000
                            End If
                        End If
                        text = "Population Census PDL part is " & pdlPopulation.ToString() & ". Because at Round " & highestID.ToString() & " it was " & highestValue.ToString() & " and now it is " & currentValue.ToString() & "."
                        game.Data.StringListObj(r_SE_d_getNine).AddRowWithData(regId.ToString(), "44", text, "0", "0")
                    Else
                        text = "Population Census PDL part is 0."
                        game.Data.StringListObj(r_SE_d_getNine).AddRowWithData(regId.ToString(), "44", text, "0", "0")
                    End If
                Else
                    text = "Population Census PDL part is 0."
                    game.Data.StringListObj(r_SE_d_getNine).AddRowWithData(regId.ToString(), "44", text, "0", "0")
                End If

                ' The private salary history follows the same pattern again: its own peak, the
                ' previous-round comparison and the 3000 cap, read under the Economy and Private
                ' Salary mCr keys.
                highestValue = 0
                highestID = 0
                startNr = startNrOrg
                startNr2 = startNr2Org
                sList = New SimpleList
                For n = startNr To startNr2
                    roundValue = CInt(Val(game.Data.StringListObj(r_SE_i_ShadyPoints).GetData4(0, "Economy", 1, game.Data.Turn.ToString(), 2, "Private Salary mCr", 3, n.ToString(), 4)))
                    sList.Add(n, roundValue, 0, 0, 0, 0, 0, True, False)
                Next
                sList.TakeOutExtremesAndSort(10, 10)
                For n = 0 To sList.Counter
                    roundValue = sList.Weight(n)
                    If roundValue > highestValue Then
                        highestValue = roundValue
                        highestID = sList.Id(n)
                    End If
                Next
                If highestID > 0 Then
                    startNr = highestID
                    startNr2 = game.Data.Round - 1
                    If startNr2 > startNr Then
                        currentValue = CInt(Val(game.Data.StringListObj(r_SE_i_ShadyPoints).GetData4(0, "Economy", 1, game.Data.Turn.ToString(), 2, "Private Salary mCr", 3, startNr2.ToString(), 4)))
                        If currentValue < highestValue Then
                            pdlSalary = CInt((highestValue - currentValue) / highestValue * 10000)
                            If pdlSalary > 3000 Then
                                pdlSalary = 3000
                            End If
                        End If
                        text = "Private Salary PDL part is " & pdlSalary.ToString() & ". Because at Round " & highestID.ToString() & " it was " & highestValue.ToString() & " and now it is " & currentValue.ToString() & "."
                        game.Data.StringListObj(r_SE_d_getNine).AddRowWithData(regId.ToString(), "44", text, "0", "0")
                    Else
                        text = "Private Salary PDL part is 0."
                        game.Data.StringListObj(r_SE_d_getNine).AddRowWithData(regId.ToString(), "44", text, "0", "0")
                    End If
                Else
                    text = "Private Salary PDL part is 0."
                    game.Data.StringListObj(r_SE_d_getNine).AddRowWithData(regId.ToString(), "44", text, "0", "0")
                End If

                ' The raw PDL is the plain average of the three parts, so it lies between 0 and
                ' 3000. Example: parts 600, 300 and 625 give 1525/3 = 508.33, which rounds to 508.
                uprisingPDL = CInt((pdlSalary + pdlPopulation + pdlCivilisation) / 3)
                text = "(" & pdlSalary.ToString() & " + " & pdlPopulation.ToString() & " + " & pdlCivilisation.ToString() & ") / 3 = " & uprisingPDL.ToString()
                game.Data.StringListObj(r_SE_d_getNine).AddRowWithData(regId.ToString(), "44", text, "0", "0")
                text = "Raw and umodified PDL is " & uprisingPDL.ToString() & "."
                game.Data.StringListObj(r_SE_d_getNine).AddRowWithData(regId.ToString(), "44", text, "0", "0")
                ' Virtus above 500 scales PDL by (1000 - virtus)/500, which falls linearly to zero
                ' at virtus 1000. Example: virtus 600 multiplies by 0.8, so 508 becomes 406.
                If virtus > 500 Then
                    uprisingPDL = CInt(uprisingPDL * (1000 - virtus) / 500)
                    text = "PDL modified for Virtus is: " & uprisingPDL.ToString() & "."
                    game.Data.StringListObj(r_SE_d_getNine).AddRowWithData(regId.ToString(), "44", text, "0", "0")
                End If
                ' Below round 20 both early-game reductions stack. Example at round 10 with PDL
                ' 1000: the first step gives 500, and the second gives 250 + CInt(62.5) = 312,
                ' since CInt rounds halves to the even number. From round 40 on, neither applies.
                If game.Data.Round < 20 Then
                    uprisingPDL = CInt(uprisingPDL * game.Data.Round / 20)
                    text = "PDL modified for very early game (round<20) is: " & uprisingPDL.ToString() & "."
                    game.Data.StringListObj(r_SE_d_getNine).AddRowWithData(regId.ToString(), "44", text, "0", "0")
                End If
                If game.Data.Round < 40 Then
                    uprisingPDL = CInt(uprisingPDL * 0.5) + CInt(uprisingPDL * 0.5 * game.Data.Round / 40)
                    text = "PDL modified for early game (round<40) is: " & uprisingPDL.ToString() & "."
                    game.Data.StringListObj(r_SE_d_getNine).AddRowWithData(regId.ToString(), "44", text, "0", "0")
                End If
                ' Above virtus 700 a second reduction applies on top of the one above: division by
                ' 1 + (virtus - 700)/150. Example: virtus 850 divides by 2, after the first step
                ' has already multiplied by 0.3.
                If virtus > 700 Then
                    virtusFactor = 1 + (virtus - 700) / 150
                    uprisingPDL = CInt(uprisingPDL / virtusFactor)
                    text = "PDL modified for high Virtus above 70 is: " & uprisingPDL.ToString() & "."
                    game.Data.StringListObj(r_SE_d_getNine).AddRowWithData(regId.ToString(), "44", text, "0", "0")
                End If
                ' Shady points raise PDL in proportion, each point adding one thirtieth. Example:
                ' shadyAverage 15 turns 400 into 400 + 200 = 600.
                If shadyAverage > 0 Then
                    uprisingPDL += CInt(uprisingPDL * shadyAverage / 30)
                    text = "PDL modified for Shady Points is: " & uprisingPDL.ToString() & "."
                    game.Data.StringListObj(r_SE_d_getNine).AddRowWithData(regId.ToString(), "44", text, "0", "0")
                End If
                ' Within 20 rounds of a system change, PDL is scaled by the rounds elapsed out of
                ' 20 and capped at 800. Example: 5 rounds after a change, 1200 becomes 300; 19
                ' rounds after, 1200 becomes 1140 and is then capped to 800. The same condition
                ' later stops the function before any uprising roll.
                If lastSystemChange > 0 And lastSystemChange > game.Data.Round - 20 Then
                    roundsSinceChange = game.Data.Round - lastSystemChange
                    uprisingPDL = CInt(uprisingPDL * roundsSinceChange / 20)
                    If uprisingPDL > 800 Then
                        uprisingPDL = 800
                    End If
                    text = "Due to recent Political System Change BDL is limited and maximized to: " & uprisingPDL.ToString() & "."
                    game.Data.StringListObj(r_SE_d_getNine).AddRowWithData(regId.ToString(), "44", text, "0", "0")
                End If
                ' The old PDL is logged before the divergence limit, so the log shows both the
                ' computed and the stored value.
                text = "Old PDL is " & oldPDL.ToString() & "."
                game.Data.StringListObj(r_SE_d_getNine).AddRowWithData(regId.ToString(), "44", text, "0", "0")
                ' Per call, the new PDL may rise by at most the larger of 100 or 10%, and fall by
                ' at most the larger of 200 or 20%. Examples: old 1000 and new 1500 give 1100; old
                ' 2000 and new 3000 give 2200; old 1000 and new 500 give 800; old 500 and new 0
                ' give 400. The result is then kept at 0 or above.
                If uprisingPDL > oldPDL Then
                    uprisingPDL = Math.Min(Math.Max(oldPDL + 100, CInt(oldPDL * 1.1)), uprisingPDL)
                ElseIf uprisingPDL < oldPDL Then
                    uprisingPDL = Math.Max(Math.Max(oldPDL - 200, CInt(oldPDL * 0.8)), uprisingPDL)
                End If
                If uprisingPDL < 0 Then
                    uprisingPDL = 0
                End If
                text = "PDL modified for limited divergence with Old PDL is " & uprisingPDL.ToString() & "."
                game.Data.StringListObj(r_SE_d_getNine).AddRowWithData(regId.ToString(), "44", text, "0", "0")
                text = "Final PDL is " & uprisingPDL.ToString() & "."
                game.Data.StringListObj(r_SE_d_getNine).AddRowWithData(regId.ToString(), "44", text, "0", "0")
                ' The PDL is stored before the quitAfterPDL exit. A PDL-only call therefore still
                ' updates the value that the next call uses as oldPDL.
                game.Data.StringListObj(r_SE_Scripts).SetData2(0, regId, 1, "uprisingPDL", 2, uprisingPDL, True)
                If quitAfterPDL Then
                    Exit Function
                End If

                ' aiUprisingSetting is read from row 42 of the rules list. It matters only when
                ' the turn regime is AI, where it sets the odds of forcing a leader's published
                ' PCS to 100.
                aiUprisingSetting = CInt(Val(game.Data.StringListObj(r_Politics_Rules).GetData(0, 42, 2)))
                uprisingPCS = CInt(Val(game.Data.StringListObj(r_SE_Scripts).GetData2(0, regId, 1, "uprisingPCS", 2)))
                uprisingPCS = 0
                pcsSum = 0
                pcsWeightSum = 0
                ' Leader PCS is scored only while the regime has a matched autocracy or
                ' meritocracy system. The ruling profile name picked here is what each leader's
                ' own profiles are compared against.
                If autocracyActive Or meritocracyActive Then
                    If autocracyActive Then
                        rulingProfile = "autocracy"
                    End If
                    If meritocracyActive Then
                        rulingProfile = "meritocracy"
                    End If
                    ' Walks every leader row and scores those whose column 5 equals regId.
                    ' leaderDiscontent is 100 minus column 49, so a column 49 value of 40 gives
                    ' 60.
                    For n2 = 0 To game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Length
                        leaderID = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 0)))
                        leaderName = game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 3)
                        leaderName2 = game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 4)
                        leaderRegime = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 5)))
                        leaderJob = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 6)))
                        leaderDiscontent = 100 - CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 49)))
                        leaderData47 = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 47)))
                        If leaderRegime = regId Then
                            leaderPCS = 0
                            ' uprisingHint is a per-leader value in the culture shady list. Only
                            ' values up to 4 count toward the bonus below, and a negative value
                            ' lowers the score.
                            uprisingHint = CInt(Val(game.Data.StringListObj(r_culture_i_Shady).GetData2(0, leaderID, 1, "uprisingHint", 2)))
                            rulingProfilePts = 0
                            democracyPts = 0
                            ' For each of the leader's profiles above level 3, adds how far it is
                            ' above 3: ruling-profile levels go into rulingProfilePts and
                            ' democracy levels into democracyPts. Example: democracy at level 5
                            ' adds 2.
                            For n3 = game.Data.StringListObj(r_SE_LeaderProfiles).Length To 0 Step -1
                                profileLeaderID = CInt(Val(game.Data.StringListObj(r_SE_LeaderProfiles).Data(n3, 0)))
                                If profileLeaderID = leaderID Then
                                    profileName = game.Data.StringListObj(r_SE_LeaderProfiles).Data(n3, 1)
                                    profileLevel = CInt(Val(game.Data.StringListObj(r_SE_LeaderProfiles).Data(n3, 2)))
                                    If profileName.ToLower() = rulingProfile And profileLevel > 3 Then
                                        rulingProfilePts += profileLevel - 3
                                    End If
                                    If profileName.ToLower() = "democracy" And profileLevel > 3 Then
                                        democracyPts += profileLevel - 3
                                    End If
                                End If
                            Next
                            ' A leader holding the ruling profile above level 3 starts at 0 and
                            ' skips the hint bonus. Otherwise the base is 25 plus half of
                            ' leaderDiscontent, or 75 plus 25 per democracy point plus half of
                            ' leaderDiscontent; the hint then adds 25 per point up to 4. Example:
                            ' discontent 60, democracyPts 2 and hint 2 give 75 + 50 + 30 + 50 =
                            ' 205.
                            If rulingProfilePts <= 0 Then
                                If democracyPts <= 0 Then
                                    leaderPCS = 25 + CInt(leaderDiscontent / 2)
                                Else
                                    leaderPCS = 75 + democracyPts * 25 + CInt(leaderDiscontent / 2)
                                End If
                                leaderPCS += Math.Min(4, uprisingHint) * 25
                            Else
                                leaderPCS = 0
                            End If
                            ' ssRank is adjusted by the leader's column 42 value. At most 10 adds
                            ' 20 and then multiplies by 1.4; at most 33 adds 5 and multiplies by
                            ' 1.2; 90 or more multiplies by 0.6; 66 or more by 0.8; values from 34
                            ' to 65 leave it unchanged. The 90 test has to come before the 66 test
                            ' for the 0.6 factor to be reachable.
                            leaderRankValue = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 42)))
                            ssRank = CInt(Val(game.Data.StringListObj(r_culture_i_Shady).GetData2(0, leaderID, 1, "ssRank", 2)))
                            If leaderRankValue <= 10 Then
                                ssRank += 20
                                ssRank = CInt(ssRank * 1.4)
                            ElseIf leaderRankValue <= 33 Then
                                ssRank += 5
                                ssRank = CInt(ssRank * 1.2)
                            ElseIf leaderRankValue >= 90 Then
                                ssRank = CInt(ssRank * 0.6)
                            ElseIf leaderRankValue >= 66 Then
                                ssRank = CInt(ssRank * 0.8)
                            End If
                            ' An adjusted ssRank from 1 to 33 raises PCS twice: first by 10 plus
                            ' the gap to 33, then by the running total times gap/33. Example:
                            ' ssRank 13 turns 100 into 130, then adds 130*20/33 = 78.8, rounded to
                            ' 79, for 209. Ranks of 0 or below, or above 33, add nothing.
                            If ssRank <= 33 And ssRank > 0 Then
                                leaderPCS += 10 + (33 - ssRank)
                                leaderPCS += CInt(leaderPCS * (33 - ssRank) / 33)
                            End If
                            ' Under an active feudal level, a leader in a faction (column 13 above
                            ' 0) has PCS wiped to 0 and gets no feudal bonus. A leader in no
                            ' faction gains 10 and, with ssRank from 1 to 39, a further (40 -
                            ' ssRank)/40 of the total.
                            factionID = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 13)))
                            feudalLevel = CInt(Val(game.Data.StringListObj(r_SE_Scripts).GetData2(0, regId, 1, "feudalLevel", 2)))
                            factionOverrules = False
                            If factionID > 0 Then
                                factionData16 = CInt(Val(game.Data.StringListObj(r_SE_d).GetData(0, factionID, 16)))
                                If feudalLevel > 0 Then
                                    leaderPCS = 0
                                    factionOverrules = True
                                End If
                            End If
                            If feudalLevel > 0 And Not factionOverrules Then
                                leaderPCS += 10
                                If ssRank > 0 And ssRank < 40 Then
                                    leaderPCS += CInt(leaderPCS * (40 - ssRank) / 40)
                                End If
                            End If
                            ' At an oligarchy score of 3 or more, a leader with a row for id
                            ' 100902 in the historical definitions loses 20 and is then quartered,
                            ' floored at 0; for example, 100 becomes 20. Any other leader gains
                            ' (100 - virtus/10) * 2, for example 120 at virtus 400.
                            oligarchyScore = CInt(Val(game.Data.StringListObj(r_SE_Scripts).GetData2(0, regId, 1, "oligarchyScore", 2)))
                            oligarchyTraitRow = CInt(Val(game.Data.StringListObj(r_SE_d_HistoricalUnitDefinitions).FindRow2(0, leaderID, 1, 100902)))
                            If oligarchyScore >= 3 Then
                                If oligarchyTraitRow > -1 Then
                                    leaderPCS -= 20
                                    leaderPCS = CInt(leaderPCS / 4)
                                    If leaderPCS < 0 Then
                                        leaderPCS = 0
                                    End If
                                Else
                                    leaderPCS += CInt((100 - virtus / 10) * 2)
                                End If
                            End If
                            ' Outside debug mode, each leader's PCS gets the same two stacked
                            ' early-game reductions used for PDL.
                            If Not debugMode Then
                                If game.Data.Round < 20 Then
                                    leaderPCS = CInt(leaderPCS * game.Data.Round / 20)
                                End If
                                If game.Data.Round < 40 Then
                                    leaderPCS = CInt(leaderPCS * 0.5) + CInt(leaderPCS * 0.5 * game.Data.Round / 40)
                                End If
                            End If
                            ' For an AI turn regime with a positive aiUprisingSetting, the
                            ' published value may be forced to 100: with a 40% chance at settings
                            ' up to 10, 60% up to 20, and 80% above. storedPCS keeps the computed
                            ' value, so the local scoring below continues from it rather than from
                            ' the forced 100.
                            storedPCS = leaderPCS
                            If game.Data.RegimeObj(game.Data.Turn).AI AndAlso aiUprisingSetting > 0 Then
                                If aiUprisingSetting <= 10 Then
                                    If DrawMod.RandyNumber.Next(0, 100) < 40 Then
                                        leaderPCS = 100
                                    End If
                                ElseIf aiUprisingSetting <= 20 Then
                                    If DrawMod.RandyNumber.Next(0, 100) < 60 Then
                                        leaderPCS = 100
                                    End If
                                ElseIf DrawMod.RandyNumber.Next(0, 100) < 80 Then
                                    leaderPCS = 100
                                End If
                            End If
                            ' This per-leader uprisingPCS is what the unit stage and the leader
                            ' and faction steps after a revolution read back. It is therefore
                            ' taken before the seeded roll, trait, faction and shady adjustments
                            ' below, none of which are stored.
                            game.Data.StringListObj(r_culture_i_Shady).SetData2(0, leaderID, 1, "uprisingPCS", 2, leaderPCS.ToString(), True)
                            leaderPCS = storedPCS
                            ' Seeding with regId * 9500 + leaderID makes the keep-or-zero roll
                            ' come out the same on every call for a given regime and leader. For
                            ' jobs 3 and 4 the roll is 1 to 75, so a PCS of 75 or more always
                            ' survives; for other jobs it is 1 to 100. A roll above PCS sets it to
                            ' 0.
                            seededRandom = New Random(regId * 9500 + leaderID)
                            If leaderJob = 3 Or leaderJob = 4 Then
                                If seededRandom.Next(1, 76) > leaderPCS Then
                                    leaderPCS = 0
                                End If
                            ElseIf seededRandom.Next(1, 101) > leaderPCS Then
                                leaderPCS = 0
                            End If
                            ' A leader with a row for id 100959, or in a faction whose column 17
                            ' is above 0, contributes nothing. Surviving values are then raised by
                            ' shadyAverage/30, as PDL was.
                            blockTraitRow = CInt(Val(game.Data.StringListObj(r_SE_d_HistoricalUnitDefinitions).FindRow2(0, leaderID, 1, 100959)))
                            If blockTraitRow > -1 Then
                                leaderPCS = 0
                            End If
                            If factionID > 0 Then
                                factionData17 = CInt(Val(game.Data.StringListObj(r_SE_d).GetData(0, factionID, 17)))
                                If factionData17 > 0 Then
                                    leaderPCS = 0
                                End If
                            End If
                            If shadyAverage > 0 Then
                                leaderPCS += CInt(leaderPCS * shadyAverage / 30)
                            End If
                            ' Only job 10 leaders with a positive score count toward the regime
                            ' PCS, each weighted by 40 plus its ranking from
                            ' Helper_GetCharacterSeniorityRanking. Leaders of other jobs, or with
                            ' a score of 0, add neither value nor weight.
                            seniorPCS = 0
                            seniorWeight = 0
                            If leaderJob = 10 AndAlso leaderPCS > 0 Then
                                seniorPCS = leaderPCS
                                seniorWeight = 40 + game.EventRelatedObj.Helper_GetCharacterSeniorityRanking(regId, leaderID, 0)
                            End If
                            pcsSum += seniorPCS * seniorWeight
                            pcsWeightSum += seniorWeight
                            ' A scoring leader may shift profile only when two random tests pass:
                            ' leaderDiscontent above a roll of 0 to 100, and PDL above a roll of
                            ' 500 to 1999. A PDL of 500 or less never passes the second test, and
                            ' 2000 or more always does.
                            If leaderPCS > 0 AndAlso leaderDiscontent > DrawMod.RandyNumber.Next(0, 101) AndAlso uprisingPDL > DrawMod.RandyNumber.Next(500, 2000) Then
                                profileChanged = False
                                ' The first choice is to weaken the ruling profile: a level 4
                                ' entry is removed, and a higher one drops one level. Scanning
                                ' from the last row down keeps the indexes of rows not yet visited
                                ' valid after RemoveRow.
                                For n3 = game.Data.StringListObj(r_SE_LeaderProfiles).Length To 0 Step -1
                                    profileLeaderID = CInt(Val(game.Data.StringListObj(r_SE_LeaderProfiles).Data(n3, 0)))
                                    If profileLeaderID = leaderID Then
                                        profileName = game.Data.StringListObj(r_SE_LeaderProfiles).Data(n3, 1)
                                        profileLevel = CInt(Val(game.Data.StringListObj(r_SE_LeaderProfiles).Data(n3, 2)))
                                        If profileName.ToLower() = rulingProfile AndAlso profileLevel >= 4 Then
                                            If profileLevel = 4 Then
                                                profileChanged = True
                                                game.Data.StringListObj(r_SE_LeaderProfiles).RemoveRow(n3)
                                                game.EventRelatedObj.AddLeaderLog(leaderID, "Profile '" & profileName & "' lost due to high PDL.")
                                            Else
                                                profileChanged = True
                                                profileLevel -= 1
                                                game.Data.StringListObj(r_SE_LeaderProfiles).Data(n3, 2) = profileLevel.ToString()
                                                game.EventRelatedObj.AddLeaderLog(leaderID, "Profile '" & profileName & "' diminished due to high PDL.")
                                            End If
                                        End If
                                    End If
                                Next
                                ' If no ruling profile was weakened, an existing democracy profile
                                ' at level 1 to 5 goes up by one. If that also changed nothing,
                                ' SetData2 writes democracy at level 4 for the leader. Each path
                                ' adds a line to the leader's log.
                                If Not profileChanged Then
                                    For n3 = game.Data.StringListObj(r_SE_LeaderProfiles).Length To 0 Step -1
                                        profileLeaderID = CInt(Val(game.Data.StringListObj(r_SE_LeaderProfiles).Data(n3, 0)))
                                        If profileLeaderID = leaderID Then
                                            profileName = game.Data.StringListObj(r_SE_LeaderProfiles).Data(n3, 1)
                                            profileLevel = CInt(Val(game.Data.StringListObj(r_SE_LeaderProfiles).Data(n3, 2)))
                                            If profileName.ToLower() = "democracy" AndAlso profileLevel > 0 AndAlso profileLevel < 6 Then
                                                profileChanged = True
                                                profileLevel += 1
                                                game.Data.StringListObj(r_SE_LeaderProfiles).Data(n3, 2) = profileLevel.ToString()
                                                game.EventRelatedObj.AddLeaderLog(leaderID, "Profile 'democracy' increased due to high PDL.")
                                            End If
                                        End If
                                    Next
                                End If
                                If Not profileChanged Then
                                    profileChanged = True
                                    game.Data.StringListObj(r_SE_LeaderProfiles).SetData2(0, leaderID, 1, "democracy", 2, 4, True)
                                    game.EventRelatedObj.AddLeaderLog(leaderID, "Profile 'democracy' increased due to high PDL.")
                                End If
                            End If
                        End If
                    Next
                Else
                    ' Without autocracy or meritocracy, every leader of the regime gets a stored
                    ' uprisingPCS of 0, so every later step that reads it sees 0.
                    For n2 = 0 To game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Length
                        leaderID = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 0)))
                        leaderName = game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 3)
                        leaderName2 = game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 4)
                        leaderRegime = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 5)))
                        leaderJob = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 6)))
                        leaderDiscontent = 100 - CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 49)))
                        leaderData47 = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 47)))
                        If leaderRegime = regId Then
                            game.Data.StringListObj(r_culture_i_Shady).SetData2(0, leaderID, 1, "uprisingPCS", 2, (0).ToString(), True)
                        End If
                    Next
                End If
                ' The regime PCS is the weighted mean of the counted job 10 leaders, and Math.Max
                ' keeps the divisor at 1 or more when none counted. Example: PCS 80 at weight 50
                ' and PCS 40 at weight 60 give (4000 + 2400)/110 = 58.2, rounded to 58.
                pcsSum = CInt(pcsSum / Math.Max(1, pcsWeightSum))
                uprisingPCS = pcsSum
                If Not meritocracyActive And Not autocracyActive Then
                    uprisingPCS = 0
                End If
                ' Both values are stored before the recent-change exit, so they stay current even
                ' when no roll can happen.
                game.Data.StringListObj(r_SE_Scripts).SetData2(0, regId, 1, "uprisingPDL", 2, uprisingPDL, True)
                game.Data.StringListObj(r_SE_Scripts).SetData2(0, regId, 1, "uprisingPCS", 2, uprisingPCS, True)
                ' Within 20 rounds of a system change, the function stops here with False. A
                ' recent change therefore blocks the roll while PDL and PCS are still refreshed.
                If lastSystemChange > 0 And lastSystemChange > game.Data.Round - 20 Then
                    Exit Function
                End If

                uprisingStarts = False
                uprisingChance = 0
                ' An AI turn regime adds 1000 to PDL and 24 to PCS for the roll only; the values
                ' stored above are unaffected.
                If game.Data.RegimeObj(game.Data.Turn).AI Then
                    uprisingPDL += 1000
                    uprisingPCS += 24
                End If
                ' The uprising needs a PDL of at least 1000 and a PCS above a threshold that falls
                ' by one per 100 PDL over 1000: 20 at 1000, 15 at 1500, 0 at 3000. The chance is
                ' (5 + PCS/10) scaled by PDL/1000. Example: PCS 40 and PDL 1500 give 9 * 1.5 =
                ' 13.5, which rounds to 14. The stored chance is capped at 100, but the roll
                ' compares the uncapped value against 0 to 99.
                If uprisingPDL >= 1000 And uprisingPCS >= 20 - (uprisingPDL - 1000) / 100 Then
                    tempInt1 = 5 + CInt(uprisingPCS / 10)
                    tempInt1 = CInt(tempInt1 * uprisingPDL / 1000)
                    uprisingChance = Math.Min(100, tempInt1)
                    If tempInt1 >= DrawMod.RandyNumber.Next(0, 100) Then
                        uprisingStarts = True
                    End If
                End If
                ' The chance is stored before the debug and forceCoup overrides, so it reflects
                ' only the computed odds.
                game.Data.StringListObj(r_SE_Scripts).SetData2(0, regId, 1, "uprisingChance", 2, uprisingChance, True)
                ' Debug mode and forceCoup both start the uprising regardless of the thresholds.
                ' Without either, a failed roll ends the function with False.
                If debugMode Then
                    uprisingStarts = True
                End If
                If forceCoup Then
                    uprisingStarts = True
                End If
                If Not uprisingStarts Then
                    Exit Function
                End If

                ' The capital location comes from column 12 of the regime's culture row, and its
                ' zone is looked up in the zone list by that location id. If the location index is
                ' not found, nothing is resolved and the function returns False.
                unitList = New SimpleList
                capitalLocationID = CInt(Val(game.Data.StringListObj(r_SE_d_Culture).GetData(0, regId, 12)))
                capitalZoneID = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_Minutes).GetData(6, capitalLocationID, 0)))
                capitalLocNr = game.HandyFunctionsObj.GetLocationByID(capitalLocationID)
                If capitalLocNr >= 0 Then
                    capitalX = game.Data.LocObj(capitalLocNr).X
                    capitalY = game.Data.LocObj(capitalLocNr).Y
                    zoneLibVar = game.Data.FindLibVar("Zones", libNameData)
                    ' Builds one SimpleList entry per unit. Id is the unit index, Weight its PCS,
                    ' Data1 and Data2 its X and Y, Data3 its absolute power points, Data4 its hex
                    ' zone and Data5 its historical id. Every later step depends on this layout.
                    For n = 0 To game.Data.UnitCounter
                        ' Units are filtered by game.Data.Turn with PreDef -1 and a historical
                        ' entry. A non-HQ unit takes its HQ's index, and a unit whose HQ is -1 is
                        ' not listed, so it takes no part in any zone fight.
                        If game.Data.UnitObj(n).Regime = game.Data.Turn And game.Data.UnitObj(n).PreDef = -1 And game.Data.UnitObj(n).Historical > -1 Then
                            If game.Data.UnitObj(n).IsHQ Then
                                hqNr = n
                            Else
                                hqNr = game.Data.UnitObj(n).HQ
                            End If
                            If hqNr > -1 Then
                                hisNr = game.Data.UnitObj(hqNr).Historical
                                tempInt2 = 4
                                If game.Data.HistoricalUnitObj(hisNr).Type = 5 Then
                                    tempInt2 = 3
                                End If
                                ' CheckHardcoded_JobLeader is asked with 4, or with 3 when the
                                ' HQ's historical type is 5. The unit inherits that leader's
                                ' published uprisingPCS, or 0 when no leader is found.
                                tempInt1 = game.EventRelatedObj.CheckHardcoded_JobLeader(tempInt2, game.Data.HistoricalUnitObj(hisNr).ID, regId)
                                If tempInt1 > -1 Then
                                    unitPCS = CInt(Val(game.Data.StringListObj(r_culture_i_Shady).GetData2(0, tempInt1, 1, "uprisingPCS", 2)))
                                Else
                                    unitPCS = 0
                                End If
                                tempInt3 = game.HandyFunctionsObj.GetPowerPtsAbsolute(n, False, True)
                                tempInt4 = game.Data.MapObj(0).HexObj(game.Data.UnitObj(n).X, game.Data.UnitObj(n).Y).GetHexLibVarValue(zoneLibVar)
                                unitList.Add(n, unitPCS, game.Data.UnitObj(n).X, game.Data.UnitObj(n).Y, tempInt3, tempInt4, game.Data.HistoricalUnitObj(game.Data.UnitObj(n).Historical).ID, True, False)
                            End If
                        End If
                    Next

                    successfulZoneCount = 0
                    failedZoneCount = 0
                    totalCasualtiesCivilian2 = 0
                    totalCasualtiesSoldier2 = 0
                    totalCasualtiesCivilian = 0
                    totalCasualtiesSoldier = 0
                    totalSuccessRatio = 0
                    totalFightPts = 0
                    zoneResults = New SimpleList
                    disbandedUnitNames = ""
                    text3 = ""
                    text4 = ""
                    text5 = ""
                    text6 = ""
                    text7 = ""
                    rebelZonesGained = New SimpleStringList
                    loyalistZonesGained = New SimpleStringList
                    loyalistZoneLosses = New SimpleStringList
                    reportZoneLosses = New SimpleStringList
                    rebelUnitsDisbanded = New SimpleStringList
                    loyalistUnitsReceivingDisbanded = New SimpleStringList
                    ' For each zone of regId, the first unit found inside it triggers one pass
                    ' over all units in that zone, and Exit For then stops later units from adding
                    ' the zone's strength again. A unit with positive PCS adds power*PCS/100 to
                    ' the rebel side and, below PCS 50, also a quarter of its power to the loyal
                    ' side. A unit with PCS 0 or less adds its full power to the loyal side.
                    ' Example: power 40 at PCS 30 adds 12 rebel and 10 loyal.
                    For n3 = 0 To game.Data.StringListObj(r_SE_Agenda_misc_Scripts_Minutes).Length
                        If CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_Minutes).Data(n3, 8))) = regId Then
                            zoneID = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_Minutes).Data(n3, 0)))
                            tempInt1 = 0
                            tempInt2 = 0
                            For n = 0 To unitList.Counter
                                hexX = unitList.Data1(n)
                                hexY = unitList.Data2(n)
                                tempInt3 = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(zoneLibVar)
                                If tempInt3 = zoneID Then
                                    For n2 = 0 To unitList.Counter
                                        hexX2 = unitList.Data1(n2)
                                        hexY2 = unitList.Data2(n2)
                                        tempInt4 = game.Data.MapObj(0).HexObj(hexX2, hexY2).GetHexLibVarValue(zoneLibVar)
                                        If tempInt3 = tempInt4 Then
                                            unitPCS = unitList.Weight(n2)
                                            If unitPCS > 0 Then
                                                tempInt1 += CInt(unitList.Data3(n2) * unitPCS / 100)
                                                If unitPCS < 50 Then
                                                    tempInt2 += CInt(unitList.Data3(n2) * 25 / 100)
                                                End If
                                            Else
                                                tempInt2 += unitList.Data3(n2)
                                            End If
                                        End If
                                    Next
                                    Exit For
                                End If
                            Next
                            unitPCS = 0
                            If tempInt1 >= tempInt2 Or tempInt2 < 1 Then
                                unitPCS = 1
                            Else
                                unitPCS = 0
                            End If
                            ' The shared helper outputs are reset before each zone, so a zone with
                            ' no loyal troops reports no casualties and counts as a rebel win.
                            ' fightRatio is loyal strength over total strength, or 1 when both are
                            ' 0, and totalSuccessRatio accumulates it weighted by each zone's
                            ' total.
                            game.EventRelatedObj.localTempText = ""
                            fightRatio = 1
                            If tempInt1 > 0 Or tempInt2 > 0 Then
                                fightRatio = tempInt2 / (tempInt1 + tempInt2)
                            End If
                            totalSuccessRatio += fightRatio * (tempInt1 + tempInt2)
                            totalFightPts += tempInt1 + tempInt2
                            game.EventRelatedObj.localTempVariableInt2 = 0
                            game.EventRelatedObj.localTempVariableInt1 = 0
                            game.EventRelatedObj.localTempVariableBoolean1 = False
                            ' Only zones with loyal strength fight through
                            ' Helper_UnitFightsVariable. The code then reads
                            ' localTempVariableBoolean1 as the loyalist-win flag, and
                            ' localTempVariableInt2 and localTempVariableInt1 as civilian and
                            ' soldier losses. Strengths and losses are shown in hundreds by
                            ' appending "00" to the numbers.
                            If tempInt2 > 0 Then
                                game.EventRelatedObj.Helper_UnitFightsVariable(802, zoneID, 0, 0, -1, fightRatio)
                                text = game.Data.StringListObj(r_SE_Agenda_misc_Scripts_Minutes).GetData(0, zoneID, 7) & " had " & tempInt1.ToString() & "00 strength pts of civilians VS " & tempInt2.ToString() & "00 loyalist troops."
                                lossesText = game.Data.StringListObj(r_SE_Agenda_misc_Scripts_Minutes).GetData(0, zoneID, 7) & " had " & game.EventRelatedObj.localTempVariableInt2.ToString() & "00 civilian casualties and " & game.EventRelatedObj.localTempVariableInt1.ToString() & "00 soldiers KIA."
                            Else
                                game.EventRelatedObj.localTempVariableBoolean1 = False
                                text = game.Data.StringListObj(r_SE_Agenda_misc_Scripts_Minutes).GetData(0, zoneID, 7) & " had " & tempInt1.ToString() & "00 strength pts of civilians and zero loyalist troops."
                                lossesText = "No losses"
                            End If
                            ' zoneResults records each zone with Weight 1 for a rebel win and 0
                            ' for a loyal win, plus rebel and loyal strength in Data1 and Data2.
                            ' The summary and losses lines go to the matching report list, two
                            ' lines per zone.
                            If Not game.EventRelatedObj.localTempVariableBoolean1 Then
                                successfulZoneCount += 1
                                zoneResults.Add(zoneID, 1, tempInt1, tempInt2, 0, 0, 0, True, False)
                                rebelZonesGained.Add(text, 1, 0, 0, 0, 0, 0, False, False)
                                rebelZonesGained.Add(lossesText, 1, 0, 0, 0, 0, 0, False, False)
                            Else
                                failedZoneCount += 1
                                zoneResults.Add(zoneID, 0, tempInt1, tempInt2, 0, 0, 0, True, False)
                                loyalistZonesGained.Add(text, 1, 0, 0, 0, 0, 0, False, False)
                                loyalistZonesGained.Add(lossesText, 1, 0, 0, 0, 0, 0, False, False)
                            End If
                            totalCasualtiesCivilian += game.EventRelatedObj.localTempVariableInt2
                            totalCasualtiesSoldier += game.EventRelatedObj.localTempVariableInt1
                        End If
                    Next
                    ' totalSuccessRatio becomes the strength-weighted average loyal share across
                    ' zones, or 1 when no zone had any strength.
                    If totalFightPts > 0 Then
                        totalSuccessRatio = totalSuccessRatio / totalFightPts
                    Else
                        totalSuccessRatio = 1
                    End If
                    ' Only the capital zone's result decides the outcome. A capital zone with no
                    ' entry counts the same as a loyal win and leads to the failure report.
                    tempInt1 = zoneResults.FindNr(capitalZoneID, -1, -1, -1, -1, -1)
                    capitalRebelWin = False
                    If tempInt1 > -1 Then
                        If zoneResults.Weight(tempInt1) = 0 Then
                            capitalRebelWin = False
                        Else
                            capitalRebelWin = True
                        End If
                    Else
                        capitalRebelWin = False
                    End If
                    If Not capitalRebelWin Then
                        ' The cinematic round is one more than a tenth of the highest value in the
                        ' list named by rule variable 971, rounded by CInt and never below 1.
                        ' Example: a highest value of 25 gives 2.5, which rounds to even 2, so
                        ' round 3; a highest value of 35 gives 3.5, which rounds to 4, so round 5.
                        failCinematicList = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
                        failCinematicRound = game.Data.StringListObj(failCinematicList).GetHighestValue(0, False)
                        failCinematicRound = CInt(failCinematicRound / 10)
                        If failCinematicRound < 0 Then
                            failCinematicRound = 0
                        End If
                        failCinematicRound += 1
                        If failCinematicRound < 1 Then
                            failCinematicRound = 1
                        End If
                        ' The cinematic gets a short summary, while the detailed report lists
                        ' every zone line. Each zone added two lines, so Counter above 0 holds
                        ' whenever at least one zone was recorded for that side.
                        text = "Failed Popular Uprising. It succeeded in " & successfulZoneCount.ToString() & " Zones and failed in " & failedZoneCount.ToString() & " Zones… after it became clear the Capital Zone stayed loyal the Uprising faltered. "
                        text = text & totalCasualtiesCivilian.ToString() & "00 revolutionairies perished, " & totalCasualtiesSoldier.ToString() & "00 soldier were KIA."
                        game.EventRelatedObj.Helper_AddCinematic(failCinematicRound, "Popular Uprising", text, "", "shadow/complex1/uprisingFailed.jpg", 3, -1, Nothing, -1, -1, "", "")
                        text = "Failed Popular Uprising. It succeeded in " & successfulZoneCount.ToString() & " Zones and failed in " & failedZoneCount.ToString() & " Zones… after it became clear the Capital Zone stayed loyal the Uprising faltered. "
                        text &= vbCrLf
                        If rebelZonesGained.Counter > 0 Then
                            text &= vbCrLf
                            text &= "Revolutionary ZONE victories:".ToUpper()
                            For n = 0 To rebelZonesGained.Counter
                                text = text & "• " & rebelZonesGained.Id(n) & vbCrLf
                            Next
                            text &= vbCrLf
                        End If
                        If loyalistZonesGained.Counter > 0 Then
                            text &= vbCrLf
                            text &= "Loyalist ZONE victories:".ToUpper()
                            For n = 0 To loyalistZonesGained.Counter
                                text = text & "• " & loyalistZonesGained.Id(n) & vbCrLf
                            Next
                            text &= vbCrLf
                        End If
                        text &= vbCrLf
                        text = text & "A total of " & totalCasualtiesCivilian.ToString() & "00 revolutionairy civilians perished during the uprising and " & totalCasualtiesSoldier.ToString() & "00 soldier were KIA."
                        ' After the failure report is filed, the function falls through and
                        ' returns False; map, units, leaders and factions stay as they were.
                        game.EventRelatedObj.Helper_AddDetailedReport(DetailType.RegimeRevolutionWithoutCinematic, regId, text, -1)
                    Else
                        ' The zone list handle is fetched again before the revolution steps, which
                        ' read zone names and locations through it.
                        r_SE_Agenda_misc_Scripts_Minutes = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(libNameData, 123, 0, 0))
                        ' Picks the pro-rebel units that disband. Marking is done by setting the
                        ' list Id to -999, and removal happens in a later loop, so HQ rescue can
                        ' still undo a mark.
                        For n = 0 To unitList.Counter
                            ' The list Id is overwritten with the -999 mark and later with a unit
                            ' index, so from here on Data5, the historical id, is the key for
                            ' finding each unit.
                            unitNr = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(unitList.Data5(n)))
                            If unitNr > -1 Then
                                tempInt4 = unitList.Data4(n)
                                tempInt2 = zoneResults.FindNr(tempInt4, -1, -1, -1, -1, -1)
                                hexX = unitList.Data1(n)
                                hexY = unitList.Data2(n)
                                tempInt3 = unitList.Data3(n)
                                If tempInt2 > -1 Then
                                    disbandUnit = False
                                    mixedHex = False
                                    ' Each unit on the same hex is matched to the list by
                                    ' historical id. The hex counts as mixed when it holds a
                                    ' listed unit on the other side, meaning positive PCS against
                                    ' PCS of 0 or less; units on the hex that are not in the list
                                    ' cannot make it mixed.
                                    For n2 = 0 To game.Data.MapObj(0).HexObj(hexX, hexY).UnitCounter
                                        tempInt5 = game.Data.UnitObj(game.Data.MapObj(0).HexObj(hexX, hexY).UnitList(n2)).Historical
                                        If tempInt5 > -1 Then
                                            tempInt6 = game.Data.HistoricalUnitObj(tempInt5).ID
                                            tempInt7 = -1
                                            For n3 = 0 To unitList.Counter
                                                If unitList.Data5(n3) = tempInt6 Then
                                                    If unitList.Weight(n3) > 0 And unitList.Weight(n) <= 0 Then
                                                        mixedHex = True
                                                    End If
                                                    If unitList.Weight(n3) <= 0 And unitList.Weight(n) > 0 Then
                                                        mixedHex = True
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Next
                                    ' Only units in zones the rebels lost are affected. The roll
                                    ' compares the unit's PCS with 0 to 99, so a unit with PCS 0
                                    ' or less is never disbanded and one with PCS 100 or more
                                    ' always is. A unit that survives the roll has its PCS set to
                                    ' 0 and from then on counts as loyal.
                                    If mixedHex AndAlso zoneResults.Weight(tempInt2) <= 0 Then
                                        If unitList.Weight(n) > DrawMod.RandyNumber.Next(0, 100) Then
                                            disbandUnit = True
                                        End If
                                        If Not disbandUnit Then
                                            unitList.Weight(n) = 0
                                        End If
                                        If disbandUnit Then
                                            If disbandedUnitNames.Length > 0 Then
                                                disbandedUnitNames &= ", "
                                            End If
                                            disbandedUnitNames &= game.Data.UnitObj(unitNr).Name
                                        End If
                                    End If
                                    ' The second test reads the lost zone's location id from
                                    ' column 6 of the zone list. A unit standing exactly on that
                                    ' location's hex gets the same disband roll as a unit on a
                                    ' mixed hex.
                                    zoneLocationID = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_Minutes).GetData(0, zoneResults.Id(tempInt2), 6)))
                                    zoneLocNr = game.HandyFunctionsObj.GetLocationByID(zoneLocationID)
                                    If zoneLocNr > -1 AndAlso (hexX = game.Data.LocObj(zoneLocNr).X And hexY = game.Data.LocObj(zoneLocNr).Y) AndAlso zoneResults.Weight(tempInt2) <= 0 Then
                                        If unitList.Weight(n) > DrawMod.RandyNumber.Next(0, 100) Then
                                            disbandUnit = True
                                        End If
                                        If Not disbandUnit Then
                                            unitList.Weight(n) = 0
                                        End If
                                        If disbandUnit Then
                                            If disbandedUnitNames.Length > 0 Then
                                                disbandedUnitNames &= ", "
                                            End If
                                            disbandedUnitNames &= game.Data.UnitObj(unitNr).Name
                                        End If
                                    End If
                                    If disbandUnit Then
                                        unitList.Id(n) = -999
                                    End If
                                End If
                            End If
                        Next
                        ' A marked HQ whose historical type is 5 is kept when an unmarked unit on
                        ' its side reports to it. Its hex list entries and X and Y are moved onto
                        ' that unit's hex, and its Id is restored so the removal loop skips it.
                        For n = 0 To unitList.Counter
                            If unitList.Id(n) = -999 Then
                                unitNr = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(unitList.Data5(n)))
                                If unitNr > -1 AndAlso (game.Data.UnitObj(unitNr).IsHQ And game.Data.UnitObj(unitNr).Historical > -1) AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(unitNr).Historical).Type = 5 Then
                                    candidateIDList = New SimpleList
                                    For n2 = 0 To unitList.Counter
                                        If unitList.Id(n2) <> -999 Then
                                            otherUnitNr = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(unitList.Data5(n2)))
                                            ' Candidates must be unmarked, must have this HQ as
                                            ' their HQ, and must share its side, both PCS positive
                                            ' or both 0 or less. The weights are taken as they
                                            ' stand after the disband step.
                                            If game.Data.UnitObj(otherUnitNr).HQ = unitNr AndAlso (unitList.Weight(n) > 0 And unitList.Weight(n2) > 0 Or unitList.Weight(n) <= 0 And unitList.Weight(n2) <= 0) Then
                                                candidateIDList.Add(otherUnitNr, unitList.Data3(n2), 0, 0, 0, 0, 0, True, False)
                                            End If
                                        End If
                                    Next
                                    If candidateIDList.Counter > -1 Then
                                        ' GetRandomIdbasedOnWeight picks a candidate with odds
                                        ' weighted by power. If it returns -1, the HQ stays marked
                                        ' and is removed below.
                                        otherUnitNr = candidateIDList.GetRandomIdbasedOnWeight()
                                        If otherUnitNr > -1 Then
                                            game.Data.MapObj(0).HexObj(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y).RemoveUnitFromList(unitNr)
                                            game.Data.MapObj(0).HexObj(game.Data.UnitObj(otherUnitNr).X, game.Data.UnitObj(otherUnitNr).Y).AddUnitToList(unitNr)
                                            game.Data.UnitObj(unitNr).X = game.Data.UnitObj(otherUnitNr).X
                                            game.Data.UnitObj(unitNr).Y = game.Data.UnitObj(otherUnitNr).Y
                                            unitList.Id(n) = unitNr
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        ' Every unit still marked is removed. Its absolute power is added to the
                        ' pop of the zone under its hex and counted as soldier casualties, and a
                        ' report line is added when the resulting pop is above 0.
                        disbandedPowerPts = 0
                        For n = 0 To unitList.Counter
                            If unitList.Id(n) = -999 Then
                                unitNr = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(unitList.Data5(n)))
                                disbandedPowerPts += game.HandyFunctionsObj.GetPowerPtsAbsolute(unitNr, False, True)
                                If unitNr > -1 Then
                                    unitZoneID = game.Data.MapObj(0).HexObj(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y).GetHexLibVarValue(zoneLibVar)
                                    If unitZoneID > 0 Then
                                        unitPowerPts = game.HandyFunctionsObj.GetPowerPtsAbsolute(unitNr, False, True)
                                        zonePop = CInt(Val(game.Data.StringListObj(r_SE_ZoneVars).GetData2(0, unitZoneID, 1, "pop", 2)))
                                        zonePop += unitPowerPts
                                        If zonePop > 0 Then
                                            loyalistUnitsReceivingDisbanded.Add(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_Minutes).GetData(0, unitZoneID, 7) & " gains " & unitPowerPts.ToString() & "00 from disbanded Unit.", 1, 0, 0, 0, 0, 0, False, False)
                                        End If
                                        game.Data.StringListObj(r_SE_ZoneVars).SetData2(0, unitZoneID, 1, "pop", 2, zonePop, True)
                                    End If
                                    game.Data.RemoveUnit(unitNr, Nothing, False)
                                End If
                            End If
                        Next
                        ' Disbanded power is added to the soldier casualties shown in the report,
                        ' on top of the fight losses.
                        totalCasualtiesSoldier += disbandedPowerPts

                        ' Reassigns the regime's leaders. A job 3 or 4 leader whose unit has no
                        ' list entry with PCS of 0 or less moves to remainsRegimeID: column 5
                        ' takes that regime, columns 6 and 7 are cleared, column 26 keeps regId
                        ' and column 25 the round. A job 5 or 6 leader with a stored PCS of 0 or
                        ' less goes to the reserve, with columns 19 and 20 halved.
                        leaderExiled = New SimpleList
                        leaderReserve = New SimpleList
                        For n2 = 0 To game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Length
                            leaderID = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 0)))
                            leaderName = game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 3)
                            leaderName2 = game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 4)
                            leaderRegime = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 5)))
                            leaderJob = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 6)))
                            leaderUnitHisId = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 7)))
                            leaderData19 = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 19)))
                            leaderData20 = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 20)))
                            If leaderRegime = regId Then
                                If (leaderJob = 3 Or leaderJob = 4) And leaderUnitHisId > 0 Then
                                    unitNr = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(leaderUnitHisId))
                                    If unitNr > -1 Then
                                        tempInt1 = 0
                                        For n3 = 0 To unitList.Counter
                                            If unitList.Data5(n3) = leaderUnitHisId AndAlso unitList.Weight(n3) <= 0 Then
                                                tempInt1 = 1
                                            End If
                                        Next
                                        If tempInt1 = 0 Then
                                            game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 5) = remainsRegimeID.ToString()
                                            game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 6) = "0"
                                            game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 7) = "0"
                                            game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 26) = regId.ToString()
                                            game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 25) = game.Data.Round.ToString()
                                            leaderExiled.Add(leaderID, 1, 0, 0, 0, 0, 0, True, False)
                                        End If
                                    End If
                                End If
                                If leaderJob = 5 Or leaderJob = 6 Then
                                    tempInt1 = CInt(Val(game.Data.StringListObj(r_culture_i_Shady).GetData2(0, leaderID, 1, "uprisingPCS", 2)))
                                    If tempInt1 <= 0 Then
                                        game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 6) = "1"
                                        game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 7) = "0"
                                        game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 34) = "0"
                                        game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 19) = CInt(leaderData19 / 2).ToString()
                                        game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 20) = CInt(leaderData20 / 2).ToString()
                                        leaderReserve.Add(leaderID, 1, 0, 0, 0, 0, 0, True, False)
                                    End If
                                End If
                                ' Job 10 leaders are matched to a zone result through their column
                                ' 7 value. In a rebel-won zone, a leader with PCS of 0 or less
                                ' goes to the reserve with halved columns. In a loyal-won zone, a
                                ' leader with positive PCS goes to the reserve unchanged, and one
                                ' with PCS of 0 or less moves to remainsRegimeID. A leader whose
                                ' column 7 matches no zone is left as is.
                                If leaderJob = 10 Then
                                    tempInt1 = CInt(Val(game.Data.StringListObj(r_culture_i_Shady).GetData2(0, leaderID, 1, "uprisingPCS", 2)))
                                    tempInt2 = zoneResults.FindNr(leaderUnitHisId, -1, -1, -1, -1, -1)
                                    If tempInt2 > -1 Then
                                        If zoneResults.Weight(tempInt2) > 0 Then
                                            If tempInt1 <= 0 Then
                                                game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 6) = "1"
                                                game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 7) = "0"
                                                game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 34) = "0"
                                                game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 19) = CInt(leaderData19 / 2).ToString()
                                                game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 20) = CInt(leaderData20 / 2).ToString()
                                                leaderReserve.Add(leaderID, 1, 0, 0, 0, 0, 0, True, False)
                                            End If
                                        ElseIf tempInt1 > 0 Then
                                            game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 6) = "1"
                                            game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 7) = "0"
                                            leaderReserve.Add(leaderID, 1, 0, 0, 0, 0, 0, True, False)
                                        Else
                                            game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 5) = remainsRegimeID.ToString()
                                            game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 6) = "0"
                                            game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 7) = "0"
                                            game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 26) = regId.ToString()
                                            game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 25) = game.Data.Round.ToString()
                                            leaderExiled.Add(leaderID, 1, 0, 0, 0, 0, 0, True, False)
                                        End If
                                    End If
                                End If
                            End If
                        Next

                        ' Every zone the rebels lost is handed to remainsRegimeID in the zone
                        ' list, and a full map scan gives each hex with that zone id the remains
                        ' regime's index. This has to run before the unit loop below, which
                        ' overrides single hexes.
                        loyalZoneCount = 0
                        lostZoneCount = 0
                        ' The zone list stores the regime id itself, while hexes and units need
                        ' the regime index, so the index is looked up once here.
                        remainsRegimeNr = game.HandyFunctionsObj.GetRegimeByID(remainsRegimeID)
                        For n = 0 To zoneResults.Counter
                            If zoneResults.Weight(n) <= 0 Then
                                lostZoneCount += 1
                                game.Data.StringListObj(r_SE_Agenda_misc_Scripts_Minutes).SetData(0, zoneResults.Id(n), 8, remainsRegimeID, False)
                                For hexX = 0 To game.Data.MapObj(0).MapWidth
                                    For hexY = 0 To game.Data.MapObj(0).MapHeight
                                        tempInt1 = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(zoneLibVar)
                                        If tempInt1 = zoneResults.Id(n) Then
                                            game.Data.MapObj(0).HexObj(hexX, hexY).Regime = remainsRegimeNr
                                        End If
                                    Next
                                Next
                            Else
                                loyalZoneCount += 1
                            End If
                        Next
                        ' Hexes under surviving pro-rebel units go back to the turn regime, even
                        ' inside a lost zone. Units with PCS of 0 or less whose hex zone has a
                        ' FindWeight below 1 change regime together with their hex.
                        For n = 0 To unitList.Counter
                            If unitList.Id(n) <> -999 Then
                                unitNr = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(unitList.Data5(n)))
                                If unitNr > -1 Then
                                    hexX = game.Data.UnitObj(unitNr).X
                                    hexY = game.Data.UnitObj(unitNr).Y
                                    If unitList.Weight(n) > 0 Then
                                        game.Data.MapObj(0).HexObj(hexX, hexY).Regime = game.Data.Turn
                                    Else
                                        tempInt1 = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(zoneLibVar)
                                        If zoneResults.FindWeight(tempInt1, -1, -1, -1, -1, -1) < 1 Then
                                            game.Data.MapObj(0).HexObj(hexX, hexY).Regime = remainsRegimeNr
                                            game.Data.UnitObj(unitNr).Regime = remainsRegimeNr
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        ' Runs after all regime changes: any unit whose HQ now belongs to another
                        ' regime loses its HQ link, so no HQ link crosses between the two regimes.
                        For n = 0 To unitList.Counter
                            If unitList.Id(n) <> -999 Then
                                unitNr = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(unitList.Data5(n)))
                                If unitNr > -1 Then
                                    hqNr = game.Data.UnitObj(unitNr).HQ
                                    If hqNr > -1 AndAlso game.Data.UnitObj(hqNr).Regime <> game.Data.UnitObj(unitNr).Regime Then
                                        game.Data.UnitObj(unitNr).HQ = -1
                                    End If
                                End If
                            End If
                        Next

                        ' Each of up to nine passes rebuilds the regime's factions with their
                        ' member counts, meaning leaders with column 5 on regId and column 13 on
                        ' the faction, then sorts the list and checks its first entry. If that
                        ' entry has no members and the turn regime is human, its member links are
                        ' cleared, a report is filed, the faction row is removed, and links naming
                        ' it in column 8 are dropped. Each pass can remove at most one faction.
                        For n3 = 1 To 9
                            FactionIDsByReg = New SimpleList
                            factionRegID = regId
                            For n = 0 To game.Data.StringListObj(r_SE_d).Length
                                entryID = CInt(Val(game.Data.StringListObj(r_SE_d).Data(n, 0)))
                                factionRegime = CInt(Val(game.Data.StringListObj(r_SE_d).Data(n, 3)))
                                If factionRegime = factionRegID Then
                                    tempInt1 = game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).GetData2Count(5, factionRegID, 13, entryID)
                                    FactionIDsByReg.Add(entryID, tempInt1, 0, 0, 0, 0, 0, True, False)
                                End If
                            Next
                            FactionIDsByReg.Sort()
                            entryID = FactionIDsByReg.Id(0)
                            If FactionIDsByReg.Weight(0) < 1 AndAlso Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                For n2 = game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Length To 0 Step -1
                                    leaderID = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 0)))
                                    leaderRegime = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 5)))
                                    leaderJob = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 13)))
                                    If leaderRegime = factionRegID And leaderJob = entryID Then
                                        game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n2, 13) = "0"
                                        factionName = game.Data.StringListObj(r_SE_d).GetData(0, entryID, 4)
                                        game.EventRelatedObj.AddLeaderLog(leaderID, "Left the " & factionName)
                                    End If
                                Next
                                tempInt1 = game.Data.StringListObj(r_SE_d).FindRow(0, entryID)
                                If tempInt1 > -1 Then
                                    text = game.Data.StringListObj(r_SE_d).Data(tempInt1, 4)
                                    game.EventRelatedObj.Helper_AddDetailedReport(DetailType.Faction, entryID, text & " has ceased to exist due to lack of members.", -1)
                                    game.Data.StringListObj(r_SE_d).RemoveRow(tempInt1)
                                    r_SE_FactionLinks = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 398, 0, 0))
                                    ' Links are removed from the last row down, so RemoveRow never
                                    ' shifts rows that are still to be checked.
                                    For n2 = game.Data.StringListObj(r_SE_FactionLinks).Length To 0 Step -1
                                        tempInt8 = CInt(Val(game.Data.StringListObj(r_SE_FactionLinks).Data(n2, 8)))
                                        tempInt9 = CInt(Val(game.Data.StringListObj(r_SE_FactionLinks).Data(n2, 9)))
                                        If tempInt8 > 0 And tempInt8 = entryID And tempInt9 < 99 Then
                                            game.Data.StringListObj(r_SE_FactionLinks).RemoveRow(n2)
                                        ElseIf tempInt8 > 0 And tempInt8 = entryID And tempInt9 = 99 Then
                                            game.Data.StringListObj(r_SE_FactionLinks).RemoveRow(n2)
                                        End If
                                    Next
                                End If
                            End If
                        Next

                        ' Realigns each faction's profiles with its members. Faction and member
                        ' profile levels are mapped to signed weights: 3 or below loses 4, and 4
                        ' or above loses 3. So 1 becomes -3, 3 becomes -1, 4 becomes 1 and 6
                        ' becomes 3. Member weights from all members go into one list through
                        ' AddWeight.
                        r_SE_FactionProfiles = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(libNameData, 202, 0, 0))
                        For n = 0 To game.Data.StringListObj(r_SE_d).Length
                            entryID = CInt(Val(game.Data.StringListObj(r_SE_d).Data(n, 0)))
                            factionRegime = CInt(Val(game.Data.StringListObj(r_SE_d).Data(n, 3)))
                            If factionRegime = regId Then
                                tempSClist = New SimpleStringList
                                tempSC2list = New SimpleStringList
                                For n2 = 0 To game.Data.StringListObj(r_SE_FactionProfiles).Length
                                    leaderID = CInt(Val(game.Data.StringListObj(r_SE_FactionProfiles).Data(n2, 0)))
                                    If entryID = leaderID Then
                                        profileName2 = game.Data.StringListObj(r_SE_FactionProfiles).Data(n2, 1)
                                        profileWeight = CInt(Val(game.Data.StringListObj(r_SE_FactionProfiles).Data(n2, 2)))
                                        If profileWeight <= 3 Then
                                            profileWeight -= 4
                                        End If
                                        If profileWeight >= 4 Then
                                            profileWeight -= 3
                                        End If
                                        tempSClist.AddWeight(profileName2, profileWeight, 0, 0, 0, 0, 0, True, False)
                                    End If
                                Next
                                ' Membership is read from column 13, and column 5 is read after
                                ' the reassignment above, so a leader already moved to another
                                ' regime no longer counts.
                                For n3 = 0 To game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Length
                                    memberFaction = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n3, 13)))
                                    If memberFaction = entryID Then
                                        memberID = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n3, 0)))
                                        memberRegime = CInt(Val(game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).Data(n3, 5)))
                                        If memberRegime = regId Then
                                            For n2 = 0 To game.Data.StringListObj(r_SE_LeaderProfiles).Length
                                                leaderID = CInt(Val(game.Data.StringListObj(r_SE_LeaderProfiles).Data(n2, 0)))
                                                If memberID = leaderID Then
                                                    profileName2 = game.Data.StringListObj(r_SE_LeaderProfiles).Data(n2, 1)
                                                    profileWeight = CInt(Val(game.Data.StringListObj(r_SE_LeaderProfiles).Data(n2, 2)))
                                                    If profileWeight <= 3 Then
                                                        profileWeight -= 4
                                                    End If
                                                    If profileWeight >= 4 Then
                                                        profileWeight -= 3
                                                    End If
                                                    tempSC2list.AddWeight(profileName2, profileWeight, 0, 0, 0, 0, 0, True, False)
                                                End If
                                            Next
                                            ' Each member also adds a democracy push and matching
                                            ' meritocracy and autocracy pulls, based on its stored
                                            ' PCS. Above 50 plus a roll of 0 to 105 gives +3 or +2
                                            ' with -2 pulls; otherwise, above a roll of 0 to 99
                                            ' gives +2 with -1 pulls; otherwise +1 with -1 pulls.
                                            ' A PCS above 155 always takes the first path.
                                            tempInt1 = CInt(Val(game.Data.StringListObj(r_culture_i_Shady).GetData2(0, memberID, 1, "uprisingPCS", 2)))
                                            If tempInt1 > 50 + DrawMod.RandyNumber.Next(0, 106) Then
                                                If DrawMod.RandyNumber.Next(0, 100) > 50 Then
                                                    tempSC2list.AddWeight("democracy", 3, 0, 0, 0, 0, 0, True, False)
                                                Else
                                                    tempSC2list.AddWeight("democracy", 2, 0, 0, 0, 0, 0, True, False)
                                                End If
                                                tempSC2list.AddWeight("meritocracy", -2, 0, 0, 0, 0, 0, True, False)
                                                tempSC2list.AddWeight("autocracy", -2, 0, 0, 0, 0, 0, True, False)
                                            ElseIf tempInt1 > DrawMod.RandyNumber.Next(0, 100) Then
                                                tempSC2list.AddWeight("democracy", 2, 0, 0, 0, 0, 0, True, False)
                                                tempSC2list.AddWeight("meritocracy", -1, 0, 0, 0, 0, 0, True, False)
                                                tempSC2list.AddWeight("autocracy", -1, 0, 0, 0, 0, 0, True, False)
                                            Else
                                                tempSC2list.AddWeight("democracy", 1, 0, 0, 0, 0, 0, True, False)
                                                tempSC2list.AddWeight("meritocracy", -1, 0, 0, 0, 0, 0, True, False)
                                                tempSC2list.AddWeight("autocracy", -1, 0, 0, 0, 0, 0, True, False)
                                            End If
                                        End If
                                    End If
                                Next
                                ' Runs only when some member weight is positive. Faction profiles
                                ' with a positive weight whose member weight is below 1 are
                                ' removed, scanning backward for RemoveNr, and then at most one
                                ' profile is added. The added one is the first member profile, in
                                ' the order left by ReverseSortHighSpeed, that has a positive
                                ' weight and a faction weight of 0 while the faction list Counter
                                ' is below 2. It is written at level 5 if it sits at index 0, and
                                ' at level 4 otherwise.
                                If tempSC2list.Counter > -1 And tempSClist.Counter > -1 Then
                                    positiveCount = 0
                                    For n2 = 0 To tempSC2list.Counter
                                        If tempSC2list.Weight(n2) > 0 Then
                                            positiveCount += 1
                                        End If
                                    Next
                                    If positiveCount > 0 Then
                                        For n2 = tempSClist.Counter To 0 Step -1
                                            profileName2 = tempSClist.Id(n2)
                                            factionWeight = tempSClist.Weight(n2)
                                            memberWeight = tempSC2list.FindWeightById(profileName2)
                                            If factionWeight > 0 AndAlso memberWeight < 1 Then
                                                tempSClist.RemoveNr(n2)
                                                tempInt2 = game.Data.StringListObj(r_SE_FactionProfiles).FindRow2(0, entryID, 1, profileName2)
                                                If tempInt2 > -1 Then
                                                    game.Data.StringListObj(r_SE_FactionProfiles).RemoveRow(tempInt2)
                                                End If
                                            End If
                                        Next
                                        tempSC2list.ReverseSortHighSpeed(False)
                                        For n2 = 0 To tempSC2list.Counter
                                            profileName2 = tempSC2list.Id(n2)
                                            memberWeight2 = tempSC2list.Weight(n2)
                                            factionWeight2 = tempSClist.FindWeightById(profileName2)
                                            If memberWeight2 > 0 AndAlso (factionWeight2 = 0 And tempSClist.Counter < 2) Then
                                                If n2 = 0 Then
                                                    game.Data.StringListObj(r_SE_FactionProfiles).SetData2(0, entryID, 1, profileName2, 2, 5, True)
                                                    Exit For
                                                End If
                                                game.Data.StringListObj(r_SE_FactionProfiles).SetData2(0, entryID, 1, profileName2, 2, 4, True)
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        Next

                        ' The regime's political values shift toward democracy: autocracy and
                        ' meritocracy are halved, and democracy moves halfway to 100. Example:
                        ' autocracy 60, democracy 40 and meritocracy 30 become 30, 70 and 15.
                        tempInt1 = CInt(Val(game.Data.StringListObj(r_SE_Scripts).GetData2(0, regId, 1, "autocracy", 2)))
                        tempInt2 = CInt(Val(game.Data.StringListObj(r_SE_Scripts).GetData2(0, regId, 1, "democracy", 2)))
                        tempInt3 = CInt(Val(game.Data.StringListObj(r_SE_Scripts).GetData2(0, regId, 1, "meritocracy", 2)))
                        tempInt1 = CInt(tempInt1 / 2)
                        tempInt2 += CInt((100 - tempInt2) / 2)
                        tempInt3 = CInt(tempInt3 / 2)
                        game.Data.StringListObj(r_SE_Scripts).SetData2(0, regId, 1, "autocracy", 2, tempInt1, False)
                        game.Data.StringListObj(r_SE_Scripts).SetData2(0, regId, 1, "democracy", 2, tempInt2, False)
                        game.Data.StringListObj(r_SE_Scripts).SetData2(0, regId, 1, "meritocracy", 2, tempInt3, False)
                        game.EventRelatedObj.Helper_ResetSecretary(regId)

                        ' The cinematic round follows the same rule as on the failure path.
                        cinematicList = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
                        cinematicRound = game.Data.StringListObj(cinematicList).GetHighestValue(0, False)
                        cinematicRound = CInt(cinematicRound / 10)
                        If cinematicRound < 0 Then
                            cinematicRound = 0
                        End If
                        cinematicRound += 1
                        If cinematicRound < 1 Then
                            cinematicRound = 1
                        End If
                        ' The summary and detailed report follow the failure report's layout. They
                        ' add the disbanded units, the zones that received their power, and the
                        ' exiled and reserve leaders.
                        text = "REVOLUTION! Successful Popular Uprising. It succeeded in " & successfulZoneCount.ToString() & " Zones and failed in " & failedZoneCount.ToString() & " Zones."
                        text = text & totalCasualtiesCivilian.ToString() & "00 revolutionairies lost, " & totalCasualtiesSoldier.ToString() & "00 soldier killed."
                        game.EventRelatedObj.Helper_AddCinematic(cinematicRound, "Popular Uprising", text, "", "shadow/complex1/uprising.jpg", 3, -1, Nothing, -1, -1, "", "")
                        text = "REVOLUTION! Successful Popular Uprising. It succeeded in " & successfulZoneCount.ToString() & " Zones and failed in " & failedZoneCount.ToString() & " Zones."
                        text &= vbCrLf
                        If rebelZonesGained.Counter > 0 Then
                            text &= vbCrLf
                            text = text & "Revolutionary ZONE victories:".ToUpper() & vbCrLf
                            For n = 0 To rebelZonesGained.Counter
                                text = text & "• " & rebelZonesGained.Id(n) & vbCrLf
                            Next
                        End If
                        If loyalistZonesGained.Counter > 0 Then
                            text &= vbCrLf
                            text = text & "Loyalist ZONE victories:".ToUpper() & vbCrLf
                            For n = 0 To loyalistZonesGained.Counter
                                text = text & "• " & loyalistZonesGained.Id(n) & vbCrLf
                            Next
                        End If
                        If disbandedUnitNames.Length > 0 Then
                            text &= vbCrLf
                            text = text & "Pro-Revolution disbanded Units:".ToUpper() & vbCrLf
                            text &= disbandedUnitNames
                            text &= vbCrLf
                        End If
                        If loyalistUnitsReceivingDisbanded.Counter > 0 Then
                            text &= vbCrLf
                            text = text & "Zones receiving disbanded troops:".ToUpper() & vbCrLf
                            For n = 0 To loyalistUnitsReceivingDisbanded.Counter
                                text = text & "• " & loyalistUnitsReceivingDisbanded.Id(n) & vbCrLf
                            Next
                        End If
                        text &= vbCrLf
                        text = text & "Total casualties: " & totalCasualtiesCivilian.ToString() & "00 revolutionairy civilians killed and " & totalCasualtiesSoldier.ToString() & "00 soldier KIA."
                        text &= vbCrLf
                        ' Leader names are looked up by id in columns 3 and 4 after the rows were
                        ' updated, so exiled leaders are still listed even though their regime
                        ' column changed.
                        If leaderExiled.Counter > -1 Then
                            text &= vbCrLf
                            text &= "Leaders that left us:" & vbCrLf
                            For n = 0 To leaderExiled.Counter
                                leaderName = game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).GetData(0, leaderExiled.Id(n), 3)
                                leaderName2 = game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).GetData(0, leaderExiled.Id(n), 4)
                                text = text & "• " & leaderName & " " & leaderName2 & vbCrLf
                            Next
                        End If
                        If leaderReserve.Counter > -1 Then
                            text &= vbCrLf
                            text &= "Leaders placed in Reserve Pool:" & vbCrLf
                            For n = 0 To leaderReserve.Counter
                                leaderName = game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).GetData(0, leaderReserve.Id(n), 3)
                                leaderName2 = game.Data.StringListObj(r_SE_Agenda_misc_Scripts_LeaderList).GetData(0, leaderReserve.Id(n), 4)
                                text = text & "• " & leaderName & " " & leaderName2 & vbCrLf
                            Next
                        End If
                        game.EventRelatedObj.Helper_AddDetailedReport(DetailType.RegimeRevolutionWithoutCinematic, regId, text, -1)

                        ' Active compu, feudal and fanatic levels are ended through their own
                        ' routines after the report, with one call for each stored level above 0.
                        compuLevelLocal = CInt(Val(game.Data.StringListObj(r_SE_Scripts).GetData2(0, regId, 1, "compuLevel", 2)))
                        If compuLevelLocal > 0 Then
                            CompuUnplugEvent(regId, True, False)
                        End If
                        aristocracyLevelLocal = CInt(Val(game.Data.StringListObj(r_SE_Scripts).GetData2(0, regId, 1, "feudalLevel", 2)))
                        If aristocracyLevelLocal > 0 Then
                            EndAristocracy(regId)
                        End If
                        fanaticLevelLocal = CInt(Val(game.Data.StringListObj(r_SE_Scripts).GetData2(0, regId, 1, "fanaticLevel", 2)))
                        If fanaticLevelLocal > 0 Then
                            EndFanatic(regId)
                        End If
                        ' Each vote value below 1 triggers ExecPoliticalSystemChangeFx, with codes
                        ' 1, 2, 4 and 6 in that order. The count is taken first, so the fourth
                        ' argument is True for every call except the final one. Example: votePop
                        ' and voteSoldier below 1 give a count of 2; the first call gets True and
                        ' the second False.
                        votePop = CInt(Val(game.Data.StringListObj(r_SE_Scripts).GetData2(0, regId, 1, "votePop", 2)))
                        voteWorker = CInt(Val(game.Data.StringListObj(r_SE_Scripts).GetData2(0, regId, 1, "voteWorker", 2)))
                        voteSoldier = CInt(Val(game.Data.StringListObj(r_SE_Scripts).GetData2(0, regId, 1, "voteSoldier", 2)))
                        voteLeader = CInt(Val(game.Data.StringListObj(r_SE_Scripts).GetData2(0, regId, 1, "voteLeader", 2)))
                        systemChangesLost = 0
                        If votePop < 1 Then
                            systemChangesLost += 1
                        End If
                        If voteWorker < 1 Then
                            systemChangesLost += 1
                        End If
                        If voteSoldier < 1 Then
                            systemChangesLost += 1
                        End If
                        If voteLeader < 1 Then
                            systemChangesLost += 1
                        End If
                        If votePop < 1 Then
                            systemChangesLost -= 1
                            ExecPoliticalSystemChangeFx(game.Data.Turn, 1, 1, (systemChangesLost > 0))
                        End If
                        If voteWorker < 1 Then
                            systemChangesLost -= 1
                            ExecPoliticalSystemChangeFx(game.Data.Turn, 2, 1, (systemChangesLost > 0))
                        End If
                        If voteSoldier < 1 Then
                            systemChangesLost -= 1
                            ExecPoliticalSystemChangeFx(game.Data.Turn, 4, 1, (systemChangesLost > 0))
                        End If
                        If voteLeader < 1 Then
                            systemChangesLost -= 1
                            ExecPoliticalSystemChangeFx(game.Data.Turn, 6, 1, (systemChangesLost > 0))
                        End If
                        ' The closing helpers run only after zones, units, leaders and factions
                        ' are settled. Helper_RemoveRebelHQs is given remainsRegimeID rather than
                        ' regId, and the True result marks a completed revolution.
                        Helper_SeperateWrongAdvisors(regId)
                        Helper_RemoveRebelHQs(remainsRegimeID)
                        ShadyRevolutionReward(regId)
                        SetDSSrelatedStuff(True, False)
                        Return True
                    End If
                End If
            End If
        End If
    End Function

End Class
