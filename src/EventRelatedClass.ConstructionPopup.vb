' Builds the hard-coded construction popup for one hex. It works out which hex and zone are
' targeted and reads the regime's culture, admin and tech levels. It then judges whether a new
' city may be founded there and reports road and logistics reach before listing the asset types
' the regime can build. Clicks on tabs and on the founding flag are routed to the event found as
' popupEventId. Whenever RETURNEVENTID, FROMPOPUP or CONSTRTAB is set, the method rebuilds for the
' hex and tab it stored in SE_Present and the UDS keys on the previous draw, not for the current
' map selection. Each listed asset type shows its picture, name, rounds, construction costs,
' per-round inputs and outputs, and either a start button or the reasons it is blocked.
Partial Public Class EventRelatedClass
    Public Sub Hardcoded_Gui_Construction_Popup(ByVal feedback As Integer)
        Dim assetZone, assetTypeId, assetSubType, assetLevel, checkValue, assetY, adminLevel, availableIP As Integer
        Dim selectedTabName As String
        Dim levelType, cityLevel As Integer
        Dim foundingBlocked As Boolean
        Dim constructList As SimpleStringList
        Dim closestCityDistance, cultureLevel, selectedTab As Integer
        Dim tabFound As Boolean = False
        Dim libName As String = "SE_Data"
        Dim constructEventId, otherZoneEventId, unusedEventId, assetInfoEventId, popupEventId, impossibleFlag, characterId, index As Integer
        Dim isRuralHex, ownZone As Boolean
        Dim listIndex As Integer
        Dim noLogistics As Boolean
        Dim roadInfo As Coordinate
        Dim zoneLocationId, locationNr, categoryCount, newCity, uniqueCount, regimeId, roadCost As Integer
        Dim caption, hint, hintList As String
        ' The SE_Present list is resolved first because the ZONE, X and Y keys are both read back
        ' from it and written into it during this method.
        Dim ioListId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim presentListId As Integer = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim presentListNr As Integer = game.HandyFunctionsObj.GetStringListByID(presentListId)
        Dim list166, zoneAssetList, assetTypeList, list196, constructCostList, popupDataList, list168, itemTypeList, list188, zoneDataList, productionInputList, productionOutputList, regimeDataList, list190, constructInputList, cityLevelList As Integer
        ' Each SE_Data table is turned from its library ID into a StringListObj index once, up
        ' front. Every later loop indexes game.Data.StringListObj with these numbers rather than
        ' resolving them again.
        Dim zoneList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 123, 0, 0))
        list188 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 188, 0, 0))
        list190 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 190, 0, 0))
        cityLevelList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 160, 0, 0))
        zoneAssetList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 148, 0, 0))
        constructCostList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 150, 0, 0))
        assetTypeList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 144, 0, 0))
        itemTypeList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 149, 0, 0))
        list166 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 166, 0, 0))
        popupDataList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 169, 0, 0))
        list168 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 168, 0, 0))
        constructInputList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 145, 0, 0))
        productionInputList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 146, 0, 0))
        productionOutputList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 147, 0, 0))
        regimeDataList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 210, 0, 0))
        Dim tmpValue, maxLevel, tmpNr As Integer
        Dim tabCounts As SimpleList
        Dim textColor As IO_ColNr
        Dim techLevel As Integer
        Dim tabList As SimpleList
        Dim posX, posY, textWidth, baseX, baseY, hexX, hexY As Integer
        ' Defaults to the zone of the currently selected map hex. The block below may replace both
        ' this zone and the hex coordinates.
        Dim zoneId As Integer = CInt(CheckLibVarHex(game.SelectX, game.SelectY, libName, "Zones"))

        hexX = game.SelectX
        hexY = game.SelectY
        ' When the popup is redrawn by one of its own controls (a return event, a popup flag or a
        ' tab click), the zone and hex saved in SE_Present on the previous draw are used instead.
        ' This keeps the popup on the same hex even if the map selection has moved since.
        If CInt(Val(CheckUDSKey("RETURNEVENTID", "", 0, 0))) > 0 Or CInt(Val(CheckUDSKey("FROMPOPUP", "", 0, 0))) > 0 Or CInt(Val(CheckUDSKey("CONSTRTAB", "", 0, 0))) > 0 Then
            zoneId = CInt(Val(game.Data.StringListObj(presentListNr).GetData(0, "ZONE", 1)))
            hexX = CInt(Val(game.Data.StringListObj(presentListNr).GetData(0, "X", 1)))
            hexY = CInt(Val(game.Data.StringListObj(presentListNr).GetData(0, "Y", 1)))
        End If

        'newcity
        newCity = CInt(Val(CheckUDSKey("NEWCITY", "", 0, 0)))
        ' Columns 10 and 11 of the zone row give the zone's own centre hex. A centre X of -1 is
        ' treated further down as a zone without a centre, which makes the target hex count as
        ' rural.
        Dim zoneHexX As Integer = CInt(Val(game.Data.StringListObj(zoneList).GetData(0, zoneId, 10)))
        Dim zoneHexY As Integer = CInt(Val(game.Data.StringListObj(zoneList).GetData(0, zoneId, 11)))
        regimeId = game.Data.RegimeObj(game.Data.Turn).id
        ' Distance from the target hex to the nearest other city. A value below 5 rules out
        ' founding a new city.
        closestCityDistance = Helper_GetClosestOtherCity(hexX, hexY)
        ' The three regime levels are read by regime ID and key. They cap the asset level shown in
        ' the header of the tech, civilisation and admin tabs.
        cultureLevel = CInt(Val(game.Data.StringListObj(regimeDataList).GetData2(0, regimeId, 1, "cultureLevel", 2)))
        adminLevel = CInt(Val(game.Data.StringListObj(regimeDataList).GetData2(0, regimeId, 1, "adminLevel", 2)))
        techLevel = CInt(Val(game.Data.StringListObj(regimeDataList).GetData2(0, regimeId, 1, "techLevel", 2)))
        list196 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 196, 0, 0))
        zoneDataList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 204, 0, 0))
        regimeDataList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 210, 0, 0))

        characterId = Helper_GetCharacterId(regimeId, 10, 0, 0, -1)
        ' locationNr stays -1 when the zone row has no location ID. The road and IP checks test
        ' for this before they touch LocObj.
        zoneLocationId = CInt(Val(game.Data.StringListObj(zoneList).GetData(0, zoneId, 6)))
        locationNr = -1
        If zoneLocationId > 0 Then locationNr = game.HandyFunctionsObj.GetLocationByID(zoneLocationId)

        ' Records the zone, regime and round in the popup data list. The following ExecKey calls
        ' persist the target hex so that the restore block above finds it on the next redraw.
        game.Data.StringListObj(popupDataList).SetData(0, "ZONEID", 1, zoneId, False)
        game.Data.StringListObj(popupDataList).SetData(0, "REGIMEID", 1, regimeId, False)
        game.Data.StringListObj(popupDataList).SetData(0, "ROUND", 1, game.Data.Round, False)
        ExecKey(presentListId, "ZONE", zoneId.ToString, "", "")
        ExecKey(presentListId, "X", hexX.ToString, "", "")
        ExecKey(presentListId, "Y", hexY.ToString, "", "")

        isRuralHex = False
        ownZone = True
        ' ownZone decides which event the start buttons call. A zone whose owner in column 8
        ' differs from the current regime routes its buttons to otherZoneEventId.
        If CInt(Val(game.Data.StringListObj(zoneList).GetData(0, zoneId, 8))) <> regimeId Then ownZone = False
        ' A hex without a location is rural. A hex with a location counts as the city hex only
        ' when it is exactly the zone's centre hex; a zone whose centre X is -1 makes it rural
        ' regardless.
        If game.Data.MapObj(0).HexObj(hexX, hexY).Location = -1 Then
            isRuralHex = True
        Else
            If Not (hexX = zoneHexX And hexY = zoneHexY) Or zoneHexX = -1 Then isRuralHex = True
        End If

        ' Event IDs resolved from SE_Present. constructEventId and otherZoneEventId back the start
        ' buttons, assetInfoEventId backs the picture and name click areas, and popupEventId backs
        ' the tabs and the founding flag.
        constructEventId = CheckGetEventByLib("SE_Present", 107, 0, 0)
        otherZoneEventId = CheckGetEventByLib("SE_Present", 535, 0, 0)
        assetInfoEventId = CheckGetEventByLib("SE_Present", 561, 0, 0)
        popupEventId = CheckGetEventByLib("SE_Present", 106, 0, 0)
        unusedEventId = CheckGetEventByLib("SE_Present", 561, 0, 0)
        foundingBlocked = False
        Dim pass, typeRow As Integer
        Dim inPass As Boolean
        Dim drawPass, section As Integer
        Dim headerShown As Boolean
        Dim typeTab, typeRowNr As Integer
        Dim itemId As String
        Dim upgradeBlocked, blocked, inSection As Boolean
        Dim description As String
        Dim blockBlue As Integer
        Dim roundsColor As IO_ColNr
        Dim picSlot, descriptionKey, blockGreen As Integer
        Dim costList As SimpleStringList
        Dim typeLevel As Integer
        Dim typeName As String
        Dim blockRed, rounds As Integer
        Dim picRect As Rectangle
        Dim picIndex As Integer
        Dim reasons() As String
        Dim reasonIndex, costRow As Integer
        Dim costName As String
        Dim costValue, inputRow As Integer
        Dim inputName As String
        Dim inputValue, productionRow As Integer
        Dim productionName As String
        Dim productionValue, outputRow As Integer
        ' Scans the zone asset rows for an asset of this zone standing on the target hex. If that
        ' asset's type has value 3 in column 3 of the asset type list, the hex cannot host the
        ' founding asset of a new city.
        For index = 0 To game.Data.StringListObj(zoneAssetList).Length
            assetZone = CInt(Val(game.Data.StringListObj(zoneAssetList).Data(index, 0)))
            If assetZone = zoneId Then
                assetTypeId = CInt(Val(game.Data.StringListObj(zoneAssetList).Data(index, 1)))
                checkValue = CInt(Val(game.Data.StringListObj(zoneAssetList).Data(index, 3)))
                assetY = CInt(Val(game.Data.StringListObj(zoneAssetList).Data(index, 4)))
                If checkValue = hexX And assetY = hexY Then
                    tmpValue = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetTypeId, 3)))
                    If tmpValue = 3 Then foundingBlocked = True
                End If
            End If
        Next
        ' Marks the popup as open and clears earlier IO elements before anything is drawn. Every
        ' later IO_Add call builds the screen from the top down, with baseY moving down as rows
        ' are added.
        SetUDSKey("POPUP", 1)
        IO_AddClear()
        baseX = 50
        baseY = 20
        textWidth = 800
        If isRuralHex Then
            caption = "Constructing a Rural Asset"
        Else
            caption = "Constructing a City Asset"
        End If

        ' Founding mode overrides the rural or city caption whenever NEWCITY is 1, including when
        ' the flag was ticked on a previous draw.
        If newCity = 1 Then caption = "Founding a New City"
        IO_AddText(caption, baseX, baseY + 11, textWidth, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)
        impossibleFlag = 0
        caption = ""
        tmpValue = Helper_GetClosestOtherCity(hexX, hexY)
        ' Each failed founding condition appends its own line, so several reasons can show at
        ' once. For example, 3 PP and a city 2 hexes away give both the PP line and "Other City
        ' within 2 Hex". Any single failure sets impossibleFlag to 1.
        If game.Data.RegimeObj(game.Data.Turn).ResPts < 5 Then
            impossibleFlag = 1
            caption = caption & "Cannot create new Zone because you do not have sufficient PP. " & vbCrLf
        End If
        If closestCityDistance < 5 Then
            impossibleFlag = 1
            caption = caption & "New City Impossible" & vbCrLf & "(Other City within " & tmpValue.ToString & " Hex)" & vbCrLf
        End If
        If foundingBlocked = True Then
            impossibleFlag = 1
            caption = caption & "Selected Asset Type cannot be used as the founding Asset of a New City." & vbCrLf
        End If
        If isRuralHex = False Then
            impossibleFlag = 1
            caption = caption & "You must select a Rural Hex to Found a new City." & vbCrLf
        End If
        ' An empty caption means every founding check passed, so the tooltip shows the PP cost
        ' note instead.
        If caption = "" Then caption = "Creating a new Zone costs you 5 PP" & vbCrLf
        ' Binds the founding flag to the NEWCITY key with value 1 and to popupEventId. Its tooltip
        ' is the caption assembled above.
        IO_AddFlag(baseX + 840, baseY + 12, caption, "NEWCITY", 1, impossibleFlag, newCity, 1, popupEventId)
        If impossibleFlag = 0 Then
            IO_AddText("Create new Zone [5PP]", baseX + 890, baseY + 12, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        Else
            ' When founding is impossible, founding mode is switched off both locally and in the
            ' UDS key. The construct list below is then built for an ordinary rural or city hex,
            ' and a stale tick does not carry into the next draw.
            newCity = 0
            SetUDSKey("NEWCITY", 0)
            IO_AddText("Create new Zone" & vbCrLf & "is impossible.", baseX + 890, baseY + 5, 250, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        End If
        ' Stores 106 as the return event, the same SE_Present library number used to look up
        ' popupEventId.
        IO_AddHidden("RETURNEVENTID", 106)

        'tab headers
        cityLevel = CInt(Val(game.Data.StringListObj(cityLevelList).GetData2(0, zoneId, 1, "city", 2)))
        uniqueCount = 0
        For index = 0 To game.Data.StringListObj(zoneAssetList).Length
            assetTypeId = CInt(Val(game.Data.StringListObj(zoneAssetList).Data(index, 1)))
            checkValue = CInt(Val(game.Data.StringListObj(assetTypeList).GetData(0, assetTypeId, 3)))
            If checkValue = 1 Then uniqueCount += 1
        Next

        ' In founding mode the list is always requested with the final argument True. Otherwise
        ' that argument is True only for the zone's city hex.
        constructList = New SimpleStringList
        If newCity = 1 Then
            constructList = Helper_GetConstructList(regimeId, hexX, hexY, -1, True, False, True)
        Else
            constructList = Helper_GetConstructList(regimeId, hexX, hexY, -1, True, False, Not isRuralHex)
        End If

        'get dirt road costs
        roadCost = 0
        ' The captions below read roadInfo as follows: x is logistical points out of 100, y is the
        ' hex distance to the network, and data1/data2 is the network hex a road would start from.
        ' A road cost is computed only when the hex lies outside the network (y > 0) and a start
        ' hex was found.
        roadInfo = Helper_RoadTrajectoryProbableLisPoints(9, 800, zoneHexX, zoneHexY, hexX, hexY, 1, True)
        If roadInfo.y > 0 And roadInfo.data1 > -1 Then
            roadCost = Helper_MakeRoad(11, 800, roadInfo.data1, roadInfo.data2, hexX, hexY, 0, True)
        End If
        ' A cost of 999 or more means no road can be built, and the construct list is emptied so
        ' no asset rows are drawn. Below 999 the cost becomes IP at double the raw value; for
        ' example, raw 7 gives Ceiling(0.7 * 20) = 14.
        If roadCost < 999 Then
            roadCost = CInt(Math.Ceiling((roadCost / 10) * 20))
            ' Even with a buildable road, the list is emptied when the zone has no location or
            ' that location has no HQ. There would then be no HQ to pay the IP from.
            If locationNr <= -1 OrElse game.Data.LocObj(locationNr).HQ <= -1 Then constructList = New SimpleStringList
        Else
            roadCost = 999
            constructList = New SimpleStringList
        End If
        ' The zone's own centre hex is given at least 1 logistical point, so it is never reported
        ' as cut off from the network.
        If zoneHexX = hexX And zoneHexY = hexY And roadInfo.x < 1 Then roadInfo.x = 1

        'report dirt road requirements
        availableIP = 0
        ' IP are counted only when a road is needed and the location has an HQ. Otherwise
        ' availableIP stays 0, and that is the value the start-button check later compares
        ' roadCost against.
        If roadCost > 0 And roadCost < 999 AndAlso locationNr > -1 AndAlso game.Data.LocObj(locationNr).HQ > -1 Then
            availableIP = game.Data.UnitObj(game.Data.LocObj(locationNr).HQ).items.list.FindWeight(8, -1, -1, -1, -1, -1)
            textColor = IO_ColNr.GreenDark
            If roadCost > availableIP Then
                textColor = IO_ColNr.RedDark
            End If
            IO_AddText("Dirt Road IP cost: " & roadCost.ToString & "/" & availableIP.ToString, baseX + 470, baseY + 5, 350, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        ElseIf roadCost = 0 Then
            IO_AddText("Hex has Road connection.", baseX + 470, baseY + 5, 350, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        ElseIf roadCost >= 999 Then
            IO_AddText("No Dirt Road possible.", baseX + 470, baseY + 5, 350, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        End If

        'report logistical point requirements
        noLogistics = False
        ' A conquest penalty on the hex overrides every other logistics state. It also zeroes
        ' roadInfo.x and sets noLogistics, which replaces the start buttons with a message.
        If game.Data.MapObj(0).HexObj(hexX, hexY).APPenalty(game.Data.Turn) > 0 Then
            caption = "Hex is just conquered (wait 1 turn)"
            roadInfo.x = 0
            noLogistics = True
            textColor = IO_ColNr.RedDark
        Else
            ' The order of these tests matters. No points means no network. Distance 0 means the
            ' hex is inside the network, shown as limited when it has fewer than 100 points. Any
            ' other distance describes the path to the nearest network hex.
            If roadInfo.x <= 0 Then
                caption = "No Logistical Network to Hex!"
                noLogistics = True
                textColor = IO_ColNr.RedDark
            ElseIf roadInfo.y = 0 Then
                caption = "Hex inside Logistical Network"
                textColor = IO_ColNr.GreenDark
                If roadInfo.x < 100 Then
                    caption = "Limited Logistical.Pts: " & roadInfo.x.ToString & "/100"
                    textColor = IO_ColNr.BlueDark
                End If
            Else
                caption = roadInfo.y.ToString & " Hex (" & roadInfo.data1.ToString & "," & roadInfo.data2.ToString & ") from Log.Network " & roadInfo.x.ToString & "/100"
                textColor = IO_ColNr.BlueDark
            End If
        End If
        IO_AddText(caption, baseX + 470, baseY + 22, 350, textColor, IO_FontNr.Regular, False, False, False, False)

        'tab logic
        baseY += 55
        ' The stored tab is clamped to 1..7 before it is matched against the tabs that actually
        ' have entries.
        selectedTab = CInt(Val(CheckUDSKey("CONSTRTAB", "", 0, 0)))
        If selectedTab > 7 Then selectedTab = 7
        If selectedTab < 1 Then selectedTab = 1
        tabList = New SimpleList
        tabCounts = New SimpleList
        ' Collects the tab number (column 27 of the asset type) of every entry in the first four
        ' sections; a tab value of 0 or less is never listed. Only passes 1 and 2, upgrades and
        ' new projects, add to tabCounts, so the bracketed count covers buildable entries only.
        For pass = 1 To 4
            For listIndex = 0 To constructList.Counter
                typeRow = game.Data.StringListObj(assetTypeList).FindRow(0, constructList.Data1(listIndex))
                assetLevel = CInt(Val(game.Data.StringListObj(assetTypeList).Data(typeRow, 2)))
                checkValue = CInt(Val(game.Data.StringListObj(assetTypeList).Data(typeRow, 3)))
                assetSubType = CInt(Val(game.Data.StringListObj(assetTypeList).Data(typeRow, 14)))
                inPass = False
                ' The flag columns of each entry decide its pass. Data2 = 1 with Data4 = 1 or 0
                ' gives the first two passes; Data2 = 0 with Data3 and Data5 at 0 and Data4 at 0
                ' or 1 gives the next two. The same tests select the sections drawn further down.
                If pass = 1 And constructList.Data2(listIndex) = 1 And constructList.Data4(listIndex) = 1 Then inPass = True
                If pass = 2 And constructList.Data2(listIndex) = 1 And constructList.Data4(listIndex) = 0 Then inPass = True
                If pass = 3 And constructList.Data2(listIndex) = 0 And constructList.Data3(listIndex) = 0 And constructList.Data4(listIndex) = 0 And constructList.Data5(listIndex) = 0 Then inPass = True
                If pass = 4 And constructList.Data2(listIndex) = 0 And constructList.Data3(listIndex) = 0 And constructList.Data4(listIndex) = 1 And constructList.Data5(listIndex) = 0 Then inPass = True
                If pass = 5 And constructList.Data2(listIndex) = 0 And constructList.Data3(listIndex) = 0 And constructList.Data5(listIndex) = 1 Then inPass = True
                tmpValue = CInt(Val(game.Data.StringListObj(assetTypeList).Data(typeRow, 27)))
                If inPass = True And tmpValue > 0 Then
                    tabList.Add(tmpValue, tmpValue, 0, 0, 0, 0, 0, True, False)
                    If pass = 1 Or pass = 2 Then tabCounts.AddWeight(tmpValue, 1, 0, 0, 0, 0, 0, True, False, False)
                End If
            Next
        Next
        ' Sorting makes the tabs appear from left to right in tab-number order.
        tabList.Sort()

        'report
        selectedTabName = ""
        levelType = 1
        ' Runs in two passes. Pass 0 settles the selected tab and adds the unselected tab images.
        ' Pass 1 adds only the highlighted image of the selected tab, after all its neighbours.
        ' Captions are added in both passes.
        For drawPass = 0 To 1
            For index = 0 To tabList.Counter
                tmpValue = tabList.Id(index)
                If drawPass = 0 Then
                    If tmpValue = selectedTab Then tabFound = True
                    ' If the stored tab has no entries, the first larger tab is taken, or the last
                    ' tab if none is larger. For example, stored 3 with tabs 1, 2, 5 selects 5,
                    ' and stored 6 with tabs 1, 2 selects 2. With no tabs at all, selectedTab
                    ' keeps its clamped value.
                    If tabFound = False Then
                        If tmpValue > selectedTab Then
                            selectedTab = tmpValue
                            tabFound = True
                        End If
                        If index = tabList.Counter And selectedTab > tmpValue Then   'failsafe for last option
                            selectedTab = tmpValue
                            tabFound = True
                        End If
                    End If
                End If

                caption = ""
                tmpNr = 0
                ' tmpNr records which regime level caps this tab: 1 for tech, 2 for civilisation
                ' and 3 for admin, as the header below uses them. Tab 7 keeps 0, so it gets no
                ' level cap line.
                If tmpValue = 1 Then
                    caption = "Agriculture"
                    tmpNr = 1
                End If
                If tmpValue = 2 Then
                    caption = "Mining"
                    tmpNr = 1
                End If
                If tmpValue = 3 Then
                    caption = "Energy"
                    tmpNr = 1
                End If
                If tmpValue = 5 Then
                    caption = "Government"
                    tmpNr = 2
                End If
                If tmpValue = 4 Then
                    caption = "Industry"
                    tmpNr = 1
                End If

                If tmpValue = 6 Then
                    caption = "Logistics"
                    tmpNr = 3
                End If

                If tmpValue = 7 Then
                    caption = "Other"
                End If

                If tmpValue = selectedTab Then selectedTabName = caption
                If tmpValue = selectedTab Then levelType = tmpNr
                ' The bracketed count comes from tabCounts; for example, three buildable Mining
                ' entries show "Mining [3]". A tab holding only blocked entries shows [0].
                caption = caption & " [" & tabCounts.FindWeight(tmpValue, -1, -1, -1, -1, -1).ToString & "]"
                ' Tabs are 148 pixels apart; the third tab (index 2) starts at 50 + 296 = 346.
                posX = baseX + index * 148
                posY = baseY
                If tmpValue = selectedTab And drawPass = 1 Then
                    IO_AddTemporaryPic(posX, posY, 168, 35, "shadow/random/pagetabhigh3.png", Color.White, 0, "Click to see " & caption & " category of Assets", popupEventId, "CONSTRTAB", tmpValue)
                ElseIf drawPass = 0 And Not (tmpValue = selectedTab) Then
                    IO_AddTemporaryPic(posX, posY, 168, 35, "shadow/random/pagetab3.png", Color.White, 0, "Click to see " & caption & " category of Assets", popupEventId, "CONSTRTAB", tmpValue)
                End If
                IO_AddTextCenter(caption, posX + 5, posY + 5, 145, IO_ColNr.Black, IO_FontNr.Regular)
            Next
        Next

        baseY += 32
        ' Persists the tab resolved above so the next redraw starts from it.
        ExecKey(presentListId, "CONSTRTAB", selectedTab.ToString, "", "")

        ' The fifth section, for missing technology, is drawn only in debug mode.
        categoryCount = 4
        If Helper_IsDebug() Then categoryCount = 5
        IO_AddTemporaryPic(baseX - 5, baseY, 1068, 34, "shadow/interface/constructpopup4.png", Color.White, 0) 'construction header
        tmpValue = cityLevel
        If levelType = 1 Then maxLevel = techLevel : hint = "Tech Level"
        If levelType = 2 Then maxLevel = cultureLevel : hint = "Civilisation Level"
        If levelType = 3 Then maxLevel = adminLevel : hint = "Admin Level"
        ' The cap shown is the lower of the zone's city level and the regime level for this tab.
        ' For example, city level 3 with tech level 2 gives "max Level II". For tab 7, maxLevel is
        ' never assigned and stays 0, so the line is skipped.
        tmpNr = Math.Min(tmpValue, maxLevel)
        If tmpNr > 0 Then
            IO_AddText(selectedTabName & " Assets max Level " & game.HandyFunctionsObj.GetRomanNumerical(tmpNr).ToString & ". (City max: " & game.HandyFunctionsObj.GetRomanNumerical(tmpValue).ToString & ". " & hint & " max: " & game.HandyFunctionsObj.GetRomanNumerical(maxLevel).ToString & ")", baseX, baseY + 9, textWidth + 280, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            baseY += 34
        End If

        ' Draws the sections in order. Each entry of the selected tab lands in at most one
        ' section, and a section's header is added only before its first entry.
        For section = 1 To categoryCount
            headerShown = False
            For listIndex = 0 To constructList.Counter

                typeRowNr = game.Data.StringListObj(assetTypeList).FindRow(0, constructList.Data1(listIndex))
                typeTab = CInt(Val(game.Data.StringListObj(assetTypeList).Data(typeRowNr, 27)))
                If typeTab = selectedTab Then
                    assetLevel = CInt(Val(game.Data.StringListObj(assetTypeList).Data(typeRowNr, 2)))
                    assetSubType = CInt(Val(game.Data.StringListObj(assetTypeList).Data(typeRowNr, 14)))
                    inSection = False
                    If section = 1 And constructList.Data2(listIndex) = 1 And constructList.Data4(listIndex) = 1 Then inSection = True
                    If section = 2 And constructList.Data2(listIndex) = 1 And constructList.Data4(listIndex) = 0 Then inSection = True
                    If section = 3 And constructList.Data2(listIndex) = 0 And constructList.Data3(listIndex) = 0 And constructList.Data4(listIndex) = 0 And constructList.Data5(listIndex) = 0 Then inSection = True
                    If section = 4 And constructList.Data2(listIndex) = 0 And constructList.Data3(listIndex) = 0 And constructList.Data4(listIndex) = 1 And constructList.Data5(listIndex) = 0 Then inSection = True
                    If section = 5 And constructList.Data2(listIndex) = 0 And constructList.Data3(listIndex) = 0 And constructList.Data5(listIndex) = 1 Then inSection = True
                    itemId = constructList.Id(listIndex)
                    blocked = False
                    If constructList.Data3(listIndex) = 1 Then blocked = True
                    upgradeBlocked = False
                    If constructList.Data4(listIndex) = 1 Then upgradeBlocked = True
                    If inSection = True Then
                        If headerShown = False Then
                            IO_AddTemporaryPic(baseX - 5, baseY, 1068, 34, "shadow/interface/constructpopup4.png", Color.White, 0) 'construction header
                            If section = 1 Then IO_AddText("Upgrades possible:", baseX, baseY + 9, textWidth, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            If section = 2 Then IO_AddText("New construction projects possible:", baseX, baseY + 9, textWidth, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            If section = 3 Then IO_AddText("Currently impossible projects:", baseX, baseY + 9, textWidth, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            If section = 4 Then IO_AddText("Currently impossible upgrade:", baseX, baseY + 9, textWidth, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            If section = 5 Then IO_AddText("Lacking technology for:", baseX, baseY + 9, textWidth, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            baseY += 34 : headerShown = True
                        End If

                        ' Blocked sections get a translucent tint (alpha 64) behind the row and a
                        ' matching colour for the rounds label, yellow, cyan or red by section.
                        If section = 3 Then IO_AddTemporaryPic(baseX, baseY + 4, 1058, 66, "shadow/random/whiteblock3.png", Color.FromArgb(64, 170, 170, 0), 0)
                        If section = 4 Then IO_AddTemporaryPic(baseX, baseY + 4, 1058, 66, "shadow/random/whiteblock3.png", Color.FromArgb(64, 0, 170, 170), 0)
                        If section = 5 Then IO_AddTemporaryPic(baseX, baseY + 4, 1058, 66, "shadow/random/whiteblock3.png", Color.FromArgb(64, 170, 0, 0), 0)
                        If section = 3 Then blockRed = 170 : blockGreen = 170 : blockBlue = 0 : roundsColor = IO_ColNr.YellowDark
                        If section = 4 Then blockRed = 0 : blockGreen = 170 : blockBlue = 170 : roundsColor = IO_ColNr.BlueDark
                        If section = 5 Then blockRed = 170 : blockGreen = 0 : blockBlue = 0 : roundsColor = IO_ColNr.RedDark

                        If section = 1 Or section = 2 Then
                            IO_AddTemporaryPic(baseX - 5, baseY, 1068, 74, "shadow/interface/constructpopup1.png", Color.White, 0) 'construction header
                        Else
                            IO_AddTemporaryPic(baseX - 5, baseY, 1068, 74, "shadow/interface/constructpopup1.png", Color.White, 0) 'construction header
                        End If
                        ' Names longer than 25 characters are cut to 25 characters plus a dot. The
                        ' level is then appended as a Roman numeral when it is above 0.
                        typeName = game.Data.StringListObj(assetTypeList).Data(typeRowNr, 1)
                        If typeName.Length > 25 Then typeName = Left(typeName, 25) & "."
                        typeLevel = CInt(Val(game.Data.StringListObj(assetTypeList).Data(typeRowNr, 2)))
                        If typeLevel > 0 Then typeName = typeName & " " & game.HandyFunctionsObj.GetRomanNumerical(typeLevel)
                        picSlot = CInt(Val(game.Data.StringListObj(assetTypeList).Data(typeRowNr, 8)))
                        descriptionKey = CInt(Val(game.Data.StringListObj(assetTypeList).Data(typeRowNr, 14)))
                        ' The picture is a 133x93 cell cut from a strip, chosen by level capped at
                        ' 5. Level 3 gives x = 1 + 135 * 2 = 271, while level 0 and level 1 both
                        ' give x = 1.
                        picIndex = Math.Min(5, typeLevel)
                        picRect = New Rectangle(1 + 135 * Math.Max(0, picIndex - 1), 11, 133, 93)
                        description = "Asset Description"
                        ' The description comes from column 30 of the asset type row keyed by
                        ' column 14, and only when the list is at least 30 columns wide. Otherwise
                        ' the placeholder text stays.
                        If game.Data.StringListObj(assetTypeList).Width >= 30 Then description = game.Data.StringListObj(assetTypeList).GetData(0, descriptionKey, 30)
                        ' Both the picture and the name open the asset info event with ASSETTYPEID
                        ' set to column 0 of the type row.
                        IO_AddEventPic(picRect, baseX + 18, baseY + 4, 94, 66, picSlot, description & vbCrLf & vbCrLf & "Click for more information on this Asset Type", assetInfoEventId, "ASSETTYPEID", CInt(Val(game.Data.StringListObj(assetTypeList).Data(typeRowNr, 0))), 0)
                        caption = "Start Construction"
                        hint = "Start construction of " & typeName & "."
                        If section = 1 Then
                            caption = "Start Upgrade"
                            hint = "Start upgrading existing Asset to " & typeName & "."
                        End If
                        ' Only the first two sections get an action. A road the HQ cannot pay for
                        ' blocks the action first, then a missing network. Otherwise a button
                        ' sends CHOICE with the type ID, to constructEventId for an own zone or to
                        ' otherZoneEventId for a foreign one.
                        If section <= 2 Then
                            If roadCost > availableIP Then
                                posX = baseX + 770 : posY = baseY + 8
                                caption = "Not enough IP to construct road"
                                IO_AddText(caption, posX + 30, posY + 4, 240, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                                IO_AddEventPic(posX + 30, posY + 4, 240, 50, -1, hintList, -1)
                            ElseIf noLogistics = True Then
                                posX = baseX + 770 : posY = baseY + 8
                                caption = "No Logistical Network to Hex"
                                IO_AddText(caption, posX + 30, posY + 4, 240, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                                IO_AddEventPic(posX + 30, posY + 4, 240, 50, -1, hintList, -1)
                            ElseIf ownZone = True Then
                                IO_AddButton(caption, baseX + 793, baseY, 268, "CHOICE", CInt(Val(game.Data.StringListObj(assetTypeList).Data(typeRowNr, 0))), 0, hint, constructEventId, 4)
                            Else
                                IO_AddButton(caption, baseX + 793, baseY, 268, "CHOICE", CInt(Val(game.Data.StringListObj(assetTypeList).Data(typeRowNr, 0))), 0, hint, otherZoneEventId, 4)
                            End If
                        End If
                        posX = IO_AddTextAndReturnWidth(typeName, baseX + 148, baseY - 2, 400, IO_ColNr.Black, IO_FontNr.SmallerHeader)
                        IO_AddEventPic(baseX + 148, baseY, 335, 30, -1, description & vbCrLf & vbCrLf & "Click for more information on this Asset Type", assetInfoEventId, "ASSETTYPEID", CInt(Val(game.Data.StringListObj(assetTypeList).Data(typeRowNr, 0))), 0)

                        ' For blocked entries, the construct list Id holds reasons separated by
                        ' '#'. The first reason is shown, followed by "..." when more follow, and
                        ' all of them appear as bullets in the tooltip; "A#B" shows "A..." with
                        ' bullets A and B.
                        If (section = 3 Or section = 4 Or section = 5) And constructList.Id(listIndex).Length > 1 Then
                            reasons = constructList.Id(listIndex).Split("#"c)
                            posX = baseX + 770 : posY = baseY + 8
                            caption = reasons(0)
                            hint = ""
                            hintList = "• " & reasons(0)
                            For reasonIndex = 1 To reasons.GetUpperBound(0)
                                hint = hint & reasons(reasonIndex) & vbCrLf
                                hintList += vbCrLf + "• " + reasons(reasonIndex)
                            Next
                            If hint.Length > 0 Then caption = caption & "..."
                            IO_AddText(caption, posX + 30, posY + 4, 240, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                            IO_AddEventPic(posX + 30, posY + 4, 240, 50, -1, hintList, -1)
                        End If
                        'material inputs
                        costList = New SimpleStringList
                        ' Construction cost rows match on the type ID in column 0, and only
                        ' positive amounts in column 3 count. Column 1 picks how column 2 is read:
                        ' 1 as a name, 2 as an item type ID whose name comes from itemTypeList,
                        ' and 3 as a named value.
                        For costRow = 0 To game.Data.StringListObj(constructCostList).Length
                            If CInt(Val(game.Data.StringListObj(constructCostList).Data(costRow, 0))) = CInt(Val(game.Data.StringListObj(assetTypeList).Data(typeRowNr, 0))) Then
                                If CInt(Val(game.Data.StringListObj(constructCostList).Data(costRow, 3))) > 0 Then
                                    If CInt(Val(game.Data.StringListObj(constructCostList).Data(costRow, 1))) = 1 Then
                                        costList.Add(game.Data.StringListObj(constructCostList).Data(costRow, 2), CInt(Val(game.Data.StringListObj(constructCostList).Data(costRow, 3))), 1, GetEventPicSlotFor(0, "", game.Data.StringListObj(constructCostList).Data(costRow, 2)), CInt(Val(game.Data.StringListObj(constructCostList).Data(costRow, 3))), 0, CInt(Val(game.Data.StringListObj(constructCostList).Data(costRow, 3))), True, False)
                                    ElseIf CInt(Val(game.Data.StringListObj(constructCostList).Data(costRow, 1))) = 2 Then
                                        costList.Add(game.Data.StringListObj(itemTypeList).GetData(0, game.Data.StringListObj(constructCostList).Data(costRow, 2), 1), CInt(Val(game.Data.StringListObj(constructCostList).Data(costRow, 3))), 2, GetEventPicSlotFor(CInt(Val(game.Data.StringListObj(constructCostList).Data(costRow, 2))), "", ""), CInt(Val(game.Data.StringListObj(constructCostList).Data(costRow, 3))), CInt(Val(game.Data.StringListObj(constructCostList).Data(costRow, 3))), 0, True, False)
                                    ElseIf CInt(Val(game.Data.StringListObj(constructCostList).Data(costRow, 1))) = 3 Then
                                        costName = game.Data.StringListObj(constructCostList).Data(costRow, 2) : costValue = CInt(Val(game.Data.StringListObj(constructCostList).Data(costRow, 3)))
                                        ' Worker points are shown as "Workers" scaled by 100, so 4
                                        ' becomes 400.
                                        If costName.ToLower = "workerpoints" Then costName = "Workers" : costValue = costValue * 100
                                        costList.Add(costName, costValue, 3, GetEventPicSlotFor(0, game.Data.StringListObj(constructCostList).Data(costRow, 2), ""), costValue, costValue, 0, True, False)
                                    End If
                                End If
                            End If
                        Next
                        costList.SortOnData5()

                        posX = baseX + 150 : posY = baseY + 35
                        ' Rounds come from column 13. Each cost icon uses the pic slot stored in
                        ' Data2 and advances posX by 26 plus the width of its number, so the row
                        ' grows to fit.
                        rounds = CInt(Val(game.Data.StringListObj(assetTypeList).Data(typeRowNr, 13)))
                        caption = rounds.ToString & " Rnds:"
                        tmpNr = IO_AddTextAndReturnWidth(caption, posX - 2, posY + 5, 260, roundsColor, IO_FontNr.Regular)
                        IO_AddEventPic(posX - 2, posY, tmpNr, 30, -1, "The number of Rounds it will take to construct this Asset Type." + vbCrLf + "Every round you'll need to pay the construction costs listed.", -1)
                        posX += tmpNr : posX += 0
                        maxLevel = posX
                        For index = 0 To costList.Counter
                            hint = costList.Id(index) & " construction costs"
                            IO_AddEventPic(posX, posY + 10, 32, 16, costList.Data2(index), hint, -1)
                            posX += 26 : tmpValue = costList.Weight(index) : caption = tmpValue.ToString
                            posX += IO_AddTextAndReturnWidth(caption, posX, posY + 5, 60, IO_ColNr.Black, IO_FontNr.Regular)
                            posX += 0
                        Next
                        posX = maxLevel + (costList.Counter + 1) * 70
                        'input requirements
                        costList = New SimpleStringList
                        ' The per-round input row combines construction input rows, matched on the
                        ' type ID, with production input rows, matched on the type's column 11.
                        ' The production inputs are added through AddWeight.
                        For inputRow = 0 To game.Data.StringListObj(constructInputList).Length
                            If CInt(Val(game.Data.StringListObj(constructInputList).Data(inputRow, 0))) = CInt(Val(game.Data.StringListObj(assetTypeList).Data(typeRowNr, 0))) Then
                                If CInt(Val(game.Data.StringListObj(constructInputList).Data(inputRow, 3))) > 0 Then
                                    If CInt(Val(game.Data.StringListObj(constructInputList).Data(inputRow, 1))) = 1 Then
                                        costList.Add(game.Data.StringListObj(constructInputList).Data(inputRow, 2), CInt(Val(game.Data.StringListObj(constructInputList).Data(inputRow, 3))), 1, GetEventPicSlotFor(0, "", game.Data.StringListObj(constructInputList).Data(inputRow, 2)), CInt(Val(game.Data.StringListObj(constructInputList).Data(inputRow, 3))), 0, CInt(Val(game.Data.StringListObj(constructInputList).Data(inputRow, 3))), True, False)
                                    ElseIf CInt(Val(game.Data.StringListObj(constructInputList).Data(inputRow, 1))) = 2 Then
                                        costList.Add(game.Data.StringListObj(itemTypeList).GetData(0, game.Data.StringListObj(constructInputList).Data(inputRow, 2), 1), CInt(Val(game.Data.StringListObj(constructInputList).Data(inputRow, 3))), 2, GetEventPicSlotFor(CInt(Val(game.Data.StringListObj(constructInputList).Data(inputRow, 2))), "", ""), CInt(Val(game.Data.StringListObj(constructInputList).Data(inputRow, 3))), 0, CInt(Val(game.Data.StringListObj(constructInputList).Data(inputRow, 3))), True, False)
                                    ElseIf CInt(Val(game.Data.StringListObj(constructInputList).Data(inputRow, 1))) = 3 Then
                                        inputName = game.Data.StringListObj(constructInputList).Data(inputRow, 2) : inputValue = CInt(Val(game.Data.StringListObj(constructInputList).Data(inputRow, 3)))
                                        If inputName.ToLower = "workerpoints" Then inputName = "Workers" : inputValue = inputValue * 100
                                        costList.Add(inputName, inputValue, 3, GetEventPicSlotFor(0, game.Data.StringListObj(constructInputList).Data(inputRow, 2), ""), inputValue, 0, inputValue, True, False)
                                    End If
                                End If
                            End If
                        Next

                        For productionRow = 0 To game.Data.StringListObj(productionInputList).Length
                            If CInt(Val(game.Data.StringListObj(productionInputList).Data(productionRow, 1))) = CInt(Val(game.Data.StringListObj(assetTypeList).Data(typeRowNr, 11))) Then
                                If CInt(Val(game.Data.StringListObj(productionInputList).Data(productionRow, 4))) > 0 Then
                                    If CInt(Val(game.Data.StringListObj(productionInputList).Data(productionRow, 2))) = 1 Then
                                        costList.AddWeight(game.Data.StringListObj(productionInputList).Data(productionRow, 3), CInt(Val(game.Data.StringListObj(productionInputList).Data(productionRow, 4))), 1, GetEventPicSlotFor(0, "", game.Data.StringListObj(productionInputList).Data(productionRow, 3)), CInt(Val(game.Data.StringListObj(productionInputList).Data(productionRow, 4))), 0, CInt(Val(game.Data.StringListObj(productionInputList).Data(productionRow, 4))), True, False)
                                    ElseIf CInt(Val(game.Data.StringListObj(productionInputList).Data(productionRow, 2))) = 2 Then
                                        costList.AddWeight(game.Data.StringListObj(itemTypeList).GetData(0, game.Data.StringListObj(productionInputList).Data(productionRow, 3), 1), CInt(Val(game.Data.StringListObj(productionInputList).Data(productionRow, 4))), 2, GetEventPicSlotFor(CInt(Val(game.Data.StringListObj(productionInputList).Data(productionRow, 3))), "", ""), CInt(Val(game.Data.StringListObj(productionInputList).Data(productionRow, 4))), 0, CInt(Val(game.Data.StringListObj(productionInputList).Data(productionRow, 4))), True, False)
                                    ElseIf CInt(Val(game.Data.StringListObj(productionInputList).Data(productionRow, 2))) = 3 Then
                                        productionName = game.Data.StringListObj(productionInputList).Data(productionRow, 3) : productionValue = CInt(Val(game.Data.StringListObj(productionInputList).Data(productionRow, 4)))
                                        If productionName.ToLower = "workerpoints" Then productionName = "Workers" : productionValue = productionValue * 100
                                        costList.AddWeight(productionName, productionValue, 3, GetEventPicSlotFor(0, game.Data.StringListObj(productionInputList).Data(productionRow, 3), ""), productionValue, 0, productionValue, True, False)
                                    End If
                                End If
                            End If
                        Next
                        costList.SortOnData5()

                        posX = baseX + 540 : posY = baseY + 2
                        For index = 0 To costList.Counter
                            hint = costList.Id(index) & " production costs per round (input)"
                            IO_AddEventPic(posX, posY + 10, 32, 16, costList.Data2(index), hint, -1)
                            posX += 26 : tmpValue = costList.Weight(index) : caption = tmpValue.ToString
                            posX += IO_AddTextAndReturnWidth(caption, posX, posY + 5, 60, IO_ColNr.Black, IO_FontNr.Regular)
                            posX += 0
                        Next

                        'material productions
                        posX = baseX + 550 : posY = baseY + 35
                        costList = New SimpleStringList
                        ' Outputs match the type's column 11 against column 0 of the output list,
                        ' and column 2 selects the kind. Kind 4 is shown only for the two codes
                        ' handled below; any other kind-4 code is left out.
                        For outputRow = 0 To game.Data.StringListObj(productionOutputList).Length
                            If CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 0))) = CInt(Val(game.Data.StringListObj(assetTypeList).Data(typeRowNr, 11))) Then
                                If CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 4))) > 0 Then
                                    If CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 2))) = 1 Then
                                        costList.Add(game.Data.StringListObj(productionOutputList).Data(outputRow, 3), CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 4))), 1, GetEventPicSlotFor(0, "", game.Data.StringListObj(productionOutputList).Data(outputRow, 3)), CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 4))), 0, CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 4))), True, False)
                                    ElseIf CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 2))) = 2 Then
                                        costList.Add(game.Data.StringListObj(itemTypeList).GetData(0, game.Data.StringListObj(productionOutputList).Data(outputRow, 3), 1), CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 4))), 2, GetEventPicSlotFor(CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 3))), "", ""), CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 4))), 0, CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 4))), True, False)
                                    ElseIf CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 2))) = 3 Then
                                        costList.Add(game.Data.StringListObj(productionOutputList).Data(outputRow, 3), CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 4))), 3, GetEventPicSlotFor(0, game.Data.StringListObj(productionOutputList).Data(outputRow, 3), ""), CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 4))), 0, CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 4))), True, False)
                                    ElseIf CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 2))) = 4 And CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 3))) = 801 Then
                                        costList.Add("Truck AP Extension", CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 4))), 3, GetEventPicSlotFor(0, game.Data.StringListObj(productionOutputList).Data(outputRow, 3), ""), CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 4))), 0, CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 4))), True, False)
                                    ElseIf CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 2))) = 4 And CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 3))) = 802 Then
                                        costList.Add("Rail AP Extension", CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 4))), 3, GetEventPicSlotFor(0, game.Data.StringListObj(productionOutputList).Data(outputRow, 3), ""), CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 4))), 0, CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 4))), True, False)
                                    ElseIf CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 2))) = 5 Then
                                        costList.Add(game.Data.StringListObj(productionOutputList).Data(outputRow, 3), CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 4))), 3, GetEventPicSlotFor(0, game.Data.StringListObj(productionOutputList).Data(outputRow, 3), ""), CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 4))), 0, CInt(Val(game.Data.StringListObj(productionOutputList).Data(outputRow, 4))), True, False)
                                    End If
                                End If
                            End If
                        Next
                        costList.SortOnData5()

                        posX = baseX + 540 : posY = baseY + 38
                        For index = 0 To costList.Counter
                            hint = costList.Id(index) & " production per round (output)"
                            IO_AddEventPic(posX, posY + 10, 32, 16, costList.Data2(index), hint, -1)
                            posX += 26 : tmpValue = costList.Weight(index) : caption = tmpValue.ToString
                            posX += IO_AddTextAndReturnWidth(caption, posX, posY + 5, 60, IO_ColNr.Black, IO_FontNr.Regular)
                            posX += 0
                        Next

                        ' Each entry takes 74 pixels of height, matching the row background drawn
                        ' for it.
                        baseY += 74

                    End If
                End If
            Next
        Next
        ' The footer closes the list after the last section.
        IO_AddTemporaryPic(baseX - 5, baseY, 1068, 4, "shadow/interface/constructpopup3.png", Color.White, 0) 'footer

        baseX = 50 : baseY += 100
        IO_AddText(" " & vbCrLf & vbCrLf, baseX, baseY, textWidth, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        game.HandyFunctionsObj.RedimTempValue(9999, Nothing)
        constructEventId = CheckGetEventByLib("SE_Present", 107, 0, 0)
        ' The EXIT button sends CHOICE 0 to the construct event, which is looked up again just
        ' above.
        IO_AddButton("EXIT", 960, 55, 140, "CHOICE", 0, 0, "Abort", constructEventId, 0)
    End Sub
End Class
