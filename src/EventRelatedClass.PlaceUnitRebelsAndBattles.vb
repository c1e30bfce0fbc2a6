Partial Public Class EventRelatedClass

    Function Helper_RollDice(ByVal dicePips As Integer, ByVal numberOfDice As Integer) As Integer
        Dim i As Integer
        Helper_RollDice = 0
        If fixedAvgRollOverule = False Then
            For i = 1 To numberOfDice
                ' The upper bound of Next is exclusive, so each die yields 1 to dicePips
                ' inclusive.
                Helper_RollDice = Helper_RollDice + DrawMod.RandyNumber.Next(1, dicePips + 1)
            Next i
        Else
            Dim x As Single
            'fixed avg roll overule: 2 6-sided dice = 6 points
            x = dicePips / 2 'assuming as and example: d6 -> 6/2 = 3 [so avg roll is 3]
            x = x * numberOfDice 'for example 2d6 -> 3 * 2 = 6 [so that would be avg]
            ' Math.Round rounds halves to even, so 1d5 gives 2.5 -> 2 and 3d5 gives 7.5 -> 8. Zero
            ' dice gives 0 in either mode.
            Helper_RollDice = CInt(System.Math.Round(x, 0))
        End If
    End Function

    ''' <summary>
    ''' Returns the lowest value of any hex across the winter, spring and summer temperature maps on
    ''' map 0.
    ''' </summary>
    Function Helper_GetMinimumTemperature() As Integer
        Dim x, y As Integer
        Dim tempMinimum As Integer
        ' 9999 is returned unchanged if no hex holds a lower value in any of the three seasons.
        tempMinimum = 9999
        Dim iWinter, iSpring, iSummer As Integer
        Dim tempWinter, tempSpring, tempSummer As Integer
        iWinter = game.Data.FindLibVar("TemperatureMapWinter", "SE_Random")
        iSpring = game.Data.FindLibVar("TemperatureMap", "SE_Random")
        iSummer = game.Data.FindLibVar("TemperatureMapSummer", "SE_Random")

        ' Width and height are inclusive bounds, as in the other map scans.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                'get temperature at hex
                tempWinter = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(iWinter)
                tempSpring = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(iSpring)
                tempSummer = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(iSummer)
                If tempWinter < tempMinimum Then tempMinimum = tempWinter
                If tempSpring < tempMinimum Then tempMinimum = tempSpring
                If tempSummer < tempMinimum Then tempMinimum = tempSummer
            Next y
        Next x
        Return tempMinimum
    End Function

    ''' <summary>
    ''' Places a unit of unitCodeId for regimeId in a zone. The target is an empty hex first, then
    ''' an occupied one, or only the capitol, or the override coordinates.
    ''' </summary>
    Sub Helper_PlaceUnit(ByVal zoneId As Integer, ByVal regimeId As Integer, ByVal unitCodeId As Integer, Optional ByVal cultureId As Integer = -1, Optional ByVal onlyInCapitol As Integer = 0, Optional ByVal overrideX As Integer = -1, Optional ByVal overrideY As Integer = -1, Optional ByVal unitNameOverrule As String = "")

        'onlyInCapitol values:
        '0 = anywhere (in zone)
        '1 or higher = Capitol-hex only

        Dim h0 As HelperEconomyData
        h0 = New HelperEconomyData(game, "SE_Data")
        h0.zoneId = zoneId
        h0.regid = regimeId
        Dim tempRegime As Integer
        tempRegime = game.HandyFunctionsObj.GetRegimeByID(regimeId)

        Dim tempE As Integer
        Dim tempI As Integer
        Dim tempX As Integer
        Dim tempY As Integer
        Dim tempZ As Integer
        Dim zonecapi As Integer
        Dim zoneCapitolRegime As Integer
        Dim l1 As Integer
        zonecapi = CInt(Val(game.Data.StringListObj(h0.slotZones).GetData(0, zoneId, 8)))
        If zonecapi = 0 Then 'this indicated a neutral regime so it equals the player regime accessing this function
            ' This write is stored in the zone list, so later calls find the zone owned by this
            ' regime.
            game.Data.StringListObj(h0.slotZones).SetData(0, zoneId, 8, regimeId, False)
            zonecapi = regimeId
        End If

        tempX = CInt(Val(game.Data.StringListObj(h0.slotZones).GetData(0, zoneId, 10))) 'capitol
        tempY = CInt(Val(game.Data.StringListObj(h0.slotZones).GetData(0, zoneId, 11))) 'capitol


        zoneCapitolRegime = CInt(Val(game.Data.StringListObj(h0.slotZones).GetData(0, zoneId, 6))) 'this is location ID of capitol
        l1 = game.HandyFunctionsObj.GetLocationByID(zoneCapitolRegime)
        ' When the capitol location still exists, its coordinates replace the ones stored in
        ' columns 10 and 11.
        If l1 > -1 Then
            tempX = game.Data.LocObj(l1).X
            tempY = game.Data.LocObj(l1).Y
        End If

        Dim tempRegimeCapi As Integer
        tempRegimeCapi = game.HandyFunctionsObj.GetRegimeByID(zonecapi)


        Dim cl, cl2 As CoordList
        cl = New CoordList
        cl2 = New CoordList

        'from all valid hexes, draw a random one from capitol list, and pick that, or if capitol allocation failed, take from all valid hexes  

        Dim allocX, allocY As Integer
        Dim allocRegime As Integer
        If overrideX = -1 Then
            If onlyInCapitol > 0 Then
                ' The capitol hex goes into both lists. With one entry in cl it is always chosen,
                ' whether or not units stand there.
                cl.AddCoord(tempX, tempY, 1)
                cl2.AddCoord(tempX, tempY, 1)
            Else
                ' Only hexes of this zone held by the zone's owning regime from column 8 are
                ' candidates, not hexes held by regimeId.
                For tempE = 0 To game.Data.MapObj(0).MapWidth
                    For tempI = 0 To game.Data.MapObj(0).MapHeight

                        'gather some coordinates that can be inspected
                        If h0.zones.Value(tempE, tempI) = zoneId And game.Data.MapObj(0).HexObj(tempE, tempI).Regime = tempRegimeCapi Then
                            'prioritize the placed unit on hexes without other units
                            If game.Data.MapObj(0).HexObj(tempE, tempI).UnitCounter = -1 Then
                                cl.AddCoord(tempE, tempI, 0)
                            Else
                                cl2.AddCoord(tempE, tempI, 0)
                            End If
                        End If
                    Next tempI
                Next tempE
            End If

            'pick a valid space for new unit
            allocX = -1
            If cl.counter > -1 Then
                ' Next(0, counter + 1) picks an index from 0 to counter inclusive.
                tempZ = DrawMod.RandyNumber.Next(0, cl.counter + 1)
                allocX = cl.coord(tempZ).x
                allocY = cl.coord(tempZ).y
            Else
                'pick location from non-empty hexes only
                If cl2.counter > -1 Then
                    tempZ = DrawMod.RandyNumber.Next(0, cl2.counter + 1)
                    allocX = cl2.coord(tempZ).x
                    allocY = cl2.coord(tempZ).y
                End If
            End If
        Else
            'overriding is on
            allocX = overrideX
            allocY = overrideY
        End If

        If allocX = -1 Then Exit Sub
        allocRegime = game.Data.MapObj(0).HexObj(allocX, allocY).Regime
        ZoneEconomy_Militia_and_Minors(h0, "SE_Data", unitCodeId, allocX, allocY, regimeId, cultureId, unitNameOverrule)
        ' allocRegime is read before placement so that a change of hex owner caused by the new
        ' unit can be seen. Zones are only reordered when the hex belonged to the regime whose
        ' turn it is.
        If game.Data.MapObj(0).HexObj(allocX, allocY).Regime <> allocRegime And allocRegime = game.Data.Turn Then
            ZoneReOrder(False)
        End If
        h0 = Nothing
    End Sub

    ''' <summary>
    ''' Hands a unit to regimeId and resets its supply, activity, fort, fog and XP reserve values.
    ''' With allowStartBattle &gt;= 1 it then either fights the visible enemies in its hex or claims
    ''' the hex.
    ''' </summary>
    Sub Helper_ChangeUnitToRebels(ByVal unitNr As Integer, ByVal regimeId As Integer, ByVal allowStartBattle As Integer)
        'meant to be used in control hexes and others, later if needed

        'check if enemy unit should be aware of the coming rebel troops

        Dim tempX, tempY As Integer

        Dim tempRegime As Integer
        tempX = game.Data.UnitObj(unitNr).X
        tempY = game.Data.UnitObj(unitNr).Y

        tempRegime = game.HandyFunctionsObj.GetRegimeByID(regimeId)
        ' Unit Regime holds the index from GetRegimeByID, not the ID that was passed in.
        game.Data.UnitObj(unitNr).Regime = tempRegime


        Dim tempHistorical As Integer
        tempHistorical = game.Data.UnitObj(unitNr).Historical
        ' 9999 keeps hisvar 11 above zero, which ZoneEconomy_NonZoneMilitiaSupply requires before
        ' it supplies a unit.
        game.Data.HistoricalUnitObj(tempHistorical).SetHisVarValue(11, 9999) 'supply days
        game.Data.HistoricalUnitObj(tempHistorical).SetHisVarValue(1, 0) 'activity
        game.Data.HistoricalUnitObj(tempHistorical).SetHisVarValue(3, 0) 'fort
        game.Data.HistoricalUnitObj(tempHistorical).SetHisVarValue(21, 0) 'fog
        ' This takes the historical unit's ID, not its index.
        game.EventRelatedObj.ExecHardcodedSet(46, game.Data.HistoricalUnitObj(tempHistorical).ID, 0, 0, "", -1)
        game.Data.HistoricalUnitObj(tempHistorical).SetHisVarValue(42, 0) 'temporary XP reserve
        game.Data.HistoricalUnitObj(tempHistorical).SetHisVarValue(43, 0) 'temporary XP reserve
        game.Data.HistoricalUnitObj(tempHistorical).SetHisVarValue(44, 0) 'temporary XP reserve
        game.Data.HistoricalUnitObj(tempHistorical).SetHisVarValue(45, 0) 'temporary XP reserve


        'remove may be needed from controls
        game.Data.UnitObj(unitNr).HQ = -1


        If allowStartBattle >= 1 Then
            Dim newRegimeIsItsOwnHex As Boolean
            'start effects here...
            If game.Data.MapObj(game.EditObj.EventMap).HexObj(tempX, tempY).Regime > -1 Then
                If game.Data.RegimeObj(tempRegime).RegimeRel(game.Data.MapObj(game.EditObj.EventMap).HexObj(tempX, tempY).Regime) = 2 Then 'war
                    newRegimeIsItsOwnHex = True
                End If
            End If

            'create a battle from the event
            'actually create a battle only if enemies do not currently know your presence >> reveal of the information to the enemy

            'base functions to trace for.. if the hex is empty of enemy units.. but the unit itself is in enemy territory
            'visibility issue defines the situation, thus not needed to state the obvious here, so basically the checks slide out here..
            If game.Data.MapObj(game.EditObj.EventMap).HexObj(tempX, tempY).Regime = tempRegime Or newRegimeIsItsOwnHex = True Then
                'nothing to do if we are at control here, or if we are fighting over a zone (and fall out of control here) - the defender wins in this case
            Else
                'higher visibility level here
                'show the forces that now hit the area - battle may not break out if not visible
                If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(tempX, tempY, game.EditObj.EventMap, tempRegime, True, False, False) = True Then
                    'do battle from this coordinate, starting from slot one, so that the attacker is the one
                    'who aims to take the hex - this is rebels that take initiate so they serve as the attacker
                    game.TempCombat = New CombatClass(game, False)
                    Dim tempC As Coordinate
                    tempC = New Coordinate
                    tempC.x = tempX
                    tempC.y = tempY
                    game.EditObj.TempUnitList = New UnitList
                    game.EditObj.TempUnitList.add(unitNr, -1, -1, -1)
                    ' The rebel unit is the only attacker here. Helper_StartBattles calls Init
                    ' with the same arguments.
                    game.TempCombat.Init(tempC, 1, game.EditObj.TempUnitList, 31, False, False, False)
                    'perform actual battle
                    game.TempCombat.DoBattle()
                    game.TempCombat.EndBattle()
                Else
                    'no visiblity of own position so you are just claiming the land immediately without noticing of ownership (later actually)
                    If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(tempX, tempY).LandscapeType).IsSea = False Then
                        ' Sea hexes never change owner, yet the step counter and history entry
                        ' below still happen.
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(tempX, tempY).Regime = tempRegime
                    End If
                    game.Data.StepNr += 1
                    'add a history point here
                    game.HandyFunctionsObj.HistoryAddHex(tempX, tempY, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit appears", -1, -1, False, "", "", -1)
                End If

                'note that you need to put in the battle report and perform end battle in order to get rid of the breceoverlay
            End If
        End If


    End Sub
    ''' <summary>
    ''' For every hex on map 0 owned by regimeOwnerId, gathers the units of regimeRebelId there and
    ''' either starts one battle with all of them or claims the hex.
    ''' </summary>
    Sub Helper_StartBattles(ByVal regimeOwnerId As Integer, ByVal regimeRebelId As Integer)
        Dim tempX, tempY As Integer
        Dim secondX, secondY As Integer
        Dim tempRegime As Integer
        Dim counter, u2, u3, c2 As Integer
        Dim intId, unitRegime As Integer
        tempRegime = game.HandyFunctionsObj.GetRegimeByID(regimeOwnerId)
        ' Both IDs become regime indices before they are compared with hex and unit Regime fields.
        intId = game.HandyFunctionsObj.GetRegimeByID(regimeRebelId) 'the regime that is not being displaced
        For tempX = 0 To game.Data.MapObj(0).MapWidth
            For tempY = 0 To game.Data.MapObj(0).MapHeight
                unitRegime = 0 ' INI zero the count of owner units in the hex
                counter = 0
                Dim sl2 As SimpleList
                ' A new list per hex keeps the rebel units of one hex out of another hex's battle.
                sl2 = New SimpleList

                'if we are in a zone where we still rule then check for rebel activity
                If game.Data.MapObj(0).HexObj(tempX, tempY).Regime = tempRegime Then
                    ' UnitCounter is -1 for an empty hex, so this loop then does nothing.
                    For u2 = 0 To game.Data.MapObj(0).HexObj(tempX, tempY).UnitCounter
                        u3 = game.Data.MapObj(0).HexObj(tempX, tempY).UnitList(u2)
                        If game.Data.UnitObj(u3).Regime = tempRegime Then unitRegime += 1
                        If game.Data.UnitObj(u3).Regime = intId Then
                            counter += 1
                            sl2.Add(u3, 1, 0, 0, 0, 0, 0, True, False)
                        End If
                    Next u2

                    ' A battle or claim only happens in owner hexes where at least one rebel unit
                    ' stands.
                    If counter > 0 Then
                        secondX = tempX
                        secondY = tempY
                        'If we are in a zone under peace then take over the spotted troops call battle from the subroutine that actually creates a rebel
                        'unit and change it to that regime, has to start a battle against owner
                        'CHECking hexes for battle
                        'start effects here...
                        Dim newRegimeIsItsOwnHex As Boolean
                        If game.Data.MapObj(game.EditObj.EventMap).HexObj(secondX, secondY).Regime > -1 Then
                            If game.Data.RegimeObj(intId).RegimeRel(game.Data.MapObj(game.EditObj.EventMap).HexObj(secondX, secondY).Regime) = 2 Then 'war
                                newRegimeIsItsOwnHex = True
                            End If
                        End If

                        'create a battle from the event
                        'actually create a battle only if enemies do not currently know your presence >> reveal of the information to the enemy

                        'base functions to trace for.. if the hex is empty of enemy units.. but the unit itself is in enemy territory
                        'visibility issue defines the situation, thus not needed to state the obvious here, so basically the checks slide out here..
                        If game.Data.MapObj(game.EditObj.EventMap).HexObj(secondX, secondY).Regime = intId Or newRegimeIsItsOwnHex = True Then
                            'nothing to do if we are at control here, or if we are fighting over a zone (and fall out of control here) - the defender wins in this case
                        Else
                            'higher visibility level here
                            'show the forces that now hit the area - battle may not break out if not visible
                            If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(secondX, secondY, game.EditObj.EventMap, intId, True, False, False) = True Then
                                'do battle from this coordinate, starting from slot one, so that the attacker is the one
                                'who aims to take the hex - this is rebels that take initiate so they serve as the attacker
                                game.TempCombat = New CombatClass(game, False)
                                Dim tempC As Coordinate
                                tempC = New Coordinate
                                tempC.x = secondX
                                tempC.y = secondY
                                game.EditObj.TempUnitList = New UnitList
                                ' Every rebel unit found in the hex joins the battle as an
                                ' attacker.
                                For c2 = 0 To sl2.Counter
                                    game.EditObj.TempUnitList.add(sl2.Id(c2), -1, -1, -1)
                                Next c2
                                game.TempCombat.Init(tempC, 1, game.EditObj.TempUnitList, 31, False, False, False)
                                'perform actual battle
                                game.TempCombat.DoBattle()
                                game.TempCombat.EndBattle()
                            Else
                                'no visiblity of own position so you are just claiming the land immediately without noticing of ownership (later actually)
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(secondX, secondY).LandscapeType).IsSea = False Then
                                    game.Data.MapObj(game.EditObj.EventMap).HexObj(secondX, secondY).Regime = intId
                                End If
                                game.Data.StepNr += 1
                                'add a history point here
                                game.HandyFunctionsObj.HistoryAddHex(secondX, secondY, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit(s) appears", -1, -1, False, "", "", -1)
                            End If

                            'note that you need to put in the battle report and perform end battle in order to get rid of the breceoverlay
                        End If


                    End If
                End If
            Next tempY
        Next tempX
    End Sub
    ''' <summary>
    ''' Supplies units of the regime whose hisvar 51 is 9999 or more. Delivery only happens where
    ''' the TempValue(0) map entry is below 9999.
    ''' </summary>
    Sub ZoneEconomy_NonZoneMilitiaSupply(ByRef regimeId As Integer, ByVal datalib As String)
        Dim u, u2, t As Integer
        Dim temp As Integer

        For u = 0 To game.Data.UnitCounter

            ' regimeId is compared to Unit.Regime directly, so it must be a regime index, not an
            ' ID. It is ByRef but is not changed here.
            If game.Data.UnitObj(u).PreDef = -1 And game.Data.UnitObj(u).Regime = regimeId Then
                t = game.Data.UnitObj(u).Historical
                If game.Data.HistoricalUnitObj(t).Type < tHistUnitType.OHQ And game.Data.HistoricalUnitObj(t).GiveHisVarValue(11) > 0 Then 'has limited supply
                    temp = game.Data.HistoricalUnitObj(t).GiveHisVarValue(51)
                    If temp >= 9999 Then 'infinite supply (note how only enemy can perform 'destruction)
                        Helper_MakeListForUnitRequests(datalib, game.Data.HistoricalUnitObj(t).ID, True, False, False)
                        ' Requests are added to SupplyInReq and logged as 202 even when the
                        ' delivery below does not happen.
                        For u2 = 0 To game.Data.UnitObj(u).tempRequestItems.Counter
                            game.Data.UnitObj(u).SupplyInReq += game.Data.UnitObj(u).tempRequestItems.Weight(u2)
                            game.Data.UnitObj(u).AddLog(202, game.Data.UnitObj(u).tempRequestItems.Id(u2), 0, game.Data.UnitObj(u).tempRequestItems.Weight(u2))

                        Next u2
                        'transfer the items
                        If game.EditObj.TempValue(0).Value(game.Data.UnitObj(u).X, game.Data.UnitObj(u).Y) < 9999 Then
                            For u2 = 0 To game.Data.UnitObj(u).tempRequestItems.Counter
                                game.Data.UnitObj(u).items.list.AddWeight(game.Data.UnitObj(u).tempRequestItems.Id(u2), game.Data.UnitObj(u).tempRequestItems.Weight(u2), 0, 0, 0, 0, 0, True, False, False)
                                game.Data.UnitObj(u).AddLog(105, game.Data.UnitObj(u).tempRequestItems.Id(u2), 0, game.Data.UnitObj(u).tempRequestItems.Weight(u2))
                                ' Runs after every add, dropping entries whose weight is zero or
                                ' lower.
                                game.Data.UnitObj(u).items.list.removeWeight0orLower()
                                game.Data.UnitObj(u).SupplyIn += game.Data.UnitObj(u).tempRequestItems.Weight(u2)
                            Next u2
                        End If
                    End If
                End If
            End If
        Next u

    End Sub

End Class
