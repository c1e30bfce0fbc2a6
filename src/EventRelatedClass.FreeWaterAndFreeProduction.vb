' Computes a zone's free water output, books it into a HelperEconomyData together with storage cap
' increases that scale with population, and sells over-limit goods to a city's traders.
' Helper_GetZoneFreeWaterProduction scans the zone's hexes for rain, sea neighbours and river or
' watershed edges, keeps the largest single source, and caps it at 100 per pop and worker. When
' Designer is 186 or higher it hands off to the _v2 variant, which weights each hex by the yield
' of the assets standing on it. ZoneEconomy_FreeProduction takes that figure, adds it to water and
' raises the max stock fields. When free is 0 it also logs to the location and splits part of the
' water between a city's public stock and private water. Helper_SaleOfItemByRegime moves a capped
' quantity into a city's stock and pays the regime credits, and Helper_DiminishValueByModifier
' removes a randomly rounded share of a value.
Partial Public Class EventRelatedClass


    'function for Events to calculate available free production for zone
    '##VERSIONS## 181019
    Function Helper_GetZoneFreeWaterProduction(ByRef hed As HelperEconomyData, datalib As String, zoneId As Integer) As Integer
        'RELEASE VERSION
        If CInt(Val(game.Data.Designer)) >= 186 Then
            ' When the game's Designer value parses to 186 or more, the asset-weighted v2 rules
            ' produce the result. Otherwise the older rules below run, and they count every hex of
            ' the zone whether or not it holds a location.
            Return Helper_GetZoneFreeWaterProduction_v2(hed, datalib, zoneId)
        End If

        'NOTE
        'THIS FUNCTION IS INDIRECTLY CALLED FROM LOCATION APPLY PRODUCTION
        'AND SHOULD NOT ADD TO LOCATION LOG!
        Dim maxFoodProduction As Integer = 0


        ' Highest Rain library-variable value on any hex of the zone. It is multiplied by 4 near
        ' the end and used as a floor for the result.
        Dim biggestIncome As Integer = 0

        ' Each flag records that its source kind was seen at least once. Only kinds whose flag is
        ' set get a production figure, so an unset kind stays at 0.
        Dim seaActive As Boolean
        Dim seaZoneActive As Boolean
        Dim riverActive As Boolean
        Dim riverType1Active As Boolean
        Dim riverType2Active As Boolean
        Dim riverType3Active As Boolean

        ' River-edge tallies by RiverType code. Codes 0 to 3 count as river edges; codes 6 to 9
        ' count as watershed edges, each feeding one river kind at half weight.
        Dim riverType0 As Integer = 0
        Dim riverType1 As Integer = 0
        Dim riverType2 As Integer = 0
        Dim riverType3 As Integer = 0
        Dim riverType6 As Integer = 0
        Dim riverType7 As Integer = 0
        Dim riverType8 As Integer = 0
        Dim riverType9 As Integer = 0
        Dim seaCount As Integer = 0
        Dim seaZoneCount As Integer = 0

        Dim seaProd As Integer = 0
        Dim seaZoneProd As Integer = 0
        Dim riverType0Prod As Integer = 0
        Dim riverType1Prod As Integer = 0
        Dim riverType2Prod As Integer = 0
        Dim riverType3Prod As Integer = 0

        Dim taxrate As Integer
        Dim x, y, h As Integer

        Dim hex As Coordinate
        Dim landsTy As Integer

        Dim tmpAct As Integer

        Dim workCap As Integer
        ' Resolves string-list indices by library name and id; the lists are read further down.
        Dim ss As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 123, 0, 0))
        Dim regSlot As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 156, 0, 0))
        Dim zoneKeySlot As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))
        ' If this stored value is 1 or more, both the hex scan and the production formulas are
        ' skipped, so every source and biggestIncome stay 0 and the function returns 0.
        Dim instantZone As Integer = Val(game.Data.StringListObj(zoneKeySlot).GetData(0, 84, 2))
        Dim modCap As Integer
        Dim riverActives As Integer
        Dim watershedActives As Integer

        Dim onRiver As Boolean

        Dim libvarRain As Integer
        libvarRain = game.Data.FindLibVar("Rain", datalib)

        'NEW RIVER INCOME REPLACEMENT - RIVERS ON/NEAR HEX
        'river bonus must be complete before applied into the town's pool!
        watershedActives = 0
        riverActives = 0
        ' Map bounds are inclusive, so column MapWidth and row MapHeight are scanned too.
        If instantZone < 1 Then
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    ' Only hexes whose entry in hed.zones equals zoneId contribute; hexes of other
                    ' zones are ignored.
                    If hed.zones.Value(x, y) = zoneId Then
                        'get max water production from sourceCity
                        tmpAct = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(libvarRain)
                        If tmpAct > biggestIncome Then
                            biggestIncome = tmpAct
                        End If
                        ' Each of the six directions is checked twice: once for a sea neighbour
                        ' and once for a river code on this hex's own edge h - 1. A sea hex
                        ' bordering two zone hexes is therefore counted twice.
                        For h = 1 To 6
                            hex = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)
                            If hex.onmap = True Then
                                landsTy = game.Data.MapObj(0).HexObj(hex.x, hex.y).LandscapeType
                                If game.Data.LandscapeTypeObj(landsTy).IsSea = True Then
                                    If hed.zones.Value(hex.x, hex.y) > 0 Then
                                        seaZoneActive = True
                                        seaZoneCount += 1
                                    Else
                                        seaActive = True
                                        seaCount += 1
                                    End If
                                End If
                            End If

                            'river counter
                            onRiver = False
                            ' RiverType is indexed 0 to 5, matching direction h - 1. Each matching
                            ' code raises riverActives here, or watershedActives in the block
                            ' below, and these two totals later set the river-versus-watershed
                            ' split.
                            If game.Data.MapObj(0).HexObj(x, y).RiverType(h - 1) = 3 Then
                                riverType3Active = True
                                riverType3 += 1
                                onRiver = True
                                riverActives += 1
                            End If
                            If game.Data.MapObj(0).HexObj(x, y).RiverType(h - 1) = 2 Then
                                riverType2Active = True
                                riverType2 += 1
                                onRiver = True
                                riverActives += 1
                            End If
                            If game.Data.MapObj(0).HexObj(x, y).RiverType(h - 1) = 1 Then
                                riverType1Active = True
                                riverType1 += 1
                                onRiver = True
                                riverActives += 1
                            End If
                            If game.Data.MapObj(0).HexObj(x, y).RiverType(h - 1) = 0 Then
                                riverActive = True
                                riverType0 += 1
                                onRiver = True
                                riverActives += 1
                            End If
                            'watershed
                            If game.Data.MapObj(0).HexObj(x, y).RiverType(h - 1) = 9 Then 'village
                                riverType3Active = True
                                riverType9 += 1
                                onRiver = True
                                watershedActives += 1
                            End If
                            If game.Data.MapObj(0).HexObj(x, y).RiverType(h - 1) = 8 Then 'city
                                riverType2Active = True
                                riverType8 += 1
                                onRiver = True
                                watershedActives += 1
                            End If
                            If game.Data.MapObj(0).HexObj(x, y).RiverType(h - 1) = 7 Then 'metropole
                                riverType1Active = True
                                riverType7 += 1
                                onRiver = True
                                watershedActives += 1
                            End If
                            If game.Data.MapObj(0).HexObj(x, y).RiverType(h - 1) = 6 Then 'capital
                                riverActive = True
                                riverType6 += 1
                                onRiver = True
                                watershedActives += 1
                            End If


                        Next
                    End If
                Next
            Next
        End If
        taxrate = Val(game.Data.StringListObj(regSlot).GetData(0, 12, 2))
        workCap = Val(game.Data.StringListObj(ss).GetData(0, zoneId, 13))
        If instantZone < 1 Then
            If seaActive = True Then
                ' The figure is 3000 times the fourth root of the count, with the count floored at
                ' 1, and the Double result is rounded into the Integer. Example: seaCount 16 gives
                ' 3000 * 2 = 6000.
                seaProd = 3000 * Math.Sqrt(Math.Sqrt(Math.Max(1, seaCount)))
            End If
            If riverActive = True Then
                ' Watershed edges count half here. The second step keeps half the figure and
                ' scales the other half by the river share of all edges. Example: riverType0 4 and
                ' riverType6 0 give 4243; with 4 river and 4 watershed edges, 2122 + 1061 = 3183.
                ' The denominator can't be 0, because the flag is only set when one of the two
                ' totals was raised.
                riverType0Prod = 3000 * Math.Sqrt(Math.Sqrt(Math.Max(1, riverType0 + riverType6 / 2)))
                'newly reduced due to other triggers and higher stuff
                riverType0Prod = CInt(riverType0Prod * 0.5) + CInt((riverType0Prod * 0.5) * riverActives / (riverActives + watershedActives))
            End If
            If seaZoneActive = True Then
                ' Sea hexes that belong to any zone use the same 3000-weight fourth-root formula
                ' as open sea.
                seaZoneProd = 3000 * Math.Sqrt(Math.Sqrt(Math.Max(1, seaZoneCount)))
            End If
            If riverType1Active = True Then
                ' River types 1, 2 and 3 follow the type 0 formula with weights 1500, 1000 and
                ' 500. Each kind uses its own half-weighted watershed code but the shared
                ' river/watershed split.
                riverType1Prod = 1500 * Math.Sqrt(Math.Sqrt(Math.Max(1, riverType1 + riverType7 / 2)))
                'newly reduced due to other triggers and higher stuff
                riverType1Prod = CInt(riverType1Prod * 0.5) + CInt((riverType1Prod * 0.5) * riverActives / (riverActives + watershedActives))
            End If
            If riverType2Active = True Then
                riverType2Prod = 1000 * Math.Sqrt(Math.Sqrt(Math.Max(1, riverType2 + riverType8 / 2)))
                'newly reduced due to other triggers and higher stuff
                riverType2Prod = CInt(riverType2Prod * 0.5) + CInt((riverType2Prod * 0.5) * riverActives / (riverActives + watershedActives))
            End If
            If riverType3Active = True Then
                riverType3Prod = 500 * Math.Sqrt(Math.Sqrt(Math.Max(1, riverType3 + riverType9 / 2)))
                'newly reduced due to other triggers and higher stuff
                riverType3Prod = CInt(riverType3Prod * 0.5) + CInt((riverType3Prod * 0.5) * riverActives / (riverActives + watershedActives))
            End If
        End If

        ' Sources are not summed: the result is the largest single figure among sea, zone sea and
        ' the four river kinds.
        maxFoodProduction = 0
        If seaProd > maxFoodProduction Then
            maxFoodProduction = seaProd
        End If
        If riverType0Prod > maxFoodProduction Then
            maxFoodProduction = riverType0Prod
        End If
        If seaZoneProd > maxFoodProduction Then
            maxFoodProduction = seaZoneProd
        End If
        If riverType1Prod > maxFoodProduction Then
            maxFoodProduction = riverType1Prod
        End If
        If riverType2Prod > maxFoodProduction Then
            maxFoodProduction = riverType2Prod
        End If
        If riverType3Prod > maxFoodProduction Then
            maxFoodProduction = riverType3Prod
        End If


        ' The rain floor: 4 times the highest hex rain replaces the water figure when larger.
        ' Example: rain 900 gives 3600.
        If 4 * biggestIncome > maxFoodProduction Then
            maxFoodProduction = 4 * biggestIncome
        End If

        ' Caps the result at 100 per pop and worker. Example: pop 20 and worker 10 cap it at 3000,
        ' whatever the sources gave.
        modCap = (hed.pop + hed.worker) * 100
        If maxFoodProduction > modCap Then maxFoodProduction = modCap


        Return maxFoodProduction
    End Function
    ''' <summary>
    ''' Same outline as the rules above, but only hexes holding a location count, and each is
    ''' weighted by its assets' yield points. Rain is summed over hexes rather than maxed. Sea and
    ''' river figures are scaled by the highest per-hex water modifier, and three of the six kinds
    ''' use a square root instead of a fourth root.
    ''' </summary>
    Function Helper_GetZoneFreeWaterProduction_v2(ByRef hed As HelperEconomyData, datalib As String, zoneId As Integer) As Integer
        'NOTE
        'THIS FUNCTION IS INDIRECTLY CALLED FROM LOCATION APPLY PRODUCTION
        'AND SHOULD NOT ADD TO LOCATION LOG!

        Dim maxFoodProduction As Integer = 0


        'river count and bonus
        Dim seaProd As Integer = 0
        Dim seaActiv As Boolean
        Dim seaCount As Integer = 0
        Dim seaZoneProd As Integer = 0
        Dim seaZoneActiv As Boolean
        Dim seaZoneCount As Integer = 0
        ' Highest weighted sea and river modifier seen on any hex. They scale the final figures as
        ' percentages, so 0 zeroes those sources.
        Dim seaModyAggr As Integer
        ' seaBase is a running mean of the weighted sea modifiers, updated once per sea edge.
        Dim seaBase As Integer

        Dim rvActivs As Integer
        Dim watershedActivs As Integer
        Dim rvActiv As Boolean
        Dim rvCount As Integer = 0
        Dim rvModyAggr As Integer
        Dim rvBase As Integer

        Dim rvType0Activ As Boolean
        Dim rvType1Activ As Boolean
        Dim rvType2Activ As Boolean
        Dim rvType3Activ As Boolean

        'childs - 1 moddy per river type
        Dim rvCount1 As Integer = 0
        Dim rvCount2 As Integer = 0
        Dim rvCount3 As Integer = 0
        Dim rvCount6 As Integer = 0
        Dim rvCount7 As Integer = 0
        Dim rvCount8 As Integer = 0
        Dim rvCount9 As Integer = 0

        Dim rvType0Prod As Integer = 0
        Dim rvType1Prod As Integer = 0
        Dim rvType2Prod As Integer = 0
        Dim rvType3Prod As Integer = 0

        Dim taxrate As Integer
        Dim x, y, h As Integer

        Dim hex As Coordinate
        Dim landsTy As Integer

        Dim tmpAct As Integer

        Dim loopnu As Integer

        Dim workCap As Integer
        Dim ss As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 123, 0, 0))
        Dim poplSlot As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 146, 0, 0))
        Dim regSlot As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 156, 0, 0))
        Dim zoneKeySlot As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))
        Dim instantZone As Integer = Val(game.Data.StringListObj(zoneKeySlot).GetData(0, 84, 2))
        Dim modCap As Integer

        Dim libvarRain As Integer


        ' Sum of the weighted rain over every counted hex, not the highest value.
        Dim hexbiggestIncome As Integer = 0

        'asset
        Dim ass As Integer
        Dim assLoc As Integer
        Dim perc As Integer
        Dim popPoints As Integer
        Dim workerPoints As Integer

        Dim modYield As Integer
        Dim modYieldMaxPoints As Integer

        libvarRain = game.Data.FindLibVar("Rain", datalib)


        'RIVER
        'NEW RIVER INCOME REPLACEMENT - RIVERS ON/NEAR HEX
        'river bonus must be complete before applied into the town's pool!

        watershedActivs = 0
        rvActivs = 0
        seaModyAggr = 0
        rvModyAggr = 0
        seaBase = 0
        rvBase = 0
        If instantZone < 1 Then
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    ' Location > -1 limits the scan to zone hexes that hold a location.
                    If hed.zones.Value(x, y) = zoneId _
                    AndAlso game.Data.MapObj(0).HexObj(x, y).Location > -1 Then
                        'pow based pop rdeducapitlity
                        loopnu = 0
                        ' Every asset row is checked. Rows whose columns 3 and 4 match this hex
                        ' add their yield points to loopnu.
                        For ass = 0 To game.Data.StringListObj(hed.slotAssets).Length
                            If CInt(Val(game.Data.StringListObj(hed.slotAssets).Data(ass, 3))) = x _
                            AndAlso CInt(Val(game.Data.StringListObj(hed.slotAssets).Data(ass, 4))) = y Then
                                tmpAct = Val(game.Data.StringListObj(hed.slotAssets).Data(ass, 1)) 'assType
                                perc = Val(game.Data.StringListObj(hed.slotAssets).Data(ass, 11)) 'load
                                assLoc = Val(game.Data.StringListObj(hed.slotAssets).Data(ass, 15)) 'usedCap
                                ' Worker and pop points come from the population list, looked up
                                ' by the asset type in column 1.
                                workerPoints = Val(game.Data.StringListObj(poplSlot).GetData2(1, tmpAct, 3, "workerPoints", 4))
                                popPoints = Val(game.Data.StringListObj(poplSlot).GetData2(1, tmpAct, 3, "popPoints", 4))

                                ' Pop points count one fifth. The yield is then scaled by load
                                ' percent, and by usedCap percent only when usedCap is strictly
                                ' between 0 and 100. Example: 20 worker + 50 pop = 30, load 80
                                ' gives 24, usedCap 50 gives 12.
                                modYield = workerPoints + CInt(popPoints / 5)
                                If modYield > 0 Then
                                    modYield = CInt(modYield * perc / 100)
                                    If assLoc > 0 And assLoc < 100 Then
                                        modYield = CInt(modYield * assLoc / 100)
                                    End If
                                    loopnu = loopnu + modYield
                                End If
                            End If
                        Next
                        ' The hex weighting is a percentage that reaches 100 once loopnu hits
                        ' modCap: 100 for a human regime, 33 for an AI one. Example: loopnu 12
                        ' gives 12 for a human regime and 36 for an AI one.
                        modYieldMaxPoints = 100
                        modCap = 100
                        If game.Data.RegimeObj(hed.reg).AI Then
                            modCap = 33
                        End If

                        If loopnu < modCap Then
                            modYieldMaxPoints = CInt(100 * (loopnu / modCap))
                        End If
                        ' A hex with weighting 0 contributes nothing: no rain, no sea edges and no
                        ' river edges are counted for it.
                        If modYieldMaxPoints > 0 Then
                            'raibase
                            tmpAct = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(libvarRain)
                            ' Rain is scaled first by the hex's rain-water modifier percent, then
                            ' by the weighting percent, and the result is added to the running
                            ' sum.
                            tmpAct = CInt(tmpAct * GetHexRainWaterMod(x, y).moddy / 100)
                            tmpAct = CInt(tmpAct * modYieldMaxPoints / 100)
                            hexbiggestIncome += tmpAct

                            'sea 
                            For h = 1 To 6
                                ' Sea and river edges are only examined on weighted hexes, using
                                ' the same six-direction checks as the older rules.
                                hex = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)
                                If hex.onmap = True Then
                                    landsTy = game.Data.MapObj(0).HexObj(hex.x, hex.y).LandscapeType
                                    If game.Data.LandscapeTypeObj(landsTy).IsSea = True Then
                                        ' The sea modifier is taken from the zone hex (x, y), not
                                        ' from the sea neighbour, so every sea edge of one hex
                                        ' yields the same value.
                                        tmpAct = GetHexSeaWaterMod(x, y).moddy
                                        tmpAct = CInt(tmpAct * modYieldMaxPoints / 100)
                                        ' Running mean: the old mean times the count so far, plus
                                        ' the new value, over count + 1. It is computed before the
                                        ' counters below rise. Example: a mean of 40 over one edge
                                        ' plus a new 70 gives 55.
                                        seaBase = CInt(((seaBase * (seaZoneCount + seaCount)) + tmpAct) / (seaZoneCount + seaCount + 1))
                                        If tmpAct > seaModyAggr Then seaModyAggr = tmpAct

                                        ' A sea neighbour that belongs to any zone counts as zone
                                        ' sea; otherwise it counts as open sea.
                                        If hed.zones.Value(hex.x, hex.y) > 0 Then
                                            seaZoneActiv = True
                                            seaZoneCount += 1
                                        Else
                                            seaActiv = True
                                            seaCount += 1
                                        End If

                                    End If
                                End If

                                'river counter
                                rvActiv = False
                                If game.Data.MapObj(0).HexObj(x, y).RiverType(h - 1) = 3 Then
                                    rvType3Activ = True
                                    rvCount3 += 1
                                    rvActiv = True
                                    rvActivs += 1
                                End If
                                If game.Data.MapObj(0).HexObj(x, y).RiverType(h - 1) = 2 Then
                                    rvType2Activ = True
                                    rvCount2 += 1
                                    rvActiv = True
                                    rvActivs += 1
                                End If
                                If game.Data.MapObj(0).HexObj(x, y).RiverType(h - 1) = 1 Then
                                    rvType1Activ = True
                                    rvCount1 += 1
                                    rvActiv = True
                                    rvActivs += 1
                                End If
                                If game.Data.MapObj(0).HexObj(x, y).RiverType(h - 1) = 0 Then
                                    rvType0Activ = True
                                    rvCount += 1
                                    rvActiv = True
                                    rvActivs += 1
                                End If
                                'watershed
                                If game.Data.MapObj(0).HexObj(x, y).RiverType(h - 1) = 9 Then 'village
                                    rvType3Activ = True
                                    rvCount9 += 1
                                    rvActiv = True
                                    watershedActivs += 1
                                End If
                                If game.Data.MapObj(0).HexObj(x, y).RiverType(h - 1) = 8 Then 'city
                                    rvType2Activ = True
                                    rvCount8 += 1
                                    rvActiv = True
                                    watershedActivs += 1
                                End If
                                If game.Data.MapObj(0).HexObj(x, y).RiverType(h - 1) = 7 Then 'metropole
                                    rvType1Activ = True
                                    rvCount7 += 1
                                    rvActiv = True
                                    watershedActivs += 1
                                End If
                                If game.Data.MapObj(0).HexObj(x, y).RiverType(h - 1) = 6 Then 'capital
                                    rvType0Activ = True
                                    rvCount6 += 1
                                    rvActiv = True
                                    watershedActivs += 1
                                End If
                                ' For any river or watershed edge, this hex's river-water modifier
                                ' is weighted and compared with the highest seen so far, which is
                                ' kept in rvModyAggr.
                                If rvActiv = True Then
                                    tmpAct = GetHexRiverWaterMod(x, y).moddy
                                    tmpAct = CInt(tmpAct * modYieldMaxPoints / 100)
                                    rvBase = CInt(((seaBase * (watershedActivs + rvActivs)) + tmpAct) / (watershedActivs + rvActivs + 1))
                                    If tmpAct > rvModyAggr Then rvModyAggr = tmpAct
                                End If

                            Next
                        End If
                    End If
                Next
            Next
        End If
        taxrate = Val(game.Data.StringListObj(regSlot).GetData(0, 12, 2))
        workCap = Val(game.Data.StringListObj(ss).GetData(0, zoneId, 13))
        If instantZone < 1 Then

            'mods
            'sea
            If seaActiv = True Then
                ' Open sea keeps the fourth root, times 2500, then is scaled by the highest sea
                ' modifier. Example: 16 edges give 5000, and a modifier of 80 gives 4000.
                seaProd = 2500 * Math.Sqrt(Math.Sqrt(Math.Max(1, seaCount)))
                seaProd = CInt(seaProd * seaModyAggr / 100)
            End If
            'river
            If rvType0Activ = True Then
                ' The river kinds use a square root with weights 1500, 750, 500 and 250, the same
                ' half split as the older rules, then the highest river modifier. Example: 4 type
                ' 0 edges and no watershed give 3000, and a modifier of 50 gives 1500.
                rvType0Prod = 1500 * Math.Sqrt(Math.Max(1, rvCount + rvCount6 / 2))
                rvType0Prod = CInt(rvType0Prod * 0.5) + CInt((rvType0Prod * 0.5) * rvActivs / (rvActivs + watershedActivs))
                rvType0Prod = CInt(rvType0Prod * rvModyAggr / 100)
            End If
            If seaZoneActiv = True Then
                ' Zone sea uses a square root here, unlike open sea. Example: 16 zone-sea edges
                ' give 10000 before the modifier.
                seaZoneProd = 2500 * Math.Sqrt(Math.Max(1, seaZoneCount))
                seaZoneProd = CInt(seaZoneProd * seaModyAggr / 100)
            End If
            If rvType1Activ = True Then
                rvType1Prod = 750 * Math.Sqrt(Math.Max(1, rvCount1 + rvCount7 / 2))
                rvType1Prod = CInt(rvType1Prod * 0.5) + CInt((rvType1Prod * 0.5) * rvActivs / (rvActivs + watershedActivs))
                rvType1Prod = CInt(rvType1Prod * rvModyAggr / 100)
            End If
            If rvType2Activ = True Then
                rvType2Prod = 500 * Math.Sqrt(Math.Max(1, rvCount2 + rvCount8 / 2))
                rvType2Prod = CInt(rvType2Prod * 0.5) + CInt((rvType2Prod * 0.5) * rvActivs / (rvActivs + watershedActivs))
                rvType2Prod = CInt(rvType2Prod * rvModyAggr / 100)
            End If
            If rvType3Activ = True Then
                rvType3Prod = 250 * Math.Sqrt(Math.Max(1, rvCount3 + rvCount9 / 2))
                rvType3Prod = CInt(rvType3Prod * 0.5) + CInt((rvType3Prod * 0.5) * rvActivs / (rvActivs + watershedActivs))
                rvType3Prod = CInt(rvType3Prod * rvModyAggr / 100)
            End If
        End If

        ' As in the older rules, the result is the largest single source, not a sum.
        maxFoodProduction = 0
        If seaProd > maxFoodProduction Then
            maxFoodProduction = seaProd
        End If
        If rvType0Prod > maxFoodProduction Then
            maxFoodProduction = rvType0Prod
        End If
        If seaZoneProd > maxFoodProduction Then
            maxFoodProduction = seaZoneProd
        End If
        If rvType1Prod > maxFoodProduction Then
            maxFoodProduction = rvType1Prod
        End If
        If rvType2Prod > maxFoodProduction Then
            maxFoodProduction = rvType2Prod
        End If
        If rvType3Prod > maxFoodProduction Then
            maxFoodProduction = rvType3Prod
        End If

        'base already modified hex rain bonus
        If 1 * hexbiggestIncome > maxFoodProduction Then
            ' The summed, weighted rain replaces the result when larger, with no multiplier.
            maxFoodProduction = 1 * hexbiggestIncome
        End If

        ' Caps the result at 100 per pop and worker, as in the older rules.
        modCap = (hed.pop + hed.worker) * 100
        If maxFoodProduction > modCap Then maxFoodProduction = modCap


        Return maxFoodProduction
    End Function

    ''' <summary>
    ''' Any free value other than 0 still adds the water and raises every cap, but skips all
    ''' location logging, the public stock deposit and the private water share.
    ''' </summary>
    Public Sub ZoneEconomy_FreeProduction(ByRef hed As HelperEconomyData, datalib As String, free As Integer)
        Dim x As Integer
        Dim tmp As Integer
        Dim col As Integer
        Dim shareWater As Integer
        Dim stockCap As Integer

        ' x keeps the produced water, because tmp is reused below for each cap increase.
        tmp = Helper_GetZoneFreeWaterProduction(hed, datalib, hed.zoneId)
        x = tmp

        hed.water += tmp
        ' Logging needs free = 0 and a valid hed.locNr; the same amount is logged under three log
        ' codes.
        If free = 0 And hed.locNr > -1 Then
            game.Data.LocObj(hed.locNr).AddLog(104, 5, 0, tmp)
            game.Data.LocObj(hed.locNr).AddLog(204, 5, 0, tmp)
            game.Data.LocObj(hed.locNr).AddLog(405, 5, 0, tmp)
        End If

        'increase maxWater
        tmp = 250 + (hed.worker + hed.pop) * 3 + x
        ' The water cap grows by 250, plus 3 per worker and pop, plus the water just produced.
        ' Example: 30 people and 3000 water give 3340.
        hed.maxWater += tmp
        If free = 0 And hed.locNr > -1 Then
            game.Data.LocObj(hed.locNr).AddLog(104, 20, 0, tmp)
            game.Data.LocObj(hed.locNr).AddLog(204, 20, 0, tmp)
        End If

        ''''WATER ALLOCATION FOR TRADE
        If free = 0 And x > 0 Then
            'NEW 4 PT PUBLIC STORAGE
            shareWater = CInt(x / 2)
            ' Half of the produced water goes to the public stock of the city linked to this zone,
            ' if one exists. The string lists resolved here hold city funds, the zone-to-city map,
            ' per-city item stocks and the trade log.
            Dim tmppdData As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 252, 0, 0))
            Dim tmppzrData As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 253, 0, 0))
            Dim tmppData As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 254, 0, 0))
            Dim tmpaData As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 400, 0, 0))
            Dim ctyAct As Integer

            ' A city id of 0 or less means the zone has no linked city, so the public deposit and
            ' its log row are skipped.
            ctyAct = Val(game.Data.StringListObj(tmppzrData).GetData(0, hed.zoneId, 1))
            If ctyAct > 0 Then
                ' Reads the city's stock in row key 5 (column 2) and its stock cap (column 6).
                tmp = Val(game.Data.StringListObj(tmppData).GetData2(0, ctyAct, 1, 5, 2))
                tmp += shareWater
                stockCap = Val(game.Data.StringListObj(tmppData).GetData2(0, ctyAct, 1, 5, 6))
                ' The new total is written only while it stays under 4 times the stock cap.
                ' Otherwise the whole half share is dropped rather than filled up to the limit.
                If tmp < stockCap * 4 Then
                    game.Data.StringListObj(tmppData).SetData2(0, ctyAct, 1, 5, 2, tmp, False)
                    'log
                    If tmpaData > 0 Then
                        ' Appends a trade log row with code 41 that records city, round, turn,
                        ' zone, regime and the amount deposited.
                        game.Data.StringListObj(tmpaData).AddRowWithData(ctyAct.ToString, game.Data.Round.ToString, game.Data.Turn.ToString,
                                        "41", "",
                                        5.ToString, shareWater.ToString, 0.ToString, hed.zoneId.ToString, hed.regid.ToString, "-1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    End If
                End If
            End If
            ' A quarter of the water goes to private water whether or not the public deposit
            ' happened. Example: 3000 water gives 1500 public and 750 private.
            shareWater = CInt(x / 4)
            hed.privateWater += shareWater
        End If

        ' From Designer 186 the ammo cap grows ten times faster. Example: 30 people add 3400
        ' instead of 340.
        If CInt(Val(game.Data.Designer)) >= 186 Then
            tmp = 2500 + (hed.worker + hed.pop) * 3 * 10
        Else
            tmp = 250 + (hed.worker + hed.pop) * 3
        End If
        hed.maxAmmo += tmp
        If free = 0 And hed.locNr > -1 Then
            game.Data.LocObj(hed.locNr).AddLog(104, 17, 0, tmp)
            game.Data.LocObj(hed.locNr).AddLog(204, 17, 0, tmp)
        End If

        tmp = 250 + (hed.worker + hed.pop) * 3
        hed.maxFuel += tmp
        If free = 0 And hed.locNr > -1 Then
            game.Data.LocObj(hed.locNr).AddLog(104, 18, 0, tmp)
            game.Data.LocObj(hed.locNr).AddLog(204, 18, 0, tmp)
        End If

        ' The energy cap grows by 50 plus half the people, rounded by CInt. Example: 31 people add
        ' 50 + 16 = 66.
        tmp = 50 + CInt((hed.worker + hed.pop) * 0.5)
        hed.maxEnergy += tmp
        If free = 0 And hed.locNr > -1 Then
            game.Data.LocObj(hed.locNr).AddLog(104, 16, 0, tmp)
            game.Data.LocObj(hed.locNr).AddLog(204, 16, 0, tmp)
        End If

        tmp = 250 + (hed.worker + hed.pop) * 3
        hed.maxFood += tmp
        If free = 0 And hed.locNr > -1 Then
            game.Data.LocObj(hed.locNr).AddLog(104, 19, 0, tmp)
            game.Data.LocObj(hed.locNr).AddLog(204, 19, 0, tmp)
        End If

        ' The IP cap only rises for zone ids above 0.
        If hed.zoneId > 0 Then
            col = Val(game.Data.StringListObj(hed.slotZoneKeys).GetData2(0, hed.zoneId, 1, "city", 2))
            tmp = 250 + (hed.worker + hed.pop) * 3
            hed.maxIP += tmp

            If free = 0 And hed.locNr > -1 Then
                game.Data.LocObj(hed.locNr).AddLog(104, 22, 0, tmp)
                game.Data.LocObj(hed.locNr).AddLog(204, 22, 0, tmp)
            End If

        End If

    End Sub

    'helper function for apply production to sell stockpiles > max storage
    Public Sub Helper_SaleOfItemByRegime(regimeId As Integer, zoneId As Integer, saleItemTypeId As Integer, saleQty As Integer, shqUnr As Integer, locNr As Integer)
        'NOTE
        'this function is called for each unit type
        Dim maxStorage As Integer
        ' Called once per item type. It sells up to saleQty of one item to the zone's city and
        ' moves it into that city's stock.
        Dim troopSlot As Integer

        Dim ex As Integer

        Dim tmpSaleQty, tmppdData, tmppzrData, tmppData, tmpaData, itmStksEL, regSl, saleMod, stkAct As Integer

        Dim salePrice As Integer

        Dim ctyAct As Integer


        Dim currItm As Integer = 0

        Dim tmp1 As Integer

        Dim storgAct As Integer

        'init the infrastructure
        Dim systxtFl As String = "SE_Trade"
        ' Resolves the trade lists (city funds, zone-to-city map, per-city item rows), the regime
        ' credits list, the trade log and the item name list.
        tmppdData = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(systxtFl, 252, 0, 0))
        tmppzrData = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(systxtFl, 253, 0, 0))
        tmppData = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(systxtFl, 254, 0, 0))
        regSl = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 210, 0, 0))
        tmpaData = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 400, 0, 0))
        troopSlot = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))
        itmStksEL = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 149, 0, 0))


        ' The zone's linked city. Nothing happens unless both saleQty and the city id are above 0.
        ctyAct = Val(game.Data.StringListObj(tmppzrData).GetData(0, zoneId, 1))
        tmpSaleQty = saleQty

        currItm = saleItemTypeId


        'collect log datas
        If tmpSaleQty > 0 And ctyAct > 0 Then
            ' The item name is only used in the zone log text below.
            Dim itmName As String = game.Data.StringListObj(itmStksEL).GetData(0, currItm, 1)

            ' The city's current stock of the item is column 3 of its item row.
            stkAct = Val(game.Data.StringListObj(tmppData).GetData2(0, ctyAct, 1, currItm, 3))

            ' The price rate is 75% of column 7. Example: a rate of 40 becomes 30.
            saleMod = CInt(Val(game.Data.StringListObj(tmppData).GetData2(0, ctyAct, 1, currItm, 7)) * 0.75)

            ' Storage room left for the item is maxStorage minus stkAct.
            maxStorage = Val(game.Data.StringListObj(tmppData).GetData2(0, ctyAct, 1, currItm, 5))

            ' City funds are the money that pays for the purchase; they are reduced by the price
            ' below.
            storgAct = Val(game.Data.StringListObj(tmppdData).GetData(0, ctyAct, 1))

            ex = 0
            ' A rate below 10 means no sale. Otherwise ex starts as the quantity the funds could
            ' buy at rate per 100 units.
            If saleMod >= 10 Then
                ex = CInt(Math.Floor(storgAct / (saleMod / 100)))
                ' Only a share of that quantity is bought, by rate band: under 15 gives 5%, under
                ' 25 gives 10%, under 40 gives 20%, under 90 gives 30%, and above that 40%.
                ' Example: funds 1000 and rate 20 give 5000 affordable, of which 500 is bought.
                If saleMod < 15 Then
                    ex = CInt(ex * 0.05)
                ElseIf saleMod < 25 Then
                    ex = CInt(ex * 0.1)
                ElseIf saleMod < 40 Then
                    ex = CInt(ex * 0.2)
                ElseIf saleMod < 90 Then
                    ex = CInt(ex * 0.3)
                Else
                    ex = CInt(ex * 0.4)
                End If

                If ex > tmpSaleQty Then ex = tmpSaleQty 'cap the good amount
                ' When the stock already meets or exceeds maxStorage, ex drops to 0 or below and
                ' nothing is sold.
                If ex > maxStorage - stkAct Then ex = maxStorage - stkAct 'cap the sold amount

                If ex > 0 Then
                    ' The price is rounded up. Example: 7 units at rate 15 cost 1.05, which
                    ' becomes 2.
                    salePrice = CInt(Math.Ceiling(ex * saleMod / 100))
                    ' A valid unit index takes priority for logging. Only without one is the sale
                    ' logged to the location and the zone log.
                    If shqUnr > -1 Then
                        game.Data.UnitObj(shqUnr).AddLog(304, currItm, 0, ex)
                        game.Data.UnitObj(shqUnr).AddLog(305, currItm, 0, salePrice)
                    ElseIf locNr > -1 Then
                        Me.Helper_ZoneLog(zoneId, "Sold " & ex.ToString & " " & itmName & " public stocks (over maximum storage) to Traders for " & salePrice.ToString & " credits.", LogType.PublicEconomy, -1, 0)
                        game.Data.LocObj(locNr).AddLog(304, currItm, 0, ex)
                        game.Data.LocObj(locNr).AddLog(305, currItm, 0, salePrice)
                    End If

                    ' The city gains the units and pays for them; funds are clamped at 0 rather
                    ' than going negative.
                    stkAct += ex
                    game.Data.StringListObj(tmppData).SetData2(0, ctyAct, 1, currItm, 3, stkAct, False)


                    storgAct -= salePrice
                    If storgAct < 0 Then storgAct = 0
                    game.Data.StringListObj(tmppdData).SetData(0, ctyAct, 1, storgAct, False)

                    'log
                    If tmpaData > 0 Then
                        ' Appends a trade log row with code 23 that records city, round, turn,
                        ' item, quantity, price, zone and regime.
                        game.Data.StringListObj(tmpaData).AddRowWithData(ctyAct.ToString, game.Data.Round.ToString, game.Data.Turn.ToString,
                                    "23", "",
                                    currItm.ToString, ex.ToString, salePrice.ToString, zoneId.ToString, regimeId.ToString, "-1", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    End If

                    'reconcile credits
                    tmp1 = Val(game.Data.StringListObj(regSl).GetData2(0, regimeId, 1, "credits", 2))
                    ' The regime's credits in the regime list increase by the sale price.
                    If salePrice > 0 Then
                        tmp1 += salePrice
                        game.Data.StringListObj(regSl).SetData2(0, regimeId, 1, "credits", 2, tmp1, True)
                    End If
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Removes about vally * moddy from vally, rounding the removed part randomly. The floor is
    ''' used first, and then 1 more is removed with probability moddy minus the ratio actually
    ''' removed. The result never goes below 0.
    ''' </summary>
    Public Function Helper_DiminishValueByModifier(vally As Integer, moddy As Single) As Integer
        Dim x As Integer
        Dim y As Single
        ' Example: vally 10 and moddy 0.25 give x = 2 and y = 0.2.
        x = Math.Floor(vally * moddy)
        y = x / vally
        If y < moddy Then
            ' In that example, 1 more is removed with probability 0.05, so the result is 8 or,
            ' rarely, 7.
            If Rnd() < moddy - y Then
                x += 1
            End If
        End If
        vally -= x
        If 0 > vally Then vally = 0

        Return vally
    End Function
End Class
