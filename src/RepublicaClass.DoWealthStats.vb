' Runs the per-turn household economy for every leader whose censustool row belongs to the regime
' whose turn it is, working only on string lists held in game.Data. DoWealthStats first builds
' five rankings of those leaders. It then makes two passes, ordinary group members first and group
' heads second, so that money members send reaches the head before the head is processed. In those
' passes it splits each leader's credits into consumption, dynasty and patronage transfers and
' three pots, and awards or decays SSP. Later blocks run in a fixed order: they sell, seize,
' liquidate, transform and buy SSF holdings in racID_main out of those pots, and pay part of the
' spending back to the population. Finally it shows one purchase or transformation as a cinematic
' and passes on or drops the holdings of leaders who just left the regime.
Partial Public Class RepublicaClass

    ''' <summary>
    ''' Each block reads columns written by the blocks before it, so their order matters: the pots
    ''' in columns 23 and 24 are refilled in the two-pass loop and then drawn down by the sale,
    ''' feudal, transformation and buying loops.
    ''' </summary>
    Public Sub DoWealthStats()

        ' Most locals are scratch values reused with different meanings from loop to loop; the
        ' comments at each use say what they hold there.
        Dim ran_s_var As Integer
        Dim recID_player As Integer
        Dim dynasty_id As Integer
        Dim exit_round As Integer
        Dim exit_regime As Integer
        Dim tempnum As Integer
        Dim tempnum2 As Integer
        Dim tempnum3 As Integer
        Dim tempnum4 As Integer
        Dim tempnum5 As Integer
        Dim tempnum6 As Integer
        Dim tempnum7 As Integer
        Dim tempnum8 As Integer
        Dim tempnum9 As Integer
        Dim tempnum10 As Integer
        Dim tempnum11 As Integer
        Dim tempnum12 As Integer
        Dim tempnum13 As Integer
        Dim tempnum14 As Integer
        Dim tempnum15 As Integer
        Dim tempnum16 As Integer
        Dim tempnum17 As Integer
        Dim tempnum18 As Integer
        Dim tempnum19 As Integer
        Dim tempnum20 As Integer
        Dim tempnum21 As Integer
        Dim tempnum22 As Integer
        Dim tempnum23 As Integer
        Dim tempnum24 As Integer
        Dim tempnum25 As Integer
        Dim tempnum26 As Integer
        Dim tempnum27 As Integer
        Dim tempnum28 As Integer
        Dim tempnum29 As Integer
        Dim tempnum30 As Integer
        Dim tempnum31 As Integer
        Dim tempnum32 As Integer
        Dim tempnum34 As Integer
        Dim tempnum37 As Integer
        Dim tempnum41 As Integer
        Dim tempnum43 As Integer
        Dim tempnum44 As Integer
        Dim tempnum45 As Integer
        Dim tempnum46 As Integer
        Dim tempnum47 As Integer
        Dim tempnum48 As Integer
        Dim tempvar As Integer
        Dim tempvar2 As Integer
        Dim tempvar3 As Integer
        Dim tempvar4 As Integer
        Dim tempvar5 As Integer
        Dim tempvar6 As Integer
        Dim tempvar7 As Integer
        Dim tempvar9 As Integer
        ' Credits spent in one phase, paid out to the population when that phase ends; it is reset
        ' to 0 before the transformation pass so each payout covers only its own phase.
        Dim total_spent As Integer
        Dim budget_s_var As Integer
        Dim corruption_s_var As Integer
        ' feat_leader, feat_ssf_id, feat_roll and feat_text track the one transformation or
        ' purchase with the highest random roll this turn; feat_roll starts at -1, so the first
        ' eligible event always takes it.
        Dim feat_leader As Integer
        Dim feat_ssf_id As Integer
        Dim feat_roll As Integer
        Dim feat_text As String
        ' Key strings passed with a number to CheckStringlistID to resolve the list IDs below.
        Dim facID_main As String = "SE_Data"
        Dim catID_politics As String = "SE_Politics"
        ' Chooses the randomised branches in the allocation and social-standing code; it is set to
        ' False before the loops and not changed in this method.
        Dim randomvariance As Boolean
        Dim dynasty_flag As Boolean
        Dim is_dynasty As Boolean
        Dim tempbool As Boolean
        Dim found_rebellion As Boolean
        Dim black_market_buy As Boolean
        Dim feudal_level As Integer
        Dim i As Integer
        Dim i2 As Integer
        Dim x As Integer
        Dim loop_start As Integer
        Dim search_s_var As Integer
        Dim missions_list As Integer
        Dim faction_leader_rank_average As Integer
        Dim fl_id_main As Integer
        Dim default_owner_s_var As Integer
        Dim tempsingle As Single
        Dim tempstring As String
        Dim tempstring2 As String
        Dim tempstring3 As String
        Dim tempstring5 As String
        Dim tempstring6 As String
        Dim tempstring7 As String
        Dim tempstring8 As String
        Dim tempstring9 As String
        Dim tempsimplelist As SimpleList
        Dim tempsimplelist2 As SimpleList
        Dim tempsimplelist3 As SimpleList
        Dim tempsimplelist4 As SimpleList
        Dim tempsimplelist5 As SimpleList
        Dim tempsimplelist6 As SimpleList
        Dim tempsimplelist7 As SimpleList
        Dim tempsimplelist9 As SimpleList
        Dim tempsimplelist10 As SimpleList
        Dim tempsimplelist11 As SimpleList
        Dim relationship_spending_s_var As Integer
        Dim catID_seniority As Integer
        Dim censustool As Integer
        Dim censustool_copy As Integer
        Dim racID_main As Integer
        Dim facID_treaty As Integer
        Dim facID_s_var As Integer
        Dim facID_protectorate As Integer
        Dim facID_predefined As Integer
        Dim facID_base As Integer
        Dim facID_diplo_political As Integer
        Dim categoryID_CoS As Integer
        Dim categoryID_Relationships As Integer
        Dim categoryID_Fac_Senate As Integer
        Dim categoryID_Fac_Military As Integer
        Dim categoryID_Fac_Leadup As Integer
        Dim categoryID_Fac_Character As Integer
        Dim categoryID_Fac_Recognition As Integer
        Dim categoryID_SSP As Integer
        Dim categoryID_PopQuality As Integer
        Dim categoryID_education As Integer
        Dim categoryID_relationships_visibility As Integer
        Dim dynasty_list_s_var As Integer
        Dim lookup_list_s_var As Integer

        'Sets The Social Standing of Leaders
        facID_predefined = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(facID_main, 200, 0, 0))

        ' Each ID is resolved in two steps: CheckStringlistID maps the key string and number to a
        ' list ID, and GetStringListByID turns that into the value used to index
        ' game.Data.StringListObj.
        categoryID_PopQuality = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(facID_main, 143, 0, 0))

        facID_diplo_political = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(facID_main, 210, 0, 0))

        categoryID_relationships_visibility = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(facID_main, 306, 0, 0))

        categoryID_Fac_Senate = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(catID_politics, 572, 0, 0))

        categoryID_Fac_Military = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(catID_politics, 573, 0, 0))

        categoryID_CoS = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(facID_main, 169, 0, 0))

        categoryID_Relationships = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(facID_main, 168, 0, 0))

        catID_seniority = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(facID_main, 372, 0, 0))

        categoryID_Fac_Leadup = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(facID_main, 255, 0, 0))

        categoryID_education = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(facID_main, 189, 0, 0))

        categoryID_Fac_Character = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(facID_main, 184, 0, 0))

        categoryID_Fac_Recognition = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(facID_main, 185, 0, 0))

        ' censustool holds one row per leader; rows are read both by index (Data(i, col)) and by
        ' leader id in column 0 (GetData(0, id, col)), and both forms appear below for the same
        ' columns.
        censustool = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        censustool_copy = censustool

        ' racID_main rows are SSF holdings: column 0 is the holding leader, column 1 the SSF id
        ' and column 2 an item id passed to the price helpers.
        racID_main = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))

        facID_treaty = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(facID_main, 340, 0, 0))

        ' Regime whose turn it is; a leader takes part in the main loops only when column 5 of its
        ' censustool row equals this id.
        fl_id_main = game.Data.RegimeObj(game.Data.Turn).id

        ' facID_s_var describes each SSF by id: column 1 its name, 4 its category, 10 an upkeep
        ' percentage, 11 its type and 12 a linked SSF; column 13 is checked by the transformation
        ' pass.
        facID_s_var = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 377, 0, 0))

        ' Items in relationship_spending are found by id in column 9; column 0 holds an owner id
        ' that is looked up in lookup_list, and columns 3 and 4 hold coordinates.
        relationship_spending_s_var = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(facID_main, 148, 0, 0))

        facID_protectorate = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 340, 0, 0))

        lookup_list_s_var = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(facID_main, 123, 0, 0))

        dynasty_list_s_var = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(facID_main, 160, 0, 0))

        ' categoryID_SSP rows link two leaders through columns 0 and 1; patronage adds to column 2
        ' and the decay loop lowers it.
        categoryID_SSP = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 593, 0, 0))

        facID_base = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(facID_main, 388, 0, 0))

        Dim fist_found_security As Boolean
        Dim fist_found_opposition As Boolean
        Dim fist_found_dissis As Boolean
        Dim fist_found_security_level As Integer
        Dim fist_found_opposition_level As Integer
        Dim fist_found_dissis_level As Integer
        ' Each lookup returns a row number or -1, and only the comparison with -1 below is used,
        ' so the three values act as presence flags.
        fist_found_security_level = Val(game.Data.StringListObj(facID_base).FindRow2(1, 11, 0, fl_id_main))
        fist_found_opposition_level = Val(game.Data.StringListObj(facID_base).FindRow2(1, 28, 0, fl_id_main))
        fist_found_dissis_level = Val(game.Data.StringListObj(facID_base).FindRow2(1, 29, 0, fl_id_main))

        ' In the SSP ranking, security is tested first and then opposition; the patronage ranking
        ' looks only at opposition and then dissis.
        If fist_found_security_level > -1 Then fist_found_security = True
        If fist_found_opposition_level > -1 Then fist_found_opposition = True
        If fist_found_dissis_level > -1 Then fist_found_dissis = True


        Dim cp_agenda As Integer

        ' Named regime values: the row keyed by the regime in column 0 and the name in column 1,
        ' with the value in column 2; cp_agenda later weights the job-suitability category as
        ' cp_agenda/10.
        cp_agenda = Val(game.Data.StringListObj(facID_diplo_political).GetData2(0, fl_id_main, 1, "virtus", 2))
        faction_leader_rank_average = Val(game.Data.StringListObj(facID_diplo_political).GetData2(0, fl_id_main, 1, "oligarchyScore", 2))

        randomvariance = False
        ' Only on round 1 or earlier is DowealthStats_WealthGainCalc run before the rankings are
        ' built.
        If game.Data.Round <= 1 Then DowealthStats_WealthGainCalc()

        ' The rankings are members of the class rather than locals, so they keep this turn's
        ' values after the method returns.
        allMilSuccess_SimpleList = New SimpleList
        allCriminality_SimpleList = New SimpleList
        allspecialreps_list = New SimpleList
        allPprestige_list = New SimpleList
        allSpecFarm_list = New SimpleList

        ' First loop: collects one score per regime leader for each ranking list; leaders of other
        ' regimes are skipped.
        For i = 0 To game.Data.StringListObj(censustool).Length
            recID_player = Val(game.Data.StringListObj(censustool).Data(i, 0))
            tempnum = Val(game.Data.StringListObj(censustool).Data(i, 5))
            tempnum2 = Val(game.Data.StringListObj(censustool).Data(i, 6))
            tempnum3 = Val(game.Data.StringListObj(censustool).Data(i, 7))
            tempnum4 = Val(game.Data.StringListObj(censustool).Data(i, 13))
            tempvar = -1
            dynasty_flag = False
            tempstring2 = ""
            ' Column 13 names a facID_predefined group row; column 6 of that row is the group's
            ' head, column 16 above 0 marks a dynasty, and column 4 is text that is later searched
            ' for 'syndic'.
            If tempnum4 > 0 Then
                tempvar = Val(game.Data.StringListObj(facID_predefined).GetData(0, tempnum4, 6))
                If CInt(Val(game.Data.StringListObj(facID_predefined).GetData(0, tempnum4, 16))) > 0 Then dynasty_flag = True
                tempstring2 = game.Data.StringListObj(facID_predefined).GetData(0, tempnum4, 4)
            End If
            If tempnum = fl_id_main Then
                tempnum8 = 0
                If tempnum4 > 0 Then
                    ' Score is the first weight from GetInternalVotes for the leader's group;
                    ' leaders without a group get no entry in this ranking.
                    tempnum8 = GetInternalVotes(Nothing, tempnum4, recID_player, True, -1, False).Weight(0)
                    allMilSuccess_SimpleList.Add(recID_player, tempnum8, 0, 0, 0, 0, 0, True, False)
                End If

                ' Kills as a share of kills plus losses, times 1000 and the rounded fourth root of
                ' the total: 30 killed and 10 lost give 0.75 × CInt(40^0.25) = 0.75 × 3 × 1000 =
                ' 2250. The guard keeps the divisor above 0.
                tempnum8 = Val(game.Data.StringListObj(facID_protectorate).GetData2(0, recID_player, 1, "troopsLost", 2))
                tempnum5 = Val(game.Data.StringListObj(facID_protectorate).GetData2(0, recID_player, 1, "troopsKilled", 2))
                If tempnum8 > 0 Or tempnum5 > 0 Then
                    tempsingle = tempnum5 / (tempnum8 + tempnum5)
                    tempnum6 = 1000 * tempsingle * CInt((tempnum8 + tempnum5) ^ 0.25)
                    allCriminality_SimpleList.AddWeight(recID_player, tempnum6, 0, 0, 0, 0, 0, True, False, False)
                End If

                ' Job suitability of the leader for the values in columns 6 and 7.
                tempnum8 = game.EventRelatedObj.Helper_GetCharacterSuitabilityRating(recID_player, tempnum2, tempnum3)
                allspecialreps_list.Add(recID_player, tempnum8, 0, 0, 0, 0, 0, True, False)
                tempnum8 = Val(game.Data.StringListObj(censustool).GetData(0, recID_player, 83))
                If tempnum8 < 0 Then tempnum8 = 0
                tempnum5 = Val(game.Data.StringListObj(censustool).GetData(0, recID_player, 43))
                If tempnum5 < 0 Then tempnum5 = 0
                ' Column 83 dominates and column 43 breaks ties, with negatives counted as 0: 3
                ' and 250 give 30250.
                tempnum6 = (tempnum8 * 10000) + tempnum5
                allPprestige_list.Add(recID_player, tempnum6, 0, 0, 0, 0, 0, True, False)

                ' Column 86 holds the leader's SSP, which the second loop raises and decays.
                tempnum8 = Val(game.Data.StringListObj(censustool).GetData(0, recID_player, 86))
                If tempnum8 < 0 Then tempnum8 = 0
                allSpecFarm_list.Add(recID_player, tempnum8, 0, 0, 0, 0, 0, True, False)

            End If
        Next i
        ' Percentify rescales each list's weights before they are read back with FindWeight as the
        ' leader's standing; ReverseSortHighSpeed then reorders the list.
        allMilSuccess_SimpleList.Percentify()
        allMilSuccess_SimpleList.ReverseSortHighSpeed(False)
        allCriminality_SimpleList.Percentify()
        allCriminality_SimpleList.ReverseSortHighSpeed(False)
        allspecialreps_list.Percentify()
        allspecialreps_list.ReverseSortHighSpeed(False)
        allPprestige_list.Percentify()
        allPprestige_list.ReverseSortHighSpeed(False)

        ' allSpecFarm keeps raw SSP values; only its order changes, and its first entries set the
        ' rank multiplier in the second loop.
        allSpecFarm_list.ReverseSortHighSpeed(False)
        total_spent = 0

        ' Pass 1 handles leaders who are not their group's head, pass 2 only heads. Dynasty
        ' transfers in pass 1 write into the head's columns 40 and 41, so the head's own split in
        ' pass 2 already includes what members sent.
        For loop_start = 1 To 2
            For i = 0 To game.Data.StringListObj(censustool).Length
                recID_player = Val(game.Data.StringListObj(censustool).Data(i, 0))
                tempnum = Val(game.Data.StringListObj(censustool).Data(i, 5))
                tempnum2 = Val(game.Data.StringListObj(censustool).Data(i, 6))
                tempnum13 = Val(game.Data.StringListObj(censustool).Data(i, 13))
                tempnum15 = -1
                is_dynasty = False
                tempstring6 = ""
                If tempnum13 > 0 Then
                    tempnum15 = Val(game.Data.StringListObj(facID_predefined).GetData(0, tempnum13, 6))
                    If CInt(Val(game.Data.StringListObj(facID_predefined).GetData(0, tempnum13, 16))) > 0 Then is_dynasty = True
                    tempstring6 = game.Data.StringListObj(facID_predefined).GetData(0, tempnum13, 4)
                End If
                ' And binds tighter than Or, so this reads: in the regime and ((pass 1 and not the
                ' head) or (pass 2 and the head)). Leaders without a group have head -1 and fall
                ' in pass 1.
                If tempnum = fl_id_main And (loop_start = 1 And (tempnum15 <> recID_player) Or (loop_start = 2 And tempnum15 = recID_player)) Then

                    ' Column 40 holds credits; 23, 24 and 44 hold last turn's BuySSF, UpkeepSSF
                    ' and savings pots, named by the finance log below; 41, 43, 45, 47 and 84 feed
                    ' the formulas.
                    tempnum11 = Val(game.Data.StringListObj(censustool).Data(i, 45))
                    tempnum12 = Val(game.Data.StringListObj(censustool).Data(i, 40))
                    tempnum41 = Val(game.Data.StringListObj(censustool).Data(i, 41))
                    tempnum43 = Val(game.Data.StringListObj(censustool).Data(i, 43))
                    tempnum10 = Val(game.Data.StringListObj(censustool).Data(i, 23))
                    tempnum19 = Val(game.Data.StringListObj(censustool).Data(i, 24))
                    tempnum20 = Val(game.Data.StringListObj(censustool).Data(i, 84))
                    tempnum23 = Val(game.Data.StringListObj(censustool).Data(i, 44))
                    tempnum27 = Val(game.Data.StringListObj(censustool).Data(i, 47))
                    tempnum21 = 0
                    tempnum22 = tempnum12
                    ' Adds 300 to 798 credits, plus 100 to 499 more on one roll in ten.
                    If randomvariance = True Then
                        tempnum12 = tempnum12 + RandyNumber.Next(0, 100)
                        tempnum12 = tempnum12 + RandyNumber.Next(300, 700)
                        If (RandyNumber.Next(0, 100) < 10) Then
                            tempnum12 = tempnum12 + RandyNumber.Next(100, 500)
                        End If
                    End If

                    tempsimplelist = New SimpleList

                    ' The upkeep target starts at three times Helper_SSFupkeepCost, and 3% of the
                    ' credits left after consumption is added below.
                    tempnum25 = Helper_SSFupkeepCost(recID_player)
                    tempnum28 = tempnum25 * 3
                    tempnum16 = 0
                    tempnum17 = 0
                    tempnum18 = 0
                    tempnum9 = 0
                    ' Consumption is the smaller of half the credits and the larger of columns 43
                    ' and 41, then a quarter of that scaled by (col45+25)/50 and by
                    ' (110−col81)/100. With 1000 credits, 400 and 300, col45 at 50 and col81 at
                    ' 10: min(500,400)=400, then 100×75/50=150, then 150×100/100=150, leaving 850.
                    tempnum8 = System.Math.Min(CInt(tempnum12 / 2), System.Math.Max(tempnum43, tempnum41))
                    tempnum24 = Val(game.Data.StringListObj(censustool).GetData(0, recID_player, 81))
                    tempnum8 = CInt(tempnum8 * 0.25) * (tempnum11 + 25) / 50
                    tempnum8 = (tempnum8 * (110 - tempnum24)) / 100
                    tempnum9 = tempnum8
                    ' Never more than half the credits. A leader who would spend nothing but holds
                    ' more than 3 credits still spends 1 when a 0–129 roll beats column 81, so
                    ' higher column-81 values make this rarer.
                    If tempnum9 > CInt(tempnum12 / 2) Then tempnum9 = CInt(tempnum12 / 2)
                    If (tempnum9 <= 0) And (tempnum12 > 3) Then
                        If (RandyNumber.Next(0, 130) > tempnum24) Then
                            tempnum9 = 1
                        End If
                    End If
                    tempnum12 = tempnum12 - tempnum9
                    game.EventRelatedObj.AddLeaderLog(recID_player, "Spent " & tempnum9.ToString & " Credits on Consumption and luxuries.")

                    ' Summed over both passes and returned to the population after the loops.
                    total_spent = total_spent + tempnum9

                    ' Targets from the remaining credits: savings (tempnum17) is 30% scaled by
                    ' (100−col45)/100, upkeep (tempnum28) gets 3% added, and the buy target
                    ' (tempnum18) takes the rest, floored at 0. With 850 credits, upkeep cost 20
                    ' and col45 at 50: upkeep 60+26=86, savings 128, buy 636.
                    tempnum8 = tempnum12 * 0.3 * ((100 - tempnum11) / 100)
                    tempnum28 = tempnum28 + CInt(tempnum12 * 0.03)
                    tempnum17 = tempnum8
                    tempnum18 = tempnum12 - (tempnum17 + tempnum28)
                    If tempnum18 < 0 Then tempnum18 = 0

                    tempnum7 = 0
                    ' A dynasty member who is not the head sends the head column 43 ×
                    ' (120−col47)/100, never below 0 and never above the buy target; 400 with
                    ' col47 at 70 gives 200. The amount leaves both the buy target and the credits
                    ' and is added to the head's columns 40 and 41 by id.
                    If is_dynasty = True And (tempnum15 > 0 And tempnum15 <> recID_player) Then
                        tempnum7 = 0
                        tempnum7 = tempnum43 * System.Math.Max(0, 120 - tempnum27) / 100

                        If tempnum7 > tempnum18 Then tempnum7 = tempnum18
                        If tempnum7 > 0 Then
                            tempnum18 = tempnum18 - tempnum7
                            game.EventRelatedObj.AddLeaderLog(recID_player, "Transferred " & tempnum7.ToString & " Cr. to Dynastic Faction Leader.")
                            tempnum12 = tempnum12 - tempnum7
                            tempnum46 = Val(game.Data.StringListObj(censustool).GetData(0, tempnum15, 40))
                            tempnum47 = Val(game.Data.StringListObj(censustool).GetData(0, tempnum15, 41))
                            tempnum46 = tempnum46 + tempnum7
                            tempnum47 = tempnum47 + tempnum7
                            game.Data.StringListObj(censustool).SetData(0, tempnum15, 40, tempnum46, False)
                            game.Data.StringListObj(censustool).SetData(0, tempnum15, 41, tempnum47, False)
                            game.EventRelatedObj.AddLeaderLog(tempnum15, "Received " & tempnum7.ToString & " Cr. from Dynasty member: " & game.EventRelatedObj.GetLeaderName(recID_player, False) & ".")

                        End If
                    End If

                    ' Lowers column 2 of each positive SSP relation row whose column 1 is this
                    ' leader by 2%, rounded down. When the new value is below 20, a 0–39 roll
                    ' above it skips the write and keeps the old value: 10 would become 9, but 30
                    ' rolls in 40 leave it at 10.
                    For i2 = 0 To game.Data.StringListObj(categoryID_SSP).Length
                        tempnum8 = Val(game.Data.StringListObj(categoryID_SSP).Data(i2, 1))
                        If tempnum8 = recID_player Then
                            tempnum5 = Val(game.Data.StringListObj(categoryID_SSP).Data(i2, 2))
                            If tempnum5 > 0 Then
                                tempnum5 = System.Math.Floor(tempnum5 * 0.98)

                                tempnum6 = 0

                                If ((tempnum5) < 20) Then
                                    If ((RandyNumber.Next(0, 40)) > tempnum5) Then
                                        tempnum6 = 1
                                    End If
                                End If
                                If tempnum6 = 0 Then
                                    game.Data.StringListObj(categoryID_SSP).Data(i2, 2) = tempnum5.ToString
                                End If
                            End If
                        End If
                    Next
                    ' Patronage share of column 43 is 0.16 × col47/100. It is 0 for a dynasty head
                    ' and divided by 3 for other dynasty members. Each of the two racID_main
                    ' values checked below triples it and adds 0.1. With col47 at 50, a
                    ' non-dynasty leader holding neither gets 0.08.
                    tempsingle = 0.16
                    tempsingle = (tempsingle * tempnum27) / 100
                    If tempnum15 = recID_player And is_dynasty = True Then
                        tempsingle = 0
                    End If
                    If is_dynasty = True Then
                        tempsingle = tempsingle / 3
                    End If
                    ' FindRow2 finds a holding of this leader whose column 1 has the given value;
                    ' -1 means none.
                    tempnum8 = Val(game.Data.StringListObj(racID_main).FindRow2(0, recID_player, 1, 100902))
                    If tempnum8 > -1 Then
                        tempsingle = tempsingle * 3
                        tempsingle = tempsingle + 0.1F
                    End If

                    tempnum8 = Val(game.Data.StringListObj(racID_main).FindRow2(0, recID_player, 1, 100959))
                    If tempnum8 > -1 Then
                        tempsingle = tempsingle * 3
                        tempsingle = tempsingle + 0.1F
                    End If

                    ' The patronage amount is capped by the buy target and is 0 when
                    ' Helper_SSFupkeepCost is 0 or less. It is paid only on one roll in four, then
                    ' scaled again by col47/100. It is dropped below col47 25, and below 50 it is
                    ' dropped on 74 rolls in 100. Column 43 at 400, share 0.08 and col47 at 50
                    ' give 32, then 16.
                    tempnum7 = 0
                    tempnum7 = tempnum43 * tempsingle
                    If tempnum7 > tempnum18 Then tempnum7 = tempnum18
                    If tempnum25 <= 0 Then tempnum7 = 0

                    If RandyNumber.Next(0, 100) < 75 Then
                        tempnum7 = 0
                    Else
                        tempnum7 = (tempnum7 * tempnum27) / 100
                        If tempnum27 < 25 Then tempnum7 = 0
                        If tempnum27 < 50 And RandyNumber.Next(0, 100) > 25 Then tempnum7 = 0
                    End If

                    If tempnum7 > 0 Then
                        ' Candidates are other leaders in the same column-13 group whose column 6
                        ' is above 0, weighted by seniority. The opposition flag inverts that
                        ' weight (100−s, not below 0) and the dissis flag uses 50 plus half of it;
                        ' seniority 30 gives 70 or 85.
                        tempsimplelist6 = New SimpleList
                        For i2 = 0 To game.Data.StringListObj(censustool).Length
                            If (CInt(Val(game.Data.StringListObj(censustool).Data(i2, 13))) = tempnum13) Then
                                If (CInt(Val(game.Data.StringListObj(censustool).Data(i2, 6))) > 0) Then
                                    tempnum5 = Val(game.Data.StringListObj(censustool).Data(i2, 0))
                                    If tempnum5 <> recID_player Then
                                        tempnum6 = game.EventRelatedObj.Helper_GetCharacterSeniorityRanking(fl_id_main, tempnum5, 0)
                                        If fist_found_opposition Then
                                            tempnum6 = System.Math.Max(0, 100 - tempnum6)
                                        ElseIf fist_found_dissis Then
                                            tempnum6 = 100 * 0.5 + System.Math.Max(0, (100 - tempnum6)) / 2
                                        End If
                                        tempvar2 = Val(game.Data.StringListObj(categoryID_SSP).GetData2(0, recID_player, 1, tempnum5, 2))
                                        tempvar3 = Val(game.Data.StringListObj(categoryID_SSP).GetData2(0, recID_player, 1, tempnum5, 3))
                                        tempvar5 = game.EventRelatedObj.Helper_GetCharacterSuitabilityRating(6, -1, -1)
                                        tempvar5 = System.Math.Min(tempvar5, 90) + 10

                                        tempvar4 = (tempvar2 + tempvar3) * tempnum6 / 100
                                        tempvar4 = (tempvar4 * (100 - tempvar5)) / 100

                                        tempsimplelist6.Add(tempnum5, tempnum6, 0, 0, 0, 0, 0, True, False)
                                    End If
                                End If
                            End If
                        Next i2
                        ' The entry sorted first by SortHighSpeed receives the patronage; with no
                        ' candidate tempnum5 stays -1 and nothing is paid.
                        tempnum5 = -1
                        If tempsimplelist6.Counter > -1 Then
                            tempsimplelist6.SortHighSpeed()

                            tempnum5 = tempsimplelist6.Id(0)
                        End If


                        ' Payment lowers the buy target and the credits, adds to column 2 of the
                        ' payer–recipient SSP relation through SetData2, and adds to the
                        ' recipient's columns 40 and 41.
                        If tempnum5 > -1 And tempnum7 > 0 Then
                            tempnum18 = tempnum18 - tempnum7
                            game.EventRelatedObj.AddLeaderLog(recID_player, "Gave " & tempnum7.ToString & " Cr. of Patronage to " & game.EventRelatedObj.GetLeaderName(tempnum5, False) & ".")
                            tempnum12 = tempnum12 - tempnum7
                            tempvar2 = Val(game.Data.StringListObj(categoryID_SSP).GetData2(0, recID_player, 1, tempnum5, 2))
                            tempvar2 = tempvar2 + tempnum7
                            game.Data.StringListObj(categoryID_SSP).SetData2(0, recID_player, 1, tempnum5, 2, tempvar2, True)

                            tempnum44 = Val(game.Data.StringListObj(censustool).GetData(0, tempnum5, 40))
                            tempnum48 = Val(game.Data.StringListObj(censustool).GetData(0, tempnum5, 41))
                            tempnum44 = tempnum44 + tempnum7
                            tempnum48 = tempnum48 + tempnum7
                            game.Data.StringListObj(censustool).SetData(0, tempnum5, 40, tempnum44, False)
                            game.Data.StringListObj(censustool).SetData(0, tempnum5, 41, tempnum48, False)
                            game.EventRelatedObj.AddLeaderLog(tempnum5, "Received " & tempnum7.ToString & " Cr. of Patronage from: " & game.EventRelatedObj.GetLeaderName(recID_player, False) & ".")

                        End If
                    End If

                    ' Savings are capped at three times the upkeep target, and anything above
                    ' moves to the buy target; savings 128 against upkeep 86 stay under the cap of
                    ' 258.
                    If tempnum17 > (tempnum28 * 3) Then
                        tempnum8 = tempnum17 - (tempnum28 * 3)
                        tempnum17 = tempnum17 - tempnum8
                        tempnum18 = tempnum18 + tempnum8
                    End If

                    ' Target amounts and last turn's pots are added under the same keys 1 (buy), 2
                    ' (upkeep) and 4 (savings) in the same order, because the blending loop pairs
                    ' them by position.
                    tempsimplelist.Add(1, tempnum18, 0, 0, 0, 0, 0, True, False)
                    tempsimplelist.Add(2, tempnum28, 0, 0, 0, 0, 0, True, False)
                    tempsimplelist.Add(4, tempnum17, 0, 0, 0, 0, 0, True, False)
                    tempsimplelist2 = New SimpleList

                    tempsimplelist2.Add(1, tempnum10, 0, 0, 0, 0, 0, True, False)
                    tempsimplelist2.Add(2, tempnum19, 0, 0, 0, 0, 0, True, False)
                    tempsimplelist2.Add(4, tempnum23, 0, 0, 0, 0, 0, True, False)
                    ' Both lists are rescaled by PercentifyReal1000s, and FindWeight(key)/1000 is
                    ' then used as that pot's share of credits.
                    tempsimplelist.PercentifyReal1000s()
                    tempsimplelist2.PercentifyReal1000s()
                    ' Leaders with no previous pots and column 84 at 0 take the target shares at
                    ' once. Otherwise each old share moves toward its target: above it, the share
                    ' is cut by 10% but not below the target. Below it, the share rises by the
                    ' larger of 10% of the target and 10% of itself, capped at the target. Old 600
                    ' against target 300 gives 540; old 100 against 300 gives 130.
                    If tempnum10 = 0 And tempnum19 = 0 And tempnum20 = 0 And tempnum23 = 0 Then
                        tempsimplelist2 = tempsimplelist
                    ElseIf randomvariance = True Then
                        tempsimplelist2 = tempsimplelist
                    Else
                        For x = 0 To tempsimplelist2.Counter
                            tempnum8 = tempsimplelist.Weight(x)
                            If tempsimplelist2.Weight(x) > tempnum8 Then
                                tempsimplelist2.Weight(x) = tempsimplelist2.Weight(x) * 0.9
                                If tempnum8 > tempsimplelist2.Weight(x) Then tempsimplelist2.Weight(x) = tempnum8
                            Else
                                tempsimplelist2.Weight(x) = System.Math.Max(tempsimplelist2.Weight(x) + CInt(tempnum8 * 0.1), CInt(tempsimplelist2.Weight(x) * 1.1))
                                If tempnum8 < tempsimplelist2.Weight(x) Then tempsimplelist2.Weight(x) = tempnum8
                            End If
                        Next x
                    End If
                    ' Credits are split by the blended shares into the three pots; column 40 keeps
                    ' the full credits. Rounding can make the parts exceed the credits, so each
                    ' positive part is trimmed by 1 per round, for at most 100 rounds.
                    tempnum10 = tempnum12 * tempsimplelist2.FindWeight(1, -1, -1, -1, -1, -1) / 1000
                    tempnum19 = tempnum12 * tempsimplelist2.FindWeight(2, -1, -1, -1, -1, -1) / 1000
                    tempnum23 = tempnum12 * tempsimplelist2.FindWeight(4, -1, -1, -1, -1, -1) / 1000
                    tempnum8 = tempnum10 + tempnum19 + tempnum23

                    tempnum5 = 0
                    While (tempnum8 > tempnum12)
                        If tempnum10 > 0 Then tempnum10 = tempnum10 - 1
                        If tempnum19 > 0 Then tempnum19 = tempnum19 - 1
                        If tempnum23 > 0 Then tempnum23 = tempnum23 - 1
                        tempnum8 = tempnum10 + tempnum19 + tempnum23
                        tempnum5 = tempnum5 + 1
                        If tempnum5 > 99 Then Exit While
                    End While

                    ' The upkeep pot is topped up to the upkeep target, first from the buy pot and
                    ' then from savings; buy 500, upkeep 60 and target 86 move 26 from buy to
                    ' upkeep.
                    If tempnum19 < tempnum28 Then
                        If (tempnum10 > 0) Then
                            tempnum8 = System.Math.Min(tempnum10, tempnum28 - tempnum19)
                            tempnum10 = tempnum10 - tempnum8
                            tempnum19 = tempnum19 + tempnum8
                        End If
                    End If

                    If tempnum19 < tempnum28 Then
                        If (tempnum23 > 0) Then
                            tempnum8 = System.Math.Min(tempnum23, (tempnum28 - tempnum19))
                            tempnum23 = tempnum23 - tempnum8
                            tempnum19 = tempnum19 + tempnum8
                        End If
                    End If
                    ' Written back by row index; columns 23 and 24 are the pots the SSF loops
                    ' below draw on.
                    game.Data.StringListObj(censustool).Data(i, 40) = tempnum12.ToString
                    game.Data.StringListObj(censustool).Data(i, 23) = tempnum10.ToString
                    game.Data.StringListObj(censustool).Data(i, 24) = tempnum19.ToString
                    game.Data.StringListObj(censustool).Data(i, 44) = tempnum23.ToString

                    game.EventRelatedObj.AddLeaderLog(recID_player, "Household Finances: BuySSF: " & tempnum10.ToString & ", UpkeepSSF: " & tempnum19.ToString & ", Long Term Savings: " & tempnum23.ToString & ".")

                    ' On half of the turns SSP in column 86 drops by at least 1 or 4%, whichever
                    ' is more, and never below 0: 50 becomes 48 and 10 becomes 9.
                    Dim ssp_value As Integer = Val(game.Data.StringListObj(censustool).Data(i, 86))

                    If (RandyNumber.Next(0, 100) < 50) Then
                        tempnum45 = ssp_value
                        ssp_value = System.Math.Min(ssp_value - 1, CInt(ssp_value * 0.96))
                        If ssp_value < 0 Then ssp_value = 0
                        game.Data.StringListObj(censustool).Data(i, 86) = ssp_value.ToString
                        If tempnum45 > ssp_value Then
                            game.EventRelatedObj.AddLeaderLog(recID_player, "-" & (tempnum45 - ssp_value).ToString & " SSP due to the entropy of fame.")
                        End If
                    End If

                    ' Regime values that weight the five ranking categories are read once per
                    ' leader; army_order comes from column 17 of the leader's group row, and
                    ' iterate_job_list stores each category's standing at indexes 1 to 5.
                    Dim iterate_job_list(6) As Integer
                    Dim highest_rank_status As Integer = 0
                    Dim highest_rank_status_specialisation As String = ""
                    Dim fist_level As Integer = Val(game.Data.StringListObj(facID_diplo_political).GetData2(0, fl_id_main, 1, "fist", 2))
                    Dim government_level As Integer = Val(game.Data.StringListObj(facID_diplo_political).GetData2(0, fl_id_main, 1, "government", 2))
                    Dim mind_level As Integer = Val(game.Data.StringListObj(facID_diplo_political).GetData2(0, fl_id_main, 1, "mind", 2))
                    Dim meritocracy_level As Integer = Val(game.Data.StringListObj(facID_diplo_political).GetData2(0, fl_id_main, 1, "meritocracy", 2))
                    Dim heart_level As Integer = Val(game.Data.StringListObj(facID_diplo_political).GetData2(0, fl_id_main, 1, "heart", 2))
                    Dim feudal_bonus_level As Integer = Val(game.Data.StringListObj(facID_diplo_political).GetData2(0, fl_id_main, 1, "feudalLevel", 2))
                    Dim compu_level As Integer = Val(game.Data.StringListObj(facID_diplo_political).GetData2(0, fl_id_main, 1, "compuLevel", 2))
                    tempnum13 = Val(game.Data.StringListObj(censustool).Data(i, 13))
                    Dim army_order As Integer = 0
                    If tempnum13 > 0 Then
                        army_order = Val(game.Data.StringListObj(facID_predefined).GetData(0, tempnum13, 17))
                    End If
                    ' The rank multiplier is the average raw SSP of up to three leading
                    ' allSpecFarm entries, divided by 25 and rounded up, with a minimum of 4.
                    ' Weights 120, 90 and 60 average 90, giving 3.6 and so 4. With an empty list
                    ' the loop does not run and the multiplier is 4.
                    Dim rank_multiplier As Integer = 0
                    tempnum8 = 0
                    tempnum5 = 0
                    For i2 = 0 To System.Math.Min(2, allSpecFarm_list.Counter)
                        tempnum8 = tempnum8 + allSpecFarm_list.Weight(i2)
                        tempnum5 = tempnum5 + 1
                    Next i2
                    tempnum8 = tempnum8 / System.Math.Max(1, tempnum5)
                    rank_multiplier = System.Math.Ceiling(tempnum8 / 25)
                    If rank_multiplier < 4 Then rank_multiplier = 4

                    ' Each category pairs the leader's standing from one ranking, or seniority,
                    ' with a weight chosen by the security and opposition flags; the log text for
                    ' each is built alongside.
                    For search_s_var = 1 To 5
                        tempnum8 = 0
                        missions_list = 0
                        tempstring = ""
                        Select Case search_s_var
                            Case 1
                                tempnum8 = game.EventRelatedObj.Helper_GetCharacterSeniorityRanking(fl_id_main, recID_player, 0)
                                If fist_found_security Then
                                    missions_list = 75
                                ElseIf fist_found_opposition Then
                                    missions_list = government_level
                                Else
                                    missions_list = 50
                                End If
                                tempstring = tempnum8.ToString & " in Seniority."
                            Case 2
                                tempnum8 = allMilSuccess_SimpleList.FindWeight(recID_player, -1, -1, -1, -1, -1)
                                If fist_found_security Then
                                    missions_list = 100
                                ElseIf fist_found_opposition Then
                                    missions_list = mind_level
                                Else
                                    missions_list = mind_level
                                End If
                                tempstring = tempnum8.ToString & " in Faction Leadership."
                            Case 3
                                tempnum8 = allCriminality_SimpleList.FindWeight(recID_player, -1, -1, -1, -1, -1)
                                If fist_found_security Then
                                    missions_list = fist_level
                                ElseIf fist_found_opposition Then
                                    missions_list = 50
                                Else
                                    missions_list = 100
                                End If
                                tempstring = tempnum8.ToString & " in military success."
                            Case 4
                                tempnum8 = allspecialreps_list.FindWeight(recID_player, -1, -1, -1, -1, -1)
                                If fist_found_security Then
                                    missions_list = meritocracy_level
                                ElseIf fist_found_opposition Then
                                    missions_list = CInt(cp_agenda / 10)
                                Else
                                    missions_list = 75
                                End If
                                tempstring = tempnum8.ToString & " in current Job Suitability."
                            Case 5
                                tempnum8 = allPprestige_list.FindWeight(recID_player, -1, -1, -1, -1, -1)
                                If fist_found_security Then
                                    missions_list = 50
                                ElseIf fist_found_opposition Then
                                    missions_list = 75
                                Else
                                    missions_list = heart_level
                                End If
                                tempstring = tempnum8.ToString & " in Rank (title)."
                        End Select

                        ' The score is standing²/100 − 25 plus the dynasty, army_order and syndic
                        ' bonuses, floored at 0, then scaled by rank_multiplier/100 and the
                        ' category weight/100 and stored as an Integer. Standing 80, multiplier 4
                        ' and weight 75 give 64−25=39, then 4×0.39×0.75=1.17, stored as 1.
                        tempnum5 = CInt(tempnum8 * tempnum8 / 100) - 25
                        ' The dynasty and syndic bonuses need a positive regime value; the syndic
                        ' bonus also needs 'syndic' in the group's text column.
                        If (feudal_bonus_level > 0 And is_dynasty) Then
                            tempnum5 = tempnum5 + (10 * feudal_bonus_level)
                            tempstring = tempstring & " + " & (10 * feudal_bonus_level).ToString & " Dynasty Bonus."
                        End If

                        If army_order > 0 Then
                            tempnum5 = tempnum5 + (10 * army_order)
                            tempstring = tempstring & " + " & (20 * army_order).ToString & " Fanatic Bonus."
                        End If

                        If compu_level > 0 And InStr(tempstring6.ToLower, "syndic") > 0 Then
                            tempnum5 = tempnum5 + (10 * compu_level)
                            tempstring = tempstring & " + " & (10 * compu_level).ToString & " Syndic Bonus."
                        End If
                        If tempnum5 < 0 Then tempnum5 = 0

                        tempnum5 = rank_multiplier * (tempnum5 / 100) * (missions_list / 100)

                        ' Only the best category pays, and a later category must beat it strictly,
                        ' so ties keep the earlier one.
                        If tempnum5 > highest_rank_status Then
                            highest_rank_status = tempnum5
                            highest_rank_status_specialisation = tempstring
                        End If
                        iterate_job_list(search_s_var) = tempnum8
                    Next search_s_var

                    ' Adds the best category's score to column 86 and logs which category produced
                    ' it.
                    If highest_rank_status > 0 Then
                        ssp_value = ssp_value + highest_rank_status
                        game.Data.StringListObj(censustool).Data(i, 86) = ssp_value.ToString

                        game.EventRelatedObj.AddLeaderLog(recID_player, "+" & highest_rank_status.ToString & " SSP for having Ranking " & highest_rank_status_specialisation)

                    End If

                    ' A holding of this leader with the value tested here adds a flat 10 SSP every
                    ' turn, independent of the rankings.
                    tempnum32 = Val(game.Data.StringListObj(racID_main).FindRow2(0, recID_player, 1, 100961))
                    If tempnum32 > -1 Then
                        ssp_value = ssp_value + 10
                        game.Data.StringListObj(censustool).Data(i, 86) = ssp_value.ToString
                        game.EventRelatedObj.AddLeaderLog(recID_player, "+10 SSP for being a Hero of the Revolution." & highest_rank_status_specialisation)
                    End If

                    ' The old 'ssRank' is read before the new rank overwrites it. The change,
                    ' times 100, is blended into column 85 at 9:1. A stored rank below 1 means no
                    ' history, so column 85 restarts at 0. Old 5, new 3 and column 85 at 50 give
                    ' (450−200)/10=25.
                    tempnum37 = game.EventRelatedObj.Helper_GetCharacterSocialStandingRanking(fl_id_main, recID_player)
                    tempnum34 = Val(game.Data.StringListObj(facID_protectorate).GetData2(0, recID_player, 1, "ssRank", 2))
                    game.Data.StringListObj(facID_protectorate).SetData2(0, recID_player, 1, "ssRank", 2, tempnum37, True)

                    tempnum31 = (tempnum37 - tempnum34) * 100

                    tempnum30 = Val(game.Data.StringListObj(censustool).Data(i, 85))
                    If tempnum34 < 1 Then
                        tempnum34 = tempnum37
                        tempnum30 = 0
                        tempnum31 = 0
                    Else
                        tempnum34 = tempnum34
                    End If
                    ' With randomvariance the blend is 2:1 instead of 9:1.
                    If randomvariance = False Then
                        tempnum30 = ((tempnum30 * 9) + tempnum31) / 10
                    Else
                        tempnum30 = ((tempnum30 * 2) + tempnum31) / 3
                    End If
                    game.Data.StringListObj(censustool).Data(i, 85) = tempnum30.ToString

                End If
            Next i
        Next loop_start

        ' All consumption from both passes goes back to the population in one call.
        If total_spent > 0 Then game.EventRelatedObj.Helper_DivideCreditsOverPopPrivate("Leader Consumption", total_spent, True, -1, False)

        ' Reset here because both the transformation pass and the buying pass can record the feat.
        feat_ssf_id = -1
        feat_leader = -1
        feat_text = ""
        feat_roll = -1

        ' Sale pass: a leader whose total SSF upkeep exceeds the upkeep pot in column 24 sells one
        ' holding.
        For i = 0 To game.Data.StringListObj(censustool).Length
            recID_player = Val(game.Data.StringListObj(censustool).Data(i, 0))
            tempnum = Val(game.Data.StringListObj(censustool).Data(i, 5))
            If (tempnum = fl_id_main) Then

                tempnum2 = Val(game.Data.StringListObj(censustool).Data(i, 6))
                tempnum12 = Val(game.Data.StringListObj(censustool).GetData(0, recID_player, 40))
                tempnum19 = Val(game.Data.StringListObj(censustool).GetData(0, recID_player, 24))
                ' Preference weights by SSF type for this leader; the sort weight below is the
                ' preference for the holding's type.
                tempsimplelist11 = Helper_SSFpreferences(fl_id_main, recID_player)
                tempnum13 = 0
                tempsimplelist3 = New SimpleList
                For x = 0 To game.Data.StringListObj(racID_main).Length
                    tempnum8 = Val(game.Data.StringListObj(racID_main).Data(x, 0))

                    If tempnum8 = recID_player Then
                        tempnum5 = Val(game.Data.StringListObj(racID_main).Data(x, 1))
                        tempnum14 = Val(game.Data.StringListObj(racID_main).Data(x, 2))

                        ' Upkeep is CONST_SSF_UPKEEPCOST scaled by the SSF's column-10 percentage.
                        ' For types 2 and 5 (column 11), the market price of the holding's item is
                        ' subtracted, so those can cost less or even earn.
                        tempvar6 = Val(game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 4))
                        tempnum6 = Val(game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 11))
                        tempvar3 = Val(game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 10))
                        tempstring = game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 1)
                        tempvar2 = tempsimplelist11.FindWeight(tempnum6, -1, -1, -1, -1, -1)

                        tempvar4 = CInt(CONST_SSF_UPKEEPCOST * (tempvar3 / 100))

                        If (tempnum6 = 2) Or (tempnum6 = 5) Then
                            tempvar4 = tempvar4 - Helper_AssetItemProductionMarketPrice(tempnum14)
                        End If

                        tempvar2 = tempvar2 * tempvar3 / 100
                        ' The entry id is the racID_main row index x; it stays valid because no
                        ' row is removed while the list is built.
                        tempsimplelist3.Add(x, tempvar2, tempnum5, 0, 0, 0, 0, True, False)

                        tempnum13 = tempnum13 + tempvar4

                    End If
                Next x
                ' Sells the entry sorted first by SortHighSpeed, and only when total upkeep
                ' exceeds the pot.
                If (tempnum13 > tempnum19) Then
                    If tempsimplelist3.Counter > -1 Then
                        tempsimplelist3.SortHighSpeed()
                        x = tempsimplelist3.Id(0)

                        tempnum8 = Val(game.Data.StringListObj(racID_main).Data(x, 0))
                        tempnum5 = Val(game.Data.StringListObj(racID_main).Data(x, 1))
                        tempnum6 = Val(game.Data.StringListObj(racID_main).Data(x, 2))

                        ' The price comes from the item's offer list or, if the SSF is not in it,
                        ' from the general list from Helper_SSFprices(-1, -1); without a price
                        ' nothing is sold.
                        tempsimplelist9 = Helper_SSFprices(tempnum6, -1)
                        tempsimplelist6 = Helper_SSFprices(-1, -1)

                        tempvar2 = tempsimplelist9.FindNr(tempnum5, -1, -1, -1, -1, -1)
                        If tempvar2 = -1 Then
                            tempsimplelist9 = tempsimplelist6
                            tempvar2 = tempsimplelist9.FindNr(tempnum5, -1, -1, -1, -1, -1)
                        End If
                        If tempvar2 > -1 Then

                            ' A sale yields half the listed price, and a quarter of that is also
                            ' added to the upkeep pot: price 400 gives 200 credits and 50 upkeep.
                            ' Column 12 names the SSF the holding falls back to; 0 or less removes
                            ' the row.
                            tempnum24 = tempsimplelist9.Weight(tempvar2) / 2
                            tempstring5 = game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 1)
                            tempnum26 = Val(game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 12))

                            game.EventRelatedObj.AddLeaderLog(tempnum8, "Sells " & tempstring5 & " (SSF) for " & tempnum24.ToString & " Credits.")
                            tempnum19 = tempnum19 + CInt(tempnum24 / 4)
                            tempnum12 = tempnum12 + tempnum24
                            If tempnum26 > 0 Then
                                game.Data.StringListObj(racID_main).Data(x, 1) = tempnum26.ToString
                            Else
                                game.Data.StringListObj(racID_main).RemoveRow(x)
                            End If
                            ' Written by leader id, the same key the GetData reads above use.
                            game.Data.StringListObj(censustool).SetData(0, tempnum8, 40, tempnum12, False)
                            game.Data.StringListObj(censustool).SetData(0, tempnum8, 24, tempnum19, False)

                        End If

                    End If

                End If

            End If
        Next i

        ' Feudal pass, only when feudalLevel is above 0: each leader may lose one type-2 holding
        ' to the head of the dynasty linked to that holding's item.
        feudal_level = Val(game.Data.StringListObj(facID_diplo_political).GetData2(0, fl_id_main, 1, "feudalLevel", 2))
        If (feudal_level > 0) Then
            For i = 0 To game.Data.StringListObj(censustool).Length
                recID_player = Val(game.Data.StringListObj(censustool).Data(i, 0))
                tempnum = Val(game.Data.StringListObj(censustool).Data(i, 5))
                If (tempnum = fl_id_main) Then

                    tempnum2 = Val(game.Data.StringListObj(censustool).Data(i, 6))
                    tempnum9 = Val(game.Data.StringListObj(censustool).GetData(0, recID_player, 40))
                    tempsimplelist5 = New SimpleList
                    For x = 0 To game.Data.StringListObj(racID_main).Length
                        tempnum8 = Val(game.Data.StringListObj(racID_main).Data(x, 0))

                        If tempnum8 = recID_player Then
                            tempnum5 = Val(game.Data.StringListObj(racID_main).Data(x, 1))
                            tempnum11 = Val(game.Data.StringListObj(racID_main).Data(x, 2))
                            tempvar6 = Val(game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 4))
                            tempnum6 = Val(game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 11))
                            tempvar3 = Val(game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 10))
                            tempstring = game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 1)
                            tempvar4 = CInt(CONST_SSF_UPKEEPCOST * (tempvar3 / 100))

                            If (tempnum6 = 2) Or (tempnum6 = 5) Then
                                tempvar4 = tempvar4 - Helper_AssetItemProductionMarketPrice(tempnum11)
                            End If

                            ' Every type-2 holding gets the same weight 100, so the pick is
                            ' whichever entry SortHighSpeed places first.
                            tempvar2 = 0
                            If tempnum6 = 2 Then
                                tempvar2 = 50
                                If tempnum6 = 2 Then tempvar2 = 100
                                tempsimplelist5.Add(x, tempvar2, tempnum5, 0, 0, 0, 0, True, False)

                            End If
                        End If
                    Next x
                    If tempsimplelist5.Counter > -1 Then

                        tempsimplelist5.SortHighSpeed()
                        x = tempsimplelist5.Id(0)

                        tempnum8 = Val(game.Data.StringListObj(racID_main).Data(x, 0))
                        tempnum5 = Val(game.Data.StringListObj(racID_main).Data(x, 1))
                        tempnum6 = Val(game.Data.StringListObj(racID_main).Data(x, 2))
                        ' The owner of the item in relationship_spending has a 'dynasty' value
                        ' that picks a group, and that group's head (column 6) pays. The head's
                        ' buy pot is capped by the head's credits first.
                        If (tempnum6 > 0) Then
                            tempnum15 = Val(game.Data.StringListObj(relationship_spending_s_var).GetData(9, tempnum6, 0))
                            tempnum14 = Val(game.Data.StringListObj(dynasty_list_s_var).GetData2(0, tempnum15, 1, "dynasty", 2))
                            If (tempnum14 > 0) Then
                                tempnum7 = Val(game.Data.StringListObj(facID_predefined).GetData(0, tempnum14, 6))
                                tempnum19 = Val(game.Data.StringListObj(censustool).GetData(0, tempnum7, 40))
                                tempnum17 = Val(game.Data.StringListObj(censustool).GetData(0, tempnum7, 23))
                                If (tempnum17 > tempnum19) Then tempnum17 = tempnum19

                                tempsimplelist9 = Helper_SSFprices(tempnum6, -1)
                                tempsimplelist10 = Helper_SSFprices(-1, -1)

                                tempvar2 = tempsimplelist9.FindNr(tempnum5, -1, -1, -1, -1, -1)
                                If tempvar2 = -1 Then
                                    tempsimplelist9 = tempsimplelist10
                                    tempvar2 = tempsimplelist9.FindNr(tempnum5, -1, -1, -1, -1, -1)
                                End If
                                If tempvar2 > -1 Then
                                    ' Half the listed price must fit the head's capped buy pot.
                                    ' The leader then receives half of that, and the head's
                                    ' credits and buy pot each drop by the same amount: for price
                                    ' 400, 200 must fit and 100 changes hands.
                                    tempnum27 = CInt(tempsimplelist9.Weight(tempvar2) / 2)

                                    If tempnum27 <= tempnum17 Then
                                        tempstring7 = game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 1)
                                        tempnum29 = Val(game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 12))

                                        game.EventRelatedObj.AddLeaderLog(tempnum8, tempstring7 & " (SSF) got lidiquated  under Feudal pressure. Received " & tempnum27.ToString & " Credits.")

                                        game.EventRelatedObj.AddLeaderLog(tempnum7, "Liquidates " & tempstring7 & " (SSF)  under Feudal pressure for " & tempnum27.ToString & " Credits.")

                                        tempnum9 = tempnum9 + CInt(tempnum27 / 2)
                                        tempnum19 = tempnum19 - CInt(tempnum27 / 2)
                                        tempnum17 = tempnum17 - CInt(tempnum27 / 2)

                                        ' The holding falls back to the SSF in column 12, or its
                                        ' row is removed.
                                        If tempnum29 > 0 Then
                                            game.Data.StringListObj(racID_main).Data(x, 1) = tempnum29.ToString
                                        Else
                                            game.Data.StringListObj(racID_main).RemoveRow(x)
                                        End If

                                        ' Leader and head columns are written by id.
                                        game.Data.StringListObj(censustool).SetData(0, tempnum8, 40, tempnum9, False)
                                        game.Data.StringListObj(censustool).SetData(0, tempnum7, 40, tempnum19, False)
                                        game.Data.StringListObj(censustool).SetData(0, tempnum7, 23, tempnum17, False)
                                    End If
                                End If

                            End If
                        End If
                    End If

                End If
            Next i
        End If

        ' Liquidation pass: a leader for whom Helper_GetLeadersPreferredSystem returns 0 or less
        ' sells one type-3 holding.
        For i = 0 To game.Data.StringListObj(censustool).Length
            recID_player = Val(game.Data.StringListObj(censustool).Data(i, 0))
            tempnum = Val(game.Data.StringListObj(censustool).Data(i, 5))
            If (tempnum = fl_id_main) Then

                tempnum2 = Val(game.Data.StringListObj(censustool).Data(i, 6))
                tempnum21 = Val(game.Data.StringListObj(censustool).GetData(0, recID_player, 40))
                tempnum8 = Helper_GetLeadersPreferredSystem(recID_player, True)

                tempbool = False
                If (tempnum8 > 0) Then tempbool = True


                If (tempbool = False) Then
                    tempsimplelist4 = New SimpleList
                    For x = 0 To game.Data.StringListObj(racID_main).Length
                        tempnum8 = Val(game.Data.StringListObj(racID_main).Data(x, 0))

                        If tempnum8 = recID_player Then
                            tempnum5 = Val(game.Data.StringListObj(racID_main).Data(x, 1))
                            tempnum3 = Val(game.Data.StringListObj(racID_main).Data(x, 2))
                            tempvar6 = Val(game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 4))
                            tempnum6 = Val(game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 11))
                            tempvar3 = Val(game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 10))
                            tempstring = game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 1)

                            tempvar4 = CInt(CONST_SSF_UPKEEPCOST * (tempvar3 / 100))

                            If (tempnum6 = 2) Or (tempnum6 = 5) Then
                                tempvar4 = tempvar4 - Helper_AssetItemProductionMarketPrice(tempnum3)
                            End If

                            tempvar2 = 0
                            If (tempnum6 = 3) Then
                                tempvar2 = 100
                                tempsimplelist4.Add(x, tempvar2, tempnum5, 0, 0, 0, 0, True, False)
                            End If

                        End If
                    Next x
                    ' As in the feudal pass, all candidates weigh 100 and the first entry after
                    ' SortHighSpeed is taken.
                    If tempsimplelist4.Counter > -1 Then

                        tempsimplelist4.SortHighSpeed()
                        x = tempsimplelist4.Id(0)

                        tempnum8 = Val(game.Data.StringListObj(racID_main).Data(x, 0))
                        tempnum5 = Val(game.Data.StringListObj(racID_main).Data(x, 1))
                        tempnum6 = Val(game.Data.StringListObj(racID_main).Data(x, 2))
                        ' Only holdings with an item id above 0 are sold, and the price falls back
                        ' to the general list as in the sale pass.
                        If (tempnum6 > 0) Then

                            tempnum15 = Val(game.Data.StringListObj(relationship_spending_s_var).GetData(9, tempnum6, 0))

                            tempsimplelist7 = Helper_SSFprices(tempnum6, -1)
                            tempsimplelist10 = Helper_SSFprices(-1, -1)

                            tempvar2 = tempsimplelist7.FindNr(tempnum5, -1, -1, -1, -1, -1)
                            If tempvar2 = -1 Then
                                tempsimplelist7 = tempsimplelist10
                                tempvar2 = tempsimplelist7.FindNr(tempnum5, -1, -1, -1, -1, -1)
                            End If
                            If tempvar2 > -1 Then

                                ' Half the listed price goes straight into credits (column 40);
                                ' the pots stay unchanged. The holding falls back to column 12's
                                ' SSF or is removed.
                                tempnum25 = CInt(tempsimplelist7.Weight(tempvar2) / 2)
                                tempstring5 = game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 1)
                                tempnum26 = Val(game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 12))

                                game.EventRelatedObj.AddLeaderLog(tempnum8, "Liquidates " & tempstring5 & " (SSF) for " & tempnum25.ToString & " Credits. (is okay with current system)")

                                tempnum21 = tempnum21 + (tempnum25)
                                If tempnum26 > 0 Then
                                    game.Data.StringListObj(racID_main).Data(x, 1) = tempnum26.ToString
                                Else
                                    game.Data.StringListObj(racID_main).RemoveRow(x)
                                End If

                                game.Data.StringListObj(censustool).SetData(0, tempnum8, 40, tempnum21, False)

                            End If
                        End If
                    End If


                End If
            End If
        Next i

        ' total_spent now sums transformation costs only.
        total_spent = 0
        ' A holding qualifies when its SSF has category 1 in column 4, the item id is above 0, the
        ' holder is in this regime, it has no preference for its own type, and columns 12 and 13
        ' are both below 1.
        For x = 0 To game.Data.StringListObj(racID_main).Length
            tempnum5 = Val(game.Data.StringListObj(racID_main).Data(x, 1))
            tempnum6 = Val(game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 4))

            tempnum4 = Val(game.Data.StringListObj(racID_main).Data(x, 2))
            If (tempnum6 = 1) And (tempnum4 > 0) Then
                tempnum8 = Val(game.Data.StringListObj(racID_main).Data(x, 0))
                tempvar2 = Val(game.Data.StringListObj(censustool).GetData(0, tempnum8, 5))
                If (tempvar2 = fl_id_main) Then
                    tempstring = game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 1)

                    tempnum11 = Val(game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 12))
                    tempnum9 = Val(game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 13))
                    tempsimplelist11 = Helper_SSFpreferences(fl_id_main, tempnum8)
                    tempnum15 = Val(game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 11))


                    tempnum13 = tempsimplelist11.FindWeight(tempnum15, -1, -1, -1, -1, -1)
                    If (tempnum13 <= 0) And ((tempnum11 < 1) And (tempnum9 < 1)) Then
                        tempsimplelist2 = Helper_SSFprices(tempnum4, -1)
                        tempnum10 = 0
                        tempnum19 = -1
                        tempnum2 = -1
                        tempnum18 = -1

                        ' Among offers for the same item with the same category and a different
                        ' type, this picks the highest preference, adding the market price for
                        ' types 2 and 5. Only scores above 0 count, and ties keep the first.
                        ' tempnum2 keeps that offer's SSF id and tempnum18 its index.
                        For i = 0 To tempsimplelist2.Counter
                            If (tempsimplelist2.Data4(i) = tempnum6) And (tempnum15 <> tempsimplelist2.Data1(i)) Then
                                tempvar6 = tempsimplelist11.FindWeight(tempsimplelist2.Data1(i), -1, -1, -1, -1, -1)
                                If (tempsimplelist2.Data1(i) = 2) Or (tempsimplelist2.Data1(i) = 5) Then
                                    tempvar6 = tempvar6 + Helper_AssetItemProductionMarketPrice(tempsimplelist2.Data5(i))
                                End If


                                If (tempvar6 > tempnum10) And (tempvar6 > 0) Then
                                    tempnum10 = tempvar6
                                    tempnum19 = tempsimplelist2.Data1(i)
                                    tempnum2 = tempsimplelist2.Id(i)
                                    tempnum18 = i
                                End If
                            End If
                        Next i
                        ' Transforms only when the best score beats the current preference by more
                        ' than 40, and then on one roll in ten.
                        If (tempnum10 > 0) And (tempnum10 - tempnum13 > 40) And (RandyNumber.Next(0, 100) < 10) Then

                            tempnum12 = Val(game.Data.StringListObj(censustool).GetData(0, tempnum8, 40))

                            tempnum17 = Val(game.Data.StringListObj(censustool).GetData(0, tempnum8, 23))
                            ' The cost is 20% of the offer's price rounded up (price 451 costs 91)
                            ' and must fit the buy pot.
                            tempnum25 = System.Math.Ceiling(tempsimplelist2.Weight(tempnum18) * 0.2)

                            If tempnum25 <= tempnum17 Then
                                tempstring8 = game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 1)
                                tempstring9 = game.Data.StringListObj(facID_s_var).GetData(0, tempsimplelist2.Id(tempnum18), 1)

                                game.EventRelatedObj.AddLeaderLog(tempnum8, "Transforms " & tempstring8 & " into " & tempstring9 & " (SSF) for " & tempnum25.ToString & " Credits.")
                                game.EventRelatedObj.Helper_AddDetailedReport(DetailType.GREAT_POSITIVE, tempnum8, "I have transformed " & tempstring8 & " into " & tempstring9 & " (SSF) for " & tempnum25.ToString & " Credits.", -1)

                                tempnum17 = tempnum17 - tempnum25
                                tempnum12 = tempnum12 - tempnum25
                                total_spent = total_spent + tempnum25

                                ' Only the SSF id in column 1 changes, and the item in column 2
                                ' stays; credits and buy pot both drop by the cost.
                                game.Data.StringListObj(racID_main).Data(x, 1) = tempnum2.ToString
                                game.Data.StringListObj(censustool).SetData(0, tempnum8, 40, tempnum12, False)
                                game.Data.StringListObj(censustool).SetData(0, tempnum8, 23, tempnum17, False)
                                ' Type-3 results never become the feat; others compete with a 0–99
                                ' roll against the best roll so far.
                                If tempsimplelist2.Data1(tempnum18) <> 3 Then
                                    tempvar9 = RandyNumber.Next(0, 100)
                                    If tempvar9 > feat_roll Then
                                        feat_leader = tempnum8
                                        feat_roll = tempvar9
                                        feat_ssf_id = tempnum2
                                        feat_text = "I have transformed " & tempstring8 & " into " & tempstring9 & " (SSF) for " & tempnum25.ToString & " Credits."
                                    End If
                                End If
                            End If
                        End If
                    End If

                End If
            End If
        Next x


        ' Half of the transformation spending, rounded up, goes to the population.
        If total_spent > 0 Then game.EventRelatedObj.Helper_DivideCreditsOverPopPrivate("SSF Transformation spending", System.Math.Ceiling(total_spent / 2), True, -1, False)

        ' Column 12 of the regime's PopQuality row is a location id, and the lookup_list row with
        ' that id in column 6 gives the default owner in column 0. The location's X and Y are kept
        ' in budget_s_var and corruption_s_var for placing new items.
        tempnum8 = Val(game.Data.StringListObj(categoryID_PopQuality).GetData(0, fl_id_main, 12))

        default_owner_s_var = Val(game.Data.StringListObj(lookup_list_s_var).GetData(6, tempnum8, 0))
        budget_s_var = -1
        corruption_s_var = -1
        ' Without a default owner, or when the location is not found, both coordinates stay -1.
        If (default_owner_s_var > 0) Then

            tempnum8 = game.HandyFunctionsObj.GetLocationByID(tempnum8)
            If (tempnum8 > -1) Then
                budget_s_var = game.Data.LocObj(tempnum8).X
                corruption_s_var = game.Data.LocObj(tempnum8).Y

            End If
        End If
        ran_s_var = 0

        ' Buying pass: leaders of this regime with column 6 from 1 to 10 may each buy one SSF from
        ' their own offer list, and ran_s_var sums what they pay.
        For i = 0 To game.Data.StringListObj(censustool).Length
            recID_player = Val(game.Data.StringListObj(censustool).Data(i, 0))
            tempnum = Val(game.Data.StringListObj(censustool).Data(i, 5))

            tempnum2 = Val(game.Data.StringListObj(censustool).Data(i, 6))

            tempnum3 = Val(game.Data.StringListObj(censustool).Data(i, 7))

            If (tempnum = fl_id_main) And ((tempnum2 > 0) And (tempnum2 <= 10)) Then

                tempsimplelist7 = Helper_SSFprices(-1, recID_player)
                ' A holding with the SSF tested here links through its item to an owner, and
                ' counts only when that owner's lookup_list column 8 is this regime. Otherwise the
                ' owner is the default one, or column 7 of the leader's row when column 6 is 10.
                tempnum8 = game.Data.StringListObj(racID_main).FindRow2(0, recID_player, 1, 100929)
                found_rebellion = False
                If (tempnum8 > -1) Then found_rebellion = True
                Dim current_ssf_source As Integer = -1
                Dim current_ssf_rebellion As Integer = -1
                If found_rebellion = True Then

                    current_ssf_source = Val(game.Data.StringListObj(racID_main).Data(tempnum8, 2))
                    current_ssf_rebellion = Val(game.Data.StringListObj(relationship_spending_s_var).GetData(9, current_ssf_source, 0))
                    If (current_ssf_rebellion < 1) Then
                        found_rebellion = False
                    End If
                End If
                If found_rebellion = True Then
                    tempnum5 = Val(game.Data.StringListObj(lookup_list_s_var).GetData(0, current_ssf_rebellion, 8))
                    If (tempnum5 <> fl_id_main) Then
                        found_rebellion = False
                    End If
                End If
                If found_rebellion = False Then
                    current_ssf_rebellion = default_owner_s_var
                    If (tempnum2 = 10) Then
                        current_ssf_rebellion = tempnum3
                    End If
                End If

                ' Negative credits are written back as 0 before buying.
                tempnum15 = Val(game.Data.StringListObj(censustool).Data(i, 40))
                If (tempnum15 < 0) Then
                    tempnum15 = 0
                    game.Data.StringListObj(censustool).Data(i, 40) = tempnum15.ToString
                End If

                tempnum14 = Val(game.Data.StringListObj(censustool).Data(i, 23))

                tempsimplelist11 = Helper_SSFpreferences(fl_id_main, recID_player)

                tempnum4 = -1
                tempnum19 = -1

                ' Scores each offer. The type (Data1) must be above 0 and preferred at least 1.
                ' Category (Data4) 3 needs a valid link, 2 is barred when a link is found,
                ' categories below 4 need a default owner, and 1 needs an item (Data5). Items
                ' already held or missing from relationship_spending are barred.
                For i2 = 0 To tempsimplelist7.Counter
                    If (tempsimplelist7.Data1(i2) > 0) Then
                        black_market_buy = True
                        tempnum8 = tempsimplelist11.FindWeight(tempsimplelist7.Data1(i2), -1, -1, -1, -1, -1)
                        If (tempnum8 < 1) Then black_market_buy = False
                        If (tempsimplelist7.Data4(i2) = 3) And (found_rebellion = False) Then
                            black_market_buy = False
                        End If
                        ' Types 2 and 5 add the item's market price times the cube of
                        ' preference/100: preference 50 and price 200 add 200×0.125=25.
                        If (tempsimplelist7.Data1(i2) = 2) Or (tempsimplelist7.Data1(i2) = 5) Then tempnum8 = tempnum8 + CInt(Helper_AssetItemProductionMarketPrice(tempsimplelist7.Data5(i2)) * (tempnum8 / 100) * (tempnum8 / 100) * (tempnum8 / 100))
                        If (tempsimplelist7.Data4(i2) < 4) And (default_owner_s_var <= 0) Then black_market_buy = False
                        If (tempsimplelist7.Data4(i2) = 2) And found_rebellion = True Then black_market_buy = False
                        If (tempsimplelist7.Data4(i2) = 1) And (tempsimplelist7.Data5(i2) < 1) Then black_market_buy = False
                        If (tempsimplelist7.Data5(i2) > 0) Then
                            tempnum6 = Val(game.Data.StringListObj(racID_main).FindRow(2, tempsimplelist7.Data5(i2)))
                            If (tempnum6 > -1) Then black_market_buy = False
                            tempnum10 = Val(game.Data.StringListObj(relationship_spending_s_var).FindRow(9, tempsimplelist7.Data5(i2)))
                            If (tempnum10 = -1) Then black_market_buy = False
                        End If
                        If (black_market_buy = True) Then
                            ' A 0–9 random bonus separates close scores; the strictly highest
                            ' wins, and only a winning offer is checked against the SSF ids the
                            ' leader already holds.
                            tempnum8 = tempnum8 + RandyNumber.Next(0, 10)
                            If (tempnum8 > tempnum19) Then
                                tempnum5 = game.Data.StringListObj(racID_main).FindRow2(0, recID_player, 1, tempsimplelist7.Id(i2))

                                If (tempnum5 = -1) Then
                                    tempnum19 = tempnum8
                                    tempnum4 = i2

                                End If
                            End If
                        End If
                    End If
                Next i2

                ' The winning offer is bought only when its price fits both the buy pot and the
                ' credits; both drop by the price and are floored at 0.
                If tempnum4 > -1 Then
                    tempnum12 = tempsimplelist7.Weight(tempnum4)
                    If (tempnum12 <= tempnum14) Then
                        If (tempnum12 <= tempnum15) Then
                            tempstring9 = game.Data.StringListObj(facID_s_var).GetData(0, tempsimplelist7.Id(tempnum4), 1)

                            game.EventRelatedObj.AddLeaderLog(recID_player, "Buys " & tempstring9 & " (SSF) for " & tempnum12.ToString & " Credits.")

                            game.EventRelatedObj.Helper_AddDetailedReport(DetailType.GREAT_POSITIVE, recID_player, "I have bought " & tempstring9 & " for " & tempnum12.ToString & " Credits. (this has given me a SSF type new Leader Feat)", -1)

                            tempnum14 = tempnum14 - tempnum12

                            tempnum15 = tempnum15 - tempnum12
                            ' Each leader buys at most one SSF per turn, so ran_s_var is the sum
                            ' of single purchases.
                            ran_s_var = ran_s_var + tempnum12
                            If (tempnum15 < 0) Then tempnum15 = 0
                            If (tempnum14 < 0) Then tempnum14 = 0
                            game.Data.StringListObj(censustool).Data(i, 40) = tempnum15.ToString
                            game.Data.StringListObj(censustool).Data(i, 23) = tempnum14.ToString


                            ' A feat candidate follows the SSF's column-12 chain to its last
                            ' positive link, whose id names the picture used in the cinematic.
                            If tempsimplelist7.Data1(tempnum4) <> 3 Then
                                tempvar9 = RandyNumber.Next(0, 100)

                                If tempvar9 > feat_roll Then
                                    feat_leader = recID_player
                                    feat_roll = tempvar9
                                    feat_ssf_id = tempsimplelist7.Id(tempnum4)
                                    tempnum8 = Val(game.Data.StringListObj(facID_s_var).GetData(0, feat_ssf_id, 12))

                                    While (tempnum8 > 0)
                                        feat_ssf_id = tempnum8
                                        tempnum8 = Val(game.Data.StringListObj(facID_s_var).GetData(0, feat_ssf_id, 12))
                                    End While

                                    feat_text = "I have bought " & tempstring9 & " (Social Standing Feat) for " & tempnum12.ToString & " Credits."
                                End If
                            End If
                            ' Category 1 records the holding with its item and removes every offer
                            ' for that item from this leader's list, walking backwards so removals
                            ' keep indexes valid.
                            If (tempsimplelist7.Data4(tempnum4) = 1) Then
                                game.Data.StringListObj(racID_main).AddRowWithData(recID_player.ToString, tempsimplelist7.Id(tempnum4).ToString, tempsimplelist7.Data5(tempnum4).ToString)
                                tempnum8 = tempsimplelist7.Data5(tempnum4)
                                For i2 = tempsimplelist7.Counter To 0 Step -1
                                    If (tempsimplelist7.Data5(i2) = tempnum8) Then
                                        tempsimplelist7.RemoveNr(i2)
                                    End If
                                Next i2

                            ElseIf (tempsimplelist7.Data4(tempnum4) = 2) Then
                                ' Category 2 creates a new item through Helper_AddAsset at the
                                ' owner's location, or at the default coordinates when that
                                ' location is not found. An owner of 0 or less is replaced by the
                                ' default owner.
                                tempnum8 = tempnum8
                                tempnum25 = budget_s_var
                                tempnum26 = corruption_s_var

                                If (current_ssf_rebellion > 0) Then
                                    tempnum8 = Val(game.Data.StringListObj(lookup_list_s_var).GetData(0, current_ssf_rebellion, 6))
                                    tempnum8 = game.HandyFunctionsObj.GetLocationByID(tempnum8)
                                    If (tempnum8 > -1) Then
                                        tempnum25 = game.Data.LocObj(tempnum8).X
                                        tempnum26 = game.Data.LocObj(tempnum8).Y
                                    End If
                                Else
                                    current_ssf_rebellion = default_owner_s_var
                                End If

                                game.EventRelatedObj.Helper_AddAsset(current_ssf_rebellion, tempnum25, tempnum26, 191, True)
                                ' The holding is stored with column 9 of the row at index Length
                                ' of relationship_spending, taken as the item just added.
                                tempnum8 = Val(game.Data.StringListObj(relationship_spending_s_var).Data(game.Data.StringListObj(relationship_spending_s_var).Length, 9))
                                game.Data.StringListObj(racID_main).AddRowWithData(recID_player.ToString, tempsimplelist7.Id(tempnum4).ToString, tempnum8.ToString)
                            Else
                                ' Other categories replace the holding of the SSF named in the
                                ' bought SSF's column 12 and store the new holding with no item.
                                tempnum8 = Val(game.Data.StringListObj(facID_s_var).GetData(0, tempsimplelist7.Id(tempnum4), 12))
                                If (tempnum8 > 0) Then

                                    tempnum5 = Val(game.Data.StringListObj(racID_main).FindRow2(0, recID_player, 1, tempnum8))
                                    If (tempnum5 > -1) Then
                                        game.Data.StringListObj(racID_main).RemoveRow(tempnum5)
                                    End If
                                End If
                                game.Data.StringListObj(racID_main).AddRowWithData(recID_player.ToString, tempsimplelist7.Id(tempnum4).ToString, "")
                            End If
                        End If
                    End If
                End If

            End If
        Next i

        ' A third of the buying spending, rounded up, goes to the population.
        If ran_s_var > 0 Then game.EventRelatedObj.Helper_DivideCreditsOverPopPrivate("SSF Buying", System.Math.Ceiling(ran_s_var / 3), True, -1, False)

        ' Shows one cinematic for the turn's feat. Its key is one more than the highest column-0
        ' value of the RuleVar(971) list divided by 10, with a minimum of 1: a highest value of
        ' 230 gives 24.
        If feat_ssf_id > 0 Then
            tempnum16 = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
            tempnum17 = game.Data.StringListObj(tempnum16).GetHighestValue(0, False)
            tempnum17 = tempnum17 / 10
            If tempnum17 < 0 Then tempnum17 = 0
            tempnum17 = tempnum17 + 1
            If tempnum17 < 1 Then tempnum17 = 1
            tempstring3 = "Social Standing Feat"
            tempstring = feat_text
            game.EventRelatedObj.Helper_AddCinematic(tempnum17, tempstring3, tempstring, "", "shadow/complex1/" & feat_ssf_id.ToString & ".jpg", 21, feat_leader, Nothing, -1, -1, "", "")
            If game.HandyFunctionsObj.useNewGfxVidcom("", -1) Then
                ' The added row gets the key times 10 in column 0 (240 in the example), so the
                ' next call reads back the same step; it is only added for a real leader and when
                ' useNewGfxVidcom allows it.
                tempnum18 = tempnum17 * 10
                If feat_leader > 0 Then
                    game.Data.StringListObj(tempnum16).AddRowWithData(tempnum18.ToString, "", "", "104", "", "", "", "", feat_leader.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If
            End If
        End If

        ' Cleanup of holdings for leaders who left and for column-6 value 10 leaders in a dynasty.
        For i = 0 To game.Data.StringListObj(censustool).Length
            recID_player = Val(game.Data.StringListObj(censustool).Data(i, 0))
            tempnum = Val(game.Data.StringListObj(censustool).Data(i, 5))
            tempnum2 = Val(game.Data.StringListObj(censustool).Data(i, 6))
            tempnum3 = Val(game.Data.StringListObj(censustool).Data(i, 7))
            exit_round = Val(game.Data.StringListObj(censustool).Data(i, 25))
            exit_regime = Val(game.Data.StringListObj(censustool).Data(i, 26))
            ' And binds before Or: leaders with column 5 below 1 whose exit round (column 25) is
            ' this round, or is above 0 and equals the previous round, and whose exit regime
            ' (column 26) is this one.
            If tempnum < 1 And (exit_round = game.Data.Round Or exit_round > 0 And exit_round = game.Data.Round - 1) Then
                If exit_regime = fl_id_main Then
                    dynasty_id = Val(game.Data.StringListObj(censustool).Data(i, 13))
                    tempnum16 = Val(game.Data.StringListObj(facID_predefined).GetData(0, dynasty_id, 16))
                    tempnum15 = Val(game.Data.StringListObj(facID_predefined).GetData(0, dynasty_id, 6))
                    ' Runs backwards because rows are removed inside the loop.
                    For x = game.Data.StringListObj(racID_main).Length To 0 Step -1
                        tempnum8 = Val(game.Data.StringListObj(racID_main).Data(x, 0))
                        tempnum5 = Val(game.Data.StringListObj(racID_main).Data(x, 1))
                        tempnum6 = Val(game.Data.StringListObj(racID_main).Data(x, 2))
                        tempvar2 = Val(game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 4))
                        If tempnum8 = recID_player Then
                            ' A holding passes to the dynasty head when there is a head other than
                            ' the leader and the SSF's category is above 0 and not 4. If the head
                            ' already holds the same SSF and item, the leader's row is removed
                            ' instead.
                            If tempnum16 > 0 And tempnum15 > 0 And tempnum15 <> recID_player And tempvar2 <> 4 And tempvar2 > 0 Then
                                tempvar2 = Val(game.Data.StringListObj(racID_main).FindRow3(0, tempnum15, 1, tempnum5, 2, tempnum6))
                                If tempvar2 > -1 Then
                                    game.Data.StringListObj(racID_main).RemoveRow(x)
                                Else
                                    game.Data.StringListObj(racID_main).Data(x, 0) = tempnum15.ToString
                                End If
                            Else
                                ' Otherwise the holding is removed, and for category 2 the item's
                                ' relationship_spending row is removed with it.
                                game.Data.StringListObj(racID_main).RemoveRow(x)
                                If tempvar2 = 2 Then
                                    tempvar7 = game.Data.StringListObj(relationship_spending_s_var).FindRow(9, tempnum6)
                                    If tempvar7 > -1 Then
                                        game.Data.StringListObj(relationship_spending_s_var).RemoveRow(tempvar7)
                                    End If
                                End If
                            End If
                        End If
                    Next x
                End If
            ElseIf tempnum = fl_id_main And tempnum2 = 10 Then
                ' For an active leader with column 6 equal to 10 in a dynasty headed by someone
                ' else, each category-2 holding is checked. When its item's owner differs from
                ' column 7, is above 0 and has a known location, columns 3 and 4 of the item are
                ' set to that location's X and Y.
                dynasty_id = Val(game.Data.StringListObj(censustool).Data(i, 13))
                tempnum16 = Val(game.Data.StringListObj(facID_predefined).GetData(0, dynasty_id, 16))
                tempnum15 = Val(game.Data.StringListObj(facID_predefined).GetData(0, dynasty_id, 6))
                If tempnum16 > 0 And tempnum15 > 0 And tempnum15 <> recID_player Then
                    For x = game.Data.StringListObj(racID_main).Length To 0 Step -1
                        tempnum8 = Val(game.Data.StringListObj(racID_main).Data(x, 0))
                        tempnum5 = Val(game.Data.StringListObj(racID_main).Data(x, 1))
                        tempnum6 = Val(game.Data.StringListObj(racID_main).Data(x, 2))
                        tempvar2 = Val(game.Data.StringListObj(facID_s_var).GetData(0, tempnum5, 4))
                        If tempnum8 = recID_player And tempnum3 > 0 Then
                            If tempvar2 = 2 Then
                                tempvar3 = Val(game.Data.StringListObj(relationship_spending_s_var).GetData(9, tempnum6, 0))
                                If tempvar3 <> tempnum3 Then
                                    If tempvar3 > 0 Then
                                        tempnum9 = Val(game.Data.StringListObj(lookup_list_s_var).GetData(0, tempvar3, 6))
                                        tempnum10 = -1
                                        If tempnum9 > 0 Then
                                            tempnum10 = game.HandyFunctionsObj.GetLocationByID(tempnum9)
                                        End If
                                        If tempnum10 > -1 Then
                                            game.Data.StringListObj(relationship_spending_s_var).SetData(9, tempnum6, 0, tempvar3, False)
                                            game.Data.StringListObj(relationship_spending_s_var).SetData(9, tempnum6, 3, game.Data.LocObj(tempnum10).X, False)
                                            game.Data.StringListObj(relationship_spending_s_var).SetData(9, tempnum6, 4, game.Data.LocObj(tempnum10).Y, False)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next x
                End If
            End If
        Next i

    End Sub

End Class
