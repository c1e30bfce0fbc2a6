Partial Public Class Shadow_Economic_AI

    ''' <summary>
    ''' Turns army mix, front length, manpower and item stocks into one modifier per reinf type. It
    ''' then scores OOB types in bestOob (new raises, copies that refill missing units, upgrades of
    ''' existing formations) and returns them in descending weight. With
    ''' returnReinfTypePercentagesInstead it returns only the modifiers x100 for ids 0..99.
    ''' </summary>
    Public Function GetPoolAssetPreference_oobPool(ByVal logaddition As String, ByVal returnReinfTypePercentagesInstead As Boolean) As SimpleList
        ' tempResult is reused several times. During scoring it holds the item cost list of the
        ' current OOB: first from the plain SF type list, then rebuilt with the offensive-scaled
        ' factor. In percentage mode it is replaced by the returned list of modifier percentages.
        ' Anything read from it must come after its latest assignment in the same block.
        Dim tempResult As New SimpleList
        Dim endResult As New SimpleList
        Dim farr As New CoordList
        ' Despite its name, this is the list the method returns in normal mode. It is filled only
        ' at the very end, with one entry per bestOob entry whose weight is positive, in the order
        ' left by the descending sort.
        Dim reinfTypesAlreadyUsed As New SimpleList
        ' Each entry's Id is a text trace, not a number. Data1 holds the oobId, Data2 the search
        ' category and Data3 the kind of trace: 0 for plain scoring, 1 for upgrade adjustments, 2
        ' for missing-unit copies. The final log uses these three keys to attach the right traces
        ' to each bestOob entry.
        Dim oobPriorityList As New SimpleStringList
        ' Filled during the phase loop and extended by the existing-formation pass. Weight is the
        ' score and Data1 the search category. Data3 is the historical ID of the formation to
        ' upgrade or refill, 0 for a plain new raise. Data4 counts own units sharing the type's
        ' base id, and Data5 is the first missing unit type of a refill copy.
        Dim bestOob As SimpleList

        Dim i, i2, i3, i4, x, y As Integer
        ' Scratch integers with no fixed meaning. Each block assigns them afresh, and some blocks
        ' rely on one of them surviving across later steps, as tVar does for the item 10 weight.
        ' Check every assignment before reusing one.
        Dim tVar, tVar2, tVar3, tVar4, tVar5, tVar6, tVar7 As Integer
        ' lastLog2 collects the trace for one OOB in one phase and is stored whole in
        ' oobPriorityList. pstr builds the final log text for one bestOob entry.
        Dim lastLog2, reinfName, pstr As String

        ' Written as the first log entry and used again as the file name when the log is saved at
        ' the end.
        Dim filename As String = "9020b_" & logaddition & "_OOBpreference"
        ' Cached for the island weighting in the second unit pass. The island density step further
        ' down calls Helper_NavyEnabled again instead of using this value.
        Dim navyEnabled As Boolean = DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled()

        ' The shared ai log is copied here because this method clears it for its own output and
        ' puts the caller's lines back at 2737.
        Dim oldLogCounter As Integer = -1
        ' Both exits rebuild ai.LogTxt and ai.LogCounter from this copy, so it must be taken
        ' before ClearLog empties the shared log. The 10 extra slots match the size the restore
        ' code gives the array.
        Dim oldLog(ai.LogCounter + 10) As String
        oldLogCounter = ai.LogCounter
        For i = 0 To ai.LogCounter
            oldLog(i) = ai.LogTxt(i)
        Next i

        ' From here until either return, every AddLog writes into the emptied shared log. The
        ' caller sees none of it unless the log file is written.
        ai.ClearLog()
        ai.AddLog(filename)
        ai.AddLog("")
        ai.AddLog("SHQ: " & Me.shqName)

        ' Reset per call. var_worstOOBoilMod starts at 2 so the first oil band reached at
        ' 1650-1697 replaces it.
        VAR_BoostHeavyOOB = False
        var_worstOOBoilMod = 2
        var_siTank = 1

        'A -  general settings based on recent wars, ideal unit amounts, etc

        Dim var_ExistingSoldiers As Integer
        ' Percentage of the ideal soldier count. Example: 300 of 1000 gives 30.
        var_ExistingSoldiers = CInt(100 * VAR_CurrentSoldier / VAR_IdealSoldier)

        ' Filled by the first unit pass over the whole regime. The two power totals and shqUnits
        ' later set the multipliers and the extra recruit allowance for dependent OOBs. ohqUnits
        ' and indep set the multipliers for independent ones.
        Dim shqPower, shqUnits, ohqPower, ohqUnits, indep As Integer
        ' Counts own non-neighbour line units and their power. A unit whose HQ itself has an HQ
        ' counts toward OHQ, everything else (including units without an HQ) toward SHQ.
        For i = 0 To data.UnitCounter
            ' This pass ignores the SHQ chain and covers every line unit of the regime, so its
            ' totals include units under other HQs.
            If (data.UnitObj(i).Regime = data.Turn) Then
                If (data.UnitObj(i).PreDef = -1) Then
                    ' HQ units are left out, so the power totals and unit counts describe line
                    ' units only.
                    If (data.UnitObj(i).IsHQ = False) Then
                        If (data.UnitObj(i).Historical > -1) Then
                            If data.HistoricalUnitObj(data.UnitObj(i).Historical).GiveHisVarValue(11) < 1 Then
                                tVar2 = -1
                                ' Two-step lookup. A unit directly under a top-level HQ has an HQ
                                ' whose own HQ is -1, so tVar2 stays -1 and the unit goes to the
                                ' SHQ totals. Only a unit with two HQ levels above it reaches the
                                ' OHQ totals.
                                tVar = data.UnitObj(i).HQ
                                If (tVar > -1) Then
                                    tVar2 = data.UnitObj(tVar).HQ
                                End If
                                If (tVar2 > -1) Then 'ohq
                                    ohqPower = ohqPower + DrawMod.TGame.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True)
                                    ohqUnits = ohqUnits + 1
                                Else 'shq
                                    shqPower = shqPower + DrawMod.TGame.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True)
                                    shqUnits = shqUnits + 1
                                End If

                                'independent/commandtroops:
                                tVar = data.HistoricalUnitObj(data.UnitObj(i).Historical).GiveHisVarValue(1)
                                If (tVar > 0) Then
                                    ' Column 4 of the OOB types table equal to 1 marks the unit's
                                    ' type as independent.
                                    tVar2 = CInt(Val(data.StringListObj(slotOobTypes).GetData(0, tVar, 4)))
                                    ' indep is counted inside the same filter as the SHQ and OHQ
                                    ' totals, so it never exceeds shqUnits plus ohqUnits.
                                    If (tVar2 = 1) Then
                                        indep = indep + 1
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next i


        'Units per FrontHex/SzeneBorderHex
        Dim var_ExistingBorderHexes, frontHexes As Integer

        var_ExistingBorderHexes = 0
        frontHexes = 0
        ' Only the number of hexes with a positive front-line value is kept. Their positions are
        ' not used anywhere else in this method.
        For x = 0 To data.MapObj(0).MapWidth
            For y = 0 To data.MapObj(0).MapHeight
                If (frontlinesMatrix.Value(x, y) > 0) Then
                    frontHexes = frontHexes + 1
                End If
            Next y
        Next x

        For x = 0 To data.MapObj(0).MapWidth
            For y = 0 To data.MapObj(0).MapHeight
                ' Border hexes are counted separately so the two measures can be compared below,
                ' where the larger one becomes the front length.
                If borderMatrix.Value(x, y) > 0 Then
                    var_ExistingBorderHexes = var_ExistingBorderHexes + 1
                End If
            Next y
        Next x

        ' Front length is the larger of the border hex count and a third of the front hexes, then
        ' taken at 80% with a floor of 3. Example: 30 front and 6 border hexes give 10, then 8.
        ' The floor keeps the division at 212 away from zero.
        If frontHexes / 3 > var_ExistingBorderHexes Then
            var_ExistingBorderHexes = CInt(frontHexes / 3)
        End If
        ' CInt rounds half to even. Example: 4 border hexes with 9 front hexes stay at 4, because
        ' 9/3 = 3 is not larger. CInt(3.2) = 3 then already meets the floor.
        var_ExistingBorderHexes = CInt(var_ExistingBorderHexes * 0.8)
        If var_ExistingBorderHexes < 3 Then
            var_ExistingBorderHexes = 3
        End If


        ' Counters of the second pass. Each defensive ground unit in the SHQ chain goes into
        ' exactly one path bucket; pathElite is a subset of pathSmall, not a bucket of its own.
        ' pathSmall, pathStrong and pathReserve form the base of every path percentage later.
        ' pathMedium only enters the strong/medium test for type 40.
        Dim defensiveUnits, pathSmall, pathMedium, pathStrong, pathElite, pathReserve, pathDefAir As Integer
        ' currentUnitsCounter is not a plain count. Each defensive unit adds a weight that depends
        ' on reserve status and, with navy on, on the island's troop balance. The total is divided
        ' by the front length to give unitsPerFrontHex.
        Dim airUnits, airRole13Units, airRole14Units, airRole15Units, currentUnitsCounter As Integer

        defensiveUnits = 0
        pathSmall = 0
        pathStrong = 0
        pathReserve = 0
        pathMedium = 0
        airUnits = 0
        airRole13Units = 0
        airRole14Units = 0
        airRole15Units = 0
        currentUnitsCounter = 0

        ' Second pass, over units in this SHQ's chain. Each air unit counts once, under the first
        ' of roles 13, 14, 15 above 50%.
        For i = 0 To data.UnitCounter
            If (data.UnitObj(i).Regime = data.Turn And data.UnitObj(i).PreDef = -1) Then
                ' Unlike the first pass, this pass covers only units in the chain of Me.shqUnitNr.
                ' It has no IsHQ filter, so any unit in the chain that passes the later checks is
                ' counted.
                If (ai.game.HandyFunctionsObj.IsUnitInHQChain(i, Me.shqUnitNr) = True) Then

                    ' An air unit whose roles 13, 14 and 15 are all at or below 50% is counted
                    ' nowhere, because the ground counting is the Else branch of this test.
                    If ai.game.HandyFunctionsObj.HasUnitAirSF(i, False, False, False) = True Then
                        If (ai.GetAIRolePercent(i, 13) > 50) Then
                            airUnits = airUnits + 1
                            airRole13Units = airRole13Units + 1
                        Else
                            If ai.GetAIRolePercent(i, 14) > 50 Then
                                airUnits = airUnits + 1
                                airRole14Units = airRole14Units + 1
                            Else
                                If ai.GetAIRolePercent(i, 15) > 50 Then
                                    airUnits = airUnits + 1
                                    airRole15Units = airRole15Units + 1
                                End If
                            End If
                        End If
                    Else
                        ' Units with AIAttack = 1 are left out of every count below.
                        If (data.UnitObj(i).AIAttack = 1) Then
                            'unit is offensive
                        Else
                            'unit is defensive
                            tVar = data.UnitObj(i).Historical
                            ' A ground unit without a historical record, or with his var 11 of 1
                            ' or more, adds nothing to defensiveUnits, the path buckets or the
                            ' density weight.
                            If (tVar > -1) Then
                                If (data.HistoricalUnitObj(tVar).GiveHisVarValue(11) < 1) Then 'independent = false
                                    defensiveUnits = defensiveUnits + 1
                                    ' First match wins: role 8 gives pathSmall (plus pathElite if
                                    ' artillery range exceeds 1), then role 12 gives pathDefAir,
                                    ' role 10 pathReserve, role 6 pathStrong, and everything else
                                    ' pathMedium.
                                    If (ai.GetAIRolePercent(i, 8) > 33) Then
                                        pathSmall = pathSmall + 1
                                        If (DrawMod.TGame.HandyFunctionsObj.GetMaxArtRange(i, 0) > 1) Then
                                            pathElite = pathElite + 1
                                        End If
                                    Else
                                        If (ai.GetAIRolePercent(i, 12) > 50) Then
                                            pathDefAir = pathDefAir + 1
                                        Else
                                            If (ai.GetAIRolePercent(i, 10) > 33) Then
                                                pathReserve = pathReserve + 1
                                            Else
                                                If (ai.GetAIRolePercent(i, 6) > 33) Then
                                                    pathStrong = pathStrong + 1
                                                Else
                                                    pathMedium = pathMedium + 1
                                                End If
                                            End If
                                        End If
                                    End If

                                    ' Weight for the front-density count. With navy on, only units
                                    ' on an island (iMap > 0) count. The more friendly troops
                                    ' outnumber enemies there, the more the unit counts: 1, 4 or
                                    ' 12, and 0, 2 or 6 for reserves. Without navy a non-reserve
                                    ' unit counts 1 and reserves count 0.
                                    tVar2 = -1
                                    If data.UnitObj(i).AIReserve = False Then
                                        If navyEnabled = True Then
                                            If ai.se1ai.iMap.Value(data.UnitObj(i).X, data.UnitObj(i).Y) > 0 Then
                                                tVar5 = ai.se1ai.iMap.Value(data.UnitObj(i).X, data.UnitObj(i).Y)
                                                ' Example with 10 enemy troops on the island: 35
                                                ' friendly troops add 1, 50 add 4 and 150 add 12; a
                                                ' reserve unit adds 0, 2 and 6. With no enemy troops
                                                ' both tests fail, so the unit always adds the top
                                                ' weight, 12 or 6.
                                                If ai.se1ai.islandFriendlyTroops(tVar5) < ai.se1ai.islandEnemyTroops(tVar5) * 4 Then
                                                    currentUnitsCounter = currentUnitsCounter + 1
                                                ElseIf ai.se1ai.islandFriendlyTroops(tVar5) < ai.se1ai.islandEnemyTroops(tVar5) * 10 Then
                                                    currentUnitsCounter = currentUnitsCounter + 4
                                                Else
                                                    currentUnitsCounter = currentUnitsCounter + 12
                                                End If
                                            End If
                                        Else
                                            currentUnitsCounter = currentUnitsCounter + 1
                                        End If
                                    Else
                                        If navyEnabled = True Then
                                            If ai.se1ai.iMap.Value(data.UnitObj(i).X, data.UnitObj(i).Y) > 0 Then
                                                tVar5 = ai.se1ai.iMap.Value(data.UnitObj(i).X, data.UnitObj(i).Y)
                                                If ai.se1ai.islandFriendlyTroops(tVar5) < ai.se1ai.islandEnemyTroops(tVar5) * 4 Then
                                                    currentUnitsCounter = currentUnitsCounter + 0
                                                ElseIf ai.se1ai.islandFriendlyTroops(tVar5) < ai.se1ai.islandEnemyTroops(tVar5) * 10 Then
                                                    currentUnitsCounter = currentUnitsCounter + 2
                                                Else
                                                    currentUnitsCounter = currentUnitsCounter + 6
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If 'airunit
                End If
            End If
        Next i


        ' Example: weighted units 24 over 8 front hexes give 3.0. A force ratio of 1.6 raises it
        ' to 3.75.
        Dim unitsPerFrontHex As Single = currentUnitsCounter / var_ExistingBorderHexes
        ' Example: a density of 0.4 becomes 0.5 at a force ratio of 2, stays 0.4 at 1.2, becomes
        ' 0.36 at 0.7 and 0.3 below 0.5.
        If VAR_FORCERATIO >= 1.5F Then
            unitsPerFrontHex = unitsPerFrontHex * 1.25
        ElseIf VAR_FORCERATIO >= 1 Then
            unitsPerFrontHex = unitsPerFrontHex * 1
        ElseIf VAR_FORCERATIO >= 0.5 Then
            unitsPerFrontHex = unitsPerFrontHex * 0.9
        Else
            unitsPerFrontHex = unitsPerFrontHex * 0.75
        End If


        'Naval/Island calculation: only used when the AI has naval access
        If ai.game.EventRelatedObj.Helper_NavyEnabled() = True Then
            If IsNothing(ai.se1ai) = False Then
                If IsNothing(ai.se1ai.iAll) = False Then
                    ' Needs at least two entries in iAll. Smaller averages against the map area
                    ' cut density harder, and averages above 10% of the map leave it unchanged.
                    ' Example: on a 100x100 map an average of 300 lies between 250 and 1000,
                    ' giving x0.92.
                    If ai.se1ai.iAll.Counter > 1 Then
                        tVar = 0
                        ' The sum covers indices 0 through Counter and is divided by Counter.
                        ' Example: three entries 100, 200 and 300 (Counter 2) sum to 600 and give
                        ' 300.
                        For i2 = 0 To ai.se1ai.iAll.Counter
                            tVar = tVar + ai.se1ai.iAll.Data1(i2)
                        Next i2
                        tVar = CInt(tVar / ai.se1ai.iAll.Counter)
                        ' Each threshold is a fraction of the map area, MapWidth x MapHeight.
                        ' Example on a 100 by 100 map: an average of 80 is below 100 (1%) but
                        ' above 50 (0.5%), giving x0.75. An average below 25 halves the density.
                        If tVar <= (DrawMod.TGame.Data.MapObj(0).MapWidth * DrawMod.TGame.Data.MapObj(0).MapHeight * 0.1) Then
                            If tVar > (DrawMod.TGame.Data.MapObj(0).MapWidth * DrawMod.TGame.Data.MapObj(0).MapHeight * 0.025) Then
                                unitsPerFrontHex = unitsPerFrontHex * 0.92
                            ElseIf tVar > (DrawMod.TGame.Data.MapObj(0).MapWidth * DrawMod.TGame.Data.MapObj(0).MapHeight * 0.01) Then
                                unitsPerFrontHex = unitsPerFrontHex * 0.85
                            ElseIf tVar > (DrawMod.TGame.Data.MapObj(0).MapWidth * DrawMod.TGame.Data.MapObj(0).MapHeight * 0.005) Then
                                unitsPerFrontHex = unitsPerFrontHex * 0.75
                            ElseIf tVar > (DrawMod.TGame.Data.MapObj(0).MapWidth * DrawMod.TGame.Data.MapObj(0).MapHeight * 0.0025) Then
                                unitsPerFrontHex = unitsPerFrontHex * 0.62
                            Else
                                unitsPerFrontHex = unitsPerFrontHex * 0.5
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' Kept on the instance for other members.
        VAR_UnitsPerFrontHex = unitsPerFrontHex

        'manpower variables
        Dim mp_isEndangered, mp_isEnough, mp_isMuch, mp_notInRush As Integer

        ' Each of these is later treated as switched on when it is 100 or more.
        mp_isEndangered = CInt(Val(data.StringListObj(slotRegimeRes).GetData2(0, 336, 1, RegimeId, 2)))
        mp_isEnough = CInt(Val(data.StringListObj(slotRegimeRes).GetData2(0, 335, 1, RegimeId, 2)))
        mp_isMuch = CInt(Val(data.StringListObj(slotRegimeRes).GetData2(0, 331, 1, RegimeId, 2)))
        mp_notInRush = CInt(Val(data.StringListObj(slotRegimeRes).GetData2(0, 320, 1, RegimeId, 2)))


        'Calculate ExistingThreat per type
        Dim existingThreatList_normal, existingThreatList_uncapped As SimpleList

        ' Threats come from the uncapped list and own strength from the normal list. Ids 49 and 50
        ' count both inside threat_CmdTroops and on their own.
        existingThreatList_normal = strategicAi.GetWeightedReinfLists(False, False)
        existingThreatList_uncapped = strategicAi.GetWeightedReinfLists(False, True)

        Dim threat_BorderGuard, threat_Militia, threat_CmdTroops, threat_FastTank, threat_Horse, threat_CmdPower As Integer
        Dim friendly_Inf, friendly_Tank, friendly_Art, friendly_Truck, friendly_Apc, friendly_InfBase, friendly_Air, friendly_Flak As Integer

        ' FindWeight with -1 wildcards returns the weight stored for one reinf type id. The sums
        ' below group type ids into families, and one id can feed more than one family, as 49 and
        ' 50 do.
        threat_BorderGuard = existingThreatList_uncapped.FindWeight(57, -1, -1, -1, -1, -1)
        threat_Militia = existingThreatList_uncapped.FindWeight(56, -1, -1, -1, -1, -1)
        threat_CmdTroops = existingThreatList_uncapped.FindWeight(28, -1, -1, -1, -1, -1) + existingThreatList_uncapped.FindWeight(47, -1, -1, -1, -1, -1) + _
        existingThreatList_uncapped.FindWeight(49, -1, -1, -1, -1, -1) + existingThreatList_uncapped.FindWeight(50, -1, -1, -1, -1, -1)
        ' threat_FastTank and threat_Horse feed only the fast and horse rules for types 49 and 50,
        ' which compare them with threat_CmdPower, the sum of 28 and 47.
        threat_FastTank = existingThreatList_uncapped.FindWeight(49, -1, -1, -1, -1, -1)
        threat_Horse = existingThreatList_uncapped.FindWeight(50, -1, -1, -1, -1, -1)
        threat_CmdPower = existingThreatList_uncapped.FindWeight(28, -1, -1, -1, -1, -1) + existingThreatList_uncapped.FindWeight(47, -1, -1, -1, -1, -1)
        ' Infantry family: 26, 37, 38 and 55. Type 40 is not in it, although it gets an infantry
        ' modifier later and enters the basic-versus-other infantry ratio.
        friendly_Inf = existingThreatList_normal.FindWeight(26, -1, -1, -1, -1, -1) + existingThreatList_normal.FindWeight(37, -1, -1, -1, -1, -1) + _
        existingThreatList_normal.FindWeight(38, -1, -1, -1, -1, -1) + existingThreatList_normal.FindWeight(55, -1, -1, -1, -1, -1)
        ' Tank family: 29, 30, 44, 45 and 46, with 39 and 48 added next. These ids receive the
        ' tank modifier below, as does 31, which is not counted here.
        friendly_Tank = existingThreatList_normal.FindWeight(29, -1, -1, -1, -1, -1) + existingThreatList_normal.FindWeight(30, -1, -1, -1, -1, -1) + _
        existingThreatList_normal.FindWeight(44, -1, -1, -1, -1, -1) + existingThreatList_normal.FindWeight(46, -1, -1, -1, -1, -1) + existingThreatList_normal.FindWeight(45, -1, -1, -1, -1, -1)
        friendly_Tank = friendly_Tank + existingThreatList_normal.FindWeight(39, -1, -1, -1, -1, -1) + existingThreatList_normal.FindWeight(48, -1, -1, -1, -1, -1)
        ' This artillery family also holds 49, 50, 56 and 57. The fast, horse, militia and border
        ' guard types therefore raise friendly_Art as well as feeding their own threat ratios.
        friendly_Art = existingThreatList_normal.FindWeight(28, -1, -1, -1, -1, -1) + existingThreatList_normal.FindWeight(47, -1, -1, -1, -1, -1) + _
        existingThreatList_normal.FindWeight(49, -1, -1, -1, -1, -1) + existingThreatList_normal.FindWeight(50, -1, -1, -1, -1, -1) + _
        existingThreatList_normal.FindWeight(56, -1, -1, -1, -1, -1) + existingThreatList_normal.FindWeight(57, -1, -1, -1, -1, -1)
        ' Trucks and APCs are kept out of the land shares. They are used only in the truck ratio
        ' against raw infantry weight.
        friendly_Truck = existingThreatList_normal.FindWeight(27, -1, -1, -1, -1, -1)
        friendly_Apc = existingThreatList_normal.FindWeight(34, -1, -1, -1, -1, -1)

        ' Raw infantry weight is kept for the truck ratio at 1330, before friendly_Inf becomes a
        ' share at 318.
        friendly_InfBase = friendly_Inf
        friendly_Air = existingThreatList_normal.FindWeight(59, -1, -1, -1, -1, -1) + existingThreatList_normal.FindWeight(60, -1, -1, -1, -1, -1) + existingThreatList_normal.FindWeight(61, -1, -1, -1, -1, -1) + _
        existingThreatList_normal.FindWeight(62, -1, -1, -1, -1, -1) + existingThreatList_normal.FindWeight(63, -1, -1, -1, -1, -1) + existingThreatList_normal.FindWeight(64, -1, -1, -1, -1, -1)
        friendly_Flak = existingThreatList_normal.FindWeight(66, -1, -1, -1, -1, -1) + existingThreatList_normal.FindWeight(67, -1, -1, -1, -1, -1) + existingThreatList_normal.FindWeight(68, -1, -1, -1, -1, -1)

        ' Air and flak become percentages of the raw land total, before land is rescaled below.
        ' The total is floored at 1. Example: air 500 over land 5000 gives 10.
        tVar = friendly_Art + friendly_Inf + friendly_Tank
        If tVar < 1 Then
            tVar = 1
        End If
        ' Both shares use the same land total, taken while the land weights are still raw. Air and
        ' flak thus stay comparable with var_SuggestedAir and var_SuggestedFlak, which are also
        ' percentages of land.
        tVar2 = CInt((100 * friendly_Air) / tVar)
        friendly_Air = tVar2
        tVar2 = CInt((100 * friendly_Flak) / tVar)
        friendly_Flak = tVar2

        Dim var_SuggestedAir As Integer
        ' Stays 0 unless air is enabled and either economical value is positive. It is floored at
        ' 1 later, before the air modifier divides by the existing share.
        var_SuggestedAir = 0
        If strategicAi.Air_Economical_AirBased > 0 Or strategicAi.Air_Economical_RocketBased > 0 Then
            If strategicAi.Air_Yes = True Then
                ' Example: 30% aircraft per land with the better economical value 80 gives 24.
                var_SuggestedAir = CInt((strategicAi.Air_Aircraft_AsPercentage_Of_Land * Math.Max(strategicAi.Air_Economical_AirBased, strategicAi.Air_Economical_RocketBased)) / 100)
            End If
        End If

        Dim var_SuggestedFlak As Integer
        var_SuggestedFlak = 0
        If strategicAi.Air_Yes = True Or strategicAi.Air_JustFlak = True Then
            ' Unlike air, flak needs no economical value; Air_JustFlak alone is enough to suggest
            ' it.
            var_SuggestedFlak = strategicAi.Air_Flak_AsPercentage_Of_Land
        End If

        ' Land weights become shares that add up to about 100. Example: 6000, 2000, 2000 give 60,
        ' 20, 20.
        friendly_Inf = CInt(friendly_Inf / 100)
        friendly_Tank = CInt(friendly_Tank / 100)
        friendly_Art = CInt(friendly_Art / 100)
        tVar = friendly_Art + friendly_Inf + friendly_Tank
        ' If all three round to 0, the shares stay 0 here. They are floored at 1 later, before any
        ' modifier divides by them.
        If tVar > 0 Then
            friendly_Art = CInt((100 * friendly_Art) / tVar)
            friendly_Tank = CInt((100 * friendly_Tank) / tVar)
            friendly_Inf = CInt((100 * friendly_Inf) / tVar)
        End If

        Dim artPercent, reservePercent, strongPercent As Integer
        ' reservePercent, artPercent and strongPercent stay 0 when no small, strong or reserve
        ' units exist. The recruit gates at 493-569 then never fire for fast troops and artillery.
        tVar = pathSmall + pathStrong + pathReserve
        If tVar > 0 Then
            ' Example: small 2, strong 3 and reserve 5 give artPercent 20, reservePercent 50 and
            ' strongPercent 30. A higher artPercent replaces friendly_Art. The three land shares
            ' then no longer sum to 100 until they are rescaled later.
            artPercent = CInt((100 * pathSmall) / tVar)
            reservePercent = CInt((100 * pathReserve) / tVar)
            strongPercent = CInt((100 * pathStrong) / tVar)

            If artPercent > friendly_Art Then
                friendly_Art = artPercent
            End If
        End If


        Dim wproduction_Inf, wproduction_FastTank, wproduction_Artillery As Integer
        ' Example: offensive 30 gives fast 40. Half of that moves to infantry below, leaving fast
        ' 20 and infantry plus 20.
        wproduction_FastTank = (strategicAi.pathWar_Offensive + 10)
        ' Example: pathTech_Artillery 60 gives artillery 15, and pathWar_Defensive 40 gives
        ' infantry CInt(45) = 45 before the exchange below.
        wproduction_Artillery = CInt(strategicAi.pathTech_Artillery / 4)
        wproduction_Inf = CInt((50 + strategicAi.pathWar_Defensive) / 2)

        'exchange wproduction:
        tVar = CInt(wproduction_FastTank / 2)
        wproduction_FastTank = wproduction_FastTank - tVar
        wproduction_Inf = wproduction_Inf + tVar

        ' Snapshots before any restriction. The loss and kill rules pull back toward these, and
        ' 789 caps the fast floor with the fast snapshot.
        Dim origWProd_Fast_ToeVio, origWProd_Air_ToeVio, origWproduction_Flak_ToeVio As Integer
        origWProd_Fast_ToeVio = wproduction_FastTank
        origWProd_Air_ToeVio = var_SuggestedAir
        origWproduction_Flak_ToeVio = var_SuggestedFlak

        ai.AddLog("General:")
        ai.AddLog("----------------------------------------------------")


        'Restrict Production in times of war
        If var_ExistingSoldiers < 20 Then
            wproduction_FastTank = CInt(wproduction_FastTank / 3)
            wproduction_Artillery = CInt(wproduction_Artillery / 10)
            var_SuggestedAir = CInt(var_SuggestedAir / 10)
            var_SuggestedFlak = CInt(var_SuggestedFlak / 10)
            ai.AddLog("Soldier Percentage < 20 => Tank-Art DIVIDED /3 ")
        ElseIf var_ExistingSoldiers < 30 Then
            wproduction_FastTank = CInt(wproduction_FastTank / 2)
            wproduction_Artillery = CInt(wproduction_Artillery / 5)
            var_SuggestedAir = CInt(var_SuggestedAir / 5)
            var_SuggestedFlak = CInt(var_SuggestedFlak / 5)
            ai.AddLog("Soldier Percentage < 30 => Tank-Art DIVIDED /2")
        ElseIf var_ExistingSoldiers < 40 Then
            wproduction_FastTank = CInt(wproduction_FastTank / 1.5)
            wproduction_Artillery = CInt(wproduction_Artillery / 3)
            var_SuggestedAir = CInt(var_SuggestedAir / 3)
            var_SuggestedFlak = CInt(var_SuggestedFlak / 3)
            ai.AddLog("Soldier Percentage < 40 => Tank-Art DIVIDED /2")
        ElseIf var_ExistingSoldiers < 50 Then
            wproduction_Artillery = CInt(wproduction_Artillery / 2)
            var_SuggestedAir = CInt(var_SuggestedAir / 2)
            var_SuggestedFlak = CInt(var_SuggestedFlak / 2)
            ai.AddLog("Soldier Percentage < 50 => Tank-Art DIVIDED /1.5")
        End If


        'restrict Production based on existing InfproductionLevel
        Dim shqPoolIp As Integer
        shqPoolIp = itemProduction(8)
        ' Infantry production capacity is the larger of item 8 production and the SHQ's item 8
        ' stock.
        If data.UnitObj(shqUnitNr).items.list.FindWeight(8, -1, -1, -1, -1, -1) > shqPoolIp Then
            shqPoolIp = data.UnitObj(shqUnitNr).items.list.FindWeight(8, -1, -1, -1, -1, -1)
        End If
        ' Bands compare the soldier shortfall with multiples of capacity, largest first. Example:
        ' capacity 100 and shortfall 450 exceed 400 (100/0.25), giving /10.
        If VAR_IdealSoldier - VAR_CurrentSoldier > (shqPoolIp / 0.25) Then
            wproduction_FastTank = CInt(wproduction_FastTank / 10)
            wproduction_Artillery = CInt(wproduction_Artillery / 10)
            var_SuggestedAir = CInt(var_SuggestedAir / 10)
            var_SuggestedFlak = CInt(var_SuggestedFlak / 10)
            ai.AddLog("Soldiers needed > IP / 0.25 => Tank-Art DIVIDED /10 ")
        ElseIf VAR_IdealSoldier - VAR_CurrentSoldier > (shqPoolIp / 0.33) Then
            wproduction_FastTank = CInt(wproduction_FastTank / 7)
            wproduction_Artillery = CInt(wproduction_Artillery / 7)
            var_SuggestedAir = CInt(var_SuggestedAir / 7)
            var_SuggestedFlak = CInt(var_SuggestedFlak / 7)
            ai.AddLog("Soldiers needed > IP / 0.33=> Tank-Art DIVIDED /7")
        ElseIf VAR_IdealSoldier - VAR_CurrentSoldier > (shqPoolIp / 0.5) Then
            wproduction_FastTank = CInt(wproduction_FastTank / 4)
            wproduction_Artillery = CInt(wproduction_Artillery / 4)
            var_SuggestedAir = CInt(var_SuggestedAir / 4)
            var_SuggestedFlak = CInt(var_SuggestedFlak / 4)
            ai.AddLog("Soldiers needed > IP / 0.5 => Tank-Art DIVIDED /4")
        ElseIf VAR_IdealSoldier - VAR_CurrentSoldier > (shqPoolIp / 0.75) Then
            wproduction_FastTank = CInt(wproduction_FastTank / 3)
            wproduction_Artillery = CInt(wproduction_Artillery / 3)
            var_SuggestedAir = CInt(var_SuggestedAir / 3)
            var_SuggestedFlak = CInt(var_SuggestedFlak / 3)
            ai.AddLog("Soldiers needed > IP / 0.75 => Tank-Art DIVIDED /3")
        ElseIf VAR_IdealSoldier - VAR_CurrentSoldier > (shqPoolIp / 1) Then
            wproduction_FastTank = CInt(wproduction_FastTank / 2.5)
            wproduction_Artillery = CInt(wproduction_Artillery / 2.5)
            var_SuggestedAir = CInt(var_SuggestedAir / 2)
            var_SuggestedFlak = CInt(var_SuggestedFlak / 2)
            ai.AddLog("Soldiers needed > IP / 1 => Tank-Art DIVIDED /2.5")
        ElseIf VAR_IdealSoldier - VAR_CurrentSoldier > (shqPoolIp / 1.5) Then
            wproduction_FastTank = CInt(wproduction_FastTank / 2)
            wproduction_Artillery = CInt(wproduction_Artillery / 2)
            var_SuggestedAir = CInt(var_SuggestedAir / 1.5)
            var_SuggestedFlak = CInt(var_SuggestedFlak / 1.5)
            ai.AddLog("Soldiers needed > IP / 1.5 => Tank-Art DIVIDED /2")
        ElseIf VAR_IdealSoldier - VAR_CurrentSoldier > (shqPoolIp / 2) Then
            wproduction_FastTank = CInt(wproduction_FastTank / 1.5)
            wproduction_Artillery = CInt(wproduction_Artillery / 1.5)
            ai.AddLog("Soldiers needed > IP / 2 => Tank-Art DIVIDED /1.5")
        End If

        ' Measured against the ideal before max recruitment. The last three bands fall back to the
        ' absolute shortfall.
        If VAR_CurrentSoldier < VAR_IdealSoldier_BeforeMaxRecruit * 0.1 Then
            ' Example: an ideal of 5000 before max recruitment and 400 soldiers (under 500) divide
            ' fast and artillery by 6 and air and flak by 4. This chain runs after the capacity
            ' chain, so both cuts stack.
            wproduction_FastTank = CInt(wproduction_FastTank / 6)
            wproduction_Artillery = CInt(wproduction_Artillery / 6)
            var_SuggestedAir = CInt(var_SuggestedAir / 4)
            var_SuggestedFlak = CInt(var_SuggestedFlak / 4)
            ai.AddLog("Current Soldier < Ideal Soldier => Tank-Art DIVIDED /6")
        ElseIf VAR_CurrentSoldier < VAR_IdealSoldier_BeforeMaxRecruit * 0.2 Then
            wproduction_FastTank = CInt(wproduction_FastTank / 4)
            wproduction_Artillery = CInt(wproduction_Artillery / 4)
            var_SuggestedAir = CInt(var_SuggestedAir / 2)
            var_SuggestedFlak = CInt(var_SuggestedFlak / 2)
            ai.AddLog("Current Soldier < Ideal Soldier => Tank-Art DIVIDED /4")
        ElseIf VAR_CurrentSoldier < VAR_IdealSoldier_BeforeMaxRecruit * 0.3 Then
            wproduction_FastTank = CInt(wproduction_FastTank / 2)
            wproduction_Artillery = CInt(wproduction_Artillery / 2)
            ai.AddLog("Current Soldier < Ideal Soldier => Tank-Art DIVIDED /2")

        ElseIf VAR_IdealSoldier - VAR_CurrentSoldier > 350 Then
            wproduction_FastTank = CInt(wproduction_FastTank / 1.4)
            wproduction_Artillery = CInt(wproduction_Artillery / 2)
            var_SuggestedAir = CInt(var_SuggestedAir * 0.66)
            var_SuggestedFlak = CInt(var_SuggestedFlak * 0.66)
            ai.AddLog("Diff Ideal-Cur Soldier >300 = Tank-Art DIV /2")
        ElseIf VAR_IdealSoldier - VAR_CurrentSoldier > 250 Then
            wproduction_FastTank = CInt(wproduction_FastTank * 0.75)
            wproduction_Artillery = CInt(wproduction_Artillery * 0.66)
            var_SuggestedAir = CInt(var_SuggestedAir * 0.8)
            var_SuggestedFlak = CInt(var_SuggestedFlak * 0.8)
            ai.AddLog("Diff Ideal-Cur Soldier >200 = Tank-Art DIV *0.66")
        ElseIf VAR_IdealSoldier - VAR_CurrentSoldier > 150 Then
            wproduction_FastTank = CInt(wproduction_FastTank * 0.9)
            wproduction_Artillery = CInt(wproduction_Artillery * 0.8)
            var_SuggestedAir = CInt(var_SuggestedAir * 0.9)
            var_SuggestedFlak = CInt(var_SuggestedFlak * 0.9)
            ai.AddLog("Diff Ideal-Cur Soldier >200 = Tank-Art DIV *0.8")
        End If

        'Restrict fast troops in times of extreme war:
        If Me.useRedAlarm = True Then 'emergency!!
            wproduction_FastTank = CInt(wproduction_FastTank / 2)
            wproduction_Artillery = CInt(wproduction_Artillery / 2.5)
            var_SuggestedAir = CInt(var_SuggestedAir / 2.5)
            var_SuggestedFlak = CInt(var_SuggestedFlak / 2.5)
        ElseIf Me.useOrangeAlarm = True Then 'severe trouble!
            wproduction_FastTank = CInt(wproduction_FastTank / 1.5)
            wproduction_Artillery = CInt(wproduction_Artillery / 2)
            var_SuggestedAir = CInt(var_SuggestedAir / 2)
            var_SuggestedFlak = CInt(var_SuggestedFlak / 2)
        ElseIf Me.useYellowAlarm = True Then
            wproduction_FastTank = CInt(wproduction_FastTank / 1.25)
            wproduction_Artillery = CInt(wproduction_Artillery / 1.5)
            var_SuggestedAir = CInt(var_SuggestedAir / 1.5)
            var_SuggestedFlak = CInt(var_SuggestedFlak / 1.5)
        End If


        'Restrict fast troops if we are in need of recruits:
        If VAR_CurrentRecruits > 800 And VAR_CurrentRecruits > (VAR_CurrentSoldier / 10) Then
            If wproduction_FastTank < (reservePercent * 5) Then
                wproduction_FastTank = CInt(wproduction_FastTank / 32)
            End If
            If wproduction_Artillery < (artPercent * 5) Then
                wproduction_Artillery = CInt(wproduction_Artillery / 45)
            End If
            If var_SuggestedAir < (friendly_Air * 5) Then
                var_SuggestedAir = CInt(var_SuggestedAir / 30)
            End If
            If var_SuggestedFlak < (friendly_Flak * 5) Then
                var_SuggestedFlak = CInt(var_SuggestedFlak / 30)
            End If
            ai.AddLog("Current Recruits is HIGH => Tank-Art DIVIDED /32")

        ElseIf VAR_CurrentRecruits > 600 And VAR_CurrentRecruits > (VAR_CurrentSoldier / 8) Then
            If wproduction_FastTank < (reservePercent * 4.5) Then
                wproduction_FastTank = CInt(wproduction_FastTank / 9)
            End If
            If wproduction_Artillery < (artPercent * 4.5) Then
                wproduction_Artillery = CInt(wproduction_Artillery / 16)
            End If
            If var_SuggestedAir < (friendly_Air * 4.5) Then
                var_SuggestedAir = CInt(var_SuggestedAir / 4)
            End If
            If var_SuggestedFlak < (friendly_Flak * 4.5) Then
                var_SuggestedFlak = CInt(var_SuggestedFlak / 10)
            End If
            ai.AddLog("Current Recruits is HIGH => Tank-Art DIVIDED /9")

        ElseIf VAR_CurrentRecruits > 400 And VAR_CurrentRecruits > (VAR_CurrentSoldier / 6) Then
            If wproduction_FastTank < (reservePercent * 3) Then
                wproduction_FastTank = CInt(wproduction_FastTank / 6)
            End If
            If wproduction_Artillery < (artPercent * 4) Then
                wproduction_Artillery = CInt(wproduction_Artillery / 8)
            End If
            If var_SuggestedAir < (friendly_Air * 3) Then
                var_SuggestedAir = CInt(var_SuggestedAir / 2)
            End If
            If var_SuggestedFlak < (friendly_Flak * 4) Then
                var_SuggestedFlak = CInt(var_SuggestedFlak / 5)
            End If
            ai.AddLog("Current Recruits is HIGH => Tank-Art DIVIDED /6")

        ElseIf VAR_CurrentRecruits > 300 And VAR_CurrentRecruits > (VAR_CurrentSoldier / 5) Then
            If wproduction_FastTank < (reservePercent * 3) Then
                wproduction_FastTank = CInt(wproduction_FastTank / 4.5)
            End If
            If wproduction_Artillery < (artPercent * 3) Then
                wproduction_Artillery = CInt(wproduction_Artillery / 6)
            End If
            If var_SuggestedAir < (friendly_Air * 2) Then
                var_SuggestedAir = CInt(var_SuggestedAir / 1.5)
            End If
            If var_SuggestedFlak < (friendly_Flak * 3) Then
                var_SuggestedFlak = CInt(var_SuggestedFlak / 3)
            End If
            ai.AddLog("Current Recruits is HIGH => Tank-Art DIVIDED /4.5")

        ElseIf VAR_CurrentRecruits > 200 And VAR_CurrentRecruits > (VAR_CurrentSoldier / 4) Then
            If wproduction_FastTank < (reservePercent * 2.5) Then
                wproduction_FastTank = CInt(wproduction_FastTank / 3)
            End If
            If wproduction_Artillery < (artPercent * 2.5) Then
                wproduction_Artillery = CInt(wproduction_Artillery / 4)
            End If
            If var_SuggestedFlak < (friendly_Flak * 2.5) Then
                var_SuggestedFlak = CInt(var_SuggestedFlak / 2)
            End If
            ai.AddLog("Current Recruits is HIGH => Tank-Art DIVIDED /3")

        ElseIf VAR_CurrentRecruits > 100 And VAR_CurrentRecruits > (VAR_CurrentSoldier / 3) Then
            If wproduction_FastTank < (reservePercent * 2) Then
                wproduction_FastTank = CInt(wproduction_FastTank / 1.5)
            End If
            If wproduction_Artillery < (artPercent * 2) Then
                wproduction_Artillery = CInt(wproduction_Artillery / 2)
            End If
            ai.AddLog("Current Recruits is HIGH => Tank-Art DIVIDED /1.5")

        End If


        ' Thinly held fronts cut fast troops and artillery. Dense fronts raise them, up to x2 fast
        ' and x1.5 artillery.
        If unitsPerFrontHex < 0.05 Then
            wproduction_FastTank = CInt(wproduction_FastTank / 16)
            wproduction_Artillery = CInt(wproduction_Artillery / 32)
            var_SuggestedAir = CInt(var_SuggestedAir / 10)
            var_SuggestedFlak = CInt(var_SuggestedFlak / 20)
        ElseIf unitsPerFrontHex < 0.1 Then
            wproduction_FastTank = CInt(wproduction_FastTank / 4)
            wproduction_Artillery = CInt(wproduction_Artillery / 16)
            var_SuggestedAir = CInt(var_SuggestedAir / 2)
            var_SuggestedFlak = CInt(var_SuggestedFlak / 10)
        ElseIf unitsPerFrontHex < 0.15 Then
            wproduction_FastTank = CInt(wproduction_FastTank / 3)
            wproduction_Artillery = CInt(wproduction_Artillery / 8)
            var_SuggestedAir = CInt(var_SuggestedAir / 1.5)
            var_SuggestedFlak = CInt(var_SuggestedFlak / 8)
        ElseIf unitsPerFrontHex < 0.2 Then
            wproduction_FastTank = CInt(wproduction_FastTank / 2)
            wproduction_Artillery = CInt(wproduction_Artillery / 4)
            var_SuggestedFlak = CInt(var_SuggestedFlak / 4)
        ElseIf unitsPerFrontHex < 0.3 Then
            wproduction_FastTank = CInt(wproduction_FastTank / 1)
            wproduction_Artillery = CInt(wproduction_Artillery / 2)
        ElseIf unitsPerFrontHex < 0.4 Then
            'nothing happens
        ElseIf unitsPerFrontHex < 0.5 Then
            wproduction_FastTank = CInt(wproduction_FastTank * 1.3)
        ElseIf unitsPerFrontHex < 0.7 Then
            wproduction_FastTank = CInt(wproduction_FastTank * 1.5)
            wproduction_Artillery = CInt(wproduction_Artillery * 1.2)
        ElseIf unitsPerFrontHex < 0.9 Then
            wproduction_FastTank = CInt(wproduction_FastTank * 1.7)
            wproduction_Artillery = CInt(wproduction_Artillery * 1.35)
        Else 'probably very rich at units..
            wproduction_FastTank = wproduction_FastTank * 2
            wproduction_Artillery = CInt(wproduction_Artillery * 1.5)
        End If


        'modify by losses and kills of recent wars
        Dim backUpTank, backUpAir, backUpFlak As Integer
        Dim tankKillMod, airKillMod As Single

        ' Values after the density step. 653-655 blend the loss and kill results back toward them.
        backUpAir = var_SuggestedAir
        backUpFlak = var_SuggestedFlak
        backUpTank = wproduction_FastTank
        ' Kills are scaled inversely by the existing share. Example: friendly_Tank 19 gives 2, so
        ' 20 tank kills count as 40.
        tankKillMod = 40 / (friendly_Tank + 1)
        ' The +1 keeps the divisor positive when a share is 0. A share of 0 gives the largest
        ' factor: 40 for tanks, 30 for air.
        airKillMod = 30 / (friendly_Air + 1)

        ' Loss rules move the current value back toward the pre-restriction snapshot: a third of
        ' the way when one loss source dominates above 20, and half of the way when a source
        ' exceeds 35. Both can apply. Example: snapshot 30, fast 6 and tank losses 40 give
        ' (30+12)/3 = 14, then (30+14)/2 = 22.
        If strategicAi.OurLossDueToAir > strategicAi.OurLossDueToTank And strategicAi.OurLossDueToAir > 20 Then
            var_SuggestedAir = CInt((origWProd_Air_ToeVio + var_SuggestedAir + var_SuggestedAir) / 3)
            var_SuggestedFlak = CInt((origWproduction_Flak_ToeVio + var_SuggestedFlak + var_SuggestedFlak) / 3)
        ElseIf strategicAi.OurLossDueToTank > strategicAi.OurLossDueToAir And strategicAi.OurLossDueToTank > 20 Then
            wproduction_FastTank = CInt((origWProd_Fast_ToeVio + wproduction_FastTank + wproduction_FastTank) / 3)
        End If
        If strategicAi.OurLossDueToAir > 35 Then
            var_SuggestedAir = CInt((origWProd_Air_ToeVio + var_SuggestedAir) / 2)
            var_SuggestedFlak = CInt((origWproduction_Flak_ToeVio + var_SuggestedFlak) / 2)
        End If
        If strategicAi.OurLossDueToTank > 35 Then
            wproduction_FastTank = CInt((origWProd_Fast_ToeVio + wproduction_FastTank) / 2)
        End If

        ' Kill rules look at scaled kills and may replace the value outright. Example:
        ' friendly_Air 2 gives airKillMod 10, so 6 air kills count as 60. That is above 50, so air
        ' becomes 1.5 times its snapshot regardless of the loss steps.
        If strategicAi.OurKillDueToAir * airKillMod > 50 Then
            var_SuggestedAir = CInt(origWProd_Air_ToeVio * 1.5)
        ElseIf strategicAi.OurKillDueToAir * airKillMod > 30 Then
            var_SuggestedAir = CInt((origWProd_Air_ToeVio * 1.5 + var_SuggestedAir) / 2)
        ElseIf strategicAi.OurKillDueToAir * airKillMod > 15 Then
            var_SuggestedAir = CInt((origWProd_Air_ToeVio + var_SuggestedAir + var_SuggestedAir) / 3)
        End If
        If strategicAi.OurKillDueToTank * tankKillMod > 50 Then
            wproduction_FastTank = CInt(origWProd_Fast_ToeVio * 1.5)
        ElseIf strategicAi.OurKillDueToTank * tankKillMod > 30 Then
            wproduction_FastTank = CInt((origWProd_Fast_ToeVio * 1.5 + wproduction_FastTank) / 2)
        ElseIf strategicAi.OurKillDueToTank * tankKillMod > 15 Then
            wproduction_FastTank = CInt((origWProd_Fast_ToeVio + wproduction_FastTank + wproduction_FastTank) / 3)
        End If

        ' Loss and kill effects are damped: fast moves a third of the way, air and flak half.
        ' Example: backup 12 and result 30 give 18.
        wproduction_FastTank = CInt((wproduction_FastTank + backUpTank + backUpTank) / 3)
        var_SuggestedAir = CInt((var_SuggestedAir + backUpAir) / 2)
        var_SuggestedFlak = CInt((var_SuggestedFlak + backUpFlak) / 2)


        'Restrict fast troops in times of oil shortness
        tVar4 = Math.Max(itemProduction(1), CInt(data.UnitObj(shqUnitNr).items.list.FindWeight(1, -1, -1, -1, -1, -1) / 2))
        tVar5 = itemNeed(1)
        If tVar5 * 0.25 > tVar4 Or tVar4 < 40 Then
            tVar2 = wproduction_FastTank - 5
            If tVar2 > 0 Then
                wproduction_FastTank = 5
                wproduction_Artillery = wproduction_Artillery + CInt(tVar2 / 2)
                wproduction_Inf = wproduction_Inf + CInt(tVar2 / 2)
            End If
        ElseIf tVar5 * 0.33 > tVar4 Or tVar4 < 70 Then
            tVar2 = wproduction_FastTank - 8
            If tVar2 > 0 Then
                wproduction_FastTank = 8
                wproduction_Artillery = wproduction_Artillery + CInt(tVar2 / 2)
                wproduction_Inf = wproduction_Inf + CInt(tVar2 / 2)
            End If
        ElseIf tVar5 * 0.45 > tVar4 Or tVar4 < 100 Then
            tVar2 = wproduction_FastTank - 12
            If tVar2 > 0 Then
                wproduction_FastTank = 12
                wproduction_Artillery = wproduction_Artillery + CInt(tVar2 / 2)
                wproduction_Inf = wproduction_Inf + CInt(tVar2 / 2)
            End If
        ElseIf tVar5 * 0.66 > tVar4 Or tVar4 < 140 Then
            tVar2 = wproduction_FastTank - 16
            If tVar2 > 0 Then
                wproduction_FastTank = 16
                wproduction_Artillery = wproduction_Artillery + CInt(tVar2 / 2)
                wproduction_Inf = wproduction_Inf + CInt(tVar2 / 2)
            End If
        ElseIf tVar5 * 0.8 > tVar4 Or tVar4 < 140 Then
            tVar2 = wproduction_FastTank - 20
            If tVar2 > 0 Then
                wproduction_FastTank = 20
                wproduction_Artillery = wproduction_Artillery + CInt(tVar2 / 2)
                wproduction_Inf = wproduction_Inf + CInt(tVar2 / 2)
            End If
        ElseIf tVar5 * 1 > tVar4 Or tVar4 < 140 Then
            tVar2 = wproduction_FastTank - 24
            If tVar2 > 0 Then
                wproduction_FastTank = 24
                wproduction_Artillery = wproduction_Artillery + CInt(tVar2 / 2)
                wproduction_Inf = wproduction_Inf + CInt(tVar2 / 2)
            End If
        End If

        ' Soft caps with falling slopes, then a hard cap. Example: air 30 becomes 27; fast 90
        ' becomes 76 and then 68.
        If var_SuggestedAir > 20 Then
            var_SuggestedAir = 20 + CInt((var_SuggestedAir - 20) * 0.66)
        End If
        If var_SuggestedAir > 27 Then
            var_SuggestedAir = 27 + CInt((var_SuggestedAir - 27) * 0.5)
        End If
        If var_SuggestedAir > 34 Then
            var_SuggestedAir = 34 + CInt((var_SuggestedAir - 34) * 0.33)
        End If
        If var_SuggestedAir > 40 Then
            var_SuggestedAir = 40
        End If
        If wproduction_FastTank > 50 Then
            wproduction_FastTank = 50 + CInt((wproduction_FastTank - 50) * 0.66)
        End If
        If wproduction_FastTank > 60 Then
            wproduction_FastTank = 60 + CInt((wproduction_FastTank - 60) * 0.5)
        End If
        If wproduction_FastTank > 70 Then
            wproduction_FastTank = 70 + CInt((wproduction_FastTank - 70) * 0.25)
        End If
        If wproduction_FastTank > 75 Then
            wproduction_FastTank = 75
        End If

        Dim airCap As Integer
        ' Air cap grows with the round. Example: round 0 gives 12, round 16 gives 19 + 2 = 21.
        airCap = 5 + CInt(Math.Sqrt(Math.Sqrt(data.Round + 1)) * 7)
        If data.Round > 10 Then
            airCap = airCap + 2
        End If
        If data.Round > 25 Then
            airCap = airCap + 2
        End If
        If data.Round > 40 Then
            airCap = airCap + 2
        End If
        If data.Round > 80 Then
            airCap = airCap + 2
        End If
        If var_SuggestedAir > airCap Then
            var_SuggestedAir = airCap
        End If

        'little recruits available modifier
        Dim recruitMod As Single
        ' Recruits available per turn against a tenth of the soldiers (at least 80), kept within
        ' 0.05..1. It then rises as the army falls short of ideal, clamped to 0.05..3. Example:
        ' growth 40 plus stock 166/1.66 gives 140; 2000 soldiers give 201, so 0.70 at 60%
        ' strength.
        tVar2 = Math.Max(VAR_RecruitGrowth + CInt(data.UnitObj(shqUnitNr).items.list.FindWeight(9, -1, -1, -1, -1, -1) / 1.66), newItems.FindWeight(9, -1, -1, -1, -1, -1))
        If tVar2 < 10 Then
            tVar2 = 10
        End If
        tVar3 = Math.Max(80, CInt(VAR_CurrentSoldier / 10))
        tVar3 = tVar3 + 1
        recruitMod = Math.Max(0.05F, tVar2 / tVar3)
        recruitMod = Math.Min(1.0F, recruitMod)
        ' The strength bands then scale the value. Example: above 90% of ideal a third is kept, at
        ' 60% it is unchanged, and at 15% it doubles.
        If VAR_CurrentSoldier > VAR_IdealSoldier * 0.9 Then
            recruitMod = recruitMod * 0.33
        ElseIf VAR_CurrentSoldier > VAR_IdealSoldier * 0.8 Then
            recruitMod = recruitMod * 0.5
        ElseIf VAR_CurrentSoldier > VAR_IdealSoldier * 0.7 Then
            recruitMod = recruitMod * 0.75
        ElseIf VAR_CurrentSoldier > VAR_IdealSoldier * 0.5 Then
            recruitMod = recruitMod * 1.0F
        ElseIf VAR_CurrentSoldier > VAR_IdealSoldier * 0.35 Then
            recruitMod = recruitMod * 1.25
        ElseIf VAR_CurrentSoldier > VAR_IdealSoldier * 0.2 Then
            recruitMod = recruitMod * 1.5
        Else
            recruitMod = recruitMod * 2.0F
        End If
        If recruitMod < 0.05 Then
            recruitMod = 0.05F
        End If
        If recruitMod > 3 Then
            recruitMod = 3
        End If
        ' A recruitMod above 1 raises infantry. Only a value below 1 also reaches artillery.
        wproduction_Inf = CInt(wproduction_Inf * recruitMod)
        If recruitMod < 1 Then
            ' Artillery takes only half of a recruit cut. Example: at 0.7 it keeps 0.85.
            wproduction_Artillery = CInt((wproduction_Artillery + CInt(wproduction_Artillery * recruitMod)) / 2)
        End If
        ai.AddLog("Litte Recruits Available Modifier = " & recruitMod.ToString)

        Dim ratio As Single
        ratio = wproduction_FastTank / (1 + wproduction_Inf)
        ' Fast gets a floor of inf/7 + 1, but never above the pre-restriction fast weight.
        ' Artillery stays between inf/20 + 1 and inf/3 + 1.
        If ratio < 0.15 Then
            ' Example: infantry 70 and fast 5 give a ratio of about 0.07, so fast becomes CInt(10)
            ' + 1 = 11. It is lowered to the snapshot if the snapshot is smaller.
            wproduction_FastTank = CInt(wproduction_Inf / 7) + 1
            If wproduction_FastTank > origWProd_Fast_ToeVio Then
                wproduction_FastTank = origWProd_Fast_ToeVio
            End If
        End If
        ratio = wproduction_Artillery / (1 + wproduction_Inf)
        ' Example: infantry 80 and artillery 2 give about 0.025, so artillery becomes 5. Artillery
        ' 40 with infantry 60 exceeds 20 and becomes 21.
        If ratio < 0.05 Then
            wproduction_Artillery = CInt(wproduction_Inf / 20) + 1
        End If
        If wproduction_Artillery > wproduction_Inf / 3 Then
            wproduction_Artillery = CInt(wproduction_Inf / 3) + 1
        End If
        ' Rescale the three weights to about 100 in total.
        ratio = 100 / (wproduction_FastTank + wproduction_Artillery + wproduction_Inf)
        wproduction_FastTank = CInt(wproduction_FastTank * ratio)
        wproduction_Inf = CInt(wproduction_Inf * ratio)
        wproduction_Artillery = CInt(wproduction_Artillery * ratio)

        tVar4 = Math.Max(itemProduction(1), CInt(data.UnitObj(shqUnitNr).items.list.FindWeight(1, -1, -1, -1, -1, -1) / 2))
        tVar5 = itemNeed(1)
        ' Only when oil need exceeds supply and exceeds 40, and poolPreferedAssetType(4) is in
        ' 341..358 or below 1. Fast and air are halved, capped at 20 and 15, then scaled by
        ' supply/need. Example: fast 30 gives 15, and supply 100 against need 200 gives 8.
        If tVar5 > tVar4 And tVar5 > 40 Then
            If poolPreferedAssetType(4) >= 341 And poolPreferedAssetType(4) < 359 Then
                wproduction_FastTank = CInt(wproduction_FastTank / 2)
                var_SuggestedAir = CInt(var_SuggestedAir / 2)
                If wproduction_FastTank > 20 Then
                    wproduction_FastTank = 20
                End If
                If var_SuggestedAir > 15 Then
                    var_SuggestedAir = 15
                End If
                wproduction_FastTank = CInt((wproduction_FastTank * tVar4) / tVar5)
                var_SuggestedAir = CInt((var_SuggestedAir * tVar4) / tVar5)
            ElseIf poolPreferedAssetType(4) < 1 Then
                wproduction_FastTank = CInt(wproduction_FastTank / 2)
                var_SuggestedAir = CInt(var_SuggestedAir / 2)
                If wproduction_FastTank > 20 Then
                    wproduction_FastTank = 20
                End If
                If var_SuggestedAir > 15 Then
                    var_SuggestedAir = 15
                End If
                wproduction_FastTank = CInt((wproduction_FastTank * tVar4) / tVar5)
                var_SuggestedAir = CInt((var_SuggestedAir * tVar4) / tVar5)
            End If
        End If
        ' Renormalises after the oil cut, so weight removed from fast returns to infantry and
        ' artillery in proportion to their size.
        ratio = 100 / (wproduction_FastTank + wproduction_Artillery + wproduction_Inf)
        wproduction_FastTank = CInt(wproduction_FastTank * ratio)
        wproduction_Inf = CInt(wproduction_Inf * ratio)
        wproduction_Artillery = CInt(wproduction_Artillery * ratio)

        ' Early rounds subtract flat amounts. Negative results are clamped at 898-911.
        If data.Round < 10 Then
            ' Example: in round 5, fast 20, artillery 15, air 6 and flak 4 become 17, 10, 1 and
            ' -5. Flak then goes to 1 at the floors further down.
            wproduction_FastTank = wproduction_FastTank - 3
            wproduction_Artillery = wproduction_Artillery - 5
            var_SuggestedAir = var_SuggestedAir - 5
            var_SuggestedFlak = var_SuggestedFlak - 9
        ElseIf data.Round < 20 Then
            wproduction_FastTank = wproduction_FastTank - 2
            wproduction_Artillery = wproduction_Artillery - 3
            var_SuggestedAir = var_SuggestedAir - 2
            var_SuggestedFlak = var_SuggestedFlak - 5
        ElseIf data.Round < 30 Then
            wproduction_FastTank = wproduction_FastTank - 1
            wproduction_Artillery = wproduction_Artillery - 2
            var_SuggestedFlak = var_SuggestedFlak - 3
        End If

        Dim artShiftKey As Integer
        ' Only for Designer 186 and up. Game key 76 above 2 moves (key-2)/15 of infantry to
        ' artillery, at most a third. Example: key 7 with infantry 60 moves 20.
        If CInt(Val(DrawMod.TGame.Data.Designer)) >= 186 Then
            artShiftKey = CInt(Val(DrawMod.TGame.Data.StringListObj(slotGameKeys).GetData(0, 76, 2)))
            If artShiftKey > 2 Then
                tVar = CInt(wproduction_Inf * (artShiftKey - 2) / 15)
                If tVar > CInt(wproduction_Inf / 3) Then
                    tVar = CInt(wproduction_Inf / 3)
                End If
                wproduction_Inf = wproduction_Inf - tVar
                wproduction_Artillery = wproduction_Artillery + tVar
            End If
        End If

        ' Own chain counts can only raise the shares. They are percentages of
        ' strong+reserve+small, medium excluded.
        If pathDefAir > 0 Then
            ' Example: 3 flak units against strong 4, reserve 6 and small 2 give 25, which
            ' replaces a lower friendly_Flak.
            tVar7 = CInt((pathDefAir * 100) / Math.Max(1, pathStrong + pathReserve + pathSmall))
            If tVar7 > friendly_Flak Then
                friendly_Flak = tVar7
            End If
        End If
        If airUnits > 0 Then
            tVar7 = CInt((airUnits * 100) / Math.Max(1, pathStrong + pathReserve + pathSmall))
            If tVar7 > friendly_Air Then
                friendly_Air = tVar7
            End If
        End If
        If pathSmall > 0 Then
            ' Elite units are already in pathSmall, so they count twice here. Example: small 4
            ' with 2 elite over a base of 12 gives 50.
            tVar7 = CInt(((pathSmall + pathElite) * 100) / Math.Max(1, pathStrong + pathReserve + pathSmall))
            If tVar7 > friendly_Art Then
                friendly_Art = tVar7
            End If
        End If

        ' Renormalises after the raises, so a raised artillery share takes room from infantry and
        ' tank. Example: art 50, tank 30 and infantry 40 sum to 120 and become 42, 25 and 33.
        tVar = friendly_Art + friendly_Inf + friendly_Tank
        If tVar > 0 Then
            friendly_Art = CInt((100 * friendly_Art) / tVar)
            friendly_Tank = CInt((100 * friendly_Tank) / tVar)
            friendly_Inf = CInt((100 * friendly_Inf) / tVar)
        End If

        ' Fast, artillery and infantry are rescaled to shares of 100 again, after the
        ' Designer-dependent shift moved weight from infantry to artillery.
        tVar = wproduction_Artillery + wproduction_Inf + wproduction_FastTank
        If tVar > 0 Then
            wproduction_Artillery = CInt((100 * wproduction_Artillery) / tVar)
            wproduction_FastTank = CInt((100 * wproduction_FastTank) / tVar)
            wproduction_Inf = CInt((100 * wproduction_Inf) / tVar)
        End If
        ' Air, flak, infantry and the friendly shares are floored at 1, so the divisions at
        ' 1031-1308 cannot divide by zero. Fast and artillery may be 0.
        If var_SuggestedFlak < 1 Then
            var_SuggestedFlak = 1
        End If
        If var_SuggestedAir < 1 Then
            var_SuggestedAir = 1
        End If
        If wproduction_Artillery < 1 Then
            wproduction_Artillery = 0
        End If
        If wproduction_Inf < 1 Then
            wproduction_Inf = 1
        End If
        If wproduction_FastTank < 1 Then
            wproduction_FastTank = 0
        End If
        If friendly_Inf < 1 Then
            friendly_Inf = 1
        End If
        If friendly_Tank < 1 Then
            friendly_Tank = 1
        End If
        If friendly_Art < 1 Then
            friendly_Art = 1
        End If
        ' An existing share above the ideal halves the ideal once more. The tank and artillery
        ' curves below also give 0 when the share still exceeds the halved ideal.
        If friendly_Tank > wproduction_FastTank Then
            wproduction_FastTank = CInt(wproduction_FastTank / 2)
        End If
        If friendly_Art > wproduction_Artillery Then
            wproduction_Artillery = CInt(wproduction_Artillery / 2)
        End If

        ' Third oil gate, same bands as 661. Here it scales fast and air instead of capping them.
        tVar4 = Math.Max(itemProduction(1), CInt(data.UnitObj(shqUnitNr).items.list.FindWeight(1, -1, -1, -1, -1, -1) / 2))
        tVar5 = itemNeed(1)
        ' Example: supply 60 with need 100 fails the first test (25 is not above 60, and 60 is not
        ' under 40). It meets the second through 60 < 70, so fast and air keep a tenth.
        If tVar5 * 0.25 > tVar4 Or tVar4 < 40 Then
            wproduction_FastTank = CInt(wproduction_FastTank * 0.05)
            var_SuggestedAir = CInt(var_SuggestedAir * 0.05)
        ElseIf tVar5 * 0.33 > tVar4 Or tVar4 < 70 Then
            wproduction_FastTank = CInt(wproduction_FastTank * 0.1)
            var_SuggestedAir = CInt(var_SuggestedAir * 0.1)
        ElseIf tVar5 * 0.45 > tVar4 Or tVar4 < 100 Then
            wproduction_FastTank = CInt(wproduction_FastTank * 0.2)
            var_SuggestedAir = CInt(var_SuggestedAir * 0.2)
        ElseIf tVar5 * 0.66 > tVar4 Or tVar4 < 140 Then
            wproduction_FastTank = CInt(wproduction_FastTank * 0.4)
            var_SuggestedAir = CInt(var_SuggestedAir * 0.4)
        ElseIf tVar5 * 0.8 > tVar4 Or tVar4 < 140 Then
            wproduction_FastTank = CInt(wproduction_FastTank * 0.6)
            var_SuggestedAir = CInt(var_SuggestedAir * 0.6)
        ElseIf tVar5 * 1 > tVar4 Or tVar4 < 140 Then
            wproduction_FastTank = CInt(wproduction_FastTank * 0.8)
            var_SuggestedAir = CInt(var_SuggestedAir * 0.8)
        End If

        Dim gameKey65, randomKey76, randomKey67, fastLimit As Integer
        gameKey65 = CInt(Val(data.StringListObj(slotGameKeys).GetData(0, 65, 2)))
        randomKey76 = CInt(Val(data.StringListObj(slotRandomKeys).GetData(0, 76, 2)))
        randomKey67 = CInt(Val(data.StringListObj(slotRandomKeys).GetData(0, 67, 2)))
        ' Example: randomKey67 = 3 gives 99, then 124 and 106. gameKey65 = 40 adds 20, giving 126,
        ' then 116 after the -10, then the cap of 100. Fast is capped at 45 and air at 35. Any
        ' randomKey76 above 0 leaves the floor 10 plus game key bonuses.
        fastLimit = randomKey67 * randomKey67 * 11
        fastLimit = CInt(fastLimit * 1.25)
        If randomKey76 > 0 Then
            fastLimit = 0
        ElseIf fastLimit > 100 Then
            fastLimit = 100 + CInt((fastLimit - 100) * 0.25)
        End If
        If gameKey65 < 66 Then
            fastLimit = fastLimit + 10
        End If
        If gameKey65 < 50 Then
            fastLimit = fastLimit + 10
        End If
        If gameKey65 < 33 Then
            fastLimit = fastLimit + 10
        End If
        fastLimit = fastLimit - 10
        If fastLimit < 10 Then
            fastLimit = 10
        End If
        If fastLimit > 100 Then
            fastLimit = 100
        End If
        ' The caps scale with fastLimit. At the full 100, fast is capped at 45 and air at 35. At
        ' the floor of 10 both get CInt(2.5) = 2, giving 22 and 12.
        wproduction_FastTank = Math.Min(wproduction_FastTank, 20 + CInt(25 * fastLimit / 100))
        var_SuggestedAir = Math.Min(var_SuggestedAir, 10 + CInt(25 * fastLimit / 100))

        ' The higher poolImportance(4), the harder fast and air are cut: above 2000 only a fifth
        ' is kept, above 500 four fifths.
        If poolImportance(4) > 2000 Then
            wproduction_FastTank = CInt(wproduction_FastTank * 0.2)
            var_SuggestedAir = CInt(var_SuggestedAir * 0.2)
        ElseIf poolImportance(4) > 1000 Then
            wproduction_FastTank = CInt(wproduction_FastTank * 0.5)
            var_SuggestedAir = CInt(var_SuggestedAir * 0.5)
        ElseIf poolImportance(4) > 500 Then
            wproduction_FastTank = CInt(wproduction_FastTank * 0.8)
            var_SuggestedAir = CInt(var_SuggestedAir * 0.8)
        End If

        ' Air is outside this rescale. The cuts above change air's level directly, while fast's
        ' cut is partly undone by rescaling.
        tVar = wproduction_Artillery + wproduction_Inf + wproduction_FastTank
        If tVar > 0 Then
            wproduction_Artillery = CInt((100 * wproduction_Artillery) / tVar)
            wproduction_FastTank = CInt((100 * wproduction_FastTank) / tVar)
            wproduction_Inf = CInt((100 * wproduction_Inf) / tVar)
        End If

        'radio supply modifier
        Dim radioProduction, radioNeed As Integer
        Dim radioMod As Single
        ' Radio supply is computed like oil supply, from item 4 production or half the SHQ stock.
        ' radioMod stays 1 only when supply covers need and is at least 4. It scales the militia
        ' and border guard types and gates the manpower rules below.
        radioProduction = Math.Max(itemProduction(4), CInt(data.UnitObj(shqUnitNr).items.list.FindWeight(4, -1, -1, -1, -1, -1) / 2))
        radioNeed = itemNeed(4)
        radioMod = 1
        ' The repeated "< 1" and "< 2" terms match only at the first of each pair, so the later
        ' one of each pair is decided by the need ratio alone.
        If radioNeed * 0.25 > radioProduction Or radioProduction < 1 Then
            radioMod = 0.02F
        ElseIf radioNeed * 0.33 > radioProduction Or radioProduction < 1 Then
            radioMod = 0.05F
        ElseIf radioNeed * 0.45 > radioProduction Or radioProduction < 2 Then
            radioMod = 0.1F
        ElseIf radioNeed * 0.66 > radioProduction Or radioProduction < 2 Then
            radioMod = 0.4F
        ElseIf radioNeed * 0.8 > radioProduction Or radioProduction < 3 Then
            radioMod = 0.65F
        ElseIf radioNeed * 1 > radioProduction Or radioProduction < 4 Then
            radioMod = 0.8F
        End If

        '************************************** REINFTYPE MODIFIERS *********************************************
        Dim reinfTypeMod(999) As Single
        For i = 0 To 999
            reinfTypeMod(i) = 1
        Next i

        ' The si values keep each ratio before its power curve. They decide the boost flags and
        ' var_siTank.
        Dim tMod, siAir, siFlak, siInf, siTank, siArt As Single

        'air
        If friendly_Air < 1 Then
            friendly_Air = 1
        End If
        ' Air weight is suggested over existing share, 0 when existing exceeds suggested or air is
        ' off, squared and soft-capped. Example: 20 over 5 gives 4, then 16, then 7.9.
        tMod = var_SuggestedAir / friendly_Air
        ' An existing share above the suggestion zeroes air outright. Flak, by contrast, keeps a
        ' small value unless its share exceeds the suggestion by a third.
        If friendly_Air > var_SuggestedAir Then
            tMod = 0
        End If
        If strategicAi.Air_Yes = False Then
            tMod = 0
        End If
        siAir = tMod
        If tMod > 0 Then
            tMod = tMod * tMod
        End If
        If tMod > 4 Then
            tMod = 2 + (tMod - 2) * 0.7F
        End If
        If tMod > 7 Then
            tMod = 4 + (tMod - 4) * 0.5F
        End If
        If tMod > 10 Then
            tMod = 7 + (tMod - 7) * 0.3F
        End If
        If tMod > 13 Then
            tMod = 10 + (tMod - 10) * 0.2F
        End If
        If tMod > 15 Then
            tMod = 15 + (tMod - 15) * 0.1F
        End If
        ' Under endangered manpower the cut is harder when radios are plentiful: radioMod 1 keeps
        ' a tenth, and 0.5 to 1 keeps a third. Below 0.5 the value stays as it is.
        If mp_isEndangered >= 100 Then
            If radioMod >= 1 Then
                tMod = tMod * 0.1F
            ElseIf radioMod >= 0.5 Then
                tMod = tMod * 0.33F
            End If
        End If
        ' Air_Cover and Air_Support of 50 leave the curve value unchanged.
        reinfTypeMod(59) = tMod * 0.33 * strategicAi.Air_Cover / 50
        reinfTypeMod(60) = tMod * strategicAi.Air_Cover / 50.0F
        reinfTypeMod(61) = tMod * 0.5 * strategicAi.Air_Support / 50
        reinfTypeMod(62) = tMod * 1.0F * strategicAi.Air_Support / 50.0F
        reinfTypeMod(63) = tMod * 1.0F * strategicAi.Air_Support / 50.0F
        reinfTypeMod(64) = 0

        'flak
        If friendly_Flak < 1 Then
            friendly_Flak = 1
        End If
        tMod = var_SuggestedFlak / friendly_Flak
        If strategicAi.Air_Yes = False And strategicAi.Air_JustFlak = False Then
            tMod = 0
        End If
        ' Small flak ratios are cubed or squared, and the bands below cut it further once the
        ' existing share nears the suggestion. Example: suggested 10 against existing 8 keeps
        ' 1.25, so type 65 gets 2.5.
        If tMod < 0.5 Then
            tMod = tMod * tMod * tMod
        ElseIf tMod < 0.75 Then
            tMod = tMod * tMod
        End If
        ' These tests run after the power step and compare the raw suggestion with the existing
        ' share. An existing share at or above the suggestion ends with at most a tenth of the
        ' ratio.
        If friendly_Flak * 0.75 > var_SuggestedFlak Then
            tMod = 0
        ElseIf friendly_Flak * 0.9 > var_SuggestedFlak Then
            tMod = tMod * 0.05
        ElseIf friendly_Flak >= var_SuggestedFlak Then
            tMod = tMod * 0.1F
        End If
        siFlak = tMod
        reinfTypeMod(65) = tMod * 2.0F
        reinfTypeMod(66) = tMod * 1
        reinfTypeMod(67) = tMod * 1

        'infantry
        Dim infBasic, infOther As Integer
        Dim infRatio As Single
        ' Share of basic infantry against twice the other infantry types, within 0.05..1. Example:
        ' 300 against 2x400 gives 0.375.
        infBasic = existingThreatList_normal.FindWeight(26, -1, -1, -1, -1, -1)
        infOther = existingThreatList_normal.FindWeight(37, -1, -1, -1, -1, -1) + existingThreatList_normal.FindWeight(38, -1, -1, -1, -1, -1) + _
        existingThreatList_normal.FindWeight(55, -1, -1, -1, -1, -1) + existingThreatList_normal.FindWeight(40, -1, -1, -1, -1, -1)
        infOther = infOther * 2
        If infOther < 1 Then
            infOther = 1
        End If
        If infBasic < 1 Then
            infBasic = 1
        End If
        infRatio = infBasic / infOther
        If infRatio > 1 Then
            infRatio = 1
        End If
        If infRatio < 0.05 Then
            infRatio = 0.05F
        End If
        ' Example: infantry weight 60 against share 40 gives 1.5, cubed 3.375. It is cut further
        ' as soldiers near or pass the ideal.
        tMod = wproduction_Inf / friendly_Inf
        ' siInf takes the ratio before any manpower or strength cut, so the boost comparison
        ' ignores those cuts.
        siInf = tMod
        If tMod > 0 Then
            tMod = tMod * tMod * tMod
        End If
        If tMod > 4 Then
            tMod = 4 + (tMod - 4) * 0.7F
        End If
        If tMod > 7 Then
            tMod = 7 + (tMod - 7) * 0.5F
        End If
        If tMod > 10 Then
            tMod = 10 + (tMod - 10) * 0.3F
        End If
        If tMod > 13 Then
            tMod = 13 + (tMod - 13) * 0.2F
        End If
        If tMod > 15 Then
            tMod = 15 + (tMod - 15) * 0.1F
        End If
        If mp_isEndangered >= 100 Then
            If radioMod >= 1 Then
                tMod = tMod * 0.25F
            ElseIf radioMod >= 0.5 Then
                tMod = tMod * 0.5F
            End If
        End If
        ' Example: soldiers at 95% of ideal keep a fifth of the infantry value, and above 110%
        ' only 5%.
        If VAR_CurrentSoldier > VAR_IdealSoldier * 1.1 Then
            tMod = tMod * 0.05
        ElseIf VAR_CurrentSoldier > VAR_IdealSoldier * 1 Then
            tMod = tMod * 0.1F
        ElseIf VAR_CurrentSoldier > VAR_IdealSoldier * 0.94 Then
            tMod = tMod * 0.2F
        ElseIf VAR_CurrentSoldier > VAR_IdealSoldier * 0.88 Then
            tMod = tMod * 0.4F
        ElseIf VAR_CurrentSoldier > VAR_IdealSoldier * 0.82 Then
            tMod = tMod * 0.7F
        End If
        ' Basic infantry takes the full value. Types 37, 38 and 55 take it scaled by infRatio, so
        ' they follow more closely as basic infantry grows against them and keep 5% at the floor.
        reinfTypeMod(26) = tMod
        reinfTypeMod(37) = tMod * infRatio
        reinfTypeMod(38) = tMod * infRatio
        reinfTypeMod(55) = tMod * infRatio
        ' Only type 40 is scaled by the strong/medium mix, since 26, 37, 38 and 55 were already
        ' set. At or below twice medium it becomes 0, and above five times medium it is unchanged.
        ' Example: strong 7, medium 2 gives /4.
        If pathStrong <= pathMedium * 5 Then
            If pathStrong > pathMedium * 4 Then
                tMod = tMod / 2
            ElseIf pathStrong > pathMedium * 3 Then
                tMod = tMod / 4
            ElseIf pathStrong > pathMedium * 2 Then
                tMod = tMod / 8
            Else
                tMod = 0
            End If
        End If
        reinfTypeMod(40) = tMod * infRatio

        'tanks
        tMod = wproduction_FastTank / friendly_Tank
        If friendly_Tank > wproduction_FastTank Then
            tMod = 0
        End If
        siTank = tMod
        If tMod > 0 Then
            tMod = tMod * tMod * tMod
        End If
        If tMod > 4 Then
            tMod = 4 + (tMod - 4) * 0.7F
        End If
        If tMod > 7 Then
            tMod = 7 + (tMod - 7) * 0.5F
        End If
        If tMod > 10 Then
            tMod = 10 + (tMod - 10) * 0.3F
        End If
        If tMod > 13 Then
            tMod = 13 + (tMod - 13) * 0.2F
        End If
        If tMod > 15 Then
            tMod = 15 + (tMod - 15) * 0.1F
        End If
        ' Same manpower damping as for infantry: a quarter with radioMod 1, half between 0.5 and
        ' 1.
        If mp_isEndangered >= 100 Then
            If radioMod >= 1 Then
                tMod = tMod * 0.25F
            ElseIf radioMod >= 0.5 Then
                tMod = tMod * 0.5F
            End If
        End If
        reinfTypeMod(29) = tMod
        reinfTypeMod(30) = tMod
        reinfTypeMod(31) = tMod
        reinfTypeMod(44) = tMod
        reinfTypeMod(46) = tMod
        reinfTypeMod(45) = tMod
        reinfTypeMod(39) = tMod
        reinfTypeMod(48) = tMod

        'artillery
        tMod = wproduction_Artillery / friendly_Art
        If friendly_Art > wproduction_Artillery Then
            tMod = 0
        End If
        siArt = tMod
        If tMod < 1 Then
            tMod = tMod * tMod * tMod
        End If
        If tMod > 4 Then
            tMod = 4 + (tMod - 4) * 0.7F
        End If
        If tMod > 7 Then
            tMod = 7 + (tMod - 7) * 0.5F
        End If
        If tMod > 10 Then
            tMod = 10 + (tMod - 10) * 0.3F
        End If
        If tMod > 13 Then
            tMod = 13 + (tMod - 13) * 0.2F
        End If
        If tMod > 15 Then
            tMod = 15 + (tMod - 15) * 0.1F
        End If
        ' Only 56 and 57 carry the radio factor. 49, 50, 28, 20 and 47 take the same curve value
        ' without it.
        reinfTypeMod(57) = tMod * radioMod
        reinfTypeMod(56) = tMod * radioMod

        Dim borderGuardRatio, militiaRatio As Single
        ' Both ratios add 1 to the denominator, so a zero command-troop weight gives the raw
        ' threat weight instead of a division by zero.
        borderGuardRatio = threat_BorderGuard / (1 + threat_CmdTroops)
        militiaRatio = threat_Militia / (1 + threat_CmdTroops)
        ' When manpower is plentiful and radio is adequate, militia (56) is forced up while rare
        ' against command troops and capped while common, then doubled; 57 is halved. Example:
        ' ratio 0.01 gives at least 16.
        If mp_isMuch >= 100 Then
            ' Below radioMod 0.5 the militia rule is skipped. Because the border guard rule is the
            ' ElseIf of the manpower test, plentiful manpower blocks that rule even when radios
            ' are short.
            If radioMod >= 0.5F Then
                If militiaRatio < 0.02 Then
                    reinfTypeMod(56) = Math.Max(8.0F, reinfTypeMod(56))
                ElseIf militiaRatio < 0.04 Then
                    reinfTypeMod(56) = Math.Max(2.0F, reinfTypeMod(56))
                ElseIf militiaRatio < 0.06 Then
                    reinfTypeMod(56) = Math.Max(1.0F, reinfTypeMod(56))
                ElseIf militiaRatio < 0.08 Then
                    reinfTypeMod(56) = Math.Min(0.5F, reinfTypeMod(56))
                ElseIf militiaRatio < 0.12 Then
                    reinfTypeMod(56) = Math.Min(0.5F, reinfTypeMod(56))
                Else
                    reinfTypeMod(56) = Math.Min(0.25F, reinfTypeMod(56))
                End If
                reinfTypeMod(56) = reinfTypeMod(56) * 2.0F
                reinfTypeMod(57) = reinfTypeMod(57) * 0.5F
            End If
        ElseIf mp_notInRush >= 100 AndAlso radioMod >= 0.5F Then
            If borderGuardRatio < 0.02 Then
                reinfTypeMod(57) = Math.Max(6.0F, reinfTypeMod(57))
            ElseIf borderGuardRatio < 0.05 Then
                reinfTypeMod(57) = Math.Max(1.5F, reinfTypeMod(57))
            ElseIf borderGuardRatio < 0.1 Then
                reinfTypeMod(57) = Math.Max(1.0F, reinfTypeMod(57))
            ElseIf borderGuardRatio < 0.2 Then
                reinfTypeMod(57) = Math.Max(0.5F, reinfTypeMod(57))
            End If
            reinfTypeMod(57) = reinfTypeMod(57) * 2.0F
        End If
        reinfTypeMod(49) = tMod
        reinfTypeMod(50) = tMod

        Dim fastRatio, horseRatio As Single
        ' Designer 211 and up only. Fast and horse types (49, 50) get floors and multipliers while
        ' they are rare against command power.
        If CInt(Val(data.Designer)) >= 211 Then
            ' Example: fast 10 and horse 5 against command power 199 give 0.075. If the manpower
            ' or stage condition holds, 49 is floored at 2.5. It is then doubled to at least 5,
            ' and 50 is tripled.
            fastRatio = (threat_FastTank + threat_Horse) / (1 + threat_CmdPower)
            If fastRatio < 0.1F Then
                If (mp_notInRush < 100 And mp_isMuch < 100) Or shqStage < 6 Then
                    reinfTypeMod(49) = Math.Max(2.5F, reinfTypeMod(49))
                End If
                reinfTypeMod(49) = reinfTypeMod(49) * 2.0F
                reinfTypeMod(50) = reinfTypeMod(50) * 3.0F
            ElseIf fastRatio < 0.25F Then
                If (mp_notInRush < 100 And mp_isMuch < 100) Or shqStage < 6 Then
                    reinfTypeMod(49) = Math.Max(1.5F, reinfTypeMod(49))
                End If
                reinfTypeMod(49) = reinfTypeMod(49) * 1.25F
                reinfTypeMod(50) = reinfTypeMod(50) * 1.5F
            ElseIf fastRatio < 0.5F Then
                reinfTypeMod(49) = reinfTypeMod(49) * 1.1F
                reinfTypeMod(50) = reinfTypeMod(50) * 1.25F
            End If
            ' This is the horse share of fast plus horse. Unlike the fast rules, it only adds
            ' floors, under the same manpower or stage condition.
            horseRatio = threat_Horse / (1 + (threat_FastTank + threat_Horse))
            If horseRatio < 0.1F Then
                If (mp_notInRush < 100 And mp_isMuch < 100) Or shqStage < 6 Then
                    reinfTypeMod(50) = Math.Max(2.5F, reinfTypeMod(50))
                End If
            ElseIf horseRatio < 0.25F AndAlso ((mp_notInRush < 100 And mp_isMuch < 100) Or shqStage < 6) Then
                reinfTypeMod(50) = Math.Max(1.5F, reinfTypeMod(50))
            End If
        End If
        reinfTypeMod(28) = tMod
        reinfTypeMod(20) = tMod
        reinfTypeMod(47) = tMod

        'trucks
        Dim truckRatio As Single
        ' Trucks use the squared fast/tank ratio and APCs the cubed one, both capped at 1. Both
        ' are cut once trucks plus APCs are common against raw infantry weight. Example: 30 over
        ' 200 gives 0.15, so x0.4.
        tMod = wproduction_FastTank / friendly_Tank
        If tMod > 0 Then
            tMod = tMod * tMod
        End If
        If tMod > 4 Then
            tMod = 4 + (tMod - 4) * 0.7F
        End If
        If tMod > 7 Then
            tMod = 7 + (tMod - 7) * 0.5F
        End If
        If tMod > 10 Then
            tMod = 10 + (tMod - 10) * 0.3F
        End If
        If tMod > 13 Then
            tMod = 13 + (tMod - 13) * 0.2F
        End If
        If tMod > 15 Then
            tMod = 15 + (tMod - 15) * 0.1F
        End If
        If tMod > 1 Then
            tMod = 1
        End If
        ' The truck ratio uses the raw infantry weight kept before the shares were taken, so it
        ' compares like with like against the raw truck and APC weights.
        truckRatio = (friendly_Truck + friendly_Apc) / (friendly_InfBase + 2)
        If truckRatio < 0.05 Then
            'unchanged
        ElseIf truckRatio < 0.12 Then
            tMod = tMod * 0.7
        ElseIf truckRatio < 0.2 Then
            tMod = tMod * 0.4
        ElseIf truckRatio < 0.3 Then
            tMod = tMod * 0.15
        Else
            tMod = tMod * 0.05
        End If
        reinfTypeMod(27) = tMod

        'apcs
        tMod = wproduction_FastTank / friendly_Tank
        If tMod > 0 Then
            tMod = tMod * tMod * tMod
        End If
        If tMod > 4 Then
            tMod = 4 + (tMod - 4) * 0.7F
        End If
        If tMod > 7 Then
            tMod = 7 + (tMod - 7) * 0.5F
        End If
        If tMod > 10 Then
            tMod = 10 + (tMod - 10) * 0.3F
        End If
        If tMod > 13 Then
            tMod = 13 + (tMod - 13) * 0.2F
        End If
        If tMod > 15 Then
            tMod = 15 + (tMod - 15) * 0.1F
        End If
        If tMod > 1 Then
            tMod = 1
        End If
        If truckRatio < 0.05 Then
            'unchanged
        ElseIf truckRatio < 0.12 Then
            tMod = tMod * 0.7
        ElseIf truckRatio < 0.2 Then
            tMod = tMod * 0.4
        ElseIf truckRatio < 0.3 Then
            tMod = tMod * 0.15
        Else
            tMod = tMod * 0.05
        End If
        reinfTypeMod(34) = tMod

        Dim boostAir, boostTank, boostArt, boostFlak As Boolean
        boostAir = False
        boostTank = False
        boostArt = False
        boostFlak = False
        ' A type boosts only when its si value strictly beats the other three; ties boost nothing.
        ' A flak boost cancels the tank boost but leaves VAR_BoostHeavyOOB set.
        If siAir > siArt And siAir > siInf And siAir > siTank Then
            boostAir = True
            VAR_BoostHeavyOOB = True
        End If
        If siTank > siArt And siTank > siInf And siTank > siAir Then
            boostTank = True
            VAR_BoostHeavyOOB = True
        End If
        If siArt > siTank And siArt > siInf And siArt > siAir Then
            boostArt = True
            VAR_BoostHeavyOOB = True
        End If
        ' siFlak is compared only with tank and infantry, never with air or artillery.
        If siFlak > siTank And siFlak > siInf Then
            boostFlak = True
            boostTank = False
        End If
        ' Kept on the instance as the larger of the tank and air ratios before their curves.
        var_siTank = Math.Max(siTank, siAir)

        'some variation per game and regime
        Dim rnd As New Random(CInt(data.GameID / 1000 * data.RegimeObj(data.Turn).id))
        For i = 0 To reinfTypeMod.GetUpperBound(0)
            ' Next(66, 133) returns 66 to 132, so each modifier is scaled by 0.66 to 1.32, drawn
            ' in id order from 0.
            tVar = rnd.Next(66, 133)
            reinfTypeMod(i) = reinfTypeMod(i) * tVar / 100.0F
        Next i

        ' 53 and 54 are zeroed only after this return, so the percentage list still carries their
        ' values.
        If returnReinfTypePercentagesInstead Then
            ' This early exit skips the restore at the end, so the caller's log is put back here.
            ' None of this call's log is written.
            ai.LogCounter = oldLogCounter
            ReDim ai.LogTxt(ai.LogCounter + 10)
            For i = 0 To ai.LogCounter
                ai.LogTxt(i) = oldLog(i)
            Next i
            tempResult = New SimpleList
            For i = 0 To 99
                ' Only ids 0 to 99 are returned, each as CInt of the modifier x100. Example: 0.666
                ' becomes 67.
                tempResult.Add(i, CInt(reinfTypeMod(i) * 100.0F), 0, 0, 0, 0, 0, True, False)
            Next i
            Return tempResult
        End If

        ' A 0 member triggers the minMod = 0 rules at 1591 for any OOB holding these types.
        reinfTypeMod(53) = 0
        reinfTypeMod(54) = 0

        ai.AddLog("")
        ai.AddLog("Str.Offensive: " & strategicAi.pathWar_Offensive.ToString)
        ai.AddLog("Str.Defensive: " & strategicAi.pathWar_Defensive.ToString)
        ai.AddLog("Units Per FrontHex: " & unitsPerFrontHex.ToString)
        ai.AddLog("")
        ai.AddLog("Friendly Inf = " & friendly_Inf.ToString)
        ai.AddLog("Friendly Art = " & friendly_Art.ToString)
        ai.AddLog("Friendly Tank = " & friendly_Tank.ToString)
        ai.AddLog("Friendly Air = " & friendly_Air.ToString)
        ai.AddLog("Friendly Flak = " & friendly_Flak.ToString)
        ai.AddLog("")
        ai.AddLog("Ideal Inf = " & wproduction_Inf.ToString)
        ai.AddLog("Ideal Art = " & wproduction_Artillery.ToString)
        ai.AddLog("Ideal Tank = " & wproduction_FastTank.ToString)
        ai.AddLog("Ideal Air = " & var_SuggestedAir.ToString)
        ai.AddLog("Ideal Flak = " & var_SuggestedFlak.ToString)
        ai.AddLog("")
        ai.AddLog("SHQ Units = " & shqUnits.ToString)
        ai.AddLog("OHQ Units = " & ohqUnits.ToString)
        ai.AddLog("Ind Units = " & indep.ToString)
        ai.AddLog("Air Units = " & airUnits.ToString)
        ai.AddLog("Flak Units = " & pathDefAir.ToString)
        ai.AddLog("Flak Units = " & pathSmall.ToString)
        ai.AddLog("")
        ai.AddLog("BoostAir = " & boostAir.ToString)
        ai.AddLog("BoostTank = " & boostTank.ToString)
        ai.AddLog("BoostFlak = " & boostFlak.ToString)
        ai.AddLog("siAir = " & siAir.ToString)
        ai.AddLog("siTank = " & siTank.ToString)
        ai.AddLog("siInf = " & siInf.ToString)
        ai.AddLog("siArt = " & siArt.ToString)
        ai.AddLog("")
        ai.AddLog("ReinfType Modifiers:")
        ai.AddLog("----------------------------------------------------")

        ' The modifier array is indexed here by ReinfLibId(i).id, while the label shows
        ' ReinfId(i). Entries with a library id of 0 or less are not logged.
        For i = 0 To data.ReinfCounter
            tVar = data.ReinfLibId(i).id
            If (tVar > 0) Then
                ai.AddLog(data.ReinfName(i) & " [id" & data.ReinfId(i).ToString & "] = " & reinfTypeMod(tVar).ToString)
            End If
        Next i

        ai.AddLog("")
        ai.AddLog("Formation Type Scores:")
        ai.AddLog("----------------------------------------------------")
        ai.AddLog("")

        bestOob = New SimpleList

        Dim phase As Integer
        Dim oobId, oobClass, oobRatingId, oobIndep As Integer
        Dim canSearchArtInTypes, canSearchTankInTypes, canSearchAir, canSearchTank As Boolean
        Dim tUnitInOOB, sfTypeList, sfTypeExtra As SimpleList
        Dim minMod, maxMod As Single
        Dim finalReinfMod, oilLoops, oilLoop, radioStock, loopNr As Integer
        Dim cheapMod, cheapModBalanced, recruitLittleMod, upHexMod, backupUnitsPerFrontHex As Single
        ' Set only by the recruit step in loop 1 and read by loop 2. It starts at 0, which makes
        ' cheapModBalanced equal to cheapMod.
        Dim recruitMuchMod As Single = 0
        Dim oobScore As Integer = 0
        Dim backupScore, indepCount, flakShare As Integer

        '****************************************************************************************************************************************
        '************************** 1 - search OOB with main reinftypes and oob type ************************************************************
        '****************************************************************************************************************************************

        For phase = 1 To 4
            For i = 0 To ai.game.Data.StringListObj(slotOobTypes).Length
                ' The trace starts with the phase number, so the traces of one OOB in different
                ' phases can be told apart in the log.
                lastLog2 = "OLphase=" & phase.ToString & ".. "

                ' Column 0 is the type id used to fetch the reinf list. Column 2 is the class used
                ' by the density balancing and the oil record, and column 4 the independent flag.
                ' Column 3 is the rating id, which keys both the regime availability lookup and
                ' the rating list; the existing-formation pass reads the same column as the base
                ' id.
                oobId = CInt(Val(data.StringListObj(slotOobTypes).Data(i, 0)))
                oobClass = CInt(Val(data.StringListObj(slotOobTypes).Data(i, 2)))
                oobIndep = CInt(Val(data.StringListObj(slotOobTypes).Data(i, 4)))
                oobRatingId = CInt(Val(data.StringListObj(slotOobTypes).Data(i, 3)))

                ' Availability comes from the regime OOB table.
                tVar = CInt(Val(data.StringListObj(slotRegimeOobs).GetData2(0, oobRatingId, 1, RegimeId, 4)))
                ' tVar carries availability until the tVar > 0 test. A 0 skips the type in this
                ' phase, and the 1500-1599 and phase 2 rules can still force it to 0.
                If tVar = 0 AndAlso oobIndep = 1 Then 'independent troops are always available
                    tVar = 1
                End If

                ' Only phase 2 reaches the recruit-based branches; phases 1, 3 and 4 set fixed
                ' flags.
                If phase = 1 Then
                    canSearchArtInTypes = True
                    canSearchTankInTypes = True
                    canSearchAir = True
                    canSearchTank = True
                ElseIf phase = 3 Then
                    canSearchArtInTypes = False
                    canSearchTankInTypes = True
                    canSearchAir = False
                    canSearchTank = False
                ElseIf phase = 4 Then
                    canSearchArtInTypes = True
                    canSearchTankInTypes = False
                    canSearchAir = False
                    canSearchTank = False
                ElseIf VAR_CurrentRecruits > 500 And VAR_CurrentRecruits > (VAR_CurrentSoldier / 16) Then
                    'restrict search to some units:
                    canSearchArtInTypes = True
                    canSearchTankInTypes = False
                    canSearchAir = False
                    canSearchTank = False
                ElseIf VAR_CurrentRecruits > 300 And VAR_CurrentRecruits > (VAR_CurrentSoldier / 10) Then
                    canSearchArtInTypes = False
                    canSearchTankInTypes = True
                    canSearchAir = False
                    canSearchTank = False
                    ' On odd rounds this branch searches nothing extra; 1534 likewise.
                    If data.Round Mod 2 = 1 Then
                        canSearchTankInTypes = False
                    End If
                ElseIf VAR_CurrentRecruits > 120 And VAR_CurrentRecruits > (VAR_CurrentSoldier / 6) Then
                    canSearchArtInTypes = False
                    canSearchTankInTypes = False
                    canSearchAir = True
                    canSearchTank = False
                    If data.Round Mod 2 = 1 Then
                        canSearchAir = False
                    End If
                Else
                    canSearchArtInTypes = True
                    canSearchTankInTypes = True
                    canSearchAir = True
                    canSearchTank = True
                End If
                ' The 1500-1599 range is zeroed in phase 1. In every later phase it is searched
                ' with only canSearchTank set, whatever the recruit branch chose above.
                If oobId >= 1500 And oobId <= 1599 Then
                    If phase = 1 Then
                        tVar = 0
                    Else
                        canSearchArtInTypes = False
                        canSearchTankInTypes = False
                        canSearchAir = False
                        canSearchTank = True
                    End If
                End If

                ' Phase 2 would repeat phase 1 when no restriction applies, so such OOBs are
                ' skipped. This check comes after the 1500-1599 override, so those OOBs always
                ' leave phase 2 restricted and are always scored in it.
                If phase = 2 Then
                    If canSearchArtInTypes = True And canSearchTankInTypes = True And canSearchAir = True And _
                        canSearchTank = True Then
                        tVar = 0
                    End If
                End If


                If tVar > 0 Then
                    ' finalReinfMod is the weight-averaged modifier of the member reinf types,
                    ' times 1000. Members whose modifier is exactly 1 are left out of the average.
                    ' Example: weights 2 and 1 with mods 1.5 and 0.6 give (3000+600)/3 = 1200.
                    ' minMod 0.6 then scales it by 0.8 to 960.
                    tUnitInOOB = ai.game.EventRelatedObj.Helper_GetReinfListForOob(oobId, -1)
                    ' An empty reinf list (Counter -1) skips the type, so no score or trace is
                    ' recorded for it.
                    If tUnitInOOB.Counter > -1 Then
                        tVar4 = 0
                        tVar5 = 0
                        minMod = 999
                        maxMod = 0
                        For i3 = 0 To tUnitInOOB.Counter
                            tVar6 = tUnitInOOB.Id(i3)
                            ' Ids of 0 or less in the reinf list are ignored for the average and
                            ' for the minimum and maximum.
                            If tVar6 > 0 Then
                                If reinfTypeMod(tVar6) <> 1 Then
                                    tVar4 = tVar4 + tUnitInOOB.Weight(i3)
                                    reinfName = data.ReinfName(DrawMod.TGame.HandyFunctionsObj.GetReinfTypeByID(tUnitInOOB.Id(i3)))
                                    lastLog2 = lastLog2 & "REINF_" & reinfName & "=" & reinfTypeMod(tVar6).ToString & ". "
                                    tVar5 = tVar5 + CInt(tUnitInOOB.Weight(i3) * 1000 * reinfTypeMod(tVar6))
                                    If reinfTypeMod(tVar6) < minMod Then
                                        minMod = reinfTypeMod(tVar6)
                                    End If
                                    If reinfTypeMod(tVar6) > maxMod Then
                                        maxMod = reinfTypeMod(tVar6)
                                    End If
                                End If
                            End If
                        Next i3

                        ' If no member differs from 1, the score stays at the neutral 1000 and
                        ' minMod stays 999, so none of the penalty bands below match.
                        finalReinfMod = 1000
                        If tVar4 > 0 Then
                            ' tVar5 sums products already rounded by CInt, so the average is taken
                            ' over rounded values.
                            finalReinfMod = CInt(tVar5 / tVar4)
                        End If
                        ' A member with modifier 0 drags the whole formation down: to 0 if no
                        ' member reaches 1, to a third if some member reaches 3, else to a tenth.
                        ' Low but nonzero minimums cut it in steps.
                        If minMod = 0 And maxMod < 1 Then
                            finalReinfMod = 0
                        ElseIf minMod = 0 And maxMod >= 3 Then
                            finalReinfMod = CInt(finalReinfMod * 0.33)
                        ElseIf minMod = 0 And maxMod >= 1 Then
                            finalReinfMod = CInt(finalReinfMod * 0.1)
                        ElseIf minMod <= 0.1 Then
                            finalReinfMod = CInt(finalReinfMod * 0.2)
                        ElseIf minMod <= 0.2 Then
                            finalReinfMod = CInt(finalReinfMod * 0.4)
                        ElseIf minMod <= 0.4 Then
                            finalReinfMod = CInt(finalReinfMod * 0.6)
                        ElseIf minMod <= 0.7 Then
                            finalReinfMod = CInt(finalReinfMod * 0.8)
                        End If

                        sfTypeExtra = Nothing
                        ' The SF types found under the search flags decide the item list that is
                        ' costed below.
                        sfTypeList = ai.game.EventRelatedObj.Helper_GetSFtypes_ForReinfList(tUnitInOOB, canSearchArtInTypes, canSearchTankInTypes, canSearchAir, canSearchTank, RegimeId, False, True, sfTypeExtra, False)
                        ' This first cost list is used only for the item 10 weight and the oil,
                        ' energy and radio checks. It is replaced below by a list built with the
                        ' offensive-scaled factor, and that list is priced item by item.
                        tempResult = ai.game.EventRelatedObj.Helper_ItemList_ForSFTypeList(sfTypeList, True, 1, -1)

                        ' tVar keeps this item 10 weight through the resource checks, none of
                        ' which write tVar, until it is added to items 8 and 2 of the rebuilt
                        ' list.
                        tVar = tempResult.FindWeight(10, -1, -1, -1, -1, -1)

                        '*****modify based on usedOil of Type:************
                        tVar2 = tempResult.FindWeight(1, -1, -1, -1, -1, -1)
                        If tVar2 > 0 Then
                            ' Half of the type's oil use is tested, never less than 1, so any oil
                            ' user takes part in the bands.
                            tVar2 = CInt(tVar2 / 2)
                            If tVar2 < 1 Then tVar2 = 1
                            ' Oil usable by this type is the production surplus capped by stock,
                            ' floored at 0, plus a bonus that grows as production outruns need.
                            ' Example: production 300 and need 80 pass the 0.33 test (99 > 80),
                            ' adding 450 + 150 = 600.
                            tVar3 = Math.Min(itemProduction(1) - itemNeed(1), data.UnitObj(shqUnitNr).items.list.FindWeight(1, -1, -1, -1, -1, -1))
                            If tVar3 < 0 Then
                                tVar3 = 0
                            End If
                            If itemProduction(1) * 0.33 > itemNeed(1) Then
                                tVar3 = tVar3 + CInt(itemProduction(1) * 1.5) + 150
                            ElseIf itemProduction(1) * 0.5 > itemNeed(1) Then
                                tVar3 = tVar3 + itemProduction(1) * 1 + 100
                            ElseIf itemProduction(1) * 0.7 > itemNeed(1) Then
                                tVar3 = tVar3 + CInt(itemProduction(1) * 0.85) + 80
                            ElseIf itemProduction(1) * 0.85 > itemNeed(1) Then
                                tVar3 = tVar3 + CInt(itemProduction(1) * 0.7) + 60
                            ElseIf itemProduction(1) * 1 > itemNeed(1) Then
                                tVar3 = tVar3 + CInt(itemProduction(1) * 0.5) + 45
                            ElseIf itemProduction(1) * 1.1 > itemNeed(1) Then
                                tVar3 = tVar3 + CInt(itemProduction(1) * 0.3) + 30
                            ElseIf itemProduction(1) * 1.2 > itemNeed(1) Then
                                tVar3 = tVar3 + CInt(itemProduction(1) * 0.2) + 20
                            ElseIf itemProduction(1) * 1.3 > itemNeed(1) Then
                                tVar3 = tVar3 + CInt(itemProduction(1) * 0.1) + 10
                            End If

                            ' With a truck (27) or APC (34) in the OOB, the oil band below is
                            ' applied three times, so the factor is cubed. Example: 1000 at 0.45
                            ' gives 450, then 202 (CInt rounds 202.5 to even), then 91.
                            oilLoops = 1
                            If tUnitInOOB.FindWeight(27, -1, -1, -1, -1, -1) > 0 Or tUnitInOOB.FindWeight(34, -1, -1, -1, -1, -1) > 0 Then
                                oilLoops = 3
                                lastLog2 = lastLog2 & "Truck or APC present. "
                            End If

                            For oilLoop = 1 To oilLoops
                                ' These bands also clear boostAir and boostTank. The flags are not
                                ' reset per OOB, so once cleared they stay off for every later OOB
                                ' and phase and for the upgrade copies.
                                If tVar2 * 0.1 > tVar3 Then
                                    finalReinfMod = CInt(finalReinfMod * 0.05)
                                    lastLog2 = lastLog2 & "OilConsume = 0.05 "
                                    ' var_worstOOBoilMod keeps the lowest band factor reached. It
                                    ' starts at 2, so the first band replaces it. Only OOBs with
                                    ' oobIndep > 0 feed it: class 2 for the three harshest bands,
                                    ' class 3 for the milder ones.
                                    If oobClass = 2 And oobIndep > 0 And 0.05 < var_worstOOBoilMod Then
                                        var_worstOOBoilMod = 0.05F
                                    End If
                                    boostAir = False
                                    boostTank = False
                                ElseIf CInt(tVar2 * 0.3) > tVar3 Then
                                    finalReinfMod = CInt(finalReinfMod * 0.15)
                                    lastLog2 = lastLog2 & "OilConsume = 0.15. "
                                    If oobClass = 2 And oobIndep > 0 And 0.15 < var_worstOOBoilMod Then
                                        var_worstOOBoilMod = 0.15F
                                    End If
                                    boostAir = False
                                    boostTank = False
                                ElseIf CInt(tVar2 * 0.6) > tVar3 Then
                                    finalReinfMod = CInt(finalReinfMod * 0.25)
                                    lastLog2 = lastLog2 & "OilConsume = 0.25. "
                                    If oobClass = 2 And oobIndep > 0 And 0.25 < var_worstOOBoilMod Then
                                        var_worstOOBoilMod = 0.25F
                                    End If
                                    boostAir = False
                                    boostTank = False
                                ElseIf CInt(tVar2 * 0.8) > tVar3 Then
                                    finalReinfMod = CInt(finalReinfMod * 0.45)
                                    lastLog2 = lastLog2 & "OilConsume = 0.45. "
                                    If oobClass = 3 And oobIndep > 0 And 0.45 < var_worstOOBoilMod Then
                                        var_worstOOBoilMod = 0.45F
                                    End If
                                    boostAir = False
                                    boostTank = False
                                ElseIf CInt(tVar2 * 0.9) > tVar3 Then
                                    finalReinfMod = CInt(finalReinfMod * 0.55)
                                    lastLog2 = lastLog2 & "OilConsume = 0.55. "
                                    If oobClass = 3 And oobIndep > 0 And 0.55 < var_worstOOBoilMod Then
                                        var_worstOOBoilMod = 0.55F
                                    End If
                                    boostAir = False
                                    boostTank = False
                                ElseIf tVar2 * 1 > tVar3 Then
                                    finalReinfMod = CInt(finalReinfMod * 0.65)
                                    lastLog2 = lastLog2 & "OilConsume = 0.65. "
                                    If oobClass = 3 And oobIndep > 0 And 0.65 < var_worstOOBoilMod Then
                                        var_worstOOBoilMod = 0.65F
                                    End If
                                    boostAir = False
                                ElseIf CInt(tVar2 * 1.25) > tVar3 Then
                                    finalReinfMod = CInt(finalReinfMod * 0.75)
                                    If oobClass = 3 And oobIndep > 0 And 0.75 < var_worstOOBoilMod Then
                                        var_worstOOBoilMod = 0.75F
                                    End If
                                    lastLog2 = lastLog2 & "OilConsume = 0.75. "
                                End If
                            Next oilLoop

                            'modify based on demand for oil in general:
                            tVar4 = CInt(data.UnitObj(shqUnitNr).items.list.FindWeight(1, -1, -1, -1, -1, -1) / 2)
                            tVar5 = itemNeed(1)
                            If tVar2 > CInt(tVar3 / 3) + 50 Then
                                If CInt(tVar5 * 0.5) > tVar4 Then
                                    finalReinfMod = CInt(finalReinfMod * 0.25)
                                    lastLog2 = lastLog2 & "Strat-OilConsume = 0.25. "
                                    boostAir = False
                                    boostTank = False
                                ElseIf CInt(tVar5 * 0.7) > tVar4 Then
                                    finalReinfMod = CInt(finalReinfMod * 0.4)
                                    lastLog2 = lastLog2 & "Strat-OilConsume = 0.4. "
                                    boostAir = False
                                    boostTank = False
                                ElseIf CInt(tVar5 * 0.85) > tVar4 Then
                                    finalReinfMod = CInt(finalReinfMod * 0.55)
                                    lastLog2 = lastLog2 & "Strat-OilConsume = 0.55. "
                                    boostAir = False
                                    boostTank = False
                                ElseIf tVar5 * 1 > tVar4 Then
                                    finalReinfMod = CInt(finalReinfMod * 0.75)
                                    lastLog2 = lastLog2 & "Strat-OilConsume = 0.75. "
                                    boostAir = False
                                ElseIf CInt(tVar5 * 1.25) > tVar4 Then
                                    finalReinfMod = CInt(finalReinfMod * 0.9)
                                    lastLog2 = lastLog2 & "Strat-OilConsume = 0.9. "
                                    boostAir = False
                                End If
                            End If
                        End If

                        '*****modify based on usedEnergy of Type:************
                        tVar2 = tempResult.FindWeight(15, -1, -1, -1, -1, -1)
                        ' Energy use is tripled and compared with the surplus capped by stock.
                        ' Example: use 10 becomes 30; usable 50 cuts to a quarter (60 > 50), 100
                        ' halves (120 > 100) and 130 leaves the score alone. The surplus is not
                        ' floored at 0, so a deficit zeroes any energy-using type.
                        If tVar2 > 0 Then
                            tVar2 = tVar2 * 3
                            tVar3 = Math.Min(itemProduction(15) - itemNeed(15), data.UnitObj(shqUnitNr).items.list.FindWeight(15, -1, -1, -1, -1, -1))
                            If tVar2 > tVar3 Then
                                finalReinfMod = 0
                                lastLog2 = lastLog2 & "EnergyConsume = 0. "
                                boostTank = False
                            ElseIf tVar2 * 2 > tVar3 Then
                                finalReinfMod = CInt(finalReinfMod / 4)
                                lastLog2 = lastLog2 & "EnergyConsume = 0.25. "
                                boostTank = False
                            ElseIf tVar2 * 4 > tVar3 Then
                                finalReinfMod = CInt(finalReinfMod / 2)
                                lastLog2 = lastLog2 & "EnergyConsume = 0.5. "
                            End If
                        End If

                        '*****modify based on usedRadio of Type:************
                        tVar2 = tempResult.FindWeight(4, -1, -1, -1, -1, -1)
                        If tVar2 > 0 Then
                            ' Large radio stocks discount the type's use. The surplus plus a tenth
                            ' of stock is then compared at x5. Example: stock 250 and use 20 give
                            ' 5 against 150, so no cut.
                            radioStock = data.UnitObj(shqUnitNr).items.list.FindWeight(4, -1, -1, -1, -1, -1)
                            If radioStock > 600 Or radioStock / 8 > tVar2 Then
                                tVar2 = CInt(tVar2 / 4)
                            ElseIf radioStock > 400 Or radioStock / 6 > tVar2 Then
                                tVar2 = CInt(tVar2 / 3)
                            ElseIf radioStock > 200 Or radioStock / 4 > tVar2 Then
                                tVar2 = CInt(tVar2 / 2)
                            End If
                            tVar2 = tVar2 * 1
                            tVar3 = Math.Min(itemProduction(4) - itemNeed(4), radioStock)
                            tVar3 = tVar3 + CInt(radioStock / 10)

                            ' Example: reduced use 40 against usable 10 (x5 = 50). 40 does not
                            ' exceed 50, but 60 does, so the score drops to a quarter.
                            If tVar2 > tVar3 * 5 Then
                                finalReinfMod = 0
                                lastLog2 = lastLog2 & "RadioConsume = 0. "
                                boostTank = False
                            ElseIf CInt(tVar2 * 1.5) > tVar3 * 5 Then
                                finalReinfMod = CInt(finalReinfMod / 4)
                                lastLog2 = lastLog2 & "RadioConsume = 0.25. "
                                boostTank = False
                            ElseIf tVar2 * 2 > tVar3 * 5 Then
                                finalReinfMod = CInt(finalReinfMod / 2)
                                lastLog2 = lastLog2 & "RadioConsume = 0.5. "
                            End If
                        End If

                        'final modification of reinfmod
                        lastLog2 = lastLog2 & "FINAL_REINFMOD =" & finalReinfMod.ToString & ". "

                        ' The item 10 weight, /10 rounded up, is added to items 8 and 2 of the
                        ' rebuilt cost list. Example: 25 adds 3 to each.
                        tVar = CInt(Math.Ceiling(tVar / 10))
                        tempResult.RemoveNr(10)
                        ' The rebuilt list scales costs by pathWar_Offensive / 400 and has no item
                        ' 10 entry. The item 10 amount enters as extra cost on items 8 and 2
                        ' instead.
                        tempResult = ai.game.EventRelatedObj.Helper_ItemList_ForSFTypeList(sfTypeList, False, CSng(strategicAi.pathWar_Offensive / 400), -1)

                        If tVar > 0 Then
                            tempResult.AddWeight(8, tVar, 0, 0, 0, 0, 0, True, False, False)
                            tempResult.AddWeight(2, tVar, 0, 0, 0, 0, 0, True, False, False)
                        End If
                        tempResult.removeWeight0orLower()

                        ' An empty cost list or a zero modifier skips the type entirely, so it
                        ' enters neither bestOob nor the trace list.
                        If tempResult.Counter > -1 And finalReinfMod > 0 Then
                            ' Base score is finalReinfMod x10. Example: 960 gives 9600.
                            oobScore = CInt(1000 * finalReinfMod / 100)

                            'multiply score with OobModifier (based on strength of oob)
                            If Not IsNothing(strategicAi.OobRatingList) Then
                                ' The rating column follows the first set flag: tank 5, air 4,
                                ' tank-in-types 3, otherwise 2.
                                If canSearchTank = True Then
                                    tVar = strategicAi.OobRatingList.FindWeight(oobRatingId, 5, -1, -1, -1, -1)
                                ElseIf canSearchAir = True Then
                                    tVar = strategicAi.OobRatingList.FindWeight(oobRatingId, 4, -1, -1, -1, -1)
                                ElseIf canSearchTankInTypes = True Then
                                    tVar = strategicAi.OobRatingList.FindWeight(oobRatingId, 3, -1, -1, -1, -1)
                                Else
                                    tVar = strategicAi.OobRatingList.FindWeight(oobRatingId, 2, -1, -1, -1, -1)
                                End If

                                If tVar > 0 Then
                                    'decreasing curve for high ratings
                                    If tVar > 1000 Then
                                        tVar = 1000 + CInt((tVar - 1000) * 0.9)
                                    End If
                                    If tVar > 2000 Then
                                        tVar = 2000 + CInt((tVar - 2000) * 0.8)
                                    End If
                                    If tVar > 3000 Then
                                        tVar = 3000 + CInt((tVar - 3000) * 0.65)
                                    End If
                                    If tVar > 4000 Then
                                        tVar = 4000 + CInt((tVar - 4000) * 0.5)
                                    End If
                                    If tVar > 5000 Then
                                        tVar = 5000 + CInt((tVar - 5000) * 0.3)
                                    End If
                                    If tVar > 6000 Then
                                        tVar = 6000 + CInt((tVar - 6000) * 0.1)
                                    End If
                                    If tVar > 7000 Then
                                        tVar = 7000
                                    End If

                                    lastLog2 = lastLog2 & "OOB_RATING_MOD = " & tVar.ToString & ". "
                                Else
                                    tVar = 0
                                End If

                                ' The rating acts as a factor per 1000. Example: 9600 with rating
                                ' 2280 becomes 21888, and the division by 10 after it gives 2189.
                                oobScore = CInt(oobScore * tVar / 1000)
                                lastLog2 = lastLog2 & "**** SCORE = " & oobScore.ToString & " ****. "
                            End If
                            oobScore = CInt(oobScore / 10)

                            'support boosted types
                            If boostAir And oobId >= 1500 And oobId <= 1599 Then
                                ' Boosts add 3 x finalReinfMod on top of the score. 110-122 adds
                                ' it twice on half of the game/regime pairs.
                                oobScore = oobScore + (3 * finalReinfMod)
                            End If
                            ' Each boost adds 3 x finalReinfMod for its id range. Example:
                            ' finalReinfMod 800 adds 2400 to a score that has already been divided
                            ' by 10, so boosts weigh heavily against the base.
                            If boostTank And oobId >= 800 And oobId <= 839 Then
                                oobScore = oobScore + (3 * finalReinfMod)
                            End If
                            If boostTank And oobId >= 60 And oobId <= 92 Then
                                oobScore = oobScore + (3 * finalReinfMod)
                            End If
                            If boostTank And oobId >= 110 And oobId <= 122 Then
                                oobScore = oobScore + (3 * finalReinfMod) + (((data.GameID + data.RegimeObj(data.Turn).id) Mod 2) * (3 * finalReinfMod))
                            End If
                            If boostTank And oobId >= 840 And oobId <= 1199 Then
                                oobScore = oobScore + (3 * finalReinfMod)
                            End If
                            If boostFlak And oobId >= 1600 And oobId <= 1630 Then
                                oobScore = oobScore + (3 * finalReinfMod)
                            End If

                            oobIndep = CInt(Val(data.StringListObj(slotOobTypes).Data(i, 4)))
                            ' Independent OOBs are costed at three times their items, except
                            ' recruits.
                            If oobIndep = 1 Then
                                For i2 = 0 To tempResult.Counter
                                    If tempResult.Id(i2) <> 9 Then
                                        tempResult.Weight(i2) = tempResult.Weight(i2) * 3
                                    End If
                                Next i2
                            End If

                            ' Loop 1 handles only item 9 (recruits) and sets recruitMuchMod. Loop
                            ' 2 handles every other item and reads that value, so loop 1 must run
                            ' first.
                            For loopNr = 1 To 2
                                For i2 = 0 To tempResult.Counter
                                    tVar2 = 0
                                    If tempResult.Id(i2) <> 9 And loopNr = 2 Then
                                        ' Usable amount per item is the production surplus, at
                                        ' least 2, plus half the stock. It is scaled up where the
                                        ' front is densely held, up to x2 from 1 unit per hex.
                                        tVar2 = itemProduction(tempResult.Id(i2)) - itemNeed(tempResult.Id(i2))
                                        ' The floor of 2 keeps cheapMod above 0 even when need
                                        ' exceeds production and the SHQ holds no stock.
                                        If tVar2 < 2 Then
                                            tVar2 = 2
                                        End If
                                        tVar4 = tVar2
                                        tVar3 = data.UnitObj(shqUnitNr).items.list.FindWeight(tempResult.Id(i2), -1, -1, -1, -1, -1)
                                        tVar2 = tVar2 + CInt(tVar3 / 2)
                                        ' Example: surplus 40 and stock 60 give 70, and a density
                                        ' of 0.5 raises it to 98.
                                        If unitsPerFrontHex < 0.1 Then
                                            tVar2 = tVar2 * 1
                                        ElseIf unitsPerFrontHex < 0.2 Then
                                            tVar2 = CInt(tVar2 * 1.1)
                                        ElseIf unitsPerFrontHex < 0.4 Then
                                            tVar2 = CInt(tVar2 * 1.25)
                                        ElseIf unitsPerFrontHex < 0.6 Then
                                            tVar2 = CInt(tVar2 * 1.4)
                                        ElseIf unitsPerFrontHex < 1 Then
                                            tVar2 = CInt(tVar2 * 1.7)
                                        Else
                                            tVar2 = tVar2 * 2
                                        End If

                                        cheapMod = 1
                                        cheapModBalanced = 1
                                        If tempResult.Weight(i2) > 0 Then
                                            ' cheapMod is usable/cost, capped at 1. Short radios
                                            ' (4) and item 14 are cubed and item 13 squared.
                                            ' Example: usable 50 against cost 100 gives 0.5, or
                                            ' 0.125 for item 4.
                                            cheapMod = tVar2 / tempResult.Weight(i2)
                                        End If
                                        If cheapMod > 1 Then
                                            cheapMod = 1
                                        End If

                                        If cheapMod < 1 Then
                                            If tempResult.Id(i2) = 14 Then
                                                cheapMod = cheapMod * cheapMod * cheapMod
                                            End If
                                            If tempResult.Id(i2) = 4 Then
                                                cheapMod = cheapMod * cheapMod * cheapMod
                                            End If
                                            If tempResult.Id(i2) = 13 Then
                                                cheapMod = cheapMod * cheapMod
                                            End If
                                        End If

                                        ' An item costing more than is usable keeps cheapMod
                                        ' unchanged. Items costing only a small fraction of the
                                        ' usable amount are cut slightly. Example: cost 10 against
                                        ' 50 usable first passes at x6 (60 > 50), giving 0.82.
                                        If tempResult.Weight(i2) > tVar2 Then
                                            cheapModBalanced = cheapMod
                                        ElseIf tempResult.Weight(i2) * 1.2 > tVar2 Then
                                            cheapModBalanced = cheapMod * 1.0F
                                        ElseIf tempResult.Weight(i2) * 1.5 > tVar2 Then
                                            cheapModBalanced = cheapMod * 0.98F
                                        ElseIf tempResult.Weight(i2) * 2 > tVar2 Then
                                            cheapModBalanced = cheapMod * 0.94F
                                        ElseIf tempResult.Weight(i2) * 2.75 > tVar2 Then
                                            cheapModBalanced = cheapMod * 0.9F
                                        ElseIf tempResult.Weight(i2) * 4 > tVar2 Then
                                            cheapModBalanced = cheapMod * 0.86F
                                        ElseIf tempResult.Weight(i2) * 6 > tVar2 Then
                                            cheapModBalanced = cheapMod * 0.82F
                                        ElseIf tempResult.Weight(i2) * 12 > tVar2 Then
                                            cheapModBalanced = cheapMod * 0.78F
                                        ElseIf tempResult.Weight(i2) * 24 > tVar2 Then
                                            cheapModBalanced = cheapMod * 0.73F
                                        ElseIf tempResult.Weight(i2) * 48 > tVar2 Then
                                            cheapModBalanced = cheapMod * 0.67F
                                        ElseIf tempResult.Weight(i2) * 96 > tVar2 Then
                                            cheapModBalanced = cheapMod * 0.61F
                                        ElseIf tempResult.Weight(i2) * 128 > tVar2 Then
                                            cheapModBalanced = cheapMod * 0.55F
                                        ElseIf tempResult.Weight(i2) * 256 > tVar2 Then
                                            cheapModBalanced = cheapMod * 0.48F
                                        Else
                                            cheapModBalanced = cheapMod * 0.4F
                                        End If
                                        'balance with the recruit modifier
                                        If recruitMuchMod < 0.5 Then
                                            cheapModBalanced = cheapMod
                                        ElseIf recruitMuchMod < 0.75 Then
                                            cheapModBalanced = (cheapModBalanced + (3.0F * cheapMod)) / 4.0F
                                        ElseIf recruitMuchMod < 1 Then
                                            cheapModBalanced = (cheapModBalanced + cheapMod) / 2.0F
                                        End If

                                        ' Each item compounds: 5% of the score is kept, plus the
                                        ' score times its modifier. Example: 2000 at 0.5 becomes
                                        ' 100 + 1000 = 1100, so no single item drives the score to
                                        ' 0.
                                        oobScore = CInt((oobScore * 0.05) + CInt(oobScore * cheapModBalanced))
                                        lastLog2 = lastLog2 & itemName(tempResult.Id(i2)) & "=" & cheapMod.ToString & " (after mod for to cheap: " & cheapModBalanced.ToString & "). "

                                    ElseIf tempResult.Id(i2) = 9 And loopNr = 1 Then

                                        ' Usable recruits are computed as for recruitMod: growth
                                        ' plus stock over 1.66, or the new item 9 amount if
                                        ' larger, and at least 10.
                                        tVar2 = Math.Max(VAR_RecruitGrowth + CInt(data.UnitObj(shqUnitNr).items.list.FindWeight(9, -1, -1, -1, -1, -1) / 1.66), newItems.FindWeight(9, -1, -1, -1, -1, -1))
                                        If tVar2 < 10 Then
                                            tVar2 = 10
                                        End If
                                        ' recruitLittleMod is usable recruits over cost. Above 0.1
                                        ' it is averaged with 1, and it is set to 1 when stock
                                        ' already covers the cost. Example: 60 usable for cost 200
                                        ' gives 0.3, then 0.65.
                                        recruitLittleMod = Math.Max(0.05F, tVar2 / Math.Max(1, tempResult.Weight(i2)))
                                        If recruitLittleMod > 0.1 Then
                                            recruitLittleMod = (1.0F + recruitLittleMod) / 2.0F
                                        End If
                                        If data.UnitObj(shqUnitNr).items.list.FindWeight(9, -1, -1, -1, -1, -1) >= tempResult.Weight(i2) Then
                                            recruitLittleMod = 1
                                        End If
                                        If recruitLittleMod > 1 Then
                                            recruitLittleMod = 1
                                        End If

                                        'another lessener if recruits are already plenty
                                        recruitMuchMod = Math.Max(0.05F, tempResult.Weight(i2) / (1 + data.UnitObj(shqUnitNr).items.list.FindWeight(9, -1, -1, -1, -1, -1)))
                                        recruitMuchMod = 0.5F + (recruitMuchMod / 2.0F)
                                        If recruitMuchMod > 1 Then
                                            recruitMuchMod = 1
                                        End If
                                        recruitMuchMod = (1.0F + recruitMuchMod) / 2.0F

                                        lastLog2 = lastLog2 & "ModForToLittleRecrAv =" & recruitLittleMod.ToString & ". "
                                        lastLog2 = lastLog2 & "ModForToMuchRecrAv =" & recruitMuchMod.ToString & ". "
                                        ' Both recruit factors multiply the score here, before
                                        ' loop 2 prices the other items.
                                        oobScore = CInt(oobScore * recruitLittleMod * recruitMuchMod)

                                        tVar3 = VAR_IdealSoldier - VAR_CurrentSoldier

                                        ' Dependent OOBs get an extra recruit allowance when OHQ
                                        ' power lags SHQ power with enough SHQ units, using the
                                        ' same bands as the multiplier after the loops. Example:
                                        ' shortfall 30 in the first band becomes 100, so a recruit
                                        ' cost of 80 is allowed.
                                        If oobIndep = 0 Then
                                            tVar5 = CInt(Math.Sqrt(shqUnits + 1))
                                            If ohqPower < CInt(shqPower / 2) And tVar5 >= 4 Then
                                                tVar3 = tVar3 + 70
                                            ElseIf ohqPower < (shqPower * 1) And tVar5 >= 3 Then
                                                tVar3 = tVar3 + 50
                                            ElseIf ohqPower < CInt(shqPower * 1.5) And tVar5 >= 2 Then
                                                tVar3 = tVar3 + 25
                                            End If
                                        End If

                                        ' An OOB needing more recruits than the soldier shortfall
                                        ' (plus any OHQ allowance) is scored 0.
                                        If tempResult.Weight(i2) > tVar3 Then
                                            oobScore = 0
                                        End If
                                    End If
                                Next i2
                            Next loopNr

                            oobClass = CInt(Val(data.StringListObj(slotOobTypes).Data(i, 2)))
                            ' Dependent OOBs are doubled, and multiplied up further when OHQ power
                            ' lags SHQ power with enough SHQ units. Example: 15 SHQ units give
                            ' sqrt(16) = 4.
                            If oobIndep = 0 Then
                                oobScore = oobScore * 2
                                tVar5 = CInt(Math.Sqrt(shqUnits + 1))
                                If tVar5 >= 1 Then
                                    ' Example: 20 SHQ units give CInt(4.58) = 5. OHQ power 300
                                    ' against SHQ power 1000 (half is 500) multiplies by 9, which
                                    ' is 18 times the score with the doubling.
                                    If ohqPower < CInt(shqPower / 2) And tVar5 >= 4 Then
                                        oobScore = oobScore * 9
                                        lastLog2 = lastLog2 & "OhqPower<ShqPower = 9. "
                                    ElseIf ohqPower < (shqPower * 1) And tVar5 >= 3 Then
                                        oobScore = oobScore * 5
                                        lastLog2 = lastLog2 & "OhqPower<ShqPower = 5. "
                                    ElseIf ohqPower < CInt(shqPower * 1.5) And tVar5 >= 2 Then
                                        oobScore = oobScore * 2
                                        lastLog2 = lastLog2 & "OhqPower<ShqPower = 2. "
                                    ElseIf ohqPower < (shqPower * 2) And tVar5 >= 1 Then
                                        oobScore = oobScore * 1
                                        lastLog2 = lastLog2 & "OhqPower<ShqPower = 1. "
                                    End If
                                End If
                            Else
                                indepCount = indep
                                ' For 1600-1639 the independent count is blended toward pathDefAir
                                ' by twice the suggested flak, at most 66%. Example: 10 and 4 with
                                ' flak 20 give 8, and against 100 OHQ units that gives x4.
                                If oobId >= 1600 And oobId <= 1639 Then
                                    flakShare = var_SuggestedFlak
                                    flakShare = flakShare * 2
                                    If flakShare > 66 Then
                                        flakShare = 66
                                    End If
                                    If flakShare < 0 Then
                                        flakShare = 0
                                    End If
                                    indepCount = CInt(((indep * (100 - flakShare)) + (pathDefAir * flakShare)) / 100)
                                End If

                                ' Fewer independent units against OHQ units give a larger factor;
                                ' from a third of OHQ units upward the score is unchanged. With no
                                ' OHQ units no band matches.
                                If indepCount < ohqUnits / 20 Then
                                    oobScore = oobScore * 10
                                    lastLog2 = lastLog2 & "IndUnit < OhqUnit = 10. "
                                ElseIf indepCount < ohqUnits / 15 Then
                                    oobScore = oobScore * 7
                                    lastLog2 = lastLog2 & "IndUnit < OhqUnit = 7. "
                                ElseIf indepCount < ohqUnits / 10 Then
                                    oobScore = oobScore * 4
                                    lastLog2 = lastLog2 & "IndUnit < OhqUnit = 4. "
                                ElseIf indepCount < ohqUnits / 8 Then
                                    oobScore = CInt(oobScore * 3.5)
                                    lastLog2 = lastLog2 & "IndUnit < OhqUnit = 3.5. "
                                ElseIf indepCount < ohqUnits / 6 Then
                                    oobScore = CInt(oobScore * 2.75)
                                    lastLog2 = lastLog2 & "IndUnit < OhqUnit = 2.75. "
                                ElseIf indepCount < ohqUnits / 5 Then
                                    oobScore = oobScore * 2
                                    lastLog2 = lastLog2 & "IndUnit < OhqUnit = 2. "
                                ElseIf indepCount < ohqUnits / 4 Then
                                    oobScore = CInt(oobScore * 1.4)
                                    lastLog2 = lastLog2 & "IndUnit < OhqUnit = 1.4. "
                                ElseIf indepCount < ohqUnits / 3 Then
                                    oobScore = CInt(oobScore * 1.1)
                                    lastLog2 = lastLog2 & "IndUnit < OhqUnit = 1.1. "
                                End If
                            End If

                            'BALANCE score based on UnitsPerFront
                            backupUnitsPerFrontHex = unitsPerFrontHex
                            ' The backup lets the density balancing be logged as a ratio and lets
                            ' the shared density value be restored after the air branch changes
                            ' it.
                            backupScore = oobScore
                            'a - balance Air oob:
                            If oobId >= 1600 And oobId <= 1639 Then
                                ' Example: density 9 becomes 3, so class 3 gets x1.25, class 1
                                ' x0.5, class 2 x0.75 and class 4 x0.05.
                                unitsPerFrontHex = CSng(Math.Sqrt(unitsPerFrontHex))
                                If unitsPerFrontHex < 2 Then
                                    If oobClass = 1 Then
                                        oobScore = oobScore * 1
                                    End If
                                    If oobClass = 2 Then
                                        oobScore = CInt(oobScore * 1.5)
                                    End If
                                    If oobClass = 3 Then
                                        oobScore = CInt(oobScore * 0.5)
                                    End If
                                    If oobClass = 4 Then
                                        oobScore = CInt(oobScore * 0.05)
                                    End If
                                ElseIf unitsPerFrontHex < 4 Then
                                    If oobClass = 1 Then
                                        oobScore = CInt(oobScore * 0.5)
                                    End If
                                    If oobClass = 2 Then
                                        oobScore = CInt(oobScore * 0.75)
                                    End If
                                    If oobClass = 3 Then
                                        oobScore = CInt(oobScore * 1.25)
                                    End If
                                    If oobClass = 4 Then
                                        oobScore = CInt(oobScore * 0.05)
                                    End If
                                Else
                                    If oobClass = 1 Then
                                        oobScore = CInt(oobScore * 0.1)
                                    End If
                                    If oobClass = 2 Then
                                        oobScore = CInt(oobScore * 0.1)
                                    End If
                                    If oobClass = 3 Then
                                        oobScore = CInt(oobScore * 0.75)
                                    End If
                                    If oobClass = 4 Then
                                        oobScore = CInt(oobScore * 1.33)
                                    End If
                                End If
                            Else
                                ' Independent OOBs outside 1500-1599 use these front-based bands,
                                ' whose thresholds are higher. Dependent OOBs and 1500-1599 use
                                ' the bands in the Else. Classes other than 1 to 4 are unchanged
                                ' in every band.
                                If oobIndep > 0 And Not (oobId >= 1500 And oobId <= 1599) Then
                                    ' Example: density 2.0 halves class 1, keeps class 2, gives
                                    ' class 3 x0.75 and class 4 x0.05.
                                    If unitsPerFrontHex < 1.66F Then
                                        If oobClass = 1 Then
                                            oobScore = oobScore * 1
                                        End If
                                        If oobClass = 2 Then
                                            oobScore = oobScore * 1
                                        End If
                                        If oobClass = 3 Then
                                            oobScore = CInt(oobScore * 0.5)
                                        End If
                                        If oobClass = 4 Then
                                            oobScore = CInt(oobScore * 0.05)
                                        End If
                                    ElseIf unitsPerFrontHex < 2.2F Then
                                        If oobClass = 1 Then
                                            oobScore = CInt(oobScore * 0.5)
                                        End If
                                        If oobClass = 2 Then
                                            oobScore = oobScore * 1
                                        End If
                                        If oobClass = 3 Then
                                            oobScore = CInt(oobScore * 0.75)
                                        End If
                                        If oobClass = 4 Then
                                            oobScore = CInt(oobScore * 0.05)
                                        End If
                                    ElseIf unitsPerFrontHex < 2.4F Then
                                        If oobClass = 1 Then
                                            oobScore = CInt(oobScore * 0.5)
                                        End If
                                        If oobClass = 2 Then
                                            oobScore = CInt(oobScore * 0.9)
                                        End If
                                        If oobClass = 3 Then
                                            oobScore = CInt(oobScore * 0.85)
                                        End If
                                        If oobClass = 4 Then
                                            oobScore = CInt(oobScore * 0.05)
                                        End If
                                    ElseIf unitsPerFrontHex < 2.8F Then
                                        If oobClass = 1 Then
                                            oobScore = CInt(oobScore * 0.5)
                                        End If
                                        If oobClass = 2 Then
                                            oobScore = CInt(oobScore * 0.75)
                                        End If
                                        If oobClass = 3 Then
                                            oobScore = oobScore * 1
                                        End If
                                        If oobClass = 4 Then
                                            oobScore = CInt(oobScore * 0.05)
                                        End If
                                    ElseIf unitsPerFrontHex < 4.4F Then
                                        If oobClass = 1 Then
                                            oobScore = CInt(oobScore * 0.1)
                                        End If
                                        If oobClass = 2 Then
                                            oobScore = CInt(oobScore * 0.1)
                                        End If
                                        If oobClass = 3 Then
                                            oobScore = oobScore * 1
                                        End If
                                        If oobClass = 4 Then
                                            oobScore = CInt(oobScore * 0.75)
                                        End If
                                    Else
                                        If oobClass = 1 Then
                                            oobScore = CInt(oobScore * 0.01)
                                        End If
                                        If oobClass = 2 Then
                                            oobScore = CInt(oobScore * 0.01)
                                        End If
                                        If oobClass = 3 Then
                                            oobScore = CInt(oobScore * 0.3)
                                        End If
                                        If oobClass = 4 Then
                                            oobScore = CInt(oobScore * 1.5)
                                        End If
                                    End If
                                Else 'no front-base oobtype, so only take it strong when ratio is low
                                    ' Example: density 0.3 keeps class 1, doubles class 2, halves
                                    ' class 3 and gives class 4 a tenth. From 3 up, class 4 gets
                                    ' x1.5 and classes 1 and 2 a hundredth.
                                    If unitsPerFrontHex < 0.25F Then
                                        If oobClass = 1 Then
                                            oobScore = oobScore * 1
                                        End If
                                        If oobClass = 2 Then
                                            oobScore = CInt(oobScore * 2.5)
                                        End If
                                        If oobClass = 3 Then
                                            oobScore = CInt(oobScore * 0.25)
                                        End If
                                        If oobClass = 4 Then
                                            oobScore = CInt(oobScore * 0.05)
                                        End If
                                    ElseIf unitsPerFrontHex < 0.5F Then
                                        If oobClass = 1 Then
                                            oobScore = oobScore * 1
                                        End If
                                        If oobClass = 2 Then
                                            oobScore = oobScore * 2
                                        End If
                                        If oobClass = 3 Then
                                            oobScore = CInt(oobScore * 0.5)
                                        End If
                                        If oobClass = 4 Then
                                            oobScore = CInt(oobScore * 0.1)
                                        End If
                                    ElseIf unitsPerFrontHex < 0.75F Then
                                        If oobClass = 1 Then
                                            oobScore = oobScore * 1
                                        End If
                                        If oobClass = 2 Then
                                            oobScore = oobScore * 2
                                        End If
                                        If oobClass = 3 Then
                                            oobScore = CInt(oobScore * 0.75)
                                        End If
                                        If oobClass = 4 Then
                                            oobScore = CInt(oobScore * 0.2)
                                        End If
                                    ElseIf unitsPerFrontHex < 1 Then
                                        If oobClass = 1 Then
                                            oobScore = oobScore * 1
                                        End If
                                        If oobClass = 2 Then
                                            oobScore = CInt(oobScore * 1.75)
                                        End If
                                        If oobClass = 3 Then
                                            oobScore = CInt(oobScore * 0.75)
                                        End If
                                        If oobClass = 4 Then
                                            oobScore = CInt(oobScore * 0.2)
                                        End If
                                    ElseIf unitsPerFrontHex < 1.25F Then
                                        If oobClass = 1 Then
                                            oobScore = oobScore * 1
                                        End If
                                        If oobClass = 2 Then
                                            oobScore = CInt(oobScore * 1.5)
                                        End If
                                        If oobClass = 3 Then
                                            oobScore = CInt(oobScore * 0.75)
                                        End If
                                        If oobClass = 4 Then
                                            oobScore = CInt(oobScore * 0.2)
                                        End If
                                    ElseIf unitsPerFrontHex < 1.5F Then
                                        If oobClass = 1 Then
                                            oobScore = CInt(oobScore * 0.3)
                                        End If
                                        If oobClass = 2 Then
                                            oobScore = CInt(oobScore * 1.25)
                                        End If
                                        If oobClass = 3 Then
                                            oobScore = oobScore * 1
                                        End If
                                        If oobClass = 4 Then
                                            oobScore = CInt(oobScore * 0.3)
                                        End If
                                    ElseIf unitsPerFrontHex < 1.75F Then
                                        If oobClass = 1 Then
                                            oobScore = CInt(oobScore * 0.01)
                                        End If
                                        If oobClass = 2 Then
                                            oobScore = oobScore * 1
                                        End If
                                        If oobClass = 3 Then
                                            oobScore = oobScore * 1
                                        End If
                                        If oobClass = 4 Then
                                            oobScore = CInt(oobScore * 0.9)
                                        End If
                                    ElseIf unitsPerFrontHex < 2 Then
                                        If oobClass = 1 Then
                                            oobScore = CInt(oobScore * 0.01)
                                        End If
                                        If oobClass = 2 Then
                                            oobScore = CInt(oobScore * 0.7)
                                        End If
                                        If oobClass = 3 Then
                                            oobScore = CInt(oobScore * 1.1)
                                        End If
                                        If oobClass = 4 Then
                                            oobScore = CInt(oobScore * 0.6)
                                        End If
                                    ElseIf unitsPerFrontHex < 2.5F Then
                                        If oobClass = 1 Then
                                            oobScore = CInt(oobScore * 0.01)
                                        End If
                                        If oobClass = 2 Then
                                            oobScore = CInt(oobScore * 0.5)
                                        End If
                                        If oobClass = 3 Then
                                            oobScore = CInt(oobScore * 1.1)
                                        End If
                                        If oobClass = 4 Then
                                            oobScore = oobScore * 1
                                        End If
                                    ElseIf unitsPerFrontHex < 3 Then
                                        If oobClass = 1 Then
                                            oobScore = CInt(oobScore * 0.01)
                                        End If
                                        If oobClass = 2 Then
                                            oobScore = CInt(oobScore * 0.1)
                                        End If
                                        If oobClass = 3 Then
                                            oobScore = CInt(oobScore * 0.6)
                                        End If
                                        If oobClass = 4 Then
                                            oobScore = CInt(oobScore * 1.3)
                                        End If
                                    Else
                                        If oobClass = 1 Then
                                            oobScore = CInt(oobScore * 0.01)
                                        End If
                                        If oobClass = 2 Then
                                            oobScore = CInt(oobScore * 0.01)
                                        End If
                                        If oobClass = 3 Then
                                            oobScore = CInt(oobScore * 0.3)
                                        End If
                                        If oobClass = 4 Then
                                            oobScore = CInt(oobScore * 1.5)
                                        End If
                                    End If
                                End If
                            End If

                            ' Restore the shared density value. upHexMod is only logged; it
                            ' records how far the density balancing moved the score.
                            unitsPerFrontHex = backupUnitsPerFrontHex
                            ' A backupScore of 0 skips the logged ratio and avoids a division by
                            ' zero.
                            If backupScore > 0 Then
                                upHexMod = oobScore / backupScore
                                lastLog2 = lastLog2 & "UnitsPerFrontHex(" & unitsPerFrontHex.ToString & ") = " & upHexMod.ToString & ". "
                            End If

                            ' Negative scores are recorded only with super admin rights.
                            If oobScore >= 0 Or DrawMod.TGame.SuperAdminRights = True Then

                                'category of the search restriction
                                tVar = 0
                                ' Later tests overwrite earlier ones, so their order sets the
                                ' category. Phase 1 is always 0.
                                If phase >= 2 Then
                                    If canSearchTank = False Then
                                        tVar = 4
                                    End If
                                    If canSearchAir = False Then
                                        tVar = 3
                                    End If
                                    If canSearchTankInTypes = False Then
                                        tVar = 2
                                    End If
                                    If canSearchTank = True And canSearchAir = False And canSearchTankInTypes = False And canSearchArtInTypes = False Then
                                        tVar = 5
                                    End If
                                    If canSearchArtInTypes = True And canSearchAir = False And canSearchTankInTypes = False And canSearchTank = False Then
                                        tVar = 2
                                    End If
                                    If canSearchTankInTypes = True And canSearchAir = False And canSearchTank = False Then
                                        tVar = 3
                                    End If
                                    If canSearchAir = True And canSearchArtInTypes = False And canSearchTankInTypes = False And canSearchTank = False Then
                                        tVar = 4
                                    End If
                                End If

                                ' Zero scores reach the trace list but never bestOob.
                                If oobScore > 0 Then
                                    ' bestOob holds one entry per oobId with its best score and
                                    ' its category in Data1.
                                    tVar2 = bestOob.FindWeight(oobId, -1, -1, -1, -1, -1)
                                    ' A weight of 0 or less counts as not found, which works
                                    ' because only positive scores are stored.
                                    If tVar2 <= 0 Then
                                        bestOob.Add(oobId, oobScore, tVar, 0, 0, 0, 0, False, False)
                                    ElseIf oobScore > tVar2 Then
                                        tVar3 = bestOob.FindNr(oobId, -1, -1, -1, -1, -1)
                                        If tVar3 > -1 Then
                                            bestOob.Weight(tVar3) = oobScore
                                            bestOob.Data1(tVar3) = tVar
                                        End If
                                    End If
                                End If

                                ' Every scoring line is kept keyed by oobId and category. The log
                                ' at 2715 picks them out.
                                oobPriorityList.Add(lastLog2, 1, oobId, tVar, 0, 0, 0, False, False)

                            End If
                        End If
                    End If
                End If

            Next i
        Next phase

        tVar = DrawMod.TGame.Data.StringListObj(slotOobTypes).GetHighestValue(0, False)
        tVar = tVar + 10
        ' Caches upgrade lists per OOB type, indexed by type number, so the table's highest id
        ' must fit.
        Dim multiOobWrapper(tVar) As SimpleList

        'now check on existing formations: indep counts, missing units and upgrades
        Dim hqNr, histNr, oobTypeNr, oobBaseId, hqHistNr, upperHqNr, zoneNr, locationId, hqZoneNr, hqLocationId, leaderSlot, histNr2 As Integer
        Dim missing_IsNeighbour, missing_IsOHQ, missing_IsIndep, isOldFormationRegimeLessEqual, oldUnitIsAuxiliary, enterOkay, canUpgrade As Boolean
        Dim upgradeList, presentList, missingList As SimpleList
        Dim indepBonus As Single

        ' Second stage over every own unit with an HQ and a historical record. For each unit it
        ' updates the base-id counts in bestOob, may add a refill copy for an HQ short of
        ' dependent units, and may add upgrade copies. Each loop over bestOob reads its current
        ' Counter, so copies added for one unit are seen by later units.
        For i4 = 0 To data.UnitCounter
            ' hqNr is the unit's HQ, or the unit itself when it is an HQ.
            If data.UnitObj(i4).Regime = data.Turn And data.UnitObj(i4).PreDef = -1 And data.UnitObj(i4).HQ > -1 And data.UnitObj(i4).Historical > -1 Then
                hqNr = data.UnitObj(i4).HQ
                If data.UnitObj(i4).IsHQ = True Then
                    hqNr = i4
                End If

                missing_IsNeighbour = False
                missing_IsIndep = False
                missing_IsOHQ = False

                histNr = data.UnitObj(i4).Historical
                oobTypeNr = data.HistoricalUnitObj(histNr).GiveHisVarValue(1)
                oobBaseId = CInt(Val(data.StringListObj(slotOobTypes).GetData(0, oobTypeNr, 3)))

                'count how often this base type is already present
                If oobBaseId > -1 Then
                    ' Every unit adds 1 to each bestOob entry, copies included, whose type shares
                    ' its base id, so Data4 counts units rather than formations. A unit whose type
                    ' has base id -1 adds nothing.
                    For i = 0 To bestOob.Counter
                        tVar = bestOob.Id(i)
                        tVar2 = CInt(Val(data.StringListObj(slotOobTypes).GetData(0, tVar, 3)))
                        If tVar2 = oobBaseId Then
                            bestOob.Data4(i) = bestOob.Data4(i) + 1
                        End If
                    Next i
                End If

                tVar = data.HistoricalUnitObj(histNr).GiveHisVarValue(11)
                If tVar > 0 Then
                    missing_IsNeighbour = True
                End If

                tVar = CInt(Val(data.StringListObj(slotOobTypes).GetData(0, oobTypeNr, 4)))
                ' missing_IsIndep follows column 4. It is passed to GetUpgradeOrDowngradeList and
                ' adds indepBonus to the upgrade density thresholds.
                If tVar > 0 Then
                    missing_IsIndep = True
                End If
                If tVar < 1 Then
                    missing_IsOHQ = True
                End If

                hqHistNr = -1
                If hqNr > -1 Then
                    hqHistNr = data.UnitObj(hqNr).Historical
                End If
                upperHqNr = -1
                isOldFormationRegimeLessEqual = False
                oldUnitIsAuxiliary = False

                If hqHistNr > -1 Then
                    If data.HistoricalUnitObj(hqHistNr).Type = 8 Then
                        upperHqNr = hqNr
                    Else
                        upperHqNr = data.UnitObj(hqNr).HQ
                    End If
                End If

                ' Ends True only when hqNr is an HQ whose historical type is not 8 and the unit is
                ' not a neighbour. It gates the slot check below and is passed to
                ' GetUpgradeOrDowngradeList.
                If hqNr > -1 Then
                    If data.UnitObj(hqNr).IsHQ = True Then
                        isOldFormationRegimeLessEqual = True
                    End If
                    If hqHistNr > -1 Then
                        If data.HistoricalUnitObj(hqHistNr).Type = 8 Then
                            isOldFormationRegimeLessEqual = False
                        End If
                    End If
                End If

                ' oldUnitIsAuxiliary is only passed on to GetUpgradeOrDowngradeList.
                If data.HistoricalUnitObj(histNr).Type = 8 Then
                    oldUnitIsAuxiliary = True
                End If

                If missing_IsNeighbour = True Then
                    isOldFormationRegimeLessEqual = False
                End If

                'the formation has to be in a zone with a valid location
                enterOkay = True
                ' Both the unit's hex and its HQ's hex must lie in a zone above 0 whose column 6
                ' location id resolves through GetLocationByID.
                If i4 > -1 Then
                    zoneNr = zones.Value(data.UnitObj(i4).X, data.UnitObj(i4).Y)
                    If zoneNr > 0 Then
                        locationId = CInt(Val(data.StringListObj(slotZones).GetData(0, zoneNr, 6)))
                        If DrawMod.TGame.HandyFunctionsObj.GetLocationByID(locationId) = -1 Then
                            enterOkay = False
                        End If
                    Else
                        enterOkay = False
                    End If
                End If
                If hqNr > -1 Then
                    hqZoneNr = zones.Value(data.UnitObj(hqNr).X, data.UnitObj(hqNr).Y)
                    If hqZoneNr > 0 Then
                        hqLocationId = CInt(Val(data.StringListObj(slotZones).GetData(0, hqZoneNr, 6)))
                        If DrawMod.TGame.HandyFunctionsObj.GetLocationByID(hqLocationId) = -1 Then
                            enterOkay = False
                        End If
                    Else
                        enterOkay = False
                    End If
                End If


                ' Neighbour units and units outside a valid zone get neither refill nor upgrade
                ' copies, but they have already added to the base-id counts.
                If missing_IsNeighbour = False And enterOkay = True Then
                    canUpgrade = True
                    ' A dependent HQ under a non-auxiliary HQ can upgrade only when its slots
                    ' 13-21 are all filled by dependent units. Otherwise, with supply, a copy is
                    ' added to refill the missing type.
                    If isOldFormationRegimeLessEqual = True And missing_IsIndep = False And data.UnitObj(i4).IsHQ = True Then
                        canUpgrade = False
                        ' FindRow returns -1 when the type is not in the table. canUpgrade then
                        ' stays False and no refill copy is made.
                        tVar = data.StringListObj(slotOobTypes).FindRow(0, oobTypeNr)
                        If tVar > -1 Then
                            ' Counts the filled slot columns. Example: values in columns 13, 14
                            ' and 15 only require 3 dependent units under the HQ.
                            tVar2 = 0

                            If CInt(Val(data.StringListObj(slotOobTypes).Data(tVar, 13))) > 0 Then
                                tVar2 = tVar2 + 1
                            End If
                            If CInt(Val(data.StringListObj(slotOobTypes).Data(tVar, 14))) > 0 Then
                                tVar2 = tVar2 + 1
                            End If
                            If CInt(Val(data.StringListObj(slotOobTypes).Data(tVar, 15))) > 0 Then
                                tVar2 = tVar2 + 1
                            End If
                            If CInt(Val(data.StringListObj(slotOobTypes).Data(tVar, 16))) > 0 Then
                                tVar2 = tVar2 + 1
                            End If
                            If CInt(Val(data.StringListObj(slotOobTypes).Data(tVar, 17))) > 0 Then
                                tVar2 = tVar2 + 1
                            End If
                            If CInt(Val(data.StringListObj(slotOobTypes).Data(tVar, 18))) > 0 Then
                                tVar2 = tVar2 + 1
                            End If
                            If CInt(Val(data.StringListObj(slotOobTypes).Data(tVar, 19))) > 0 Then
                                tVar2 = tVar2 + 1
                            End If
                            If CInt(Val(data.StringListObj(slotOobTypes).Data(tVar, 20))) > 0 Then
                                tVar2 = tVar2 + 1
                            End If
                            If CInt(Val(data.StringListObj(slotOobTypes).Data(tVar, 21))) > 0 Then
                                tVar2 = tVar2 + 1
                            End If

                            'count the non-independent units under this hq
                            tVar3 = 0
                            For i2 = 0 To data.UnitCounter
                                If data.UnitObj(i2).HQ = hqNr And data.UnitObj(i2).Historical > -1 Then
                                    tVar5 = data.HistoricalUnitObj(data.UnitObj(i2).Historical).GiveHisVarValue(1)
                                    tVar4 = CInt(Val(data.StringListObj(slotOobTypes).GetData(0, tVar5, 4)))
                                    If tVar4 < 1 Then
                                        tVar3 = tVar3 + 1
                                    End If
                                End If
                            Next i2

                            ' Enough dependent units allow the upgrade. Otherwise a refill copy is
                            ' considered only when the HQ has SupplyIn above 0, and the upgrade
                            ' stays blocked either way.
                            If tVar3 >= tVar2 Then
                                canUpgrade = True
                            ElseIf data.UnitObj(hqNr).SupplyIn > 0 Then
                                leaderSlot = -1

                                missingList = New SimpleList
                                presentList = New SimpleList

                                If tVar > -1 Then
                                    For i3 = 13 To 21
                                        tVar2 = CInt(Val(data.StringListObj(slotOobTypes).Data(tVar, i3)))
                                        If tVar2 > 0 Then
                                            ' Slot types are counted with AddWeight, and
                                            ' RemoveWeight subtracts present units, so duplicate
                                            ' slots need as many units.
                                            missingList.AddWeight(tVar2, 1, 0, 0, 0, 0, 0, True, False, False)
                                        End If
                                    Next i3

                                    'remove the types that are already present
                                    For i3 = 0 To data.UnitCounter
                                        If data.UnitObj(i3).HQ = hqNr Then
                                            histNr2 = data.UnitObj(i3).Historical
                                            If histNr2 > -1 And data.UnitObj(i3).PreDef = -1 And data.UnitObj(i3).Regime = data.Turn Then
                                                ' His var 2 is the value matched against the slot
                                                ' columns. Only units whose OOB type equals the HQ's
                                                ' type count as present.
                                                tVar2 = data.HistoricalUnitObj(histNr2).GiveHisVarValue(2)
                                                tVar3 = data.HistoricalUnitObj(histNr2).GiveHisVarValue(1)
                                                If oobTypeNr = tVar3 Then
                                                    presentList.AddWeight(tVar2, 1, 0, 0, 0, 0, 0, True, False, False)
                                                End If
                                            End If
                                        End If
                                    Next i3
                                    ' Example: slots holding 5, 5 and 7 give 5 with weight 2 and 7
                                    ' with weight 1. One present unit of type 5 leaves 5 and 7
                                    ' with weight 1 each, and the first remaining entry becomes
                                    ' the copy's Data5.
                                    missingList.RemoveWeight(presentList)

                                    missingList.removeWeight0orLower()
                                    If missingList.Counter > -1 Then
                                        'add a copy of this formation type to the list
                                        tVar = bestOob.FindNr(oobTypeNr, -1, -1, -1, -1, -1)

                                        ' A missing-unit copy is made only from an entry that is
                                        ' not itself such a copy (Data5 < 1). Its weight is x10,
                                        ' Data3 holds the HQ's historical ID and Data5 the first
                                        ' missing unit type.
                                        If tVar > -1 AndAlso bestOob.Data5(tVar) < 1 Then
                                            bestOob.Add(bestOob.Id(tVar), bestOob.Weight(tVar), bestOob.Data1(tVar), bestOob.Data2(tVar), bestOob.Data3(tVar), bestOob.Data4(tVar), bestOob.Data5(tVar), False, False)
                                            tVar2 = bestOob.Counter
                                            ' The copy is ten times the original at this point, so
                                            ' it ranks above it after sorting unless later steps
                                            ' change one of them.
                                            bestOob.Weight(tVar2) = bestOob.Weight(tVar2) * 10
                                            oobPriorityList.Add("Copy of earlier OOB #" & bestOob.Id(tVar).ToString & " => MissingUnitMod= *10", 1, bestOob.Id(tVar2), bestOob.Data1(tVar2), 2, 0, 0, False, False)

                                            ' hqNr is the unit itself on this path, so hqHistNr is
                                            ' its own historical record.
                                            bestOob.Data3(tVar2) = data.HistoricalUnitObj(hqHistNr).ID
                                            'add missing unittype id
                                            bestOob.Data5(tVar2) = missingList.Id(0)
                                        End If
                                    End If
                                End If
                            End If 'supplyin
                        End If
                    End If

                    'now check on upgrading
                    If IsNothing(multiOobWrapper(oobTypeNr)) = True Then
                        upgradeList = DrawMod.TGame.EventRelatedObj.GetUpgradeOrDowngradeList(oobTypeNr, True, False, missing_IsIndep, hqHistNr, isOldFormationRegimeLessEqual, oldUnitIsAuxiliary)
                        multiOobWrapper(oobTypeNr) = upgradeList
                    Else
                        upgradeList = multiOobWrapper(oobTypeNr)
                    End If

                    If upgradeList.Counter > -1 Then
                        If canUpgrade = True Then
                            ' A VB For evaluates its upper bound once. Entries added to bestOob
                            ' inside this loop are not revisited by it, and copies carry a Data3
                            ' tag, so they are not upgraded again.
                            For i3 = 0 To upgradeList.Counter
                                For i2 = 0 To bestOob.Counter
                                    If bestOob.Id(i2) = upgradeList.Id(i3) And bestOob.Data3(i2) < 1 Then
                                        tVar = i2

                                        ' Only plain candidates (Data3 < 1) with a positive weight
                                        ' get an upgrade copy. The copy is tagged with a
                                        ' historical ID so the result can name the unit it
                                        ' upgrades.
                                        If tVar > -1 AndAlso (bestOob.Weight(tVar) > 0 And bestOob.Data3(tVar) < 1) Then
                                            bestOob.Add(bestOob.Id(tVar), bestOob.Weight(tVar), bestOob.Data1(tVar), bestOob.Data2(tVar), bestOob.Data3(tVar), bestOob.Data4(tVar), bestOob.Data5(tVar), False, False)
                                            tVar = bestOob.Counter 'so now we can replace index
                                            ' The outer filter requires a historical record, so
                                            ' histNr is above -1 here and the copy carries the
                                            ' unit's own historical ID.
                                            If histNr > -1 Then
                                                bestOob.Data3(tVar) = data.HistoricalUnitObj(histNr).ID
                                            ElseIf hqHistNr > -1 Then
                                                bestOob.Data3(tVar) = data.HistoricalUnitObj(hqHistNr).ID
                                            End If
                                            indepBonus = 0
                                            If missing_IsIndep Then
                                                indepBonus = 0.2F
                                            End If

                                            ' For 1500-1599 upgrades the weight is halved, and
                                            ' halved again while boostAir is still set, so a
                                            ' boosted type ends at a quarter.
                                            If bestOob.Id(tVar) >= 1500 And bestOob.Id(tVar) <= 1599 Then
                                                'normal airbonus
                                                bestOob.Weight(tVar) = CInt(bestOob.Weight(tVar) * 0.5F)
                                                oobPriorityList.Add("Air UpgradeMod=0.5", 1, bestOob.Id(tVar), bestOob.Data1(tVar), 1, 0, 0, False, False)
                                                If boostAir = True Then
                                                    bestOob.Weight(tVar) = CInt(bestOob.Weight(tVar) * 0.5F)
                                                    oobPriorityList.Add("AirBoost UpgradeMod=0.5", 1, bestOob.Id(tVar), bestOob.Data1(tVar), 1, 0, 0, False, False)
                                                End If
                                            Else
                                                ' indepBonus lifts every density threshold by 0.2
                                                ' for independent units, so they need a denser front
                                                ' for the same multiplier. Example: density 0.5
                                                ' gives x0.8 normally, x0.6 for an independent unit.
                                                If unitsPerFrontHex < (0.15F + indepBonus) Then
                                                    bestOob.Weight(tVar) = CInt(bestOob.Weight(tVar) * 0.2F)
                                                    oobPriorityList.Add("UpgradeMod=0.2", 1, bestOob.Id(tVar), bestOob.Data1(tVar), 1, 0, 0, False, False)
                                                ElseIf unitsPerFrontHex < (0.3F + indepBonus) Then
                                                    bestOob.Weight(tVar) = CInt(bestOob.Weight(tVar) * 0.4F)
                                                    oobPriorityList.Add("UpgradeMod=0.4", 1, bestOob.Id(tVar), bestOob.Data1(tVar), 1, 0, 0, False, False)
                                                ElseIf unitsPerFrontHex < (0.45F + indepBonus) Then
                                                    bestOob.Weight(tVar) = CInt(bestOob.Weight(tVar) * 0.6)
                                                    oobPriorityList.Add("UpgradeMod=0.6", 1, bestOob.Id(tVar), bestOob.Data1(tVar), 1, 0, 0, False, False)
                                                ElseIf unitsPerFrontHex < (0.6F + indepBonus) Then
                                                    bestOob.Weight(tVar) = CInt(bestOob.Weight(tVar) * 0.8)
                                                    oobPriorityList.Add("UpgradeMod=0.8", 1, bestOob.Id(tVar), bestOob.Data1(tVar), 1, 0, 0, False, False)
                                                ElseIf unitsPerFrontHex < (0.8F + indepBonus) Then
                                                    bestOob.Weight(tVar) = CInt(bestOob.Weight(tVar) * 0.9)
                                                    oobPriorityList.Add("UpgradeMod=0.9", 1, bestOob.Id(tVar), bestOob.Data1(tVar), 1, 0, 0, False, False)
                                                ElseIf unitsPerFrontHex < (1.0F + indepBonus) Then
                                                    bestOob.Weight(tVar) = bestOob.Weight(tVar) * 1
                                                    oobPriorityList.Add("UpgradeMod=1", 1, bestOob.Id(tVar), bestOob.Data1(tVar), 1, 0, 0, False, False)
                                                ElseIf unitsPerFrontHex < (1.25F + indepBonus) Then
                                                    bestOob.Weight(tVar) = CInt(bestOob.Weight(tVar) * 1.3)
                                                    oobPriorityList.Add("UpgradeMod=1.3", 1, bestOob.Id(tVar), bestOob.Data1(tVar), 1, 0, 0, False, False)
                                                ElseIf unitsPerFrontHex < (1.5F + indepBonus) Then
                                                    bestOob.Weight(tVar) = CInt(bestOob.Weight(tVar) * 1.6)
                                                    oobPriorityList.Add("UpgradeMod=1.6", 1, bestOob.Id(tVar), bestOob.Data1(tVar), 1, 0, 0, False, False)
                                                Else
                                                    bestOob.Weight(tVar) = bestOob.Weight(tVar) * 2
                                                    oobPriorityList.Add("UpgradeMod=2", 1, bestOob.Id(tVar), bestOob.Data1(tVar), 1, 0, 0, False, False)
                                                End If
                                            End If
                                        End If
                                    End If
                                Next i2
                            Next i3
                        End If
                    End If
                End If
            End If
        Next i4

        'modify the weights based on how often the type is already present
        For i = 0 To bestOob.Counter
            ' Independent types already present get less bonus: x1.6 for none down to x1 above
            ' two. Dependent types not yet present get x1.3.
            oobIndep = CInt(Val(data.StringListObj(slotOobTypes).GetData(0, bestOob.Id(i), 4)))
            If oobIndep = 1 Then
                ' Data4 counts units. Example: an independent type with no existing unit gets
                ' x1.6, one unit x1.4, two x1.2 and three or more x1.
                If bestOob.Data4(i) > 2 Then
                    bestOob.Weight(i) = bestOob.Weight(i) * 1
                ElseIf bestOob.Data4(i) > 1 Then
                    bestOob.Weight(i) = CInt(bestOob.Weight(i) * 1.2)
                    oobPriorityList.Add("Indep. already more than 1 = x1.2", 1, bestOob.Id(i), bestOob.Data1(i), 0, 0, 0, False, False)
                ElseIf bestOob.Data4(i) > 0 Then
                    bestOob.Weight(i) = CInt(bestOob.Weight(i) * 1.4)
                    oobPriorityList.Add("Indep. already more than 0 = x1.4", 1, bestOob.Id(i), bestOob.Data1(i), 0, 0, 0, False, False)
                Else
                    bestOob.Weight(i) = CInt(bestOob.Weight(i) * 1.6)
                    oobPriorityList.Add("Indep. not yet any 0 = x1.6", 1, bestOob.Id(i), bestOob.Data1(i), 0, 0, 0, False, False)
                End If
            ElseIf bestOob.Data4(i) < 1 Then
                bestOob.Weight(i) = CInt(bestOob.Weight(i) * 1.3)
                oobPriorityList.Add("Multi-unit not present yet = x1.3", 1, bestOob.Id(i), bestOob.Data1(i), 0, 0, 0, False, False)
            End If
        Next i

        ' ReverseSort orders by weight, highest first, and the returned list keeps that order.
        bestOob.ReverseSort()

        For i = 0 To bestOob.Counter
            'show it in log
            pstr = "Wgt = " & bestOob.Weight(i).ToString & " for #" & bestOob.Id(i).ToString & ": " & data.StringListObj(slotOobTypes).GetData(0, bestOob.Id(i), 1)
            pstr = pstr & " .. data1(0=norm,1=cheap)=" & bestOob.Data1(i).ToString & "  data3(upg existing OHQ)=" & bestOob.Data3(i).ToString & ", data5(missing ToeID)=" & bestOob.Data5(i).ToString
            For i3 = 0 To oobPriorityList.Counter
                ' Data3 0 lines go with plain entries, 1 with upgrades, 2 with missing-unit
                ' copies.
                If oobPriorityList.Data1(i3) = bestOob.Id(i) AndAlso oobPriorityList.Data2(i3) = bestOob.Data1(i) Then
                    If oobPriorityList.Data3(i3) < 1 And bestOob.Data3(i) < 1 And bestOob.Data5(i) < 1 Then
                        pstr = pstr & ". " & oobPriorityList.Id(i3)
                    ElseIf oobPriorityList.Data3(i3) = 1 And bestOob.Data3(i) > 0 And bestOob.Data5(i) < 1 Then
                        pstr = pstr & ". " & oobPriorityList.Id(i3)
                    ElseIf oobPriorityList.Data3(i3) = 2 And bestOob.Data3(i) > 0 And bestOob.Data5(i) > 0 Then
                        pstr = pstr & ". " & oobPriorityList.Id(i3)
                    End If
                End If
            Next i3

            ai.AddLog(pstr)
            ai.AddLog("")
            If bestOob.Weight(i) > 0 Then 'Id, Val0=0, Val1=syncedZoneID, Val2=scoringbasis, Val3=upgraded historical, Val4=missing unittype, Val5=category
                ' zoneList must hold an entry whenever any weight is positive.
                reinfTypesAlreadyUsed.Add(bestOob.Id(i), 0, zoneList.Data1(0), zoneList.Data2(0), bestOob.Data3(i), bestOob.Data5(i), bestOob.Data1(i), False, False)
            End If
        Next i

        ' The log is written only when logaddition is longer than one character.
        If logaddition.Length > 1 Then
            ai.WriteLog(filename)
        End If

        ' Restore the caller's log saved at 23.
        ai.LogCounter = oldLogCounter
        ReDim ai.LogTxt(ai.LogCounter + 10)
        For i = 0 To ai.LogCounter
            ai.LogTxt(i) = oldLog(i)
        Next i

        ' Holds only entries with a positive weight. An empty list means no entry kept a positive
        ' weight.
        Return reinfTypesAlreadyUsed

    End Function


End Class
