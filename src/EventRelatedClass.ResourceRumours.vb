' Builds a rumour report about one zone's people, city, resources, perk sites and treasure for the
' regime whose turn it is. The report is sourced through the MTH with the highest weight among the
' zone's neighbours. The first pass scores each neighbouring MTH from active contracts, traded
' commodities, stock and relation, and keeps the best one as z. A second pass turns the zone
' owner's standing with z into percentageKnown, which picks the letter wording and is the
' threshold for every reveal roll. Each reveal uses a System.Random seeded from zoneId, z and (for
' hexes) the coordinates, so repeat calls on unchanged data roll identically. Revealed hexes are
' marked as recon'd, the text is left in localTempText, and the regime is charged 0, 50 or 100
' credits depending on how many new items were reported.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Callers get the report by reading localTempText after this returns, and the current regime's
    ''' credits entry is rewritten on every call. zoneId must be a row key of the zones list, since
    ''' its name, owner, population and capital location are all read by that key.
    ''' </summary>
    Public Sub Helper_ResourceRumours(ByVal zoneId As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal dat5 As Integer, Optional ByVal percentageOverrule As Integer = -1)
        'This event is to inform the Imperium Player on zone(s) which have Natural Resources in a particular MTH
        'controlled Zone.
        'Resources can be:
        'Oil
        'Metals
        'Rare Metals
        'Radioactives
        'Water
        'zoneId is the zoneId of the Zone.
        'dat5 is not used.

        Dim stringListName As String = "SE_Data"
        ' Each handle below is resolved once, via CheckStringlistID and GetStringListByID, into an
        ' index for game.Data.StringListObj, and that index is used for all later reads.
        Dim stringListIdTradeCommodity As Integer
        Dim stringListIdTradeStock As Integer
        Dim stringListIdPirateSpawnpoints As Integer
        Dim stringListIdCurrentMTHID As Integer
        Dim stringListIdRegimeMTHMaintenance As Integer
        Dim stringListIdMTHContracts As Integer
        Dim stringListIdRegimeResources As Integer
        Dim stringListIdZones As Integer
        Dim stringListIdZonePopulation As Integer
        Dim stringListIdContracts As Integer
        Dim stringListIdZoneNeigbours As Integer
        Dim stringListIdCredits As Integer
        Dim stringListIdRegimeContracts As Integer
        Dim stringListIdMTHBases As Integer
        Dim stringListIdColonies As Integer
        Dim stringListIdMiningUniqueNames As Integer

        stringListIdZones = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 123, 0, 0)) 'Zones String List
        stringListIdZonePopulation = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 160, 0, 0)) 'Zone population data
        stringListIdCredits = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 210, 0, 0)) 'Regime credits
        stringListIdTradeCommodity = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0)) 'Zone Commodities
        stringListIdTradeStock = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0)) 'Zone Stock
        stringListIdPirateSpawnpoints = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0)) 'Zone Spawnpoints
        stringListIdCurrentMTHID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 558, 0, 0)) 'MTHs currently doing stuff
        stringListIdRegimeMTHMaintenance = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 556, 0, 0)) 'Maintenance facilities embassies not embedded in base
        stringListIdMTHBases = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 557, 0, 0)) 'MTH Bases (Maintenance facilities embedded in base)
        stringListIdColonies = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 559, 0, 0)) 'Colony Spawning data
        stringListIdContracts = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0)) 'The Zone with MTH we have contracts with.
        stringListIdZoneNeigbours = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 157, 0, 0)) 'Zone Neighbours String List
        stringListIdMTHContracts = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 555, 0, 0)) 'MTH Standard Zone Activities
        stringListIdRegimeResources = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 308, 0, 0)) 'Regime resources country wide
        stringListIdRegimeContracts = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 143, 0, 0)) 'Regime contract data
        stringListIdMiningUniqueNames = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(stringListName, 381, 0, 0)) 'Mining Unique Names.

        Dim mth As SimpleList
        Dim listNeighbours As SimpleList
        Dim currentMTHName2 As String
        ' number1 is reused: first it holds the zone owner's regime id, then from Part 1 on it
        ' counts the report lines that decide the bribe cost.
        Dim number1 As Integer
        Dim contractFromMTHId As Integer
        Dim foundTreasure As Boolean
        Dim stringOutput As String
        Dim temptext As String
        Dim zoneName As String

        'Zone related:
        Dim discoveryList() As Boolean
        Dim miningTypeName As String

        ' z holds the chosen MTH id, or -1 when no neighbouring MTH has a positive weight.
        Dim z As Integer
        Dim foundContract As Integer
        ' Stays 0 when no MTH is chosen, which makes every later part produce only the "nothing
        ' found" sentence at no cost.
        Dim percentageKnown As Integer
        Dim percentageUnknown As Integer
        Dim mthContractWeight As Integer
        Dim zoneId1 As Integer
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim f As Integer
        Dim h As Integer
        Dim k As Integer
        Dim l As Integer
        Dim q As Integer
        Dim i As Integer
        Dim j As Integer
        Dim rollValue As Integer
        ' Recreated with a fixed seed for each roll rather than shared, so every roll depends only
        ' on zone, MTH, hex and category.
        Dim rndSeed As System.Random

        Dim hexX As Integer
        Dim hexY As Integer

        Dim percentageInnerOrbit As Integer
        Dim percentageFar As Integer
        Dim miningResource As Integer
        Dim currentMTHResName As String
        Dim creditsAvailable As Integer

        Dim lvarIdZone As Integer
        Dim lvarIdMiningType As Integer
        Dim lvarIdMiningReserve As Integer
        Dim lvarIdMiningTypeDiscovery As Integer 'Some Zone location do not have a clue about this type of deposit.
        Dim lvarIdPerk As Integer
        Dim lvarIdTreasure As Integer

        'get Zone Name with zoneId
        zoneName = game.Data.StringListObj(stringListIdZones).GetData(0, zoneId, 7)
        'Get regime ownership
        number1 = CInt(Val(game.Data.StringListObj(stringListIdZones).GetData(0, zoneId, 8)))

        ' Despite its name, this is the id of the regime whose turn it is; it keys the credits
        ' entry that is charged and the commodity rows used for scoring.
        contractFromMTHId = game.Data.RegimeObj(game.Data.Turn).id
        ' Read here and written back at the very end, after any bribe deduction in Part 4.
        creditsAvailable = CInt(Val(game.Data.StringListObj(stringListIdCredits).GetData2(0, contractFromMTHId, 1, "credits", 2)))
        ' Class-level temporaries are cleared before the run; localTempText is then overwritten
        ' with the finished report.
        localTempText = ""
        localTempVariableInt1 = 0
        localTempVariableInt2 = 0
        localTempVariableBoolean1 = False

        'check relation with MTH neighbour zones.
        listNeighbours = helper_GetZoneNeighbourSlots(zoneId)
        'Get a list of all MTHs in the neighbouring zones.
        mth = New SimpleList
        ' Counter is the last valid index, so an empty list (Counter -1) skips the loop.
        For i = 0 To listNeighbours.Counter
            ' Only neighbour zones whose column 1 is 2 are considered; their column 0 keys the
            ' contracts list, whose column 1 gives the MTH id h (0 or less means no MTH).
            j = CintVal(game.Data.StringListObj(stringListIdZones).Data(listNeighbours.Id(i), 1))
            If j = 2 Then
                k = CintVal(game.Data.StringListObj(stringListIdZones).Data(listNeighbours.Id(i), 0))
                h = CintVal(game.Data.StringListObj(stringListIdContracts).GetData(0, k, 1))
                If h > 0 Then
                    ' Each MTH found is added once with a starting weight of 1, which is
                    ' recomputed in the next loop.
                    mth.AddWeight(h, 1, 0, 0, 0, 0, 0, True, False, False)
                End If
            End If
        Next i
        ' Weight = CInt((250*q + l) / 25) scaled by (relation+50)/50. Example: q=2 active rows,
        ' commodity present, stock 3 gives l=100+600=700, weight CInt(1200/25)=48; relation 10
        ' gives c=60 and CInt(48*60/50)=CInt(57.6)=58.
        For i = 0 To mth.Counter
            q = 0
            l = 0
            ' q counts the current regime's MTH contract rows that are active this round. l adds
            ' column 10 of those rows whose column 1 is 2.
            For j = 0 To game.Data.StringListObj(stringListIdMTHContracts).Length
                a = CInt(Val(game.Data.StringListObj(stringListIdMTHContracts).Data(j, 1)))
                If a = contractFromMTHId Then
                    k = CInt(Val(game.Data.StringListObj(stringListIdMTHContracts).Data(j, 6)))
                    f = CInt(Val(game.Data.StringListObj(stringListIdMTHContracts).Data(j, 7)))
                    ' A row is active when the round lies inside its inclusive range: column 6 is
                    ' the first round and column 7 the last.
                    If game.Data.Round >= k And game.Data.Round <= f Then
                        q += 1
                        a = CInt(Val(game.Data.StringListObj(stringListIdMTHContracts).Data(j, 1)))
                        If a = 2 Then
                            l += CInt(Val(game.Data.StringListObj(stringListIdMTHContracts).Data(j, 10)))
                        End If
                    End If
                End If
            Next j
            ' Commodity data is looked up by the pair (MTH id, current regime); "comm" must be
            ' positive for the MTH to keep any weight.
            a = CintVal(game.Data.StringListObj(stringListIdTradeCommodity).GetData3(0, mth.Id(i), 1, contractFromMTHId, 2, "comm", 3))
            If a > 0 Then
                b = CintVal(game.Data.StringListObj(stringListIdTradeCommodity).GetData3(0, mth.Id(i), 1, contractFromMTHId, 2, "stock", 3))
                c = CintVal(game.Data.StringListObj(stringListIdTradeCommodity).GetData3(0, mth.Id(i), 1, contractFromMTHId, 2, "relation", 3))

                If a > 0 Then
                    l += 100
                End If
                If b > 0 Then
                    l += b * 200
                End If
                mth.Weight(i) = CInt((250 * q + l) / 25)
                c += 50
                ' A relation of -50 or lower clamps c to 0, which drives the weight to 0 and
                ' removes the MTH below.
                If c < 0 Then
                    c = 0
                End If
                mth.Weight(i) = CInt(mth.Weight(i) * c / 50)
            Else
                ' Without a commodity entry the MTH gets weight 0 and is dropped by
                ' removeWeight0orLower.
                mth.Weight(i) = 0
            End If
        Next i
        'Remove all MTHs with a weight 0
        z = -1
        mthContractWeight = 0
        ' After dropping non-positive weights and sorting, index 0 is taken as the chosen MTH.
        mth.removeWeight0orLower()
        If mth.Counter > -1 Then
            mth.ReverseSortHighSpeed(False)
            z = mth.Id(0)
            mthContractWeight = mth.Weight(0)
            ' The MTH display name comes from column 3 of the spawnpoint list keyed by z. It is
            ' only used in texts that need percentageKnown of at least 1, so it is never read
            ' while still unset.
            currentMTHName2 = game.Data.StringListObj(stringListIdPirateSpawnpoints).GetData(0, z, 3)
        End If
        'We now have found the most friendly MTH to use for spying on people.
        'The next step is find out which MTH controls the zone and how much naval prowas there present.
        percentageKnown = 0
        ' Skipped when no MTH was chosen (z stays -1), leaving percentageKnown at 0.
        If z > 0 Then
            q = 0
            l = 0
            For j = 0 To game.Data.StringListObj(stringListIdMTHContracts).Length
                a = CInt(Val(game.Data.StringListObj(stringListIdMTHContracts).Data(j, 1)))
                ' number1 still holds the zone owner's regime id here, so this counts the owner's
                ' active contract rows, unlike the first pass.
                If a = number1 Then 'We are interested in the base.
                    k = CInt(Val(game.Data.StringListObj(stringListIdMTHContracts).Data(j, 6)))
                    f = CInt(Val(game.Data.StringListObj(stringListIdMTHContracts).Data(j, 7)))
                    If game.Data.Round >= k And game.Data.Round <= f Then
                        q += 1
                        a = CInt(Val(game.Data.StringListObj(stringListIdMTHContracts).Data(j, 1)))
                        If a = 2 Then
                            l += CInt(Val(game.Data.StringListObj(stringListIdMTHContracts).Data(j, 10)))
                        End If
                    End If
                End If
            Next j
            'There is a naval base, we need to check with the player relation, and his contract with the MTH to spy on this.
            'How much is the player paying? Is the player paying for spying in this zone specifically?
            a = CintVal(game.Data.StringListObj(stringListIdTradeCommodity).GetData3(0, z, 1, number1, 2, "comm", 3))
            b = CintVal(game.Data.StringListObj(stringListIdTradeCommodity).GetData3(0, z, 1, number1, 2, "stock", 3))
            c = CintVal(game.Data.StringListObj(stringListIdTradeCommodity).GetData3(0, z, 1, number1, 2, "relation", 3))
            ' The owner's regime contract type (column 1) can override the computed percentage
            ' below.
            foundContract = CInt(Val(game.Data.StringListObj(stringListIdRegimeContracts).GetData(0, number1, 1)))
            If a > 0 Then
                l += 100
            End If
            If b > 0 Then
                l += b * 200
            End If
            'Information rumours's main value should be the friendlyness of the MTH and the number of MTH Staff present.
            percentageUnknown = CInt((l / 2000) * 30) + (q * 5)
            If percentageUnknown > 50 Then
                percentageUnknown = 50
            End If
            If a > 0 Then
                percentageUnknown += 20
            End If
            If b > 0 Then
                percentageUnknown += 20
            End If
            percentageUnknown += 25
            c += 50
            If c < 0 Then
                c = 0
            End If
            ' This scales by (relation + 50) / 50, so a higher relation gives a higher percentage.
            ' Example: 85 stays 85 at relation 0, and becomes 170 at relation 50.
            percentageUnknown = CInt(percentageUnknown * c / 50)
            ' Contract type 2 discards the computed value and yields 0, 50 or 100. Types 3 and
            ' above give a flat 75, and lower types keep the computed value.
            If foundContract = 2 Then
                percentageUnknown = 0
                zoneId1 = CInt(Val(game.Data.StringListObj(stringListIdRegimeContracts).GetData(0, number1, 2)))
                ' zoneId1 comes from column 2 of the owner's contract. Its "zeropop" resource
                ' value and the owner's "mth" credits entry, compared with z, decide the two +50
                ' steps.
                b = CInt(Val(game.Data.StringListObj(stringListIdRegimeResources).GetData2(0, zoneId1, 1, "zeropop", 2)))
                c = CInt(Val(game.Data.StringListObj(stringListIdCredits).GetData2(0, number1, 1, "mth", 2)))

                'If there is an upper category zone, then the info from there will dictate if contractor stops spying there.
                'check if upper zone is controlled by contractor. The lower zone does not have to be controlled or not.
                If b < 1 Then
                    percentageUnknown += 50
                    'Have the info gathering continue if the contractor controls the lower zone as well.
                    If c = z Then
                        percentageUnknown += 50
                    End If
                End If
            ElseIf foundContract >= 3 Then
                percentageUnknown = 75
            End If
            ' percentageKnown has no upper cap, so values of 100 or more are possible and select
            ' the strongest wording and certain reveals.
            percentageKnown = percentageUnknown
        End If
        'All conditions should be met now. percentageKnown controls the type of letter.
        number1 = 0
        'Part 1, the why we can obtain info or not intro.
        If percentageKnown < 1 Then
            temptext = "We were not able to find any staff, sailors or even sub-contractors of an MTH that could have info on " & zoneName & ". Sorry to report this, sir. But at least we did not spend our 100 Credits bribes budget. "
        ElseIf percentageKnown < 6 Then
            temptext = "We identified a small number of staff from " & currentMTHName2 & " MTH that could have information on " & zoneName & "."
        ElseIf percentageKnown < 15 Then
            temptext = "We identified a number of places where staff and sailors of " & currentMTHName2 & " MTH hang out. They could have information on " & zoneName & "."
        ElseIf percentageKnown < 35 Then
            temptext = "We identified a few hotels and bars where quite a lot of staff and sailors of " & currentMTHName2 & " MTH hang out. They could have information on " & zoneName & "."
        ElseIf percentageKnown < 66 Then
            temptext = "Near some of the docks there are plenty of bars and restaurants where " & currentMTHName2 & " MTH sailors hang out. They probably should have information on " & zoneName & "."
        ElseIf percentageKnown < 100 Then
            temptext = "In our ports it is almost swarming with " & currentMTHName2 & " MTH staff and sailors. They should have information on " & zoneName & "."
        Else
            temptext = currentMTHName2 & " MTH staff and sailors are present almost everywhere. It should be easy to have them reveal information on " & zoneName & "."
        End If
        stringOutput = temptext
        If percentageKnown > 0 Then
            temptext = "Our agents have been in contact with MTH people to uncover information and rumours. Usually these talks require some smoothing over, free drinks, or other little attentions. Hence our bribe budget."
            stringOutput = stringOutput & vbCrLf & vbCrLf & temptext & vbCrLf
        End If
        'Part 2, the value of our bribes
        If percentageKnown > 0 Then
            ' The seed depends only on zoneId and z, so i is fixed for that pair. i lies in 0..75,
            ' so any percentageKnown of 75 or more always passes this gate.
            rndSeed = New System.Random(zoneId * 1000 + z * 223 + 10500 + 0)
            i = rndSeed.Next(0, 76)
            If percentageKnown >= i Then
                q = CInt(Val(game.Data.StringListObj(stringListIdZonePopulation).GetData2(0, zoneId, 1, "pop", 2)))
                l = CInt(Val(game.Data.StringListObj(stringListIdZonePopulation).GetData2(0, zoneId, 1, "worker", 2)))
                percentageUnknown = CInt(Val(game.Data.StringListObj(stringListIdZonePopulation).GetData2(0, zoneId, 1, "freefolk", 2)))
                ' At 100 or more this whole block, population and capital alike, is skipped. Below
                ' 100 the population line is always added and counted once the gate passes.
                If percentageKnown < 100 Then
                    number1 += 1
                    ' The error grows as knowledge shrinks. With percentageKnown 60 both draws lie
                    ' in 0..39, so percentageFar ranges from 61 to 178 percent of the true
                    ' figures.
                    percentageInnerOrbit = rndSeed.Next(0, 100 - percentageKnown)
                    percentageFar = (100 - percentageInnerOrbit) + (rndSeed.Next(0, 100 - percentageKnown) * 2)
                    If percentageFar < 0 Then
                        percentageFar = 0
                    End If
                    ' Each figure is scaled by percentageFar and then multiplied by 100. Example:
                    ' pop 50 at percentageFar 120 gives CInt(60)*100 = 6000. "pop" and "worker"
                    ' are summed into the Populace figure.
                    q = CInt((q * percentageFar) / 100) * 100
                    l = CInt((l * percentageFar) / 100) * 100
                    percentageUnknown = CInt((percentageUnknown * percentageFar) / 100) * 100
                    currentMTHName2 = "• " & zoneName & " has about " & (q + l).ToString & " Populace and " & percentageUnknown.ToString & " Free Folk."
                    stringOutput = stringOutput & vbCrLf & currentMTHName2
                    'Add the location name of the capital (add it on the map into explored data.
                    q = CInt(Val(game.Data.StringListObj(stringListIdZones).GetData(0, zoneId, 6)))
                    If q > 0 Then
                        l = game.HandyFunctionsObj.GetLocationByID(q)
                        If l > -1 Then 'Verify if location exists.
                            a = game.Data.LocObj(l).X
                            b = game.Data.LocObj(l).Y
                            ' The coordinates are printed only if the current regime has not yet
                            ' seen this hex. The hex is marked seen just after either way, so
                            ' later reports omit the line.
                            If game.Data.MapObj(0).HexObj(a, b).LastReg(game.Data.Turn) < 0 Or game.Data.MapObj(0).HexObj(a, b).LastLT(game.Data.Turn) < 0 Or game.Data.MapObj(0).HexObj(a, b).MaxRecon < 1 Then
                                currentMTHName2 = "• " & zoneName & " its City is located at " & a.ToString & "," & b.ToString & "."
                                stringOutput = stringOutput & vbCrLf & currentMTHName2
                            End If
                            ' Copies the hex's current landscape, sprite and regime into this
                            ' turn's last-seen slots and raises MaxRecon to at least 1, which
                            ' shows the hex as explored.
                            game.Data.MapObj(0).HexObj(a, b).MaxRecon = Math.Max(game.Data.MapObj(0).HexObj(a, b).MaxRecon, 1)
                            game.Data.MapObj(0).HexObj(a, b).LastLT(game.Data.Turn) = game.Data.MapObj(0).HexObj(a, b).LandscapeType
                            game.Data.MapObj(0).HexObj(a, b).LastSpr(game.Data.Turn) = game.Data.MapObj(0).HexObj(a, b).SpriteNr
                            game.Data.MapObj(0).HexObj(a, b).LastReg(game.Data.Turn) = game.Data.MapObj(0).HexObj(a, b).Regime
                        End If
                    End If
                End If
            End If
        End If
        'Part 3, the actual information found
        If percentageKnown > 0 Then
            'Get the MiningType Lib Variable
            lvarIdZone = game.Data.FindLibVar("Zones", stringListName)
            lvarIdMiningType = game.Data.FindLibVar("MiningType", stringListName)
            lvarIdMiningReserve = game.Data.FindLibVar("MiningReserve", stringListName)
            lvarIdMiningTypeDiscovery = game.Data.FindLibVar("MiningDiscovery", stringListName)
            lvarIdPerk = game.Data.FindLibVar("perk", stringListName)
            lvarIdTreasure = DrawMod.TGame.Data.FindLibVar("treasure", stringListName)
            foundTreasure = False
            ' Indexed by mining type and set to True when an undiscovered deposit of that type
            ' passes its roll; only entries 1 to 5 are reported.
            ReDim discoveryList(19)
            'Search for the Mining Data
            For i = 0 To game.Data.MapObj(0).MapWidth
                For j = 0 To game.Data.MapObj(0).MapHeight
                    'Is the hex in the zone
                    If game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(lvarIdZone) = zoneId Then
                        'Mining Type will be > 0. A resource found if in reserve is > 0.
                        If game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(lvarIdMiningType) > 0 Then
                            miningResource = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(lvarIdMiningType)
                            ' A deposit only counts while its reserve is above 0; the type codes 1
                            ' to 5 map to the five names listed at the top.
                            If game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(lvarIdMiningReserve) > 0 Then
                                If miningResource = 1 Then
                                    miningTypeName = "Oil"
                                End If
                                If miningResource = 2 Then
                                    miningTypeName = "Metals"
                                End If
                                If miningResource = 3 Then
                                    miningTypeName = "Rare Metals"
                                End If
                                If miningResource = 4 Then
                                    miningTypeName = "Radioactives"
                                End If
                                If miningResource = 5 Then
                                    miningTypeName = "Water"
                                End If
                                ' A discovery value below 1 means the deposit is already
                                ' discovered, so its exact location can be reported. The roll lies
                                ' in 0..100, so percentageKnown of 100 or more always reveals.
                                If game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(lvarIdMiningTypeDiscovery) < 1 Then 'Discovered res.
                                    ' Each category uses its own seed offset and adds the hex
                                    ' coordinates, so rolls differ per hex and per category but
                                    ' repeat exactly across calls.
                                    rndSeed = New System.Random(zoneId * 1000 + z * 223 + 446432 + i * 1000 + j)
                                    rollValue = rndSeed.Next(0, 101)
                                    If percentageKnown >= rollValue Then
                                        hexX = i
                                        hexY = j
                                        If game.Data.MapObj(0).HexObj(hexX, hexY).LastReg(game.Data.Turn) < 0 Or game.Data.MapObj(0).HexObj(hexX, hexY).LastLT(game.Data.Turn) < 0 Or game.Data.MapObj(0).HexObj(hexX, hexY).MaxRecon < 1 Then
                                            currentMTHName2 = "• There are " & miningTypeName & " resources in " & zoneName & ", located at " & i.ToString & "," & j.ToString & "."
                                            stringOutput = stringOutput & vbCrLf & currentMTHName2
                                            ' Counted only when the line is actually written, so a
                                            ' hex the regime already knows adds neither text nor
                                            ' cost.
                                            number1 += 1
                                        End If
                                        game.Data.MapObj(0).HexObj(hexX, hexY).MaxRecon = Math.Max(game.Data.MapObj(0).HexObj(hexX, hexY).MaxRecon, 1)
                                        game.Data.MapObj(0).HexObj(hexX, hexY).LastLT(game.Data.Turn) = game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType
                                        game.Data.MapObj(0).HexObj(hexX, hexY).LastSpr(game.Data.Turn) = game.Data.MapObj(0).HexObj(hexX, hexY).SpriteNr
                                        game.Data.MapObj(0).HexObj(hexX, hexY).LastReg(game.Data.Turn) = game.Data.MapObj(0).HexObj(hexX, hexY).Regime
                                    End If
                                ElseIf game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(lvarIdMiningTypeDiscovery) > 0 Then 'non discovered resource
                                    rndSeed = New System.Random(zoneId * 1000 + z * 223 + 2321 + i * 1000 + j)
                                    rollValue = rndSeed.Next(0, 101)
                                    If percentageKnown >= rollValue Then
                                        discoveryList(miningResource) = True
                                    End If
                                End If
                            End If
                        End If
                        ' Checked for every zone hex, independent of mining data. One successful
                        ' roll anywhere in the zone sets the flag, and it is reported once.
                        If game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(lvarIdTreasure) > 0 Then
                            rndSeed = New System.Random(zoneId * 1000 + z * 223 + 40233 + i * 1000 + j)
                            rollValue = rndSeed.Next(0, 101)
                            If percentageKnown >= rollValue Then
                                foundTreasure = True
                            End If
                        End If
                        'PERK Hexes
                        If game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(lvarIdPerk) > 0 Then
                            ' miningResource is reused here to hold the perk id, which keys the
                            ' unique name in column 1 of the mining names list.
                            miningResource = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(lvarIdPerk)
                            rndSeed = New System.Random(zoneId * 1000 + z * 223 + 9994 + i * 1000 + j)
                            rollValue = rndSeed.Next(0, 101)
                            If percentageKnown >= rollValue Then
                                currentMTHResName = game.Data.StringListObj(stringListIdMiningUniqueNames).GetData(0, miningResource, 1)
                                hexX = i
                                hexY = j
                                If game.Data.MapObj(0).HexObj(hexX, hexY).LastReg(game.Data.Turn) < 0 Or game.Data.MapObj(0).HexObj(hexX, hexY).LastLT(game.Data.Turn) < 0 Or game.Data.MapObj(0).HexObj(hexX, hexY).MaxRecon < 1 Then
                                    ' As for deposits, only perks on hexes the regime has not seen
                                    ' produce a line and count toward the cost, though the hex is
                                    ' always marked seen.
                                    number1 += 1
                                    currentMTHName2 = "• There is a '" & currentMTHResName & "' located in " & zoneName & ", at " & i.ToString & "," & j.ToString & "."
                                    stringOutput = stringOutput & vbCrLf & currentMTHName2
                                End If
                                game.Data.MapObj(0).HexObj(hexX, hexY).MaxRecon = Math.Max(game.Data.MapObj(0).HexObj(hexX, hexY).MaxRecon, 1)
                                game.Data.MapObj(0).HexObj(hexX, hexY).LastLT(game.Data.Turn) = game.Data.MapObj(0).HexObj(hexX, hexY).LandscapeType
                                game.Data.MapObj(0).HexObj(hexX, hexY).LastSpr(game.Data.Turn) = game.Data.MapObj(0).HexObj(hexX, hexY).SpriteNr
                                game.Data.MapObj(0).HexObj(hexX, hexY).LastReg(game.Data.Turn) = game.Data.MapObj(0).HexObj(hexX, hexY).Regime
                            End If
                        End If
                    End If
                Next j
            Next i
            ' Treasure adds a single line and one count no matter how many treasure hexes passed.
            If foundTreasure Then
                number1 += 1
                currentMTHName2 = "• There is still Treasure to be found in " & zoneName & "."
                stringOutput = stringOutput & vbCrLf & currentMTHName2
            End If
            ' Undiscovered deposit types are reported in fixed order from Oil to Water, one line
            ' and one count per type.
            For i = 1 To 5
                If discoveryList(i) Then
                    If i = 1 Then
                        miningTypeName = "Oil"
                    End If
                    If i = 2 Then
                        miningTypeName = "Metals"
                    End If
                    If i = 3 Then
                        miningTypeName = "Rare Metals"
                    End If
                    If i = 4 Then
                        miningTypeName = "Radioactives"
                    End If
                    If i = 5 Then
                        miningTypeName = "Water"
                    End If
                    number1 += 1
                    currentMTHName2 = "• There are still undiscovered " & miningTypeName & " deposits to be discovered in this " & zoneName & "."
                    stringOutput = stringOutput & vbCrLf & currentMTHName2
                End If
            Next
        End If
        'Part 4, ending text and Spend our bribes info and text adaptation.
        If percentageKnown > 0 Then
            ' Cost rule: no items cost nothing, exactly one item costs 50 and two or more cost
            ' 100. Example: the population line plus one new deposit makes 2 and costs 100.
            If number1 = 0 Then
                temptext = "We are sorry to report that the MTH folk we spoke to had no knowledge on " & zoneName & ". The good news is that the 100 Credits bribe budget has not been used."
            ElseIf number1 = 1 Then
                stringOutput = stringOutput & vbCrLf
                temptext = "The information we gathered during this operation was quite minimal, not a lot of MTH people knew anything. Used only 50 Credits of our bribe budget. "
                creditsAvailable -= 50
            Else
                stringOutput = stringOutput & vbCrLf
                temptext = "We recovered this info while fully spending our 100 Credits bribe budget."
                creditsAvailable -= 100
            End If
            stringOutput = stringOutput & vbCrLf & temptext
        End If
        ' The finished report becomes the method's result for the caller.
        localTempText = stringOutput
        ' Written back on every call, so with no deduction it simply stores the value read at the
        ' start.
        Call game.Data.StringListObj(stringListIdCredits).SetData2(0, contractFromMTHId, 1, "credits", 2, creditsAvailable, False)
    End Sub

End Class
