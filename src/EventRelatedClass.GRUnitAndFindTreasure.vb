' Spawns units and hands out loot for the regime whose turn it is. GetGRUnit creates one unit at a
' given hex. FindTreasure walks every hex that regime owns and reads the integer kept in the hex's
' "treasure" library variable: values between 4000000 and 5000000 spawn a unit whose SF row is the
' value minus 4000000, 3 adds credits to the regime, and the other values from 1 to 99 add
' resources to the zone's location. Both unit paths run the same sequence: create a unit from the
' historical template, read it back at the game's unit counter, set its historical fields, then
' add troops and matching supply items. Reports go only to non-AI regimes, and claimed treasure is
' zeroed on the hex so it pays out once.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Creates a unit for the current turn's regime at hex (ix, iy), attached to HQ hqNr and named
    ''' Namey on both the unit and its historical record. modelTypeId is the row key into the SF
    ''' list; together with the ID of regime 0 it yields the SF type of the unit's only troop.
    ''' </summary>
    Public Sub GetGRUnit(ByVal modelTypeId As Integer, ByVal ix As Integer, ByVal iy As Integer, ByVal hqNr As Integer, ByVal Namey As String)

        Dim stringlistId As Integer
        Dim stringlistIdOnlySF As Integer
        Dim templateId As Integer
        Dim sfType As Integer
        Dim troopQty As Integer
        Dim rgId As Integer
        Dim cId As Integer
        Dim heId As Integer
        Dim unitCode As Integer
        Dim people As Integer

        ' Both lists are resolved by ID from the "SE_Data" library on each call; FindTreasure
        ' resolves the same two lists for its unit branch.
        stringlistId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))

        stringlistIdOnlySF = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 228, 0, 0))

        ' rgId is the ID of the regime whose turn it is; heId is the ID of regime slot 0, which
        ' forms part of the SF lookup key below.
        rgId = game.Data.RegimeObj(game.Data.Turn).ID
        heId = game.Data.RegimeObj(0).ID

        ' templateId holds the regime index for rgId. It is passed as the regime argument to
        ' AddNewUnitBasedOnHistorical and is also used to find the battlegroup template; field 2
        ' of the regime's row is read as a number for Helper_GetPeople.
        templateId = game.HandyFunctionsObj.GetRegimeByID(rgId)
        cId = CInt(Val(game.Data.StringListObj(stringlistId).GetData(0, rgId, 2)))

        unitCode = game.HandyFunctionsObj.GetBattlegroupTemplate(templateId)
        ' Val turns a non-numeric entry into 0, so the SF ID read here can be 0.
        sfType = CInt(Val(game.Data.StringListObj(stringlistIdOnlySF).GetData2(1, modelTypeId, 2, heId, 5)))

        ' The lines below read the new unit at game.Data.UnitCounter, so this call must come first
        ' and no other unit may be added in between.
        game.ProcessingObj.AddNewUnitBasedOnHistorical(ix, iy, 0, templateId, unitCode, -1, -1, True, False, False)

        Dim hisNr As Integer

        Dim UnitCounter As Integer = game.Data.UnitCounter
        ' tempRequestItems is reset to an empty list on the new unit, and the historical record
        ' reached through it gets fixed graphics, battlegroup and his-var values plus the supplied
        ' name.
        game.Data.UnitObj(UnitCounter).tempRequestItems = New SimpleList
        hisNr = game.Data.UnitObj(game.Data.UnitCounter).Historical
        game.Data.HistoricalUnitObj(hisNr).SmallGfx = 68
        game.Data.HistoricalUnitObj(hisNr).BattleGroup = 1
        game.Data.HistoricalUnitObj(hisNr).SetHisVarValue(71, 50)
        game.Data.HistoricalUnitObj(hisNr).SetHisVarValue(72, 10)
        game.Data.HistoricalUnitObj(hisNr).Name = Namey
        game.Data.UnitObj(UnitCounter).HQ = hqNr

        ' A type whose UnitGroup is 0 gets a random troop count from RandyNumber.Next(2, 5); any
        ' other group keeps exactly 1. The SF ID from the list is first converted to a type index,
        ' and every later call uses that index.
        troopQty = 1
        Dim typeId As Integer = game.HandyFunctionsObj.GetSFTypeByID(sfType)
        If game.Data.SFTypeObj(typeId).UnitGroup = 0 Then
            troopQty = DrawMod.RandyNumber.Next(2, 5)
        End If

        ' Helper_GetPeople picks the people value for cId and the chosen type; the constants that
        ' follow are fixed starting values passed by position to AddTroops3, and FindTreasure's
        ' unit branch passes the same set.
        people = Helper_GetPeople(cId, PeopleType.Regular, True, typeId)
        Dim setManaPool As Integer = 10
        Dim etLevel As Integer = 100
        Dim setMorale As Integer = 50
        Dim erLevel As Integer = 100
        Dim setOil As Integer = 0
        Dim setSecretLevel As Integer = 0
        game.HandyFunctionsObj.AddTroops3(UnitCounter, typeId, people, troopQty, setManaPool, etLevel, 0, setMorale, erLevel, 0, setOil, setSecretLevel, -1, 0, 100)

        ' A one-entry list of (typeId, troopQty) is expanded by
        ' Helper_SupplyItemList_ForSFTypeList into items for those troops; entries with weight
        ' zero or below are dropped before the rest is added to the unit's own item list.
        Dim slist As New SimpleList
        slist.Add(typeId, troopQty, 0, 0, 0, 0, 0, True, False)
        Dim requestItems As SimpleList = Helper_SupplyItemList_ForSFTypeList(slist)
        requestItems.removeWeight0orLower()
        game.Data.UnitObj(game.Data.UnitCounter).items.list.AddWeight(requestItems)
        game.Data.UnitObj(game.Data.UnitCounter).Name = Namey

    End Sub

    ''' <summary>
    ''' Each owned hex goes through three checks in order: unit codes (stored, or injected by the
    ''' perk roll), the credits value 3, and resources for values 1 to 99 other than 3. A hex pays
    ''' out only when its "zones" variable names a zone whose leader lookup returns a positive ID,
    ''' and the messages and payouts sit inside a Round &gt; 1 test.
    ''' </summary>
    Public Sub FindTreasure()
        Dim i As Integer
        Dim j As Integer
        Dim mapNr As Integer
        Dim sf As Integer
        Dim rn As Integer
        Dim numTroops As Integer
        Dim people As Integer
        Dim strId As String = "SE_Data"
        Dim troopQty As Integer
        Dim hasTechPerk As Boolean

        Dim stringlistId As Integer
        Dim stringlistIdZones As Integer
        Dim stringlistIdZoneLeaders As Integer
        Dim stringlistIdRegimeVars As Integer
        Dim treasureVarId As Integer
        Dim locationHistoricalId As Integer
        Dim regimeListId As Integer
        Dim sfListId As Integer
        Dim regimeId As Integer
        Dim heId As Integer
        Dim regimeNr As Integer
        Dim templateId As Integer

        Dim curHexSiteValue As Integer
        Dim treasureValue As Integer
        Dim str As String
        Dim nearHexName As String
        Dim treasureId As Integer
        Dim zonesVarId As Integer
        Dim zoneHistoricalId As Integer
        Dim locationName As String
        Dim locationHistoricalByID As Integer
        Dim zoneNameTypeId As Integer
        Dim znId As Integer
        Dim perkVarId As Integer
        Dim freeFolkVarId As Integer
        Dim hexNameVarId As Integer
        Dim hexNameId As Integer

        mapNr = 0

        ' The lists are resolved once per call: zone rows keyed by zone ID give the location ID
        ' and name, the zones list supplies hex names, the leaders list supplies the report's
        ' subject ID, and the regime-variables list holds the credits total.
        stringlistId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strId, 123, 0, 0))
        stringlistIdZones = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strId, 382, 0, 0))
        stringlistIdZoneLeaders = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strId, 196, 0, 0))
        stringlistIdRegimeVars = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(strId, 210, 0, 0))

        ' Per-hex values are read and written through these library-variable IDs, which are looked
        ' up by name in "SE_Data".
        treasureVarId = TGame.Data.FindLibVar("treasure", strId)
        zonesVarId = game.Data.FindLibVar("zones", strId)
        perkVarId = TGame.Data.FindLibVar("perk", strId)
        freeFolkVarId = TGame.Data.FindLibVar("freefolk", strId)
        hexNameVarId = TGame.Data.FindLibVar("hexName", strId)
        hasTechPerk = False
        ' When the current regime has feat 554, the extra unit roll below is tried on every
        ' treasure hex this turn.
        If game.EventRelatedObj.CheckHardHasRegimeFeat(game.Data.RegimeObj(game.Data.Turn).ID, 554) > 0 Then hasTechPerk = True
        ' Both bounds are inclusive, so the loops also visit column MapWidth and row MapHeight;
        ' ownership is tested on map mapNr, which is 0, the same map used for every other hex
        ' access.
        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(mapNr).HexObj(i, j).Regime = game.Data.Turn Then
                    ' In round 1 any positive treasure on an owned hex is wiped and treated as 0,
                    ' so none of the branches below fire for that hex.
                    treasureValue = TGame.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(treasureVarId)
                    If game.Data.Round = 1 And treasureValue > 0 Then
                        TGame.Data.MapObj(0).HexObj(i, j).SetHexLibVarValue(treasureVarId, 0)
                        treasureValue = 0
                    End If
                    ' curHexSiteValue keeps the stored value, so the credits and resource checks
                    ' further down see it even when the perk roll replaced treasureValue with a
                    ' unit code.
                    curHexSiteValue = treasureValue
                    Dim treasureRemains As Boolean = False
                    ' With the perk, a hex holding ordinary treasure (positive and up to 4000000)
                    ' can also yield a unit. Each roll from 1 to 17 maps to a row: 1 and 11–15
                    ' give row 1, 2 and 16–17 give row 2, and 3 to 10 each give one other row, so
                    ' rows 1 and 2 take six and three of the seventeen outcomes.
                    If hasTechPerk = True AndAlso treasureValue <= 4000000 And treasureValue < 5000000 AndAlso treasureValue > 0 Then
                        Dim treasureNr As Integer = -1
                        rn = DrawMod.RandyNumber.Next(1, 18)
                        If rn = 1 Or (rn >= 11 And rn <= 15) Then treasureNr = 1
                        If rn = 2 Or (rn >= 16 And rn <= 17) Then treasureNr = 2
                        If rn = 3 Then treasureNr = 5
                        If rn = 4 Then treasureNr = 32
                        If rn = 5 Then treasureNr = 33
                        If rn = 6 Then treasureNr = 36
                        If rn = 7 Then treasureNr = 51
                        If rn = 8 Then treasureNr = 62
                        If rn = 9 Then treasureNr = 91
                        If rn = 10 Then treasureNr = 73
                        ' Rows 11 and above are cancelled when the hex's landscape type has a move
                        ' cost of 999 or more in slot 2 or slot 5; rows 1, 2 and 5 are never
                        ' cancelled.
                        If treasureNr >= 11 Then
                            sf = game.Data.MapObj(0).HexObj(i, j).LandscapeType

                            If game.Data.LandscapeTypeObj(sf).MoveCost(2) >= 999 Or game.Data.LandscapeTypeObj(sf).MoveCost(5) >= 999 Then treasureNr = -1
                        End If

                        ' A surviving pick becomes the unit code 4000000 + row, e.g. row 33 gives
                        ' 4000033, and treasureRemains stops the unit branch from zeroing the
                        ' hex's real treasure.
                        If treasureNr > -1 Then
                            treasureValue = 4000000 + treasureNr
                            treasureRemains = True
                        End If

                    End If
                    If treasureValue > 4000000 And treasureValue < 5000000 Then
                        ' The hex's "zones" variable is the zone row key; 0 or less means the hex
                        ' gets nothing from this branch.
                        treasureId = TGame.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(zonesVarId)
                        If treasureId > 0 Then
                            hexNameId = TGame.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(hexNameVarId)

                            ' Field 6 of the zone row is a location ID; GetLocationByID turns it
                            ' into a location index, and -1 (also kept when the ID is not
                            ' positive) stops the branch.
                            zoneHistoricalId = CInt(Val(game.Data.StringListObj(stringlistId).GetData(0, treasureId, 6)))
                            locationHistoricalByID = -1
                            If zoneHistoricalId > 0 Then
                                locationHistoricalByID = game.HandyFunctionsObj.GetLocationByID(zoneHistoricalId)
                            End If
                            If locationHistoricalByID > -1 Then
                                locationName = game.Data.StringListObj(stringlistId).GetData(0, treasureId, 7)
                                ' The leader lookup gives the ID used as both the report's subject
                                ' and its extra data; 0 or less skips the message, the unit and
                                ' the clearing of the hex.
                                zoneNameTypeId = CInt(Val(game.Data.StringListObj(stringlistIdZoneLeaders).GetData2(6, 10, 7, treasureId, 0)))
                                If zoneNameTypeId > 0 Then
                                    str = ""
                                    If game.Data.Round > 1 Then
                                        ' The report text is two random phrase picks followed by a
                                        ' place: "in <location>" when the hex is the zone's own
                                        ' location, otherwise "near <hex name> in the Zone
                                        ' <zone>", or the coordinates when the hex has no name,
                                        ' e.g. " in the Zone <zone> on hex 12,7. ".
                                        rn = DrawMod.RandyNumber.Next(0, 4)
                                        If rn = 0 Then str = str & "Our scav teams"
                                        If rn = 1 Then str = str & "Advancing troops"
                                        If rn = 2 Then str = str & "I"
                                        If rn = 3 Then str = str & "My scouts"
                                        str = str & " found "
                                        rn = DrawMod.RandyNumber.Next(0, 4)
                                        If rn = 0 Then str = str & "intact Galactic Republic equipment"
                                        If rn = 1 Then str = str & "ancient and still functional weaponry"
                                        If rn = 2 Then str = str & "operational GR weapons"
                                        If rn = 3 Then str = str & "a sealed silo with intact Galactic Republic equipment"
                                        nearHexName = ""
                                        If hexNameId > 0 Then nearHexName = game.Data.StringListObj(stringlistIdZones).GetData(0, hexNameId, 1)

                                        If game.Data.MapObj(0).HexObj(i, j).Location = locationHistoricalByID Then
                                            str = str & " in " & locationName & ". "


                                        Else

                                            If nearHexName.Length > 0 Then
                                                str = str & " near " & nearHexName & " in the Zone " & locationName & ". "
                                            Else
                                                str = str & " in the Zone " & locationName & " on hex " & i.ToString & "," & j.ToString & ". "
                                            End If

                                        End If


                                        ' These are the same lists and IDs GetGRUnit uses, and the
                                        ' unit is built with the same steps; here its HQ comes
                                        ' from the zone's location and its name from the SF type.
                                        regimeListId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))

                                        sfListId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 228, 0, 0))


                                        regimeId = game.Data.RegimeObj(game.Data.Turn).ID
                                        heId = game.Data.RegimeObj(0).ID

                                        regimeNr = game.HandyFunctionsObj.GetRegimeByID(regimeId)

                                        people = CInt(Val(game.Data.StringListObj(regimeListId).GetData(0, regimeId, 2)))

                                        templateId = game.HandyFunctionsObj.GetBattlegroupTemplate(regimeNr)

                                        ' Example: a value of 4000033 gives row key 33 here,
                                        ' looked up together with regime 0's ID.
                                        sf = CInt(Val(game.Data.StringListObj(sfListId).GetData2(1, treasureValue - 4000000, 2, heId, 5)))

                                        ' The new unit is read back at game.Data.UnitCounter right
                                        ' after this call, so no other unit may be created in
                                        ' between.
                                        game.ProcessingObj.AddNewUnitBasedOnHistorical(i, j, 0, regimeNr, templateId, -1, -1, True, False, False)

                                        Dim hisNr As Integer

                                        Dim UnitCounter As Integer = game.Data.UnitCounter
                                        game.Data.UnitObj(UnitCounter).tempRequestItems = New SimpleList
                                        hisNr = game.Data.UnitObj(UnitCounter).Historical
                                        game.Data.HistoricalUnitObj(hisNr).SmallGfx = 68
                                        game.Data.HistoricalUnitObj(hisNr).BattleGroup = 1
                                        game.Data.HistoricalUnitObj(hisNr).SetHisVarValue(71, 50)
                                        game.Data.HistoricalUnitObj(hisNr).SetHisVarValue(72, 10)

                                        game.Data.UnitObj(UnitCounter).HQ = game.Data.LocObj(locationHistoricalByID).HQ

                                        ' Same troop rule as GetGRUnit: UnitGroup 0 draws a count
                                        ' from Next(2, 5), any other group gets 1.
                                        troopQty = 1
                                        Dim typeId As Integer = game.HandyFunctionsObj.GetSFTypeByID(sf)
                                        If game.Data.SFTypeObj(typeId).UnitGroup = 0 Then
                                            troopQty = DrawMod.RandyNumber.Next(2, 5)
                                        End If

                                        numTroops = Helper_GetPeople(people, PeopleType.Regular, True, typeId)
                                        Dim setManaPool As Integer = 10
                                        Dim etLevel As Integer = 100
                                        Dim setMorale As Integer = 50
                                        Dim erLevel As Integer = 100
                                        Dim setOil As Integer = 0
                                        Dim setSecretLevel As Integer = 0
                                        game.HandyFunctionsObj.AddTroops3(UnitCounter, typeId, numTroops, troopQty, setManaPool,
                                                                          etLevel, 0, setMorale, erLevel, 0, setOil, setSecretLevel, -1, 0, 100)

                                        Dim slist As New SimpleList
                                        slist.Add(typeId, troopQty, 0, 0, 0, 0, 0, True, False)
                                        Dim requestItems As SimpleList = Helper_SupplyItemList_ForSFTypeList(slist)
                                        requestItems.removeWeight0orLower()
                                        game.Data.UnitObj(game.Data.UnitCounter).items.list.AddWeight(requestItems)
                                        game.Data.UnitObj(game.Data.UnitCounter).Name = game.Data.SFTypeObj(typeId).Name

                                        ' The report states troopQty times the type's Ratio, e.g.
                                        ' 3 troops of a type with Ratio 10 are reported as 30.
                                        Dim rk As Integer = troopQty * game.Data.SFTypeObj(typeId).Ratio
                                        str &= "This allowed us to let our reserve Recruits form: " & rk.ToString & " " & game.Data.SFTypeObj(typeId).Name & "."

                                        ' AI regimes still receive the unit; only the report is
                                        ' skipped.
                                        If Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                            Helper_AddDetailedReportPlusData(DetailType.Treasure, zoneNameTypeId, str, -1, zoneNameTypeId)
                                        End If
                                    End If
                                    ' When the perk roll injected the code, the stored ordinary
                                    ' treasure survives so the checks below can still pay it out
                                    ' on this same pass; a stored unit code is cleared once its
                                    ' unit exists.
                                    If Not treasureRemains Then
                                        TGame.Data.MapObj(0).HexObj(i, j).SetHexLibVarValue(treasureVarId, 0)
                                    End If

                                End If
                            End If

                        End If

                    End If

                    ' Restores the stored value so an injected unit code never reaches the credits
                    ' and resource checks.
                    treasureValue = curHexSiteValue
                    ' Value 3 adds credits to the regime's total instead of items to a location.
                    If treasureValue = 3 Then
                        treasureId = TGame.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(zonesVarId)
                        If treasureId > 0 Then
                            hexNameId = TGame.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(hexNameVarId)

                            zoneHistoricalId = CInt(Val(game.Data.StringListObj(stringlistId).GetData(0, treasureId, 6)))
                            locationHistoricalByID = -1
                            If zoneHistoricalId > 0 Then
                                locationHistoricalByID = game.HandyFunctionsObj.GetLocationByID(zoneHistoricalId)
                            End If
                            If locationHistoricalByID > -1 Or 1 = 1 Then
                                locationName = ""
                                zoneNameTypeId = -1
                                If treasureId > 0 Then
                                    zoneNameTypeId = CInt(Val(game.Data.StringListObj(stringlistIdZoneLeaders).GetData2(6, 10, 7, treasureId, 0)))
                                    locationName = game.Data.StringListObj(stringlistId).GetData(0, treasureId, 7)
                                Else
                                    zoneNameTypeId = Helper_GetCharacterId(game.Data.RegimeObj(game.Data.Turn).ID, 8, 0, 0, -1)
                                End If
                                If zoneNameTypeId > 0 Then
                                    str = ""
                                    If game.Data.Round > 1 Then
                                        rn = DrawMod.RandyNumber.Next(0, 4)
                                        If rn = 0 Then str = str & "Our scav teams"
                                        If rn = 1 Then str = str & "Advancing troops"
                                        If rn = 2 Then str = str & "I"
                                        If rn = 3 Then str = str & "My scouts"
                                        str = str & " found "
                                        rn = DrawMod.RandyNumber.Next(0, 4)
                                        If rn = 0 Then str = str & "hidden treasure"
                                        If rn = 1 Then str = str & "ancient storage"
                                        If rn = 2 Then str = str & "a stockpile"
                                        If rn = 3 Then str = str & "a sealed silo"
                                        nearHexName = ""
                                        If hexNameId > 0 Then nearHexName = game.Data.StringListObj(stringlistIdZones).GetData(0, hexNameId, 1)
                                        If treasureId > 0 Then
                                            If game.Data.MapObj(0).HexObj(i, j).Location = locationHistoricalByID Then
                                                str = str & " in " & locationName & ". "
                                            Else
                                                If nearHexName.Length > 0 Then
                                                    str = str & " near " & nearHexName & " in the Zone " & locationName & ". "
                                                Else
                                                    str = str & " in the Zone " & locationName & " on hex " & i.ToString & "," & j.ToString & ". "
                                                End If
                                            End If
                                        Else
                                            str = str & " near Hex " & i.ToString & "," & j.ToString & ". "
                                        End If

                                        If treasureValue = 3 Then
                                            ' Credits come from Helper_RollDice(400, 3); when
                                            ' Next(0, 100) returns below 66 they shrink to a third
                                            ' plus one, e.g. 600 becomes 201, with CInt rounding
                                            ' the third to the nearest whole number and halves
                                            ' going to even.
                                            Dim cred As Integer = Helper_RollDice(400, 3)
                                            If DrawMod.RandyNumber.Next(0, 100) < 66 Then cred = CInt(cred / 3) + 1
                                            str &= cred.ToString & " Credits have been recovered."


                                            ' The regime's "credits" entry is read by regime ID,
                                            ' raised by the roll and written back; Val reads a
                                            ' non-numeric entry as 0, and numTroops only holds the
                                            ' sum here.
                                            numTroops = CInt(Val(game.Data.StringListObj(stringlistIdRegimeVars).GetData2(0, game.Data.RegimeObj(game.Data.Turn).ID, 1, "credits", 2)))
                                            numTroops += cred
                                            game.Data.StringListObj(stringlistIdRegimeVars).SetData2(0, game.Data.RegimeObj(game.Data.Turn).ID, 1, "credits", 2, numTroops, False)
                                        End If
                                        If Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                            Helper_AddDetailedReportPlusData(DetailType.Treasure, zoneNameTypeId, str, -1, zoneNameTypeId)
                                        End If
                                    End If

                                    ' The hex is zeroed whenever a leader ID was found, even for
                                    ' AI regimes, so the credits are paid once.
                                    TGame.Data.MapObj(0).HexObj(i, j).SetHexLibVarValue(treasureVarId, 0)

                                End If

                            End If

                        End If

                    End If

                    ' Values 1 to 99 other than 3 add resources to the zone's location item list;
                    ' the value picks the roll size and the item index, and every value above 6
                    ' shares one Metal payout.
                    If treasureValue > 0 And treasureValue < 100 And treasureValue <> 3 Then

                        treasureId = TGame.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(zonesVarId)

                        If treasureId > 0 Then
                            hexNameId = TGame.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(hexNameVarId)
                            locationHistoricalId = CInt(Val(game.Data.StringListObj(stringlistId).GetData(0, treasureId, 6)))

                            locationHistoricalByID = -1
                            If locationHistoricalId > 0 Then
                                locationHistoricalByID = game.HandyFunctionsObj.GetLocationByID(locationHistoricalId)
                            End If
                            If locationHistoricalByID > -1 Then
                                locationName = game.Data.StringListObj(stringlistId).GetData(0, treasureId, 7)

                                znId = CInt(Val(game.Data.StringListObj(stringlistIdZoneLeaders).GetData2(6, 10, 7, treasureId, 0)))

                                If znId > 0 Then
                                    str = ""
                                    If game.Data.Round > 1 Then
                                        rn = DrawMod.RandyNumber.Next(0, 4)
                                        If rn = 0 Then str = str & "Our scav teams"
                                        If rn = 1 Then str = str & "Advancing troops"
                                        If rn = 2 Then str = str & "I"
                                        If rn = 3 Then str = str & "My scouts"
                                        str = str & " found "
                                        rn = DrawMod.RandyNumber.Next(0, 4)
                                        If rn = 0 Then str = str & "hidden treasure"
                                        If rn = 1 Then str = str & "ancient storage"
                                        If rn = 2 Then str = str & "a stockpile"
                                        If rn = 3 Then str = str & "a sealed silo"
                                        nearHexName = ""
                                        If hexNameId > 0 Then nearHexName = game.Data.StringListObj(stringlistIdZones).GetData(0, hexNameId, 1)

                                        If game.Data.MapObj(0).HexObj(i, j).Location = locationHistoricalByID Then
                                            str = str & " in " & locationName & ". "
                                        Else
                                            If nearHexName.Length > 0 Then
                                                str = str & " near " & nearHexName & " in the Zone " & locationName & ". "
                                            Else
                                                str = str & " in the Zone " & locationName & " on hex " & i.ToString & "," & j.ToString & ". "
                                            End If
                                        End If

                                        ' Each payout rolls with Helper_RollDice and, when Next(0,
                                        ' 100) returns below 66, shrinks to a third plus one, e.g.
                                        ' a Machinery roll of 9 becomes 4; the amount is added as
                                        ' weight to a fixed item index on the location.
                                        If treasureValue = 1 Then
                                            numTroops = Helper_RollDice(5, 3)
                                            If DrawMod.RandyNumber.Next(0, 100) < 66 Then numTroops = CInt(numTroops / 3) + 1
                                            str &= numTroops.ToString & " Machinery has been secured."
                                            game.Data.LocObj(locationHistoricalByID).items.list.AddWeight(13, numTroops, 0, 0, 0, 0, 0, True, False, False)
                                        End If

                                        If treasureValue = 2 Then
                                            numTroops = Helper_RollDice(3, 2)
                                            If DrawMod.RandyNumber.Next(0, 100) < 66 Then numTroops = CInt(numTroops / 3) + 1
                                            str &= numTroops.ToString & " Hi-Tech items have been secured."
                                            game.Data.LocObj(locationHistoricalByID).items.list.AddWeight(14, numTroops, 0, 0, 0, 0, 0, True, False, False)
                                        End If

                                        If treasureValue = 3 Then
                                            Dim cred As Integer = Helper_RollDice(400, 3)
                                            If DrawMod.RandyNumber.Next(0, 100) < 66 Then cred = CInt(cred / 3) + 1
                                            str &= cred.ToString & " Credits have been recovered."


                                            numTroops = CInt(Val(game.Data.StringListObj(stringlistIdRegimeVars).GetData2(0, game.Data.RegimeObj(game.Data.Turn).ID, 1, "credits", 2)))
                                            numTroops += cred
                                            game.Data.StringListObj(stringlistIdRegimeVars).SetData2(0, game.Data.RegimeObj(game.Data.Turn).ID, 1, "credits", 2, numTroops, False)
                                        End If
                                        If treasureValue = 4 Then
                                            numTroops = Helper_RollDice(200, 2)
                                            If DrawMod.RandyNumber.Next(0, 100) < 66 Then numTroops = CInt(numTroops / 3) + 1
                                            str &= numTroops.ToString & " Metal has been secured."
                                            game.Data.LocObj(locationHistoricalByID).items.list.AddWeight(2, numTroops, 0, 0, 0, 0, 0, True, False, False)
                                        End If
                                        If treasureValue = 5 Then
                                            numTroops = Helper_RollDice(200, 3)
                                            If DrawMod.RandyNumber.Next(0, 100) < 66 Then numTroops = CInt(numTroops / 3) + 1
                                            str &= numTroops.ToString & " Fuel has been secured."
                                            game.Data.LocObj(locationHistoricalByID).items.list.AddWeight(1, numTroops, 0, 0, 0, 0, 0, True, False, False)
                                        End If
                                        If treasureValue = 6 Then
                                            numTroops = Helper_RollDice(60, 2)
                                            If DrawMod.RandyNumber.Next(0, 100) < 66 Then numTroops = CInt(numTroops / 3) + 1
                                            str &= numTroops.ToString & " Rare Metals have been secured."
                                            game.Data.LocObj(locationHistoricalByID).items.list.AddWeight(3, numTroops, 0, 0, 0, 0, 0, True, False, False)
                                        End If
                                        ' Values 7 to 99 share this Metal roll,
                                        ' Helper_RollDice(100, 2), which is smaller than the (200,
                                        ' 2) roll for value 4.
                                        If treasureValue > 6 Then
                                            numTroops = Helper_RollDice(100, 2)
                                            If DrawMod.RandyNumber.Next(0, 100) < 66 Then numTroops = CInt(numTroops / 3) + 1
                                            str &= numTroops.ToString & " Metal has been secured."
                                            game.Data.LocObj(locationHistoricalByID).items.list.AddWeight(2, numTroops, 0, 0, 0, 0, 0, True, False, False)
                                        End If
                                        ' Only human regimes get the report; the resources are
                                        ' added either way.
                                        If Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                            Helper_AddDetailedReportPlusData(DetailType.Treasure, znId, str, -1, znId)
                                        End If
                                    End If
                                    ' Clearing sits inside the leader check, so a hex whose zone
                                    ' has no positive leader ID keeps its value and is checked
                                    ' again on later calls.
                                    TGame.Data.MapObj(0).HexObj(i, j).SetHexLibVarValue(treasureVarId, 0)
                                End If
                            End If
                        End If


                    End If
                End If
            Next j
        Next i
    End Sub

End Class
