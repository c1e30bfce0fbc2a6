' Carries out two confirmed GUI choices: delivering newly produced replacement troops to an HQ or
' unit, and moving items or subformations between HQs and supply zones. Both methods read the
' player's choices from UDS keys and look up game data in string lists. They copy the shared
' move-prediction matrices game.EditObj.TempValue(0) and TempCameFrom(0) before running path
' predictions, then write the copies back, so later code sees the matrices as they were. Each
' method charges logistics points along the route with LIS_RemovePointsFromTrajectory, may lose
' part of the shipment to the route penalty from Air_GetRandomizedRoundingDam, and moves the items
' or troops. It then writes a result message and sets game.EditObj.UDSinputCounter to -1.
Partial Public Class EventRelatedClass

    Public Sub Hardcoded_Gui_ReplacementTroops_Commence(ByVal feedback As Integer)
        Dim EventStringListName As String
        EventStringListName = "SE_Data"
        Dim stringlistid As Integer
        stringlistid = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim stringlistprevious As Integer
        stringlistprevious = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim stringlistpresent As Integer
        ' CheckStringlistID returns a list ID and GetStringListByID turns it into an index into
        ' game.Data.StringListObj; every list below is found with this same two-step lookup.
        stringlistpresent = game.HandyFunctionsObj.GetStringListByID(stringlistprevious)
        'Alternatives
        Dim stringlistid_terrain As Integer
        stringlistid_terrain = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringListName, 123, 0, 0))
        Dim stringlistid_troopicons As Integer
        stringlistid_troopicons = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringListName, 160, 0, 0))
        Dim stringlistid_unittypes As Integer
        stringlistid_unittypes = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringListName, 148, 0, 0))
        Dim stringlistid_tactics As Integer
        stringlistid_tactics = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringListName, 144, 0, 0))
        Dim stringlistid_tacticalarmies As Integer
        stringlistid_tacticalarmies = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringListName, 149, 0, 0))
        Dim stringlistid_replacementtypes As Integer
        stringlistid_replacementtypes = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringListName, 166, 0, 0))
        Dim stringlistid_renamentrules As Integer
        stringlistid_renamentrules = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringListName, 225, 0, 0))
        Dim stringlistid_replacementdatabase As Integer
        stringlistid_replacementdatabase = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringListName, 228, 0, 0))
        Dim stringlistid_managpeople As Integer
        stringlistid_managpeople = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringListName, 143, 0, 0))
        Dim regimentid As Integer
        ' The ID of the regime whose turn it is; several lists below key their rows by it.
        regimentid = game.Data.RegimeObj(game.Data.Turn).id

        Dim playerselectedmp As Integer
        ' Manpower pool choice, read from column 2 of the row keyed by the regime ID;
        ' Helper_GetPeople turns it into the people of the new troops.
        playerselectedmp = Val(game.Data.StringListObj(stringlistid_managpeople).GetData(0, regimentid, 2))

        Dim helper_transfered_mp As Integer = -1
        'LOAD
        Dim playerselectedunit As Integer
        ' CHOICE is the row key into the replacement database; only values above 0 lead to a
        ' delivery, and SLIDER1 is the number of subformations ordered.
        playerselectedunit = Val(CheckUDSKey("CHOICE", "", 0, 0))
        Dim playerchosen_amount As Integer
        playerchosen_amount = Val(CheckUDSKey("SLIDER1", "", 0, 0))
        Dim playerprefered_airbridge As Integer
        playerprefered_airbridge = Val(CheckUDSKey("AIRBRIDGE_MODE", "", 0, 0))
        ' Negative values become 0; only a value of 1 turns on the airbridge preference in the air
        ' variant of MakeMovePredictionLIS.
        If playerprefered_airbridge < 0 Then playerprefered_airbridge = 0
        'LOAD CONTINUE
        Dim sourceshq As Integer
        sourceshq = Val(CheckUDSKey("SHQNR", "", 0, 0))
        Dim sourceunit As Integer
        ' UNR above -1 means the troops go to that unit rather than straight to the SHQ chosen in
        ' SHQNR.
        sourceunit = Val(CheckUDSKey("UNR", "", 0, 0))

        ' HQ position stored in the presentation list; if it matches the SHQ's hex it replaces the
        ' landing coordinate picked further down.
        Dim hqx As Integer = Val(game.Data.StringListObj(stringlistpresent).GetData(0, "X", 1))
        Dim hqy As Integer = Val(game.Data.StringListObj(stringlistpresent).GetData(0, "Y", 1))

        'Determine Transferstypes
        Dim shqnr As Integer
        Dim transferstarget As Integer
        shqnr = -1
        transferstarget = -1
        ' On the unit path shqnr climbs at most two HQ levels. For example, a unit under HQ 12,
        ' which sits under HQ 3, gives shqnr 3, and a unit whose HQ has no HQ gives that HQ.
        ' Without a unit, target and SHQ are both SHQNR.
        If sourceunit > -1 Then
            transferstarget = sourceunit
            If game.Data.UnitObj(sourceunit).HQ > -1 Then
                shqnr = game.Data.UnitObj(sourceunit).HQ
                If game.Data.UnitObj(shqnr).HQ > -1 Then
                    shqnr = game.Data.UnitObj(shqnr).HQ
                End If
            End If
        Else
            transferstarget = sourceshq
            shqnr = sourceshq
        End If

        ' BACKUPSKIP is set here and added again as a hidden IO field after the result text.
        SetUDSKey("BACKUPSKIP", 1)
        IO_AddClear()
        'check laws

        Dim sstringlistid_laws As Integer
        sstringlistid_laws = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(EventStringListName, 388, 0, 0))

        Dim advancedsupportlaw As Integer
        Dim caliber245mm As Integer
        ' FindRow2 on the laws list matches column 1 to the law number and column 0 to the regime;
        ' a positive result counts as the law being in force.
        advancedsupportlaw = Val(game.Data.StringListObj(sstringlistid_laws).FindRow2(1, 566, 0, regimentid))
        caliber245mm = Val(game.Data.StringListObj(sstringlistid_laws).FindRow2(1, 572, 0, regimentid))

        Dim paradrop As Integer
        paradrop = 0
        If game.EventRelatedObj.Helper_HasLaw(202, regimentid) = True Then paradrop = 1


        'DATA
        Dim artype_sftypeid As Integer
        Dim item_name As String
        Dim newsfamount As Integer
        Dim sftcounter As Integer
        Dim current_people_per_sf As Integer
        Dim transferredsfs As Integer

        Dim transfersrows As Integer
        Dim sfid5_amount As Integer
        Dim sf As Integer
        Dim itemcount As Integer
        Dim itemweight As Integer
        Dim artillerygun_items As Integer
        Dim artilleryammo_items As Integer
        Dim fuelammo_items As Integer
        Dim vehicle_items As Integer
        Dim barrel_items As Integer
        Dim fuelbarrel_items As Integer
        Dim parts_items As Integer
        Dim sf_itemsum As SimpleList
        Dim sf_itemsum_excludestrategicweight As SimpleList
        Dim sqrootdistance As Integer
        Dim helper_required_ls_airbridge As Boolean
        Dim terrainx As Integer
        Dim terrainy As Integer
        Dim coord As Coordinate
        ' Everything up to the final counter reset needs a positive CHOICE; otherwise nothing is
        ' delivered and no text is written.
        If playerselectedunit > 0 Then
            transfersrows = game.Data.StringListObj(stringlistid_replacementdatabase).FindRow(0, playerselectedunit)


            ' Columns of the database row: 0 subformation amount, 1 item count, 2 item weight, 3
            ' display name, 4 an extra amount, 5 the SF type ID that GetSFTypeByID turns into an
            ' index.
            newsfamount = Val(game.Data.StringListObj(stringlistid_replacementdatabase).Data(transfersrows, 0))
            itemcount = Val(game.Data.StringListObj(stringlistid_replacementdatabase).Data(transfersrows, 1))
            item_name = game.Data.StringListObj(stringlistid_replacementdatabase).Data(transfersrows, 3)
            itemweight = Val(game.Data.StringListObj(stringlistid_replacementdatabase).Data(transfersrows, 2))
            sfid5_amount = Val(game.Data.StringListObj(stringlistid_replacementdatabase).Data(transfersrows, 4))
            sf = Val(game.Data.StringListObj(stringlistid_replacementdatabase).Data(transfersrows, 5))
            artype_sftypeid = game.HandyFunctionsObj.GetSFTypeByID(sf)

            ' SFTypeVar 61 to 67 hold how many of each item one subformation of this type needs;
            ' they are summed per item key below.
            artillerygun_items = game.Data.SFTypeObj(artype_sftypeid).SFTypeVar(61)
            artilleryammo_items = game.Data.SFTypeObj(artype_sftypeid).SFTypeVar(62)
            fuelammo_items = game.Data.SFTypeObj(artype_sftypeid).SFTypeVar(63)
            vehicle_items = game.Data.SFTypeObj(artype_sftypeid).SFTypeVar(64)
            barrel_items = game.Data.SFTypeObj(artype_sftypeid).SFTypeVar(65)
            fuelbarrel_items = game.Data.SFTypeObj(artype_sftypeid).SFTypeVar(66)
            parts_items = game.Data.SFTypeObj(artype_sftypeid).SFTypeVar(67)

            sf_itemsum = New SimpleList
            sf_itemsum_excludestrategicweight = New SimpleList
            ' sf_itemsum gathers what the SHQ must pay, keyed by item type, still per single
            ' subformation at this point.
            sf_itemsum.AddWeight(9, artillerygun_items, 0, 0, 0, 0, 9, True, False, False)
            sf_itemsum.AddWeight(2, artilleryammo_items, 0, 0, 0, 0, 2, True, False, False)
            sf_itemsum.AddWeight(8, fuelammo_items, 0, 0, 0, 0, 8, True, False, False)
            sf_itemsum.AddWeight(13, vehicle_items, 0, 0, 0, 0, 13, True, False, False)
            sf_itemsum.AddWeight(14, barrel_items, 0, 0, 0, 0, 14, True, False, False)
            sf_itemsum.AddWeight(4, fuelbarrel_items, 0, 0, 0, 0, 3, True, False, False)
            sf_itemsum.AddWeight(3, parts_items, 0, 0, 0, 0, 3, True, False, False)

            'Upgrade strategic transfer with parameters:
            If shqnr <> sourceshq Then
                Dim newamount As Integer
                Dim newitemcategory As Integer
                newitemcategory = game.Data.SFTypeObj(artype_sftypeid).SFTypeVar(45)
                newamount = game.Data.SFTypeObj(artype_sftypeid).SFTypeVar(52)
                If newamount > 0 Then sf_itemsum.Add(newitemcategory, newamount, 0, 0, 0, 0, newitemcategory, True, False)
                ' The second list receives only these extras. They are still taken from the SHQ
                ' through sf_itemsum, and this list is handed to the receiving unit after
                ' delivery.
                If newamount > 0 Then sf_itemsum_excludestrategicweight.Add(newitemcategory, newamount, 0, 0, 0, 0, newitemcategory, True, False)
                newitemcategory = game.Data.SFTypeObj(artype_sftypeid).SFTypeVar(47)
                newamount = game.Data.SFTypeObj(artype_sftypeid).SFTypeVar(53)
                If newamount > 0 Then sf_itemsum.Add(newitemcategory, newamount, 0, 0, 0, 0, newitemcategory, True, False)
                If newamount > 0 Then sf_itemsum_excludestrategicweight.Add(newitemcategory, newamount, 0, 0, 0, 0, newitemcategory, True, False)
                newitemcategory = game.Data.SFTypeObj(artype_sftypeid).SFTypeVar(50)
                newamount = game.Data.SFTypeObj(artype_sftypeid).SFTypeVar(54)
                If newamount > 0 Then sf_itemsum.Add(newitemcategory, newamount, 0, 0, 0, 0, newitemcategory, True, False)
                If newamount > 0 Then sf_itemsum_excludestrategicweight.Add(newitemcategory, newamount, 0, 0, 0, 0, newitemcategory, True, False)

            End If
            ' Drops entries with weight 0 or less, so item types this subformation does not need
            ' are neither charged nor shown.
            sf_itemsum.removeWeight0orLower()


            ' Scales per-subformation amounts to the order size: 2 guns per subformation with
            ' SLIDER1 at 3 gives 6.
            For sftcounter = 0 To sf_itemsum.Counter
                sf_itemsum.Weight(sftcounter) = sf_itemsum.Weight(sftcounter) * playerchosen_amount
            Next
            For sftcounter = 0 To sf_itemsum_excludestrategicweight.Counter
                sf_itemsum_excludestrategicweight.Weight(sftcounter) = sf_itemsum_excludestrategicweight.Weight(sftcounter) * playerchosen_amount
            Next

            sf_itemsum.SortOnData5()

            Dim orighischool As Integer
            Dim tempsqrootvalue As Integer
            sqrootdistance = 0
            helper_required_ls_airbridge = False
            orighischool = 0
            tempsqrootvalue = 0

            ' MakeMovePrediction2 and MakeMovePredictionLIS below overwrite the shared matrices,
            ' so they are copied here and written back after the result text.
            Dim tempValue As MapMatrix2
            Dim tempCameFrom As MapMatrix2Coordinate
            tempValue = New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
            tempCameFrom = New MapMatrix2Coordinate(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
            For terrainx = 0 To game.Data.MapObj(0).MapWidth
                For terrainy = 0 To game.Data.MapObj(0).MapHeight
                    tempValue.Value(terrainx, terrainy) = game.EditObj.TempValue(0).Value(terrainx, terrainy)
                    tempCameFrom.Value(terrainx, terrainy) = game.EditObj.TempCameFrom(0).Value(terrainx, terrainy)
                Next
            Next

            Dim currenthischool As Integer
            Dim simplecoordlist As CoordList
            Dim transportrange As Integer
            Dim tempticks As Integer
            Dim tempvalue1 As Integer
            Dim tempvalue2 As Integer
            Dim tempvalue3 As Integer
            Dim required_points As Integer
            Dim airbridgededuction_required_mp_airbridge As Single
            If sourceunit > -1 Then
                ' The landing search and point charge happen only when the unit is not on its
                ' SHQ's hex; a unit on the same hex gets its troops with no route cost or loss.
                If game.Data.UnitObj(sourceunit).X <> game.Data.UnitObj(shqnr).X Or game.Data.UnitObj(sourceunit).Y <> game.Data.UnitObj(shqnr).Y Then 'only if the starting location is not the same
                    helper_required_ls_airbridge = True
                    currenthischool = game.Data.UnitObj(sourceunit).Historical
                    simplecoordlist = New CoordList
                    ' Historical variables 71 and 72 give transport range and ticks; the
                    ' prediction runs to twice the range so the falloff band below can be scored.
                    transportrange = game.Data.HistoricalUnitObj(currenthischool).GiveHisVarValue(71)
                    tempticks = game.Data.HistoricalUnitObj(currenthischool).GiveHisVarValue(72)
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, tempticks, 0, transportrange * 2, game.Data.UnitObj(sourceunit).X, game.Data.UnitObj(sourceunit).Y, game.Data.UnitObj(sourceunit).Map, False, True, False, True, False, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0!, 0, 0, False, 0, -1)
                    ' The unit's own hex is always a candidate with score 100.
                    simplecoordlist.AddCoord(game.Data.UnitObj(sourceunit).X, game.Data.UnitObj(sourceunit).Y, 0, 0, 100)
                    For terrainx = 0 To game.Data.MapObj(0).MapWidth
                        For terrainy = 0 To game.Data.MapObj(0).MapHeight
                            ' After the prediction, TempValue holds the move cost to each hex;
                            ' only hexes with a positive cost are examined.
                            If game.EditObj.TempValue(0).Value(terrainx, terrainy) > 0 Then
                                tempvalue1 = game.EditObj.TempValue(0).Value(terrainx, terrainy)
                                tempticks = 0
                                tempvalue2 = tempticks

                                tempvalue3 = 0
                                ' The score is 100 within transportrange and falls linearly to 0
                                ' at twice the range; range 10 and a value of 15 would give 100 -
                                ' 50 = 50. Here tempvalue2 is 0, so the first branch applies
                                ' whenever transportrange is 0 or more.
                                If tempvalue2 <= transportrange Then
                                    tempvalue3 = 100
                                ElseIf tempvalue2 < transportrange * 2 Then
                                    tempvalue3 = 100 - CInt((100 * (tempvalue2 - transportrange)) / transportrange)
                                End If
                                ' Only hexes whose move cost is within transportrange become
                                ' landing candidates.
                                If tempvalue1 <= transportrange Then
                                    simplecoordlist.AddCoord(terrainx, terrainy, 0, 100, tempvalue3)
                                End If

                            End If
                        Next
                    Next
                    ' Builds the logistics prediction from the SHQ. This replaces TempValue and
                    ' TempCameFrom again, and the penalty read below comes from this result.
                    If game.EventRelatedObj.Helper_AirEnabled() = True Then
                        game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(shqnr).X, game.Data.UnitObj(shqnr).Y, game.Data.UnitObj(shqnr).Map, -1, False, False, True, 0, 999, playerprefered_airbridge = 1, False, False, -1)
                    Else
                        game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(shqnr).X, game.Data.UnitObj(shqnr).Y, game.Data.UnitObj(shqnr).Map, -1, False, False, False, 0, 999, False, False, False, -1)
                    End If
                    ' Picks the best candidate hex to receive the supply; coord.onmap tells
                    ' whether one was found.
                    coord = game.ProcessingObj.LIS_GetUnitBestCoordinate(simplecoordlist, 0, False, -1, -1)


                    If hqx = game.Data.UnitObj(shqnr).X And hqy = game.Data.UnitObj(shqnr).Y Then
                        coord.x = hqx
                        coord.y = hqy
                        coord.onmap = True


                    End If

                    sqrootdistance = 0
                    If coord.onmap = True Then
                        ' Lowest logistics points on the route between the chosen hex and the SHQ;
                        ' values under 1 are cut to 0.
                        sqrootdistance = game.ProcessingObj.LIS_GetLowestPointsOnTrajectory(coord.x, coord.y, game.Data.UnitObj(shqnr).X, game.Data.UnitObj(shqnr).Y, True, 0, 1)
                    End If
                    If sqrootdistance < 1 Then sqrootdistance = 0

                    If game.EventRelatedObj.Helper_AirEnabled() = True Or game.EventRelatedObj.Helper_NavyEnabled Then
                        ' TempCameFrom at the unit's hex now holds the LIS result. Its penalty
                        ' becomes tempsqrootvalue, which sets the in-transit losses below.
                        orighischool = game.EditObj.TempCameFrom(0).Value(game.Data.UnitObj(sourceunit).X, game.Data.UnitObj(sourceunit).Y).data2
                        tempsqrootvalue = game.EditObj.TempCameFrom(0).Value(game.Data.UnitObj(sourceunit).X, game.Data.UnitObj(sourceunit).Y).penalty
                    End If


                End If
            End If

            If helper_required_ls_airbridge = True And sourceunit > -1 Then
                ' Route cost is order size times the type's Weight2: 4 subformations of Weight2 3
                ' take 12 points off the trajectory.
                required_points = (playerchosen_amount * game.Data.SFTypeObj(artype_sftypeid).Weight2)
                If coord.onmap = True Then
                    ' Charges from the chosen landing hex, or from the unit's own hex when no
                    ' landing hex was found.
                    game.ProcessingObj.LIS_RemovePointsFromTrajectory(coord.x, coord.y, required_points, -1, 1, 1)
                Else
                    game.ProcessingObj.LIS_RemovePointsFromTrajectory(game.Data.UnitObj(sourceunit).X, game.Data.UnitObj(sourceunit).Y, required_points, -1, 1, 1)
                End If
            End If

            If sourceunit > -1 Then
                ' The unit's cached subformation bitmap is disposed because its troops are about
                ' to change; it is set to Nothing after disposal.
                If Not IsNothing(game.Data.UnitObj(sourceunit).tempSFTypeBitmap) Then
                    game.Data.UnitObj(sourceunit).tempSFTypeBitmap.Dispose()
                    game.Data.UnitObj(sourceunit).tempSFTypeBitmap = Nothing
                End If
            End If

            ' Ratio is how many items one subformation stands for; the message multiplies counts
            ' by it.
            current_people_per_sf = game.Data.SFTypeObj(artype_sftypeid).Ratio
            helper_transfered_mp = Helper_GetPeople(playerselectedmp, PeopleType.Green, True, artype_sftypeid)

            transferredsfs = playerchosen_amount
            Dim inflightdamage_amount As Integer

            inflightdamage_amount = 0

            If tempsqrootvalue > 0 Then
                ' The route penalty gives a randomised number of subformations lost on the way,
                ' taken from the delivered count.
                inflightdamage_amount = game.HandyFunctionsObj.Air_GetRandomizedRoundingDam(playerchosen_amount, tempsqrootvalue)
                transferredsfs = transferredsfs - inflightdamage_amount
            End If


            Dim transferredshqrdn As Integer
            transferredshqrdn = 0
            ' Law bonuses add up to at most 35. The value goes into the AddTroops3 argument slot
            ' that the transfer method fills with the subformation's Xp.
            If advancedsupportlaw > 0 Then transferredshqrdn = transferredshqrdn + 15
            If caliber245mm > 0 Then transferredshqrdn = transferredshqrdn + 10
            If paradrop > 0 Then transferredshqrdn = transferredshqrdn + 10



            ' AddTroops3 runs only if at least one subformation survived the route.
            If transferredsfs > 0 Then game.HandyFunctionsObj.AddTroops3(transferstarget, artype_sftypeid, helper_transfered_mp, transferredsfs, transferredshqrdn, 50, 0, 50, -1, 0, 0, 0, -1, 0, 100)

            Dim tempsfid As Integer
            Dim returnedbarrel_items As Integer
            Dim barrel_items_adder As Single
            'remove the temp sfitems 
            game.Data.UnitObj(shqnr).items.list.RemoveWeight(sf_itemsum)

            ' tempsfid is the value FindWeight returns for item key 9 in the scaled list; call it
            ' n for the return below.
            tempsfid = sf_itemsum.FindWeight(9, -1, -1, -1, -1, -1)
            returnedbarrel_items = 0
            If tempsfid > 0 And (game.Data.SFTypeObj(artype_sftypeid).SFTypeVar(68) > 1) Then
                ' n - n/var68 items come back with random rounding. For n = 10 and var68 = 4: 10 -
                ' 2.5 = 7.5, floor 7, and with chance 0.5 it becomes 8.
                barrel_items_adder = tempsfid - CSng(tempsfid / game.Data.SFTypeObj(artype_sftypeid).SFTypeVar(68))
                returnedbarrel_items = Math.Floor(barrel_items_adder)
                barrel_items_adder = barrel_items_adder - returnedbarrel_items
                If barrel_items_adder > 0 Then
                    If Rnd() < barrel_items_adder Then returnedbarrel_items = returnedbarrel_items + 1
                End If
                ' At least one of the key 9 items stays used up, since the return is capped at n -
                ' 1.
                If returnedbarrel_items >= tempsfid Then returnedbarrel_items = tempsfid - 1
                If returnedbarrel_items > 0 Then game.Data.UnitObj(shqnr).items.list.AddWeight(9, returnedbarrel_items, 0, 0, 0, 0, 0, True, False, False)
            End If

            If inflightdamage_amount > 0 Then
                ' The extras shrink by the share that arrived: 4 of 5 subformations gives factor
                ' 0.8, so 10 items become 8.
                airbridgededuction_required_mp_airbridge = transferredsfs / playerchosen_amount
                For sftcounter = 0 To sf_itemsum_excludestrategicweight.Counter
                    sf_itemsum_excludestrategicweight.Weight(sftcounter) = sf_itemsum_excludestrategicweight.Weight(sftcounter) * airbridgededuction_required_mp_airbridge
                Next
            End If
            ' The extras go to the target unit only when some troops arrived, so a total loss
            ' hands over nothing.
            If transferredsfs > 0 Then game.Data.UnitObj(transferstarget).items.list.AddWeight(sf_itemsum_excludestrategicweight)

            '############# gui START
            Dim currentx As Integer
            Dim currenty As Integer
            Dim screenwidth As Integer
            Dim dataC As String
            currentx = 50
            currenty = 35
            screenwidth = 800

            dataC = "PRODUCTION DELIVERED"
            IO_AddText(dataC, currentx - 5, currenty, screenwidth, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)
            currenty = currenty + 45
            ' Counts are shown in items, subformations times Ratio, not in subformations.
            dataC = "Produced " + (transferredsfs * current_people_per_sf).ToString + " " + item_name + " and delivered them to " + game.Data.UnitObj(transferstarget).Name + "."
            If inflightdamage_amount > 0 Then
                dataC = dataC + " Lost " & (inflightdamage_amount * current_people_per_sf).ToString & " " + item_name + " in transit."
            End If
            If returnedbarrel_items > 0 Then
                ' The count is printed with "00" appended, so 8 returned items read as 800
                ' Manpower.
                dataC = dataC + " Freed up " & returnedbarrel_items.ToString & "00 Manpower after deployment was finished and returned them to SHQ."
            End If

            IO_AddText(dataC, currentx - 5, currenty, screenwidth, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddHidden("BACKUPSKIP", 1)
            ' Writes back the copies taken before the predictions, so other code sees the matrices
            ' as they were.
            For terrainx = 0 To game.Data.MapObj(0).MapWidth
                For terrainy = 0 To game.Data.MapObj(0).MapHeight
                    game.EditObj.TempValue(0).Value(terrainx, terrainy) = tempValue.Value(terrainx, terrainy)
                    game.EditObj.TempCameFrom(0).Value(terrainx, terrainy) = tempCameFrom.Value(terrainx, terrainy)
                Next
            Next
        End If

        ' Resets the UDS input counter on every path, including when CHOICE was not positive.
        game.EditObj.UDSinputCounter = -1
    End Sub
    ''' <summary>
    ''' Moves a chosen item amount or a number of subformations from a source SHQ to a target SHQ,
    ''' into a zone, or out of a zone. It charges route points, applies random losses and reports
    ''' the outcome through a vidcom message from a character.
    ''' </summary>
    Public Sub Hardcoded_Gui_Transfer_Commence(ByVal feedback As Integer)

        Dim EventStringListName As String
        EventStringListName = "SE_Data"
        Dim regimentid As Integer
        Dim playerselectedmp As Integer
        Dim stringlistid As Integer
        Dim stringlistid_zone As Integer
        stringlistid = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim stringlistprevious As Integer
        stringlistprevious = CheckStringlistID("SE_Present", 165, 0, 0)
        Dim stringlistpresent As Integer
        stringlistpresent = game.HandyFunctionsObj.GetStringListByID(stringlistprevious)

        'Alternatives
        stringlistid_zone = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringListName, 123, 0, 0))
        Dim stringlistid_troopicons As Integer
        stringlistid_troopicons = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringListName, 160, 0, 0))
        Dim stringlistid_managpeople As Integer
        Dim stringlistid_transferchoice As Integer

        stringlistid_transferchoice = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(EventStringListName, 149, 0, 0))
        regimentid = game.Data.RegimeObj(game.Data.Turn).id
        playerselectedmp = Val(game.Data.StringListObj(stringlistid_managpeople).GetData(0, regimentid, 2))
        Dim helper_transfered_mp As Integer = -1

        'LOAD
        Dim playerselectedquit As Integer
        ' QUIT above 0 cancels the transfer at the check after the IO clear.
        playerselectedquit = Val(CheckUDSKey("QUIT", "", 0, 0))
        'LOAD CONTINUE

        Dim playerselectedsourceshq As Integer
        Dim playerselectedtargetshq As Integer
        Dim playerselectedtransferzone As Integer
        Dim playerselectedtransferzone2 As Integer
        Dim playerselected_itemchoice As Integer
        Dim playerselected_itemsliderchoice As Integer
        Dim playerselected_uniqueSFchoice As Integer
        Dim playerselected_uniqueSFsliderchoice As Integer

        playerselectedsourceshq = Val(CheckUDSKey("SOURCESHQ", "", 0, 0))
        playerselectedtargetshq = Val(CheckUDSKey("TARGETSHQ", "", 0, 0))
        playerselectedtransferzone = Val(CheckUDSKey("FROMZONE", "", 0, 0))
        ' FROMZONE names a zone to take items from, TOZONE a zone to deliver to; both are row keys
        ' into the zone list.
        playerselectedtransferzone2 = Val(CheckUDSKey("TOZONE", "", 0, 0)) 'between magazine/deposit/etc
        playerselected_itemchoice = Val(CheckUDSKey("ITEMCHOICE", "", 0, 0))
        playerselected_itemsliderchoice = 0
        ' Each choice has its own slider key, such as ITEMSLIDER_9 for item choice 9, so the
        ' amount read belongs to the picked option.
        If playerselected_itemchoice > 0 Then playerselected_itemsliderchoice = Val(CheckUDSKey("ITEMSLIDER_" & playerselected_itemchoice.ToString, "", 0, 0))
        playerselected_uniqueSFchoice = Val(CheckUDSKey("SFCHOICE", "", 0, 0))

        playerselected_uniqueSFsliderchoice = 0
        If playerselected_uniqueSFchoice > 0 Then playerselected_uniqueSFsliderchoice = Val(CheckUDSKey("SFSLIDER_" & playerselected_uniqueSFchoice.ToString, "", 0, 0))

        Dim transferredsfs As Integer
        IO_AddClear()
        'Contra condition
        If playerselectedquit > 0 Or (playerselected_itemsliderchoice < 1 And playerselected_uniqueSFsliderchoice < 1) Then Exit Sub
        Dim charid_comment As Integer
        Dim charid_general As Integer
        Dim regid As Integer
        regid = game.Data.RegimeObj(game.Data.Turn).id

        ' Type 4 looks up the general tied to the source SHQ's historical unit; type 8 is the
        ' fallback when none is found.
        charid_general = Helper_GetCharacterId(regid, 4, game.Data.HistoricalUnitObj(game.Data.UnitObj(playerselectedsourceshq).Historical).ID, 0, -1)

        'Event
        charid_comment = charid_general
        If charid_comment = -1 Then
            charid_comment = Helper_GetCharacterId(regid, 8, -1, -1, -1)
        End If

        Dim transferzone As String
        transferzone = "?"
        Dim zoneid As Integer
        ' FROMZONE takes priority over TOZONE for the zone name (column 7) and its location ID
        ' (column 6).
        If playerselectedtransferzone > 0 Then
            transferzone = game.Data.StringListObj(stringlistid_zone).GetData(0, playerselectedtransferzone, 7)
            zoneid = Val(game.Data.StringListObj(stringlistid_zone).GetData(0, playerselectedtransferzone, 6))
        ElseIf playerselectedtransferzone2 > 0 Then
            transferzone = game.Data.StringListObj(stringlistid_zone).GetData(0, playerselectedtransferzone2, 7)
            zoneid = Val(game.Data.StringListObj(stringlistid_zone).GetData(0, playerselectedtransferzone2, 6))
        End If

        Dim zonelocationid As Integer = -1
        Dim zonelocx As Integer = -1
        Dim zonelocy As Integer = -1
        ' The zone's map location is resolved only for a positive zone ID; without one the zone
        ' coordinates stay -1.
        If zoneid > 0 Then
            zonelocationid = game.HandyFunctionsObj.GetLocationByID(zoneid)
            zonelocx = game.Data.LocObj(zonelocationid).X
            zonelocy = game.Data.LocObj(zonelocationid).Y
        End If

        Dim rowfindzone2 As Integer
        rowfindzone2 = 0
        If playerselectedtransferzone2 > 0 Then rowfindzone2 = game.Data.StringListObj(stringlistid_zone).FindRow(0, playerselectedtransferzone2)
        If playerselectedtransferzone > 0 Then rowfindzone2 = game.Data.StringListObj(stringlistid_zone).FindRow(0, playerselectedtransferzone)

        'DATA
        Dim pathtotaleindamage As Integer
        Dim vehiclepenalty_air As Integer
        Dim vehiclepenalty_naval As Integer
        Dim maxfuncheck As Integer
        Dim tempdestroyedhelper As Boolean
        pathtotaleindamage = 0
        tempdestroyedhelper = False
        tempdestroyedhelper = True 'concluded


        'Backuplist; to reset values.
        Dim tempValue As MapMatrix2
        Dim tempCameFrom As MapMatrix2Coordinate
        Dim terrainx As Integer
        Dim terrainy As Integer
        ' Copies of the shared prediction matrices, written back after the transfer because
        ' MakeMovePredictionLIS below overwrites them.
        tempValue = New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        tempCameFrom = New MapMatrix2Coordinate(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        For terrainx = 0 To game.Data.MapObj(0).MapWidth
            For terrainy = 0 To game.Data.MapObj(0).MapHeight
                tempValue.Value(terrainx, terrainy) = game.EditObj.TempValue(0).Value(terrainx, terrainy)
                tempCameFrom.Value(terrainx, terrainy) = game.EditObj.TempCameFrom(0).Value(terrainx, terrainy)
            Next
        Next

        Dim tempsqrootvalue As Integer
        Dim orighischool As Integer
        Dim backupedgedamage As Integer
        Dim lost_amount As Integer
        Dim itemin3 As String
        Dim tempvalueweight As Integer
        Dim regularpathcalculation As Integer
        Dim transfersamearcanetroop As Boolean
        Dim item_amount As Integer
        Dim currentx As Integer
        Dim currenty As Integer
        Dim screenwidth As Integer
        Dim dataC As String
        Dim targetx As Integer
        Dim targety As Integer

        regularpathcalculation = 1
        ' With air enabled, SFTypeVar 22 of the chosen subformation's type is passed to the air
        ' variant of the prediction from the source SHQ.
        If game.EventRelatedObj.Helper_AirEnabled() = True Then
            regularpathcalculation = game.Data.SFTypeObj(game.Data.SFObj(playerselected_uniqueSFchoice).Type).SFTypeVar(22)
            game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(playerselectedsourceshq).X, game.Data.UnitObj(playerselectedsourceshq).Y, game.Data.UnitObj(playerselectedsourceshq).Map, -1, False, False, True, regularpathcalculation, 999, False, False, False, -1)

        Else
            game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(playerselectedsourceshq).X, game.Data.UnitObj(playerselectedsourceshq).Y, game.Data.UnitObj(playerselectedsourceshq).Map, -1, False, False, False, 0, 999, False, False, False, -1)

        End If
        ' The route ends at the target SHQ when one was chosen, otherwise at the zone's location.
        If playerselectedtargetshq > 0 Then
            targetx = game.Data.UnitObj(playerselectedtargetshq).X
            targety = game.Data.UnitObj(playerselectedtargetshq).Y
        Else
            targetx = zonelocx
            targety = zonelocy
        End If

        orighischool = 0
        vehiclepenalty_air = 0
        vehiclepenalty_naval = 0
        If game.EventRelatedObj.Helper_AirEnabled() = True Or game.EventRelatedObj.Helper_NavyEnabled = True Then
            ' TempCameFrom at the target holds the route penalty, which later sets the random
            ' losses.
            orighischool = game.EditObj.TempCameFrom(0).Value(targetx, targety).data2
            vehiclepenalty_air = game.EditObj.TempCameFrom(0).Value(targetx, targety).penalty
        End If

        If game.EventRelatedObj.Helper_NavyEnabled = True Then
            ' Any sea hex on the route sets the naval flag; the item branch uses it to force a
            ' route cost of at least 1.
            If game.ProcessingObj.LIS_HasSeaHexOnTrajectory(targetx, targety, game.Data.UnitObj(playerselectedsourceshq).X, game.Data.UnitObj(playerselectedsourceshq).Y, False) = True Then
                vehiclepenalty_naval = 1
            End If
        End If

        If playerselected_itemsliderchoice > 0 Then
            ' Column 3 of the item choice row is passed to the trajectory check in mode 4.
            maxfuncheck = Val(game.Data.StringListObj(stringlistid_transferchoice).GetData(0, playerselected_itemchoice, 3))

            pathtotaleindamage = game.ProcessingObj.LIS_GetLowestPointsOnTrajectory(targetx, targety, game.Data.UnitObj(playerselectedsourceshq).X, game.Data.UnitObj(playerselectedsourceshq).Y, True, 4, maxfuncheck)
        Else
            pathtotaleindamage = game.ProcessingObj.LIS_GetLowestPointsOnTrajectory(targetx, targety, game.Data.UnitObj(playerselectedsourceshq).X, game.Data.UnitObj(playerselectedsourceshq).Y, True, 0, 1)
        End If

        If pathtotaleindamage < 0 Then
            pathtotaleindamage = 0
        End If
        transfersamearcanetroop = False
        ' A target on the source SHQ's own hex clears every route penalty, so the transfer goes on
        ' as a local move.
        If targetx = game.Data.UnitObj(playerselectedsourceshq).X And targety = game.Data.UnitObj(playerselectedsourceshq).Y Then
            transfersamearcanetroop = True
            pathtotaleindamage = 999999
            orighischool = 0
            vehiclepenalty_air = 0
            vehiclepenalty_naval = 0
        End If
        If playerselected_itemsliderchoice > 0 Then
            backupedgedamage = Val(game.Data.StringListObj(stringlistid_transferchoice).GetData(0, playerselected_itemchoice, 3))

            ' An item type with no listed route cost still costs 1 per item when the route has air
            ' or sea legs.
            If backupedgedamage < 1 And orighischool > 0 Then backupedgedamage = 1
            If backupedgedamage < 1 And vehiclepenalty_naval > 0 Then backupedgedamage = 1

            itemin3 = game.Data.StringListObj(stringlistid_transferchoice).GetData(0, playerselected_itemchoice, 1)
            ' Points charged are amount times per-item cost: 20 items at cost 2 take 40 points.
            tempvalueweight = (playerselected_itemsliderchoice * backupedgedamage)
            game.ProcessingObj.LIS_RemovePointsFromTrajectory(targetx, targety, tempvalueweight, -1, 4, backupedgedamage)

            lost_amount = game.HandyFunctionsObj.Air_GetRandomizedRoundingDam(playerselected_itemsliderchoice, vehiclepenalty_air)
            transferredsfs = playerselected_itemsliderchoice - lost_amount
            ' Destination order: target SHQ first, then delivery to a zone, then retrieval from a
            ' zone. The sender always loses the full slider amount while the receiver gets only
            ' the survivors.
            If playerselectedtargetshq > 0 Then
                game.Data.UnitObj(playerselectedsourceshq).items.list.RemoveWeight(playerselected_itemchoice, playerselected_itemsliderchoice, 0, 0, 0, 0, 0, True, False, True)
                ' Removes entries left at 0 or less after the deduction.
                game.Data.UnitObj(playerselectedsourceshq).items.list.removeWeight0orLower()
                game.Data.UnitObj(playerselectedtargetshq).items.list.AddWeight(playerselected_itemchoice, transferredsfs, 0, 0, 0, 0, 0, True, False, False)

            ElseIf playerselectedtransferzone2 > 0 Then 'deliver to zone
                game.Data.UnitObj(playerselectedsourceshq).items.list.RemoveWeight(playerselected_itemchoice, playerselected_itemsliderchoice, 0, 0, 0, 0, 0, True, False, True)
                game.Data.UnitObj(playerselectedsourceshq).items.list.removeWeight0orLower()
                game.Data.LocObj(zonelocationid).items.list.AddWeight(playerselected_itemchoice, transferredsfs, 0, 0, 0, 0, 0, True, False, False)
            ElseIf playerselectedtransferzone > 0 Then 'Retrieve from zone
                game.Data.LocObj(zonelocationid).items.list.RemoveWeight(playerselected_itemchoice, playerselected_itemsliderchoice, 0, 0, 0, 0, 0, True, False, True)
                game.Data.LocObj(zonelocationid).items.list.removeWeight0orLower()
                game.Data.UnitObj(playerselectedsourceshq).items.list.AddWeight(playerselected_itemchoice, transferredsfs, 0, 0, 0, 0, 0, True, False, False)

            End If


            currentx = 50
            currenty = 35
            screenwidth = 800

            dataC = "TRANSFER SUCCESFUL"
            IO_AddText(dataC, currentx - 5, currenty, screenwidth, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)
            currenty = currenty + 45
            item_amount = transferredsfs
            ' Item types 9 and 12 are shown multiplied by 100, so 3 transferred read as 300.
            If playerselected_itemchoice = 9 Or playerselected_itemchoice = 12 Then
                item_amount = transferredsfs * 100
            End If
            If playerselectedtargetshq > 0 Then

                dataC = "Transferred " & item_amount & " " & itemin3 & " to " & game.Data.UnitObj(playerselectedtargetshq).Name + "."
            ElseIf playerselectedtransferzone2 > 0 Then
                dataC = "Transferred " & item_amount & " " & itemin3 & " to " & transferzone + "."
            ElseIf playerselectedtransferzone > 0 Then
                dataC = "Transferred " & item_amount & " " & itemin3 & " from " & transferzone & " to " & game.Data.UnitObj(playerselectedsourceshq).Name + "."
            End If
            If lost_amount > 0 Then
                dataC = dataC + " Lost " + lost_amount.ToString + " Items during transfer."
            End If
            If playerselectedtransferzone > 0 Then
                ' For retrieval, type 10 looks up the character tied to the source zone, again
                ' falling back to type 8.
                charid_comment = Helper_GetCharacterId(regid, 10, playerselectedtransferzone, -1, -1)
            End If
            If charid_comment = -1 Then
                charid_comment = Helper_GetCharacterId(regid, 8, -1, -1, -1)
            End If
            charid_comment = charid_comment
        ElseIf playerselected_uniqueSFsliderchoice > 0 Then

            ' Weight2 of the subformation type is the route cost per subformation.
            tempsqrootvalue = game.Data.SFTypeObj(game.Data.SFObj(playerselected_uniqueSFchoice).Type).Weight2
            itemin3 = game.Data.SFTypeObj(game.Data.SFObj(playerselected_uniqueSFchoice).Type).Name
            tempvalueweight = (playerselected_uniqueSFsliderchoice * tempsqrootvalue)

            ' Charges the route ending at the target SHQ's hex; this branch always reads the
            ' target SHQ.
            game.ProcessingObj.LIS_RemovePointsFromTrajectory(game.Data.UnitObj(playerselectedtargetshq).X, game.Data.UnitObj(playerselectedtargetshq).Y, tempvalueweight, -1, 1, 1)

            lost_amount = game.HandyFunctionsObj.Air_GetRandomizedRoundingDam(playerselected_uniqueSFsliderchoice, vehiclepenalty_air)
            transferredsfs = playerselected_uniqueSFsliderchoice - lost_amount
            ' The new troops keep the source subformation's people, Xp, Rdn and Mor, plus the
            ' source SHQ's SupplyConsume value.
            game.HandyFunctionsObj.AddTroops3(playerselectedtargetshq, game.Data.SFObj(playerselected_uniqueSFchoice).Type, game.Data.SFObj(playerselected_uniqueSFchoice).People, transferredsfs, game.Data.SFObj(playerselected_uniqueSFchoice).Xp, game.Data.SFObj(playerselected_uniqueSFchoice).Rdn, 0, game.Data.SFObj(playerselected_uniqueSFchoice).Mor, game.Data.UnitObj(playerselectedsourceshq).SupplyConsume, 0, 0, 0, -1, 0, 100)
            ' The sender gives up the full slider count, including subformations lost in transit.
            game.HandyFunctionsObj.RemoveTroops(playerselectedsourceshq, game.Data.SFObj(playerselected_uniqueSFchoice).Type, game.Data.SFObj(playerselected_uniqueSFchoice).People, playerselected_uniqueSFsliderchoice, game.Data.SFObj(playerselected_uniqueSFchoice).MoveType)

            currentx = 50
            currenty = 35
            screenwidth = 800
            dataC = "TRANSFER SUCCESFUL"
            IO_AddText(dataC, currentx - 5, currenty, screenwidth, IO_ColNr.Black, IO_FontNr.SmallHeader, False, False, False, False)
            currenty = currenty + 45
            ' Counts in the message are subformations times the type's Ratio.
            item_amount = game.Data.SFTypeObj(game.Data.SFObj(playerselected_uniqueSFchoice).Type).Ratio
            dataC = "Transferred " & (transferredsfs * item_amount).ToString & "x " & itemin3 & " to " & game.Data.UnitObj(playerselectedtargetshq).Name + "."
            If lost_amount > 0 Then
                dataC = dataC + " Lost " + (lost_amount * item_amount).ToString + " " + itemin3 + " during transfer."
            End If
        End If

        ' Restores the matrices copied before the prediction.
        For terrainx = 0 To game.Data.MapObj(0).MapWidth
            For terrainy = 0 To game.Data.MapObj(0).MapHeight
                game.EditObj.TempValue(0).Value(terrainx, terrainy) = tempValue.Value(terrainx, terrainy)
                game.EditObj.TempCameFrom(0).Value(terrainx, terrainy) = tempCameFrom.Value(terrainx, terrainy)
            Next
        Next

        ' The chosen character acknowledges the order and shows the result text in the vidcom
        ' panel.
        Helper_PlayWav_Acknowledged(charid_comment, False)

        Helper_Vidcom_Setup(charid_comment, False)
        Helper_Vidcom_Text(dataC, False)
        helper_vidcom_buttons(Nothing, False)
        game.EditObj.UDSinputCounter = -1
    End Sub
End Class
