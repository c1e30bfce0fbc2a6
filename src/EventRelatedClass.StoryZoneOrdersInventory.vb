' Builds two governor order screens for a zone and posts the player's choices through hidden
' fields and a confirm button. The first screen shows sliders and option flags for budget, wages,
' recruitment, supply, emergency food, occupation and buying. The second shows per-item flags that
' block transfers between the zone and SHQ. Both screens resolve their tables from the SE_Data
' string list library, find the zone's governor character through Helper_GetCharacterId, and lay
' out controls by moving a vertical cursor, inzoneY, down the page. Both confirm buttons are tied
' to the event CheckGetEventByLib returns for SE_Present 517. The orders screen first applies any
' pending rename stored under the NEWZONENAME key, which its own rename button (event 604) writes.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Draws the orders screen for the zone whose row number is instance1id. It reads the stored
    ''' settings for that zone and turns each one into a slider value or a checked flag. The layout
    ''' has a left and a right column that start at shared Y marks, with the extro text placed below
    ''' whichever column ends lower.
    ''' </summary>
    Public Sub ExecHardcodedStory_ZoneOrders(storyId As Integer, instance1id As Integer, instance2id As Integer)
        Dim storystringlistname As String = "SE_Data"
        Dim myStringId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim i As Integer
        Dim tmp As String
        Dim myEventId As Integer

        ' The regime whose turn it is owns the screen, and its id is used to look up the governor
        ' character.
        Dim ownerId As Integer = game.Data.RegimeObj(game.Data.Turn).id

        ' Each datalist value is a string list index resolved from a numeric id in the SE_Data
        ' library; every later GetData call is indexed by one of these values.
        Dim datalistStory_dialogue As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 191, 0, 0))
        Dim datalistStory_character As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 196, 0, 0))
        Dim datalistStory_locations As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 204, 0, 0))
        datalistStory_dialogue = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 191, 0, 0))
        datalistStory_character = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 196, 0, 0))
        Dim datalistStory_zones As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 123, 0, 0))
        Dim datalistStory_economy As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 160, 0, 0))
        Dim datalistStory_workers As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 289, 0, 0))
        Dim datalistStory_events As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 148, 0, 0))
        Dim datalistStory_text As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 144, 0, 0))
        Dim datalistStory_worlduniques As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 184, 0, 0))
        Dim datalistStory_historytext As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 188, 0, 0))
        datalistStory_economy = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(storystringlistname, 160, 0, 0))

        Dim tmpList As SimpleList
        tmpList = New SimpleList

        ' The governor row in the character list is keyed by this id; columns 2, 3 and 4 of that
        ' row give the first, middle and surname.
        Dim characterId As Integer = Helper_GetCharacterId(ownerId, 10, instance1id, 0, -1)
        Dim firstname As String = game.Data.StringListObj(datalistStory_character).GetData(0, characterId, 2)
        Dim middlename As String = game.Data.StringListObj(datalistStory_character).GetData(0, characterId, 3)
        Dim surname As String = game.Data.StringListObj(datalistStory_character).GetData(0, characterId, 4)
        Dim jobtitle As String = Helper_GetCharacterJobTitle(characterId, False, False)

        Dim msg As String
        Dim tmp0 As String
        ' In the zone row, column 7 holds the display name and column 6 holds a location id. locNr
        ' stays -1 when that id is 0 or below, and the map location is then left alone.
        Dim NewZoneName As String = game.Data.StringListObj(datalistStory_zones).GetData(0, instance1id, 7)
        Dim zoneId As Integer = instance1id
        Dim locId As Integer
        Dim locNr As Integer
        locId = CInt(Val(game.Data.StringListObj(datalistStory_zones).GetData(0, zoneId, 6)))
        locNr = -1
        If locId > 0 Then locNr = game.HandyFunctionsObj.GetLocationByID(locId)

        ' The NEWZONENAME user key is written by the rename button further down. The KEY_NOT_FOUND
        ' sentinel is turned into an empty string so the length test below fails and no rename
        ' happens.
        tmp0 = CheckUDSKey("NEWZONENAME", "", 0, 0) 'new name
        If tmp0 = "KEY_NOT_FOUND" Then tmp0 = ""
        ' A rename needs at least two characters and must differ from the current name ignoring
        ' case. For example, "Alpha" against a stored "ALPHA" changes nothing, while "Ny" against
        ' "Alpha" renames the zone.
        If tmp0.Length > 1 And LCase(NewZoneName) <> LCase(tmp0) Then
            'Renamed this location
            game.Data.StringListObj(datalistStory_zones).SetData(0, instance1id, 7, tmp0, False)
            NewZoneName = tmp0
            If locNr > -1 Then
                'Renamed this physical location as well
                tmp = ""
                ' Before the map label is set to the new name, it is set to spaces as long as the
                ' old name. An old name of "Port" first becomes "    " at the location's X,Y, and
                ' then the location name and label become the new text.
                For i = 1 To game.Data.LocObj(locNr).Name.Length
                    tmp += " "
                Next
                ExecSetLabel(game.Data.LocObj(locNr).X, game.Data.LocObj(locNr).Y, 1, 1, tmp)
                game.Data.LocObj(locNr).Name = tmp0
                ExecSetLabel(game.Data.LocObj(locNr).X, game.Data.LocObj(locNr).Y, 1, 1, tmp0)
            End If
        End If

        ' These hidden fields go along with the form so the confirm handler knows the story,
        ' character and zone. NEWZONENAME carries the name after any rename done above.
        IO_AddHidden("NEWZONENAME", NewZoneName)
        IO_AddHidden("STORYID", storyId)
        IO_AddHidden("CHARID", characterId)
        IO_AddHidden("INSTANCE1ID", instance1id)
        ' Worker table columns for this zone are 2 wage, 3 recruit bonus, 4 colonist bonus, 6 to 8
        ' targets, 9 emergency food, 10 buy ban, and 11 and 12 supply options. Math.Max clamps
        ' each value at 0, and Val turns non-numeric text into 0.
        Dim wageWorker As Integer = Math.Max(0, CInt(Val(game.Data.StringListObj(datalistStory_workers).GetData(0, instance1id, 2))))
        Dim bonusRecruit As Integer = Math.Max(0, CInt(Val(game.Data.StringListObj(datalistStory_workers).GetData(0, instance1id, 3))))
        Dim bonusCivilian As Integer = Math.Max(0, CInt(Val(game.Data.StringListObj(datalistStory_workers).GetData(0, instance1id, 4))))
        Dim maxWorker As Integer = Math.Max(0, CInt(Val(game.Data.StringListObj(datalistStory_workers).GetData(0, instance1id, 6))))
        Dim maxRecruit As Integer = Math.Max(0, CInt(Val(game.Data.StringListObj(datalistStory_workers).GetData(0, instance1id, 7))))
        Dim maxCivilian As Integer = Math.Max(0, CInt(Val(game.Data.StringListObj(datalistStory_workers).GetData(0, instance1id, 8))))
        Dim availableEmer As Integer = Math.Max(0, CInt(Val(game.Data.StringListObj(datalistStory_workers).GetData(0, instance1id, 9))))
        ' Economy values are fetched with GetData2 using the zone id and a named key such as
        ' publicBudget, pop or worker.
        Dim budgetPop As Integer = Math.Max(0, CInt(Val(game.Data.StringListObj(datalistStory_economy).GetData2(0, instance1id, 1, "publicBudget", 2))))
        Dim occupationMode As Integer = Math.Max(0, CInt(Val(game.Data.StringListObj(datalistStory_economy).GetData2(0, zoneId, 1, "occupationMode", 2))))
        Dim forbidBuy As Integer = Math.Max(0, CInt(Val(game.Data.StringListObj(datalistStory_workers).GetData(0, instance1id, 10))))
        Dim suppliesAllowed As Integer = Math.Max(0, CInt(Val(game.Data.StringListObj(datalistStory_workers).GetData(0, instance1id, 11))))
        Dim suppliesMicro As Integer = Math.Max(0, CInt(Val(game.Data.StringListObj(datalistStory_workers).GetData(0, instance1id, 12))))

        Dim tmp1 As String
        Dim inzoneY As Integer
        Dim inzoneY_left As Integer
        Dim inzoneY_right As Integer
        Dim inzoneY_leftEnd As Integer

        msg = "Orders for governor of " + NewZoneName
        tmp1 = middlename + " " + surname
        ' Helper_TextIntro draws the heading and returns the Y where the body text starts.
        inzoneY = Helper_TextIntro(msg, 3, instance1id, 1)
        inzoneY += 20

        msg = "Sir,"
        msg += vbCrLf + vbCrLf
        msg += "What are your orders for " + NewZoneName + "?"
        IO_AddText(msg, 0, inzoneY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        inzoneY += 60

        inzoneY += 20

        Dim tmpEvent As Integer
        Dim sliderMin As Integer
        Dim sliderMax As Integer

        tmpEvent = CheckGetEventByLib("SE_Present", 517, 0, 0)

        ' Population and worker counts are not clamped here; they only set the upper bounds of the
        ' slider ranges.
        Dim zonePop As Integer = CInt(Val(game.Data.StringListObj(datalistStory_economy).GetData2(0, instance1id, 1, "pop", 2)))
        Dim zoneWorkers As Integer = CInt(Val(game.Data.StringListObj(datalistStory_economy).GetData2(0, instance1id, 1, "worker", 2)))

        inzoneY_left = inzoneY
        tmp = ""

        sliderMin = 0
        ' The budget slider's top is pop plus workers, at least 20, and raised to the current
        ' budget so the stored value always fits. With pop 150, workers 30 and a budget of 250,
        ' the range is 0 to 250.
        sliderMax = Math.Max(20, (zonePop + zoneWorkers) * 1)
        If budgetPop > sliderMax Then sliderMax = budgetPop
        msg = tmp + "Public Budget = <value> Credits"
        IO_AddSlider(msg, "SLIDER7", budgetPop, sliderMin, sliderMax, 0, inzoneY, 450, IO_ColNr.Black, IO_FontNr.Regular, 0)
        inzoneY += 50

        sliderMin = 0
        ' The wage range is 0 to 60 unless the stored wage is higher, in which case the stored
        ' wage becomes the top.
        sliderMax = 60
        msg = tmp + "Worker salary = <value> * 0.001 Cr"
        If wageWorker > sliderMax Then sliderMax = wageWorker
        IO_AddSlider(msg, "SLIDER1", wageWorker, sliderMin, sliderMax, 0, inzoneY, 450, IO_ColNr.Black, IO_FontNr.Regular, 0)
        inzoneY += 50

        sliderMin = 0
        sliderMax = 100
        msg = tmp + "Recruits sign-up bonus = <value> * 0.001Cr"
        IO_AddSlider(msg, "SLIDER2", bonusRecruit, sliderMin, sliderMax, 0, inzoneY, 450, IO_ColNr.Black, IO_FontNr.Regular, 0)
        inzoneY += 50

        sliderMin = 0
        sliderMax = 100
        msg = tmp + "Colonists sign-up bonus = <value> * 0.001Cr"
        IO_AddSlider(msg, "SLIDER3", bonusCivilian, sliderMin, sliderMax, 0, inzoneY, 450, IO_ColNr.Black, IO_FontNr.Regular, 0)
        inzoneY += 50
        '####################################
        inzoneY_right = inzoneY_left
        inzoneY = inzoneY_left
        '####################################
        inzoneY += 50

        sliderMin = 0
        ' The ideal worker range is the largest of 20, five times the current workers, and 30
        ' percent of pop plus workers. With pop 1000 and workers 100 that is max(20, 500, 330) =
        ' 500. The label appends "00", so the value is shown in hundreds.
        sliderMax = Math.Max(20, Math.Max(zoneWorkers * 5, CInt((zonePop + zoneWorkers) * 0.3)))
        msg = tmp + "Ideal worker total = <value>00"
        IO_AddSlider(msg, "SLIDER4", maxWorker, sliderMin, sliderMax, 500, inzoneY, 300, IO_ColNr.Black, IO_FontNr.Regular, 0)
        inzoneY += 50

        sliderMin = 0
        ' The per-turn recruit range is 10 percent of pop plus workers, with no floor. CInt rounds
        ' half to even, so pop 40 and workers 5 give 4.5, which becomes 4; a very small zone gets
        ' a range of 0 to 0.
        sliderMax = CInt((zonePop + zoneWorkers) * 0.1)
        msg = tmp + "Max recruits per turn = <value>00"
        IO_AddSlider(msg, "SLIDER5", maxRecruit, sliderMin, sliderMax, 500, inzoneY, 300, IO_ColNr.Black, IO_FontNr.Regular, 0)
        inzoneY += 50

        sliderMin = 0
        sliderMax = CInt((zonePop + zoneWorkers) * 0.1)
        msg = tmp + "Max colonists per turn = <value>00"
        IO_AddSlider(msg, "SLIDER6", maxCivilian, sliderMin, sliderMax, 500, inzoneY, 300, IO_ColNr.Black, IO_FontNr.Regular, 0)
        inzoneY += 50


        '####################################
        Dim popmode As Integer

        ' Worker column 5 picks which of the four recruitment flags starts checked. A value of 0
        ' or below checks Mode 1, 1 to 3 check Modes 2 to 4, and anything above 3 checks none.
        popmode = CInt(Val(game.Data.StringListObj(datalistStory_workers).GetData(0, instance1id, 5)))

        Dim tmpValue As Integer
        tmpValue = 0

        ' This Y is saved so the right column (emergency food, occupation, other orders) starts
        ' level with the recruitment mode heading.
        inzoneY_left = inzoneY

        msg = "Worker Recruitment Mode"
        IO_AddText(msg, 0, inzoneY, 500, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
        inzoneY = inzoneY + 40

        tmpValue = 0
        If popmode <= 0 Then tmpValue = 1
        ' The four recruitment flags share the name FLAG and group 1, and their values 0 to 3
        ' match the stored popmode.
        IO_AddFlag(0, inzoneY, "Mode 1", "FLAG", 0, 0, tmpValue, 1, 0)
        inzoneY += 3

        msg = "Recruit if shortage, Fire if surplus"
        IO_AddText(msg, 50, inzoneY, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        inzoneY = inzoneY + 37

        tmpValue = 0
        If popmode = 1 Then tmpValue = 1
        IO_AddFlag(0, inzoneY, "Mode 2", "FLAG", 1, 0, tmpValue, 1, 0)
        inzoneY += 3

        msg = "Recruit if shortage, never fire"
        IO_AddText(msg, 50, inzoneY, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        inzoneY = inzoneY + 37

        tmpValue = 0
        If popmode = 2 Then tmpValue = 1
        IO_AddFlag(0, inzoneY, "Mode 3", "FLAG", 2, 0, tmpValue, 1, 0)

        inzoneY += 3

        msg = "Recruit up to fixed amount, Fire if above"
        IO_AddText(msg, 50, inzoneY, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        inzoneY = inzoneY + 37

        tmpValue = 0
        If popmode = 3 Then tmpValue = 1
        IO_AddFlag(0, inzoneY, "Mode 4", "FLAG", 3, 0, tmpValue, 1, 0)

        inzoneY += 3

        msg = "Recruit up to fixed amount, Never fire"
        IO_AddText(msg, 50, inzoneY, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        inzoneY = inzoneY + 37

        msg = "Zone Unit Supply"
        IO_AddText(msg, 0, inzoneY, 500, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
        inzoneY = inzoneY + 40

        tmpValue = 0
        ' The supply group FLAG5 maps the two stored options to one choice. Both at 0 or below
        ' gives option 0, only allowed gives option 1, and only micro gives option 2; if both are
        ' 1 or more, no flag starts checked.
        If suppliesAllowed <= 0 And suppliesMicro <= 0 Then tmpValue = 1

        IO_AddFlag(0, inzoneY, "Enable if you do not want Zones to directly send Supplies to Units", "FLAG5", 0, 0, tmpValue, 5, 0)
        inzoneY += 3

        msg = "Never supply Units [recommended]"
        IO_AddText(msg, 50, inzoneY, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        inzoneY = inzoneY + 37

        tmpValue = 0
        If suppliesAllowed >= 1 And suppliesMicro < 1 Then tmpValue = 1
        IO_AddFlag(0, inzoneY, "Enable if you want Units in the Zone to take missing Supplies from the Zone Inventory. If they had shortfalls of deliveries through regular supply. " + vbCrLf + vbCrLf + "This mode will first use Zone Items for its economy before sending them to Units missing anything.", "FLAG5", 1, 0, tmpValue, 5, 0)
        inzoneY += 3

        msg = "Allow supplying Units if shortfall [micro]"
        IO_AddText(msg, 50, inzoneY, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        inzoneY = inzoneY + 37

        tmpValue = 0
        If suppliesMicro >= 1 And suppliesAllowed < 1 Then tmpValue = 1
        IO_AddFlag(0, inzoneY, "Enable if you want Units in the Zone to take missing Supplies from the Zone Inventory. At start of turn before Zone/Unit supply." + vbCrLf + vbCrLf + "This mode requires some micro management to work properly. You should make sure Zone does not send Items back to SHQ as it will need propper reserves (more than its Assets' need) to send Items to Troops before doing its own economy.", "FLAG5", 2, 0, tmpValue, 5, 0)
        inzoneY += 3

        msg = "Supply Units before regular Supply [super micro]"
        IO_AddText(msg, 50, inzoneY, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        inzoneY = inzoneY + 50


        msg = "Aesthetic Changes"
        IO_AddText(msg, 0, inzoneY, 500, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
        inzoneY = inzoneY + 20

        ' The rename button uses its own event, 604, not the confirm event 517.
        myEventId = CheckGetEventByLib("SE_Present", 604, 0, 0)

        inzoneY = inzoneY + 20

        Dim tmpValue2 As Integer = 0

        '##############################
        tmp = "Postpone this decision for some time."
        ' The button is given the key NEWZONENAME, which is the key CheckUDSKey reads at the top
        ' of this method the next time the screen is drawn.
        IO_AddButton("Change Zone name", 0, inzoneY, 380, "HARD_RENAMEKEY", "NEWZONENAME", 0, "", myEventId, 3)
        inzoneY += 50
        ' The end of the left column is saved so the extro text can go below the taller of the two
        ' columns.
        inzoneY_leftEnd = inzoneY
        inzoneY = inzoneY_left

        '############################
        msg = "Emergency Food Allowed"
        IO_AddText(msg, 500, inzoneY, 500, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
        inzoneY = inzoneY + 40

        ' popmode is reused here for worker column 9, the same column as availableEmer; any
        ' positive value checks Allow.
        popmode = CInt(Val(game.Data.StringListObj(datalistStory_workers).GetData(0, instance1id, 9)))
        tmpValue = 0
        If popmode <= 0 Then tmpValue = 1
        IO_AddFlag(500, inzoneY, "Mode 1", "FLAG2", 0, 0, tmpValue, 2, 0)
        inzoneY += 3

        msg = "Disallow Emergency Food"
        IO_AddText(msg, 550, inzoneY, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        inzoneY = inzoneY + 37

        tmpValue = 0
        If popmode > 0 Then tmpValue = 1
        IO_AddFlag(500, inzoneY, "Mode 2", "FLAG2", 1, 0, tmpValue, 2, 0)
        inzoneY += 3

        msg = "Allow Emergency Food"
        IO_AddText(msg, 550, inzoneY, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        inzoneY = inzoneY + 37

        '#########################
        msg = "Zone Occupied/Incorporated"
        IO_AddText(msg, 500, inzoneY, 500, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
        inzoneY = inzoneY + 40

        tmpValue = 0
        ' occupationMode is already clamped at 0. A value of 1 or more checks Unincorporated
        ' (value 1), and 0 checks Regular (value 0), so exactly one of the two flags starts
        ' checked.
        If occupationMode >= 1 Then tmpValue = 1
        IO_AddFlag(500, inzoneY, "Mode 1", "FLAG3", 1, 0, tmpValue, 3, 0)
        inzoneY += 3

        msg = "Unincorporated Zone"
        IO_AddText(msg, 550, inzoneY, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        inzoneY = inzoneY + 37

        tmpValue = 0
        If occupationMode <= 0 Then tmpValue = 1
        IO_AddFlag(500, inzoneY, "Mode 2", "FLAG3", 0, 0, tmpValue, 3, 0)
        inzoneY += 3

        msg = "Regular Zone"
        IO_AddText(msg, 550, inzoneY, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        inzoneY = inzoneY + 37

        '##########################
        msg = "Other Orders"
        IO_AddText(msg, 500, inzoneY, 500, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
        inzoneY = inzoneY + 40


        tmpValue = 0
        ' The buy ban is a single flag in group FLAG4 with value 1, checked when the stored value
        ' is 1 or more.
        If forbidBuy >= 1 Then tmpValue = 1
        IO_AddFlag(500, inzoneY, "Enable if you want Private Population to use their Private Credits for other purposes than attracting Free Folk", "FLAG4", 1, 0, tmpValue, 4, 0)
        inzoneY += 3

        msg = "Forbid Pop to buy Free Folk"
        IO_AddText(msg, 550, inzoneY, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        inzoneY = inzoneY + 37

        '#############################


        msg = Helper_TextExtro(3, instance1id)
        ' The extro text is drawn at the lower end of the two columns so it does not overlap
        ' either one.
        IO_AddText(msg, 0, Math.Max(inzoneY_leftEnd, inzoneY), 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)


        Dim tmpX As Integer
        msg = NewZoneName
        tmpX = 500
        ' The confirm button sits at x 500, 45 pixels above the first slider row. That puts it
        ' above the right column, which starts 50 pixels below that row.
        inzoneY = inzoneY_right - 45
        tmp = "Click to make your settings effective!"
        IO_AddButton("Confirm orders", tmpX, inzoneY, 300, "CONFIRM", 0, tmpValue2, tmp, tmpEvent, 4)


        inzoneY = inzoneY + 25

    End Sub

    ''' <summary>
    ''' Draws the inventory orders screen for the zone instance1id, where each item can be blocked
    ''' from arriving from SHQ or from being picked up by SHQ. It first merges this zone's stored
    ''' block records into a list of item ids. It then draws one row of paired flags per id, after a
    ''' row for all items.
    ''' </summary>
    Public Sub ExecHardcodedStory_ZoneInventory(storyId As Integer, instance1id As Integer, instance2id As Integer)
        Dim storystringlistname As String = "SE_Data"
        Dim myStringId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim i, j As Integer

        Dim ownerId As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim datalistStory_dialogue As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 191, 0, 0))
        Dim datalistStory_character As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 196, 0, 0))
        Dim datalistStory_locations As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 204, 0, 0))
        datalistStory_dialogue = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 191, 0, 0))
        datalistStory_character = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 196, 0, 0))
        Dim datalistStory_zones As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 123, 0, 0))
        Dim datalistStory_economy As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 160, 0, 0))
        Dim datalistStory_workers As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 289, 0, 0))

        Dim datalistStory_items As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 564, 0, 0))

        Dim datalistStory_events As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 148, 0, 0))
        Dim datalistStory_text As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 144, 0, 0))
        Dim datalistStory_worlduniques As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 184, 0, 0))
        Dim datalistStory_historytext As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 188, 0, 0))
        datalistStory_economy = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(storystringlistname, 160, 0, 0))

        Dim tmpList As SimpleList
        tmpList = New SimpleList

        Dim characterId As Integer = Helper_GetCharacterId(ownerId, 10, instance1id, 0, -1)
        Dim firstname As String = game.Data.StringListObj(datalistStory_character).GetData(0, characterId, 2)
        Dim middlename As String = game.Data.StringListObj(datalistStory_character).GetData(0, characterId, 3)
        Dim surname As String = game.Data.StringListObj(datalistStory_character).GetData(0, characterId, 4)
        Dim jobtitle As String = Helper_GetCharacterJobTitle(characterId, False, False)

        Dim tmpSlidervalue As Integer = 0
        Dim tmpX As Integer
        Dim inzoneY As Integer

        Dim msg As String
        Dim NewZoneName As String = game.Data.StringListObj(datalistStory_zones).GetData(0, instance1id, 7)
        Dim zoneId As Integer = instance1id
        Dim locId As Integer
        Dim locNr As Integer
        locId = CInt(Val(game.Data.StringListObj(datalistStory_zones).GetData(0, zoneId, 6)))
        locNr = -1
        If locId > 0 Then locNr = game.HandyFunctionsObj.GetLocationByID(locId)

        IO_AddHidden("STORYID", storyId)
        IO_AddHidden("CHARID", characterId)
        IO_AddHidden("INSTANCE1ID", instance1id)

        Dim zoneStr As SimpleList

        zoneStr = New SimpleList
        ' The list is seeded with fourteen fixed item ids, so each of these always gets a row. The
        ' "anything" flags look up id 0.
        zoneStr.Add(0, 1, 0, 0, 0, 0, 0, True, False)
        zoneStr.Add(1, 1, 0, 0, 0, 0, 0, True, False)
        zoneStr.Add(2, 1, 0, 0, 0, 0, 0, True, False)
        zoneStr.Add(3, 1, 0, 0, 0, 0, 0, True, False)
        zoneStr.Add(4, 1, 0, 0, 0, 0, 0, True, False)
        zoneStr.Add(5, 1, 0, 0, 0, 0, 0, True, False)
        zoneStr.Add(7, 1, 0, 0, 0, 0, 0, True, False)
        zoneStr.Add(8, 1, 0, 0, 0, 0, 0, True, False)
        zoneStr.Add(9, 1, 0, 0, 0, 0, 0, True, False)
        zoneStr.Add(10, 1, 0, 0, 0, 0, 0, True, False)
        zoneStr.Add(12, 1, 0, 0, 0, 0, 0, True, False)
        zoneStr.Add(13, 1, 0, 0, 0, 0, 0, True, False)
        zoneStr.Add(14, 1, 0, 0, 0, 0, 0, True, False)
        zoneStr.Add(15, 1, 0, 0, 0, 0, 0, True, False)

        ' The loop scans every row of the items table. Rows whose column 0 equals this zone give
        ' an item id in column 1 and two values in columns 2 and 3, which AddData stores against
        ' that id in data slots 1 and 2.
        For i = 0 To game.Data.StringListObj(datalistStory_items).Length
            If CInt(Val(game.Data.StringListObj(datalistStory_items).Data(i, 0))) = zoneId Then
                Dim itemId, value1, value2 As Integer
                itemId = CInt(Val(game.Data.StringListObj(datalistStory_items).Data(i, 1)))
                value1 = CInt(Val(game.Data.StringListObj(datalistStory_items).Data(i, 2)))
                value2 = CInt(Val(game.Data.StringListObj(datalistStory_items).Data(i, 3)))
                zoneStr.AddData(itemId, 1, value1)
                zoneStr.AddData(itemId, 2, value2)
            End If
        Next

        Dim tmp1 As String
        Dim inzoneY_right As Integer

        msg = "Inventory Orders for governor of " + NewZoneName
        tmp1 = middlename + " " + surname
        inzoneY = Helper_TextIntro(msg, 3, instance1id, 1)
        inzoneY += 20

        msg = "Sir,"
        msg += vbCrLf + vbCrLf
        msg += "Any item transfers you want blocked, sir?"
        IO_AddText(msg, 0, inzoneY, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        inzoneY += 60

        inzoneY += 20

        Dim tmpEvent As Integer
        tmpEvent = CheckGetEventByLib("SE_Present", 517, 0, 0)
        ' The item name list is resolved here; column 1 of the row keyed by item id is the name
        ' shown on each row.
        Dim stlItemId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(storystringlistname, 149, 0, 0))

        ' Equipment section start
        inzoneY_right = inzoneY

        msg = "Block Zone receiving SHQ Items"
        IO_AddText(msg, 0, inzoneY, 500, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
        msg = "Block SHQ picking up Zone Items"
        IO_AddText(msg, 0 + 400, inzoneY, 500, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
        inzoneY = inzoneY + 40

        'RECEIVING
        msg = "Block receiving anything"
        ' Receive flags are checked when FindNr finds the id with 1 in its third argument, and
        ' pickup flags when it finds 1 in its second. These positions line up with the two values
        ' AddData stored per item. tmpSlidervalue starts at 0 here and is reset before every later
        ' test.
        If zoneStr.FindNr(0, -1, 1, -1, -1, -1) > -1 Then tmpSlidervalue = 1
        IO_AddFlag(0, inzoneY, "", "SEND0", 1, 0, tmpSlidervalue, 1, 0)
        IO_AddText(msg, 0 + 50, inzoneY, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        'PICKUP
        msg = "Block sending anything"
        tmpSlidervalue = 0
        If zoneStr.FindNr(0, 1, -1, -1, -1, -1) > -1 Then tmpSlidervalue = 1
        IO_AddFlag(0 + 400, inzoneY, "", "PICKUP0", 1, 0, tmpSlidervalue, 2, 0)
        IO_AddText(msg, 0 + 450, inzoneY, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        inzoneY = inzoneY + 38

        Dim itemName As String
        ' Each item gets a SEND<id> flag on the left and a PICKUP<id> flag on the right. Group
        ' numbers 10+j and 50+j give each flag its own group, apart from groups 1 and 2 used by
        ' the "anything" row.
        For j = 1 To zoneStr.Counter
            itemName = game.Data.StringListObj(stlItemId).GetData(0, zoneStr.Id(j), 1)

            msg = "Block receiving " + itemName
            tmpSlidervalue = 0
            If zoneStr.FindNr(zoneStr.Id(j), -1, 1, -1, -1, -1) > -1 Then tmpSlidervalue = 1
            IO_AddFlag(0, inzoneY, "", "SEND" + zoneStr.Id(j).ToString, 1, 0, tmpSlidervalue, 10 + j, 0)
            IO_AddText(msg, 0 + 50, inzoneY + 4, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            msg = "Block sending " + itemName
            tmpSlidervalue = 0
            If zoneStr.FindNr(zoneStr.Id(j), 1, -1, -1, -1, -1) > -1 Then tmpSlidervalue = 1
            IO_AddFlag(0 + 400, inzoneY, "", "PICKUP" + zoneStr.Id(j).ToString, 1, 0, tmpSlidervalue, 50 + j, 0)
            IO_AddText(msg, 0 + 450, inzoneY + 4, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            inzoneY = inzoneY + 38

        Next

        inzoneY += 50


        ' Equipment section end

        msg = Helper_TextExtro(3, instance1id)
        ' IO_AddTextAndReturnHeight reports how tall the extro text is, so the cursor moves past
        ' it by that amount.
        inzoneY += IO_AddTextAndReturnHeight(msg, 0, inzoneY, 800, IO_ColNr.Black, IO_FontNr.Regular)


        msg = NewZoneName
        tmpX = 500
        ' The confirm button sits at x 500, 75 pixels above the section headers, above the
        ' right-hand pickup column.
        inzoneY = inzoneY_right - 75
        IO_AddButton("Confirm orders", tmpX, inzoneY, 300, "CONFIRM", 0, 0, firstname, tmpEvent, 4)

    End Sub
End Class
