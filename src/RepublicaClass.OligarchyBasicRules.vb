' Updates one region's characters and its oligarchy score, using rows in shared game string lists
' keyed by the region id passed in. A first pass handles rows whose column 5 equals the region and
' whose task is 1 to 10. For each, it moves the stored staff value in column 42 toward a freshly
' derived target, computes two 0–100 leaning values kept in columns 81 and 82, and randomly nudges
' the character's "heart" and "commerce" profile values. A second pass sets the oligarchy score to
' the share of seniority held by characters carrying a 100902 marker row. A third pass runs only
' under the geocollectivism flag with a meritocracy score below 700, and may add that marker to
' unmarked characters, so they count toward the score and the first-pass bonuses on a later call.
' The recomputed score is written back at the end.
Partial Public Class RepublicaClass

    ''' <summary>
    ''' Expects regId to match column 5 of the character rows to process and column 0 of the
    ''' region's score rows. All state lives in game string lists, so the outcome depends on what
    ''' earlier calls and other code left there.
    ''' </summary>
    Public Sub Oligarchy_BasicRules(ByVal regId As Integer)
        'Oligarchs seek individual power/wealth/influence at the expense of the whole state

        Dim locAPSize As String = "SE_Data"

        ' Each id is resolved in two steps: CheckStringlistID maps a list group name and number to
        ' a list reference, and GetStringListByID turns that into the index into
        ' game.Data.StringListObj that every later read and write uses.
        Dim NoSlaves_x As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(locAPSize, 200, 0, 0))
        Dim stafftotal_x As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(locAPSize, 202, 0, 0))
        Dim ScoresListId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(locAPSize, 143, 0, 0))
        Dim apScoresListID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(locAPSize, 210, 0, 0))
        Dim marrStringListID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(locAPSize, 306, 0, 0))
        Dim AdclevySecurityID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 572, 0, 0))
        Dim EnforcementAdclevySecurityID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 573, 0, 0))
        Dim locTradeGoodId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(locAPSize, 169, 0, 0))
        Dim locprovTypeid As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(locAPSize, 168, 0, 0))
        Dim MonarchGuildsProvstringlistid As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(locAPSize, 372, 0, 0))
        Dim MonarchGuildsPlanetstringlistid As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(locAPSize, 255, 0, 0))
        Dim JobListAgentId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(locAPSize, 197, 0, 0))

        Dim locFleetList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(locAPSize, 189, 0, 0))
        Dim locApFacilityList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(locAPSize, 184, 0, 0))
        Dim locSourceAgentScoresStringListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(locAPSize, 185, 0, 0))
        Dim LegitimacyStringlistID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        Dim ReactionaryInsurgentStringlistID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))
        Dim OrganisationStringlistID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 199, 0, 0))
        Dim EconPerformanceStringlistID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 198, 0, 0))
        Dim OppositionMovementsStringlistID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 288, 0, 0))
        Dim JobAvailStringlistId As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(locAPSize, 292, 0, 0))
        Dim CloakSabotageListId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(locAPSize, 388, 0, 0))
        Dim SalaryListId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(locAPSize, 340, 0, 0))
        Dim cNo As Integer
        Dim cRace As Integer
        Dim cCommand As Integer
        Dim cTask As Integer
        Dim cTaskTarget As Integer
        Dim i As Integer
        Dim cBaseStaff As Integer
        Dim cBaseLevel As Integer
        Dim temp2 As Integer
        Dim temp3 As Integer
        Dim tempcounter As Integer
        Dim tempRow As Integer
        Dim stepNo As Integer
        Dim gerontocracy As Boolean
        Dim geocollectivism As Boolean
        Dim FeudalLevel As Integer
        Dim OligarchyScore As Integer
        Dim TyrannyScore As Integer
        Dim Adjust As Integer = 10
        Dim CharScore_Organisation As Integer

        Dim hasgerontocracy As Boolean
        Dim hasgeocollectivism As Boolean
        Dim hasAutocracy As Boolean
        Dim containLoopNo As Integer
        Dim loyaltyFactor As Integer

        ' FindRow2 looks for a cloak/sabotage row whose column 1 holds 11, 28 or 29 and whose
        ' column 0 holds the region; a result above -1 sets the matching flag. temp2, tempcounter
        ' and temp3 are only scratch here and are reused for other values below.
        temp2 = CInt(Val(game.Data.StringListObj(CloakSabotageListId).FindRow2(1, 11, 0, regId)))
        tempcounter = CInt(Val(game.Data.StringListObj(CloakSabotageListId).FindRow2(1, 28, 0, regId)))
        temp3 = CInt(Val(game.Data.StringListObj(CloakSabotageListId).FindRow2(1, 29, 0, regId)))
        If temp2 > -1 Then
            hasgerontocracy = True
        End If
        If tempcounter > -1 Then
            hasgeocollectivism = True
        End If
        If temp3 > -1 Then
            hasAutocracy = True
        End If

        'government scores
        Dim govscore_meritocracy As Integer = CInt(Val(game.Data.StringListObj(apScoresListID).GetData2(0, regId, 1, "virtus", 2)))
        FeudalLevel = CInt(Val(game.Data.StringListObj(apScoresListID).GetData2(0, regId, 1, "feudalLevel", 2)))
        OligarchyScore = CInt(Val(game.Data.StringListObj(apScoresListID).GetData2(0, regId, 1, "oligarchyScore", 2)))
        TyrannyScore = CInt(Val(game.Data.StringListObj(apScoresListID).GetData2(0, regId, 1, "tyrannyScore", 2)))
        ' These two locals are separate from the has- flags above; the later gerontocracy and
        ' geocollectivism checks read these locals, not the list-derived flags.
        gerontocracy = False
        geocollectivism = False

        ' Column 0 is the character number, 5 the commanding region and 6 the task. Only rows for
        ' this region with a task from 1 to 10 are changed; all other rows pass through untouched.
        For i = 0 To game.Data.StringListObj(LegitimacyStringlistID).Length
            cNo = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 0)))
            cBaseStaff = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 42)))
            Dim oldBaseStaff As Integer = cBaseStaff

            cCommand = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 5)))
            cTask = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 6)))
            If cCommand = regId And (cTask > 0 And cTask <= 10) Then
                cRace = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 1)))
                cBaseLevel = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 8)))
                containLoopNo = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 39)))
                loyaltyFactor = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 49)))

                Dim task2 As Integer = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 47)))
                CharScore_Organisation = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 51)))

                Dim charscore_brutality As Integer = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 51)))

                ' Experience comes from column 17 of the organisation-list row whose column 0 is
                ' this character.
                Dim cExperience As Integer = CInt(Val(game.Data.StringListObj(OrganisationStringlistID).GetData2(0, cNo, 1, 17, 2)))

                ' The target staff starts from 66, scaled by three column values each taken
                ' relative to 50; organisation is capped at 100 so its factor never goes negative.
                ' Example: 50, 50 and 50 give 66 × 1 × 1 × 1 = 66, while organisation 100 gives 0.
                temp2 = CInt(66 * (task2 / 50) * ((100 - Math.Min(100, CharScore_Organisation)) / 50) * (loyaltyFactor / 50))
                tempcounter = 20
                ' Each 10 points of column 39 above 30 cuts the target by a third, and the last,
                ' partial band cuts it linearly by 3.3% per point. Example: 45 runs twice, 66 → 44
                ' (×0.66) → 37 (×0.835); 30 or less leaves the target unchanged.
                For stepNo = 31 To containLoopNo Step 10
                    tempcounter += 10
                    temp3 = containLoopNo - tempcounter
                    If temp3 >= 10 Then
                        temp2 = CInt(temp2 * 0.66)
                    Else
                        temp2 = CInt(temp2 * (1 - 0.33 * temp3 / 10))
                    End If
                Next
                tempcounter = 0
                ' Experience gets the same per-band factor, but tempcounter starts at 0, so the
                ' remainders are taken against a running total 9 above the loop step. Example:
                ' experience 25 runs three times with remainders 15, 5 and -5, giving ×0.66,
                ' ×0.835 and ×1.165.
                For stepNo = 1 To cExperience Step 10
                    tempcounter += 10
                    temp3 = cExperience - tempcounter
                    If temp3 >= 10 Then
                        temp2 = CInt(temp2 * 0.66)
                    Else
                        temp2 = CInt(temp2 * (1 - 0.33 * temp3 / 10))
                    End If
                Next

                ' Low brutality raises the target: below 33 it adds the shortfall, then multiplies
                ' by 33/brutality, capped at doubling (0 doubles outright). Example: 37 at
                ' brutality 22 → 48 → min(96, 72) = 72. Above 66 it removes a share of (100 −
                ' brutality)/50, so 80 removes 40%, and the result is held at 0 or more.
                If charscore_brutality < 33 Then
                    temp2 += 33 - charscore_brutality
                    If charscore_brutality <> 0 Then
                        temp2 = Math.Min(temp2 * 2, CInt(temp2 * 33 / charscore_brutality))
                    Else
                        temp2 = temp2 * 2
                    End If
                ElseIf charscore_brutality > 66 Then
                    temp2 -= CInt(temp2 * ((100 - charscore_brutality) / 50))
                    If temp2 < 0 Then
                        temp2 = 0
                    End If
                End If

                ' With the geocollectivism row present and a feudal level below 1, the stored
                ' oligarchy score scales the target: a score of 25 doubles it.
                If hasgeocollectivism And FeudalLevel < 1 Then
                    temp2 = CInt(temp2 * (1 + OligarchyScore / 25))
                End If
                ' A meritocracy score under 700 raises the target linearly: 350 doubles it and 0
                ' triples it.
                If govscore_meritocracy < 700 Then
                    temp2 = CInt(temp2 * (1.0F + (700.0F - govscore_meritocracy) / 350.0F))
                End If
                ' Column 1 picks a multiplier: 1 or less gives ×1.5, 2 leaves it unchanged, 3
                ' gives ×0.8, 4 gives ×0.5, and 5 and up give ×0.2. A flat ×0.8 follows, then the
                ' result is clamped to 1..100.
                If cRace <= 1 Then
                    temp2 = CInt(temp2 * 1.5)
                End If
                If cRace = 3 Then
                    temp2 = CInt(temp2 * 0.8)
                End If
                If cRace = 4 Then
                    temp2 = CInt(temp2 * 0.5)
                End If
                If cRace >= 5 Then
                    temp2 = CInt(temp2 * 0.2)
                End If

                temp2 = CInt(temp2 * 0.8)

                If temp2 < 1 Then
                    temp2 = 1
                End If
                If temp2 > 100 Then
                    temp2 = 100
                End If
                ' The stored staff value moves a tenth of the gap toward the target, rounded up,
                ' so any gap moves it by at least 1: 40 toward 70 gives 43, and 40 toward 45 gives
                ' 41. A stored value of 0 or less takes the target at once.
                If cBaseStaff > 0 Then
                    If temp2 > cBaseStaff Then
                        tempcounter = cBaseStaff + CInt(System.Math.Ceiling((temp2 - cBaseStaff) * 0.1))
                        cBaseStaff = tempcounter
                    ElseIf temp2 < cBaseStaff Then
                        tempcounter = cBaseStaff - CInt(System.Math.Ceiling((cBaseStaff - temp2) * 0.1))
                        cBaseStaff = tempcounter
                    Else
                        cBaseStaff = temp2
                    End If
                Else
                    cBaseStaff = temp2
                End If

                game.Data.StringListObj(LegitimacyStringlistID).Data(i, 42) = cBaseStaff.ToString

                Dim tempInt3 As Integer
                Dim tempOrg As Integer

                ' Seeding with the game id plus 100 × the character number gives the same sequence
                ' for a character on every call, so the six scaling draws below only change when
                ' their inputs do. The shared DrawMod.RandyNumber used for the profile rolls is a
                ' separate generator.
                Dim rnd = New Random(game.Data.GameID + cNo * 100)

                tempInt3 = 100 - CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 42)))
                tempOrg = 100 - CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 45)))
                Dim tempMob As Integer = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 19)))
                Dim tempOrg2 As Integer = 100 - CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 49)))
                Dim tempBrutality As Integer = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 35)))
                Dim tempBombard As Integer = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 47)))
                Dim tempHeart As Integer = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 49)))
                Dim tempHostility As Integer = 100 - CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 46)))
                Dim tempHunger As Integer = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 37)))
                Dim charscore_sabotage As Integer = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 46)))
                Dim tempBargain As Integer = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 51)))
                Dim tempResearch As Integer = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 39)))
                Dim base As Integer = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 1)))
                ' Three weighted sums of character columns, some taken as 100 minus the value,
                ' compete below. x9 is also scaled by the column 1 value: 3 gives ×1.1, 4 gives
                ' ×1.3 and 5 gives ×1.5.
                Dim x6 As Integer = tempOrg + tempMob + tempOrg2 + tempBrutality * 2
                Dim x7 As Integer = tempBombard + tempHeart + tempHostility + tempHunger * 2
                Dim x9 As Integer = CInt((charscore_sabotage + tempBargain) * 1.5) + tempResearch * 2
                If base = 3 Then x9 = CInt(x9 * 1.1)
                If base = 4 Then x9 = CInt(x9 * 1.3)
                If base = 5 Then x9 = CInt(x9 * 1.5)

                ' Next excludes its upper bound, so x6 is scaled by 1.00 to 1.32 and never
                ' reduced, while x7 and x9 get 0.75 to 1.32.
                x6 = CInt(x6 * rnd.Next(100, 133) / 100)
                x7 = CInt(x7 * rnd.Next(75, 133) / 100)
                x9 = CInt(x9 * rnd.Next(75, 133) / 100)
                Dim x10 As Integer

                ' The three sums become ids 1, 2 and 3 in a SimpleList. After Percentify and the
                ' sort, entries 0 and 1 are read as leader and runner-up, and x8 is the gap
                ' between their percentage shares.
                Dim sl2 As SimpleList = New SimpleList
                sl2.Add(1, x6, 0, 0, 0, 0, 0, True, False)
                sl2.Add(2, x7, 0, 0, 0, 0, 0, True, False)
                sl2.Add(3, x9, 0, 0, 0, 0, 0, True, False)
                sl2.Percentify()
                sl2.ReverseSortHighSpeed(False)
                Dim x8 As Integer
                x8 = CInt(100 * (sl2.Weight(0) / sl2.totalWeight())) - CInt(100 * (sl2.Weight(1) / sl2.totalWeight()))
                ' The gap is damped in stages above 15, 20, 25 and 30, each stage applied to the
                ' previous result. Example: 40 → 37 → 34 → 31 → 31 (CInt rounds 22.5 to 22).
                If x8 > 15 Then x8 = 15 + CInt((x8 - 15) * 0.9)
                If x8 > 20 Then x8 = 20 + CInt((x8 - 20) * 0.8)
                If x8 > 25 Then x8 = 25 + CInt((x8 - 25) * 0.7)
                If x8 > 30 Then x8 = 30 + CInt((x8 - 30) * 0.6)
                ' The leader picks x10's band. x7 leading gives 33 minus the gap (floor 0), and x9
                ' leading gives 66 plus the gap (cap 100). x6 leading stays between 33 and 66,
                ' leaning by half the gap toward whichever came second: gap 20 with x7 second
                ' gives 43. The result is stored in column 81 and used below for target bonuses
                ' and profile rolls.
                If sl2.Id(0) = 2 Then
                    x10 = 33 - x8
                    If 0 > x10 Then x10 = 0
                ElseIf sl2.Id(0) = 3 Then
                    x10 = 66 + x8
                    If x10 > 100 Then x10 = 100
                Else
                    If sl2.Id(1) = 2 Then
                        x10 = 33 + CInt(x8 / 2)
                        If x10 > 50 Then x10 = 50
                    Else
                        x10 = 66 - CInt(x8 / 2)
                        If x10 < 50 Then x10 = 50
                    End If
                End If
                game.Data.StringListObj(LegitimacyStringlistID).Data(i, 81) = x10.ToString

                ' Region-wide scores from the same scores row feed the three groups below. A
                ' second set is read per character from the job list and, when column 13 names a
                ' target, from that target's row in the staff list.
                Dim charscore_meret As Integer = CInt(Val(game.Data.StringListObj(apScoresListID).GetData2(0, regId, 1, "meritocracy", 2)))
                Dim charscore_demo As Integer = CInt(Val(game.Data.StringListObj(apScoresListID).GetData2(0, regId, 1, "democracy", 2)))
                Dim charscore_autocracy As Integer = CInt(Val(game.Data.StringListObj(apScoresListID).GetData2(0, regId, 1, "autocracy", 2)))
                Dim charscore_enforcement As Integer = CInt(Val(game.Data.StringListObj(apScoresListID).GetData2(0, regId, 1, "enforcement", 2)))
                Dim charscore_economic As Integer = CInt(Val(game.Data.StringListObj(apScoresListID).GetData2(0, regId, 1, "commerce", 2)))
                Dim charscore_toughness As Integer = CInt(Val(game.Data.StringListObj(apScoresListID).GetData2(0, regId, 1, "government", 2)))
                Dim charscore_cunning As Integer = CInt(Val(game.Data.StringListObj(apScoresListID).GetData2(0, regId, 1, "mind", 2)))
                Dim charscore_combatskill As Integer = CInt(Val(game.Data.StringListObj(apScoresListID).GetData2(0, regId, 1, "fist", 2)))
                Dim charscore_psy As Integer = CInt(Val(game.Data.StringListObj(apScoresListID).GetData2(0, regId, 1, "heart", 2)))
                Dim tempMerit As Integer = CInt(Val(game.Data.StringListObj(JobListAgentId).GetData2(0, cNo, 1, "meritocracy", 2)))
                Dim tempDemoc As Integer = CInt(Val(game.Data.StringListObj(JobListAgentId).GetData2(0, cNo, 1, "democracy", 2)))
                Dim tempAuto As Integer = CInt(Val(game.Data.StringListObj(JobListAgentId).GetData2(0, cNo, 1, "autocracy", 2)))
                Dim tempEnf As Integer = CInt(Val(game.Data.StringListObj(JobListAgentId).GetData2(0, cNo, 1, "enforcement", 2)))
                Dim tempComm As Integer = CInt(Val(game.Data.StringListObj(JobListAgentId).GetData2(0, cNo, 1, "commerce", 2)))
                Dim tempGov As Integer = CInt(Val(game.Data.StringListObj(JobListAgentId).GetData2(0, cNo, 1, "government", 2)))
                Dim tempMind As Integer = CInt(Val(game.Data.StringListObj(JobListAgentId).GetData2(0, cNo, 1, "mind", 2)))
                Dim tempFist As Integer = CInt(Val(game.Data.StringListObj(JobListAgentId).GetData2(0, cNo, 1, "fist", 2)))
                Dim charscore_carisma As Integer = CInt(Val(game.Data.StringListObj(JobListAgentId).GetData2(0, cNo, 1, "heart", 2)))
                Dim target As Integer = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 13)))
                Dim tgtMerit As Integer
                Dim tgtDemoc As Integer
                Dim tgtAuto As Integer
                Dim tgtEnf As Integer
                Dim tgtComm As Integer
                Dim tgtGov As Integer
                Dim tgtMind As Integer
                Dim tgtFist As Integer
                Dim tgtHeart As Integer

                ' With no target the tgt values stay 0, and 0 fails both scoring tests below, so
                ' they add nothing.
                If target > 0 Then
                    tgtMerit = CInt(Val(game.Data.StringListObj(stafftotal_x).GetData2(0, target, 1, "meritocracy", 2)))
                    tgtDemoc = CInt(Val(game.Data.StringListObj(stafftotal_x).GetData2(0, target, 1, "democracy", 2)))
                    tgtAuto = CInt(Val(game.Data.StringListObj(stafftotal_x).GetData2(0, target, 1, "autocracy", 2)))
                    tgtEnf = CInt(Val(game.Data.StringListObj(stafftotal_x).GetData2(0, target, 1, "enforcement", 2)))
                    tgtComm = CInt(Val(game.Data.StringListObj(stafftotal_x).GetData2(0, target, 1, "commerce", 2)))
                    tgtGov = CInt(Val(game.Data.StringListObj(stafftotal_x).GetData2(0, target, 1, "government", 2)))
                    tgtMind = CInt(Val(game.Data.StringListObj(stafftotal_x).GetData2(0, target, 1, "mind", 2)))
                    tgtFist = CInt(Val(game.Data.StringListObj(stafftotal_x).GetData2(0, target, 1, "fist", 2)))
                    tgtHeart = CInt(Val(game.Data.StringListObj(stafftotal_x).GetData2(0, target, 1, "heart", 2)))
                End If

                Dim tempFac As Integer = 0
                Dim tempDem As Integer = 0
                Dim tempHeart2 As Integer = 0

                ' Each profile value is scored around a midpoint of 3.5: values 1 to 3 subtract 4
                ' minus the value, and values above 3 add the excess, so 1 gives −3 and 6 gives
                ' +3. tempFac collects fist (excess doubled), autocracy and government; tempDem
                ' collects democracy, commerce (excess doubled) and mind; tempHeart2 collects
                ' heart, meritocracy and enforcement.
                If tempFist < 4 And tempFist > 0 Then tempFac = tempFac - (4 - tempFist)
                If tempFist > 3 Then tempFac = tempFac + 2 * (tempFist - 3)
                If tgtFist < 4 And tgtFist > 0 Then tempFac = tempFac - (4 - tgtFist)
                If tgtFist > 3 Then tempFac = tempFac + 2 * (tgtFist - 3)

                If tempAuto < 4 And tempAuto > 0 Then tempFac = tempFac - (4 - tempAuto)
                If tempAuto > 3 Then tempFac = tempFac + (tempAuto - 3)
                If tgtAuto < 4 And tgtAuto > 0 Then tempFac = tempFac - (4 - tgtAuto)
                If tgtAuto > 3 Then tempFac = tempFac + (tgtAuto - 3)

                If tempGov < 4 And tempGov > 0 Then tempFac = tempFac - (4 - tempGov)
                If tempGov > 3 Then tempFac = tempFac + (tempGov - 3)
                If tgtGov < 4 And tgtGov > 0 Then tempFac = tempFac - (4 - tgtGov)
                If tgtGov > 3 Then tempFac = tempFac + (tgtGov - 3)

                If tempDemoc < 4 And tempDemoc > 0 Then tempDem = tempDem - (4 - tempDemoc)
                If tempDemoc > 3 Then tempDem = tempDem + (tempDemoc - 3)
                If tgtDemoc < 4 And tgtDemoc > 0 Then tempDem = tempDem - (4 - tgtDemoc)
                If tgtDemoc > 3 Then tempDem = tempDem + (tgtDemoc - 3)

                If tempComm < 4 And tempComm > 0 Then tempDem = tempDem - (4 - tempComm)
                If tempComm > 3 Then tempDem = tempDem + 2 * (tempComm - 3)
                If tgtComm < 4 And tgtComm > 0 Then tempDem = tempDem - (4 - tgtComm)
                If tgtComm > 3 Then tempDem = tempDem + 2 * (tgtComm - 3)

                If tempMind < 4 And tempMind > 0 Then tempDem = tempDem - (4 - tempMind)
                If tempMind > 3 Then tempDem = tempDem + (tempMind - 3)
                If tgtMind < 4 And tgtMind > 0 Then tempDem = tempDem - (4 - tgtMind)
                If tgtMind > 3 Then tempDem = tempDem + (tgtMind - 3)

                If charscore_carisma < 4 And charscore_carisma > 0 Then tempHeart2 = tempHeart2 - (4 - charscore_carisma)
                If charscore_carisma > 3 Then tempHeart2 = tempHeart2 + (charscore_carisma - 3)
                If tgtHeart < 4 And tgtHeart > 0 Then tempHeart2 = tempHeart2 - (4 - tgtHeart)
                If tgtHeart > 3 Then tempHeart2 = tempHeart2 + (tgtHeart - 3)

                If tempMerit < 4 And tempMerit > 0 Then tempHeart2 = tempHeart2 - (4 - tempMerit)
                If tempMerit > 3 Then tempHeart2 = tempHeart2 + (tempMerit - 3)
                If tgtMerit < 4 And tgtMerit > 0 Then tempHeart2 = tempHeart2 - (4 - tgtMerit)
                If tgtMerit > 3 Then tempHeart2 = tempHeart2 + (tgtMerit - 3)

                If tempEnf < 4 And tempEnf > 0 Then tempHeart2 = tempHeart2 - (4 - tempEnf)
                If tempEnf > 3 Then tempHeart2 = tempHeart2 + (tempEnf - 3)
                If tgtEnf < 4 And tgtEnf > 0 Then tempHeart2 = tempHeart2 - (4 - tgtEnf)
                If tgtEnf > 3 Then tempHeart2 = tempHeart2 + (tgtEnf - 3)

                If game.Data.Turn = 2 Then temp2 = temp2

                ' Heart is weighted ×1.5 and the democratic group ×2 before the region scores are
                ' added.
                tempHeart2 = CInt(tempHeart2 * 1.5)
                tempDem = tempDem * 2
                tempFac = tempFac * 1

                ' Region scores add one point per 20, except commerce and fist, which add one per
                ' 10; commerce 150 adds 15.
                tempHeart2 = tempHeart2 + CInt(Math.Floor(charscore_enforcement / 20))
                tempHeart2 = tempHeart2 + CInt(Math.Floor(charscore_meret / 20))
                tempHeart2 = tempHeart2 + CInt(Math.Floor(charscore_psy / 20))

                tempDem = tempDem + CInt(Math.Floor(charscore_cunning / 20))
                tempDem = tempDem + CInt(Math.Floor(charscore_economic / 10))
                tempDem = tempDem + CInt(Math.Floor(charscore_demo / 20))

                tempFac = tempFac + CInt(Math.Floor(charscore_toughness / 20))
                tempFac = tempFac + CInt(Math.Floor(charscore_combatskill / 10))
                tempFac = tempFac + CInt(Math.Floor(charscore_autocracy / 20))

                ' Exactly one regime bonus applies, checked in this order. Meritocracy under 700
                ' adds floor((700 − score)/200) + 1 to tempFac (650 gives 1, 100 gives 4).
                ' Otherwise gerontocracy adds 1 to tempDem. Otherwise heart gains 2 below 5 or 1
                ' below 10, using the oligarchy score under geocollectivism and the tyranny score
                ' in any other case.
                If govscore_meritocracy < 700 Then
                    temp2 = CInt(Math.Floor((700 - govscore_meritocracy) / 200)) + 1
                    tempFac = tempFac + temp2
                ElseIf hasgerontocracy Then
                    tempDem = tempDem + 1
                ElseIf hasgeocollectivism = True Then
                    If OligarchyScore < 5 Then
                        tempHeart2 = tempHeart2 + 2
                    ElseIf OligarchyScore < 10 Then
                        tempHeart2 = tempHeart2 + 1
                    Else
                        tempHeart2 = tempHeart2 + 0
                    End If
                Else
                    If TyrannyScore < 5 Then
                        tempHeart2 = tempHeart2 + 2
                    ElseIf TyrannyScore < 10 Then
                        tempHeart2 = tempHeart2 + 1
                    Else
                        tempHeart2 = tempHeart2 + 0
                    End If
                End If

                ' Each of the marker rows 100902, 100959 and 100960 held by this character adds 0
                ' to 3 to tempFac, more as column 46 falls: 90 and over adds 0, and under 70 adds
                ' 3.
                tempRow = CInt(Val(game.Data.StringListObj(ReactionaryInsurgentStringlistID).FindRow2(0, cNo, 1, 100902)))
                If tempRow > -1 Then
                    If charscore_sabotage >= 90 Then
                        tempFac = tempFac + 0
                    ElseIf charscore_sabotage >= 80 Then
                        tempFac = tempFac + 1
                    ElseIf charscore_sabotage >= 70 Then
                        tempFac = tempFac + 2
                    Else
                        tempFac = tempFac + 3
                    End If
                End If

                tempRow = CInt(Val(game.Data.StringListObj(ReactionaryInsurgentStringlistID).FindRow2(0, cNo, 1, 100959)))
                If tempRow > -1 Then
                    If charscore_sabotage >= 90 Then
                        tempFac = tempFac + 0
                    ElseIf charscore_sabotage >= 80 Then
                        tempFac = tempFac + 1
                    ElseIf charscore_sabotage >= 70 Then
                        tempFac = tempFac + 2
                    Else
                        tempFac = tempFac + 3
                    End If
                End If

                tempRow = CInt(Val(game.Data.StringListObj(ReactionaryInsurgentStringlistID).FindRow2(0, cNo, 1, 100960)))
                If tempRow > -1 Then
                    If charscore_sabotage >= 90 Then
                        tempFac = tempFac + 0
                    ElseIf charscore_sabotage >= 80 Then
                        tempFac = tempFac + 1
                    ElseIf charscore_sabotage >= 70 Then
                        tempFac = tempFac + 2
                    Else
                        tempFac = tempFac + 3
                    End If
                End If

                ' Marker 100938 rewards a high column 46 instead: heart gains 3 above 30, falling
                ' to 0 at 10 or less.
                tempRow = CInt(Val(game.Data.StringListObj(ReactionaryInsurgentStringlistID).FindRow2(0, cNo, 1, 100938)))
                If tempRow > -1 Then
                    If charscore_sabotage <= 10 Then
                        tempHeart2 = tempHeart2 + 0
                    ElseIf charscore_sabotage <= 20 Then
                        tempHeart2 = tempHeart2 + 1
                    ElseIf charscore_sabotage <= 30 Then
                        tempHeart2 = tempHeart2 + 2
                    Else
                        tempHeart2 = tempHeart2 + 3
                    End If
                End If

                ' A cloak/sabotage row with code 565 for the region gives every processed
                ' character +3 heart.
                Dim tempCloak As Integer = CInt(Val(game.Data.StringListObj(CloakSabotageListId).FindRow2(1, 565, 0, regId)))
                If tempCloak > -1 Then
                    tempHeart2 = tempHeart2 + 3
                End If

                ' If the target's row has a positive column 17, heart gains that count times 3, 2
                ' or 1 as x10 is at most 16, 33 or 66, and nothing above 66. Otherwise a positive
                ' column 16 gives a flat 3, 2 or 1, doubled when the target's column 6 equals this
                ' character's number.
                If target > 0 Then
                    Dim zNo1 As Integer = CInt(Val(game.Data.StringListObj(NoSlaves_x).GetData(0, target, 17)))
                    Dim zTargetSystem As Integer = CInt(Val(game.Data.StringListObj(NoSlaves_x).GetData(0, target, 16)))

                    If zNo1 > 0 Then
                        If x10 <= 16 Then
                            tempHeart2 = tempHeart2 + (3 * zNo1)
                        ElseIf x10 <= 33 Then
                            tempHeart2 = tempHeart2 + (2 * zNo1)
                        ElseIf x10 <= 66 Then
                            tempHeart2 = tempHeart2 + (1 * zNo1)
                        End If

                    ElseIf zTargetSystem > 0 Then

                        Dim tsystem As Integer = CInt(Val(game.Data.StringListObj(NoSlaves_x).GetData(0, target, 6)))
                        If cNo = tsystem Then
                            If x10 <= 16 Then
                                tempHeart2 = tempHeart2 + 6
                            ElseIf x10 <= 33 Then
                                tempHeart2 = tempHeart2 + 4
                            ElseIf x10 <= 66 Then
                                tempHeart2 = tempHeart2 + 2
                            End If
                        Else
                            If x10 <= 16 Then
                                tempHeart2 = tempHeart2 + 3
                            ElseIf x10 <= 33 Then
                                tempHeart2 = tempHeart2 + 2
                            ElseIf x10 <= 66 Then
                                tempHeart2 = tempHeart2 + 1
                            End If
                        End If

                    End If

                End If

                ' The same seeded generator scales each group by 0.75 to 1.32.
                tempDem = CInt(tempDem * rnd.Next(75, 133) / 100)

                tempFac = CInt(tempFac * rnd.Next(75, 133) / 100)

                tempHeart2 = CInt(tempHeart2 * rnd.Next(75, 133) / 100)
                ' The same ranking used for x10 is applied here to tempDem (id 1), tempFac (id 2)
                ' and tempHeart2 (id 3), giving x5.
                Dim sl As SimpleList = New SimpleList
                sl.Add(1, tempDem, 0, 0, 0, 0, 0, True, False)
                sl.Add(2, tempFac, 0, 0, 0, 0, 0, True, False)
                sl.Add(3, tempHeart2, 0, 0, 0, 0, 0, True, False)
                sl.Percentify()
                sl.ReverseSortHighSpeed(False)
                Dim x3 As Integer
                Dim x4 As Integer
                Dim x5 As Integer
                x3 = CInt(100 * (sl.Weight(0) / sl.totalWeight())) - CInt(100 * (sl.Weight(1) / sl.totalWeight()))
                If x3 > 15 Then x3 = 15 + CInt((x3 - 15) * 0.9)
                If x3 > 20 Then x3 = 20 + CInt((x3 - 20) * 0.8)
                If x3 > 25 Then x3 = 25 + CInt((x3 - 25) * 0.7)
                If x3 > 30 Then x3 = 30 + CInt((x3 - 30) * 0.6)
                If sl.Id(0) = 2 Then
                    x5 = 33 - x3
                    If 0 > x5 Then x5 = 0
                ElseIf sl.Id(0) = 3 Then
                    x5 = 66 + x3
                    If x5 > 100 Then x5 = 100
                Else
                    ' When tempDem leads, the gap is squeezed harder in stages at 3, 7, 11 and 14,
                    ' each dividing the excess by 1.5, keeping x5 near the middle. Example: gap 12
                    ' → 9 → 8 gives 41 if tempFac is second and 58 otherwise.
                    x4 = x3
                    If x4 > 3 Then x4 = 3 + CInt((x4 - 3) / 1.5)
                    If x4 > 7 Then x4 = 7 + CInt((x4 - 7) / 1.5)
                    If x4 > 11 Then x4 = 11 + CInt((x4 - 11) / 1.5)
                    If x4 > 14 Then x4 = 14 + CInt((x4 - 14) / 1.5)
                    If sl.Id(1) = 2 Then
                        x5 = 33 + x4
                        If x5 > 50 Then x5 = 50
                    Else
                        x5 = 66 - x4
                        If x5 < 50 Then x5 = 50
                    End If

                End If
                ' x5 is kept at 1 or more, so this code never stores 0 in column 82.
                If x5 < 1 Then x5 = 1

                ' When column 82 already holds a value, x5 moves only one step toward the new
                ' result: stored 40 with new 55 gives 41, stored 40 with new 20 gives 39, and
                ' equal values stay.
                If CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 82))) > 0 And gerontocracy = False Then
                    If x5 > CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 82))) Then
                        x5 = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 82)))
                        x5 = x5 + 1
                    ElseIf CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 82))) > x5 Then
                        x5 = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 82)))
                        x5 = x5 - 1
                    Else
                        x5 = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 82)))
                    End If
                End If
                game.Data.StringListObj(LegitimacyStringlistID).Data(i, 82) = x5.ToString

                ' The chance to lower "heart" grows as x10 and x5 fall. The first group's two
                ' draws are always taken because And does not short-circuit; AndAlso skips the
                ' second group when the first fails. Example: x10 33 and x5 20 give 0.5 × 0.5 ×
                ' 13/33 × 0.5 ≈ 4.9%. An unset value (0 or less) becomes 3, values above 1 drop by
                ' 1, and 1 is kept.
                If (DrawMod.RandyNumber.Next(1, 67) > x10 And DrawMod.RandyNumber.Next(0, 100) < 50) _
                        AndAlso (DrawMod.RandyNumber.Next(1, 34) > x5 And DrawMod.RandyNumber.Next(0, 100) < 50) Then
                    temp2 = Helper_CharProfilePlusMinus3(cNo, "heart")
                    If temp2 <= 0 Then
                        Helper_SetCharProfilePlusMinus3(cNo, "heart", 3)
                    ElseIf temp2 > 1 Then
                        temp2 = temp2 - 1
                        Helper_SetCharProfilePlusMinus3(cNo, "heart", temp2)
                    End If
                End If
                ' The same roll, drawn afresh, applies to "commerce".
                If (DrawMod.RandyNumber.Next(1, 67) > x10 And DrawMod.RandyNumber.Next(0, 100) < 50) _
                        AndAlso (DrawMod.RandyNumber.Next(1, 34) > x5 And DrawMod.RandyNumber.Next(0, 100) < 50) Then
                    temp2 = Helper_CharProfilePlusMinus3(cNo, "commerce")
                    If temp2 <= 0 Then
                        Helper_SetCharProfilePlusMinus3(cNo, "commerce", 3)
                    ElseIf temp2 > 1 Then
                        temp2 = temp2 - 1
                        Helper_SetCharProfilePlusMinus3(cNo, "commerce", temp2)
                    End If
                End If


                ' Raising "heart" needs x10 above a draw of 33..100 and x5 above a draw of
                ' 67..100, each with a further 33% chance, so an x5 of 67 or less never passes. An
                ' unset value becomes 4; values below 6 rise by 1, making 6 the ceiling.
                If (DrawMod.RandyNumber.Next(33, 101) < x10 And DrawMod.RandyNumber.Next(0, 100) < 33) _
                        AndAlso (DrawMod.RandyNumber.Next(67, 101) < x5 And DrawMod.RandyNumber.Next(0, 100) < 33) Then
                    temp2 = Helper_CharProfilePlusMinus3(cNo, "heart")
                    If temp2 <= 0 Then
                        Helper_SetCharProfilePlusMinus3(cNo, "heart", 4)
                    ElseIf temp2 < 6 Then
                        temp2 = temp2 + 1
                        Helper_SetCharProfilePlusMinus3(cNo, "heart", temp2)
                    End If
                End If
                ' "Commerce" rises only when x5 is within 17 of 50, and closer values are
                ' likelier: |x5 − 50| must be below a draw of 0..17, on top of two 33% chances. An
                ' unset value becomes 4, with a ceiling of 6.
                If DrawMod.RandyNumber.Next(0, 100) < 33 Then
                    Dim tempX As Integer = Math.Abs(x5 - 50)
                    If tempX < DrawMod.RandyNumber.Next(0, 18) And DrawMod.RandyNumber.Next(0, 100) < 33 Then
                        temp2 = Helper_CharProfilePlusMinus3(cNo, "commerce")
                        If temp2 <= 0 Then
                            Helper_SetCharProfilePlusMinus3(cNo, "commerce", 4)
                        ElseIf temp2 < 6 Then
                            temp2 = temp2 + 1
                            Helper_SetCharProfilePlusMinus3(cNo, "commerce", temp2)
                        End If
                    End If
                End If

            End If

        Next


        'apply influence and oligarchic score
        temp2 = 0
        tempcounter = 0
        temp3 = 0

        ' Seniority from Helper_GetCharacterSeniorityRanking is summed over the same rows as the
        ' first pass, and separately over those holding marker 100902.
        For i = 0 To game.Data.StringListObj(LegitimacyStringlistID).Length
            cNo = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 0)))
            cCommand = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 5)))
            cTask = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 6)))

            If cCommand = regId And (cTask > 0 And cTask <= 10) Then
                cBaseStaff = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 42)))

                'influence
                tempRow = CInt(Val(game.Data.StringListObj(ReactionaryInsurgentStringlistID).FindRow2(0, cNo, 1, 100902)))
                Dim seniority As Integer = game.EventRelatedObj.Helper_GetCharacterSeniorityRanking(regId, cNo, 0)
                tempcounter += seniority
                If tempRow > -1 Then
                    temp2 += seniority
                End If
            End If
        Next


        ' The score becomes the marked share in percent: a total of 40 with 10 marked gives 25. If
        ' total seniority is 0, the score read at the start is kept.
        If tempcounter > 0 Then
            temp2 = CInt(100 * (temp2 / tempcounter))
            OligarchyScore = temp2
        End If

        'influence gained again
        If hasgeocollectivism AndAlso govscore_meritocracy < 700 Then


            ' Characters without marker 100902 get a chance to gain it here. The score was already
            ' set above, so new markers only count from the next call.
            For i = 0 To game.Data.StringListObj(LegitimacyStringlistID).Length
                cNo = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 0)))
                cCommand = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 5)))
                cTask = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 6)))
                cTaskTarget = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 7)))

                If cCommand = regId And (cTask > 0 And cTask <= 10) Then
                    cBaseStaff = CInt(Val(game.Data.StringListObj(LegitimacyStringlistID).Data(i, 42)))

                    'influence
                    tempRow = CInt(Val(game.Data.StringListObj(ReactionaryInsurgentStringlistID).FindRow2(0, cNo, 1, 100902)))
                    ' Rows already holding the marker are skipped, so rolls only target unmarked
                    ' characters.
                    If tempRow < 0 Then

                        'influence!
                        temp2 = CInt((700 - govscore_meritocracy) / 10)
                        temp2 = temp2 * 10
                        temp2 = CInt(temp2 * cBaseStaff / 50)
                        temp2 = CInt(temp2 * cBaseStaff / 50)

                        ' Rolls only happen while meritocracy is at or below 350 plus 6.5 per
                        ' staff point. Staff 0 stops rolls above 350, and from staff 54 up every
                        ' score under 700 qualifies.
                        Dim influenceThreshold As Integer = 350 + CInt(650 * cBaseStaff / 100)
                        Dim influence As Single = temp2


                        'this looks over-weighted to cases where there is very little money
                        Dim privateSalary As Integer = CInt(Val(game.Data.StringListObj(JobAvailStringlistId).GetData4(0, "Economy", 1, game.Data.Turn.ToString, 2, "Private Salary mCr", 3, game.Data.Round.ToString, 4)))
                        tempRow = CInt(Val(game.Data.StringListObj(SalaryListId).GetData2(0, cNo, 1, "salaryPaid", 2)))
                        If privateSalary < 5 Then privateSalary = 5
                        ' salaryRatio is this character's salaryPaid per mille of the private
                        ' salary (floored at 5), and is at least 1. Influence shrinks only when
                        ' the ratio's fourth root rounds to 7 or more (ratio above about 1785), to
                        ' 20% plus 80% divided by (rounded root − 5). Example: ratio 10000 → root
                        ' 10 → factor 5 → 0.36 of influence.
                        Dim salaryRatio As Integer = CInt(tempRow * 1000 / privateSalary)
                        If 1 > salaryRatio Then salaryRatio = 1
                        Dim salaryFactor As Integer = CInt(System.Math.Sqrt(System.Math.Sqrt(salaryRatio)))
                        salaryFactor = salaryFactor - 5
                        If 1 > salaryFactor Then salaryFactor = 1
                        If salaryFactor > 1 Then
                            influence = CSng(influence * 0.8 / salaryFactor) + CSng(influence * 0.2)
                        End If

                        ' Finds the smallest positive column 1 among the economic-performance rows
                        ' for this character; 0 means none was found.
                        tempRow = 0
                        For tFac As Integer = 0 To game.Data.StringListObj(EconPerformanceStringlistID).Length
                            If CInt(Val(game.Data.StringListObj(EconPerformanceStringlistID).Data(tFac, 0))) = cNo Then
                                If CInt(Val(game.Data.StringListObj(EconPerformanceStringlistID).Data(tFac, 1))) > 0 Then
                                    If CInt(Val(game.Data.StringListObj(EconPerformanceStringlistID).Data(tFac, 1))) < tempRow Or tempRow = 0 Then
                                        tempRow = CInt(Val(game.Data.StringListObj(EconPerformanceStringlistID).Data(tFac, 1)))
                                    End If
                                End If
                            End If
                        Next
                        ' Influence is cut by turnsSince, the current round + 1 minus that value:
                        ' under 5 gives 0, under 10 gives ×0.2, under 20 gives ×0.45, under 40
                        ' gives ×0.7, and 40 or more leaves it unchanged. A value of 0 or less
                        ' also leaves it unchanged.
                        If tempRow > 0 Then
                            'imprisonment
                            Dim turnsSince As Integer = game.Data.Round + 1 - tempRow
                            If turnsSince > 0 Then
                                If turnsSince < 5 Then
                                    influence = 0
                                ElseIf turnsSince < 10 Then
                                    influence = CSng(influence * 0.2)
                                ElseIf turnsSince < 20 Then
                                    influence = CSng(influence * 0.45)
                                ElseIf turnsSince < 40 Then
                                    influence = CSng(influence * 0.7)
                                End If
                            End If
                        End If

                        'counterintel
                        Dim counterIntelId As Integer = game.EventRelatedObj.checkHardcodedIF(26, cTask, cTaskTarget, regId, -1)
                        If counterIntelId > 0 Then
                            Dim counterSpies As Integer = CInt(Val(game.Data.StringListObj(OppositionMovementsStringlistID).GetData3(0, regId, 1, counterIntelId, 2, "counterSpies", 3)))
                            If counterSpies > 0 Then

                                ' The factor 0.66/√(spies+1) + 0.33 is applied twice: 3 spies give
                                ' √4 = 2, which is ×0.66 per pass and ×0.4356 overall.
                                counterSpies = counterSpies + 1
                                influence = CSng(influence * 0.66 / Math.Sqrt(CDbl(counterSpies))) + CSng(influence * 0.33)
                                influence = CSng(influence * 0.66 / Math.Sqrt(CDbl(counterSpies))) + CSng(influence * 0.33)

                            End If
                        End If
                        ' A current system value of 6 quarters the influence, rounding down.
                        Dim currentSystem As Integer = CInt(Val(game.Data.StringListObj(apScoresListID).GetData2(0, regId, 1, "currentSystem", 2)))
                        If currentSystem = 6 Then influence = CInt(Math.Floor(influence / 4))

                        temp2 = CInt(influence)

                        ' temp2 is a chance out of 10000 against RandyNumber.Next(0, 10000), so
                        ' 25000 would make success certain. A success adds a row with the
                        ' character number in column 0 and 100902 in column 1, the shape the
                        ' FindRow2 lookups above search for.
                        If govscore_meritocracy <= influenceThreshold Then
                            If gerontocracy = True Then
                                temp2 = 25000
                            End If
                            If geocollectivism = True Then
                                temp2 = 25000
                            End If
                            If DrawMod.RandyNumber.Next(0, 10000) < temp2 Then
                                game.Data.StringListObj(ReactionaryInsurgentStringlistID).AddRowWithData(cNo.ToString, "100902", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' Stores the recomputed score, or the value read at the start when no seniority was
        ' counted, under "oligarchyScore" for the next call.
        game.Data.StringListObj(apScoresListID).SetData2(0, regId, 1, "oligarchyScore", 2, OligarchyScore, True)

    End Sub

End Class
