' Applies two council decisions (salary levels and council budget shares) and turns a character's
' relation value into percentage modifiers for production, costs, bonuses and morale. Both
' decision handlers read the player's entries from UDS keys (CONFIRM, INSTANCE1ID and one BUDGET
' key per category or organisation). They then write the new values into string lists, stamp a
' confirmation round, remove the pending speech row and show an acknowledgement through the Vidcom
' helpers. Column 20 of the character salary-relation list is the shared state: the salary
' decision and Helper_DoSeniorityChangeEffects move it within 0 to 100, and the modifier functions
' read it with 50 as the neutral point that yields 100%. Each list is found by passing the id from
' CheckStringlistID to GetStringListByID, and the index that returns is what StringListObj is
' indexed with.
Imports System.Math

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Applies the salary screen for the regime whose turn it is. It first derives three
    ''' regime-wide averages: a worker-weighted value from the governors list, private credit growth
    ''' per head of population, and quantity-weighted soldier morale. If the player confirmed, it
    ''' stores eight new salary levels, moves the relation of each character whose category level
    ''' changed and, for the soldier category, changes morale through ExecHardcodedSet. It ends by
    ''' stamping the confirmation round and presenting the result text.
    ''' </summary>
    Public Sub ExecHardcodedDecision_SetSalaries(storyId As Integer)
        Dim SE_data As String = "SE_Data"

        Dim counter As Integer
        Dim confirmed As Integer
        Dim councillor As Integer
        Dim results As String
        Dim responseName As String
        Dim tText As String
        Dim regId As Integer
        Dim orgId As Integer
        Dim name As String
        Dim realname As String
        Dim title As String
        Dim usersXRef As Integer
        Dim locClass As Integer
        Dim sortList As SimpleList

        ' Grab IOM classes
        Dim IOMclass = CheckStringlistID("SE_IO", 158, 0, 0)

        ' regId is the regime's id rather than its index; the org, salary and character lists are
        ' all matched against this id.
        regId = game.Data.RegimeObj(game.Data.Turn).id

        ' Grab database classes
        Dim SLregimesS = CheckStringlistID(SE_data, 191, 0, 0)
        Dim SLregimesL = game.HandyFunctionsObj.GetStringListByID(SLregimesS)
        Dim SLchar_salaryrelationS = CheckStringlistID(SE_data, 196, 0, 0)
        Dim SLchar_salaryrelationL = game.HandyFunctionsObj.GetStringListByID(SLchar_salaryrelationS)
        Dim SLodbbudgetS = CheckStringlistID(SE_data, 204, 0, 0)
        Dim SLodbbudgetL = game.HandyFunctionsObj.GetStringListByID(SLodbbudgetS)
        SLregimesS = CheckStringlistID(SE_data, 191, 0, 0)
        SLregimesL = game.HandyFunctionsObj.GetStringListByID(SLregimesS)
        SLchar_salaryrelationS = CheckStringlistID(SE_data, 196, 0, 0)
        SLchar_salaryrelationL = game.HandyFunctionsObj.GetStringListByID(SLchar_salaryrelationS)

        Dim SLorgsS = CheckStringlistID(SE_data, 123, 0, 0)
        Dim SLorgsL = game.HandyFunctionsObj.GetStringListByID(SLorgsS)

        '  SALARY LEVEL PERCENTAGE
        Dim SLsalarylevelS = CheckStringlistID(SE_data, 364, 0, 0)
        Dim SLsalarylevelL = game.HandyFunctionsObj.GetStringListByID(SLsalarylevelS)

        Dim SLlocsS = CheckStringlistID(SE_data, 144, 0, 0)
        Dim SLlocsL = game.HandyFunctionsObj.GetStringListByID(SLlocsS)
        Dim SLbudgetsharesS = CheckStringlistID(SE_data, 184, 0, 0)
        Dim SLbudgetsharesL = game.HandyFunctionsObj.GetStringListByID(SLbudgetsharesS)
        Dim SLorgzonesS = CheckStringlistID(SE_data, 188, 0, 0)
        Dim SLorgzonesL = game.HandyFunctionsObj.GetStringListByID(SLorgzonesS)

        Dim SLspeechesS = CheckStringlistID("SE_Present", 79, 0, 0)
        Dim SLspeechesL = game.HandyFunctionsObj.GetStringListByID(SLspeechesS)

        Dim SLregcharsXrefS = CheckStringlistID(SE_data, 185, 0, 0)
        Dim SLregcharsXrefL = game.HandyFunctionsObj.GetStringListByID(SLregcharsXrefS)
        Dim SLusersXrefS = CheckStringlistID(SE_data, 189, 0, 0)
        Dim SLusersXrefL = game.HandyFunctionsObj.GetStringListByID(SLusersXrefS)
        Dim SLregimecharsXrefS = CheckStringlistID(SE_data, 186, 0, 0)
        Dim SLregimecharsXrefL = game.HandyFunctionsObj.GetStringListByID(SLregimecharsXrefS)
        Dim SLsalaryconfirm1stS = CheckStringlistID(SE_data, 210, 0, 0)
        Dim SLsalaryconfirm1stL = game.HandyFunctionsObj.GetStringListByID(SLsalaryconfirm1stS)
        Dim SLzonestabilityS = CheckStringlistID(SE_data, 160, 0, 0)
        Dim SLzonestabilityL = game.HandyFunctionsObj.GetStringListByID(SLzonestabilityS)
        Dim SLodbgovernorsXrefS = CheckStringlistID(SE_data, 289, 0, 0)
        Dim SLodbgovernorsXrefL = game.HandyFunctionsObj.GetStringListByID(SLodbgovernorsXrefS)

        Dim divNation_popcred As Integer = 0

        ' Despite their names these hold totals: growth times 10, worker counts and population
        ' counts, which are divided after the loop.
        Dim percentageChangeTotal As Integer = 0
        Dim percentageChangeRunCounter As Integer = 0
        Dim percentageChangePopCounter As Integer = 0
        Dim soldierMoraleChange As Integer

        Dim SLCount1 As Integer
        Dim SLCount2 As Integer
        Dim SLCount3 As Integer
        Dim SLCount4 As Integer


        ' Only organisations whose column 8 holds regId contribute; each adds its zone stability
        ' values, read by orgId and key, to the running totals.
        For counter = 0 To game.Data.StringListObj(SLorgsL).Length
            If CInt(Val(game.Data.StringListObj(SLorgsL).Data(counter, 8))) = regId Then
                orgId = CInt(Val(game.Data.StringListObj(SLorgsL).Data(counter, 0)))
                SLCount1 = CInt(Val(game.Data.StringListObj(SLzonestabilityL).GetData2(0, orgId, 1, "privateCreditsGrowth", 2)))
                SLCount2 = CInt(Val(game.Data.StringListObj(SLzonestabilityL).GetData2(0, orgId, 1, "pop", 2)))
                SLCount3 = CInt(Val(game.Data.StringListObj(SLzonestabilityL).GetData2(0, orgId, 1, "worker", 2)))
                SLCount4 = CInt(Val(game.Data.StringListObj(SLzonestabilityL).GetData2(0, orgId, 1, "workerHapiness", 2)))
                ' Multiplying by workers makes the later division a worker-weighted mean. Example:
                ' governor values 10 and 20 with 100 and 300 workers give (1000 + 6000) / 400 =
                ' 17.5, which becomes 18 when stored in an Integer.
                divNation_popcred += (CInt(Val(game.Data.StringListObj(SLodbgovernorsXrefL).GetData(0, orgId, 2))) * SLCount3)
                ' Growth is scaled by 10 here but divided by total population, not workers, so 5
                ' growth over 25 population gives avg_privatecred = 50 / 25 = 2.
                percentageChangeTotal += (SLCount1 * 10)
                percentageChangeRunCounter += SLCount3
                percentageChangePopCounter += SLCount2
            End If
        Next

        ' Figure out soldiers avg salary level 
        Dim divSoldier_avgmor As Integer = 0
        Dim divSoldier_tot As Integer = 0
        ' Counts only units of this regime with PreDef = -1 whose historical unit has variable 11
        ' below 1; each subformation adds morale times quantity to divSoldier_tot and its quantity
        ' to divSoldier_avgmor.
        For counter = 0 To game.Data.UnitCounter
            If game.Data.RegimeObj(game.Data.UnitObj(counter).Regime).id = regId And _
            game.Data.UnitObj(counter).PreDef = -1 AndAlso _
            game.Data.HistoricalUnitObj(game.Data.UnitObj(counter).Historical).GiveHisVarValue(11) < 1 Then
                For lenCount As Integer = 0 To game.Data.UnitObj(counter).SFCount
                    ' Example: 10 troops at morale 80 and 30 at morale 40 give (800 + 1200) / 40 =
                    ' 50 as avg_soldiermor.
                    divSoldier_tot += game.Data.SFObj(game.Data.UnitObj(counter).SFList(lenCount)).Mor * game.Data.SFObj(game.Data.UnitObj(counter).SFList(lenCount)).Qty
                    divSoldier_avgmor += game.Data.SFObj(game.Data.UnitObj(counter).SFList(lenCount)).Qty
                Next
            End If
        Next
        Dim avg_popcred As Integer
        ' Each average stays 0 when its divisor is 0, so a regime with no matching orgs or units
        ' gets zero averages instead of a division error; the Double from "/" is rounded on
        ' assignment to Integer.
        If percentageChangeRunCounter > 0 Then avg_popcred = divNation_popcred / percentageChangeRunCounter
        Dim avg_privatecred As Integer
        If percentageChangePopCounter > 0 Then avg_privatecred = percentageChangeTotal / percentageChangePopCounter
        Dim avg_soldiermor As Integer
        If divSoldier_avgmor > 0 Then avg_soldiermor = divSoldier_tot / divSoldier_avgmor

        ' The character returned for second argument 8 is the speaker of the reply; these details
        ' are read again after the loop because the minister loop overwrites realname, title and
        ' tText.
        usersXRef = Helper_GetCharacterId(regId, 8, 0, 0, -1)
        name = game.Data.StringListObj(SLchar_salaryrelationL).GetData(0, usersXRef, 2)
        realname = game.Data.StringListObj(SLchar_salaryrelationL).GetData(0, usersXRef, 3)
        title = game.Data.StringListObj(SLchar_salaryrelationL).GetData(0, usersXRef, 4)
        tText = Helper_GetCharacterJobTitle(usersXRef, False, False)

        ' Grab user inputs
        confirmed = CInt(Val(CheckUDSKey("CONFIRM", "", 0, 0)))
        ' councillor is only used to locate the speech row removed near the end.
        councillor = CInt(Val(CheckUDSKey("INSTANCE1ID", "", 0, 0)))

        sortList = New SimpleList

        ' blank_sc is the inverse of a non-zero CONFIRM and also chooses which acknowledgement
        ' text is shown.
        Dim blank_sc As Boolean = False
        If confirmed = 0 Then blank_sc = True

        If blank_sc = False Then

            Dim SC_number As Integer
            Dim SC_change As Integer
            Dim SC_ratio As Single
            Dim SC_budget_old As Integer
            Dim SC_budget_new As Integer
            Dim SC_commerceTaxCost As Integer
            Dim SC_salaryRelation As Integer
            Dim SC_regCharXRef As Integer
            Dim SC_title2 As Integer
            Dim SC_minister As Integer
            Dim SC_category As Integer
            Dim SC_relationByLevel As Integer
            Dim SC_govOrgId As Integer
            Dim SC_ministryId As Integer

            Dim SC_changeMediumRelationManagementSkill As Integer

            sortList = New SimpleList

            SC_ministryId = 0
            SC_govOrgId = 0
            SC_number = 1

            ' Runs SC_number 1 through 8 and maps each to a category code. Code 101 is the only
            ' one above 100 and takes the soldier-morale path; the seven codes below 100 take the
            ' character-relation path.
            Do Until SC_number = 9

                If SC_number = 1 Then SC_category = 6
                If SC_number = 2 Then SC_category = 4
                If SC_number = 3 Then SC_category = 5
                If SC_number = 4 Then SC_category = 3
                If SC_number = 5 Then SC_category = 10
                If SC_number = 6 Then SC_category = 1
                If SC_number = 7 Then SC_category = 8
                If SC_number = 8 Then SC_category = 101

                ' The old level is read before the new one is written because their difference
                ' drives every effect below. The write happens for all eight categories even when
                ' the entry is unchanged.
                SC_budget_old = CInt(Val(game.Data.StringListObj(SLsalarylevelL).GetData2(0, regId, 1, SC_category, 2)))
                ' The key is built from the category code, so the first pass reads BUDGET6.
                SC_budget_new = CInt(Val(CheckUDSKey(("BUDGET" & SC_category.ToString), "", 0, 0)))
                game.Data.StringListObj(SLsalarylevelL).SetData2(0, regId, 1, SC_category, 2, SC_budget_new, True)

                ' A positive difference is a raise and a negative one a cut; zero leaves relations
                ' and morale untouched.
                SC_commerceTaxCost = SC_budget_new - SC_budget_old

                If SC_category < 100 Then

                    ' Matches rows whose column 5 is this regime and whose column 6 equals the
                    ' category, so several characters sharing a category are each adjusted.
                    For counter = 0 To game.Data.StringListObj(SLchar_salaryrelationL).Length
                        SC_regCharXRef = CInt(Val(game.Data.StringListObj(SLchar_salaryrelationL).Data(counter, 5)))
                        If SC_regCharXRef = regId Then
                            SC_title2 = CInt(Val(game.Data.StringListObj(SLchar_salaryrelationL).Data(counter, 6)))
                            If SC_title2 = SC_category Then
                                SC_minister = CInt(Val(game.Data.StringListObj(SLchar_salaryrelationL).Data(counter, 0)))
                                SC_salaryRelation = CInt(Val(game.Data.StringListObj(SLchar_salaryrelationL).Data(counter, 20)))
                                SC_changeMediumRelationManagementSkill = CInt(Val(game.Data.StringListObj(SLchar_salaryrelationL).Data(counter, 49)))
                                realname = game.Data.StringListObj(SLchar_salaryrelationL).GetData(0, SC_minister, 3)
                                title = game.Data.StringListObj(SLchar_salaryrelationL).GetData(0, SC_minister, 4)
                                tText = Helper_GetCharacterJobTitle(SC_minister, False, False)

                                SC_relationByLevel = SC_commerceTaxCost

                                ' A cut costs 10 × sqrt(|difference|) × column 49 / 100. Example:
                                ' a cut of 16 with column 49 at 50 gives 10 × 4 × 0.5 = 20, taking
                                ' relation 60 to 40; a higher column 49 makes cuts hurt more.
                                If SC_relationByLevel < 0 Then
                                    SC_relationByLevel = Abs(SC_relationByLevel)
                                    SC_relationByLevel = 10 * Sqrt(SC_relationByLevel) * (SC_changeMediumRelationManagementSkill / 100)

                                    SC_salaryRelation -= SC_relationByLevel
                                    ' Relation is held in 0..100; the clamped value is written
                                    ' back as text into column 20 of the same row.
                                    If 0 > SC_salaryRelation Then SC_salaryRelation = 0
                                    game.Data.StringListObj(SLchar_salaryrelationL).Data(counter, 20) = SC_salaryRelation.ToString
                                    ' Only a non-zero loss is logged, but the results line is
                                    ' added either way.
                                    If SC_relationByLevel > 0 Then
                                        Helper_LeaderRelationLog(SC_minister, ("-" & SC_relationByLevel.ToString & " due to change of salary level."))
                                    End If
                                    results += (realname & " " & title & " (" & tText & ") relation decreased with -" & SC_relationByLevel.ToString & "." & vbNewLine)
                                Else
                                    If SC_relationByLevel > 0 Then
                                        ' A raise uses the complement 100 - column 49, so the same
                                        ' column that enlarges losses shrinks gains. Example: a
                                        ' raise of 25 with column 49 at 20 gives 10 × 5 × 0.8 =
                                        ' 40.
                                        SC_relationByLevel = 10 * Sqrt(SC_relationByLevel) * ((100 - SC_changeMediumRelationManagementSkill) / 100)
                                        SC_salaryRelation += SC_relationByLevel
                                        If 100 < SC_salaryRelation Then SC_salaryRelation = 100
                                        game.Data.StringListObj(SLchar_salaryrelationL).Data(counter, 20) = SC_salaryRelation.ToString

                                        results += (realname & " " & title & " (" & tText & ") relation increased with +" & SC_relationByLevel.ToString & "." & vbNewLine)
                                        If SC_relationByLevel > 0 Then Helper_LeaderRelationLog(SC_minister, ("+" & SC_relationByLevel.ToString & " due to change of salary level."))
                                    End If
                                End If

                            End If
                        End If
                    Next
                End If

                ' Only category 101 can pass this test, and only when its level actually changed.
                If SC_commerceTaxCost <> 0 And SC_category > 100 Then

                    ' Compares the size of the salary change with the mean of the two regime
                    ' averages plus 5; the +5 keeps the divisor above zero when both averages are
                    ' 0. Example: a change of 10 with averages 20 and 30 gives 10 / 30 = 0.333.
                    SC_ratio = CSng((Abs(SC_commerceTaxCost)) / (((avg_privatecred + avg_popcred) / 2) + 5))
                    ' Continuing the example, Ceiling(33.3) = 34, then sqrt(34) × 5 = 29.2, stored
                    ' as 29, so the morale effect grows with the square root of the relative
                    ' change.
                    SC_change = Ceiling(100 * SC_ratio)
                    SC_change = Sqrt(SC_change) * 5
                    ' Starting morale is kept because avg_soldiermor is changed in place, and both
                    ' the message and the relative change need the value from before.
                    Dim tempOriginalSoldierMorale As Integer = avg_soldiermor
                    If SC_commerceTaxCost > 0 Then
                        avg_soldiermor += Helper_GetInversePercentage(avg_soldiermor, SC_change, 100)
                    End If
                    If SC_commerceTaxCost < 0 Then
                        ' A cut removes SC_change percent of current morale; 50 with SC_change 29
                        ' loses 14.5, which rounds to 14 and leaves 36.
                        avg_soldiermor -= CInt((avg_soldiermor * SC_change) / 100)
                    End If

                    If avg_soldiermor > 100 Then avg_soldiermor = 100
                    If avg_soldiermor < 0 Then avg_soldiermor = 0

                    ' Relative change in percent; the +1 avoids division by zero when starting
                    ' morale is 0. Example: 50 falling to 36 gives 100 × (-14 / 51) = -27.
                    soldierMoraleChange = 100 * ((avg_soldiermor - tempOriginalSoldierMorale) / (tempOriginalSoldierMorale + 1))


                    ' With starting morale below 1, the message reports the new absolute morale
                    ' instead of a difference.
                    If tempOriginalSoldierMorale < 1 Then
                        results += ("Soldier morale will be +" & (avg_soldiermor).ToString & " points." & vbNewLine)
                    Else
                        If SC_commerceTaxCost > 0 Then
                            results += ("Soldier Morale increased with +" & (avg_soldiermor - tempOriginalSoldierMorale).ToString & " points due to your increase of Soldiers' salary." & vbNewLine)
                        Else
                            results += ("Soldier Morale decreased with " & (avg_soldiermor - tempOriginalSoldierMorale).ToString & " points due to your lowering of Soldiers' salary." & vbNewLine)
                        End If
                    End If

                    ' The sign is inverted before the call, so the example's drop of 27 is passed
                    ' to ExecHardcodedSet as +27.
                    soldierMoraleChange = 0 - soldierMoraleChange

                    ' Execute the effect
                    game.EventRelatedObj.ExecHardcodedSet(36, -1, regId, soldierMoraleChange, "", -1)

                End If

                SC_number += 1
            Loop

        End If

        ' Stored for the regime whether or not the player confirmed, with the value of the current
        ' round plus 12.
        game.Data.StringListObj(SLsalaryconfirm1stL).SetData2(0, regId, 1, "confirmSalaries", 2, game.Data.Round + 3 * 4, True)

        ' Restores the speaker's details, which the minister loop replaced with those of the last
        ' character matched.
        Dim a = usersXRef
        name = game.Data.StringListObj(SLchar_salaryrelationL).GetData(0, a, 2)
        realname = game.Data.StringListObj(SLchar_salaryrelationL).GetData(0, a, 3)
        title = game.Data.StringListObj(SLchar_salaryrelationL).GetData(0, a, 4)
        tText = Helper_GetCharacterJobTitle(a, False, False)

        ' Define response name and title -- Option 1
        responseName = realname & " " & title

        ' Clear story speech
        locClass = game.Data.StringListObj(SLspeechesL).FindRow2(11, storyId, 12, councillor)
        game.Data.StringListObj(SLspeechesL).RemoveRow(locClass)


        ' -- PRESENT VIDEO COMMCENTER RESULTS AND OPPTIONS

        ' Shared procedures and settings
        Helper_PlayWav_Acknowledged(a, False)

        ' Setup vid
        Helper_Vidcom_Setup(a, False)

        ' TEXT
        If blank_sc = True Then tText = ("Acknowledged sir." & " Salaries" & " have been kept as they are.") Else _
        tText = ("Acknowledged sir." & " Salaries" & " will be adjusted accordingly." & vbNewLine & vbNewLine & results)
        ' When confirmed, the text carries the accumulated results lines; results starts as
        ' Nothing, which concatenates as an empty string.
        Helper_Vidcom_Text(tText, False)

        ' BUTTONS
        Call helper_vidcom_buttons(Nothing, False)

        ' -- END PRESENT VIDEO COMMCENTER RESULTS AND OPPTIONS

    End Sub

    ''' <summary>
    ''' Rescales the budget shares of the zones under one councillor. The councillor key comes from
    ''' INSTANCE1ID. The entered amounts (one BUDGET key per organisation) are scaled so their total
    ''' matches the total of the shares they replace, trimmed to at most 100, and written back into
    ''' column 3 of the budget list. The confirmation round is stamped and the acknowledgement shown
    ''' whether or not the player confirmed.
    ''' </summary>
    Public Sub ExecHardcodedDecision_SetBudgetCouncil(storyId As Integer)

        Dim SE_data As String = "SE_Data"
        Dim counter As Integer
        Dim confirmed As Integer
        Dim councillor As Integer
        Dim results As String
        Dim tText As String
        Dim regId As Integer
        Dim name As String
        Dim realname As String
        Dim title As String
        Dim step3 As Integer
        Dim usersXRef As Integer
        Dim locClass As Integer
        Dim sortList As SimpleList

        ' Grab IOM classes
        Dim IOMclass = CheckStringlistID("SE_IO", 158, 0, 0)

        regId = game.Data.RegimeObj(game.Data.Turn).id

        ' Grab database classes
        Dim SLregimesS = CheckStringlistID(SE_data, 191, 0, 0)
        Dim SLregimesL = game.HandyFunctionsObj.GetStringListByID(SLregimesS)
        Dim SLchar_salaryrelationS = CheckStringlistID(SE_data, 196, 0, 0)
        Dim SLchar_salaryrelationL = game.HandyFunctionsObj.GetStringListByID(SLchar_salaryrelationS)
        Dim SLodbbudgetS = CheckStringlistID(SE_data, 204, 0, 0)
        Dim SLodbbudgetL = game.HandyFunctionsObj.GetStringListByID(SLodbbudgetS)
        SLregimesS = CheckStringlistID(SE_data, 191, 0, 0)
        SLregimesL = game.HandyFunctionsObj.GetStringListByID(SLregimesS)
        SLchar_salaryrelationS = CheckStringlistID(SE_data, 196, 0, 0)
        SLchar_salaryrelationL = game.HandyFunctionsObj.GetStringListByID(SLchar_salaryrelationS)

        Dim SLorgsS = CheckStringlistID(SE_data, 123, 0, 0)
        Dim SLorgsL = game.HandyFunctionsObj.GetStringListByID(SLorgsS)

        Dim SLzonesS = CheckStringlistID(SE_data, 148, 0, 0)
        Dim SLzonesL = game.HandyFunctionsObj.GetStringListByID(SLzonesS)
        Dim SLlocsS = CheckStringlistID(SE_data, 144, 0, 0)
        Dim SLlocsL = game.HandyFunctionsObj.GetStringListByID(SLlocsS)

        Dim SLbudget1stS = CheckStringlistID(SE_data, 184, 0, 0)
        Dim SLbudget1stL = game.HandyFunctionsObj.GetStringListByID(SLbudget1stS)
        Dim SLorgzonesS = CheckStringlistID(SE_data, 188, 0, 0)
        Dim SLorgzonesL = game.HandyFunctionsObj.GetStringListByID(SLorgzonesS)

        Dim SLspeechesS = CheckStringlistID("SE_Present", 79, 0, 0)
        Dim SLspeechesL = game.HandyFunctionsObj.GetStringListByID(SLspeechesS)
        Dim SLregcharsXrefS = CheckStringlistID(SE_data, 185, 0, 0)
        Dim SLregcharsXrefL = game.HandyFunctionsObj.GetStringListByID(SLregcharsXrefS)
        Dim SLusersXrefS = CheckStringlistID(SE_data, 189, 0, 0)
        Dim SLusersXrefL = game.HandyFunctionsObj.GetStringListByID(SLusersXrefS)
        Dim SLregimecharsXrefS = CheckStringlistID(SE_data, 186, 0, 0)
        Dim SLregimecharsXrefL = game.HandyFunctionsObj.GetStringListByID(SLregimecharsXrefS)
        Dim SLbudgetconfirm1stS = CheckStringlistID(SE_data, 210, 0, 0)
        Dim SLbudgetconfirm1stL = game.HandyFunctionsObj.GetStringListByID(SLbudgetconfirm1stS)

        Dim budgetText As String

        ' Grab user inputs
        confirmed = CInt(Val(CheckUDSKey("CONFIRM", "", 0, 0)))
        councillor = CInt(Val(CheckUDSKey("INSTANCE1ID", "", 0, 0)))

        ' define
        counter = councillor
        ' step3 is column 1 of the budget row keyed by the councillor, and it selects which zones
        ' take part by matching their column 3 in the org zones list.
        step3 = CInt(Val(game.Data.StringListObj(SLbudget1stL).GetData(0, counter, 1)))


        ' The speaker is the character returned for second argument 5 and this councillor key.
        usersXRef = Helper_GetCharacterId(regId, 5, counter, 0, -1)
        name = game.Data.StringListObj(SLchar_salaryrelationL).GetData(0, usersXRef, 2)
        realname = game.Data.StringListObj(SLchar_salaryrelationL).GetData(0, usersXRef, 3)
        title = game.Data.StringListObj(SLchar_salaryrelationL).GetData(0, usersXRef, 4)
        tText = Helper_GetCharacterJobTitle(usersXRef, False, False)

        sortList = New SimpleList

        Dim blank_sc As Boolean = False
        If confirmed = 0 Then blank_sc = True

        If blank_sc = False Then

            Dim SC_number As Integer
            Dim SC_orgId As Integer
            Dim SC_zoneId As Integer
            Dim SC_regimeId As Integer
            Dim SC_percentage As Integer
            Dim SC_zoneType As Integer
            Dim SC_councillor As Integer
            Dim SC_budget_old As Integer
            Dim SC_share As Integer
            Dim SC_totalBasis As Integer
            Dim SC_budgetSharePercentage As Single
            Dim SC_counter As Integer
            Dim SC_desiredBudgetSum As Integer

            sortList = New SimpleList

            SC_desiredBudgetSum = 0
            SC_totalBasis = 0

            ' Keeps only rows of this regime whose zone has type 2 in column 2 and whose column 3
            ' equals step3.
            For SC_number = 0 To game.Data.StringListObj(SLbudget1stL).Length

                SC_orgId = CInt(Val(game.Data.StringListObj(SLbudget1stL).Data(SC_number, 0)))
                SC_zoneId = CInt(Val(game.Data.StringListObj(SLbudget1stL).Data(SC_number, 1)))
                SC_regimeId = CInt(Val(game.Data.StringListObj(SLbudget1stL).Data(SC_number, 2)))
                SC_percentage = CInt(Val(game.Data.StringListObj(SLbudget1stL).Data(SC_number, 3)))

                SC_zoneType = CInt(Val(game.Data.StringListObj(SLorgzonesL).GetData(0, SC_zoneId, 2)))
                SC_councillor = CInt(Val(game.Data.StringListObj(SLorgzonesL).GetData(0, SC_zoneId, 3)))

                If SC_regimeId = regId And SC_zoneType = 2 And SC_councillor = step3 Then
                    ' The player's entry for the organisation; negative entries count as 0, so
                    ' they cannot lower the total.
                    SC_budget_old = CInt(Val(CheckUDSKey(("BUDGET" & SC_orgId.ToString), "", 0, 0)))
                    ' SC_totalBasis sums the stored percentages of the matched rows, which is the
                    ' total the new shares are scaled to keep.
                    SC_totalBasis += SC_percentage
                    SC_share = SC_budget_old
                    If SC_share < 0 Then SC_share = 0
                    ' The row index is stored as the id so each scaled weight can be written back
                    ' to its own row.
                    sortList.Add(SC_number, SC_share, 0, 0, 0, 0, 0, True, False)
                    SC_desiredBudgetSum += SC_share
                End If

            Next

            ' The scale factor is the sum of the old shares over the sum of the entered values, so
            ' the shares keep their old total. Example: entries 60 and 90 against old shares
            ' totalling 100 give 0.667, so the weights become 40 and 60.
            If SC_totalBasis > 0 And SC_desiredBudgetSum > 0 Then SC_budgetSharePercentage = SC_totalBasis / SC_desiredBudgetSum Else SC_budgetSharePercentage = 1
            ' The sum is rebuilt from the scaled weights because that is the total the trimming
            ' loop compares against 100.
            SC_desiredBudgetSum = 0

            For SC_counter = 0 To sortList.Counter
                sortList.Weight(SC_counter) = sortList.Weight(SC_counter) * SC_budgetSharePercentage
                SC_desiredBudgetSum += sortList.Weight(SC_counter)
            Next

            ' Removes one point per pass from the entry that ReverseSort places first, sorting
            ' again on each pass, until the total is 100 or less. A total already at or below 100
            ' is left alone; weights of 60 and 45 lose five points in total over five passes.
            Do While SC_desiredBudgetSum > 100

                sortList.ReverseSort()
                sortList.Weight(0) -= 1
                SC_desiredBudgetSum -= 1

            Loop

            ' Each weight is written back as text into column 3 of the row stored as that entry's
            ' id.
            For SC_counter = 0 To sortList.Counter
                game.Data.StringListObj(SLbudget1stL).Data(sortList.Id(SC_counter), 3) = sortList.Weight(SC_counter).ToString
            Next

        End If

        ' Stamped under the councillor key with the current round, whether or not the player
        ' confirmed.
        game.Data.StringListObj(SLregimecharsXrefL).SetData2(0, counter, 1, "confirmBudget", 2, game.Data.Round, True)

        Dim a = usersXRef
        name = game.Data.StringListObj(SLchar_salaryrelationL).GetData(0, a, 2)
        realname = game.Data.StringListObj(SLchar_salaryrelationL).GetData(0, a, 3)
        title = game.Data.StringListObj(SLchar_salaryrelationL).GetData(0, a, 4)
        tText = Helper_GetCharacterJobTitle(a, False, False)

        ' Define response name and title -- Option 1
        results = realname & " " & title

        ' Clear story speech
        locClass = game.Data.StringListObj(SLspeechesL).FindRow2(11, storyId, 12, councillor)
        game.Data.StringListObj(SLspeechesL).RemoveRow(locClass)

        ' Only a fixed acknowledgement is shown in either case; the new shares are not listed in
        ' the text.
        If blank_sc = True Then budgetText = ("Acknowledged sir." & " Budget" & " has been kept as it is.") Else _
        budgetText = ("Acknowledged sir." & " Budget" & " will be reshuffled.")

        ' -- PRESENT VIDEO COMMCENTER RESULTS AND OPPTIONS

        ' Shared procedures and settings
        Helper_PlayWav_Acknowledged(a, False)

        ' Setup vid
        Helper_Vidcom_Setup(a, False)

        ' TEXT
        Helper_Vidcom_Text(budgetText, False)

        ' BUTTONS
        Call helper_vidcom_buttons(Nothing, False)

        ' -- END PRESENT VIDEO COMMCENTER RESULTS AND OPPTIONS

    End Sub

    ''' <summary>
    ''' Shifts the relation of every other character of regId after notCharId is appointed or
    ''' relieved. Characters sharing notCharId's category in column 13 feel the full change; others
    ''' get a third of it, rounded up. A negative seniorityPercentageChange lowers relations and
    ''' logs them as relieving; zero or positive raises them and logs them as an appointment.
    ''' </summary>
    Public Sub Helper_DoSeniorityChangeEffects(regId As Integer, notCharId As Integer, seniorityPercentageChange As Integer)


        Dim SE_data As String = "SE_Data"
        Dim counter, a, b, c, d, e, step1, persoId As Integer


        '  LEADER SALARY LEVEL COUNCIL
        Dim SLchar_salaryrelationS = CheckStringlistID(SE_data, 196, 0, 0)
        Dim SLchar_salaryrelationL = game.HandyFunctionsObj.GetStringListByID(SLchar_salaryrelationS)

        ' Read once before the loop, since it is the category every other character is compared
        ' with.
        Dim notCharCategory As Integer = CInt(Val(game.Data.StringListObj(SLchar_salaryrelationL).GetData(0, notCharId, 13)))

        ' Count XrefLength
        For counter = 0 To game.Data.StringListObj(SLchar_salaryrelationL).Length Step 1

            step1 = CInt(Val(game.Data.StringListObj(SLchar_salaryrelationL).Data(counter, 5)))
            If step1 = regId Then

                ' description
                a = CInt(Val(game.Data.StringListObj(SLchar_salaryrelationL).Data(counter, 13)))
                b = CInt(Val(game.Data.StringListObj(SLchar_salaryrelationL).Data(counter, 0)))
                persoId = CInt(Val(game.Data.StringListObj(SLchar_salaryrelationL).Data(counter, 6)))
                c = CInt(Val(game.Data.StringListObj(SLchar_salaryrelationL).Data(counter, 20)))
                d = CInt(Val(game.Data.StringListObj(SLchar_salaryrelationL).Data(counter, 34)))

                Dim prevValue As Integer = c

                ' notCharId's own row is skipped, so the appointed or relieved character is never
                ' affected by its own change.
                If b <> notCharId Then

                    If seniorityPercentageChange < 0 Then
                        ' Reduce relation
                        e = CInt(Ceiling(c * Abs(seniorityPercentageChange) / 100))
                        If a <> notCharCategory Then e = Ceiling(e / 3)
                        c -= e
                        If 0 > c Then c = 0
                        ' prevValue becomes the signed change after clamping, so the log shows
                        ' what was actually lost, and a relation already at 0 logs nothing.
                        prevValue = c - prevValue
                        game.Data.StringListObj(SLchar_salaryrelationL).Data(counter, 20) = c.ToString
                        If prevValue < 0 Then Helper_LeaderRelationLog(b, prevValue.ToString & " due to relieving " & Helper_GetCharacterName(notCharId) & ".")

                    Else
                        ' Increase relation
                        e = Helper_GetInversePercentage(c, seniorityPercentageChange, 100)
                        If a <> notCharCategory Then e = Ceiling(e / 3)
                        c += e
                        If c > 100 Then c = 100
                        ' After the cap at 100, prevValue is the real gain, so a character already
                        ' at 100 is not logged.
                        prevValue = c - prevValue
                        If prevValue > 0 Then Helper_LeaderRelationLog(b, "+" & prevValue.ToString & " due to appointment of " & Helper_GetCharacterName(notCharId) & ".")
                        game.Data.StringListObj(SLchar_salaryrelationL).Data(counter, 20) = c.ToString

                    End If

                End If

            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns a zone's production percentage and, in texty, a readable breakdown. AI regimes get a
    ''' flat value from the AI level setting. For others the value starts from the governor's
    ''' relation (or 50 with no governor), then adds a skill bonus chosen by assetSubType, then
    ''' subtracts administrative strain and a stance penalty. The "popcredits" key replaces the
    ''' relation and asset steps with an administration skill bonus.
    ''' </summary>
    Public Function Helper_GetGovernorProductionItemPercentMod(regId As Integer, _
                                                               zoneId As Integer, _
                                                               assetSubType As Integer, _
                                                               Optional usePreviewMode As Boolean = False, _
                                                               Optional specificZoneKey As String = "") As FunctionFeedback
        Dim AP_relation As Integer
        Dim AP_skill As Integer
        Dim AP_skillCheck As Integer
        Dim SE_data As String = "SE_Data"
        Dim helperTextY As String = ""

        Dim result As FunctionFeedback
        result.value = 100
        result.texty = ""

        ' SALARY LEVEL PERCENTAGE Lists
        Dim SLchar_salaryrelationS As Integer
        Dim SLchar_salaryrelationL As Integer

        Dim SLzonestabilityS As Integer
        Dim SLzonestabilityL As Integer

        Dim AP_charId As Integer
        Dim AP_regimeId As Integer
        Dim tempPercentage As Integer


        AP_regimeId = game.HandyFunctionsObj.GetRegimeByID(regId)
        ' The AI check returns before any governor is looked up: levels 10, 20 and 30 give 120,
        ' 135 and 150, and any other level gives 100.
        If game.Data.RegimeObj(AP_regimeId).AI = True Then

            result.value = 100

            Dim SLluaS = CheckStringlistID("SE_Data", 156, 0, 0)
            Dim SLluaL = game.HandyFunctionsObj.GetStringListByID(SLluaS)
            Dim tempAILevel As Integer = CInt(Val(game.Data.StringListObj(SLluaL).GetData(0, 42, 2)))

            If tempAILevel = 10 Then result.value = 120
            If tempAILevel = 20 Then result.value = 135
            If tempAILevel = 30 Then result.value = 150

            Return result
        End If

        ' Lower-casing lets callers pass the key in any case; any key other than "popcredits"
        ' takes the relation and asset path.
        specificZoneKey = specificZoneKey.ToLower

        SLchar_salaryrelationS = CheckStringlistID(SE_data, 196, 0, 0)
        SLchar_salaryrelationL = game.HandyFunctionsObj.GetStringListByID(SLchar_salaryrelationS)

        SLzonestabilityS = CheckStringlistID(SE_data, 160, 0, 0)
        SLzonestabilityL = game.HandyFunctionsObj.GetStringListByID(SLzonestabilityS)

        ' Get zone governor
        AP_charId = Helper_GetCharacterId(regId, 10, zoneId, -1, -1)

        ' Set default production output
        tempPercentage = 100

        Dim isPopCreditsExtra As Boolean = False
        ' First determine if zone have a governor appointed

        If AP_charId > 0 Then

            ' Figure out relation
            If specificZoneKey <> "popcredits" Then
                ' Relation 50 leaves 100%. Below 50, each point costs a full percent; above 50,
                ' each point adds half a percent. Example: relation 30 gives 80, 80 gives 115, and
                ' 75 gives 112 because CInt rounds 12.5 to the even 12.
                AP_relation = CInt(Val(game.Data.StringListObj(SLchar_salaryrelationL).GetData(0, AP_charId, 20)))

                If AP_relation < 50 Then
                    tempPercentage = 100 - (50 - AP_relation)
                Else
                    If AP_relation > 50 Then
                        tempPercentage = 100 + CInt((AP_relation - 50) / 2)
                    End If
                End If
                helperTextY = helperTextY & "Relation modifier: " & (tempPercentage - 100).ToString & "%"
            End If

            ' Figure out administration skill effect
            If specificZoneKey = "popcredits" Then

                ' Specific administration bonus (PopCrd from DisasterPopCrdDamage function)
                isPopCreditsExtra = True
                ' Only a roll above 100 pays out. The bonus is half the excess applied to a fresh
                ' 100, since the relation step was skipped for this key. Example: a roll of 130
                ' gives 100 + 15 = 115 and reports 15%.
                AP_skill = CheckHardcoded_SkillRoll(AP_charId, 14, True, 10, False, False, False, usePreviewMode, False, False)
                AP_skillCheck = 0
                tempPercentage = 100
                If AP_skill > 100 Then
                    tempPercentage = 100
                    AP_skillCheck = AP_skill - 100
                    tempPercentage += CInt(tempPercentage * AP_skillCheck / 200)
                    AP_skillCheck = CInt(AP_skillCheck / 2)
                    helperTextY = helperTextY & "Population Crd Admin Skill Bonus: " & AP_skillCheck.ToString & "%"
                End If
                ' In preview mode the roll is used without writing to the skill log.
                If usePreviewMode = False Then SkillLog(AP_charId, 14, AP_skill, "Administration Bonus", AP_skillCheck, 2, zoneId, 0, "%")

            ElseIf assetSubType = 1 Then
                ' Agricultural bonus
                AP_skill = CheckHardcoded_SkillRoll(AP_charId, 29, True, 10, False, False, False, usePreviewMode, False, False)
                AP_skillCheck = 0
                If AP_skill > 100 Then
                    AP_skillCheck = AP_skill - 100
                    ' The asset bonus scales the relation-adjusted value rather than adding flat
                    ' points. Example: 80 with a roll of 140 gives 80 + 80 × 40 / 200 = 96,
                    ' reported as 20%; the mining, scavenging and hunting branches use the same
                    ' formula with their own skill.
                    tempPercentage += CInt(tempPercentage * AP_skillCheck / 200)
                    AP_skillCheck = CInt(AP_skillCheck / 2)
                    helperTextY = helperTextY & ", Agricultural Skill Bonus: " & AP_skillCheck.ToString & "%"
                End If
                If usePreviewMode = False Then SkillLog(AP_charId, 29, AP_skill, "Agriculture Bonus", AP_skillCheck, 2, zoneId, 0, "%")

            ElseIf assetSubType = 2 Then
                ' Mining bonus
                AP_skill = CheckHardcoded_SkillRoll(AP_charId, 26, True, 10, False, False, False, usePreviewMode, False, False)
                AP_skillCheck = 0
                If AP_skill > 100 Then
                    AP_skillCheck = AP_skill - 100
                    tempPercentage += CInt(tempPercentage * AP_skillCheck / 200)
                    AP_skillCheck = CInt(AP_skillCheck / 2)
                    helperTextY = helperTextY & ", Mining Skill Bonus: " & AP_skillCheck.ToString & "%"
                End If
                If usePreviewMode = False Then SkillLog(AP_charId, 26, AP_skill, "Mining Bonus", AP_skillCheck, 2, zoneId, 0, "%")

            ElseIf assetSubType = 3 Then
                ' Scavenging bonus
                AP_skill = CheckHardcoded_SkillRoll(AP_charId, 27, True, 10, False, False, False, usePreviewMode, False, False)
                AP_skillCheck = 0
                If AP_skill > 100 Then
                    AP_skillCheck = AP_skill - 100
                    tempPercentage += CInt(tempPercentage * AP_skillCheck / 200)
                    AP_skillCheck = CInt(AP_skillCheck / 2)
                    helperTextY = helperTextY & ", Scavenging Skill Bonus: " & AP_skillCheck.ToString & "%"
                End If
                If usePreviewMode = False Then SkillLog(AP_charId, 27, AP_skill, "Scavenging Bonus", AP_skillCheck, 2, zoneId, 0, "%")

            ElseIf assetSubType = 4 Then
                ' Hunting bonus
                AP_skill = CheckHardcoded_SkillRoll(AP_charId, 41, True, 10, False, False, False, usePreviewMode, False, False)
                AP_skillCheck = 0
                If AP_skill > 100 Then
                    AP_skillCheck = AP_skill - 100
                    tempPercentage += CInt(tempPercentage * AP_skillCheck / 200)
                    AP_skillCheck = CInt(AP_skillCheck / 2)
                    helperTextY = helperTextY & ", Hunting Skill Bonus: " & AP_skillCheck.ToString & "%"
                End If
                If usePreviewMode = False Then SkillLog(AP_charId, 41, AP_skill, "Hunting Bonus", AP_skillCheck, 2, zoneId, 0, "%")
            End If

        Else
            ' No governor

            If specificZoneKey = "popcredits" Then
                ' Without a governor the popcredits key stays at 100, while any other key drops to
                ' 50.
                tempPercentage = 100

            Else
                tempPercentage = 50
                helperTextY = "Absence of governor modifier: -50%"
            End If
        End If

        'Administrative Strain Governor Modifiers, also not a Popcred event
        If isPopCreditsExtra = False AndAlso game.Data.Turn > -1 AndAlso game.Data.RegimeObj(game.Data.Turn).AI = False Then

            ' Applies only when the popcredits bonus path was not taken, a turn is active and the
            ' regime whose turn it is is not AI, so a popcredits call for a zone without a
            ' governor still pays it. Strain is read per zone and floored to whole tens.
            Dim administrativeStrain As Integer = CInt(Val(game.Data.StringListObj(SLzonestabilityL).GetData2(0, zoneId, 1, "administrativeStrain", 2)))
            administrativeStrain = Floor(administrativeStrain / 10) * 10
            If administrativeStrain > 0 Then
                ' Example: strain 37 floors to 30, and 96 loses 96 × 30 / 100 = 28.8, rounded to
                ' 29, leaving 67.
                tempPercentage -= CInt(tempPercentage * administrativeStrain / 100)
                helperTextY = helperTextY & ", Administrative Strain Penalty: -" & administrativeStrain.ToString & "%"
                If tempPercentage < 0 Then tempPercentage = 0
            End If

        End If

        If game.EventRelatedObj.Helper_PolticsEnabled() = True AndAlso AP_charId > 0 Then

            Dim SLstancesS = CheckStringlistID("SE_Data", 376, 0, 0)
            Dim SLstancesL = game.HandyFunctionsObj.GetStringListByID(SLstancesS)

            ' Any result above -1 is taken to mean the governor has a row holding that stance
            ' value in the stances list.
            Dim SadistGovernorFlag As Integer = CInt(Val(game.Data.StringListObj(SLstancesL).FindRow2(0, AP_charId, 1, 100960)))
            If SadistGovernorFlag > -1 Then

                'Sadists put a lot of focus into other things. They worry very little about production quotas.
                tempPercentage -= CInt(tempPercentage * 2 / 10)
                ' Continuing the example, 67 loses 13.4, rounded to 13, leaving 54; the floor at 0
                ' follows.
                helperTextY = helperTextY & ", Sadist Governor Penalty: -20%"

                If tempPercentage < 0 Then tempPercentage = 0

            End If

        End If

        result.texty = helperTextY
        result.value = tempPercentage
        Return result

    End Function

    ''' <summary>
    ''' Returns a cost percentage that mirrors relation around 50, so a better relation lowers cost.
    ''' The character for second argument 5 is tried first, falling back to 9. Relation 20 gives
    ''' 130, 90 gives 60, and no character gives 150; with relation in 0..100 the result stays
    ''' within 50..150.
    ''' </summary>
    Public Function Helper_GetDirectorCostModifierPercentage(regId As Integer, orgId As Integer) As Integer

        Dim AP_relation As Integer
        Dim SE_data As String = "SE_Data"

        ' SALARY LEVEL PERCENTAGE Lists
        Dim SLchar_salaryrelationS = CheckStringlistID(SE_data, 196, 0, 0)
        Dim SLchar_salaryrelationL = game.HandyFunctionsObj.GetStringListByID(SLchar_salaryrelationS)

        Dim AP_charId As Integer
        Dim tempPercentage As Integer

        AP_charId = Helper_GetCharacterId(regId, 5, orgId, -1, -1)
        ' The fallback lookup runs only when the first returns an id below 1.
        If AP_charId < 1 Then AP_charId = Helper_GetCharacterId(regId, 9, orgId, -1, -1)

        tempPercentage = 100

        If AP_charId > 0 Then

            ' Figure out relation
            AP_relation = CInt(Val(game.Data.StringListObj(SLchar_salaryrelationL).GetData(0, AP_charId, 20)))

            If AP_relation < 50 Then
                tempPercentage = 100 + (50 - AP_relation)
            Else
                If AP_relation > 50 Then tempPercentage = 100 - (AP_relation - 50)
            End If

        Else
            tempPercentage = 150
        End If

        Return tempPercentage

    End Function

    ''' <summary>
    ''' Returns a bonus percentage where relation 0..100 maps one-to-one onto 50..150, with 50 when
    ''' no character is found; the lookup order matches the cost function. Example: relation 70
    ''' gives 120.
    ''' </summary>
    Public Function Helper_GetDirectorBonusPercentage(regId As Integer, orgId As Integer) As Integer

        Dim AP_relation As Integer
        Dim SE_data As String = "SE_Data"

        ' SALARY LEVEL PERCENTAGE Lists
        Dim SLchar_salaryrelationS = CheckStringlistID(SE_data, 196, 0, 0)
        Dim SLchar_salaryrelationL = game.HandyFunctionsObj.GetStringListByID(SLchar_salaryrelationS)

        Dim AP_charId As Integer
        Dim tempPercentage As Integer

        AP_charId = Helper_GetCharacterId(regId, 5, orgId, -1, -1)
        If AP_charId < 1 Then AP_charId = Helper_GetCharacterId(regId, 9, orgId, -1, -1)

        ' The 0 start is replaced by every branch below before it is returned.
        tempPercentage = 0

        If AP_charId > 0 Then

            ' Figure out relation
            AP_relation = CInt(Val(game.Data.StringListObj(SLchar_salaryrelationL).GetData(0, AP_charId, 20)))

            If AP_relation < 50 Then
                tempPercentage = 100 - (50 - AP_relation)
            Else
                If AP_relation >= 50 Then tempPercentage = 100 + (AP_relation - 50)
            End If

        Else
            tempPercentage = 50
        End If

        ' Stances are checked only when a character was found. The Sadist flag takes precedence,
        ' so a character holding both stances gets the 0.6 factor only; the example's 120 becomes
        ' 72, or 96 with the Pacifist factor alone.
        If game.EventRelatedObj.Helper_PolticsEnabled() = True And AP_charId > 0 Then

            Dim SLstancesS = CheckStringlistID("SE_Data", 376, 0, 0)
            Dim SLstancesL = game.HandyFunctionsObj.GetStringListByID(SLstancesS)

            Dim PacifistDirectorFlag As Integer = CInt(Val(game.Data.StringListObj(SLstancesL).FindRow2(0, AP_charId, 1, 100959)))
            Dim SadistDirectorFlag As Integer = CInt(Val(game.Data.StringListObj(SLstancesL).FindRow2(0, AP_charId, 1, 100960)))

            If SadistDirectorFlag > -1 Then
                'Sadists aren’t really in a mood to celebrate success with individuals.
                tempPercentage = CInt(tempPercentage * 0.6)
            ElseIf PacifistDirectorFlag > -1 Then
                'Pacifists aren’t really in a mood to celebrate success with individuals.
                tempPercentage = CInt(tempPercentage * 0.8)
            End If
        End If

        Return tempPercentage

    End Function

    ''' <summary>
    ''' Returns a morale percentage for the commander found with second argument 4 and historicalId.
    ''' The relation mapping is the same as the director bonus, so relation 30 gives 80 and 70 gives
    ''' 120, and 50 is returned when no commander is found. No stance adjustment is applied here.
    ''' </summary>
    Public Function Helper_GetSHQCommanderMoraleModifierPercentage(regId As Integer, historicalId As Integer) As Integer

        Dim AP_relation As Integer
        Dim SE_data As String = "SE_Data"

        ' SALARY LEVEL PERCENTAGE Lists
        Dim SLchar_salaryrelationS = CheckStringlistID(SE_data, 196, 0, 0)
        Dim SLchar_salaryrelationL = game.HandyFunctionsObj.GetStringListByID(SLchar_salaryrelationS)

        Dim AP_charId As Integer
        Dim tempPercentage As Integer

        AP_charId = Helper_GetCharacterId(regId, 4, historicalId, -1, -1)

        tempPercentage = 100

        If AP_charId > 0 Then

            ' Figure out relation
            AP_relation = CInt(Val(game.Data.StringListObj(SLchar_salaryrelationL).GetData(0, AP_charId, 20)))

            If AP_relation < 50 Then
                tempPercentage = 100 - (50 - AP_relation)
            Else
                If AP_relation > 50 Then tempPercentage = 100 + (AP_relation - 50)
            End If

        Else
            tempPercentage = 50
        End If

        Return tempPercentage

    End Function

End Class
