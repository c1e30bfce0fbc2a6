' Carries out one regime slot declaring war on another or, with isJoinOnlyForTargetRegSlot set,
' folds a type-2 target into the declaring regime without a war. A war on a type-3 target that has
' an awake master is redirected to that master. Dice counts for happiness, loyalty and political
' damage and a fist percentage are summed from relation bands and pacts, then shrunk by autocracy,
' low virtus or feat 592. They are then rolled into percentage cuts to prestige, zones, leaders
' and unit morale. Pacts break both ways, pact allies of a type-1 target join in, and a type-2
' target's patron absorbs its zones, units, hexes and leader before the regime is removed.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' regSlot and targetRegSlot are RegimeObj slots, not regime IDs. When the war is redirected to
    ''' a master, targetRegSlot is reassigned inside the method. Passing intentional as True
    ''' suppresses the cinematic and the video row. isJoinOnlyForTargetRegSlot turns the call into a
    ''' peaceful absorption of a type-2 target by regSlot: no penalties are applied, no pacts are
    ''' broken and no allies are drawn in. For any other target type it changes no game data apart
    ''' from the cache flag.
    ''' </summary>
    Public Sub Helper_DeclareWar(ByVal regSlot As Integer, ByVal targetRegSlot As Integer, Optional ByVal intentional As Boolean = True, Optional ByVal isJoinOnlyForTargetRegSlot As Boolean = False)
        Dim zoneID As Integer
        Dim colValue As Integer
        Dim leaderRegimeID As Integer
        Dim popRegimeID As Integer
        Dim fistProfileIncrease As Integer
        Dim happinessDamage As Integer
        Dim historicalID As Integer
        Dim j As Integer
        Dim m As Integer
        Dim loyaltyDamage As Integer
        Dim masterID As Integer
        Dim otherRegSlot As Integer
        Dim isAI As Boolean
        Dim originalTargetID As Integer
        Dim dipPact As Integer
        Dim politicalDamage As Integer
        Dim protectorID As Integer
        Dim targetProtectorID As Integer
        Dim viaMaster As Boolean
        Dim clientMasterID As Integer
        Dim originalTargetSlot As Integer
        Dim regimeID As Integer
        Dim regimeType As Integer
        Dim upValue As Integer
        Dim reportText As String
        Dim s As String
        Dim leaderSLID As Integer
        Dim unitSLID As Integer
        Dim m_MemorialSL As Integer
        Dim ChapterSL As Integer
        Dim relationSLID As Integer
        Dim targetSLID As Integer
        Dim worldSLID As Integer
        Dim leaderID1 As Integer
        Dim tempValue As Integer
        Dim afterValue As Integer
        Dim beforeValue As Integer
        Dim diffValue As Integer
        Dim localAIChoice As Integer
        Dim targetRegimeID As Integer
        Dim targetType As Integer
        Dim howMuchHappinessRelDamage As Integer
        Dim howMuchLoyaltyDamage As Integer
        Dim howMuchPoliticalDamage As Integer
        Dim unitNr As Integer
        Dim zoneList As SimpleList
        Dim topZoneID As Integer
        Dim masterSlot As Integer
        Dim autoc As Integer
        Dim autocReduceHap As Integer
        Dim autocReduceLoy As Integer
        Dim autocReducePol As Integer
        Dim autocFactor As Single
        Dim vir As Integer
        Dim virReduceHap As Integer
        Dim virReduceLoy As Integer
        Dim virReducePol As Integer
        Dim virFactor As Single
        Dim moralityDrop As Integer
        Dim ownMasterID As Integer
        Dim ownProtectorID As Integer
        Dim startingRelation As Integer
        Dim targetMasterID As Integer
        Dim targetMasterSlot As Integer
        Dim cinematicNr As Integer
        Dim vidSLID As Integer
        Dim vidValue As Integer
        Dim vidRegimeID As Integer
        Dim cinematicNr2 As Integer
        Dim vidSLID2 As Integer
        Dim vidValue2 As Integer
        Dim vidRegimeID2 As Integer
        Dim ownPact As Integer
        Dim targetPact As Integer
        Dim allyRelation As Integer
        Dim allyDipRel As Integer
        Dim isClient As Boolean
        Dim newRelation As Integer
        Dim masterDipRel As Integer
        Dim zoneLoyalty As Integer
        Dim militancy As Integer
        Dim zonePop As Integer
        Dim rowName As String
        Dim zoneHistorySLID As Integer
        Dim zoneStateSLID As Integer
        Dim n As Integer
        Dim k As Integer
        Dim mapX As Integer
        Dim mapY As Integer

        ' Each fixed SE_Data ID is mapped through CheckStringlistID and GetStringListByID to an
        ' index into game.Data.StringListObj, and every read and write below goes through these
        ' seven indices. ChapterSL is keyed by regime ID in column 0. m_MemorialSL is keyed by
        ' regime ID plus a key name, and relationSLID by a pair of regime IDs plus a key name.
        ' worldSLID and targetSLID are keyed by zone ID, and leaderSLID rows carry the leader's
        ' regime ID in column 5.
        ChapterSL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0))
        m_MemorialSL = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 210, 0, 0))
        relationSLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 275, 0, 0))
        leaderSLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        worldSLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))
        unitSLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 198, 0, 0))
        targetSLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 160, 0, 0))

        ' Slots index RegimeObj while IDs key the string lists, and the method needs both because
        ' it writes to each. Column 1 of ChapterSL holds the regime type that steers every later
        ' branch. Type 1 lets pact allies join the war, type 2 leads to annexation by the target's
        ' patron, and type 3 may pass the war on to the master named in column 11.
        regimeID = game.Data.RegimeObj(regSlot).id
        regimeType = CInt(Val(game.Data.StringListObj(ChapterSL).GetData(0, regimeID, 1)))
        targetRegimeID = game.Data.RegimeObj(targetRegSlot).id
        targetType = CInt(Val(game.Data.StringListObj(ChapterSL).GetData(0, targetRegimeID, 1)))

        ' Cleared before any ownership, relation or population data is rewritten below.
        game.EditObj.se1_map_data3cache_set = False
        tempValue = CInt(Val(game.Data.StringListObj(ChapterSL).GetData(0, targetRegimeID, 1)))
        viaMaster = False
        ' Column 11 of ChapterSL holds the target's master ID. tempValue is a fresh read of the
        ' target type, used only by the redirect test that follows.
        clientMasterID = CInt(Val(game.Data.StringListObj(ChapterSL).GetData(0, targetRegimeID, 11)))
        originalTargetID = -1
        originalTargetSlot = -1
        ' Redirect rule: the war goes to the master instead when all of these hold: the target is
        ' type 3, its master ID resolves to a slot above 1, that master is not asleep, and the
        ' master is not the attacker. Example: regime 5 attacks type-3 regime 8 whose column 11
        ' holds 2, and the slot of regime 2 is awake. targetRegimeID becomes 2 and targetType
        ' becomes 1, while the slot and ID of regime 8 are kept so that war with 8 can also be set
        ' later.
        If tempValue = 3 And clientMasterID > 0 Then
            If game.HandyFunctionsObj.GetRegimeByID(clientMasterID) > 1 Then
                masterSlot = game.HandyFunctionsObj.GetRegimeByID(clientMasterID)
                If masterSlot > 0 Then
                    If game.Data.RegimeObj(masterSlot).Sleep = False Then
                        If regimeID <> clientMasterID Then
                            viaMaster = True
                            originalTargetSlot = targetRegSlot
                            originalTargetID = targetRegimeID
                            targetRegimeID = clientMasterID
                            targetType = 1
                            targetRegSlot = game.HandyFunctionsObj.GetRegimeByID(targetRegimeID)
                            tempValue = 1
                        End If
                    End If
                End If
            End If
        End If

        ' Read after the redirect, so this relation and everything banded from it refer to the
        ' actual target, which may be the master.
        upValue = CInt(Val(game.Data.StringListObj(relationSLID).GetData3(0, regimeID, 1, targetRegimeID, 2, "relation", 3)))

        ' The target's protector and master are captured here, before the war clean-up can clear
        ' them. Both the penalty tables and that clean-up compare against these copies, not
        ' against the stored fields.
        protectorID = CInt(Val(game.Data.StringListObj(m_MemorialSL).GetData2(0, targetRegimeID, 1, "protector", 2)))
        masterID = CInt(Val(game.Data.StringListObj(m_MemorialSL).GetData2(0, targetRegimeID, 1, "master", 2)))

        ' isAI is False only when the target type is at most 1 and the attacker's type is not 2, 3
        ' or 4. It chooses which penalty table applies. Whether a regime is computer-controlled is
        ' a separate matter, held in RegimeObj.AI.
        tempValue = CInt(Val(game.Data.StringListObj(ChapterSL).GetData(0, regimeID, 1)))
        isAI = False
        If targetType > 1 Then
            isAI = True
        End If
        If tempValue = 2 Or tempValue = 3 Or tempValue = 4 Then
            isAI = True
        End If

        ' Pact level toward the target. Only the branch where isAI is False prices it directly.
        ' The isAI branch replaces it with the pact toward the target's patron before using it.
        dipPact = CInt(Val(game.Data.StringListObj(relationSLID).GetData3(0, regimeID, 1, targetRegimeID, 2, "dipPact", 3)))
        reportText = ""

        ' Law 114 pulls the relation halfway toward 100 before banding, which moves it into a
        ' costlier band. For example, 40 becomes 70 and 90 becomes 95.
        If game.EventRelatedObj.Helper_HasLaw(114, regimeID) = True Then
            upValue = CInt((upValue + 100) / 2)
        End If

        ' Penalty sums are built only for a real war. In join-only mode they stay zero, so the
        ' reductions that follow run but change nothing.
        If isJoinOnlyForTargetRegSlot = False Then
            If isAI = True Then
                ' dipClear is written as 1 in both directions, whatever it held before.
                game.Data.StringListObj(relationSLID).SetData3(0, regimeID, 1, targetRegimeID, 2, "dipClear", 3, 1, True)
                game.Data.StringListObj(relationSLID).SetData3(0, targetRegimeID, 1, regimeID, 2, "dipClear", 3, 1, True)

                s = ""
                ' This first table bands the relation with the target itself. Bands are inclusive
                ' and contiguous from 0 to 999. A value outside that range matches none of them;
                ' the band variables then still hold their initial zero, so nothing is added.
                ' Example: relation 75 falls in 71–90 and gives 1 happiness die plus a 15% fist
                ' increase.
                If upValue >= 0 And upValue <= 30 Then
                    howMuchHappinessRelDamage = 0
                    howMuchLoyaltyDamage = 0
                    howMuchPoliticalDamage = 0
                    localAIChoice = 3
                    s = "very low"
                End If
                If upValue >= 31 And upValue <= 40 Then
                    howMuchHappinessRelDamage = 0
                    howMuchLoyaltyDamage = 0
                    howMuchPoliticalDamage = 0
                    localAIChoice = 6
                    s = "low"
                End If
                If upValue >= 41 And upValue <= 50 Then
                    howMuchHappinessRelDamage = 0
                    howMuchLoyaltyDamage = 0
                    howMuchPoliticalDamage = 0
                    localAIChoice = 9
                    s = "average"
                End If
                If upValue >= 51 And upValue <= 70 Then
                    howMuchHappinessRelDamage = 1
                    howMuchLoyaltyDamage = 0
                    howMuchPoliticalDamage = 0
                    localAIChoice = 12
                    s = "good"
                End If
                If upValue >= 71 And upValue <= 90 Then
                    howMuchHappinessRelDamage = 1
                    howMuchLoyaltyDamage = 0
                    howMuchPoliticalDamage = 0
                    localAIChoice = 15
                    s = "very good"
                End If
                If upValue >= 91 And upValue <= 999 Then
                    howMuchHappinessRelDamage = 2
                    howMuchLoyaltyDamage = 1
                    howMuchPoliticalDamage = 0
                    localAIChoice = 18
                    s = "excellent"
                End If
                ' Running totals: the three damage figures count dice that are rolled later, while
                ' fistProfileIncrease is a percentage. Every table below adds into these same four
                ' totals.
                happinessDamage = happinessDamage + howMuchHappinessRelDamage
                loyaltyDamage = loyaltyDamage + howMuchLoyaltyDamage
                politicalDamage = politicalDamage + howMuchPoliticalDamage
                fistProfileIncrease = fistProfileIncrease + localAIChoice

                ' The band variables are zeroed after each table, so a later table that matches
                ' nothing cannot re-add the previous table's figures.
                howMuchHappinessRelDamage = 0
                howMuchLoyaltyDamage = 0
                howMuchPoliticalDamage = 0
                localAIChoice = 0
                s = ""

                ' Sets the fallout for attacking one's own client (12/8/8 dice, fist 10) or one's
                ' own protectorate (8/4/4 dice, fist 5). These figures are not added here. They
                ' are added by the final accumulation after the patron block only when that block
                ' is skipped. That is the case when the attacker is the master, or when it is the
                ' protector standing in because there is no master.
                If isAI And masterID = regimeID Then
                    howMuchHappinessRelDamage = 12
                    howMuchLoyaltyDamage = 8
                    howMuchPoliticalDamage = 8
                    localAIChoice = 10
                    s = "Invading a client state of which you are the master causes a lot of fallout."
                ElseIf isAI And protectorID = regimeID Then
                    howMuchHappinessRelDamage = 8
                    howMuchLoyaltyDamage = 4
                    howMuchPoliticalDamage = 4
                    localAIChoice = 5
                    s = "Invading a protectorate of which you are the protector causes fallout."
                End If

                ' s is rebuilt as a note naming the target's patron. A protector replaces masterID
                ' only when there is no master, so from this point masterID means the patron, and
                ' the later clean-up compares against this value.
                s = ""
                If masterID > 0 Then
                    s = s & "This minor is a client of " & game.Data.RegimeObj(game.HandyFunctionsObj.GetRegimeByID(masterID)).Name & "." & vbCrLf
                End If
                If protectorID > 0 And masterID < 1 Then
                    masterID = protectorID
                    s = s & "This minor is protected by " & game.Data.RegimeObj(game.HandyFunctionsObj.GetRegimeByID(masterID)).Name & "." & vbCrLf
                End If
                ' Attacking a minor that belongs to some other regime is priced by the attacker's
                ' relation and pact with that patron. It uses a steeper table in ten-point bands,
                ' reaching 16/8/2 dice and 30% fist. Example: relation 85 with the patron gives 12
                ' happiness dice, 4 loyalty dice, 1 political die and 27%.
                If masterID > 0 And masterID <> regimeID Then

                    reportText = reportText & vbCrLf & s

                    ' upValue and dipPact now hold the attacker-to-patron values. The relation
                    ' with the target itself is not used again in this branch.
                    upValue = CInt(Val(game.Data.StringListObj(relationSLID).GetData3(0, regimeID, 1, masterID, 2, "relation", 3)))
                    dipPact = CInt(Val(game.Data.StringListObj(relationSLID).GetData3(0, regimeID, 1, masterID, 2, "dipPact", 3)))

                    howMuchHappinessRelDamage = 0
                    howMuchLoyaltyDamage = 0
                    howMuchPoliticalDamage = 0
                    localAIChoice = 0
                    s = ""

                    s = ""
                    If upValue >= 0 And upValue <= 10 Then
                        howMuchHappinessRelDamage = 0
                        howMuchLoyaltyDamage = 0
                        howMuchPoliticalDamage = 0
                        localAIChoice = 3
                        s = ""
                    End If
                    If upValue >= 11 And upValue <= 20 Then
                        howMuchHappinessRelDamage = 0
                        howMuchLoyaltyDamage = 0
                        howMuchPoliticalDamage = 0
                        localAIChoice = 6
                        s = ""
                    End If
                    If upValue >= 21 And upValue <= 30 Then
                        howMuchHappinessRelDamage = 0
                        howMuchLoyaltyDamage = 0
                        howMuchPoliticalDamage = 0
                        localAIChoice = 9
                        s = ""
                    End If
                    If upValue >= 31 And upValue <= 40 Then
                        howMuchHappinessRelDamage = 1
                        howMuchLoyaltyDamage = 0
                        howMuchPoliticalDamage = 0
                        localAIChoice = 12
                        s = ""
                    End If
                    If upValue >= 41 And upValue <= 50 Then
                        howMuchHappinessRelDamage = 1
                        howMuchLoyaltyDamage = 0
                        howMuchPoliticalDamage = 0
                        localAIChoice = 15
                        s = ""
                    End If
                    If upValue >= 51 And upValue <= 60 Then
                        howMuchHappinessRelDamage = 2
                        howMuchLoyaltyDamage = 1
                        howMuchPoliticalDamage = 0
                        localAIChoice = 18
                        s = ""
                    End If
                    If upValue >= 61 And upValue <= 70 Then
                        howMuchHappinessRelDamage = 4
                        howMuchLoyaltyDamage = 1
                        howMuchPoliticalDamage = 0
                        localAIChoice = 21
                        s = ""
                    End If
                    If upValue >= 71 And upValue <= 80 Then
                        howMuchHappinessRelDamage = 8
                        howMuchLoyaltyDamage = 2
                        howMuchPoliticalDamage = 1
                        localAIChoice = 24
                        s = ""
                    End If
                    If upValue >= 81 And upValue <= 90 Then
                        howMuchHappinessRelDamage = 12
                        howMuchLoyaltyDamage = 4
                        howMuchPoliticalDamage = 1
                        localAIChoice = 27
                        s = ""
                    End If
                    If upValue >= 91 And upValue <= 999 Then
                        howMuchHappinessRelDamage = 16
                        howMuchLoyaltyDamage = 8
                        howMuchPoliticalDamage = 2
                        localAIChoice = 30
                        s = ""
                    End If

                    ' Each non-zero figure from the relation band adds one line to reportText. The
                    ' lines are written before the figures are added to the totals.
                    If howMuchHappinessRelDamage > 0 Then
                        reportText = reportText & "Relation level is " & s & " and gives you " & howMuchHappinessRelDamage.ToString & "d6 of happiness damage if you invade." & vbCrLf
                    End If
                    If howMuchLoyaltyDamage > 0 Then
                        reportText = reportText & "Relation level is " & s & " and gives you " & howMuchLoyaltyDamage.ToString & "d6 of loyalty damage if you invade." & vbCrLf
                    End If
                    If howMuchPoliticalDamage > 0 Then
                        reportText = reportText & "Relation level is " & s & " and gives you " & howMuchPoliticalDamage.ToString & "d6 of political damage if you invade." & vbCrLf
                    End If
                    If localAIChoice > 0 Then
                        reportText = reportText & "Relation level is " & s & " and increases " & localAIChoice.ToString & "% increase of Fist profile." & vbCrLf
                    End If

                    happinessDamage = happinessDamage + howMuchHappinessRelDamage
                    loyaltyDamage = loyaltyDamage + howMuchLoyaltyDamage
                    politicalDamage = politicalDamage + howMuchPoliticalDamage
                    fistProfileIncrease = fistProfileIncrease + localAIChoice

                    howMuchHappinessRelDamage = 0
                    howMuchLoyaltyDamage = 0
                    howMuchPoliticalDamage = 0
                    localAIChoice = 0
                    s = ""
                    ' Pact with the patron: levels 1, 2 and 3 add 8/6/6, 10/8/9 and 12/10/12
                    ' happiness/loyalty/political dice and 15, 20 or 25% fist. Any other level
                    ' adds nothing and writes no text, because s stays empty.
                    If dipPact = 1 Then
                        howMuchHappinessRelDamage = 8
                        howMuchLoyaltyDamage = 6
                        howMuchPoliticalDamage = 6
                        localAIChoice = 15
                        s = "Invading a major regime with whom you have a non-agression treaty causes a lot of fallout."
                    ElseIf dipPact = 2 Then
                        howMuchHappinessRelDamage = 10
                        howMuchLoyaltyDamage = 8
                        howMuchPoliticalDamage = 9
                        localAIChoice = 20
                        s = "Invading a major regime with whom you have a friendship treaty causes a lot of fallout."
                    ElseIf dipPact = 3 Then
                        howMuchHappinessRelDamage = 12
                        howMuchLoyaltyDamage = 10
                        howMuchPoliticalDamage = 12
                        localAIChoice = 25
                        s = "Invading a major regime with whom you have a victory treaty causes a lot of fallout."
                    End If

                    If s.Length > 0 Then
                        reportText = reportText & s

                        If howMuchHappinessRelDamage > 0 Then
                            reportText = reportText & " Gives you " & howMuchHappinessRelDamage.ToString & "d6 of happiness/leader relation damage if you invade." & vbCrLf
                        End If
                        If howMuchLoyaltyDamage > 0 Then
                            reportText = reportText & " Gives you " & howMuchLoyaltyDamage.ToString & "d6 of loyalty damage if you invade." & vbCrLf
                        End If
                        If howMuchPoliticalDamage > 0 Then
                            reportText = reportText & " Gives you " & howMuchPoliticalDamage.ToString & "d6 of political damage if you invade." & vbCrLf
                        End If
                        If localAIChoice > 0 Then
                            reportText = reportText & " And increases " & localAIChoice.ToString & "% increase of Fist profile." & vbCrLf
                        End If
                    End If

                    ' The pact figures are added here and then zeroed, so the accumulation after
                    ' this block adds nothing for this branch.
                    happinessDamage = happinessDamage + howMuchHappinessRelDamage
                    loyaltyDamage = loyaltyDamage + howMuchLoyaltyDamage
                    politicalDamage = politicalDamage + howMuchPoliticalDamage
                    fistProfileIncrease = fistProfileIncrease + localAIChoice

                    howMuchHappinessRelDamage = 0
                    howMuchLoyaltyDamage = 0
                    howMuchPoliticalDamage = 0
                    localAIChoice = 0
                    s = ""

                End If

                ' Adds whatever the band variables still hold. This is the own-client or
                ' own-protectorate fallout when the patron block was skipped; otherwise it is
                ' zeros, because that block ends by resetting them.
                happinessDamage = happinessDamage + howMuchHappinessRelDamage
                loyaltyDamage = loyaltyDamage + howMuchLoyaltyDamage
                politicalDamage = politicalDamage + howMuchPoliticalDamage
                fistProfileIncrease = fistProfileIncrease + localAIChoice
            Else
                ' Branch where neither type test set isAI. It applies the same ten-point table to
                ' the relation with the target directly and writes no report lines. Example:
                ' relation 55 gives 2 happiness dice, 1 loyalty die and 18%. Added to a friendship
                ' pact (level 2), the totals become 12, 9 and 9 dice and 38%.
                s = ""
                If upValue >= 0 And upValue <= 10 Then
                    howMuchHappinessRelDamage = 0
                    howMuchLoyaltyDamage = 0
                    howMuchPoliticalDamage = 0
                    localAIChoice = 3
                    s = ""
                End If
                If upValue >= 11 And upValue <= 20 Then
                    howMuchHappinessRelDamage = 0
                    howMuchLoyaltyDamage = 0
                    howMuchPoliticalDamage = 0
                    localAIChoice = 6
                    s = ""
                End If
                If upValue >= 21 And upValue <= 30 Then
                    howMuchHappinessRelDamage = 0
                    howMuchLoyaltyDamage = 0
                    howMuchPoliticalDamage = 0
                    localAIChoice = 9
                    s = ""
                End If
                If upValue >= 31 And upValue <= 40 Then
                    howMuchHappinessRelDamage = 1
                    howMuchLoyaltyDamage = 0
                    howMuchPoliticalDamage = 0
                    localAIChoice = 12
                    s = ""
                End If
                If upValue >= 41 And upValue <= 50 Then
                    howMuchHappinessRelDamage = 1
                    howMuchLoyaltyDamage = 0
                    howMuchPoliticalDamage = 0
                    localAIChoice = 15
                    s = ""
                End If
                If upValue >= 51 And upValue <= 60 Then
                    howMuchHappinessRelDamage = 2
                    howMuchLoyaltyDamage = 1
                    howMuchPoliticalDamage = 0
                    localAIChoice = 18
                    s = ""
                End If
                If upValue >= 61 And upValue <= 70 Then
                    howMuchHappinessRelDamage = 4
                    howMuchLoyaltyDamage = 1
                    howMuchPoliticalDamage = 0
                    localAIChoice = 21
                    s = ""
                End If
                If upValue >= 71 And upValue <= 80 Then
                    howMuchHappinessRelDamage = 8
                    howMuchLoyaltyDamage = 2
                    howMuchPoliticalDamage = 1
                    localAIChoice = 24
                    s = ""
                End If
                If upValue >= 81 And upValue <= 90 Then
                    howMuchHappinessRelDamage = 12
                    howMuchLoyaltyDamage = 4
                    howMuchPoliticalDamage = 1
                    localAIChoice = 27
                    s = ""
                End If
                If upValue >= 91 And upValue <= 999 Then
                    howMuchHappinessRelDamage = 16
                    howMuchLoyaltyDamage = 8
                    howMuchPoliticalDamage = 2
                    localAIChoice = 30
                    s = ""
                End If
                happinessDamage = happinessDamage + howMuchHappinessRelDamage
                loyaltyDamage = loyaltyDamage + howMuchLoyaltyDamage
                politicalDamage = politicalDamage + howMuchPoliticalDamage
                fistProfileIncrease = fistProfileIncrease + localAIChoice

                howMuchHappinessRelDamage = 0
                howMuchLoyaltyDamage = 0
                howMuchPoliticalDamage = 0
                localAIChoice = 0
                s = ""
                ' Pact with the target itself, using the same figures as the patron pact table but
                ' without any report text.
                If dipPact = 1 Then
                    howMuchHappinessRelDamage = 8
                    howMuchLoyaltyDamage = 6
                    howMuchPoliticalDamage = 6
                    localAIChoice = 15
                    s = "Invading a major regime with whom you have a non-agression treaty causes a lot of fallout."
                ElseIf dipPact = 2 Then
                    howMuchHappinessRelDamage = 10
                    howMuchLoyaltyDamage = 8
                    howMuchPoliticalDamage = 9
                    localAIChoice = 20
                    s = "Invading a major regime with whom you have a friendship treaty causes a lot of fallout."
                ElseIf dipPact = 3 Then
                    howMuchHappinessRelDamage = 12
                    howMuchLoyaltyDamage = 10
                    howMuchPoliticalDamage = 12
                    localAIChoice = 25
                    s = "Invading a major regime with whom you have a victory treaty causes a lot of fallout."
                End If

                happinessDamage = happinessDamage + howMuchHappinessRelDamage
                loyaltyDamage = loyaltyDamage + howMuchLoyaltyDamage
                politicalDamage = politicalDamage + howMuchPoliticalDamage
                fistProfileIncrease = fistProfileIncrease + localAIChoice
            End If
        End If

        ' Autocracy reductions apply only when game.Data.Designer reads at least 139. Above
        ' autocracy 40, the fraction (autocracy − 40) / 40, capped at 1, is taken from each dice
        ' count, rounded down. Example: autocracy 60 gives 0.5, so 13 happiness dice lose 6 and 7
        ' remain. At 80 or more, every die is removed.
        If CInt(Val(game.Data.Designer)) >= 139 Then
            autoc = CInt(Val(game.Data.StringListObj(m_MemorialSL).GetData2(0, regimeID, 1, "autocracy", 2)))
            If autoc > 40 Then
                autocFactor = CSng((autoc - 40) / 40)
                If autocFactor > 1 Then
                    autocFactor = 1
                End If
                autocReduceHap = CInt(Math.Floor(happinessDamage * autocFactor))
                happinessDamage = happinessDamage - autocReduceHap
                autocReduceLoy = CInt(Math.Floor(loyaltyDamage * autocFactor))
                loyaltyDamage = loyaltyDamage - autocReduceLoy
                autocReducePol = CInt(Math.Floor(politicalDamage * autocFactor))
                politicalDamage = politicalDamage - autocReducePol
                If autocReduceHap > 0 Or autocReduceLoy > 0 Or autocReducePol > 0 Then
                    reportText = reportText & vbCrLf
                    reportText = reportText & "Autocracy (" & autoc.ToString & ") Reductions: " & vbCrLf
                    reportText = reportText & "• Happiness/relation damage reduced with " & autocReduceHap.ToString & " dice." & vbCrLf
                    reportText = reportText & "• Loyalty damage reduced with " & autocReduceLoy.ToString & " dice." & vbCrLf
                    reportText = reportText & "• Political damage reduced with " & autocReducePol.ToString & " dice." & vbCrLf
                End If
            End If
        End If
        ' Low virtus cuts the dice further, after autocracy, so the two reductions compound. The
        ' fraction is (700 − virtus) / 700, capped at 1 for a negative virtus. Example: virtus 350
        ' gives 0.5, which turns the 7 dice left above into 4 (3 removed). A virtus of 700 or more
        ' removes nothing.
        If game.EventRelatedObj.Helper_PolticsEnabled() = True Then
            vir = CInt(Val(game.Data.StringListObj(m_MemorialSL).GetData2(0, regimeID, 1, "virtus", 2)))
            If vir < 700 Then
                virFactor = CSng((700 - vir) / 700)
                If virFactor > 1 Then
                    virFactor = 1
                End If
                virReduceHap = CInt(Math.Floor(happinessDamage * virFactor))
                happinessDamage = happinessDamage - virReduceHap
                virReduceLoy = CInt(Math.Floor(loyaltyDamage * virFactor))
                loyaltyDamage = loyaltyDamage - virReduceLoy
                virReducePol = CInt(Math.Floor(politicalDamage * virFactor))
                politicalDamage = politicalDamage - virReducePol
                If virReduceHap > 0 Or virReduceLoy > 0 Or virReducePol > 0 Then
                    reportText = reportText & vbCrLf
                    reportText = reportText & "Low Virtus Cynicism (" & vir.ToString & ") Reductions: " & vbCrLf
                    reportText = reportText & "• Happiness/relation damage reduced with " & virReduceHap.ToString & " dice." & vbCrLf
                    reportText = reportText & "• Loyalty damage reduced with " & virReduceLoy.ToString & " dice." & vbCrLf
                    reportText = reportText & "• Political damage reduced with " & virReducePol.ToString & " dice." & vbCrLf
                End If
            End If
        End If
        ' The feat check comes after both reductions, so it overrides them and leaves zero dice.
        ' The fist increase is not touched and still applies.
        If game.EventRelatedObj.CheckHardHasRegimeFeat(regimeID, 592) > 0 Then
            happinessDamage = 0
            loyaltyDamage = 0
            politicalDamage = 0

            reportText = reportText & vbCrLf
            reportText = reportText & "War without Consequences Regime Feat nullifies negative effects completely." & vbCrLf
        End If

        ' Every state change of the war itself is skipped in join-only mode. Only the type-2
        ' annexation block further down runs then.
        If isJoinOnlyForTargetRegSlot = False Then
            ' RegimeRel 0 is the at-war value used throughout this method. War is set both ways
            ' with the actual target. After a redirect it is also set with the original client, so
            ' the attacker ends up at war with both.
            game.Data.RegimeObj(regSlot).RegimeRel(targetRegSlot) = 0
            game.Data.RegimeObj(targetRegSlot).RegimeRel(regSlot) = 0
            If viaMaster And originalTargetSlot > 0 Then
                game.Data.RegimeObj(regSlot).RegimeRel(originalTargetSlot) = 0
                game.Data.RegimeObj(originalTargetSlot).RegimeRel(regSlot) = 0
            Else
                ' Without a redirect, a type-1 target's master from ChapterSL column 11 is also
                ' put at war, unless that master is the attacker. This source differs from the
                ' memorial "master" field read earlier.
                targetMasterID = CInt(Val(game.Data.StringListObj(ChapterSL).GetData(0, targetRegimeID, 11)))
                If targetMasterID > 0 AndAlso (targetMasterID <> regimeID And targetType = 1) Then
                    targetMasterSlot = game.HandyFunctionsObj.GetRegimeByID(targetMasterID)
                    If targetMasterSlot > 0 Then
                        game.Data.RegimeObj(regSlot).RegimeRel(targetMasterSlot) = 0
                        game.Data.RegimeObj(targetMasterSlot).RegimeRel(regSlot) = 0
                    End If
                End If
            End If

            ' Sleep is cleared for computer-controlled regimes on either side. A sleeping master
            ' was already excluded from the redirect test above.
            If game.Data.RegimeObj(targetRegSlot).AI = True Then
                game.Data.RegimeObj(targetRegSlot).Sleep = False
            End If
            If game.Data.RegimeObj(regSlot).AI = True Then
                game.Data.RegimeObj(regSlot).Sleep = False
            End If

            ' Political Power Damage
            tempValue = game.EventRelatedObj.Helper_RollDice(10, politicalDamage)
            ' The political roll is a percentage. afterValue keeps it for the prestige step,
            ' because tempValue is reused for the later rolls.
            afterValue = tempValue
            If tempValue > 0 Then
                localTempText = localTempText & "Political damage is -" & tempValue.ToString & "%." & vbCrLf
            End If

            ' Word / Prestige Damage
            beforeValue = CInt(Val(game.Data.StringListObj(m_MemorialSL).GetData2(0, regimeID, 1, "word", 2)))
            diffValue = CInt(Val(game.Data.StringListObj(m_MemorialSL).GetData2(0, regimeID, 1, "prestigeDamage", 2)))

            ' Word drops by the rolled percentage, rounded, and never below 1: word 200 with a
            ' roll of 15 becomes 170. prestigeDamage grows by the helper's result and is capped at
            ' 100.
            beforeValue = beforeValue - CInt(beforeValue * tempValue / 100)
            diffValue = diffValue + Helper_GetInversePercentage(diffValue, afterValue, 100)

            If beforeValue < 1 Then
                beforeValue = 1
            End If
            If diffValue > 100 Then
                diffValue = 100
            End If
            game.Data.StringListObj(m_MemorialSL).SetData2(0, regimeID, 1, "word", 2, beforeValue, False)
            game.Data.StringListObj(m_MemorialSL).SetData2(0, regimeID, 1, "prestigeDamage", 2, diffValue, True)

            ' Diplomatic pacts removal
            game.Data.StringListObj(relationSLID).SetData3(0, regimeID, 1, targetRegimeID, 2, "dipPact", 3, 0, False)
            game.Data.StringListObj(relationSLID).SetData3(0, targetRegimeID, 1, regimeID, 2, "dipPact", 3, 0, False)
            game.Data.StringListObj(relationSLID).SetData3(0, regimeID, 1, targetRegimeID, 2, "dipRes", 3, 0, False)
            game.Data.StringListObj(relationSLID).SetData3(0, targetRegimeID, 1, regimeID, 2, "dipRes", 3, 0, False)
            game.Data.StringListObj(relationSLID).SetData3(0, regimeID, 1, targetRegimeID, 2, "dipTrade", 3, 0, False)
            game.Data.StringListObj(relationSLID).SetData3(0, targetRegimeID, 1, regimeID, 2, "dipTrade", 3, 0, False)

            ' dipRel is capped at 1 from above and written to both directions from the attacker's
            ' side. For example, 4 becomes 1, while 0 or a negative value is kept as it is.
            startingRelation = CInt(Val(game.Data.StringListObj(relationSLID).GetData3(0, regimeID, 1, targetRegimeID, 2, "dipRel", 3)))
            If startingRelation >= 1 Then
                startingRelation = 1
            End If

            game.Data.StringListObj(relationSLID).SetData3(0, regimeID, 1, targetRegimeID, 2, "dipRel", 3, startingRelation, False)
            game.Data.StringListObj(relationSLID).SetData3(0, targetRegimeID, 1, regimeID, 2, "dipRel", 3, startingRelation, False)

            ' If the protector regime is attacking the target regime then clear the value
            If protectorID = regimeID Then
                ' Compares against the copies taken before the penalty tables. Clearing these
                ' fields matters later: the type-2 annexation block rereads them, so it finds no
                ' patron when the attacker was that patron, and no transfer happens.
                game.Data.StringListObj(m_MemorialSL).SetData2(0, targetRegimeID, 1, "protector", 2, 0, False)
            End If
            If masterID = regimeID Then
                game.Data.StringListObj(m_MemorialSL).SetData2(0, targetRegimeID, 1, "master", 2, 0, False)
            End If

            ' The reverse link is broken too. If the attacker was itself protected by, or a client
            ' of, the target, those fields on the attacker are cleared.
            ownProtectorID = CInt(Val(game.Data.StringListObj(m_MemorialSL).GetData2(0, regimeID, 1, "protector", 2)))
            ownMasterID = CInt(Val(game.Data.StringListObj(m_MemorialSL).GetData2(0, regimeID, 1, "master", 2)))
            If ownProtectorID = targetRegimeID Then
                game.Data.StringListObj(m_MemorialSL).SetData2(0, regimeID, 1, "protector", 2, 0, False)
            End If
            If ownMasterID = targetRegimeID Then
                game.Data.StringListObj(m_MemorialSL).SetData2(0, regimeID, 1, "master", 2, 0, False)
            End If

            moralityDrop = 0

            ' Happiness Damage
            tempValue = game.EventRelatedObj.Helper_RollDice(10, happinessDamage)
            ' The happiness roll, as a percentage, is applied below to zones, leaders and unit
            ' morale. Each value is reduced proportionally, rounded, and floored at 1.
            If tempValue > 0 Then
                localTempText = localTempText & "Happiness/Relation damage is -" & tempValue.ToString & "%." & vbCrLf
            End If

            ' Zones are matched by population regime in worldSLID column 8, and both happiness
            ' keys in targetSLID drop by the same percentage. Example: popHapiness 60 with a 25%
            ' roll becomes 60 − 15 = 45.
            For j = 0 To game.Data.StringListObj(worldSLID).Length
                zoneID = CInt(Val(game.Data.StringListObj(worldSLID).Data(j, 0)))
                popRegimeID = CInt(Val(game.Data.StringListObj(worldSLID).Data(j, 8)))
                If popRegimeID = regimeID Then
                    afterValue = CInt(Val(game.Data.StringListObj(targetSLID).GetData2(0, zoneID, 1, "popHapiness", 2)))
                    afterValue = afterValue - CInt(afterValue * tempValue / 100)
                    If afterValue < 1 Then
                        afterValue = 1
                    End If
                    game.Data.StringListObj(targetSLID).SetData2(0, zoneID, 1, "popHapiness", 2, afterValue, True)
                    afterValue = CInt(Val(game.Data.StringListObj(targetSLID).GetData2(0, zoneID, 1, "workerHapiness", 2)))
                    afterValue = afterValue - CInt(afterValue * tempValue / 100)
                    If afterValue < 1 Then
                        afterValue = 1
                    End If
                    game.Data.StringListObj(targetSLID).SetData2(0, zoneID, 1, "workerHapiness", 2, afterValue, True)
                End If
            Next

            ' Column 20 of each of the attacker's leaders is cut by the same percentage, and the
            ' change is logged with its sign. The floor at 1 can make the change positive: a
            ' stored 0 becomes 1 and logs +1.
            For j = 0 To game.Data.StringListObj(leaderSLID).Length
                leaderID1 = CInt(Val(game.Data.StringListObj(leaderSLID).Data(j, 0)))
                afterValue = CInt(Val(game.Data.StringListObj(leaderSLID).Data(j, 20)))
                beforeValue = afterValue
                leaderRegimeID = CInt(Val(game.Data.StringListObj(leaderSLID).Data(j, 5)))
                If leaderRegimeID = regimeID Then
                    afterValue = afterValue - CInt(afterValue * tempValue / 100)
                    If afterValue < 1 Then
                        afterValue = 1
                    End If
                    diffValue = afterValue - beforeValue
                    If diffValue < 0 Then
                        Helper_LeaderRelationLog(leaderID1, diffValue.ToString & " due to your declaration of war.")
                    End If
                    If diffValue > 0 Then
                        Helper_LeaderRelationLog(leaderID1, "+" & diffValue.ToString & " due to your declaration of war.")
                    End If

                    game.Data.StringListObj(leaderSLID).Data(j, 20) = afterValue.ToString
                End If
            Next

            ' Only units with PreDef −1 that belong to the attacker's slot are hit. Each
            ' subformation index in SFList is used to lower that SFObj's Mor by the percentage,
            ' never below 1. beforeValue is reused here as the subformation index.
            For j = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(j).PreDef = -1 And game.Data.UnitObj(j).Regime = regSlot Then
                    For m = 0 To game.Data.UnitObj(j).SFCount
                        beforeValue = game.Data.UnitObj(j).SFList(m)
                        afterValue = game.Data.SFObj(beforeValue).Mor
                        afterValue = afterValue - CInt(afterValue * tempValue / 100)
                        If afterValue < 1 Then
                            afterValue = 1
                        End If
                        game.Data.SFObj(beforeValue).Mor = afterValue
                    Next
                End If
            Next

            ' Loyalty Damage
            tempValue = game.EventRelatedObj.Helper_RollDice(10, loyaltyDamage)
            If tempValue > 0 Then
                localTempText = localTempText & "Loyalty damage is -" & tempValue.ToString & "%." & vbCrLf
            End If
            For j = 0 To game.Data.StringListObj(worldSLID).Length
                zoneID = CInt(Val(game.Data.StringListObj(worldSLID).Data(j, 0)))
                popRegimeID = CInt(Val(game.Data.StringListObj(worldSLID).Data(j, 8)))
                If popRegimeID = regimeID Then
                    afterValue = CInt(Val(game.Data.StringListObj(targetSLID).GetData2(0, zoneID, 1, "popLoyalty", 2)))
                    afterValue = afterValue - CInt(afterValue * tempValue / 100)
                    If afterValue < 1 Then
                        afterValue = 1
                    End If
                    game.Data.StringListObj(targetSLID).SetData2(0, zoneID, 1, "popLoyalty", 2, afterValue, True)
                End If
            Next

            For j = 0 To game.Data.StringListObj(leaderSLID).Length
                afterValue = CInt(Val(game.Data.StringListObj(leaderSLID).Data(j, 19)))
                leaderRegimeID = CInt(Val(game.Data.StringListObj(leaderSLID).Data(j, 5)))
                If leaderRegimeID = regimeID Then
                    afterValue = afterValue - CInt(afterValue * tempValue / 100)
                    If afterValue < 1 Then
                        afterValue = 1
                    End If
                    game.Data.StringListObj(leaderSLID).Data(j, 19) = afterValue.ToString
                End If
            Next

            ' Fist Profile Change
            tempValue = fistProfileIncrease
            ' The fist increase is not rolled. The summed percentage is passed to
            ' GetInversePercentage together with the current fist value, and the result is added.
            If tempValue > 0 Then
                localTempText = localTempText & "Fist profile increase with " & tempValue.ToString & "%." & vbCrLf
            End If
            afterValue = CInt(Val(game.Data.StringListObj(m_MemorialSL).GetData2(0, regimeID, 1, "fist", 2)))
            afterValue = afterValue + GetInversePercentage(afterValue, tempValue, 100)
            game.Data.StringListObj(m_MemorialSL).SetData2(0, regimeID, 1, "fist", 2, afterValue, False)

            ' Morality Change
            moralityDrop = moralityDrop + (-6 + fistProfileIncrease * 2)
            If moralityDrop < 0 Then
                moralityDrop = 0
            End If

            moralityDrop = moralityDrop + (happinessDamage * 4)
            If Helper_PolticsEnabled() And moralityDrop > 0 Then
                afterValue = CInt(Val(game.Data.StringListObj(m_MemorialSL).GetData2(0, regimeID, 1, "morality", 2)))
                afterValue = afterValue - moralityDrop
                localTempText = localTempText & "Morality went down with -" & moralityDrop.ToString & "." & vbCrLf
                game.Data.StringListObj(m_MemorialSL).SetData2(0, regimeID, 1, "morality", 2, afterValue, True)
            End If

            ' Notification for a human type-1 target. The cinematic and the video row are added
            ' only when the target holds the current turn and intentional is False. The detailed
            ' report is added in every case within this branch.
            If targetType = 1 Then
                If game.Data.RegimeObj(targetRegSlot).AI = False Then
                    reportText = game.Data.RegimeObj(regSlot).Name & " has violated our borders and declared war on us!"

                    vidSLID = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
                    ' The cinematic number follows the highest value in column 0 of the video list
                    ' named by RuleVar 971. Example: a highest value of 47 gives CInt(4.7) = 5,
                    ' then 6, and the added row stores 60.
                    cinematicNr = game.Data.StringListObj(vidSLID).GetHighestValue(0, False)
                    ' The clamps cover an empty or negative list: any highest value below 1 ends
                    ' as cinematic number 1.
                    If cinematicNr < 1 Then
                        cinematicNr = 0
                    End If
                    cinematicNr = CInt(cinematicNr / 10)
                    If cinematicNr < 0 Then
                        cinematicNr = 0
                    End If
                    cinematicNr = cinematicNr + 1
                    If cinematicNr < 1 Then
                        cinematicNr = 1
                    End If
                    If targetRegSlot = game.Data.Turn And intentional = False Then
                        Helper_AddCinematic(cinematicNr, "Declaration of War", reportText, "", "shadow/complex1/115.jpg", 3, -1, Nothing, -1, -1, "", "")
                    End If
                    If game.HandyFunctionsObj.useNewGfxVidcom("", -1) = True Then
                        If targetRegSlot = game.Data.Turn And intentional = False Then
                            vidValue = cinematicNr * 10
                            vidRegimeID = game.Data.RegimeObj(regSlot).id
                            If vidRegimeID > 0 Then
                                ' The new row stores cinematicNr × 10 in column 0, so the next
                                ' lookup continues from it (60 leads to 7 next time). It also
                                ' holds a fixed code in column 3 and the attacker's ID in column
                                ' 8.
                                game.Data.StringListObj(vidSLID).AddRowWithData(vidValue.ToString, "", "", "102", "", "", "", "", vidRegimeID.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            End If
                        End If
                    End If

                    Helper_AddDetailedReport(DetailType.DeclareWar, regimeID, reportText, targetRegimeID)
                End If
            ElseIf regimeType = 1 Then
                ' Reached only when the target is not type 1, for a human type-1 attacker. The
                ' wording depends on whether the attacker holds the current turn and intentional
                ' is False. The cinematic steps mirror the branch above, but the target's ID goes
                ' into the video row.
                If game.Data.RegimeObj(regSlot).AI = False Then

                    If regSlot = game.Data.Turn And intentional = False Then
                        reportText = "We have declared war on " & game.Data.RegimeObj(targetRegSlot).Name & "."
                    Else
                        reportText = game.Data.RegimeObj(targetRegSlot).Name & " has violated our borders and declared war on us!"
                    End If

                    vidSLID2 = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
                    cinematicNr2 = game.Data.StringListObj(vidSLID2).GetHighestValue(0, False)
                    If cinematicNr2 < 1 Then
                        cinematicNr2 = 0
                    End If
                    cinematicNr2 = CInt(cinematicNr2 / 10)
                    If cinematicNr2 < 0 Then
                        cinematicNr2 = 0
                    End If
                    cinematicNr2 = cinematicNr2 + 1
                    If cinematicNr2 < 1 Then
                        cinematicNr2 = 1
                    End If
                    If regSlot = game.Data.Turn And intentional = False Then
                        Helper_AddCinematic(cinematicNr2, "Declaration of War", reportText, "", "shadow/complex1/115.jpg", 3, -1, Nothing, -1, -1, "", "")
                    End If
                    If game.HandyFunctionsObj.useNewGfxVidcom("", -1) = True Then
                        If regSlot = game.Data.Turn And intentional = False Then
                            vidValue2 = cinematicNr2 * 10
                            vidRegimeID2 = game.Data.RegimeObj(targetRegSlot).id
                            If vidRegimeID2 > 0 Then
                                game.Data.StringListObj(vidSLID2).AddRowWithData(vidValue2.ToString, "", "", "102", "", "", "", "", vidRegimeID2.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            End If
                        End If
                    End If

                    ' The report is keyed to the target's ID first and the attacker's second, the
                    ' reverse of the branch above.
                    Helper_AddDetailedReport(DetailType.DeclareWar, targetRegimeID, reportText, regimeID)

                End If
            End If

        End If

        ' Pact allies join only for a type-1 target in a real war. Each other regime from slot 2
        ' upward that is not yet at war with the target (RegimeRel above 0) is checked. A pact of
        ' level 2 or 3 between it and the target drags it into war with the attacker.
        If targetType = 1 And isJoinOnlyForTargetRegSlot = False Then

            For j = 2 To game.Data.RegimeCounter

                If j <> regSlot And j <> targetRegSlot And game.Data.RegimeObj(j).RegimeRel(targetRegSlot) > 0 Then

                    ' masterID is reused here to hold the ally's ID. The type-2 block below
                    ' reloads it before using it.
                    masterID = game.Data.RegimeObj(j).id
                    otherRegSlot = j

                    targetPact = CInt(Val(game.Data.StringListObj(relationSLID).GetData3(0, game.Data.RegimeObj(targetRegSlot).id, 1, game.Data.RegimeObj(j).id, 2, "dippact", 3)))
                    ownPact = CInt(Val(game.Data.StringListObj(relationSLID).GetData3(0, game.Data.RegimeObj(regSlot).id, 1, game.Data.RegimeObj(j).id, 2, "dippact", 3)))
                    If targetPact >= 2 AndAlso isJoinOnlyForTargetRegSlot = False Then
                        reportText = game.Data.RegimeObj(targetRegSlot).Name & " was invaded by " & game.Data.RegimeObj(regSlot).Name
                        s = "We were invaded by " & game.Data.RegimeObj(regSlot).Name
                        If targetPact = 2 Then
                            reportText = reportText & ". As you know " & game.Data.RegimeObj(targetRegSlot).Name & " has a Friendship Pact with us."
                            s = s & ". " & game.Data.RegimeObj(j).Name & " has a Friendship Pact with us."
                        Else
                            reportText = reportText & ". As you know we have a Victory Pact with " & game.Data.RegimeObj(targetRegSlot).Name & "."
                            s = s & ". " & game.Data.RegimeObj(j).Name & " has a Victory Pact with us."
                        End If

                        ' ownPact changes only the wording: an ally that also has a pact with the
                        ' attacker still sides with the target.
                        If ownPact < 1 Then
                            reportText = reportText & " This obliged us to declare war on " & game.Data.RegimeObj(regSlot).Name & "."
                            s = s & " This obliged them to declare war on " & game.Data.RegimeObj(regSlot).Name & "."
                        Else
                            reportText = reportText & " However we also have made promises to " & game.Data.RegimeObj(regSlot).Name & ". However... seeing they are the aggressor we are obliged to support " & game.Data.RegimeObj(targetRegSlot).Name & "."
                            s = s & " Although having pacts with both sides, this obliged them to declare war on " & game.Data.RegimeObj(regSlot).Name & "."
                        End If
                        ' Two reports describe the same event, told apart by whose ID is passed
                        ' and by the last argument (0 and 1003). A third text, addressed to the
                        ' attacker, is appended to localTempText.
                        Helper_AddDetailedReport(DetailType.ForeignAffairs, targetRegimeID, reportText, masterID, 0)

                        Helper_AddDetailedReport(DetailType.ForeignAffairs, targetRegimeID, s, targetRegimeID, 1003)

                        reportText = ""
                        If targetPact = 2 Then
                            reportText = "Having a Friendship Pact with " & game.Data.RegimeObj(j).Name & "."
                        Else
                            reportText = "Having a Victory Pact with " & game.Data.RegimeObj(j).Name & "."
                        End If
                        reportText = reportText & " they got their support. We are now also at war with " & game.Data.RegimeObj(j).Name & "."

                        localTempText = localTempText & reportText

                        ' Math.Min(1, ownPact) keeps at most level 1 between attacker and ally: a
                        ' level-3 pact drops to 1, and no pact stays 0. If either side is
                        ' computer-controlled, the pact is zeroed anyway further down.
                        game.Data.StringListObj(relationSLID).SetData3(0, game.Data.RegimeObj(regSlot).id, 1, game.Data.RegimeObj(j).id, 2, "dippact", 3, Math.Min(1, ownPact), False)
                        game.Data.StringListObj(relationSLID).SetData3(0, game.Data.RegimeObj(j).id, 1, game.Data.RegimeObj(regSlot).id, 2, "dippact", 3, Math.Min(1, ownPact), False)

                        ' The relation is read from the ally's side, lowered by 30 with a floor of
                        ' 0, and written to both directions. For example, 45 becomes 15 and 20
                        ' becomes 0.
                        allyRelation = CInt(Val(game.Data.StringListObj(relationSLID).GetData3(0, masterID, 1, regimeID, 2, "relation", 3)))
                        allyRelation = allyRelation - 30
                        If allyRelation < 0 Then
                            allyRelation = 0
                        End If
                        game.Data.StringListObj(relationSLID).SetData3(0, masterID, 1, regimeID, 2, "relation", 3, allyRelation, False)
                        game.Data.StringListObj(relationSLID).SetData3(0, regimeID, 1, masterID, 2, "relation", 3, allyRelation, False)

                        game.Data.RegimeObj(regSlot).RegimeRel(otherRegSlot) = 0
                        game.Data.RegimeObj(otherRegSlot).RegimeRel(regSlot) = 0

                        ' When a computer-controlled regime is involved, the break is full, as for
                        ' the main target: pacts, dipRes and dipTrade are cleared and dipRel is
                        ' capped at 1.
                        If game.Data.RegimeObj(regSlot).AI Or game.Data.RegimeObj(otherRegSlot).AI Then
                            game.Data.StringListObj(relationSLID).SetData3(0, regimeID, 1, masterID, 2, "dipPact", 3, 0, False)
                            game.Data.StringListObj(relationSLID).SetData3(0, masterID, 1, regimeID, 2, "dipPact", 3, 0, False)
                            game.Data.StringListObj(relationSLID).SetData3(0, regimeID, 1, masterID, 2, "dipRes", 3, 0, False)
                            game.Data.StringListObj(relationSLID).SetData3(0, masterID, 1, regimeID, 2, "dipRes", 3, 0, False)
                            game.Data.StringListObj(relationSLID).SetData3(0, regimeID, 1, masterID, 2, "dipTrade", 3, 0, False)
                            game.Data.StringListObj(relationSLID).SetData3(0, masterID, 1, regimeID, 2, "dipTrade", 3, 0, False)

                            allyDipRel = CInt(Val(game.Data.StringListObj(relationSLID).GetData3(0, regimeID, 1, masterID, 2, "dipRel", 3)))
                            If allyDipRel >= 1 Then
                                allyDipRel = 1
                            End If
                            game.Data.StringListObj(relationSLID).SetData3(0, regimeID, 1, masterID, 2, "dipRel", 3, allyDipRel, False)
                            game.Data.StringListObj(relationSLID).SetData3(0, masterID, 1, regimeID, 2, "dipRel", 3, allyDipRel, False)
                        End If
                    End If
                End If
            Next
        End If

        ' Annexation of a type-2 target by its patron. The patron fields are reread here, after
        ' the war clean-up, and isClient is set only when a master, not a protector, exists. In
        ' join-only mode the attacker is forced to be the receiver.
        If targetType = 2 Then
            targetProtectorID = CInt(Val(game.Data.StringListObj(m_MemorialSL).GetData2(0, targetRegimeID, 1, "protector", 2)))
            masterID = CInt(Val(game.Data.StringListObj(m_MemorialSL).GetData2(0, targetRegimeID, 1, "master", 2)))
            If masterID > 0 Then
                isClient = True
            End If

            If targetProtectorID > 0 And masterID < 1 Then
                masterID = targetProtectorID
            End If

            If isJoinOnlyForTargetRegSlot = True Then
                masterID = regimeID
            End If

            ' Runs when a patron other than the attacker exists, or always in join-only mode.
            ' otherRegSlot becomes the receiving slot for zones, units, hexes and the leader.
            If masterID > 0 And (masterID <> regimeID Or isJoinOnlyForTargetRegSlot) Then

                otherRegSlot = game.HandyFunctionsObj.GetRegimeByID(masterID)
                If isJoinOnlyForTargetRegSlot = False Then
                    ' In a real war, the relation between attacker and patron drops by 30 (floor
                    ' 0) in both directions, and the two are put at war. Join-only skips both
                    ' steps.
                    newRelation = CInt(Val(game.Data.StringListObj(relationSLID).GetData3(0, masterID, 1, regimeID, 2, "relation", 3)))
                    newRelation = newRelation - 30
                    If newRelation < 0 Then
                        newRelation = 0
                    End If
                    game.Data.StringListObj(relationSLID).SetData3(0, masterID, 1, regimeID, 2, "relation", 3, newRelation, False)
                    game.Data.StringListObj(relationSLID).SetData3(0, regimeID, 1, masterID, 2, "relation", 3, newRelation, False)

                    If game.Data.RegimeObj(regSlot).AI Or game.Data.RegimeObj(otherRegSlot).AI Then
                        game.Data.StringListObj(relationSLID).SetData3(0, regimeID, 1, masterID, 2, "dipPact", 3, 0, False)
                        game.Data.StringListObj(relationSLID).SetData3(0, masterID, 1, regimeID, 2, "dipPact", 3, 0, False)
                        game.Data.StringListObj(relationSLID).SetData3(0, regimeID, 1, masterID, 2, "dipRes", 3, 0, False)
                        game.Data.StringListObj(relationSLID).SetData3(0, masterID, 1, regimeID, 2, "dipRes", 3, 0, False)
                        game.Data.StringListObj(relationSLID).SetData3(0, regimeID, 1, masterID, 2, "dipTrade", 3, 0, False)
                        game.Data.StringListObj(relationSLID).SetData3(0, masterID, 1, regimeID, 2, "dipTrade", 3, 0, False)

                        masterDipRel = CInt(Val(game.Data.StringListObj(relationSLID).GetData3(0, regimeID, 1, masterID, 2, "dipRel", 3)))
                        If masterDipRel >= 1 Then
                            masterDipRel = 1
                        End If
                        game.Data.StringListObj(relationSLID).SetData3(0, regimeID, 1, masterID, 2, "dipRel", 3, masterDipRel, False)
                        game.Data.StringListObj(relationSLID).SetData3(0, masterID, 1, regimeID, 2, "dipRel", 3, masterDipRel, False)
                    End If

                End If

                If isJoinOnlyForTargetRegSlot = False Then
                    game.Data.RegimeObj(regSlot).RegimeRel(otherRegSlot) = 0
                    game.Data.RegimeObj(otherRegSlot).RegimeRel(regSlot) = 0
                End If

                ' Transfer population to protectors side
                newRelation = CInt(Val(game.Data.StringListObj(relationSLID).GetData3(0, masterID, 1, targetRegimeID, 2, "relation", 3)))
                newRelation = newRelation + CInt((100 - newRelation) / 2)

                ' Zones are collected first, each with its popLoyalty as weight, because the
                ' worldSLID column being tested is rewritten in the next loop.
                zoneList = New SimpleList()
                For j = 0 To game.Data.StringListObj(worldSLID).Length
                    zoneID = CInt(Val(game.Data.StringListObj(worldSLID).Data(j, 0)))
                    popRegimeID = CInt(Val(game.Data.StringListObj(worldSLID).Data(j, 8)))
                    zoneLoyalty = CInt(Val(game.Data.StringListObj(targetSLID).GetData2(0, zoneID, 1, "popLoyalty", 2)))
                    If popRegimeID = targetRegimeID Then
                        zoneList.Add(zoneID, zoneLoyalty, 0, 0, 0, 0, 0, True, False)
                    End If
                Next

                ' Each collected zone gets the patron as its population regime and fresh values.
                ' Loyalty and both happiness keys are set to newRelation, and militancy to
                ' newRelation + (100 − newRelation) / 3, so 70 gives 80. popPoints and popCredits
                ' are set to pop, privateFood to twice pop, and cas to 0.
                For j = 0 To zoneList.Counter
                    zonePop = CInt(Val(game.Data.StringListObj(targetSLID).GetData2(0, zoneList.Id(j), 1, "pop", 2)))
                    game.Data.StringListObj(worldSLID).SetData(0, zoneList.Id(j), 8, masterID, False)
                    game.Data.StringListObj(targetSLID).SetData2(0, zoneList.Id(j), 1, "popLoyalty", 2, newRelation, False)
                    militancy = newRelation
                    militancy = militancy + CInt((100 - militancy) / 3)
                    game.Data.StringListObj(targetSLID).SetData2(0, zoneList.Id(j), 1, "militancy", 2, militancy, True)
                    game.Data.StringListObj(targetSLID).SetData2(0, zoneList.Id(j), 1, "popHapiness", 2, newRelation, True)
                    game.Data.StringListObj(targetSLID).SetData2(0, zoneList.Id(j), 1, "workerHapiness", 2, newRelation, True)
                    game.Data.StringListObj(targetSLID).SetData2(0, zoneList.Id(j), 1, "popPoints", 2, zonePop, True)
                    game.Data.StringListObj(targetSLID).SetData2(0, zoneList.Id(j), 1, "popCredits", 2, zonePop, True)
                    game.Data.StringListObj(targetSLID).SetData2(0, zoneList.Id(j), 1, "privateFood", 2, zonePop * 2, True)
                    game.Data.StringListObj(targetSLID).SetData2(0, zoneList.Id(j), 1, "cas", 2, 0, True)

                    zoneHistorySLID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 287, 0, 0))

                    ' Rows for the zone are removed from the end backwards, so RemoveRow does not
                    ' shift rows that are still to be visited.
                    For n = game.Data.StringListObj(zoneHistorySLID).Length To 0 Step -1
                        If CInt(Val(game.Data.StringListObj(zoneHistorySLID).Data(n, 0))) = zoneList.Id(j) Then
                            game.Data.StringListObj(zoneHistorySLID).RemoveRow(n)
                        End If
                    Next

                    ' Every targetSLID row of the zone is copied into the history list as zone ID,
                    ' key and number. These rows already hold the values written just above.
                    For k = 0 To game.Data.StringListObj(targetSLID).Length
                        zoneID = CInt(Val(game.Data.StringListObj(targetSLID).Data(k, 0)))
                        If zoneID = zoneList.Id(j) Then
                            rowName = game.Data.StringListObj(targetSLID).Data(k, 1)
                            colValue = CInt(Val(game.Data.StringListObj(targetSLID).Data(k, 2)))
                            game.Data.StringListObj(zoneHistorySLID).AddRowWithData(zoneID.ToString, rowName, colValue.ToString)
                        End If
                    Next

                    zoneStateSLID = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 289, 0, 0))

                    ' A zone without a row in the state list gets one with columns 1–11 set to 0.
                    ' An existing row is left untouched.
                    If game.Data.StringListObj(zoneStateSLID).FindRow(0, zoneList.Id(j)) = -1 Then
                        game.Data.StringListObj(zoneStateSLID).SetData(0, zoneList.Id(j), 1, 0, True)
                        game.Data.StringListObj(zoneStateSLID).SetData(0, zoneList.Id(j), 2, 0, True)
                        game.Data.StringListObj(zoneStateSLID).SetData(0, zoneList.Id(j), 3, 0, True)
                        game.Data.StringListObj(zoneStateSLID).SetData(0, zoneList.Id(j), 4, 0, True)
                        game.Data.StringListObj(zoneStateSLID).SetData(0, zoneList.Id(j), 5, 0, True)
                        game.Data.StringListObj(zoneStateSLID).SetData(0, zoneList.Id(j), 6, 0, True)
                        game.Data.StringListObj(zoneStateSLID).SetData(0, zoneList.Id(j), 7, 0, True)
                        game.Data.StringListObj(zoneStateSLID).SetData(0, zoneList.Id(j), 8, 0, True)
                        game.Data.StringListObj(zoneStateSLID).SetData(0, zoneList.Id(j), 9, 0, True)
                        game.Data.StringListObj(zoneStateSLID).SetData(0, zoneList.Id(j), 10, 0, True)
                        game.Data.StringListObj(zoneStateSLID).SetData(0, zoneList.Id(j), 11, 0, True)
                    End If
                Next

                ' transfer units only to protectors
                For unitNr = 0 To game.Data.UnitCounter
                    ' Every unit of the target changes slot, predefined or not. Only
                    ' non-predefined units with a historical entry (index 0 or above) also get
                    ' TempRegime set on that entry.
                    If game.Data.UnitObj(unitNr).Regime = targetRegSlot Then
                        If game.Data.UnitObj(unitNr).PreDef = -1 Then
                            historicalID = game.Data.UnitObj(unitNr).Historical
                            If historicalID > -1 Then
                                game.Data.HistoricalUnitObj(historicalID).TempRegime = otherRegSlot
                            End If
                        End If
                        game.Data.UnitObj(unitNr).Regime = otherRegSlot
                    End If
                Next

                ' When zones were collected, the first entry after ReverseSort becomes the
                ' governor's zone. The governor step is skipped if that zone ID is 0 or less, or
                ' if Helper_GetCharacterId returns no character for the target.
                If zoneList.Counter > -1 Then
                    zoneList.ReverseSort()
                    topZoneID = zoneList.Id(0)
                    If topZoneID > 0 Then
                        tempValue = Helper_GetCharacterId(targetRegimeID, 11, -1, -1, -1)
                        If tempValue > 0 Then
                            ' The leader row is rewritten: column 6 is set to 10 and column 7 to
                            ' the zone. Column 5, which the leader loops above match on, becomes
                            ' the new regime, and columns 19 and 20 are set to newRelation.
                            game.Data.StringListObj(leaderSLID).SetData(0, tempValue, 6, 10, False)
                            game.Data.StringListObj(leaderSLID).SetData(0, tempValue, 7, topZoneID, False)
                            game.Data.StringListObj(leaderSLID).SetData(0, tempValue, 5, masterID, False)
                            game.Data.StringListObj(leaderSLID).SetData(0, tempValue, 19, newRelation, False)
                            game.Data.StringListObj(leaderSLID).SetData(0, tempValue, 20, newRelation, False)

                            reportText = "When his country joined " & game.Data.RegimeObj(otherRegSlot).Name & ", became governor."
                            ' A history row for the leader records its ID, the current round, the
                            ' values 2 and 0, and the text.
                            game.Data.StringListObj(unitSLID).AddRowWithData(tempValue.ToString, game.Data.Round.ToString, (2).ToString, (0).ToString, reportText)
                        End If
                    End If
                End If

                ' Unit selection is cleared, since units have just changed owner.
                game.EditObj.UnitSelected = -1

                ' Reports for a real war only. One detailed report goes out with code 1001, and a
                ' summary is appended to localTempText. Both word the link as client state or
                ' protection depending on isClient.
                If isJoinOnlyForTargetRegSlot = False Then
                    reportText = game.Data.RegimeObj(targetRegSlot).Name & " was invaded by " & game.Data.RegimeObj(regSlot).Name
                    If isClient = True Then
                        reportText = reportText & ". As you know " & game.Data.RegimeObj(targetRegSlot).Name & " was a client state of ours."
                    Else
                        reportText = reportText & ". As you know we had offered protection to " & game.Data.RegimeObj(targetRegSlot).Name
                    End If
                    reportText = reportText & " and they have now subsequently joined us. Their former leader has become a zone governor. Their units are now under our command."

                    Helper_AddDetailedReport(DetailType.ForeignAffairs, targetRegimeID, reportText, masterID, 1001)

                    reportText = ""
                    If isClient = True Then
                        reportText = game.Data.RegimeObj(targetRegSlot).Name & " being a client state of " & game.Data.RegimeObj(otherRegSlot).Name
                    Else
                        reportText = game.Data.RegimeObj(targetRegSlot).Name & " being protected by " & game.Data.RegimeObj(otherRegSlot).Name
                    End If
                    reportText = reportText & " they joined them. We are now at war with " & game.Data.RegimeObj(otherRegSlot).Name & "."
                    localTempText = localTempText & reportText
                End If

                ' Land transfer
                For mapX = 0 To game.Data.MapObj(0).MapWidth
                    For mapY = 0 To game.Data.MapObj(0).MapHeight
                        If game.Data.MapObj(0).HexObj(mapX, mapY).Regime = targetRegSlot Then
                            game.Data.MapObj(0).HexObj(mapX, mapY).Regime = otherRegSlot
                            game.Data.MapObj(0).HexObj(mapX, mapY).APPenalty(otherRegSlot) = 0
                            game.Data.MapObj(0).HexObj(mapX, mapY).ReconPts(otherRegSlot) = 1
                            game.Data.MapObj(0).HexObj(mapX, mapY)(otherRegSlot) = 1
                        End If
                    Next
                Next
                ' Removal comes last because the zone, unit and hex loops above find the target's
                ' holdings by its slot or ID.
                Helper_RemoveRegime(targetRegSlot, -1)
            End If
        End If

    End Sub

End Class
