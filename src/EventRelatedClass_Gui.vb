' Builds scripted popup panels for the regime whose turn it is, and handles the answer to one of
' them. The panels recruit workers or colonists from a zone's pop, produce ammunition and machines
' from a unit's stock, and send colonists or disband recruits held by a zone's SHQ. Each popup
' clears the IO panel and stores its context (a zone or unit index, and for colonists the selected
' hex) in the event-presenter string list or a hidden field. It then lays out text, sliders and
' buttons top to bottom using a running y position. Every button writes 0, 1 or 2 to a choice key
' and fires an event looked up in the SE_Present library. The recruit handler must run after its
' popup, because it reads back the ZONE value the popup stored; it counts people in hundreds, so a
' slider value of 3 stands for 300.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Shows the recruitment popup for the zone at the hex held in TempVar(2) and TempVar(3). Both
    ''' sliders take the same cap from the zone's pop value. Nothing changes until
    ''' Hardcoded_Gui_Recruit_Workers_Commence handles the button event.
    ''' </summary>
    Public Sub Hardcoded_Gui_Recruit_Workers_Popup(ByVal feedback As Integer)

        'Custom GUi popup
        Dim stringlist_data As String = "SE_Data"
        Dim id_display As String
        Dim stringlist_io As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim id_eventpresenter As Integer = CheckStringlistID("SE_Present", 165, 0, 0)

        Dim stringlist_overallpopulationdemographics As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 123, 0, 0))
        Dim stringlist_traditions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 160, 0, 0))

        Dim stringlist_zoneinformation As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 148, 0, 0))
        Dim stringlist_zoneland As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 144, 0, 0))
        Dim stringlist_zonepopulationunits As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 149, 0, 0))
        Dim stringlist_zoneplacement As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 166, 0, 0))

        'Get Current Zone (only one that can be altered)
        Dim i_zone As Integer
        ' CheckLibVarHex maps the hex to a row of the SE_Data Zones library variable. That row
        ' number is the zone index used as the row for the GetData2 reads below.
        i_zone = CInt(CheckLibVarHex(game.Data.TempVar(2), game.Data.TempVar(3), stringlist_data, "Zones"))

        Dim temp_x, temp_y As Integer
        temp_x = game.Data.TempVar(2)
        temp_y = game.Data.TempVar(3)

        Dim i_regimefaction As Integer
        i_regimefaction = game.Data.RegimeObj(game.Data.Turn).id

        Dim stringlist_government_units As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 196, 0, 0))
        Dim stringlist_government_characters As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 204, 0, 0))
        Dim stringlist_government_slots As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 210, 0, 0))

        'Get Ruler Id
        Dim i_character As Integer
        i_character = Helper_GetCharacterId(i_regimefaction, 10, 0, 0, -1)

        'Next we clear popup
        ExecKey(id_eventpresenter, "ZONE", i_zone.ToString, "", "")
        ' The zone was stored just above under the ZONE key of the event-presenter list. The
        ' commence method reads it from there, so it must be written before any button can fire.
        ' Only then is the previous panel content cleared.
        IO_AddClear()

        Dim i_slider_1, i_slider_2, i_width, i_currposx, i_currposy, i_event As Integer
        ' Layout starts at x 50, y 50. Each element below advances i_currposy by a fixed step, so
        ' moving one element means adjusting the steps after it.
        i_currposx = 50
        i_currposy = 50
        i_width = 1000
        id_display = "Recruitment"
        ' The header is drawn 40 px above the running y, and y then jumps 80 px to start the body
        ' text.
        IO_AddText(id_display, i_currposx, i_currposy - 40, i_width, IO_ColNr.Black, IO_FontNr.Header, False, False, False, False)
        i_currposy += 80
        IO_AddSpacer()

        ' Reads the zone's pop value from column 1 of list 160 through its pop sub-key. Val turns
        ' text that is not a number into 0, which gives a cap of 0 below.
        i_slider_1 = CInt(Val(game.Data.StringListObj(stringlist_traditions).GetData2(0, i_zone, 1, "pop", 2)))
        ' The cap is about a tenth of pop plus one, but never above pop. CInt rounds halves to
        ' even. With pop 25: 25/10 = 2.5 becomes 2, plus 1 gives 3. With pop 5: 0.5 becomes 0,
        ' plus 1 gives 1. With pop 0: min(0, 1) = 0, so the slider offers nothing.
        i_slider_2 = Math.Min(i_slider_1, CInt((i_slider_1 / 10)) + 1)
        ' Slider values count hundreds, and appending "00" turns a cap of 3 into the text 300.
        id_display = "You can recruit upto " & i_slider_2.ToString & "00 workers. "
        IO_AddText(id_display, i_currposx, i_currposy, i_width, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        i_currposy += 25
        IO_AddSpacer()
        ' The value is stored under SLIDER1, which the commence method reads as the worker count
        ' in hundreds.
        IO_AddSlider("Recruit <value>00 workers", "SLIDER1", 0, 0, i_slider_2, i_currposx, i_currposy, 500, IO_ColNr.Black, IO_FontNr.Regular, 0)
        i_currposy += 45
        IO_AddSpacer()
        ' All three buttons resolve the same event (library entry 205). The handler tells them
        ' apart only by the CHOICE value each one writes: 1 here, 2 for colonists and 0 for
        ' cancel.
        i_event = CheckGetEventByLib("SE_Present", 205, 0, 0)
        IO_AddButton("Recruit", i_currposx, i_currposy, 140, "CHOICE", 1, 0, "Recruit specified number of workers", i_event, 0)
        i_currposy += 40

        IO_AddSpacer()
        ' The colonist cap is recomputed from the same pop value, so both sliders share one
        ' maximum. The handler acts only on the slider that matches CHOICE, so the other slider's
        ' value is ignored.
        i_slider_1 = CInt(Val(game.Data.StringListObj(stringlist_traditions).GetData2(0, i_zone, 1, "pop", 2)))
        i_slider_2 = Math.Min(i_slider_1, CInt((i_slider_1 / 10)) + 1)
        id_display = "Or you can recruit upto " & i_slider_2.ToString & "00 colonists. "
        IO_AddText(id_display, i_currposx, i_currposy, i_width, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        i_currposy += 25
        IO_AddSpacer()
        ' Stored as SLIDER2 and read back by the commence method as the colonist count in
        ' hundreds.
        IO_AddSlider("Recruit <value>00 colonists", "SLIDER2", 0, 0, i_slider_2, i_currposx, i_currposy, 500, IO_ColNr.Black, IO_FontNr.Regular, 0)
        i_currposy += 45
        IO_AddSpacer()
        i_event = CheckGetEventByLib("SE_Present", 205, 0, 0)
        IO_AddButton("Recruit", i_currposx, i_currposy, 140, "CHOICE", 2, 0, "Recruit specified number of colonists", i_event, 0)
        i_currposy += 40

        'Add cancel option
        IO_AddSpacer()
        i_currposy += 20
        id_display = "Or cancel any recruitment effort..."
        IO_AddText(id_display, i_currposx, i_currposy, i_width, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        i_currposy += 25
        IO_AddSpacer()
        i_event = CheckGetEventByLib("SE_Present", 205, 0, 0)
        ' CHOICE 0 makes the commence method skip the portrait panel and both data updates.
        IO_AddButton("Cancel", i_currposx, i_currposy, 140, "CHOICE", 0, 0, "Abort recruitment", i_event, 0)

    End Sub

    ''' <summary>
    ''' Handles the recruit popup's button event. It reads CHOICE, SLIDER1 and SLIDER2 from the UDS
    ''' input and the zone index from the ZONE key the popup stored. It then either moves people
    ''' from pop to worker, or turns pop into colonist items at the zone's location, and replaces
    ''' the panel with a result text.
    ''' </summary>
    Public Sub Hardcoded_Gui_Recruit_Workers_Commence(ByVal feedback As Integer)


        'custom feedback to gui recruit workers popup
        Dim i_character As Integer
        Dim id_display, id_effectdescription As String
        Dim stringlist_data As String = "SE_Data"
        Dim i_location, i_locationx, i_locationy, i_regimefaction As Integer
        Dim stringlist_io As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim id_eventpresenter As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim stringlist_custom As Integer = game.HandyFunctionsObj.GetStringListByID(id_eventpresenter)
        Dim i_todo, i_workersrecruited, i_popultionrecruited As Integer
        Dim stringlist_data_orderproductiontotal As String

        Dim stringlist_data_physicalstrength As Integer
        Dim stringlist_data_overallpopulationdemographics As Integer
        Dim stringlist_data_zoneinformation As Integer
        Dim stringlist_data_zoneland As Integer
        Dim stringlist_data_zonepopulationunits As Integer
        Dim stringlist_data_zoneplacement As Integer

        Dim stringlist_data_regimeunits, stringlist_data_characterinformation, stringlist_data_governmentcharacters As Integer

        'Basic configs
        stringlist_data_overallpopulationdemographics = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 123, 0, 0))
        stringlist_data_zoneinformation = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 160, 0, 0))
        stringlist_data_zoneland = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 148, 0, 0))
        stringlist_data_zonepopulationunits = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 144, 0, 0))
        stringlist_data_physicalstrength = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 149, 0, 0))
        stringlist_data_zoneplacement = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 166, 0, 0))


        i_regimefaction = game.Data.RegimeObj(game.Data.Turn).id

        stringlist_data_regimeunits = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 196, 0, 0))
        stringlist_data_characterinformation = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 204, 0, 0))
        stringlist_data_governmentcharacters = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 210, 0, 0))

        'Get custom variables
        i_todo = CInt(Val(CheckUDSKey("CHOICE", "", 0, 0)))
        i_workersrecruited = CInt(Val(CheckUDSKey("SLIDER1", "", 0, 0)))
        i_popultionrecruited = CInt(Val(CheckUDSKey("SLIDER2", "", 0, 0)))


        'Get Current Zone information
        Dim i_zone As Integer = CInt(Val(game.Data.StringListObj(stringlist_custom).GetData(0, "ZONE", 1)))

        'Get Infantry Hq
        Dim i_infantryhq As Integer = i_zone

        ' Column 7 of the zone's demographics row is kept as text and shown later, prefixed with
        ' "@", under the character's title.
        stringlist_data_orderproductiontotal = game.Data.StringListObj(stringlist_data_overallpopulationdemographics).GetData(0, i_infantryhq, 7)

        ' Looks up the character for this regime and zone (arguments 10 and the zone index). The
        ' returned id is used directly as the row into list 196 for the name parts.
        i_character = Helper_GetCharacterId(i_regimefaction, 10, i_infantryhq, 0, -1)

        Dim i_slot As Integer
        i_slot = i_character

        Dim id_name, id_title, id_firstname, id_shortname As String

        id_firstname = game.Data.StringListObj(stringlist_data_regimeunits).GetData(0, i_slot, 2)
        id_shortname = game.Data.StringListObj(stringlist_data_regimeunits).GetData(0, i_slot, 3)
        id_name = game.Data.StringListObj(stringlist_data_regimeunits).GetData(0, i_slot, 4)
        id_title = Helper_GetCharacterJobTitle(i_slot, False, False)

        ' The displayed name joins column 3 and column 4 of that row with a space. Column 2 is
        ' read but not shown.
        id_effectdescription = id_shortname & " " & id_name

        ' Column 6 of the demographics row holds a location ID, not an index. GetLocationByID
        ' converts it and returns -1 when no location matches, in which case the coordinates stay
        ' 0.
        i_location = CInt(Val(game.Data.StringListObj(stringlist_data_overallpopulationdemographics).GetData(0, i_infantryhq, 6)))
        i_location = game.HandyFunctionsObj.GetLocationByID(i_location)
        If i_location > -1 Then
            i_locationx = game.Data.LocObj(i_location).X
            i_locationy = game.Data.LocObj(i_location).Y
        End If


        ' Clears the popup before drawing, so the result text replaces the sliders rather than
        ' adding below them.
        IO_AddClear()

        Dim i_basex, i_basey, i_type, i_carryover As Integer
        i_basex = 50
        i_basey = 50
        i_type = 1000


        ' Any choice other than cancel draws a header panel: a background picture from y 50 to
        ' 250, the character's portrait, name, job title and the column-7 text. The result line is
        ' then placed at y 260, just below the picture. On cancel, the base position stays at
        ' 50,50.
        If i_todo > 0 Then

            'Add Display
            id_display = "shadow/random/bg_secretary.png"
            IO_AddTemporaryPic(50, 50, 800, 200, id_display, Drawing.Color.White, 0)
            Helper_AddPortraitUdsCode(i_slot, 125, 75, 100, 140, i_regimefaction, 0, "", -1, -1, False, "", "", 0, 0)
            id_display = id_effectdescription
            IO_AddText(id_display, 250, 80, 800, IO_ColNr.White, IO_FontNr.RegularBigger, False, False, False, False)
            id_display = id_title
            IO_AddText(id_display, 250, 110, 800, IO_ColNr.White, IO_FontNr.Regular, False, False, False, False)
            id_display = "@" & stringlist_data_orderproductiontotal
            IO_AddText(id_display, 250, 135, 800, IO_ColNr.White, IO_FontNr.Regular, False, False, False, False)

            i_basex = 50
            i_basey = 260

        End If

        ' Acts only when the matching slider is above 0. Pressing Recruit with the slider at 0
        ' draws the panel but changes no data.
        If i_todo = 1 And i_workersrecruited > 0 Then

            'We recruited workers
            id_display = "You recruted " & i_workersrecruited.ToString & "00  recruits. They have assembled at " & game.Data.LocObj(i_location).Name & "."
            IO_AddText(id_display, i_basex, i_basey, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            'Update workers/population
            i_carryover = CInt(Val(game.Data.StringListObj(stringlist_data_zoneinformation).GetData2(0, i_infantryhq, 1, "pop", 2)))
            i_carryover = i_carryover - i_workersrecruited
            game.Data.StringListObj(stringlist_data_zoneinformation).SetData2(0, i_infantryhq, 1, "pop", 2, i_carryover, False)
            i_carryover = CInt(Val(game.Data.StringListObj(stringlist_data_zoneinformation).GetData2(0, i_infantryhq, 1, "worker", 2)))
            i_carryover = i_carryover + i_workersrecruited
            game.Data.StringListObj(stringlist_data_zoneinformation).SetData2(0, i_infantryhq, 1, "worker", 2, i_carryover, True)

        ElseIf i_todo = 2 And i_popultionrecruited > 0 Then

            'We recruited population
            id_display = "You recruted " & i_popultionrecruited.ToString & "00  colonists. They have assembled at " & game.Data.LocObj(i_location).Name & "."
            IO_AddText(id_display, i_basex, i_basey, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            'Update popultioin
            i_carryover = CInt(Val(game.Data.StringListObj(stringlist_data_zoneinformation).GetData2(0, i_infantryhq, 1, "pop", 2)))
            i_carryover = i_carryover - i_popultionrecruited
            game.Data.StringListObj(stringlist_data_zoneinformation).SetData2(0, i_infantryhq, 1, "pop", 2, i_carryover, False)

            ' The removed pop becomes item type 12 at the zone's location, in the same hundreds.
            ' The colonist popup below reads type 12 from an SHQ unit's items and shows each unit
            ' as 100 colonists.
            game.Data.LocObj(i_location).items.list.AddWeight(12, i_popultionrecruited, 0, 0, 0, 0, 0, True, False, False)

        End If


        'Reset
        game.EditObj.UDSinputCounter = -1

    End Sub


    ''' <summary>
    ''' Shows a production popup for the unit whose index is in the ZONE UDS key. Ammunition uses
    ''' Metal and Industrial Points, and machines also need Rare Metals. Despite the key's name, the
    ''' value indexes UnitObj throughout this method.
    ''' </summary>
    Public Sub Hardcoded_Gui_Ammo_Popup(ByVal feedback As Integer)

        'Custom GUi popup
        Dim stringlist_data As String = "SE_Data"
        Dim id_price_col, id_availablegoods As String
        Dim id_eventpresenter, i_slot, i_totalposition, stringlist_io As Integer
        Dim stringlist_trade As String = "SE_Trade"
        stringlist_io = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim stringlist_data_overallpopulationdemographics As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 123, 0, 0))
        Dim stringlist_data_zoneinformation As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 160, 0, 0))
        Dim stringlist_data_governmentcharacters As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 210, 0, 0))
        Dim stringlist_data_zoneland As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 148, 0, 0))
        Dim stringlist_data_zonepopulationunits As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 144, 0, 0))
        Dim stringlist_data_physicalstrength As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 149, 0, 0))
        Dim stringlist_data_zoneplacement As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 166, 0, 0))
        Dim stringlist_data_tradevalues As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_trade, 251, 0, 0))
        Dim i_regimefaction As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim stringlist_data_regimeunits As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 196, 0, 0))
        Dim stringlist_data_characterinformation As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 204, 0, 0))
        stringlist_data_governmentcharacters = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 210, 0, 0))

        id_eventpresenter = CheckStringlistID("SE_Present", 165, 0, 0)
        i_totalposition = CInt(Val(CheckUDSKey("ZONE", "", 0, 0)))
        ' Finds the character tied to this unit. The unit's Historical index selects a
        ' HistoricalUnitObj, whose ID is passed along with 4 to Helper_GetCharacterId.
        i_slot = Helper_GetCharacterId(i_regimefaction, 4, game.Data.HistoricalUnitObj(game.Data.UnitObj(i_totalposition).Historical).ID, 0, -1)
        Dim i_Faction As Integer = game.Data.RegimeObj(game.Data.Turn).id

        ' Stores the unit index under ZONE in the event-presenter list. IO_AddHidden below also
        ' adds it to the popup as a hidden ZONE input.
        ExecKey(id_eventpresenter, "ZONE", i_totalposition.ToString, "", "")

        ' Sets POPUP to 1 before the panel is cleared and rebuilt; the colonist popup does the
        ' same.
        SetUDSKey("POPUP", 1)
        IO_AddClear()
        IO_AddHidden("ZONE", i_totalposition)
        Dim i_slider_1, i_currposx, i_currposy, i_event, i_max As Integer
        i_currposx = 50
        i_currposy = 40
        ' Despite its name, i_slider_1 here is only the 800 px width used for both section
        ' headings.
        i_slider_1 = 800
        id_availablegoods = "Produce Ammunition"
        IO_AddText(id_availablegoods, i_currposx - 5, i_currposy, i_slider_1, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)

        Dim i_itemsize, i_itemsize2 As Integer
        ' FindWeight with item types 2 and 8 gives the amounts the text below names as Metal and
        ' Industrial Points.
        i_itemsize = game.Data.UnitObj(i_totalposition).items.list.FindWeight(2, -1, -1, -1, -1, -1)
        i_itemsize2 = game.Data.UnitObj(i_totalposition).items.list.FindWeight(8, -1, -1, -1, -1, -1)
        ' Each slider step makes 10 ammo from 1 Metal and 1 IP (0.1 each per ammo, as the text
        ' says), so the step cap is the smaller stock. For example, 35 Metal and 20 IP allow 20
        ' steps, which is 200 ammo.
        i_max = Math.Min(i_itemsize2, i_itemsize)
        i_currposy = i_currposy + 35
        id_availablegoods = "You have " & i_itemsize.ToString & " Metal and " & i_itemsize2.ToString & " Industrial Points available." & vbNewLine &
            "1 Ammo costs 0.1 Metal and 0.1 Industrial Points."

        If i_max > 0 Then
            id_availablegoods = id_availablegoods & vbNewLine &
            "Please select amount of Ammo to produce."
        Else
            id_availablegoods = id_availablegoods & vbNewLine &
            "You cannot produce any Ammo."
        End If

        ' IO_AddTextAndReturnHeight returns the drawn height, which pushes y past however many
        ' lines the text wraps to. The text itself sits 6 px below y.
        i_currposy = i_currposy + IO_AddTextAndReturnHeight(id_availablegoods, i_currposx, i_currposy + 6, 800, IO_ColNr.Black, IO_FontNr.Regular)
        i_currposy = i_currposy + 25
        ' With no stock, the slider and button are left out and y skips the 45 px step, but the
        ' 115 px gap before the machine section is still added.
        If i_max > 0 Then


            i_event = CheckGetEventByLib("SE_Present", 543, 0, 0)
            ' The button is drawn 60 px below the slider's y and writes CHOICE 1 for ammunition.
            ' Its event comes from library entry 543, which all three buttons share.
            IO_AddButton("Produce Ammunition", i_currposx, i_currposy + 60, 290, "CHOICE", 1, 0, "Buy " & id_price_col, i_event, 4)
            ' The ammunition step count is stored under SLIDER, and the label appends 0 to the
            ' value to show the ammo produced.
            IO_AddSlider("Produce <value>0 Ammunition for <value> Metal and IP" & id_price_col, "SLIDER", 0, 0, i_max, i_currposx, i_currposy, 630, IO_ColNr.Black, IO_FontNr.Regular, 0)
            i_currposy = i_currposy + 45
        End If

        i_currposy = i_currposy + 115
        id_availablegoods = "Artisinal Production of Machines"
        IO_AddText(id_availablegoods, i_currposx - 5, i_currposy, i_slider_1, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)

        Dim i_itemsize3 As Integer
        i_itemsize3 = game.Data.UnitObj(i_totalposition).items.list.FindWeight(3, -1, -1, -1, -1, -1)
        ' Machines need 20 of each input, so the cap is the smallest of the three stocks divided
        ' by 20 and floored. For example, Metal 35, Rare Metals 50 and IP 20 give a minimum of 20,
        ' and 20/20 = 1 machine; any stock below 20 gives 0.
        i_max = CInt(Math.Floor(Math.Min(i_itemsize3, Math.Min(i_itemsize2, i_itemsize)) / 20))
        i_currposy = i_currposy + 35
        id_availablegoods = "You have " & i_itemsize.ToString & " Metal, " & i_itemsize3.ToString & " Rare Metals and " & i_itemsize2.ToString & " Industrial Points available." & vbNewLine &
            "1 Machine costs 20 Metal, 20 Rare Metals and 20 Industrial Points."

        If i_max > 0 Then
            id_availablegoods = id_availablegoods & vbNewLine &
            "Please select amount of Machines to produce."
        Else
            id_availablegoods = id_availablegoods & vbNewLine &
            "You cannot produce any Machines."
        End If

        i_currposy = i_currposy + IO_AddTextAndReturnHeight(id_availablegoods, i_currposx, i_currposy + 6, 800, IO_ColNr.Black, IO_FontNr.Regular)
        i_currposy = i_currposy + 25
        If i_max > 0 Then


            i_event = CheckGetEventByLib("SE_Present", 543, 0, 0)
            IO_AddButton("Produce Machines", i_currposx, i_currposy + 60, 290, "CHOICE", 2, 0, "Buy " & id_price_col, i_event, 4)
            ' SLIDER2 holds the machine count. Unlike ammo, one step is one machine, and the
            ' label's bracketed expression carries the 20-per-machine cost.
            IO_AddSlider("Produce <value> Machines for [[<value>*20]] Metal, Rare Metal and IP" & id_price_col, "SLIDER2", 0, 0, i_max, i_currposx, i_currposy, 630, IO_ColNr.Black, IO_FontNr.Regular, 0)
            i_currposy = i_currposy + 45
        End If

        i_currposy = i_currposy + 15
        i_event = CheckGetEventByLib("SE_Present", 543, 0, 0)
        ' Cancel writes CHOICE 0 and fires the same event as the two production buttons.
        IO_AddButton("Cancel", i_currposx, i_currposy, 120, "CHOICE", 0, 0, "Abort producing ammunition", i_event, 0)


    End Sub

    ''' <summary>
    ''' Shows the panel for sending colonists from a zone's SHQ and for disbanding recruits there.
    ''' When the SHQ is away from the zone's location, the colonist amount is capped by the
    ''' logistics points along the route. That route is computed on the shared prediction map, which
    ''' is saved first and restored afterwards.
    ''' </summary>
    Public Sub Hardcoded_Gui_Colonist_Popup(ByVal feedback As Integer)

        'Custom GUi popup
        Dim stringlist_data As String = "SE_Data"
        Dim id_price_col, id_availablegoods As String
        Dim id_eventpresenter, i_slot, i_totalposition, stringlist_io As Integer
        Dim stringlist_trade As String = "SE_Trade"
        stringlist_io = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim stringlist_data_overallpopulationdemographics As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 123, 0, 0))
        Dim stringlist_data_zoneinformation As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 160, 0, 0))
        Dim stringlist_data_governmentcharacters As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 210, 0, 0))
        Dim stringlist_data_zoneland As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 148, 0, 0))
        Dim stringlist_data_zonepopulationunits As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 144, 0, 0))
        Dim stringlist_data_physicalstrength As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 149, 0, 0))
        Dim stringlist_data_zoneplacement As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 166, 0, 0))
        Dim stringlist_data_tradevalues As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_trade, 251, 0, 0))

        Dim i_totalx, i_totaly As Integer
        ' The zone starts as the one under the selected map hex, found through the SE_Data Zones
        ' library variable.
        i_totalposition = CInt(CheckLibVarHex(game.SelectX, game.SelectY, stringlist_data, "Zones"))
        i_totalx = game.SelectX
        i_totaly = game.SelectY

        Dim i_regimefaction As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim stringlist_data_regimeunits As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 196, 0, 0))
        Dim stringlist_data_characterinformation As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 204, 0, 0))
        stringlist_data_governmentcharacters = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlist_data, 210, 0, 0))

        i_slot = Helper_GetCharacterId(i_regimefaction, 10, 0, 0, -1)

        id_eventpresenter = CheckStringlistID("SE_Present", 165, 0, 0)

        Dim i_temp As Integer
        ' A ZONE value in the UDS input replaces the hex-based zone, but only when it is above 0,
        ' so zone 0 can never override it.
        i_temp = CInt(Val(CheckUDSKey("ZONE", "", 0, 0)))
        If i_temp > 0 Then
            i_totalposition = i_temp
        End If

        ' ZONE, X and Y all go into the event-presenter list, keeping both the zone and the
        ' selected hex for later reads.
        ExecKey(id_eventpresenter, "ZONE", i_totalposition.ToString, "", "")

        Dim i_Faction As Integer = game.Data.RegimeObj(game.Data.Turn).id
        ExecKey(id_eventpresenter, "X", i_totalx.ToString, "", "")
        ExecKey(id_eventpresenter, "Y", i_totaly.ToString, "", "")

        Dim i_location, i_locationid, i_loc As Integer
        Dim b_atlocation As Boolean
        ' Column 6 holds the location ID. It is converted to an index, which is -1 when no
        ' location matches.
        i_location = CInt(Val(game.Data.StringListObj(stringlist_data_overallpopulationdemographics).GetData(0, i_totalposition, 6)))
        i_locationid = game.HandyFunctionsObj.GetLocationByID(i_location)

        'Pick location shq
        i_loc = -1
        If i_locationid > -1 Then
            ' The location's HQ is a unit index, the SHQ in the texts below. It stays -1 when the
            ' location was not found.
            i_loc = game.Data.LocObj(i_locationid).HQ
        End If
        b_atlocation = False
        Dim i_targetx As Integer = -1
        Dim i_targety As Integer = -1
        ' b_atlocation is true only when the SHQ stands on the location's own hex. Disbanding
        ' below is offered only then.
        If i_locationid > -1 And i_loc > -1 Then
            If game.Data.LocObj(i_locationid).X = game.Data.UnitObj(i_loc).X AndAlso game.Data.LocObj(i_locationid).Y = game.Data.UnitObj(i_loc).Y Then
                b_atlocation = True
            End If
            i_targetx = game.Data.LocObj(i_locationid).X
            i_targety = game.Data.LocObj(i_locationid).Y
        End If

        ' The cost starts at 0 and the cap flag at False. An SHQ already on the location hex
        ' therefore skips routing and is offered its full colonist stock.
        Dim i_trajectorycost As Integer = 0
        Dim b_logisticpointscapped As Boolean = False
        If i_locationid > -1 And i_loc > -1 Then

            'We have a problem:
            'This event uses the prediction block to cap prices
            'But equips also uses this. Hence when event is selected and then hovering on a unit- bug!p
            'We can easily solve it by storing the temp prediction

            If Not (i_targetx = game.Data.UnitObj(i_loc).X And i_targety = game.Data.UnitObj(i_loc).Y) Then

                ' Only an SHQ away from the location's hex needs a route, so only then is the
                ' amount capped by logistics.
                b_logisticpointscapped = True

                'Temp prediction
                Dim temp_tempvalue As MapMatrix2
                ' TempValue(0) is copied into a new matrix first, because the move prediction
                ' below writes into it.
                temp_tempvalue = New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
                For x = 0 To game.Data.MapObj(0).MapWidth
                    For y = 0 To game.Data.MapObj(0).MapHeight
                        temp_tempvalue.Value(x, y) = game.EditObj.TempValue(0).Value(x, y)
                    Next
                Next

                'Calculate predictions
                game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(i_loc).X, game.Data.UnitObj(i_loc).Y, game.Data.UnitObj(i_loc).Map, -1, False, False, False, 0, 999, False, False, False, -1)

                'It is a bit of a hack, but we now have to calculate to find the most affordable position of target infantry hq closest to location
                i_trajectorycost = game.ProcessingObj.LIS_GetLowestPointsOnTrajectory(i_targetx, i_targety, game.Data.UnitObj(i_loc).X, game.Data.UnitObj(i_loc).Y, True, 0, 1)
                ' The lowest points along the route from the location hex to the SHQ become the
                ' logistics budget. Any result below 1, negatives included, counts as 0, which
                ' later blocks sending.
                If i_trajectorycost < 1 Then
                    i_trajectorycost = 0
                End If

                'Then write back values
                For x = 0 To game.Data.MapObj(0).MapWidth
                    For y = 0 To game.Data.MapObj(0).MapHeight
                        game.EditObj.TempValue(0).Value(x, y) = temp_tempvalue.Value(x, y)
                    Next
                Next

            End If

        End If


        'Synch
        SetUDSKey("POPUP", 1)
        ' The panel is cleared only after the route work, and the zone is added as a hidden ZONE
        ' input of the rebuilt popup.
        IO_AddClear()
        IO_AddHidden("ZONE", i_totalposition)

        Dim i_slider_1, i_currposx, i_currposy, i_event, i_max As Integer
        i_currposx = 50
        i_currposy = 40
        i_slider_1 = 800
        id_availablegoods = "Send Colonists"
        IO_AddText(id_availablegoods, i_currposx - 5, i_currposy, i_slider_1, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)

        Dim i_amount_col As Integer
        Dim id_trajectory_warning As String

        i_amount_col = 0
        If i_loc > -1 Then
            ' Type 12 items on the SHQ unit are the colonist stock, each unit shown as 100
            ' colonists. With no SHQ the amount stays 0.
            i_amount_col = game.Data.UnitObj(i_loc).items.list.FindWeight(12, -1, -1, -1, -1, -1)
        End If

        i_max = i_amount_col
        id_trajectory_warning = ""
        ' Each colonist unit (100 colonists) costs 5 logistics points. Example: 8 units available
        ' and 27 points gives 40 > 27, so the cap is 27 \ 5 = 5 units, shown as 500 of 800.
        ' With no cap flag the full stock is offered, whatever the cost.
        If i_max * 5 > i_trajectorycost And b_logisticpointscapped Then
            id_trajectory_warning = "Quantity of Colonists that can be send has been limited to " & (i_trajectorycost \ 5).ToString & "00 of the " & i_max.ToString & "00 available due to only " & i_trajectorycost.ToString & " Logistical Points available."
            i_max = i_trajectorycost \ 5
        End If


        i_currposy = i_currposy + 35
        If i_loc > -1 Then
            ' When capped with fewer than 5 points, cost \ 5 is already 0. This branch therefore
            ' only swaps the slider for an explanation.
            If (b_logisticpointscapped = True) And (i_trajectorycost < 5) Then
                id_availablegoods = "You have no (or less than 5) Logistical Points available. This Zone's SHQ (" & game.Data.UnitObj(i_loc).Name & ") is thus not possible to send any Colonists."
                i_currposy = i_currposy + IO_AddTextAndReturnHeight(id_availablegoods, i_currposx, i_currposy + 6, 800, IO_ColNr.Black, IO_FontNr.Regular)
                i_currposy = i_currposy + 35
            Else

                id_availablegoods = "You have " & (i_amount_col * 100).ToString & " Colonists available at the zones SHQ. Upon arrival they will either join the Zones' workers or the Zones' population."
                ' Length > 1 holds only when the cap warning above was set.
                If id_trajectory_warning.Length > 1 Then
                    id_availablegoods = id_availablegoods & vbNewLine & id_trajectory_warning & vbNewLine
                End If
                If i_max > 0 Then
                    id_availablegoods = id_availablegoods & " Please select amount of Colonists to send."
                Else
                    id_availablegoods = id_availablegoods & " However you cannot send any Colonists, because you do not have any."
                End If

                i_currposy = i_currposy + IO_AddTextAndReturnHeight(id_availablegoods, i_currposx, i_currposy + 6, 800, IO_ColNr.Black, IO_FontNr.Regular)
                i_currposy = i_currposy + 35
                If i_max > 0 Then
                    i_event = CheckGetEventByLib("SE_Present", 552, 0, 0)

                    ' Both flags share the JOINTYPE key, with value 1 for workers and 2 for
                    ' population, matching the labels beside them.
                    IO_AddFlag(i_currposx, i_currposy, "", "JOINTYPE", 1, 0, 1, 1, 0)
                    IO_AddText("Send as Workers", i_currposx + 50, i_currposy + 8, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    i_currposy = i_currposy + 45

                    IO_AddFlag(i_currposx, i_currposy, "", "JOINTYPE", 2, 0, 2, 1, 0)
                    IO_AddText("Send as Population", i_currposx + 50, i_currposy + 8, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    i_currposy = i_currposy + 65
                    ' The SLIDER value counts hundreds of colonists and is capped at i_max, after
                    ' any logistics cap.
                    IO_AddSlider("Send <value>00 Colonists " & id_price_col, "SLIDER", 0, 0, i_max, i_currposx, i_currposy, 630, IO_ColNr.Black, IO_FontNr.Regular, 0)

                    i_currposy = i_currposy + 65
                    ' Send writes CHOICE 1 and fires event 552, the same event as Disband and
                    ' Cancel.
                    IO_AddButton("Send", i_currposx, i_currposy, 190, "CHOICE", 1, 0, "Send Colonists", i_event, 4)
                    i_currposy = i_currposy + 80

                End If
            End If

            'Disband
            id_availablegoods = "Disband Recruits"
            IO_AddText(id_availablegoods, i_currposx - 5, i_currposy, i_slider_1, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)

            ' Type 9 items on the SHQ are the recruits. i_loc is known to be a valid unit index
            ' inside this branch.
            Dim i_amount_recruit As Integer = game.Data.UnitObj(i_loc).items.list.FindWeight(9, -1, -1, -1, -1, -1)
            i_max = i_amount_recruit

            i_currposy = i_currposy + 35

            id_availablegoods = "You have " & (i_amount_recruit * 100).ToString & " Recruits at SHQ. Upon disbanding they will join the Population of the Zone where the SHQ is present."
            If i_max > 0 Then
                If b_atlocation Then
                    id_availablegoods = id_availablegoods & " Please select amount of Recruits to disband."
                Else
                    id_availablegoods = id_availablegoods & " You have Recruits, but cannot Disband them in the selected Zone. Please select the Zone where the SHQ is present Disband Recruits."
                End If
            Else
                id_availablegoods = id_availablegoods & " However you cannot disband any Recruits, because you do not have any."
            End If

            i_currposy = i_currposy + IO_AddTextAndReturnHeight(id_availablegoods, i_currposx, i_currposy + 6, 800, IO_ColNr.Black, IO_FontNr.Regular)
            i_currposy = i_currposy + 35
            ' Disbanding needs both recruits and the SHQ on the location hex; otherwise the text
            ' above explains why no slider appears.
            If i_max > 0 And b_atlocation Then
                i_event = CheckGetEventByLib("SE_Present", 552, 0, 0)

                IO_AddSlider("Send <value>00 Recruits " & id_price_col, "SLIDER2", 0, 0, i_max, i_currposx, i_currposy, 630, IO_ColNr.Black, IO_FontNr.Regular, 0)

                i_currposy = i_currposy + 75
                ' Disband writes CHOICE2 rather than CHOICE, so the event can tell it apart from
                ' Send, which also writes the value 1.
                IO_AddButton("Send", i_currposx, i_currposy, 190, "CHOICE2", 1, 0, "Disband Recruits", i_event, 4)
                i_currposy = i_currposy + 45

            End If

        Else
            ' Reached when the location has no HQ or its ID did not resolve, since i_loc stays -1
            ' in both cases.
            id_availablegoods = "This Zone does not have an SHQ assigned. We can thus not proceed with sending Colonists or Recruits."
            i_currposy = i_currposy + IO_AddTextAndReturnHeight(id_availablegoods, i_currposx, i_currposy + 6, 800, IO_ColNr.Black, IO_FontNr.Regular)
        End If


        i_currposy = i_currposy + 15

        'Create closing button
        i_currposy = i_currposy + 15
        i_event = CheckGetEventByLib("SE_Present", 552, 0, 0)
        ' Cancel writes CHOICE 0 with event 552. It is drawn on every path, so the panel can
        ' always be closed.
        IO_AddButton("Cancel", i_currposx, i_currposy, 120, "CHOICE", 0, 0, "Abort sending colonists", i_event, 0)

    End Sub

End Class
