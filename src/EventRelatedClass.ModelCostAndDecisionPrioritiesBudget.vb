' Reads and updates game state that lives in string-list tables for the current regime. It covers
' a debug switch, the attribute rows shown for a model choice, the cost of building or upgrading a
' model, and the results of two hardcoded decisions. Each method finds its tables by passing
' CheckStringlistID of a group name and number to GetStringListByID, then reads cells with
' GetData/GetData2 or walks the rows by index. The two decision handlers follow the same order.
' They read the player's inputs from UDS keys (CONFIRM, INSTANCE1ID and one key per row), rescale
' the non-negative inputs to a fixed total and write them back. Then they remove the matching
' event row from the present list and issue the acknowledgement sound, vidcom setup, text and
' buttons.
Partial Public Class EventRelatedClass
    Inherits Object

    ''' <summary>
    ''' The checks run in order. A positive value at key 19 of the general table forces True. Past
    ''' round 50 the answer is False. Otherwise the answer is True only when super-admin rights and
    ''' DontShowAIMove are both set.
    ''' </summary>
    Public Function Helper_IsDebug() As Boolean

        Dim sle_data As String = "SE_Data"
        Dim round As Integer
        Dim sle_general As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 156, 0, 0))

        ' Val turns an empty or non-numeric cell into 0, so such a cell falls through to the later
        ' checks.
        round = Val(game.Data.StringListObj(sle_general).GetData(0, 19, 2))

        If round > 0 Then
            Return True
        End If

        ' This check comes after the table check, so a positive table value still gives True after
        ' round 50.
        If game.Data.Round > 50 Then
            Return False
        End If

        If game.SuperAdminRights = True And game.Data.DontShowAIMove = True Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Builds the display rows for a model choice. For choiceId 2 the 13 entries come in a fixed
    ''' order that mixes values and labels, so callers read them by position. choiceId 28 gives
    ''' three entries, and any other id gives an empty list.
    ''' </summary>
    Public Function Helper_GetModelChoiceGfxAndText(ByVal choiceId As Integer, ByVal specific As Integer) As SimpleStringList
        Dim sle_data As String = "SE_Data"

        Dim sle_general As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 156, 0, 0))
        Dim sle_robotObjects As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 232, 0, 0))

        Dim r_List As New SimpleStringList
        Dim maxArmorLevel As Integer
        Dim maxDamageLevel As Integer
        Dim armorFrom0To3 As String
        Dim damageFrom0To3 As String
        Dim name As String
        Dim spec As String
        Dim combatHidden As String
        Dim isImmobile As String = "0"
        Dim atmosResist As Integer
        Dim biohazardResist As String
        Dim maxTemp As String
        Dim temp As Integer

        If choiceId = 2 Then

            maxArmorLevel = Val(game.Data.StringListObj(sle_general).GetData(0, 1, 2))
            maxDamageLevel = Val(game.Data.StringListObj(sle_general).GetData(0, 2, 2))

            name = ""
            ' Only specific values 20 to 26 get an image path. Any other value leaves name empty
            ' but still reads the table rows below.
            If specific = 20 Then name = "shadow/interface/suits/none.png"
            If specific = 21 Then name = "shadow/interface/suits/filter.png"
            If specific = 22 Then name = "shadow/interface/suits/thermo.png"
            If specific = 23 Then name = "shadow/interface/suits/thermo_filter.png"
            If specific = 24 Then name = "shadow/interface/suits/enviro.png"
            If specific = 25 Then name = "shadow/interface/suits/combat.png"
            If specific = 26 Then name = "shadow/interface/suits/battle.png"

            ' Columns 3, 7 and 8 of the row keyed by specific, in the group 232 table, supply the
            ' spec text, the hidden-combat value and the temperature text.
            spec = game.Data.StringListObj(sle_robotObjects).GetData(6, specific, 3)
            combatHidden = game.Data.StringListObj(sle_robotObjects).GetData(6, specific, 7)
            maxTemp = game.Data.StringListObj(sle_robotObjects).GetData(6, specific, 8)
            isImmobile = "0"
            If specific = 24 Then isImmobile = "1"

            ' Armor starts at the general maximum. For 21 and 23 it drops by one only while that
            ' maximum is below 3, for 24 it is 0, and it never goes below 0. For example, max 2
            ' with 21 gives 1, max 3 with 21 stays 3, and max 0 with 21 gives -1, clamped to 0.
            temp = maxArmorLevel
            If (specific = 21 Or specific = 23) And maxArmorLevel < 3 Then temp -= 1
            If specific = 24 Then temp = 0
            If temp < 0 Then temp = 0
            armorFrom0To3 = temp.ToString

            ' Damage follows the same rule as armor, starting from the general damage maximum at
            ' key 2.
            temp = maxDamageLevel
            If (specific = 21 Or specific = 23) And maxDamageLevel < 3 Then temp -= 1
            If specific = 24 Then temp = 0
            If temp < 0 Then temp = 0
            damageFrom0To3 = temp.ToString

            ' The value is -10 by default, -40 for 22 and 23, and -100 for 24. It becomes the last
            ' entry, with °C appended, after the min.temp label.
            atmosResist = -10
            If specific = 22 Or specific = 23 Then atmosResist = -40
            If specific = 24 Then atmosResist = -100
            biohazardResist = atmosResist.ToString

            ' Position matters: entries 3, 5, 7, 9 and 11 are fixed labels, entries 8 and 10 carry
            ' the armor and damage levels, and entry 12 carries the temperature text.
            r_List.Add(name, 0, 0, 0, 0, 0, 0, False, False)
            r_List.Add(spec, 0, 0, 0, 0, 0, 0, False, False)
            r_List.Add(combatHidden, 0, 0, 0, 0, 0, 0, False, False)
            r_List.Add("cost", 0, 0, 0, 0, 0, 0, False, False)
            r_List.Add(maxTemp, 0, 0, 0, 0, 0, 0, False, False)
            r_List.Add("combat", 0, 0, 0, 0, 0, 0, False, False)
            r_List.Add(isImmobile, 0, 0, 0, 0, 0, 0, False, False)
            r_List.Add("atmos hazard", 0, 0, 0, 0, 0, 0, False, False)
            r_List.Add(armorFrom0To3, 0, 0, 0, 0, 0, 0, False, False)
            r_List.Add("biohazard", 0, 0, 0, 0, 0, 0, False, False)
            r_List.Add(damageFrom0To3, 0, 0, 0, 0, 0, 0, False, False)
            r_List.Add("min.temp", 0, 0, 0, 0, 0, 0, False, False)
            r_List.Add(biohazardResist & "°C", 0, 0, 0, 0, 0, 0, False, False)

        End If

        ' For choiceId 28 only name (always empty here), spec and the hidden-combat value are
        ' returned.
        If choiceId = 28 Then
            name = ""
            spec = game.Data.StringListObj(sle_robotObjects).GetData(6, specific, 3)
            combatHidden = game.Data.StringListObj(sle_robotObjects).GetData(6, specific, 7)
            isImmobile = game.Data.StringListObj(sle_robotObjects).GetData(6, specific, 8)

            r_List.Add(name, 0, 0, 0, 0, 0, 0, False, False)
            r_List.Add(spec, 0, 0, 0, 0, 0, 0, False, False)
            r_List.Add(combatHidden, 0, 0, 0, 0, 0, 0, False, False)
        End If

        Return r_List

    End Function

    ''' <summary>
    ''' Returns the cost of a model type for one regime. A fresh build costs more for each activated
    ''' first-iteration model of that type the regime already has. An upgrade scales the base cost
    ''' by the highest qualifying iteration, or returns -1 when none qualifies.
    ''' </summary>
    Public Function Helper_GetModelCost(ByVal modelTypeId As Integer, ByVal versionUpgrade As Boolean, ByVal IfUpgradeModelId As Integer, ByVal regimeId As Integer) As Integer
        Dim sle_data As String = "SE_Data"
        Dim sle_robotObjects As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 225, 0, 0))
        Dim sle_robots As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 228, 0, 0))

        Dim id, archetype, regime, iteration, activated, progress As Integer
        Dim hasIdenticalModel As Integer

        Dim r_Highest As Integer
        Dim r_HighestId As Integer
        Dim r_Return As Integer

        r_Highest = 0
        r_HighestId = 0
        hasIdenticalModel = 0

        ' Scans every robot row from 0 To Length. Only rows whose column 2 equals regimeId take
        ' part.
        For i = 0 To game.Data.StringListObj(sle_robots).Length
            id = Val(game.Data.StringListObj(sle_robots).Data(i, 0))
            archetype = Val(game.Data.StringListObj(sle_robots).Data(i, 1))
            regime = Val(game.Data.StringListObj(sle_robots).Data(i, 2))
            iteration = Val(game.Data.StringListObj(sle_robots).Data(i, 4))
            activated = Val(game.Data.StringListObj(sle_robots).Data(i, 5))
            progress = Val(game.Data.StringListObj(sle_robots).Data(i, 6))

            If regime = regimeId Then
                ' Counts activated first-iteration rows of this type whatever their progress. The
                ' count only affects the non-upgrade cost.
                If iteration = 1 And archetype = modelTypeId And activated > 0 Then hasIdenticalModel += 1
                ' r_Highest starts at 0, so a row needs iteration 1 or more, activation and
                ' progress to qualify. For an upgrade, an IfUpgradeModelId of 1 or more limits
                ' this to that robot's own row. Below 1, any matching row counts.
                If activated > 0 And progress > 0 And iteration > r_Highest And archetype = modelTypeId Then
                    If versionUpgrade = False Or (IfUpgradeModelId = id Or IfUpgradeModelId < 1) Then
                        r_Highest = iteration
                        r_HighestId = id
                    End If
                End If
            End If
        Next

        ' The base cost is column 3 of the row keyed by modelTypeId in the group 225 table. An
        ' empty cell gives 0, so every result is then 0.
        r_Return = Val(game.Data.StringListObj(sle_robotObjects).GetData(0, modelTypeId, 3))

        If versionUpgrade = False Then
            ' Cost grows with the square of the count: base 10 with two identical models gives 10
            ' * (1 + 2 * 2) = 50.
            r_Return = r_Return * (1 + hasIdenticalModel * hasIdenticalModel)
        Else
            ' upgrade sent robot to a higher model
            If r_Highest < 1 Then
                ' -1 tells the caller that no activated, in-progress model of this type, or no row
                ' for the named robot, exists to upgrade.
                Return -1
            End If

            ' The fractions are Double, so each product is converted back to Integer by rounding.
            ' Base 10 at iteration 4 gives 35. Base 15 at iteration 1 gives 7.5, which rounds to 8
            ' because VB rounds halves to even.
            If r_Highest = 1 Then r_Return *= 1 / 2
            If r_Highest = 2 Then r_Return *= 1
            If r_Highest = 3 Then r_Return *= 2
            If r_Highest = 4 Then r_Return *= 7 / 2
            If r_Highest = 5 Then r_Return *= 11 / 2
            If r_Highest = 6 Then r_Return *= 2 * 2 * 2
            If r_Highest = 7 Then r_Return *= 11
            If r_Highest = 8 Then r_Return *= 15
            If r_Highest >= 9 Then r_Return *= 20
        End If

        Return r_Return

    End Function

    ''' <summary>
    ''' Handles the player's answer to the task-priority decision. On confirm, the TASK inputs for
    ''' the event's instance are rescaled to a total of 100 and written to the driver parameter
    ''' table. Either way, the decision's last round is stored, the event is removed and a character
    ''' acknowledges.
    ''' </summary>
    Public Sub ExecHardcodedDecision_ChangeTaskPriorities(ByVal storyId As Integer)
        Dim sle_data As String = "SE_Data"
        Dim sle_persons As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        Dim r_List As SimpleList
        Dim instanceId, lastInstanceId As Integer
        Dim helperPreliminaryInt, helperCounter, i As Integer
        Dim regimeNr, incidentType, confirm As Integer
        Dim leaderCode, drawerCode, jobTitle, reason, result, leaderName As String

        ' This is the regime whose turn it is; every character and regime lookup below uses it.
        regimeNr = game.Data.RegimeObj(game.Data.Turn).id

        Dim character_general As Integer
        Dim character_personal As Integer
        Dim decision_choices As Integer
        Dim Decision_Projects As Integer
        Dim job_titles As Integer
        Dim duty_priorities As Integer
        Dim incident_choices As Integer
        Dim incident_drivers As Integer
        Dim present As Integer
        Dim incident_drivers_params As Integer
        Dim incidents_custom As Integer
        Dim decision_choices_data_list As Integer
        Dim regime_data As Integer

        character_general = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 191, 0, 0))
        character_personal = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 196, 0, 0))
        decision_choices = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 204, 0, 0))

        character_general = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 191, 0, 0))
        character_personal = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 196, 0, 0))
        Decision_Projects = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 123, 0, 0))
        job_titles = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 148, 0, 0))
        duty_priorities = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 144, 0, 0))

        incident_choices = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 184, 0, 0))
        incident_drivers = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 188, 0, 0))
        present = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))
        incident_drivers_params = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 185, 0, 0))
        incidents_custom = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 189, 0, 0))

        decision_choices_data_list = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 186, 0, 0))
        regime_data = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(sle_data, 210, 0, 0))

        Dim b_PoliticsEnabled As Boolean = False
        ' Politics counts as enabled only when Helper_PolticsEnabled passes and this regime's
        ' compuLevel entry is at least 1. This decides whether driver 13 takes part.
        If game.EventRelatedObj.Helper_PolticsEnabled() = True Then
            Dim i_RegimeCompuLevel As Integer
            i_RegimeCompuLevel = Val(game.Data.StringListObj(regime_data).GetData2(0, regimeNr, 1, "compuLevel", 2))
            If i_RegimeCompuLevel >= 1 Then b_PoliticsEnabled = True
        End If

        ' A CONFIRM of 0, or an empty key, means the priorities are kept. INSTANCE1ID selects the
        ' incident instance whose rows are edited and whose event row is removed.
        confirm = Val(CheckUDSKey("CONFIRM", "", 0, 0))
        instanceId = Val(CheckUDSKey("INSTANCE1ID", "", 0, 0))
        lastInstanceId = instanceId

        incidentType = Val(game.Data.StringListObj(incident_choices).GetData(0, lastInstanceId, 1))

        r_List = New SimpleList

        ' The character found with 8 is the fallback speaker, used later when the instance-based
        ' lookup finds no one.
        helperPreliminaryInt = Helper_GetCharacterId(regimeNr, 8, 0, 0, -1)
        helperCounter = Helper_GetCharacterId(regimeNr, 5, lastInstanceId, 0, -1)

        Dim i_incidentOwnerType As Integer
        i_incidentOwnerType = Val(game.Data.StringListObj(incident_drivers).GetData(0, incidentType, 2))
        ' Owner type 1 keeps the character found with 5 and the instance, and owner type 2
        ' switches to the one found with 9. Any other value leaves the result found with 5.
        If i_incidentOwnerType = 1 Then
            helperCounter = Helper_GetCharacterId(regimeNr, 5, lastInstanceId, 0, -1)
        ElseIf i_incidentOwnerType = 2 Then
            helperCounter = Helper_GetCharacterId(regimeNr, 9, lastInstanceId, 0, -1)
        End If

        Dim b_KeepPriorities As Boolean = False
        If confirm = 0 Then b_KeepPriorities = True

        If b_KeepPriorities = False Then
            r_List = New SimpleList
            Dim i_PointSum As Integer = 0

            ' Only rows whose column 0 equals the instance take part. Each row's index, not its
            ' driver id, is stored as the list id, so the write-back can address that row
            ' directly.
            For i = 0 To game.Data.StringListObj(incident_drivers_params).Length
                Dim driverInstance, driverId, driverValue As Integer
                driverInstance = Val(game.Data.StringListObj(incident_drivers_params).Data(i, 0))
                driverId = Val(game.Data.StringListObj(incident_drivers_params).Data(i, 1))
                driverValue = Val(game.Data.StringListObj(incident_drivers_params).Data(i, 2))

                If driverInstance = lastInstanceId Then
                    ' The owner-type variable is reused here to hold the raw TASK input for this
                    ' driver; negative inputs count as 0.
                    i_incidentOwnerType = Val(CheckUDSKey("TASK" & driverId.ToString, "", 0, 0))
                    Dim i_Points As Integer = i_incidentOwnerType

                    If i_Points < 0 Then i_Points = 0

                    ' Without politics, driver 13 is set to 0 in the table and left out of the
                    ' list, so it gets no share of the 100.
                    If driverId = 13 And b_PoliticsEnabled = False Then
                        i_Points = 0
                        game.Data.StringListObj(incident_drivers_params).Data(i, 2) = "0"
                    Else
                        r_List.Add(i, i_Points, 0, 0, 0, 0, 0, True, False)
                        i_PointSum += i_Points
                    End If
                End If

            Next

            ' When all inputs are 0, nothing is rescaled and the stored values stay as they were,
            ' except for a zeroed driver 13.
            If i_PointSum > 0 Then
            Dim i_adjustFactor As Single
            ' Scaling by 100 / sum gives each task its share of 100. For example, three tasks at 1
            ' point give a factor near 33.3, and if weights hold whole numbers each becomes 33,
            ' for a sum of 99.
            i_adjustFactor = 100 / i_PointSum
            i_PointSum = 0
            For i = 0 To r_List.Counter
                r_List.Weight(i) = r_List.Weight(i) * i_adjustFactor
                i_PointSum += r_List.Weight(i)
            Next

            ' Rounding can push the sum past 100. Each pass re-sorts and takes one point from the
            ' row that Weight(Nothing) reaches, index 0.
            Do While i_PointSum > 100
                r_List.ReverseSort()
                r_List.Weight(Nothing) -= 1
                i_PointSum += -1
            Loop

            ' Any shortfall is added one point at a time to index 0 after ReverseSort. In the
            ' example above, one task ends at 34 and the total at 100.
            Do While i_PointSum < 100
                r_List.ReverseSort()
                r_List.Weight(Nothing) += 1
                i_PointSum += 1
            Loop

            For i = 0 To r_List.Counter
                ' Id holds the source row index, so each rescaled value lands back in column 2 of
                ' its own driver row.
                game.Data.StringListObj(incident_drivers_params).Data(r_List.Id(i), 2) = r_List.Weight(i).ToString
            Next
            End If
        End If

        ' This is written on every call, whether priorities are kept or changed, as the round this
        ' decision was last taken.
        game.Data.StringListObj(decision_choices_data_list).SetData2(0, lastInstanceId, 1, "lastRound", 2, game.Data.Round, True)

        ' Falls back to the character found with 8 when no character was found for the instance.
        If helperCounter < 1 Then helperCounter = helperPreliminaryInt
        leaderCode = game.Data.StringListObj(character_personal).GetData(0, helperCounter, 2)
        drawerCode = game.Data.StringListObj(character_personal).GetData(0, helperCounter, 3)
        leaderName = game.Data.StringListObj(character_personal).GetData(0, helperCounter, 4)
        jobTitle = Helper_GetCharacterJobTitle(helperCounter, False, False)
        reason = drawerCode & " " & leaderName

        ' remove the event from the list of events
        i_incidentOwnerType = game.Data.StringListObj(present).FindRow2(11, storyId, 12, lastInstanceId)
        ' The row index comes from the FindRow2 match of storyId in column 11 and the instance in
        ' column 12.
        game.Data.StringListObj(present).RemoveRow(i_incidentOwnerType)

        If b_KeepPriorities = True Then
            result = "Acknowledged sir. All is well for now."
        Else
            result = "Acknowledged sir. Priorities have been shuffled as of immediate."
        End If

        ' The acknowledgement sound, vidcom setup, text and buttons are issued in this order for
        ' the same character.
        Helper_PlayWav_Acknowledged(helperCounter, False)
        Helper_Vidcom_Setup(helperCounter, False)
        Helper_Vidcom_Text(result, False)

        helper_vidcom_buttons(Nothing, False)
    End Sub

    ''' <summary>
    ''' Handles the budget decision. On confirm, the regime's controllable incidents share out the
    ''' budget they already hold in total, in the proportions of the BUDGET inputs. Leaders whose
    ''' incident budget changes gain or lose relation, and the result text lists those changes.
    ''' </summary>
    Public Sub ExecHardcodedDecision_SetBudget(ByVal storyId As Integer)
        Dim sle_data As String = "SE_Data"
        Dim sle_persons As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        Dim r_List As SimpleList
        Dim lastInstanceId As Integer
        Dim helperPreliminaryInt, helperCounter, i As Integer
        Dim regimeNr, confirm As Integer
        Dim leaderCode, drawerCode, jobTitle, reason, result, leaderName As String

        regimeNr = game.Data.RegimeObj(game.Data.Turn).id

        Dim character_general As Integer
        Dim character_personal As Integer
        Dim decision_choices As Integer
        Dim Decision_Projects As Integer
        Dim job_titles As Integer
        Dim duty_priorities As Integer
        Dim incident_choices As Integer
        Dim incident_drivers As Integer
        Dim present As Integer
        Dim incident_drivers_params As Integer
        Dim incidents_custom As Integer
        Dim decision_choices_data_list As Integer
        Dim regime_data As Integer

        character_general = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 191, 0, 0))
        character_personal = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 196, 0, 0))
        decision_choices = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 204, 0, 0))

        character_general = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 191, 0, 0))
        character_personal = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 196, 0, 0))
        Decision_Projects = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 123, 0, 0))
        job_titles = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 148, 0, 0))
        duty_priorities = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 144, 0, 0))

        incident_choices = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 184, 0, 0))
        incident_drivers = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 188, 0, 0))
        present = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))
        incident_drivers_params = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 185, 0, 0))
        incidents_custom = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 189, 0, 0))

        decision_choices_data_list = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 186, 0, 0))
        regime_data = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sle_data, 210, 0, 0))

        ' The budget speaker is always the character found with 8. The instance is used only to
        ' find the event row to remove.
        helperPreliminaryInt = Helper_GetCharacterId(regimeNr, 8, 0, 0, -1)
        leaderCode = game.Data.StringListObj(character_personal).GetData(0, helperPreliminaryInt, 2)
        drawerCode = game.Data.StringListObj(character_personal).GetData(0, helperPreliminaryInt, 3)
        leaderName = game.Data.StringListObj(character_personal).GetData(0, helperPreliminaryInt, 4)
        jobTitle = Helper_GetCharacterJobTitle(helperPreliminaryInt, False, False)

        confirm = Val(CheckUDSKey("CONFIRM", "", 0, 0))
        lastInstanceId = Val(CheckUDSKey("INSTANCE1ID", "", 0, 0))
        r_List = New SimpleList

        Dim b_KeepBudget As Boolean = False
        If confirm = 0 Then b_KeepBudget = True

        Dim resultB = ""

        Dim freeBudgetChange As Integer
        ' freeBudgetChange acts as a one-shot flag. It is cleared in the table here, but the local
        ' copy still blocks relation changes for the rest of this call.
        freeBudgetChange = Val(game.Data.StringListObj(regime_data).GetData2(0, regimeNr, 1, "freeBudgetChange", 2))

        If freeBudgetChange > 0 Then
            game.Data.StringListObj(regime_data).SetData2(0, regimeNr, 1, "freeBudgetChange", 2, 0, False)
        End If

        If b_KeepBudget = False Then
            r_List = New SimpleList
            Dim i_PointSum As Integer = 0
            Dim i_AdjustFactor As Single
            Dim i_IsControllable As Integer

            Dim i_CollectiveFreed As Integer = 0

            ' Scans every incident row. An incident takes part only if its driver type is marked 1
            ' in column 2 of the driver table and its own column 2 is this regime.
            For i = 0 To game.Data.StringListObj(incident_choices).Length

                Dim incidentId, driverType, incidentRegime, i_ControllableState As Integer

                incidentId = Val(game.Data.StringListObj(incident_choices).Data(i, 0))
                driverType = Val(game.Data.StringListObj(incident_choices).Data(i, 1))

                i_IsControllable = Val(game.Data.StringListObj(incident_drivers).GetData(0, driverType, 2))

                If i_IsControllable = 1 Then
                    incidentRegime = Val(game.Data.StringListObj(incident_choices).Data(i, 2))
                    i_ControllableState = Val(game.Data.StringListObj(incident_choices).Data(i, 3))
                    If incidentRegime = regimeNr Then
                        Dim i_points As Integer
                        i_points = Val(CheckUDSKey("BUDGET" & incidentId.ToString, "", 0, 0))
                        ' The pool to share out is the sum of the budgets these incidents hold now
                        ' in column 3, so the regime's total budget stays the same.
                        i_CollectiveFreed += i_ControllableState

                        Dim i_PointsToBeAdded As Integer = i_points

                        If i_PointsToBeAdded < 0 Then i_PointsToBeAdded = 0

                        ' The row index is stored as the id for the write-back; negative inputs
                        ' count as 0.
                        r_List.Add(i, i_PointsToBeAdded, 0, 0, 0, 0, 0, True, False)
                        i_PointSum += i_PointsToBeAdded
                    End If
                End If
            Next

            ' When all inputs are 0, every budget and relation is left untouched.
            If i_PointSum > 0 Then
            ' For example, current budgets of 30 and 20 give a pool of 50. Inputs 1 and 3 give a
            ' factor of 12.5 and shares of 12.5 and 37.5 before the loops below settle the total
            ' at exactly 50.
            i_AdjustFactor = i_CollectiveFreed / i_PointSum
            i_PointSum = 0

            For i = 0 To r_List.Counter
                r_List.Weight(i) = r_List.Weight(i) * i_AdjustFactor
                i_PointSum += r_List.Weight(i)
            Next

            ' The correction loops steer the total to i_CollectiveFreed.
            ' Surplus points come off index 0 after ReverseSort, and missing points go to index 0
            ' after Sort. The priority method uses ReverseSort for both. Nothing passed as the
            ' index converts to 0.
            Do While i_PointSum > i_CollectiveFreed
                r_List.ReverseSort()
                r_List.Weight(Nothing) -= 1
                i_PointSum += -1
            Loop

            Do While i_PointSum < i_CollectiveFreed
                r_List.Sort()
                r_List.Weight(Nothing) += 1
                i_PointSum += 1
            Loop


            For i = 0 To r_List.Counter

                Dim oldBudget, newBudget As Integer
                ' The old budget is read before this pass writes the new one, so the change is
                ' measured against the previous value.
                oldBudget = Val(game.Data.StringListObj(incident_choices).Data(r_List.Id(i), 3))
                newBudget = r_List.Weight(i)

                Dim incidentNr, leaderId As Integer
                incidentNr = Val(game.Data.StringListObj(incident_choices).Data(r_List.Id(i), 0))
                ' GetData3 returns column 0 of the character row that has regimeNr in column 5, 5
                ' in column 6 and incidentNr in column 7. A result below 1 skips the relation
                ' update, but the budget is still written.
                leaderId = Val(game.Data.StringListObj(character_personal).GetData3(5, regimeNr, 6, 5, 7, incidentNr, 0))

                If leaderId > 0 And freeBudgetChange < 1 Then
                    Dim relation, moodValue, grudgeValue As Integer
                    relation = Val(game.Data.StringListObj(character_personal).GetData(0, leaderId, 20))
                    moodValue = Val(game.Data.StringListObj(character_personal).GetData(0, leaderId, 48))
                    grudgeValue = Val(game.Data.StringListObj(character_personal).GetData(0, leaderId, 29))

                    Dim budgetChange As Integer = newBudget - oldBudget

                    Dim extra As Integer
                    Dim relationChange As Integer

                    ' Gains are damped. With Counter at 3 the divisor is 100 / 3 + 1, about 34.3,
                    ' so a +10 change gives extra 29, then 7 after dividing by 4. That 7 goes to
                    ' Helper_GetInversePercentage together with the current relation.
                    If budgetChange > 0 Then
                        ' With Counter at 0 the / operator gives an infinite divisor, so extra
                        ' comes out as 0 and relation does not change.
                        extra = (100 * budgetChange) / ((100 / r_List.Counter) + 1)
                        extra = extra / 4
                        If extra > 0 Then
                            relationChange = Helper_GetInversePercentage(relation, extra, 100)
                            If relationChange > 0 Then
                                resultB = resultB & GetLeaderName(leaderId, True) & " relation +" & relationChange.ToString & "." & vbCrLf
                                relation += relationChange
                            End If
                        End If
                    End If

                    ' Losses are halved rather than quartered and taken as a percentage of the
                    ' current relation. With Counter at 3 and a -10 change, extra is 29, then 14
                    ' (14.5 rounds to even), so a relation of 60 loses 8.
                    If budgetChange < 0 Then
                        extra = (100 * System.Math.Abs(budgetChange)) / ((100 / r_List.Counter) + 1)
                        extra = extra / 2

                        If extra > 0 Then
                            relationChange = relation * System.Math.Abs(extra) / 100
                            ' 50 = neutral.
                            If moodValue > 50 Then relationChange += CInt(relationChange * (moodValue - 50) / 50)
                            ' Grudge adds in proportion as well. With mood 75 the loss of 8 above
                            ' becomes 12, and grudge 25 adds 6 more. The total is then capped at
                            ' the current relation, so relation cannot drop below 0 here.
                            If grudgeValue > 0 Then relationChange += CInt(relationChange * grudgeValue / 50)
                            If relationChange > relation Then relationChange = relation
                            If relationChange > 0 Then
                                resultB = resultB & GetLeaderName(leaderId, True) & " relation -" & relationChange.ToString & "." & vbCrLf
                                relation -= relationChange
                            End If
                        End If
                    End If

                    ' Relation is clamped to 0..100 before it is written to column 20.
                    If relation < 0 Then relation = 0
                    If relation > 100 Then relation = 100
                    game.Data.StringListObj(character_personal).SetData(0, leaderId, 20, relation, False)

                End If

                ' The new budget is written for every incident that took part, whether or not it
                ' has a leader.
                game.Data.StringListObj(incident_choices).Data(r_List.Id(i), 3) = r_List.Weight(i).ToString
            Next
            End If

        End If

        ' This is stored on every call, kept or changed, as the round the budget was last
        ' confirmed.
        game.Data.StringListObj(regime_data).SetData2(0, regimeNr, 1, "confirmBudget", 2, game.Data.Round, True)

        helperCounter = helperPreliminaryInt
        leaderCode = game.Data.StringListObj(character_personal).GetData(0, helperCounter, 2)
        drawerCode = game.Data.StringListObj(character_personal).GetData(0, helperCounter, 3)
        leaderName = game.Data.StringListObj(character_personal).GetData(0, helperCounter, 4)
        jobTitle = Helper_GetCharacterJobTitle(helperCounter, False, False)
        reason = drawerCode & " " & leaderName

        ' remove the event from the list of events
        i = game.Data.StringListObj(present).FindRow2(11, storyId, 12, lastInstanceId)
        ' The event row is found by storyId in column 11 and the instance in column 12, the same
        ' way as in the priority handler.
        game.Data.StringListObj(present).RemoveRow(i)

        If b_KeepBudget = True Then
            result = "Acknowledged sir. Budget has been kept as it is."
        Else
            result = "Acknowledged sir. Budget will be reshuffled."
        End If

        ' Relation lines, one per affected leader, are added below the acknowledgement text.
        If resultB.Length > 0 Then
            result += vbNewLine
            result += resultB
        End If

        Helper_PlayWav_Acknowledged(helperCounter, False)
        Helper_Vidcom_Setup(helperCounter, False)
        Helper_Vidcom_Text(result, False)
        helper_vidcom_buttons(Nothing, False)
    End Sub

End Class
