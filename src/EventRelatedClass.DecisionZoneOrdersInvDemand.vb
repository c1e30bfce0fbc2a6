' Applies the player's answers from three dialogs: zone orders, zone inventory pickup and send
' orders, and demands raised through cards. Each method reads its answers from UDS keys with
' CheckUDSKey. It resolves the stringlists it needs through CheckStringlistID and
' GetStringListByID and writes the results into those game data lists. It then deletes the
' matching row from the SE_Present demand list so the request is no longer presented. The zone
' orders method works out worker happiness from the salary change before it saves the new salary,
' so the saved salary is the baseline for the next call. Replies appear through the vidcom
' helpers, but a hidden demand decision is logged as a detailed report instead.
Option Strict Off
Option Explicit On
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Runs when the zone orders dialog is answered. storyId is used only to find the pending
    ''' demand row to remove. Happiness is computed against the old salary before any new setting is
    ''' stored, so this order of steps must stay.
    ''' </summary>
    Public Sub ExecHardcodedDecision_ZoneOrders(ByVal storyId As Integer)

        ' These lookups map named stringlist keys to indexes into game.Data.StringListObj. Every
        ' later read and write in the method goes through these indexes.
        Dim stringlist_io = CheckStringlistID("SE_IO", EnumStringlistInput.UserInputs, 0, 0)
        Dim tRegimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim stringlist_card_insttype As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.card_insttype, 0, 0))
        Dim stringlist_card_character = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.card_character, 0, 0))
        Dim stringlist_card_evt = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.card_evt, 0, 0))
        stringlist_card_insttype = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.card_insttype, 0, 0))
        stringlist_card_character = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.card_character, 0, 0))

        Dim stringlist_storydata_dialogdata = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_dialogreply, 0, 0))
        Dim stringlist_setupdata_instl = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_installation, 0, 0))
        Dim stringlist_data_president = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_president, 0, 0))
        Dim stringlist_data_news = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_news, 0, 0))
        Dim stringlist_temp_integers = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.temp_integers, 0, 0))
        Dim stringlist_data_regime = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_regime, 0, 0))
        Dim stringlist_present_demand = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", EnumStringlistPresent.demand, 0, 0))
        Dim stringlist_data_faction_attitude_sums = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", EnumStringlistData.data_faction_attitude_sums, 0, 0))
        Dim stringlist_card_evt_view = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.card_evt_view, 0, 0))


        ' Dialog answers arrive as UDS key strings. Val keeps only the leading number, so text
        ' without one gives 0. A CHARID of 0 later skips saving the zone settings.
        Dim strCharacterID As Integer = Val(CheckUDSKey("CHARID", "", 0, 0))
        Dim strInstanceID As Integer = Val(CheckUDSKey("INSTANCE1ID", "", 0, 0))
        Dim strFlag As Integer = Val(CheckUDSKey("FLAG", "", 0, 0))
        Dim strSlider1 As Integer = Val(CheckUDSKey("SLIDER1", "", 0, 0))
        Dim strSlider2 As Integer = Val(CheckUDSKey("SLIDER2", "", 0, 0))
        Dim strSlider3 As Integer = Val(CheckUDSKey("SLIDER3", "", 0, 0))
        Dim strSlider4 As Integer = Val(CheckUDSKey("SLIDER4", "", 0, 0))
        Dim strSlider5 As Integer = Val(CheckUDSKey("SLIDER5", "", 0, 0))
        Dim strSlider6 As Integer = Val(CheckUDSKey("SLIDER6", "", 0, 0))
        Dim strSlider7 As Integer = Val(CheckUDSKey("SLIDER7", "", 0, 0))
        Dim strFlag2 As Integer = Val(CheckUDSKey("FLAG2", "", 0, 0))
        Dim strFlag3 As Integer = Val(CheckUDSKey("FLAG3", "", 0, 0))
        Dim strFlag4 As Integer = Val(CheckUDSKey("FLAG4", "", 0, 0))
        Dim strFlag5 As Integer = Val(CheckUDSKey("FLAG5", "", 0, 0))

        Dim changes_temp As New SimpleList
        Dim changes_happiness As Boolean = False
        Dim changes_happiness_text = ""

        ' Growth, population and worker happiness come from the instance's row in the card event
        ' view list, matched by the name given for the second index column.
        Dim i_privateCreditsGrowth As Integer = Val(game.Data.StringListObj(stringlist_card_evt_view).GetData2(0, strInstanceID, 1, "privateCreditsGrowth", EnumStringlistCardEvtView.indexes2))
        'population
        Dim pop As Integer = Val(game.Data.StringListObj(stringlist_card_evt_view).GetData2(0, strInstanceID, 1, "pop", EnumStringlistCardEvtView.indexes2))

        Dim worker_happiness As Integer = Val(game.Data.StringListObj(stringlist_card_evt_view).GetData2(0, strInstanceID, 1, "workerHapiness", EnumStringlistCardEvtView.indexes2))

        'the previous salary  
        Dim salary_before As Integer = Val(game.Data.StringListObj(stringlist_setupdata_instl).GetData(0, strInstanceID, EnumStringlistSetupData.salary))

        ' A negative stored salary counts as 0, so the change below is measured from zero.
        If salary_before < 1 Then salary_before = 0

        Dim salary_sensitivity As Integer
        ' Sensitivity is private credits growth per head of population, times 10, rounded to an
        ' Integer on assignment. For example, growth 100 and pop 200 give 5, while growth 100 and
        ' pop 300 give 3.33, stored as 3. If either value is 0 or below, sensitivity is 0, and the
        ' next check caps it at 10.
        If pop > 0 And i_privateCreditsGrowth > 0 Then
            salary_sensitivity = 10 * i_privateCreditsGrowth / pop 'salary sensitivity
        Else
            salary_sensitivity = 0
        End If

        If salary_sensitivity > 10 Then salary_sensitivity = 10

        ' SLIDER1 is the newly requested salary. Happiness changes only when it differs from the
        ' saved salary.
        Dim change As Integer = strSlider1 - salary_before


        If change <> 0 Then

            ' The size of the change is divided by sensitivity plus 5, so a sensitivity of 0 still
            ' divides by 5. Example: a change of 6 at sensitivity 5 gives 6 / 10 = 0.6, which
            ' Ceiling turns into 60 percent.
            Dim change_toPercentage As Single = System.Math.Abs(change) / (salary_sensitivity + 5)
            Dim change_percentage As Integer = Math.Ceiling(100 * change_toPercentage)

            ' Kept to bound the new value and to report the difference in the reply.
            Dim before_value As Integer = worker_happiness


            ' A raise adds 0.66 times what Helper_GetInversePercentage returns for the current
            ' happiness and percentage. A cut removes 1.33 times that percentage of the current
            ' happiness. Example cut: happiness 50 at 60 percent loses CInt(1.33 * 50 * 60 / 100)
            ' = CInt(39.9) = 40, which leaves 10.
            If change > 0 Then worker_happiness += CInt(0.66 * Helper_GetInversePercentage(worker_happiness, change_percentage, 100))
            If change < 0 Then worker_happiness -= CInt(1.33 * worker_happiness * change_percentage / 100)

            ' Clamps the value into 0..100 before the sensitivity caps apply.
            If worker_happiness > 100 Then worker_happiness = 100
            If worker_happiness < 0 Then worker_happiness = 0

            ' A raise has two ceilings, and the lower one wins. The first is 100 times (1 + new
            ' salary / 2) / sensitivity. The second is the old happiness plus 5 per salary point
            ' raised. After both, the value may not fall below the old one. Example: a salary
            ' going from 20 to 26 at sensitivity 5 gives ceilings of 280 and 50 + 30 = 80, so from
            ' 50 the result ends between 50 and 80.
            If change > 0 And salary_sensitivity > 0 Then

                change_toPercentage = (1 + strSlider1 / 2) / salary_sensitivity 'if less sensitive, give more happiness
                Dim maxPercentage As Integer = 100 * change_toPercentage
                If worker_happiness > maxPercentage Then worker_happiness = maxPercentage
                maxPercentage = before_value + (change * 5)
                If worker_happiness > maxPercentage Then worker_happiness = maxPercentage

                If worker_happiness < before_value Then worker_happiness = before_value

            End If

            ' A cut caps happiness at 100 times new salary / sensitivity and does not let it rise
            ' above the old value. Example: a new salary of 14 at sensitivity 5 gives a cap of
            ' 280, so the 10 from the cut example stands.
            If change < 0 And salary_sensitivity > 0 Then

                change_toPercentage = strSlider1 / salary_sensitivity 'if less sensitive, no give happiness
                Dim maxPercentage As Integer = 100 * change_toPercentage
                If maxPercentage < worker_happiness Then worker_happiness = maxPercentage
                If worker_happiness > before_value Then worker_happiness = before_value

            End If

            ' Raising back to the old value can bring in a figure read from data that was above
            ' 100, so the top is clamped again.
            If worker_happiness > 100 Then worker_happiness = 100

            'Adjust Change
            Dim change_happiness_worker = worker_happiness - before_value
            ' The difference keeps its own sign, so a cut reads as "decreased with -40". The new
            ' happiness is then saved to the card event view row whenever the salary changed, even
            ' when CHARID is 0.
            If change > 0 Then
                changes_happiness_text = "Worker happiness increased with +" & change_happiness_worker.ToString & " due to your increase of workers salary."
            Else
                changes_happiness_text = "Worker happiness decreased with " & change_happiness_worker.ToString & " due to your lowering of workers salary."
            End If

            'workerHappiness
            game.Data.StringListObj(stringlist_card_evt_view).SetData2(0, strInstanceID, 1, "workerHapiness", EnumStringlistCardEvtView.indexes2, worker_happiness, False)

        End If

        Dim zone_slotid As Integer = 0

        ' Zone settings are saved only for a nonzero character id. Each slider or flag maps to one
        ' installation column, and the day column records the current round.
        If strCharacterID > 0 Then

            'zone data
            game.Data.StringListObj(stringlist_setupdata_instl).SetData(0, strInstanceID, EnumStringlistSetupData.day, game.Data.Round, True)
            ' Saving the new salary here makes it the baseline that the next call's change is
            ' measured against.
            game.Data.StringListObj(stringlist_setupdata_instl).SetData(0, strInstanceID, EnumStringlistSetupData.salary, strSlider1, True)
            game.Data.StringListObj(stringlist_setupdata_instl).SetData(0, strInstanceID, EnumStringlistSetupData.HoursWorkedPerWeek, strSlider2, True)
            game.Data.StringListObj(stringlist_setupdata_instl).SetData(0, strInstanceID, EnumStringlistSetupData.HolidayDaysPerMonth, strSlider3, True)
            game.Data.StringListObj(stringlist_setupdata_instl).SetData(0, strInstanceID, EnumStringlistSetupData.recruited, strFlag, True)
            game.Data.StringListObj(stringlist_setupdata_instl).SetData(0, strInstanceID, EnumStringlistSetupData.LegacyRights, strSlider4, True)
            game.Data.StringListObj(stringlist_setupdata_instl).SetData(0, strInstanceID, EnumStringlistSetupData.MilitaryRights, strSlider5, True)
            game.Data.StringListObj(stringlist_setupdata_instl).SetData(0, strInstanceID, EnumStringlistSetupData.PoliticalRights, strSlider6, True)
            game.Data.StringListObj(stringlist_setupdata_instl).SetData(0, strInstanceID, EnumStringlistSetupData.Fired, strFlag2, True)
            game.Data.StringListObj(stringlist_setupdata_instl).SetData(0, strInstanceID, EnumStringlistSetupData.IsImmediate, strFlag4, True)
            ' Both installation-type columns are cleared first. A FLAG5 value of 1 or 2 then marks
            ' exactly one of them, and any other value leaves both at 0.
            game.Data.StringListObj(stringlist_setupdata_instl).SetData(0, strInstanceID, EnumStringlistSetupData.InstType0, 0, True)
            game.Data.StringListObj(stringlist_setupdata_instl).SetData(0, strInstanceID, EnumStringlistSetupData.InstType1, 0, True)
            If strFlag5 = 1 Then game.Data.StringListObj(stringlist_setupdata_instl).SetData(0, strInstanceID, EnumStringlistSetupData.InstType0, 1, True)
            If strFlag5 = 2 Then game.Data.StringListObj(stringlist_setupdata_instl).SetData(0, strInstanceID, EnumStringlistSetupData.InstType1, 1, True)

            'publicBudget
            game.Data.StringListObj(stringlist_card_evt_view).SetData2(0, strInstanceID, 1, "publicBudget", EnumStringlistCardEvtView.indexes2, strSlider7, False)

            'occupationMode
            game.Data.StringListObj(stringlist_card_evt_view).SetData2(0, strInstanceID, 1, "occupationMode", EnumStringlistCardEvtView.indexes2, strFlag3, False)

        End If

        Dim strChSex As String = game.Data.StringListObj(stringlist_card_character).GetData(0, strCharacterID, EnumStringlistCardCharacter.gender)
        Dim strChName As String = game.Data.StringListObj(stringlist_card_character).GetData(0, strCharacterID, EnumStringlistCardCharacter.firstname)
        Dim strChSurname As String = game.Data.StringListObj(stringlist_card_character).GetData(0, strCharacterID, EnumStringlistCardCharacter.lastname)
        Dim strChJ As String = Helper_GetCharacterJobTitle(strCharacterID, False, False)
        Dim strFullName As String = strChName & " " & strChSurname

        'remove from president news
        Dim tId As Integer = game.Data.StringListObj(stringlist_present_demand).FindRow2(EnumStringlistPresent.storyid, storyId, EnumStringlistPresent.instancecharacterid, strInstanceID)
        ' The pending request is found by story id together with the instance id in the instance
        ' character column, then removed so it is no longer presented.
        game.Data.StringListObj(stringlist_present_demand).RemoveRow(tId)


        Dim txt As String = "Understood, sir. Your wishes have been executed. "


        ' The happiness line is appended only when the salary changed, because otherwise that text
        ' stays empty.
        If changes_happiness_text.Length > 1 Then txt = txt & vbNewLine & changes_happiness_text

        ' Plays the acknowledgement sound, then sets up the vidcom for the same character, shows
        ' the reply and passes Nothing for the buttons.
        Helper_PlayWav_Acknowledged(strCharacterID, False)

        'close vidcom
        Helper_Vidcom_Setup(strCharacterID, False)
        Helper_Vidcom_Text(txt, False)
        helper_vidcom_buttons(Nothing, False)


    End Sub

    ''' <summary>
    ''' Runs when the zone inventory dialog is answered. It rebuilds every order row for the
    ''' instance in the zone inventory files list from the PICKUP and SEND answers for each item id.
    ''' Old rows for the instance are dropped first, so new answers replace earlier orders rather
    ''' than adding to them.
    ''' </summary>
    Public Sub ExecHardcodedDecision_ZoneInv(ByVal storyId As Integer)

        Dim stringlist_io = CheckStringlistID("SE_IO", EnumStringlistInput.UserInputs, 0, 0)
        Dim tRegimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim stringlist_card_insttype As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.card_insttype, 0, 0))
        Dim stringlist_card_character = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.card_character, 0, 0))
        Dim stringlist_card_evt = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.card_evt, 0, 0))
        stringlist_card_insttype = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.card_insttype, 0, 0))
        stringlist_card_character = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.card_character, 0, 0))

        Dim stringlist_storydata_dialogdata = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_dialogreply, 0, 0))
        Dim stringlist_setupdata_instl = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_installation, 0, 0))
        Dim stringlist_data_president = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_president, 0, 0))
        Dim stringlist_data_news = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_news, 0, 0))
        Dim stringlist_temp_integers = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.temp_integers, 0, 0))
        Dim stringlist_data_regime = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_regime, 0, 0))
        Dim stringlist_present_demand = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", EnumStringlistPresent.demand, 0, 0))
        Dim stringlist_data_faction_attitude_sums = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", EnumStringlistData.data_faction_attitude_sums, 0, 0))
        Dim stringlist_card_evt_view = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.card_evt_view, 0, 0))


        Dim strCharacterID As Integer = Val(CheckUDSKey("CHARID", "", 0, 0))
        Dim strInstanceID As Integer = Val(CheckUDSKey("INSTANCE1ID", "", 0, 0))

        Dim tId As Integer

        Dim stringlist_data_zoneinventory_files = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_zoneinventory_files, 0, 0))


        ' Holds one entry per item id the dialog offers: 0 to 15, without 6 and 11. Data1 and
        ' Data2 take amount and capacity from existing rows, Data3 marks pickup and Data4 marks
        ' send. The entry with id 0 holds the travel option read further down.
        Dim type_tc As New SimpleList

        type_tc.Add(0, 1, 0, 0, 0, 0, 0, True, False)
        type_tc.Add(1, 1, 0, 0, 0, 0, 0, True, False)
        type_tc.Add(2, 1, 0, 0, 0, 0, 0, True, False)
        type_tc.Add(3, 1, 0, 0, 0, 0, 0, True, False)
        type_tc.Add(4, 1, 0, 0, 0, 0, 0, True, False)
        type_tc.Add(5, 1, 0, 0, 0, 0, 0, True, False)
        type_tc.Add(7, 1, 0, 0, 0, 0, 0, True, False)
        type_tc.Add(8, 1, 0, 0, 0, 0, 0, True, False)
        type_tc.Add(9, 1, 0, 0, 0, 0, 0, True, False)
        type_tc.Add(10, 1, 0, 0, 0, 0, 0, True, False)
        type_tc.Add(12, 1, 0, 0, 0, 0, 0, True, False)
        type_tc.Add(13, 1, 0, 0, 0, 0, 0, True, False)
        type_tc.Add(14, 1, 0, 0, 0, 0, 0, True, False)
        type_tc.Add(15, 1, 0, 0, 0, 0, 0, True, False)

        Dim strInputInstanceId As Integer = strInstanceID  'instanceid

        ' Copies the amount and capacity of this instance's existing rows into the matching item
        ' entry. Column 0 of each row holds the instance id.
        For i = 0 To game.Data.StringListObj(stringlist_data_zoneinventory_files).Length
            If CInt(Val(game.Data.StringListObj(stringlist_data_zoneinventory_files).Data(i, 0))) = strInputInstanceId Then

                'STORE DATA INHERITED FROM STRINGLIST
                Dim dataItem As Integer = Val(game.Data.StringListObj(stringlist_data_zoneinventory_files).Data(i, EnumStringlistZoneInventoryFiles.dataitemid))
                Dim dataAmount As Integer = Val(game.Data.StringListObj(stringlist_data_zoneinventory_files).Data(i, EnumStringlistZoneInventoryFiles.amount))
                Dim dataCapacity As Integer = Val(game.Data.StringListObj(stringlist_data_zoneinventory_files).Data(i, EnumStringlistZoneInventoryFiles.capacity))
                type_tc.AddData(dataItem, 1, dataAmount)
                type_tc.AddData(dataItem, 2, dataCapacity)

            End If
        Next

        'STATIC
        For i = 0 To type_tc.Counter
            'user input, pick up
            Dim dataPickupOrSend As Integer = Val(CheckUDSKey("PICKUP" & type_tc.Id(i).ToString, "", 0, 0))
            ' Keys are built from the item id, for example PICKUP3 and SEND3. Any positive answer
            ' sets that entry's flag to 1.
            Dim dataPickupOrSend2 As Integer = Val(CheckUDSKey("SEND" & type_tc.Id(i).ToString, "", 0, 0))
            If dataPickupOrSend > 0 Then type_tc.AddData(type_tc.Id(i), 3, 1)
            If dataPickupOrSend2 > 0 Then type_tc.AddData(type_tc.Id(i), 4, 1)
        Next

        'update inventory data in stringlist 
        For i = game.Data.StringListObj(stringlist_data_zoneinventory_files).Length To 0 Step -1
            ' Walks backwards so that removing a row does not shift rows not yet checked.
            ' Afterwards no row for this instance remains in the list.
            If CInt(Val(game.Data.StringListObj(stringlist_data_zoneinventory_files).Data(i, 0))) = strInputInstanceId Then
                game.Data.StringListObj(stringlist_data_zoneinventory_files).RemoveRow(i)
            End If
        Next

        'get travel option
        Dim travel_option_pickup = type_tc.FindData(0, 3)
        ' The id 0 entry's pickup and send flags form the travel option for the whole instance.
        Dim travel_option_send = type_tc.FindData(0, 4)

        'add row if either one is set
        If travel_option_pickup > 0 Or travel_option_send > 0 Then
            ' The travel row uses item id 0 and carries only the instance, item id, pickup flag
            ' and send flag. All remaining columns are left empty.
            game.Data.StringListObj(stringlist_data_zoneinventory_files).AddRowWithData(strInputInstanceId.ToString, 0.ToString, travel_option_pickup.ToString, travel_option_send.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        End If

        'add sub rows
        For i = 1 To type_tc.Counter
            ' The loop starts at index 1, skipping the first entry added (id 0), whose row was
            ' written above. A set travel pickup or send clears that same flag on every item.
            ' Items left with neither flag get no row.
            Dim dataPickupOrSend As Integer = type_tc.Data3(i)
            Dim dataPickupOrSend2 As Integer = type_tc.Data4(i)
            If travel_option_pickup = 1 Then dataPickupOrSend = 0
            If travel_option_send = 1 Then dataPickupOrSend2 = 0
            If dataPickupOrSend > 0 Or dataPickupOrSend2 > 0 Then
                game.Data.StringListObj(stringlist_data_zoneinventory_files).AddRowWithData(strInputInstanceId.ToString, type_tc.Id(i).ToString, dataPickupOrSend.ToString, dataPickupOrSend2.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If
        Next


        Dim strChName As String
        Dim strChSurname As String
        Dim strChSex As String
        Dim strChJ As String
        Dim strFullName As String

        Dim ChangesTemp As New SimpleList
        Dim ChangesHappiness As Boolean = False


        strChSex = game.Data.StringListObj(stringlist_card_character).GetData(0, strCharacterID, EnumStringlistCardCharacter.gender)
        strChName = game.Data.StringListObj(stringlist_card_character).GetData(0, strCharacterID, EnumStringlistCardCharacter.firstname)
        strChSurname = game.Data.StringListObj(stringlist_card_character).GetData(0, strCharacterID, EnumStringlistCardCharacter.lastname)
        strChJ = Helper_GetCharacterJobTitle(strCharacterID, False, False)
        strFullName = strChName & " " & strChSurname


        'remove from president news
        tId = game.Data.StringListObj(stringlist_present_demand).FindRow2(EnumStringlistPresent.storyid, storyId, EnumStringlistPresent.instancecharacterid, strInstanceID)
        ' Removes the pending request matched by story id and instance id, as in the zone orders
        ' reply.
        game.Data.StringListObj(stringlist_present_demand).RemoveRow(tId)



        'tel to pres, reply message setup
        Dim txt As String = "Understood, sir. Your wishes have been executed. We'll micromanage our inventories according to your instructions! "

        ' The reply is a fixed text. No inventory figures are reported back.
        Helper_PlayWav_Acknowledged(strCharacterID, False)

        'close vidcom
        Helper_Vidcom_Setup(strCharacterID, False)
        Helper_Vidcom_Text(txt, False)
        helper_vidcom_buttons(Nothing, False)

    End Sub

    'for demands triggered through cards such as traditional company hiring demands
    Public Sub ExecHardcodedDecision_Demand_Make(ByVal storyId As Integer, Optional ByVal isHidden As Boolean = False)

        ' The storyId argument is overwritten by the STORYID answer below, so the passed value
        ' plays no part in the lookups. With isHidden set, the decision is taken without the
        ' player. The speaker becomes the regime's supreme government character, and the outcome
        ' goes into a detailed report instead of the vidcom.
        Dim stringlist_io = CheckStringlistID("SE_IO", EnumStringlistInput.UserInputs, 0, 0)
        Dim tRegimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim stringlist_card_insttype As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.card_insttype, 0, 0))
        Dim stringlist_card_character = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.card_character, 0, 0))
        Dim stringlist_card_evt = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.card_evt, 0, 0))
        stringlist_card_insttype = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.card_insttype, 0, 0))
        stringlist_card_character = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.card_character, 0, 0))

        Dim stringlist_storydata_dialogdata = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_dialogreply, 0, 0))
        Dim stringlist_setupdata_instl = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_installation, 0, 0))
        Dim stringlist_data_president = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_president, 0, 0))
        Dim stringlist_data_news = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_news, 0, 0))
        Dim stringlist_temp_integers = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.temp_integers, 0, 0))
        Dim stringlist_data_regime = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_regime, 0, 0))
        Dim stringlist_present_demand = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", EnumStringlistPresent.demand, 0, 0))
        Dim stringlist_data_faction_attitude_sums = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", EnumStringlistData.data_faction_attitude_sums, 0, 0))
        Dim stringlist_card_evt_view = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.card_evt_view, 0, 0))
        Dim stringlist_data_happiness = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_happiness, 0, 0))
        Dim stringlist_data_happiness_log = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_happiness_log, 0, 0))
        Dim stringlist_data_factions = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_factions, 0, 0))
        Dim stringlist_data_demands = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_demands, 0, 0))
        Dim stringlist_data_storyline = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_storyline, 0, 0))
        Dim stringlist_data_profiles = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_profiles, 0, 0))
        Dim stringlist_data_faction_members = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_faction_members, 0, 0))
        stringlist_data_faction_attitude_sums = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", EnumStringlistData.data_faction_attitude_sums, 0, 0))

        Dim strCharacterID As Integer = Val(CheckUDSKey("CHARID", "", 0, 0))
        storyId = Val(CheckUDSKey("STORYID", "", 0, 0))
        Dim strInstanceID As Integer = Val(CheckUDSKey("INSTANCE1ID", "", 0, 0))
        ' An ACCEPT value equal to EnumDemandId.no takes the refusal branch. Any other value takes
        ' the acceptance branch.
        Dim selDemand As Integer = Val(CheckUDSKey("ACCEPT", "", 0, 0))  'yes 1, no 0
        Dim strDemandId As Integer = Val(CheckUDSKey("DEMANDID", "", 0, 0))

        Dim ChangesTemp As New SimpleList
        Dim ChangesHappiness As Boolean = False

        If isHidden Then
            ' In hidden mode the speaker is replaced by the character Helper_GetCharacterId
            ' returns for the current regime's supreme government reputation.
            strCharacterID = Helper_GetCharacterId(tRegimeId, EnumFactionReputation2.government_supreme, 0, 0, -1)
        End If

        Dim strChSex As String = game.Data.StringListObj(stringlist_card_character).GetData(0, strCharacterID, EnumStringlistCardCharacter.gender)
        Dim strChName As String = game.Data.StringListObj(stringlist_card_character).GetData(0, strCharacterID, EnumStringlistCardCharacter.firstname)
        Dim strChSurname As String = game.Data.StringListObj(stringlist_card_character).GetData(0, strCharacterID, EnumStringlistCardCharacter.lastname)
        Dim strChJ As String = Helper_GetCharacterJobTitle(strCharacterID, False, False)
        Dim strFullName As String = strChName & " " & strChSurname


        'tel to pres, reply message setup
        Dim txt As String = ""
        Dim associated_character_name As String

        ' Both branches read the storyline row keyed by DEMANDID. From it they get the faction
        ' instance and the happiness row of the group behind the demand.
        If selDemand = EnumDemandId.no Then 'no
            If Not isHidden = True Then
                ' Hidden mode skips this opening sentence, so its text begins with a line break.
                txt = "Your refusal brings us much dissappointment."
            End If

            'negative: the associated faction profile drops and the associated group's happiness drops.

            Dim i_instanceId As Integer = Val(game.Data.StringListObj(stringlist_data_storyline).GetData(EnumStringlistStorylineData.demandId, strDemandId, EnumStringlistStorylineData.instanceid))
            Dim associated_character_instaceId As Integer = Val(game.Data.StringListObj(stringlist_data_storyline).GetData(EnumStringlistStorylineData.demandId, strDemandId, EnumStringlistStorylineData.instancecharacterid))
            Dim i_characterId As Integer = Val(game.Data.StringListObj(stringlist_data_storyline).GetData(EnumStringlistStorylineData.demandId, strDemandId, EnumStringlistStorylineData.characterid))
            Dim i_associated_faction_name = game.Data.StringListObj(stringlist_data_factions).GetData(0, i_instanceId, EnumStringlistFactionData.name)
            ' Refusal cuts the regime's attitude sum for the faction's name to 90 percent, rounded
            ' to an Integer on assignment. Example: 57 becomes 51.3, stored as 51 and reported as
            ' -6.
            Dim i_sum As Integer = Val(game.Data.StringListObj(stringlist_data_faction_attitude_sums).GetData2(0, tRegimeId, EnumStringlistDataSums.sum, i_associated_faction_name, EnumStringlistDataSums.indexes2))
            Dim i_sum_update As Integer = Val(i_sum * 0.9)
            Dim i_sum_diff = i_sum - i_sum_update
            game.Data.StringListObj(stringlist_data_faction_attitude_sums).SetData2(0, tRegimeId, EnumStringlistDataSums.sum, i_associated_faction_name, EnumStringlistDataSums.indexes2, i_sum_update, True)
            txt = txt & vbNewLine & "Your profile '" & i_associated_faction_name & "' decreased with -" & i_sum_diff.ToString & " points."

            'worker happiness
            Dim i_sum_association As Integer = Val(game.Data.StringListObj(stringlist_data_happiness).GetData(0, associated_character_instaceId, EnumStringlistHappinessData.value))
            associated_character_name = game.Data.StringListObj(stringlist_data_happiness).GetData(0, associated_character_instaceId, EnumStringlistHappinessData.name)
            ' The group's happiness drops to 85 percent. Example: 60 becomes 51, reported as -9.
            Dim i_sum_association_update As Integer = Val(i_sum_association * 0.85)
            Dim i_sum_association_diff = i_sum_association - i_sum_association_update
            txt = txt & vbNewLine & "Happiness of " & associated_character_name & " decreased with -" & i_sum_association_diff.ToString & " points."
            ' The lowered happiness is saved before the storyline row gets reply code 3 for a
            ' refusal. Acceptance writes code 0 instead.
            game.Data.StringListObj(stringlist_data_happiness).SetData(0, associated_character_instaceId, EnumStringlistHappinessData.value, i_sum_association_update, False)

            'card reply
            game.Data.StringListObj(stringlist_data_storyline).SetData(EnumStringlistStorylineData.demandId, strDemandId, EnumStringlistStorylineData.demand_reply, 3, False)

        Else  'yes
            Dim i_instanceId As Integer = Val(game.Data.StringListObj(stringlist_data_storyline).GetData(EnumStringlistStorylineData.demandId, strDemandId, EnumStringlistStorylineData.instanceid))
            Dim associated_character_instaceId As Integer = Val(game.Data.StringListObj(stringlist_data_storyline).GetData(EnumStringlistStorylineData.demandId, strDemandId, EnumStringlistStorylineData.instancecharacterid))
            Dim i_characterId As Integer = Val(game.Data.StringListObj(stringlist_data_storyline).GetData(EnumStringlistStorylineData.demandId, strDemandId, EnumStringlistStorylineData.characterid))
            Dim i_associated_faction_name = game.Data.StringListObj(stringlist_data_factions).GetData(0, i_instanceId, EnumStringlistFactionData.name)
            Dim associated_character_sum As Integer = Val(game.Data.StringListObj(stringlist_data_happiness).GetData(0, associated_character_instaceId, EnumStringlistHappinessData.value))
            associated_character_name = game.Data.StringListObj(stringlist_data_happiness).GetData(0, associated_character_instaceId, EnumStringlistHappinessData.name)

            'worker happiness increases
            '...percentage up to 10
            Dim g_percentage As Integer = 10
            ' The acceptance gain is 10 percent scaled by the regime's attitude sum under the
            ' "word" index, read as a percentage and rounded on assignment. Example: a sum of 80
            ' gives 10 * 80 / 100 = 8, and a sum of 45 gives 4.5, stored as 4 because of banker's
            ' rounding.
            Dim g_characterderived_percentage = CInt(Val(game.Data.StringListObj(stringlist_data_faction_attitude_sums).GetData2(0, tRegimeId, EnumStringlistDataSums.sum, "word", EnumStringlistDataSums.indexes2)))
            g_percentage = g_percentage * g_characterderived_percentage / 100

            ' The increase is whatever GetInversePercentage returns for the current happiness and
            ' that percentage. It is saved, then reported with a plus sign.
            Dim associated_character_sum_update As Integer = associated_character_sum + GetInversePercentage(associated_character_sum, g_percentage, 100)
            Dim associated_character_sum_diff = associated_character_sum_update - associated_character_sum

            game.Data.StringListObj(stringlist_data_happiness).SetData(0, associated_character_instaceId, EnumStringlistHappinessData.value, associated_character_sum_update, False)


            'general
            If Not isHidden = True Then
                ' Visible mode replaces the text with the pleased sentence. Hidden mode leaves it
                ' empty, so the report gets only the happiness line.
                txt = "The " & associated_character_name & " is pleased that you accepted."
            End If
            txt = txt & vbNewLine & "Happiness of " & associated_character_name & " increased with +" & associated_character_sum_diff.ToString & " points."

            'card reply
            game.Data.StringListObj(stringlist_data_storyline).SetData(EnumStringlistStorylineData.demandId, strDemandId, EnumStringlistStorylineData.demand_reply, 0, False)

        End If

        ' STORYID is read again, and the pending demand row is then matched by story id alone. The
        ' row is removed only when FindRow returns an index other than -1.
        storyId = Val(CheckUDSKey("STORYID", "", 0, 0))

        Dim tId As Integer = game.Data.StringListObj(stringlist_present_demand).FindRow(EnumStringlistPresent.storyid, storyId)
        If tId > -1 Then
            game.Data.StringListObj(stringlist_present_demand).RemoveRow(tId)
        End If


        If Not isHidden = True Then

            ' Only the visible path calls IO_AddClear, plays the sound and shows the reply on the
            ' vidcom.
            IO_AddClear()

            Helper_PlayWav_Acknowledged(strCharacterID, False)

            'close vidcom
            Helper_Vidcom_Setup(strCharacterID, False)
            Helper_Vidcom_Text(txt, False)
            helper_vidcom_buttons(Nothing, False)
        End If


        If isHidden = True Then

            ' The report sentence names the group, ends with the denial or acceptance phrase that
            ' matches selDemand, and then appends the result text built above.
            Dim t_des = "In absence of instructions and concerning a demand of " & associated_character_name & " I decided "
            If selDemand = EnumDemandId.no Then t_des = t_des & "to deny them."
            If selDemand = EnumDemandId.yes Then t_des = t_des & "to accept their demand."
            t_des = t_des & txt

            ' Logged as a DecisionMade report under the supreme character chosen earlier.
            Helper_AddDetailedReport(DetailType.DecisionMade, strCharacterID, t_des, -1)
        End If


    End Sub


End Class
