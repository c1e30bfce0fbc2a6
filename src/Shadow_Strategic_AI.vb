''' <summary>
''' Strategic half of the SE AI for the regime whose turn it is. GetSHQgroupsAndStagesAndOobAndSHQchanges
''' groups the regime's zones under their SHQs, works out the SHQ stage, the forces per SHQ and
''' per island, the results of recent fighting, the regime's paths, its air policy and the OOB
''' ratings. Shadow_Economic_AI reads these to steer the economy of each SHQ.
''' </summary>
Public Class Shadow_Strategic_AI
    Public ai As DC2AIClass
    Public data As DataClass
    ''' <summary>
    ''' The regime's id as stored in the SE_Data string lists. List columns are compared with this
    ''' id. Unit and hex owners are compared with data.Turn, which is the regime's index and not its
    ''' id.
    ''' </summary>
    Public RegimeId As Integer
    ''' <summary>
    ''' Indexes into data.StringListObj, resolved once in the constructor. Every read of zones, zone
    ''' keys, neighbours, regime keys, asset presentation, regime models and OOB types goes through
    ''' one of these slots.
    ''' </summary>
    Public slotZones As Integer
    Public slotZoneKeys As Integer
    Public slotNeighbours As Integer
    Public slotRegimeKeys As Integer
    Public slotAssetPresentation As Integer
    Public slotRegimeModels As Integer
    Public slotOobTypes As Integer

    'SHQ groups: Id = historical id of the SHQ, Weight = zones, Data1 = stage
    Public ShqList As SimpleList
    'per SHQ, index as in ShqList: power of own units under it and of enemy units at its zones
    Public friendlyMilitaryValue() As Integer
    Public enemyTotalValueWeAtt() As Integer
    Public enemyTotalValueWeDef() As Integer

    'islands: iMap holds the island number of each land hex (0 for sea), iAll one entry per
    'island (Id = island number, Weight and Data1 = hexes)
    Public iMap As AIMatrix
    Public iAll As SimpleList
    ''' <summary>
    ''' Indexed by the island number from iMap, so slot 0 (sea) stays unused. The main run resizes
    ''' them to the island count. The troop values hold land power only, with air and naval power
    ''' left out.
    ''' </summary>
    Public islandFriendlyTroops() As Integer
    Public islandEnemyTroops() As Integer
    Public islandEconomicLevel() As Integer
    ''' <summary>
    ''' True unless navy is enabled and the regime either has naval power or has economy or land
    ''' troops on more than one island.
    ''' </summary>
    Public iNotUsingNavy As Boolean
    ' Credits still missing for sea contracts; the economic AI holds purchases back and sells
    ' goods while it is above 0, and lowers it by what its sales bring in.
    Public iContractCreditsMissing As Integer

    'air picture for the theaters (Nothing when air is off): power of enemy air that can reach a
    'hex, of enemy flak on and next to a hex, and of enemy ground troops on a hex
    Public airEnemyAirStrength As AIMatrix
    Public airEnemyFlakStrength As AIMatrix
    Public airTarget As AIMatrix

    'OOB ratings: Id = OOB rating id, Data1 = search class (2 to 5), Weight = rating (1000 is average)
    Public OobRatingList As SimpleList

    'share (percent) of recent losses and kills that come from air and tanks
    Public OurLossDueToAir As Integer
    Public OurLossDueToTank As Integer
    Public OurKillDueToAir As Integer
    Public OurKillDueToTank As Integer

    'paths of the regime, 33 is neutral
    Public pathEco_American As Integer = 33
    Public pathEco_German As Integer = 33
    Public pathEco_Soviet As Integer = 33
    Public pathTech_Economy As Integer = 33
    Public pathTech_Artillery As Integer = 33
    Public pathWar_Offensive As Integer = 33
    Public pathWar_Defensive As Integer = 33

    'air policy
    Public Air_Yes As Boolean
    Public Air_JustFlak As Boolean
    Public Air_Aircraft_AsPercentage_Of_Land As Integer
    Public Air_Flak_AsPercentage_Of_Land As Integer
    ''' <summary>
    ''' These keep 50 until the main run sets them from the enemy's air share.
    ''' </summary>
    Public Air_Cover As Integer = 50
    Public Air_Support As Integer = 50
    ''' <summary>
    ''' Percent from 0 to 100 of the stock target met by the SHQ units' stock of item 1 (for
    ''' fuel-driven air models) or item 15 (for the other air models). It stays 0 when the regime
    ''' has no model of that kind.
    ''' </summary>
    Public Air_Economical_AirBased As Integer
    Public Air_Economical_RocketBased As Integer

    ''' <summary>
    ''' Only the list slots and the regime id are set here. Every other value comes from
    ''' GetSHQgroupsAndStagesAndOobAndSHQchanges.
    ''' </summary>
    Public Sub New(ByRef tai As DC2AIClass)
        Dim datasetname As String = "SE_Data"

        ai = tai
        data = tai.game.Data
        RegimeId = data.RegimeObj(data.Turn).id
        ' Each slot is found by dataset name and list id through CheckStringlistID, and that
        ' result is then turned into the index of the string list.
        slotZones = tai.game.HandyFunctionsObj.GetStringListByID(tai.game.EventRelatedObj.CheckStringlistID(datasetname, 123, 0, 0))
        slotZoneKeys = tai.game.HandyFunctionsObj.GetStringListByID(tai.game.EventRelatedObj.CheckStringlistID(datasetname, 160, 0, 0))
        slotNeighbours = tai.game.HandyFunctionsObj.GetStringListByID(tai.game.EventRelatedObj.CheckStringlistID(datasetname, 157, 0, 0))
        slotRegimeKeys = tai.game.HandyFunctionsObj.GetStringListByID(tai.game.EventRelatedObj.CheckStringlistID(datasetname, 210, 0, 0))
        slotAssetPresentation = tai.game.HandyFunctionsObj.GetStringListByID(tai.game.EventRelatedObj.CheckStringlistID(datasetname, 166, 0, 0))
        slotRegimeModels = tai.game.HandyFunctionsObj.GetStringListByID(tai.game.EventRelatedObj.CheckStringlistID(datasetname, 228, 0, 0))
        slotOobTypes = tai.game.HandyFunctionsObj.GetStringListByID(tai.game.EventRelatedObj.CheckStringlistID(datasetname, 236, 0, 0))

        ' An empty list and one-element arrays let readers index these fields before the main run
        ' without meeting Nothing.
        ShqList = New SimpleList
        ReDim friendlyMilitaryValue(0)
        ReDim enemyTotalValueWeAtt(0)
        ReDim enemyTotalValueWeDef(0)
        ReDim islandFriendlyTroops(0)
        ReDim islandEnemyTroops(0)
        ReDim islandEconomicLevel(0)
    End Sub

    ''' <summary>
    ''' Works out everything the economic AI reads, for the regime whose turn it is. Nothing in the
    ''' game data is changed, so it can also run for a human regime (advice).
    ''' </summary>
    Public Sub GetSHQgroupsAndStagesAndOobAndSHQchanges()
        ' The steps below run in a fixed order. The SHQ list comes first, then stages and areas
        ' that index by it, then islands, then forces (which need both the areas and the island
        ' map), then recent fighting, paths, air policy, OOB ratings and the log. Last, the object
        ' hands itself to the DC2 AI. Later steps read arrays sized by earlier ones, so the blocks
        ' cannot be reordered freely.
        Dim ThisTitle As String = "8000_StrategicSHQgroupsAndOob"
        Dim game As GameClass
        Dim turnNr As Integer
        Dim i As Integer
        Dim s As Integer
        Dim j As Integer
        Dim x As Integer
        Dim y As Integer
        Dim dir As Integer
        Dim zoneId As Integer
        Dim zoneId2 As Integer
        Dim hqLoc As Integer
        Dim zoneRegime As Integer
        Dim locNr As Integer
        Dim hqUnit As Integer
        Dim hisNr As Integer
        Dim unitNr As Integer
        Dim sfNr As Integer
        Dim sft As Integer
        Dim qty As Integer
        Dim reinfNr As Integer
        Dim power As Integer
        Dim airPower As Integer
        Dim tankPower As Integer
        Dim flakPower As Integer
        Dim navalPower As Integer
        Dim landPower As Integer
        Dim islandNr As Integer
        Dim islandCounter As Integer
        Dim islandsUsed As Integer
        Dim stackNr As Integer
        Dim cityLevel As Integer
        Dim shqStage As Integer
        Dim APtype As Integer
        Dim APvalue() As Integer
        Dim AP As SimpleList
        Dim AP2 As SimpleList
        Dim shqUnit() As Integer
        Dim shqArea() As SimpleList
        Dim areaNr As Integer
        Dim varZones As Integer
        Dim navyEnabled As Boolean
        Dim airEnabled As Boolean
        Dim hostile As Integer
        Dim fill As CoordList
        Dim neighbour As Coordinate
        Dim ownAir As Integer
        Dim ownTank As Integer
        Dim ownLand As Integer
        Dim ownNaval As Integer
        Dim enemyAir As Integer
        Dim enemyTank As Integer
        Dim enemyLand As Integer
        Dim enemyAirPct As Integer
        Dim round As Integer
        Dim lossTotal As Integer
        Dim killTotal As Integer
        Dim hasFuelAirModel As Boolean
        Dim hasRocketAirModel As Boolean
        Dim oilStock As Integer
        Dim energyStock As Integer
        Dim stockNeed As Integer
        Dim oobId As Integer
        Dim oobRatingId As Integer
        Dim oobReinf As SimpleList
        Dim reinfPower As SimpleList
        Dim reinfCount As SimpleList
        Dim scoreList(5) As SimpleList
        Dim scoreTotal(5) As Integer
        Dim scoreCount(5) As Integer
        Dim baseScore As Integer
        Dim tankScore As Integer
        Dim airScore As Integer
        Dim average As Integer
        Dim c As Integer
        Dim airRange As Integer
        Dim airUnits As SimpleList

        game = ai.game
        turnNr = data.Turn
        ' Both flags are read once. navyEnabled feeds a stage rule and iNotUsingNavy, and
        ' airEnabled decides whether the air matrices are built at all.
        navyEnabled = game.EventRelatedObj.Helper_NavyEnabled()
        airEnabled = game.EventRelatedObj.Helper_AirEnabled()
        ' The log is cleared and titled here and written out under the same title at the end.
        ai.ClearLog()
        ai.AddLog(ThisTitle)

        '==============================================================================================
        ' SHQ groups: the SHQ of a zone is the HQ of the zone's location, as in
        ' Shadow_Economic_AI.GetSHQgroupsAndStages, so both lists hold the SHQs in the same order.
        '==============================================================================================
        ShqList = New SimpleList
        ' A zone adds its SHQ only if it belongs to the regime, has an HQ location, the location's
        ' hex is held by the regime, and the HQ's historical unit still maps to a unit of the
        ' regime. Each such zone adds weight 1 under the historical id, and the log reports that
        ' weight as the zone count.
        For i = 0 To data.StringListObj(slotZones).Length
            hqLoc = CInt(Val(data.StringListObj(slotZones).Data(i, 6)))
            zoneRegime = CInt(Val(data.StringListObj(slotZones).Data(i, 8)))
            If zoneRegime = RegimeId AndAlso hqLoc > 0 Then
                locNr = game.HandyFunctionsObj.GetLocationByID(hqLoc)
                If locNr > -1 Then
                    If data.MapObj(0).HexObj(data.LocObj(locNr).X, data.LocObj(locNr).Y).Regime = turnNr Then
                        hqUnit = data.LocObj(locNr).HQ
                        If hqUnit > -1 Then
                            hisNr = data.UnitObj(hqUnit).Historical
                            If hisNr > -1 Then
                                unitNr = game.HandyFunctionsObj.GetUnitByHistorical(hisNr)
                                If unitNr > -1 Then
                                    If data.UnitObj(unitNr).Regime = turnNr Then
                                        ' The list key is the historical unit's ID, not its index.
                                        ' Later steps turn it back with GetHistoricalUnitByID or
                                        ' compare it with HistoricalUnitObj(...).ID.
                                        ShqList.AddWeight(data.HistoricalUnitObj(hisNr).ID, 1, 0, 0, 0, 0, 0, True, False, False)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' Stage of each SHQ from the asset presentation totals of its own zones, by the same rules
        ' as the economic AI.
        ReDim shqUnit(Math.Max(0, ShqList.Counter))
        ReDim shqArea(Math.Max(0, ShqList.Counter))
        For s = 0 To ShqList.Counter
            ' Fresh totals for each SHQ, indexed by asset presentation type. Only types 1 to 99
            ' are summed; the range check below drops the others.
            ReDim APvalue(99)
            For i = 0 To data.StringListObj(slotZones).Length
                zoneId = CInt(Val(data.StringListObj(slotZones).Data(i, 0)))
                hqLoc = CInt(Val(data.StringListObj(slotZones).Data(i, 6)))
                zoneRegime = CInt(Val(data.StringListObj(slotZones).Data(i, 8)))
                If zoneRegime = RegimeId AndAlso hqLoc > 0 Then
                    locNr = game.HandyFunctionsObj.GetLocationByID(hqLoc)
                    hisNr = -1
                    ' This pass does not recheck hex or unit ownership. A zone of the regime
                    ' counts here as long as its HQ's historical id matches the SHQ being rated.
                    If locNr > -1 AndAlso data.LocObj(locNr).HQ > -1 Then hisNr = data.UnitObj(data.LocObj(locNr).HQ).Historical
                    If hisNr > -1 AndAlso data.HistoricalUnitObj(hisNr).ID = ShqList.Id(s) Then
                        AP = Nothing
                        AP2 = Nothing
                        ' The asset presentation list is read right after this call for the one
                        ' zone. Its column 4 values are added by the type in column 0, so the
                        ' totals build up zone by zone across all of the SHQ's zones.
                        game.EventRelatedObj.ExecMakeAssetPresentation("SE_Data", 0, -1, zoneId, "", False, False, False, False, False, False, False, AP, AP2, False, False, False)
                        For j = 0 To data.StringListObj(slotAssetPresentation).Length
                            APtype = CInt(Val(data.StringListObj(slotAssetPresentation).Data(j, 0)))
                            If APtype > 0 And APtype <= 99 Then
                                APvalue(APtype) += CInt(Val(data.StringListObj(slotAssetPresentation).Data(j, 4)))
                            End If
                        Next
                    End If
                End If
            Next
            ' Stages climb one step at a time, and each rule needs the stage the line before
            ' produced, so these lines must stay in this order. Example: totals of 160 for type 2,
            ' 90 for type 1 and 50 for type 8 give stage 3. Stage 4 then needs type 8 at 150, so
            ' the SHQ stays at 3 whatever types 13, 14 and 4 hold.
            shqStage = 2
            If shqStage = 2 And APvalue(2) >= 150 And APvalue(1) >= 80 And APvalue(8) >= 40 Then shqStage = 3
            ' With navy enabled, this gives a second way to stage 3. It drops the type 1 condition
            ' and lowers the type 2 need to 125.
            If shqStage = 2 And navyEnabled And APvalue(2) >= 125 And APvalue(8) >= 40 Then shqStage = 3
            If shqStage = 3 And APvalue(15) >= 100 And APvalue(3) >= 30 And APvalue(8) >= 150 Then shqStage = 4
            If shqStage = 4 And APvalue(13) > 0 Then shqStage = 5
            If shqStage = 5 And APvalue(14) > 0 Then shqStage = 6
            If shqStage = 6 And APvalue(4) > 0 Then shqStage = 7
            ShqList.Data1(s) = shqStage

            ' Area of each SHQ: its own zones (weight 1) and the zones next to them (weight 2, Data1
            ' 1 when a hostile regime owns that zone).
            shqUnit(s) = game.HandyFunctionsObj.GetUnitByHistorical(game.HandyFunctionsObj.GetHistoricalUnitByID(ShqList.Id(s)))
            shqArea(s) = New SimpleList
        Next
        ' Own zones go, with weight 1, into the area of the SHQ their HQ belongs to. Zones whose
        ' HQ is not in ShqList (FindNr gives -1) are left out.
        For i = 0 To data.StringListObj(slotZones).Length
            zoneId = CInt(Val(data.StringListObj(slotZones).Data(i, 0)))
            hqLoc = CInt(Val(data.StringListObj(slotZones).Data(i, 6)))
            zoneRegime = CInt(Val(data.StringListObj(slotZones).Data(i, 8)))
            If zoneRegime = RegimeId AndAlso hqLoc > 0 Then
                locNr = game.HandyFunctionsObj.GetLocationByID(hqLoc)
                If locNr > -1 Then
                    hqUnit = data.LocObj(locNr).HQ
                    If hqUnit > -1 Then
                        hisNr = data.UnitObj(hqUnit).Historical
                        If hisNr > -1 Then
                            s = ShqList.FindNr(data.HistoricalUnitObj(hisNr).ID)
                            If s > -1 Then shqArea(s).Add(zoneId, 1, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If
                End If
            End If
        Next
        ' Each neighbour pair is turned so that zoneId is the own zone. A pair with neither side
        ' at weight 1 in this area adds nothing. A zone already in the area is not added again, so
        ' a neighbour touching several own zones appears once, and an own zone never becomes a
        ' neighbour of its own SHQ.
        For s = 0 To ShqList.Counter
            For i = 0 To data.StringListObj(slotNeighbours).Length
                zoneId = CInt(Val(data.StringListObj(slotNeighbours).Data(i, 0)))
                zoneId2 = CInt(Val(data.StringListObj(slotNeighbours).Data(i, 1)))
                If shqArea(s).FindWeight(zoneId2) = 1 Then
                    j = zoneId
                    zoneId = zoneId2
                    zoneId2 = j
                End If
                If shqArea(s).FindWeight(zoneId) = 1 And shqArea(s).FindNr(zoneId2) = -1 And zoneId2 > 0 Then
                    hostile = 0
                    ' The neighbour's owner is read from column 8 of its row in the zone list and
                    ' turned from id into a regime number. Data1 becomes 1 only when that regime
                    ' is hostile and is not the turn regime.
                    zoneRegime = game.HandyFunctionsObj.GetRegimeByID(CInt(Val(data.StringListObj(slotZones).GetData(0, zoneId2, 8))))
                    If game.HandyFunctionsObj.IsHostileNotSelf(turnNr, zoneRegime) Then hostile = 1
                    shqArea(s).Add(zoneId2, 2, hostile, 0, 0, 0, 0, True, False)
                End If
            Next
        Next

        '==============================================================================================
        ' Islands: every connected stretch of land gets its own number.
        '==============================================================================================
        iMap = New AIMatrix(ai)
        iAll = New SimpleList
        islandCounter = 0
        fill = New CoordList
        ' Flood fill: each land hex still at 0 starts a new island. fill works as a queue, with
        ' stackNr walking it while land neighbours still at 0 are numbered and queued. Numbering a
        ' hex when it is queued keeps any hex from being queued twice. Sea stays 0. Example: two
        ' land blocks split by sea get 1 and 2 in scan order, x outer and y inner.
        For x = 0 To data.MapObj(0).MapWidth
            For y = 0 To data.MapObj(0).MapHeight
                If iMap.Value(x, y) = 0 AndAlso Not data.LandscapeTypeObj(data.MapObj(0).HexObj(x, y).LandscapeType).IsSea Then
                    islandCounter += 1
                    iMap.Value(x, y) = islandCounter
                    fill = New CoordList
                    fill.AddCoord(x, y, 0)
                    stackNr = 0
                    Do While stackNr <= fill.counter
                        For dir = 1 To 6
                            neighbour = game.HandyFunctionsObj.HexNeighbour(fill.coord(stackNr).x, fill.coord(stackNr).y, 0, dir)
                            If neighbour.onmap Then
                                If iMap.Value(neighbour.x, neighbour.y) = 0 AndAlso Not data.LandscapeTypeObj(data.MapObj(0).HexObj(neighbour.x, neighbour.y).LandscapeType).IsSea Then
                                    iMap.Value(neighbour.x, neighbour.y) = islandCounter
                                    fill.AddCoord(neighbour.x, neighbour.y, 0)
                                End If
                            End If
                        Next
                        stackNr += 1
                    Loop
                    ' fill.counter + 1 is the island's hex count, stored as both weight and Data1.
                    iAll.AddBlind(islandCounter, fill.counter + 1, fill.counter + 1)
                End If
            Next
        Next
        ' One slot per island number plus the unused slot 0.
        ReDim islandFriendlyTroops(islandCounter)
        ReDim islandEnemyTroops(islandCounter)
        ReDim islandEconomicLevel(islandCounter)

        ' Economic level of an island: the city levels of the regime's zones on it added up (a zone
        ' counts at least 1).
        For i = 0 To data.StringListObj(slotZones).Length
            zoneId = CInt(Val(data.StringListObj(slotZones).Data(i, 0)))
            hqLoc = CInt(Val(data.StringListObj(slotZones).Data(i, 6)))
            zoneRegime = CInt(Val(data.StringListObj(slotZones).Data(i, 8)))
            If zoneRegime = RegimeId AndAlso hqLoc > 0 Then
                locNr = game.HandyFunctionsObj.GetLocationByID(hqLoc)
                If locNr > -1 Then
                    islandNr = iMap.Value(data.LocObj(locNr).X, data.LocObj(locNr).Y)
                    If islandNr > 0 Then
                        ' Reads column 2 of the zone key row whose column 0 is zoneId and column 1
                        ' is "city".
                        cityLevel = CInt(Val(data.StringListObj(slotZoneKeys).GetData2(0, zoneId, 1, "city", 2)))
                        islandEconomicLevel(islandNr) += Math.Max(1, cityLevel)
                    End If
                End If
            End If
        Next

        '==============================================================================================
        ' Forces: own and enemy power per SHQ, per island and in total.
        '==============================================================================================
        ReDim friendlyMilitaryValue(Math.Max(0, ShqList.Counter))
        ReDim enemyTotalValueWeAtt(Math.Max(0, ShqList.Counter))
        ReDim enemyTotalValueWeDef(Math.Max(0, ShqList.Counter))
        ' Index of the hex library variable read below to find the zone an enemy unit stands in.
        varZones = data.FindLibVar("Zones", "SE_Data")
        airUnits = New SimpleList
        ' Cleared first so the matrices stay Nothing when air is off. Readers must check for
        ' Nothing.
        airEnemyAirStrength = Nothing
        airEnemyFlakStrength = Nothing
        airTarget = Nothing
        If airEnabled Then
            airEnemyAirStrength = New AIMatrix(ai)
            airEnemyFlakStrength = New AIMatrix(ai)
            airTarget = New AIMatrix(ai)
        End If
        ' Only units with PreDef -1 and a map position are counted here.
        For unitNr = 0 To data.UnitCounter
            If data.UnitObj(unitNr).PreDef = -1 And data.UnitObj(unitNr).Regime > -1 And data.UnitObj(unitNr).X > -1 And data.UnitObj(unitNr).Y > -1 Then
                power = 0
                airPower = 0
                tankPower = 0
                flakPower = 0
                navalPower = 0
                ' Each subformation counts its quantity times its power points, with at least 1
                ' per head. Example: 10 of a type with 3 power points add 30. The tests run in
                ' order, so an air or naval type is never counted as tank or flak, and a tank type
                ' is never counted as flak.
                For i = 0 To data.UnitObj(unitNr).SFCount
                    sfNr = data.UnitObj(unitNr).SFList(i)
                    sft = data.SFObj(sfNr).Type
                    qty = data.SFObj(sfNr).Qty * Math.Max(1, data.SFTypeObj(sft).PowerPts)
                    power += qty
                    reinfNr = GetReinfId(sft)
                    If data.SFTypeObj(sft).Theater = 2 Then
                        airPower += qty
                    ElseIf data.SFTypeObj(sft).Theater = 1 Then
                        navalPower += qty
                    ElseIf IsTankReinf(reinfNr) Then
                        tankPower += qty
                    ElseIf reinfNr >= 66 And reinfNr <= 68 Then
                        flakPower += qty
                    End If
                Next
                ' Land power keeps tank and flak power inside it. Only air and naval power are
                ' taken out.
                landPower = power - airPower - navalPower
                islandNr = iMap.Value(data.UnitObj(unitNr).X, data.UnitObj(unitNr).Y)
                ' Only the turn regime's units and units of hostile regimes other than itself are
                ' counted. Every other unit is ignored.
                If data.UnitObj(unitNr).Regime = turnNr Then
                    ownAir += airPower
                    ownTank += tankPower
                    ownLand += landPower
                    ownNaval += navalPower
                    If islandNr > 0 Then islandFriendlyTroops(islandNr) += landPower
                    For s = 0 To ShqList.Counter
                        ' A unit adds its full power to every SHQ that is the unit itself or has
                        ' it in its HQ chain, so a unit under nested SHQs counts for each of them.
                        If unitNr = shqUnit(s) OrElse game.HandyFunctionsObj.IsUnitInHQChain(unitNr, shqUnit(s)) Then
                            friendlyMilitaryValue(s) += power
                        End If
                    Next
                ElseIf game.HandyFunctionsObj.IsHostileNotSelf(turnNr, data.UnitObj(unitNr).Regime) Then
                    enemyAir += airPower
                    enemyTank += tankPower
                    enemyLand += landPower
                    If islandNr > 0 Then islandEnemyTroops(islandNr) += landPower
                    ' airTarget gets the enemy's land power on its own hex. Flak power goes on the
                    ' hex and its six neighbours, so hexes beside a flak unit also show it. Air
                    ' units are only queued here because the reach pass below needs them all.
                    If airEnabled Then
                        x = data.UnitObj(unitNr).X
                        y = data.UnitObj(unitNr).Y
                        airTarget.Value(x, y) += landPower
                        If flakPower > 0 Then
                            airEnemyFlakStrength.Value(x, y) += flakPower
                            For dir = 1 To 6
                                neighbour = game.HandyFunctionsObj.HexNeighbour(x, y, 0, dir)
                                If neighbour.onmap Then airEnemyFlakStrength.Value(neighbour.x, neighbour.y) += flakPower
                            Next
                        End If
                        If airPower > 0 Then airUnits.AddBlind(unitNr, airPower)
                    End If
                    ' The zone comes from the hex library variable. An enemy standing in a zone
                    ' that lies in several SHQ areas counts for each of those SHQs.
                    zoneId = data.MapObj(0).HexObj(data.UnitObj(unitNr).X, data.UnitObj(unitNr).Y).GetHexLibVarValue(varZones)
                    If zoneId > 0 Then
                        For s = 0 To ShqList.Counter
                            areaNr = shqArea(s).FindNr(zoneId)
                            If areaNr > -1 Then
                                ' Enemies in or next to the SHQ's zones can hit it. The ones we
                                ' would meet when attacking stand in its zones or in hostile zones
                                ' next to them.
                                enemyTotalValueWeDef(s) += power
                                If shqArea(s).Weight(areaNr) = 1 Or shqArea(s).Data1(areaNr) = 1 Then
                                    enemyTotalValueWeAtt(s) += power
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Next

        ' Enemy air reaches every hex within the air range of its unit.
        For i = 0 To airUnits.Counter
            ' Each queued enemy air unit adds its air power to every hex within its air range. The
            ' whole map is scanned once per unit, so the cost grows with units times hexes.
            unitNr = airUnits.Id(i)
            airRange = game.HandyFunctionsObj.GetUnitAirRangeInHex(unitNr)
            If airRange > 0 Then
                For x = 0 To data.MapObj(0).MapWidth
                    For y = 0 To data.MapObj(0).MapHeight
                        ' airRange is passed as the distance limit, and only hexes no more than
                        ' airRange away get the power.
                        If game.HandyFunctionsObj.Distance(data.UnitObj(unitNr).X, data.UnitObj(unitNr).Y, 0, x, y, 0, airRange) <= airRange Then
                            airEnemyAirStrength.Value(x, y) += airUnits.Weight(i)
                        End If
                    Next
                Next
            End If
        Next

        ' An island counts as used when the regime has economy or land troops on it. Example:
        ' economy on island 1 and troops only on island 3 give 2 used islands, so an enabled navy
        ' stays in use even without own ships.
        islandsUsed = 0
        For islandNr = 1 To islandCounter
            If islandEconomicLevel(islandNr) > 0 Or islandFriendlyTroops(islandNr) > 0 Then islandsUsed += 1
        Next
        iNotUsingNavy = True
        If navyEnabled And (islandsUsed > 1 Or ownNaval > 0) Then iNotUsingNavy = False

        '==============================================================================================
        ' Recent fighting (last 5 rounds). Losses and kills are put down to air and tanks by the
        ' share air and tanks have in the forces of the side that did the killing.
        '==============================================================================================
        lossTotal = 0
        killTotal = 0
        ' Covers up to the last five rounds, never below round 1. Any sft or round outside the
        ' bounds of SLoss or SKills is skipped rather than read.
        For round = Math.Max(1, data.Round - 4) To data.Round
            For sft = 0 To data.SFTypeCounter
                If sft <= data.RegimeObj(turnNr).SLoss.GetUpperBound(0) And round <= data.RegimeObj(turnNr).SLoss.GetUpperBound(1) Then
                    lossTotal += data.RegimeObj(turnNr).SLoss(sft, round)
                End If
                If sft <= data.RegimeObj(turnNr).SKills.GetUpperBound(0) And round <= data.RegimeObj(turnNr).SKills.GetUpperBound(1) Then
                    killTotal += data.RegimeObj(turnNr).SKills(sft, round)
                End If
            Next
        Next
        OurLossDueToAir = 0
        OurLossDueToTank = 0
        OurKillDueToAir = 0
        OurKillDueToTank = 0
        ' The loss and kill totals only decide whether there was fighting. The shares come from
        ' the current forces. Example: enemy air 200 and enemy land 800 give an air share of 20,
        ' and 300 enemy tank power gives 30. The tank share is measured against land plus air
        ' because tank power is part of land power.
        If lossTotal > 0 And enemyLand + enemyAir > 0 Then
            OurLossDueToAir = CInt(100 * enemyAir / (enemyLand + enemyAir))
            OurLossDueToTank = CInt(100 * enemyTank / (enemyLand + enemyAir))
        End If
        If killTotal > 0 And ownLand + ownAir > 0 Then
            OurKillDueToAir = CInt(100 * ownAir / (ownLand + ownAir))
            OurKillDueToTank = CInt(100 * ownTank / (ownLand + ownAir))
        End If

        '==============================================================================================
        ' Paths: regime keys of the same name (set for AI regimes at game start); 33 when not set.
        '==============================================================================================
        pathEco_American = GetPath("pathEco_American")
        pathEco_German = GetPath("pathEco_German")
        pathEco_Soviet = GetPath("pathEco_Soviet")
        pathTech_Economy = GetPath("pathTech_Economy")
        pathTech_Artillery = GetPath("pathTech_Artillery")
        pathWar_Offensive = GetPath("pathWar_Offensive")
        pathWar_Defensive = GetPath("pathWar_Defensive")

        '==============================================================================================
        ' Air policy: aircraft when the regime has air models, flak when only the enemy flies.
        '==============================================================================================
        hasFuelAirModel = False
        hasRocketAirModel = False
        ' Reads the regime's models from rows whose column 2 is RegimeId and whose column 5 is an
        ' SF type id. An air-theater model with FuelForMove above 0 marks fuel-driven air, and any
        ' other air model marks rocket air. Both flags can end up set.
        For i = 0 To data.StringListObj(slotRegimeModels).Length
            If CInt(Val(data.StringListObj(slotRegimeModels).Data(i, 2))) = RegimeId Then
                sft = CInt(Val(data.StringListObj(slotRegimeModels).Data(i, 5)))
                If sft > 0 Then
                    sft = game.HandyFunctionsObj.GetSFTypeByID(sft)
                    If sft > -1 Then
                        If data.SFTypeObj(sft).Theater = 2 Then
                            If data.SFTypeObj(sft).FuelForMove > 0 Then
                                hasFuelAirModel = True
                            Else
                                hasRocketAirModel = True
                            End If
                        End If
                    End If
                End If
            End If
        Next
        oilStock = 0
        energyStock = 0
        ' Stocks are summed only over SHQs whose unit was found.
        For s = 0 To ShqList.Counter
            If shqUnit(s) > -1 Then
                oilStock += data.UnitObj(shqUnit(s)).items.list.FindWeight(1, -1, -1, -1, -1, -1)
                energyStock += data.UnitObj(shqUnit(s)).items.list.FindWeight(15, -1, -1, -1, -1, -1)
            End If
        Next
        ' Full marks with 500 of the fuel item in stock per SHQ.
        stockNeed = 500 * Math.Max(1, ShqList.Counter + 1)
        Air_Economical_AirBased = 0
        Air_Economical_RocketBased = 0
        If hasFuelAirModel Then Air_Economical_AirBased = Math.Min(100, CInt(100 * oilStock / stockNeed))
        If hasRocketAirModel Then Air_Economical_RocketBased = Math.Min(100, CInt(100 * energyStock / stockNeed))
        Air_Yes = airEnabled And (hasFuelAirModel Or hasRocketAirModel)
        ' Flak-only is chosen when air is on, the regime has no air model, and the enemy has air
        ' power.
        Air_JustFlak = airEnabled And Not Air_Yes And enemyAir > 0
        ' Enemy air power as a percent of enemy land power, with land counted as at least 1.
        ' Example: 30 gives aircraft min(40, 10 + 15) = 25, flak min(30, 5 + 15) = 20, cover 85
        ' and support 45. With no enemy air the values are 10, 5, 25 and 75.
        enemyAirPct = CInt(100 * enemyAir / Math.Max(1, enemyLand))
        Air_Aircraft_AsPercentage_Of_Land = 0
        Air_Flak_AsPercentage_Of_Land = 0
        If Air_Yes Then Air_Aircraft_AsPercentage_Of_Land = Math.Min(40, 10 + CInt(enemyAirPct / 2))
        If Air_Yes Or Air_JustFlak Then Air_Flak_AsPercentage_Of_Land = Math.Min(30, 5 + CInt(enemyAirPct / 2))
        ' Fighters (cover) count for more the more the enemy flies, ground attack (support) for less.
        Air_Cover = Math.Min(100, 25 + enemyAirPct * 2)
        Air_Support = Math.Max(25, 75 - enemyAirPct)

        '==============================================================================================
        ' OOB ratings: strength of each OOB from the power of its reinforcement types, per search
        ' class (2 plain, 3 with tanks, 4 with air, 5 with both), as 1000 times the class average.
        '==============================================================================================
        reinfPower = New SimpleList
        reinfCount = New SimpleList
        For sft = 0 To data.SFTypeCounter
            reinfNr = GetReinfId(sft)
            If reinfNr > 0 Then
                reinfPower.AddWeight(reinfNr, Math.Max(1, data.SFTypeObj(sft).PowerPts), 0, 0, 0, 0, 0, True, False, False)
                reinfCount.AddWeight(reinfNr, 1, 0, 0, 0, 0, 0, True, False, False)
            End If
        Next
        For c = 2 To 5
            scoreList(c) = New SimpleList
        Next
        For i = 0 To data.StringListObj(slotOobTypes).Length
            oobId = CInt(Val(data.StringListObj(slotOobTypes).Data(i, 0)))
            oobRatingId = CInt(Val(data.StringListObj(slotOobTypes).Data(i, 3)))
            ' Only the first OOB type with a given rating id that scores above 0 is used.
            ' scoreList(2) serves as the check because all four classes get the same ids.
            If oobId > 0 And scoreList(2).FindNr(oobRatingId) = -1 Then
                oobReinf = game.EventRelatedObj.Helper_GetReinfListForOob(oobId, -1)
                baseScore = 0
                tankScore = 0
                airScore = 0
                For j = 0 To oobReinf.Counter
                    reinfNr = oobReinf.Id(j)
                    If reinfNr > 0 Then
                        ' Example: an OOB line of weight 3 for the reinforcement above adds 3 × 6
                        ' = 18 to the base score. It also adds 18 to the tank score for a tank id,
                        ' or to the air score for ids 59 to 64.
                        power = oobReinf.Weight(j) * (1 + CInt(reinfPower.FindWeight(reinfNr) / Math.Max(1, reinfCount.FindWeight(reinfNr))))
                        baseScore += power
                        If IsTankReinf(reinfNr) Then tankScore += power
                        If reinfNr >= 59 And reinfNr <= 64 Then airScore += power
                    End If
                Next
                If baseScore > 0 Then
                    ' The same rating id gets four scores, one per search class: base, base plus
                    ' tank, base plus air, and base plus both.
                    scoreList(2).AddBlind(oobRatingId, baseScore, 2)
                    scoreList(3).AddBlind(oobRatingId, baseScore + tankScore, 3)
                    scoreList(4).AddBlind(oobRatingId, baseScore + airScore, 4)
                    scoreList(5).AddBlind(oobRatingId, baseScore + tankScore + airScore, 5)
                End If
            End If
        Next
        ' Each rating id appears once per class, told apart by Data1. Its rating is 1000 times its
        ' score over the class average, with a floor of 1. Example: class scores of 100 and 300
        ' average 200, giving ratings 500 and 1500.
        OobRatingList = New SimpleList
        For c = 2 To 5
            scoreTotal(c) = 0
            scoreCount(c) = scoreList(c).Counter + 1
            For i = 0 To scoreList(c).Counter
                scoreTotal(c) += scoreList(c).Weight(i)
            Next
            If scoreCount(c) > 0 Then
                ' The average is held at 1 or more so the division below never divides by zero.
                average = Math.Max(1, CInt(scoreTotal(c) / scoreCount(c)))
                For i = 0 To scoreList(c).Counter
                    OobRatingList.AddBlind(scoreList(c).Id(i), Math.Max(1, CInt(1000 * scoreList(c).Weight(i) / average)), c)
                Next
            End If
        Next

        '==============================================================================================
        ' Log
        '==============================================================================================
        For s = 0 To ShqList.Counter
            ' Turns the stored historical ID back into an index so the SHQ's name can be logged.
            hisNr = game.HandyFunctionsObj.GetHistoricalUnitByID(ShqList.Id(s))
            ai.AddLog("SHQ HisID = " & ShqList.Id(s).ToString & ": " & data.HistoricalUnitObj(hisNr).Name & ", #zones=" & ShqList.Weight(s).ToString & ", stage=" & ShqList.Data1(s).ToString & ", friendly=" & friendlyMilitaryValue(s).ToString & ", enemyAtt=" & enemyTotalValueWeAtt(s).ToString & ", enemyDef=" & enemyTotalValueWeDef(s).ToString)
        Next
        ai.AddLog("Islands=" & islandCounter.ToString & ", used=" & islandsUsed.ToString & ", notUsingNavy=" & iNotUsingNavy.ToString)
        ai.AddLog("Losses air/tank=" & OurLossDueToAir.ToString & "/" & OurLossDueToTank.ToString & ", kills air/tank=" & OurKillDueToAir.ToString & "/" & OurKillDueToTank.ToString)
        ai.AddLog("Air yes=" & Air_Yes.ToString & ", justFlak=" & Air_JustFlak.ToString & ", air%=" & Air_Aircraft_AsPercentage_Of_Land.ToString & ", flak%=" & Air_Flak_AsPercentage_Of_Land.ToString & ", cover=" & Air_Cover.ToString & ", support=" & Air_Support.ToString)
        ai.WriteLog(ThisTitle)

        ' From here on the theaters and the economic AI of this DC2 AI use this strategic view.
        ai.se1ai = Me
    End Sub

    ''' <summary>
    ''' Power (quantity times power points, at least 1 a head) per reinforcement id, of the
    ''' regime's own units, or with enemy True of the units of regimes at war with it. Unless
    ''' uncapped, a unit counts no more of a type than its OOB (its predefined unit) holds.
    ''' </summary>
    Public Function GetWeightedReinfLists(ByVal enemy As Boolean, ByVal uncapped As Boolean) As SimpleList
        ' Each counted unit first sums its own quantity and power per reinforcement id, is then
        ' capped, and its per-id power is added into result. Units are picked by PreDef -1 and by
        ' owner only; their map position is not checked, unlike in the force count of the main
        ' run.
        Dim result As New SimpleList
        Dim actualQty As SimpleList
        Dim actualPower As SimpleList
        Dim toeQty As SimpleList
        Dim unitNr As Integer
        Dim i As Integer
        Dim q As Integer
        Dim sfNr As Integer
        Dim sft As Integer
        Dim reinfNr As Integer
        Dim hisNr As Integer
        Dim hisSubPart As Integer
        Dim preDefNr As Integer
        Dim qty As Integer
        Dim capQty As Integer
        Dim power As Integer
        Dim countIt As Boolean

        For unitNr = 0 To data.UnitCounter
            If data.UnitObj(unitNr).PreDef = -1 And data.UnitObj(unitNr).Regime > -1 Then
                If enemy Then
                    countIt = ai.game.HandyFunctionsObj.IsHostileNotSelf(data.Turn, data.UnitObj(unitNr).Regime)
                Else
                    countIt = (data.UnitObj(unitNr).Regime = data.Turn)
                End If
                If countIt Then
                    actualQty = New SimpleList
                    actualPower = New SimpleList
                    For i = 0 To data.UnitObj(unitNr).SFCount
                        sfNr = data.UnitObj(unitNr).SFList(i)
                        sft = data.SFObj(sfNr).Type
                        reinfNr = GetReinfId(sft)
                        If reinfNr > 0 Then
                            actualQty.AddWeight(reinfNr, data.SFObj(sfNr).Qty, 0, 0, 0, 0, 0, True, False, False)
                            actualPower.AddWeight(reinfNr, data.SFObj(sfNr).Qty * Math.Max(1, data.SFTypeObj(sft).PowerPts), 0, 0, 0, 0, 0, True, False, False)
                        End If
                    Next
                    toeQty = Nothing
                    ' The cap comes from the unit's OOB. Its historical subpart q (0 to 9) leads
                    ' to a predefined unit, whose subformation quantities per reinforcement id
                    ' give the allowed count. When no predefined unit is found, toeQty stays
                    ' Nothing and no cap applies.
                    If Not uncapped Then
                        hisNr = data.UnitObj(unitNr).Historical
                        q = data.UnitObj(unitNr).HistoricalSubPart
                        If hisNr > -1 And q > -1 And q <= 9 Then
                            hisSubPart = data.HistoricalUnitObj(hisNr).SubParts(q)
                            If hisSubPart > -1 Then
                                preDefNr = ai.game.HandyFunctionsObj.GetPreDef(hisSubPart)
                                If preDefNr > -1 Then
                                    toeQty = New SimpleList
                                    For i = 0 To data.UnitObj(preDefNr).SFCount
                                        sfNr = data.UnitObj(preDefNr).SFList(i)
                                        reinfNr = GetReinfId(data.SFObj(sfNr).Type)
                                        If reinfNr > 0 Then toeQty.AddWeight(reinfNr, data.SFObj(sfNr).Qty, 0, 0, 0, 0, 0, True, False, False)
                                    Next
                                End If
                            End If
                        End If
                    End If
                    For i = 0 To actualQty.Counter
                        qty = actualQty.Weight(i)
                        power = actualPower.FindWeight(actualQty.Id(i), -1, -1, -1, -1, -1)
                        If Not IsNothing(toeQty) And qty > 0 Then
                            capQty = toeQty.FindWeight(actualQty.Id(i), -1, -1, -1, -1, -1)
                            ' Power is scaled down by allowed over held. Example: 12 held against
                            ' 8 allowed with power 36 gives 36 × 8 / 12 = 24. Holding no more than
                            ' the OOB leaves the power as it is.
                            If capQty < qty Then power = CInt(power * capQty / qty)
                        End If
                        If power > 0 Then result.AddWeight(actualQty.Id(i), power, 0, 0, 0, 0, 0, True, False, False)
                    Next
                End If
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Goes from an SF type to the index of its reinforcement type and then to that type's id in
    ''' data.ReinfId. It returns -1 for an index outside 0 to ReinfCounter, and callers use only ids
    ''' above 0.
    ''' </summary>
    Private Function GetReinfId(ByVal sft As Integer) As Integer
        Dim reinfType As Integer

        reinfType = data.SFTypeObj(sft).ReinforcementType
        If reinfType < 0 Or reinfType > data.ReinfCounter Then Return -1
        Return data.ReinfId(reinfType)
    End Function

    ' The tank reinforcement types, as the economic AI counts them.
    Private Function IsTankReinf(ByVal reinfNr As Integer) As Boolean
        ' The ids tested are reinforcement ids as GetReinfId returns them, not indexes into the
        ' reinforcement types.
        Return reinfNr = 29 Or reinfNr = 30 Or reinfNr = 39 Or reinfNr = 44 Or reinfNr = 45 Or reinfNr = 46 Or reinfNr = 48
    End Function

    Private Function GetPath(ByVal keyName As String) As Integer
        Dim value As Integer

        ' Reads column 2 of the regime key row whose column 0 is RegimeId and column 1 is the key
        ' name. Any value below 1 becomes the neutral 33, so a stored 60 stays 60 and a stored 0
        ' gives 33.
        value = CInt(Val(data.StringListObj(slotRegimeKeys).GetData2(0, RegimeId, 1, keyName, 2)))
        If value < 1 Then value = 33
        Return value
    End Function
End Class
