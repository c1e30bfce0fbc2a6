' Applies a regime's Fanatic faction effects to the game's string-list tables, and does nothing
' unless the regime's fanaticLevel is above zero. It walks the leader table. Each leader of this
' regime with a type from 1 to 10 is handled only when the idStringList row it names in column 13
' has a level above zero. Such a leader may lose one feat, may raise its autocracy and enforcement
' profiles, and gains loyalty. Type 10 leaders may also terrorise the political unit named in
' their column 7. Linked fellow leaders are then weighed as assassination victims, and a killed
' victim is detached from the regime. Results go out as leader logs, detailed reports, cinematics
' and, when the new graphics mode is on, history-list rows.
Imports System.Drawing.Imaging
Imports System.Math

Partial Public Class RepublicaClass

    ''' <summary>
    ''' regId is matched against column 5 of the leader table and is the key of the regime and trait
    ''' lookups. The method returns nothing and changes shared game lists in place as it goes.
    ''' </summary>
    Sub Fanatic_BasicRules(ByVal regId As Integer)

        Dim nowaID As Integer
        Dim unitHQ As Integer
        Dim nowaType As Integer
        Dim tempT As Integer
        Dim masterI As Integer
        Dim masterType As Integer
        Dim nowaI As Integer
        Dim nowaB As Integer
        Dim nowaW As Integer
        Dim lowerI As Integer
        Dim masterCharID As Integer
        Dim tempN As Integer
        Dim nowaTitle As String
        Dim seDataID As String = "SE_Data"
        Dim sePoliticsID As String = "SE_Politics"
        Dim reGov As String
        Dim newTitle As String
        Dim newLoyalty As Integer
        Dim newUnrest As Integer
        ' Each handle is resolved the same way: CheckStringlistID takes a library name and a
        ' number, and GetStringListByID turns its result into the index used with
        ' game.Data.StringListObj.
        Dim idStringList As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(seDataID, 200, 0, 0))
        Dim idFeatList As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(seDataID, 202, 0, 0))
        Dim playerID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(seDataID, 143, 0, 0))
        Dim idRegimeList As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(seDataID, 210, 0, 0))
        Dim juraVars As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(seDataID, 306, 0, 0))
        Dim petitionsID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 572, 0, 0))
        Dim reportsID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 573, 0, 0))
        Dim tmpID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seDataID, 169, 0, 0))
        Dim tkIDExtended As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seDataID, 168, 0, 0))
        Dim idCultureList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seDataID, 372, 0, 0))
        Dim changeRelationsID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seDataID, 255, 0, 0))
        Dim idTreatyList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seDataID, 398, 0, 0))
        Dim idUnitHistorical As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seDataID, 197, 0, 0))
        Dim leaderMap As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seDataID, 189, 0, 0))
        Dim leaderNarciss As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seDataID, 184, 0, 0))
        Dim leaderLimits As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seDataID, 185, 0, 0))
        Dim idLeaders As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seDataID, 196, 0, 0))
        Dim idLeaderFeats As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seDataID, 376, 0, 0))
        Dim idRelation As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seDataID, 199, 0, 0))
        Dim Decsion As String
        Dim idRegnames As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 593, 0, 0))
        Dim idPoliticalUnits As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seDataID, 160, 0, 0))
        Dim idTraits As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seDataID, 388, 0, 0))
        Dim unit1ID As Integer

        ' lastVirtus and currVirtus are scratch values reused for unrelated things below. They
        ' hold trait results, profile values, loyalty before and after, and later the drawn slot
        ' and its weight.
        Dim lastVirtus As Integer = 10
        Dim currVirtus As Integer

        Dim debug_Autocracy_1 As Boolean
        Dim debug_Autocracy_2 As Boolean
        Dim debug_Autocracy_3 As Boolean

        ' FindRow2 looks for a trait row with regId in column 0 and 11, 28 or 29 in column 1. The
        ' code treats a result above -1 as a match, and the flags only record which rows exist.
        currVirtus = Val(game.Data.StringListObj(idTraits).FindRow2(1, 11, 0, regId))
        Dim debug_Enforcement_1 As Integer = Val(game.Data.StringListObj(idTraits).FindRow2(1, 28, 0, regId))
        Dim debug_Enforcement_2 As Integer = Val(game.Data.StringListObj(idTraits).FindRow2(1, 29, 0, regId))

        If currVirtus > -1 Then debug_Autocracy_1 = True
        If debug_Enforcement_1 > -1 Then debug_Autocracy_3 = True
        If debug_Enforcement_2 > -1 Then debug_Autocracy_2 = True

        ' GetData2 reads column 2 of the regime row keyed by regId in column 0 and the given name
        ' in column 1. Val turns a missing or non-numeric value into 0, so a regime without a
        ' fanaticLevel entry skips everything below.
        Dim regVirtus As Integer = Val(game.Data.StringListObj(idRegimeList).GetData2(0, regId, 1, "virtus", 2))
        Dim regFanatic As Integer = Val(game.Data.StringListObj(idRegimeList).GetData2(0, regId, 1, "fanaticLevel", 2))
        Dim regOligarc As Integer = Val(game.Data.StringListObj(idRegimeList).GetData2(0, regId, 1, "oligarchyScore", 2))

        Dim loop_startingPoint As Integer

        Dim searchForNowa As Integer
        searchForNowa = 0


        Dim leaderLoop As Integer

        ' Counts leaders of this regime whose type is above 0 and not 12 and whose column 26
        ' differs from regId. Column 26 is the field the assassination step sets to regId.
        For leaderLoop = 0 To game.Data.StringListObj(idLeaders).Length
            masterCharID = Val(game.Data.StringListObj(idLeaders).Data(leaderLoop, 5))
            nowaType = Val(game.Data.StringListObj(idLeaders).Data(leaderLoop, 6))
            unitHQ = Val(game.Data.StringListObj(idLeaders).Data(leaderLoop, 26))
            If masterCharID = regId And nowaType <> 12 And unitHQ <> regId And nowaType > 0 Then
                searchForNowa += 1
            End If
        Next

        Dim EnforceTriggered As Boolean
        EnforceTriggered = False


        ' FANATICS
        If game.Data.Turn = 2 Then debug_Autocracy_1 = debug_Autocracy_1
        ' Nothing below runs for a regime whose fanaticLevel is 0 or negative.
        If regFanatic > 0 Then
            ' The loop runs to the list's Length inclusive. When an assassination earlier in this
            ' pass zeroes a row's column 5, that row no longer matches regId, so the victim is
            ' neither processed nor picked as a target later.
            For leaderLoop = 0 To game.Data.StringListObj(idLeaders).Length
                nowaID = Val(game.Data.StringListObj(idLeaders).Data(leaderLoop, 0))
                masterCharID = Val(game.Data.StringListObj(idLeaders).Data(leaderLoop, 5))
                nowaType = Val(game.Data.StringListObj(idLeaders).Data(leaderLoop, 6))

                ' Column 7's meaning depends on type. For type 6 it is compared with leader IDs,
                ' for types 3 and 4 it is resolved as a historical unit, and for type 10 it keys a
                ' political unit.
                If masterCharID = regId And (nowaType > 0 And nowaType <= 10) Then
                    unitHQ = Val(game.Data.StringListObj(idLeaders).Data(leaderLoop, 7))
                    nowaW = Val(game.Data.StringListObj(idLeaders).Data(leaderLoop, 13))

                    Dim oldLabours As Integer = Val(game.Data.StringListObj(idStringList).GetData(0, nowaW, 5))
                    ' Column 17 of the row keyed by nowaW is the level that drives every effect
                    ' below. A level of 0 or less skips the leader entirely.
                    Dim nowaWlevel As Integer = Val(game.Data.StringListObj(idStringList).GetData(0, nowaW, 17))
                    If nowaWlevel > 0 Then


                        Dim feat_Oligarch As Integer
                        Dim feat_tyrant As Integer
                        Dim feat_sadist As Integer
                        ' Each lookup gives the feat-list row where column 0 is this leader and
                        ' column 1 is the feat code. A result of -1 or less is treated as the feat
                        ' being absent.
                        feat_Oligarch = Val(game.Data.StringListObj(idLeaderFeats).FindRow2(0, nowaID, 1, 100902))
                        feat_tyrant = Val(game.Data.StringListObj(idLeaderFeats).FindRow2(0, nowaID, 1, 100959))
                        feat_sadist = Val(game.Data.StringListObj(idLeaderFeats).FindRow2(0, nowaID, 1, 100960))

                        Dim lab_Name As String = game.Data.StringListObj(idStringList).GetData(0, nowaW, 4)
                        Dim lostLevel As String
                        lostLevel = ""
                        ' The chance is about nowaWlevel*5 in 100 per call, so level 3 gives
                        ' roughly 15 in 100.
                        If RandyNumber.Next(0, 100) < nowaWlevel * 5 Then 'instead of loyalty
                            ' At most one feat is removed, tried in the order Sadist, Oligarch,
                            ' Tyrant. Because only one row is removed, the other row indices found
                            ' above are never used after a deletion.
                            If feat_sadist > -1 Then
                                lostLevel = "Sadist"
                                game.Data.StringListObj(idLeaderFeats).RemoveRow(feat_sadist)
                            Else
                                If feat_Oligarch > -1 Then
                                    lostLevel = "Oligarch"
                                    game.Data.StringListObj(idLeaderFeats).RemoveRow(feat_Oligarch)
                                Else
                                    If feat_tyrant > -1 Then
                                        lostLevel = "Tyrant"
                                        game.Data.StringListObj(idLeaderFeats).RemoveRow(feat_tyrant)
                                    End If
                                End If
                            End If
                            ' lostLevel stays empty when the roll succeeds but the leader holds
                            ' none of the three feats, and then nothing is logged.
                            If lostLevel.Length > 0 Then
                                game.EventRelatedObj.AddLeaderLog(nowaID, "Lost " & lostLevel & " Feat under Fanatic Faction pressure.")
                                game.EventRelatedObj.Helper_AddDetailedReport(DetailType.Faction, nowaW, game.EventRelatedObj.GetLeaderName(nowaID, True) & " has lost " & lostLevel & " Feat under Faction pressure.", -1)
                            End If
                        End If

                        'Autocracy and enforcement
                        Dim master_Loyalty As Integer
                        ' Column 81 is the loyalty that the two-gate tests below compare against.
                        master_Loyalty = Val(game.Data.StringListObj(idLeaders).Data(leaderLoop, 81))
                        ' A gate passes when the Next(60, 100) roll exceeds the loyalty or a
                        ' separate Next(0, 100) roll is under 20, and both nested gates must pass.
                        ' Or does not short-circuit, so both rolls are always drawn. A loyalty
                        ' below 60 always passes. A loyalty of 100 or more passes only through the
                        ' 20 side, so its profile rises in about 1 call in 25.
                        If RandyNumber.Next(60, 100) > master_Loyalty Or RandyNumber.Next(0, 100) < 20 Then
                            If RandyNumber.Next(60, 100) > master_Loyalty Or RandyNumber.Next(0, 100) < 20 Then

                                ' Profile values stop at 3: a value already at 3 is left as it is,
                                ' otherwise it goes up by one.
                                currVirtus = Helper_CharProfilePlusMinus3(nowaID, "autocracy")
                                If currVirtus < 3 Then
                                    currVirtus = currVirtus + 1
                                    Helper_SetCharProfilePlusMinus3(nowaID, "autocracy", currVirtus)
                                End If
                            End If
                        End If
                        ' Same double gate with fresh rolls, independent of the autocracy result,
                        ' for the enforcement profile with the same cap of 3.
                        If RandyNumber.Next(60, 100) > master_Loyalty Or RandyNumber.Next(0, 100) < 20 Then
                            If RandyNumber.Next(60, 100) > master_Loyalty Or RandyNumber.Next(0, 100) < 20 Then

                                currVirtus = Helper_CharProfilePlusMinus3(nowaID, "enforcement")
                                If currVirtus < 3 Then
                                    currVirtus = currVirtus + 1
                                    Helper_SetCharProfilePlusMinus3(nowaID, "enforcement", currVirtus)
                                End If
                            End If
                        End If

                        ' Column 19 rises by twice the level, so level 2 adds 4. The level is
                        ' positive here, so the increase and its log line happen every time, and
                        ' there is no upper clamp.
                        currVirtus = Val(game.Data.StringListObj(idLeaders).Data(leaderLoop, 19))
                        lastVirtus = currVirtus
                        currVirtus = currVirtus + (nowaWlevel * 2)
                        game.Data.StringListObj(idLeaders).Data(leaderLoop, 19) = currVirtus.ToString
                        If currVirtus > lastVirtus Then
                            game.EventRelatedObj.AddLeaderLog(nowaID, "Gained +" & (currVirtus - lastVirtus).ToString & " Loyalty from Fanatic Belief.")
                        End If

                        ' Only type 10 leaders run the terror step, against the political unit
                        ' keyed by their column 7.
                        If nowaType = 10 Then
                            idPoliticalUnits = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seDataID, 160, 0, 0))


                            ' Brutalize Citizens
                            Dim pop_poploy As Integer
                            Dim pop_unrest As Integer
                            Dim pop_pop As Integer
                            Dim pop_worker As Integer
                            pop_poploy = Val(game.Data.StringListObj(idPoliticalUnits).GetData2(0, unitHQ, 1, "poployalty", 2))
                            ' The threshold is 50, plus 10 per level, plus a random 1 to 10, so
                            ' level 2 gives 71 to 80. Terror is applied only when the unit's
                            ' poployalty is below it.
                            Dim pop_EnforcedPops As Integer = ((nowaWlevel * 10) + 50) + RandyNumber.Next(1, 11)
                            If pop_poploy < pop_EnforcedPops Then
                                pop_worker = Val(game.Data.StringListObj(idPoliticalUnits).GetData2(0, unitHQ, 1, "worker", 2))
                                pop_pop = Val(game.Data.StringListObj(idPoliticalUnits).GetData2(0, unitHQ, 1, "pop", 2))
                                Dim pop_PercentTraitors As Integer
                                pop_PercentTraitors = 0
                                ' The traitor percentage is 10 per level, capped at 40 from level
                                ' 4 up. A level above zero always sets one of these values.
                                If nowaWlevel = 1 Then pop_PercentTraitors = 10
                                If nowaWlevel = 2 Then pop_PercentTraitors = 20
                                If nowaWlevel = 3 Then pop_PercentTraitors = 30
                                If nowaWlevel >= 4 Then pop_PercentTraitors = 40
                                Decsion = game.EventRelatedObj.GetLeaderName(nowaID, True) & " is raining down terror on his Workers in order to enforce loyalty. "

                                Dim pop_extraDeadW As Integer
                                Dim pop_extraDeadPopulation As Integer
                                Dim pop_loyaltyGain As Integer
                                ' Worker losses use percent/1000 and population losses
                                ' percent/2000, both rounded up, so any positive count loses at
                                ' least 1. Example at level 3 (30): 45 workers lose
                                ' Ceiling(1.35)=2, and 120 pop lose Ceiling(1.8)=2. The message
                                ' appends "00" to the counts, so stored figures read as hundreds.
                                pop_extraDeadW = Ceiling((pop_worker * pop_PercentTraitors) / 1000)
                                pop_extraDeadPopulation = Ceiling((pop_pop * pop_PercentTraitors) / 2000)
                                pop_worker = pop_worker - pop_extraDeadW
                                ' Loyalty rises by a Helper_RollDice(10, 2) result and is then
                                ' clamped at 100.
                                pop_loyaltyGain = game.EventRelatedObj.Helper_RollDice(10, 2)
                                pop_poploy = pop_poploy + pop_loyaltyGain
                                If pop_poploy > 100 Then
                                    pop_poploy = 100
                                End If
                                Decsion = Decsion & "Loyalty increased with +" & pop_loyaltyGain.ToString & ". Executed " & pop_extraDeadW.ToString & "00 Workers and " & pop_extraDeadPopulation.ToString & "00 Population for treason."
                                pop_pop = pop_pop - pop_extraDeadPopulation
                                pop_unrest = Val(game.Data.StringListObj(idPoliticalUnits).GetData2(0, unitHQ, 1, "unrest", 2))
                                Dim pop_potFear As Integer
                                pop_potFear = Val(game.Data.StringListObj(idPoliticalUnits).GetData2(0, unitHQ, 1, "fear", 2))
                                ' Unrest rises by a second Helper_RollDice(10, 2) result, reduced
                                ' by the unit's fear percentage rounded up, but never by less than
                                ' 1. Example: a roll of 12 with fear 30 loses Ceiling(3.6)=4 and
                                ' adds 8. Fear of 100 or more would drive it to 0 or below, and
                                ' the floor makes it 1.
                                tempN = game.EventRelatedObj.Helper_RollDice(10, 2)
                                tempN = tempN - (Ceiling((tempN * pop_potFear) / 100))
                                If tempN < 1 Then tempN = 1
                                pop_unrest = pop_unrest + tempN
                                If pop_unrest > 100 Then
                                    pop_unrest = 100
                                End If
                                ' All four values are written back only here, so every read above
                                ' saw the values from before the terror step.
                                game.Data.StringListObj(idPoliticalUnits).SetData2(0, unitHQ, 1, "unrest", 2, pop_unrest, True)
                                game.Data.StringListObj(idPoliticalUnits).SetData2(0, unitHQ, 1, "poployalty", 2, pop_poploy, True)
                                game.Data.StringListObj(idPoliticalUnits).SetData2(0, unitHQ, 1, "pop", 2, pop_pop, True)
                                game.Data.StringListObj(idPoliticalUnits).SetData2(0, unitHQ, 1, "worker", 2, pop_worker, True)

                                ' RuleVar(971) gives the history list. Its highest column 0 value
                                ' is turned into a year number for the cinematic.
                                Dim historyCenter As Integer = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(971))

                                Dim variable As Integer

                                'declare variable as integer

                                variable = game.Data.StringListObj(historyCenter).GetHighestValue(0, False)
                                ' Assigning the Double quotient to an Integer rounds to the
                                ' nearest value, with ties going to even, rather than truncating.
                                ' So 47 becomes 5 and then 6, and 125 becomes 12 and then 13.
                                ' Negative results are lifted to 0 first, so the year is at least
                                ' 1.
                                variable = variable / 10 'divide by amount of rounds per year.
                                If variable < 0 Then variable = 0
                                variable = variable + 1
                                If variable < 1 Then variable = 1

                                game.EventRelatedObj.Helper_AddCinematic(variable, "Internal Terror", Decsion, "", "shadow/complex1/fanaticInternalTerror.jpg", 3, -1, Nothing, -1, -1, "", "")

                                ' When useNewGfxVidcom is true, rows are stamped at realRound, the
                                ' year times 10. A "104" row carries the leader ID and is skipped
                                ' when the ID is not positive, and a "101" row carries the unit
                                ' key. Only columns 0, 3 and 8 are filled.
                                If game.HandyFunctionsObj.useNewGfxVidcom("", -1) Then
                                    Dim realRound As Integer
                                    realRound = variable * 10
                                    If nowaID > 0 Then
                                        game.Data.StringListObj(historyCenter).AddRowWithData(realRound.ToString, "", "", "104", "", "", "", "", nowaID.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                    End If
                                    game.Data.StringListObj(historyCenter).AddRowWithData(realRound.ToString, "", "", "101", "", "", "", "", unitHQ.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                End If
                                game.EventRelatedObj.Helper_AddDetailedReport(DetailType.RegimeNewsWithoutCinematic, regId, Decsion, -1)
                            End If
                        End If

                        ' 367 fanatic assistant assassination attempt:
                        Dim seaType As Integer
                        seaType = 0
                        If nowaType = 5 Then seaType = 1
                        If nowaType >= 1 And nowaType <= 10 Then seaType = 2

                        If seaType > 0 Then
                            ' assassinList is rebuilt for each fanatic leader. It holds candidate
                            ' victims weighted by difficulty, with the level gap kept in Data1.
                            Dim assassinList As New SimpleList
                            Dim oldAssass As Integer
                            Dim oldNBtarget As Integer
                            Dim sent As Boolean

                            ' Scans all leaders again for candidates of the same regime, type 1 to
                            ' 10, other than the fanatic itself. Reusing masterCharID here does
                            ' not disturb the outer loop, which re-reads it at the top of each
                            ' row.
                            For loop_startingPoint = 0 To game.Data.StringListObj(idLeaders).Length
                                oldAssass = Val(game.Data.StringListObj(idLeaders).Data(loop_startingPoint, 0))
                                masterCharID = Val(game.Data.StringListObj(idLeaders).Data(loop_startingPoint, 5))
                                masterType = Val(game.Data.StringListObj(idLeaders).Data(loop_startingPoint, 6))
                                masterI = Val(game.Data.StringListObj(idLeaders).Data(loop_startingPoint, 7))

                                If masterCharID = regId And (masterType > 0 And masterType <= 10) Then
                                    If nowaID <> oldAssass Then
                                        ' A candidate is linked in one of three ways. A type 6
                                        ' fanatic may hold the candidate's ID in its column 7, or
                                        ' a type 6 candidate may hold the fanatic's ID in its
                                        ' column 7. Otherwise, for a type 4 fanatic and a type 3
                                        ' candidate, the candidate's unit must have the fanatic's
                                        ' unit as its HQ.
                                        sent = False
                                        If seaType = 1 Then sent = True
                                        If nowaType = 6 Then
                                            If oldAssass = unitHQ Then sent = True
                                        End If
                                        If masterType = 6 Then
                                            If nowaID = masterI Then sent = True
                                        End If
                                        If nowaType = 4 Then
                                            If unitHQ > 0 Then
                                                If masterType = 3 Then
                                                    If masterI > 0 Then
                                                        Dim targ_HQ As Integer
                                                        Dim targ_I As Integer
                                                        Dim targ_HistI As Integer
                                                        Dim targ_HistHQ As Integer
                                                        ' Both column 7 values go from historical ID to
                                                        ' historical index to live unit index. If either
                                                        ' mapping gives -1, no link is made.
                                                        targ_HistI = game.HandyFunctionsObj.GetHistoricalUnitByID(masterI)
                                                        targ_I = game.HandyFunctionsObj.GetUnitByHistorical(targ_HistI)
                                                        targ_HistHQ = game.HandyFunctionsObj.GetHistoricalUnitByID(unitHQ)
                                                        targ_HQ = game.HandyFunctionsObj.GetUnitByHistorical(targ_HistHQ)
                                                        If targ_I > -1 And targ_HQ > -1 Then
                                                            If game.Data.UnitObj(targ_I).HQ = targ_HQ Then
                                                                sent = True
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If

                                            ' secret fanatic moves. only possible when I can easily reach the enemy.
                                        End If
                                        If sent = True Then
                                            ' nowaB is the candidate's column 13 row. Its level is
                                            ' taken only when nowaB is positive, otherwise it is
                                            ' 0, while column 16 is read in either case.
                                            nowaB = Val(game.Data.StringListObj(idLeaders).Data(loop_startingPoint, 13))
                                            Dim lab_Level As Integer
                                            lab_Level = 0
                                            If nowaB > 0 Then
                                                lab_Level = Val(game.Data.StringListObj(idStringList).GetData(0, nowaB, 17))
                                            End If
                                            Dim lab_Nested As Integer
                                            lab_Nested = Val(game.Data.StringListObj(idStringList).GetData(0, nowaB, 16))
                                            Dim target_Oligarch As Integer
                                            Dim target_tyrant As Integer
                                            Dim target_sadist As Integer
                                            target_Oligarch = Val(game.Data.StringListObj(idLeaderFeats).FindRow2(0, oldAssass, 1, 100902))
                                            target_tyrant = Val(game.Data.StringListObj(idLeaderFeats).FindRow2(0, oldAssass, 1, 100959))
                                            target_sadist = Val(game.Data.StringListObj(idLeaderFeats).FindRow2(0, oldAssass, 1, 100960))

                                            Dim target_Name As String = game.Data.StringListObj(idStringList).GetData(0, nowaB, 4)

                                            Dim mast_meritocracy As Integer
                                            Dim mast_democracy As Integer

                                            ' The candidate's meritocracy and democracy are read
                                            ' from the historical-unit list keyed by the
                                            ' candidate's leader ID.
                                            mast_meritocracy = Val(game.Data.StringListObj(idUnitHistorical).GetData2(0, oldAssass, 1, "meritocracy", 2))
                                            mast_democracy = Val(game.Data.StringListObj(idUnitHistorical).GetData2(0, oldAssass, 1, "democracy", 2))
                                            Dim assass_difficulty As Integer
                                            assass_difficulty = 0
                                            ' The base difficulty depends on the fanatic's level
                                            ' and applies only when the candidate's level is
                                            ' lower: 15, 20 and 25 for levels 2, 3 and 4 or more.
                                            ' At level 1 it is 10, and only if meritocracy or
                                            ' democracy is 4 or more. Otherwise it stays 0, and
                                            ' since every later step multiplies, the candidate is
                                            ' dropped.
                                            If nowaWlevel = 1 Then
                                                If lab_Level < nowaWlevel Then
                                                    If mast_meritocracy >= 4 Or mast_democracy >= 4 Then
                                                        assass_difficulty = 10
                                                    End If
                                                End If
                                            Else
                                                If nowaWlevel = 2 Then
                                                    If lab_Level < nowaWlevel Then
                                                        assass_difficulty = 15
                                                    End If
                                                Else
                                                    If nowaWlevel = 3 Then
                                                        If lab_Level < nowaWlevel Then
                                                            assass_difficulty = 20
                                                        End If
                                                    Else
                                                        If nowaWlevel >= 4 Then
                                                            If lab_Level < nowaWlevel Then
                                                                assass_difficulty = 25
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            ' The modifiers compound. A column 16 value above 0
                                            ' doubles the difficulty. Meritocracy and democracy of
                                            ' 4 or more each multiply it by that value minus 2.
                                            ' Each of the three feats multiplies it by 1.5, with
                                            ' CInt rounding after each step.
                                            If lab_Nested > 0 Then
                                                assass_difficulty = assass_difficulty * 2
                                            End If
                                            If mast_meritocracy >= 4 Then
                                                assass_difficulty = assass_difficulty * (mast_meritocracy - 2)
                                            End If
                                            If mast_democracy >= 4 Then
                                                assass_difficulty = assass_difficulty * (mast_democracy - 2)
                                            End If
                                            If target_Oligarch > -1 Then
                                                assass_difficulty = CInt(assass_difficulty * 1.5)
                                            End If
                                            If target_tyrant > -1 Then
                                                assass_difficulty = CInt(assass_difficulty * 1.5)
                                            End If
                                            If target_sadist > -1 Then
                                                assass_difficulty = CInt(assass_difficulty * 1.5)
                                            End If
                                            ' The level gap adjusts the result last. A gap of 1
                                            ' halves it, a gap of 2 leaves it, a gap of 3 or more
                                            ' multiplies it by 1.5, and no gap zeroes it. Example:
                                            ' a level 3 fanatic against a level 0 candidate with
                                            ' meritocracy 5 and the tyrant feat gives 20, then ×3
                                            ' = 60, then ×1.5 = 90, and the gap of 3 makes it 135.
                                            If lab_Level < nowaWlevel Then
                                                If lab_Level = (nowaWlevel - 1) Then
                                                    assass_difficulty = CInt(assass_difficulty / 2)
                                                Else
                                                    If lab_Level <> (nowaWlevel - 2) Then
                                                        If lab_Level < (nowaWlevel - 2) Then
                                                            assass_difficulty = CInt(assass_difficulty * 1.5)
                                                        End If
                                                    End If
                                                End If
                                            Else
                                                assass_difficulty = 0
                                            End If
                                            If assass_difficulty > 0 Then
                                                ' Each candidate with a positive difficulty is added
                                                ' once for this fanatic. The level gap goes into
                                                ' Data1 for the roll bonus below.
                                                assassinList.Add(oldAssass, assass_difficulty, nowaWlevel - lab_Level, 0, 0, 0, 0, True, False)
                                            End If

                                        End If
                                    End If
                                End If
                            Next


                            ' A Counter above -1 is the code's test for a non-empty list. One
                            ' candidate is drawn by weight with a seed from Next(0, 1000), so a
                            ' higher difficulty also makes a candidate more likely to be picked.
                            If assassinList.Counter > -1 Then
                                currVirtus = assassinList.GetRandomSlotbasedOnWeightWithSeed(RandyNumber.Next(0, 1000))
                                oldAssass = assassinList.Id(currVirtus)
                                lastVirtus = assassinList.Weight(currVirtus)

                                ' The same difficulty then acts as the percent chance that an
                                ' attempt happens at all, since a draw from 1 to 100 must be below
                                ' it. A difficulty of 60 gives 59 in 100, and anything above 100
                                ' always triggers.
                                tempN = RandyNumber.Next(1, 101)
                                If tempN < lastVirtus Then
                                    Dim construct_Difficulty As Integer

                                    ' The fanatic's CheckHardcoded_SkillRoll with 40, plus 25 per
                                    ' level of gap, is compared with the target's roll with 10. A
                                    ' gap of 2 adds 50, and a tie counts as success.
                                    construct_Difficulty = game.EventRelatedObj.CheckHardcoded_SkillRoll(oldAssass, 10, False, 0, True, False, False, False, False, False)
                                    tempN = game.EventRelatedObj.CheckHardcoded_SkillRoll(nowaID, 40, False, 0, True, False, False, False, False, False)

                                    tempN = tempN + (assassinList.Data1(currVirtus) * 25)


                                    ' The year number is worked out as in the terror step, before
                                    ' the outcome is known, so both branches share it.
                                    Dim historyCenter As Integer = game.HandyFunctionsObj.GetStringListByID(game.Data.RuleVar(971))

                                    Dim variable As Integer

                                    'declare variable as integer

                                    variable = game.Data.StringListObj(historyCenter).GetHighestValue(0, False)
                                    variable = variable / 10 'divide by amount of rounds per year.
                                    If variable < 0 Then variable = 0
                                    variable = variable + 1
                                    If variable < 1 Then variable = 1

                                    If tempN >= construct_Difficulty Then
                                        Decsion = game.EventRelatedObj.GetLeaderName(nowaID, True) & " attempted to assassinate " & game.EventRelatedObj.GetLeaderName(oldAssass, True) & ". Because latter is seen as a potential traitor. Rolled " & tempN.ToString & " vs difficulty " & construct_Difficulty.ToString & ". SUCCESS!"

                                        game.EventRelatedObj.Helper_AddCinematic(variable, "Successful Assassination", Decsion, "", "shadow/complex1/fanaticAssasinSucces.jpg", 3, -1, Nothing, -1, -1, "", "")

                                        ' On success only the victim gets a "104" history row, and
                                        ' it is skipped when the victim's ID is not positive.
                                        If game.HandyFunctionsObj.useNewGfxVidcom("", -1) Then
                                            Dim realRound As Integer
                                            realRound = variable * 10
                                            If oldAssass > 0 Then
                                                game.Data.StringListObj(historyCenter).AddRowWithData(realRound.ToString, "", "", "104", "", "", "", "", oldAssass.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                            End If
                                        End If
                                        game.EventRelatedObj.Helper_AddDetailedReport(DetailType.RegimeNewsWithoutCinematic, regId, Decsion, -1)

                                        ' After the victim's advisor role is reset, its leader row
                                        ' is detached. Columns 5, 6 and 7 go to 0, column 25 to
                                        ' the current round and column 26 to regId, and then
                                        ' Helper_RemoveAllTraceOfLeader runs. nowaTitle holds
                                        ' FindRow's row index as text and is converted back when
                                        ' used as an index.
                                        game.EventRelatedObj.HelperResetAdvisorFor(oldAssass, False, regId)
                                        nowaTitle = game.Data.StringListObj(idLeaders).FindRow(0, oldAssass)
                                        game.Data.StringListObj(idLeaders).Data(nowaTitle, 5) = 0.ToString
                                        game.Data.StringListObj(idLeaders).Data(nowaTitle, 6) = 0.ToString
                                        game.Data.StringListObj(idLeaders).Data(nowaTitle, 7) = 0.ToString
                                        game.Data.StringListObj(idLeaders).Data(nowaTitle, 25) = game.Data.Round.ToString
                                        game.Data.StringListObj(idLeaders).Data(nowaTitle, 26) = regId.ToString
                                        game.EventRelatedObj.Helper_RemoveAllTraceOfLeader(oldAssass)
                                    Else
                                        ' On failure the report gives the same roll figures, only
                                        ' the fanatic is written to history, and the target's data
                                        ' is left untouched.
                                        Decsion = game.EventRelatedObj.GetLeaderName(nowaID, True) & " attempted to assassinate " & game.EventRelatedObj.GetLeaderName(oldAssass, True) & ". Because latter is seen as a potential traitor. Rolled " & tempN.ToString & " vs difficulty " & construct_Difficulty.ToString & ". FAILURE!"

                                        game.EventRelatedObj.Helper_AddCinematic(variable, "Failed Assassination", Decsion, "", "shadow/complex1/fanaticAssasinFailure.jpg", 3, -1, Nothing, -1, -1, "", "")

                                        If game.HandyFunctionsObj.useNewGfxVidcom("", -1) Then
                                            Dim realRound As Integer
                                            realRound = variable * 10
                                            If nowaID > 0 Then
                                                game.Data.StringListObj(historyCenter).AddRowWithData(realRound.ToString, "", "", "104", "", "", "", "", nowaID.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                                            End If
                                        End If
                                        game.EventRelatedObj.Helper_AddDetailedReport(DetailType.RegimeNewsWithoutCinematic, regId, Decsion, -1)
                                    End If
                                End If
                            End If

                        End If
                    End If

                End If

            Next
        End If

    End Sub
End Class
