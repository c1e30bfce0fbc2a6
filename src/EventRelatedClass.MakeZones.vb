' Divides map 0 into numbered land and sea zones. It writes each zone number to hex area code 2
' and to two string lists: one row per zone with its kind, coastal flag and hex count, and one row
' per pair of bordering zones with their count of touching hex sides. ExecMakeZones reads its
' settings from string lists and library variables, grows land zones from random seed hexes on
' AIMatrix layers (coastal band first, then interior), trims and merges them, and then does the
' same for sea zones. The whole build runs twice: the first pass may retype land hexes and copy
' area codes, and only the second pass writes the zone results. Map 0, its hexes and the AI
' object's map are shared state that is changed in place.
Partial Public Class EventRelatedClass

    Sub ExecMakeZones(ByVal dat1 As Integer, ByVal dat2 As Integer, _
                            ByVal randomLib As String, ByVal dataLib As String, ByVal datastring As String)
        ' dat1 and dat2 are string list IDs turned into indexes into game.Data.StringListObj, and
        ' a negative index means not found. Each of these three checks stops the method with a
        ' message before any hex is touched. The dat1 list later supplies zone size settings
        ' through CheckStringlistQuick, and the dat2 list supplies the zone distance table.
        Dim sldID As Integer = game.HandyFunctionsObj.GetStringListByID(dat1)
        If sldID < 0 Then
            MsgBox("Error")
            Exit Sub
        End If
        Dim slcID As Integer = game.HandyFunctionsObj.GetStringListByID(dat2)
        If slcID < 0 Then
            MsgBox("Error")
            Exit Sub
        End If
        ' slID1 is emptied and refilled with one row per zone in the second pass. slID4 is
        ' refilled with bordering pairs, slID2 holds the fill landscape, zone size limits and
        ' flags, slID5 the player count and slID10 players per continent.
        Dim slID1 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 123, 0, 0))
        If slID1 < 0 Then
            MsgBox("Error")
            Exit Sub
        End If
        Dim slID5 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(randomLib, 84, 0, 0))
        Dim slID10 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 156, 0, 0))
        Dim slID11 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(randomLib, 91, 0, 0))
        Dim slID2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(randomLib, 86, 0, 0))
        Dim slID4 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 157, 0, 0))
        Dim x, y, xf, yf, cnt, cnt2, idx, idx2, zoneNr As Integer
        Dim val1, val2, val3, score As Integer
        Dim w, d As Integer
        Dim DoItNow As Boolean
        Dim screendelay As Integer
        Dim RainMap As Integer
        Dim TempMap As Integer
        Dim RainMapW As Integer
        Dim TempMapW As Integer
        Dim RainMapS As Integer
        Dim TempMapS As Integer
        Dim Rainmap2 As AIMatrix
        Dim Tempmap2 As AIMatrix
        Dim Rainmap3 As AIMatrix
        Dim Tempmap3 As AIMatrix
        Dim Rainmap4 As AIMatrix
        Dim Tempmap4 As AIMatrix
        Dim areaMap, distanceMap, zoneMap, maskMap, coreMask, workMap, islandMap, iceMap, poleMap As AIMatrix
        Dim seaZoneMap, polarMask, seaIdMatrix As AIMatrix
        Dim maxzonesize As Integer
        Dim mergezonesize As Integer
        Dim filllandscape As Integer

        Dim navyZone As Integer = 0
        ' navyZone selects the sea-zone variant. It raises the minimum sea zone size, tags sea
        ' zones with pole regions, scales lowerid with map height and keeps sea zone numbers on
        ' water hexes at the end. With it off, land hexes along coasts may be converted to the
        ' fill landscape instead.
        If Helper_NavyEnabled() = True Then
            navyZone = 1
        End If
        filllandscape = CInt(Val(game.Data.StringListObj(slID2).GetData(0, 47, 2)))
        maxzonesize = CInt(Val(game.Data.StringListObj(slID2).GetData(0, 87, 2)))
        mergezonesize = CInt(Val(game.Data.StringListObj(slID2).GetData(0, 86, 2)))
        If navyZone > 0 Then
            ' Integer "/" gives a Double that is rounded when stored back. Example: 600 becomes
            ' 37.5 and is stored as 38 (half rounds to even), then raised to 40 on a map wider
            ' than 140 or to 60 on one wider than 180.
            maxzonesize = maxzonesize / 16
            If maxzonesize < 25 Then maxzonesize = 25
            If game.Data.MapObj(0).MapWidth > 140 Then
                If maxzonesize < 40 Then maxzonesize = 40
            End If
            If game.Data.MapObj(0).MapWidth > 180 Then
                If maxzonesize < 60 Then maxzonesize = 60
            End If
        End If
        w = game.Data.MapObj(0).MapWidth : d = game.Data.MapObj(0).MapHeight
        ' The AI object is pointed at map 0 and its neighbour table is set before any AIMatrix is
        ' created from it, so every matrix below belongs to this map.
        game.DC2AIObj.map = game.Data.MapObj(0)
        game.DC2AIObj.SetTempHexNeighbours()
        Rainmap2 = New AIMatrix(game.DC2AIObj)
        Tempmap2 = New AIMatrix(game.DC2AIObj)
        Rainmap4 = New AIMatrix(game.DC2AIObj)
        Tempmap4 = New AIMatrix(game.DC2AIObj)
        Rainmap3 = New AIMatrix(game.DC2AIObj)
        Tempmap3 = New AIMatrix(game.DC2AIObj)
        ' Each FindLibVar result is an index of a per-hex library variable in randomLib, read from
        ' every hex in the next loop.
        RainMap = game.Data.FindLibVar("RainMap", randomLib)
        TempMap = game.Data.FindLibVar("TemperatureMap", randomLib)
        RainMapW = game.Data.FindLibVar("RainMapWinter", randomLib)
        TempMapW = game.Data.FindLibVar("TemperatureMapWinter", randomLib)
        RainMapS = game.Data.FindLibVar("RainMapSummer", randomLib)
        TempMapS = game.Data.FindLibVar("TemperatureMapSummer", randomLib)
        Dim numberOfPlayers, playersPerContinent, maxzones, movementdebuff As Integer
        ' The player count is looked up by the row key NUMBEROFPLAYERS. The other settings come
        ' from fixed row and column positions, and each text value goes through Val, so a missing
        ' or non-numeric entry becomes 0.
        numberOfPlayers = CInt(Val(game.Data.StringListObj(slID5).GetData(0, "NUMBEROFPLAYERS", 1)))
        playersPerContinent = CInt(Val(game.Data.StringListObj(slID10).GetData(0, 40, 2)))
        maxzones = CInt(Val(game.Data.StringListObj(slID2).GetData(0, 103, 2)))
        movementdebuff = CInt(Val(game.Data.StringListObj(slID2).GetData(0, 110, 2)))

        Dim oldlandscapes(,) As Integer
        ' Bounds are inclusive, so the array holds one cell for every hex from 0 to w and 0 to d.
        ' It keeps each hex's landscape before retyping for the final pass at the end.
        ReDim oldlandscapes(w, d)
        For x = 0 To w
            For y = 0 To d
                Rainmap2.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(RainMap)
                Rainmap3.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(RainMapW)
                Rainmap4.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(RainMapS)
                Tempmap2.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(TempMap)
                Tempmap3.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(TempMapW)
                Tempmap4.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(TempMapS)
                oldlandscapes(x, y) = game.Data.MapObj(0).HexObj(x, y).LandscapeType
                ' Hexes of types 49, 50 and 35 are retyped to 1 for the whole run. At the end, sea
                ' hexes whose saved type was 49 or 50 are set back to 50.
                If game.Data.MapObj(0).HexObj(x, y).LandscapeType = 49 Then
                    game.Data.MapObj(0).HexObj(x, y).LandscapeType = 1
                ElseIf game.Data.MapObj(0).HexObj(x, y).LandscapeType = 50 Then
                    game.Data.MapObj(0).HexObj(x, y).LandscapeType = 1
                ElseIf game.Data.MapObj(0).HexObj(x, y).LandscapeType = 35 Then
                    game.Data.MapObj(0).HexObj(x, y).LandscapeType = 1
                End If
            Next
        Next
        ' maxhexchangepepstep is the size under which a land zone is absorbed into its neighbour.
        ' sldRegDistMatrixX is the depth of the coastal band in distanceMap rings.
        Dim maxhexchangepepstep As Integer = 15
        Dim sldRegDistMatrixX As Integer = 2
        Dim maxHexDistanceZone As AIMatrix
        Dim highestcol, highestrow As Integer

        ' Builds a symmetric 40 by 40 table from the dat2 list. Row 0 holds column keys and column
        ' 0 holds row keys. Example: a column key of "2", a row key of "4" and a cell of "7" set
        ' both Value(2,4) and Value(4,2) to 7. The table is passed with areaMap to every
        ' movement-cost zone expansion below.
        maxHexDistanceZone = New AIMatrix(game.DC2AIObj, 40, 40, 0, 0)
        For x = 1 To game.Data.StringListObj(slcID).Width
            For y = 1 To game.Data.StringListObj(slcID).Length
                val1 = CInt(Val(game.Data.StringListObj(slcID).Data(0, x)))
                If val1 > highestcol Then highestcol = val1
                val2 = CInt(Val(game.Data.StringListObj(slcID).Data(y, 0)))
                If val2 > highestrow Then highestrow = val2
                If val1 > 0 And val2 > 0 Then
                    val3 = CInt(Val(game.Data.StringListObj(slcID).Data(y, x)))
                    If val3 > 0 Then
                        maxHexDistanceZone.Value(val1, val2) = val3
                        maxHexDistanceZone.Value(val2, val1) = val3
                    End If
                End If
            Next
        Next
        ' Pairs inside the highest keys seen that got no positive cell are set to 1, and cells
        ' beyond those keys stay 0. Keys of 40 or more would fall outside the 40 by 40 matrix.
        For x = 0 To highestcol
            For y = 0 To highestrow
                If maxHexDistanceZone.Value(x, y) = 0 Then
                    maxHexDistanceZone.Value(x, y) = 1
                End If
            Next
        Next
        Dim zonesizeDefault, addzonesizeMin, addzonesizeMax As Integer
        ' Zone size settings come from the dat1 list. The default given for keys 60 and 61 is the
        ' key 79 value, which itself defaults to 2. addzonesizeMin is the target size for land
        ' zones; addzonesizeMax caps sea zone growth and sets the sea merge limits.
        zonesizeDefault = CInt(Val(CheckStringlistQuick(dat1, "79", 2, 0))) 'current landscape
        addzonesizeMin = CInt(Val(CheckStringlistQuick(dat1, "60", zonesizeDefault, 0)))
        addzonesizeMax = CInt(Val(CheckStringlistQuick(dat1, "61", zonesizeDefault, 0)))
        Dim medSize As Integer = CInt(Val(CheckStringlistQuick(dat1, "5", 2, 0)))
        ' The size setting scales the land zone target by 1.5 or 2, with implicit rounding.
        ' Example: 75 times 1.5 is 112.5, which is stored as 112 because half rounds to even.
        If medSize = 2 Then
            addzonesizeMin = addzonesizeMin * 1.5
        ElseIf medSize = 3 Then
            addzonesizeMin = addzonesizeMin * 2
        End If

        ' The target is halved for maxzones 1 and cut to a third for movementdebuff 1. Example: 68
        ' becomes 34, and with both flags set it becomes 11.
        If maxzones = 1 Then addzonesizeMin = addzonesizeMin / 2
        If movementdebuff = 1 Then addzonesizeMin = addzonesizeMin / 3

        Dim templist As SimpleList
        Dim zonesSizeList() As Integer
        Dim continentlist() As SimpleList
        Dim continenttype() As Boolean
        Dim countWaterHexes, expandval1 As Integer
        templist = New SimpleList()
        ReDim zonesSizeList(0)
        ReDim continentlist(0)
        ReDim continenttype(0)
        expandval1 = 0
        ' Counts every non-sea hex to size zones from the land available.
        For x = 0 To w
            For y = 0 To d
                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x, y).LandscapeType).IsSea = False Then expandval1 += 1
            Next
        Next
        Dim seazonesize As Integer
        ' Example: 3000 land hexes, 5 players and 2 players per continent give 3000/16 = 187.5,
        ' stored as 188. If 188 is below the configured target, it becomes the target.
        seazonesize = expandval1 / ((numberOfPlayers + 3) * playersPerContinent)
        If seazonesize < addzonesizeMin Then
            addzonesizeMin = seazonesize
            ' The merge step is lowered only when half the size, rounded up, is below 15. Example:
            ' a size of 20 gives a step of 10, but 20 is under 40, so the target is lifted to 40
            ' and the step set to 20.
            If maxhexchangepepstep > CInt(Math.Ceiling(seazonesize / 2)) Then maxhexchangepepstep = CInt(Math.Ceiling(seazonesize / 2))
            If addzonesizeMin < 40 Then
                addzonesizeMin = 40
                maxhexchangepepstep = 20
            End If
        End If

        Dim aicontinentcount As Integer
        Dim controlloop As Integer
        Dim startx As Integer
        Dim starty As Integer = 0
        Dim cohex1, cohex2 As Coordinate
        Dim startxy As Coordinate
        Dim startxy2 As Coordinate
        Dim counter, counter2, counter3 As Integer
        Dim mincontinents, maxsizecontinent2 As Integer
        Dim sortlist As SimpleList
        Dim countpoles As Integer
        Dim continenttype3() As Boolean
        Dim lowerid, upperid, upperid2 As Integer
        Dim neighbourlist As SimpleList
        Dim polelist As SimpleList
        Dim nonzonelist As SimpleList
        Dim minsize As Single
        Dim highestzone, nonzones As Integer

        ' Two full passes. In pass 1 (without navy), land hexes are retyped to the fill landscape
        ' and take the sea's area code, and these changes to map 0 carry into pass 2. Only pass 2
        ' numbers the zones into area code 2 and writes the string lists.
        For addzonesize As Integer = 1 To 2
            ' Every matrix is rebuilt from map 0 on each round. The regdist 1 round can retype and
            ' recode coastal hexes, and the regdist 2 round starts from that changed map and keeps
            ' no zones from round 1.
            For regdist As Integer = 1 To 2
                areaMap = New AIMatrix(game.DC2AIObj)
                distanceMap = New AIMatrix(game.DC2AIObj)
                zoneMap = New AIMatrix(game.DC2AIObj)
                maskMap = New AIMatrix(game.DC2AIObj)
                coreMask = New AIMatrix(game.DC2AIObj)
                workMap = New AIMatrix(game.DC2AIObj)
                islandMap = New AIMatrix(game.DC2AIObj)
                iceMap = New AIMatrix(game.DC2AIObj)
                poleMap = New AIMatrix(game.DC2AIObj)

                screendelay = 0
                countWaterHexes = 0
                templist = New SimpleList()
                DoItNow = False

                ' Water seeds distanceMap with 1 and land with 0. areaMap takes area code 1 of
                ' each hex, which the movement-cost expansions read together with
                ' maxHexDistanceZone.
                For x = 0 To w
                    For y = 0 To d
                        areaMap.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).AreaCode(1)
                        If game.HandyFunctionsObj.IsHexHarbourOrSea(x, y, 0) = True Then
                            distanceMap.Value(x, y) = 1
                            countWaterHexes += 1
                        Else
                            distanceMap.Value(x, y) = 0
                        End If
                    Next
                Next
                ' With fewer than 10 water hexes, the second round seeds every hex with
                ' sldRegDistMatrixX + 2 (4) instead, so no hex is seeded as water.
                If countWaterHexes < 10 Then
                    For x = 0 To w
                        For y = 0 To d
                            If regdist <> 1 Then distanceMap.Value(x, y) = sldRegDistMatrixX + 2
                        Next
                    Next
                End If

                ' After the expansion and the subtraction of 1, the code below reads 0 as water.
                ' It reads 1 as the first land ring, 1 up to sldRegDistMatrixX as the coastal band
                ' and anything higher as interior.
                distanceMap.ExpandValueWithoutConditionsHighest(999, 100, 1)
                distanceMap.SetAllValuesSubtractWith(1)

                templist = New SimpleList()
                DoItNow = True
                aicontinentcount = 0
                ReDim continentlist(0)
                ReDim zonesSizeList(0)
                screendelay = 0
                controlloop = 1
                ' controlloop 1 seeds coastal continents (continenttype True) on the first land
                ' ring. controlloop 2 seeds interior ones (False) on hexes beyond the band.
                Do Until controlloop > 2
                    ' Without water, the coastal phase is skipped, and the interior phase takes
                    ' every hex.
                    If countWaterHexes = 0 Then controlloop = 2
                    If controlloop = 1 Then
                        ' In the coastal phase, maskMap is the whole band and coreMask only its
                        ' first ring, where coastal zones grow.
                        For x = 0 To w
                            For y = 0 To d
                                maskMap.Value(x, y) = 0
                                coreMask.Value(x, y) = 0
                                If distanceMap.Value(x, y) >= 1 And distanceMap.Value(x, y) <= sldRegDistMatrixX Then
                                    maskMap.Value(x, y) = 1
                                    If distanceMap.Value(x, y) = 1 Then coreMask.Value(x, y) = 1
                                End If
                            Next
                        Next
                    ElseIf controlloop = 2 Then
                        For x = 0 To w
                            For y = 0 To d
                                coreMask.Value(x, y) = 0
                                maskMap.Value(x, y) = 0
                                If distanceMap.Value(x, y) > 0 Or countWaterHexes = 0 Then maskMap.Value(x, y) = 1
                            Next
                        Next
                    End If
                    DoItNow = True
                    ' Each round lists the candidate hexes that are still unzoned, zones one at
                    ' random and grows it. The seed hex is always set directly, so the list
                    ' shrinks every round, and the loop ends once no candidate is left.
                    Do While DoItNow = True
                        templist = New SimpleList()
                        DoItNow = False
                        For x = 0 To w
                            For y = 0 To d
                                If controlloop = 1 Then
                                    If distanceMap.Value(x, y) = 1 Then
                                        If zoneMap.Value(x, y) = 0 Then
                                            ' The id x*1000+y keeps keys distinct while y stays
                                            ' below 1000. Data1 and Data2 carry the coordinates
                                            ' for the random pick.
                                            templist.Add(x * 1000 + y, 1, x, y, 0, 0, 0, False, False)
                                        Else 'done
                                            ' Already zoned candidates are dropped from maskMap.
                                            ' Only coreMask bounds the coastal growth, so this
                                            ' affects the interior phase, which uses the
                                            ' recomputed maskMap.
                                            maskMap.Value(x, y) = 0
                                        End If
                                    End If
                                ElseIf controlloop = 2 Then
                                    If distanceMap.Value(x, y) > sldRegDistMatrixX Or countWaterHexes = 0 Then
                                        If zoneMap.Value(x, y) = 0 Then
                                            templist.Add(x * 1000 + y, 1, x, y, 0, 0, 0, False, False)
                                        Else 'done
                                            maskMap.Value(x, y) = 0
                                        End If
                                    End If
                                End If
                            Next
                        Next

                        startx = -1
                        If templist.Counter > -1 Then
                            ' Counter is the last index, so Next(0, Counter + 1) picks any entry
                            ' from 0 to Counter with equal chance.
                            val1 = DrawMod.RandyNumber.Next(0, templist.Counter + 1)
                            startx = templist.Data1(val1)
                            starty = templist.Data2(val1)
                        End If
                        If startx > -1 Then
                            DoItNow = True
                            aicontinentcount += 1
                            zoneMap.Value(startx, starty) = aicontinentcount
                            ' continenttype is indexed by zone number and grows by one per seed.
                            ' Index 0 is never assigned and stays False.
                            ReDim Preserve continenttype(aicontinentcount)
                            If controlloop = 1 Then
                                continenttype(aicontinentcount) = True
                                ' Coastal zones grow only along the first land ring, up to
                                ' addzonesizeMin divided by sldRegDistMatrixX hexes. Example: a
                                ' target of 188 gives 94.
                                zoneMap.ExpandValueWithoutRegimesWithMaskAndMovementCost(aicontinentcount, coreMask, 1, CInt(addzonesizeMin / 1 / sldRegDistMatrixX), areaMap, _
                                                maxHexDistanceZone, 10, False) 'main area of continent
                            ElseIf controlloop = 2 Then
                                continenttype(aicontinentcount) = False
                                ' Interior zones grow over the interior mask up to the full
                                ' addzonesizeMin.
                                zoneMap.ExpandValueWithoutRegimesWithMaskAndMovementCost(aicontinentcount, maskMap, 1, addzonesizeMin, areaMap, _
                                                maxHexDistanceZone, 10, True)
                            End If
                        End If
                    Loop

                    If controlloop = 1 Then
                        ' The clone becomes 1 on every zoned hex, and those hexes are added to
                        ' maskMap. The expansion then passes -1 in place of a single zone number
                        ' across the band, the same form the later fill-in passes use after zones
                        ' are trimmed.
                        workMap = zoneMap.Clone()
                        workMap.SetAllValuesHigherThenXTo(1, 1)
                        maskMap.SetAllValuesToWithMask(1, workMap, 1)
                        zoneMap.ExpandValueWithoutRegimesWithMaskAndMovementCost(-1, maskMap, 1, 999999, areaMap, _
                                                maxHexDistanceZone, 10, False)
                    End If

                    'Determine continent sizes-----------------------------------------------------
                    ReDim zonesSizeList(aicontinentcount)
                    ReDim continentlist(aicontinentcount)

                    DoItNow = True
                    Do While DoItNow = True
                        DoItNow = False
                        ' Recounts each zone's hexes and neighbour contacts from scratch on every
                        ' round. A zone absorbed in an earlier round counts 0 hexes and has no
                        ' neighbours, so it is not picked again.
                        For zoneNr = 1 To aicontinentcount
                            zonesSizeList(zoneNr) = 0
                            continentlist(zoneNr) = New SimpleList()
                        Next

                        For x = 0 To w
                            For y = 0 To d
                                If zoneMap.Value(x, y) > 0 Then
                                    zonesSizeList(zoneMap.Value(x, y)) += 1
                                    For cnt = 1 To 6
                                        cohex1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, cnt)
                                        If cohex1.onmap = True Then
                                            val1 = zoneMap.Value(cohex1.x, cohex1.y)
                                            ' One entry is added per touching hex side with
                                            ' another zone. The Weight read below is used as the
                                            ' number of shared sides.
                                            If val1 > 0 And val1 <> zoneMap.Value(x, y) Then continentlist(zoneMap.Value(x, y)).Add(val1, 1, 0, 0, 0, 0, 0, True, False)
                                        End If
                                    Next
                                End If
                            Next
                        Next

                        For zoneNr = 1 To aicontinentcount
                            If (controlloop = 1 And continenttype(zoneNr) = True) Or (controlloop = 2 And continenttype(zoneNr) = False) Then
                                ' Only zones of the current phase are merged. Example: a 9-hex
                                ' zone (step 15) touching zone 3 on 5 sides and zone 4 on 2 is
                                ' relabelled 3. The loop repeats until a whole round makes no
                                ' merge.
                                If zonesSizeList(zoneNr) < maxhexchangepepstep And continentlist(zoneNr).Counter > -1 Then
                                    val1 = 0 'highest value
                                    val2 = 0
                                    For idx = 0 To continentlist(zoneNr).Counter
                                        If continentlist(zoneNr).Weight(idx) > val1 Then
                                            val1 = continentlist(zoneNr).Weight(idx)
                                            val2 = continentlist(zoneNr).Id(idx)
                                        End If
                                    Next
                                    If val2 > 0 Then
                                        zoneMap.SetValueXToValueY(zoneNr, val2)
                                        DoItNow = True
                                    End If
                                End If
                            End If
                        Next
                    Loop

                    DoItNow = True
                    screendelay = 0
                    DoItNow = False

                    controlloop += 1
                Loop

                workMap = New AIMatrix(game.DC2AIObj)
                ' zonesizelist2 stores, for each interior zone, the last scanned hex whose six
                ' neighbours all belong to the same zone.
                Dim zonesizelist2(aicontinentcount) As Coordinate
                For x = 0 To w
                    For y = 0 To d
                        maskMap.Value(x, y) = 0
                        If distanceMap.Value(x, y) > 0 Then maskMap.Value(x, y) = 1

                        ' Marks interior zone hexes touching anything else, including unzoned
                        ' hexes, and skips coastal zones, so only interior zones lose their outer
                        ' ring.
                        If zoneMap.Value(x, y) > 0 Then
                            val1 = zoneMap.Value(x, y)
                            If continenttype(val1) = False Then
                                val2 = 0
                                For cnt = 1 To 6
                                    cohex1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, cnt)
                                    If cohex1.onmap = True AndAlso zoneMap.Value(cohex1.x, cohex1.y) <> val1 Then
                                        val2 += 1
                                    End If
                                Next
                                If val2 > 0 Then
                                    workMap.Value(x, y) = 1
                                Else
                                    zonesizelist2(val1).x = x
                                    zonesizelist2(val1).y = y
                                    zonesizelist2(val1).onmap = True
                                End If
                            End If
                        End If
                    Next
                Next

                ' The ring is cleared in a second scan so that the marking scan above still sees
                ' the unpeeled zones.
                For x = 0 To w
                    For y = 0 To d
                        If workMap.Value(x, y) = 1 Then
                            zoneMap.Value(x, y) = 0
                        End If
                    Next
                Next

                islandMap = New AIMatrix(game.DC2AIObj)
                For zoneNr = 1 To aicontinentcount
                    islandMap.SetAllValuesTo(0)
                    counter = 0
                    startxy.onmap = False
                    templist = New SimpleList()
                    For x = 0 To w
                        For y = 0 To d
                            ' Labels each connected piece of the current zone in islandMap (1, 2,
                            ' and so on). templist gets one entry per piece with its hex count as
                            ' Weight, its first hex in Data1 and Data2, and its label in Data3.
                            If zoneMap.Value(x, y) = zoneNr AndAlso islandMap.Value(x, y) = 0 Then
                                workMap.SetAllValuesTo(0)
                                ' Water is preset to 999999 and the start hex to 1. The expansion
                                ' is limited to hexes of this zone, and the scan below counts only
                                ' cells left at exactly 1 as the piece.
                                workMap.SetAllValuesToWithMask(999999, distanceMap, 0)
                                workMap.Value(x, y) = 1
                                workMap.ExpandValueWithoutRegimesWithMaskAndMax(1, zoneMap, zoneNr, 99999)
                                counter += 1
                                val1 = 0
                                For xf = 0 To w
                                    For yf = 0 To d
                                        If workMap.Value(xf, yf) = 1 Then
                                            val1 += 1
                                            islandMap.Value(xf, yf) = counter
                                        End If
                                    Next
                                Next
                                templist.Add(x * 1000 + y, val1, x, y, counter, 0, 0, True, False)
                                DoItNow = True
                            End If
                        Next
                    Next
                    ' After ReverseSort, index 0 is the largest piece. Every other piece is
                    ' unzoned, so a split zone keeps only its biggest part.
                    If templist.Counter > 0 Then
                        templist.ReverseSort()
                        For idx = 1 To templist.Counter
                            xf = templist.Data1(idx)
                            yf = templist.Data2(idx)
                            For x = 0 To w
                                For y = 0 To d
                                    If islandMap.Value(x, y) = templist.Data3(idx) Then
                                        zoneMap.Value(x, y) = 0 'remove additional regions - only the biggest will stay
                                    End If
                                Next
                            Next
                        Next
                    End If

                    ' An interior zone with neighbours whose largest piece is under a third of the
                    ' target is removed, and its id is taken off its neighbours' lists. Example: a
                    ' target of 188 gives 63, so a 50-hex zone goes.
                    If continentlist(zoneNr).Counter > -1 And continenttype(zoneNr) = False Then
                        If templist.Weight(0) < CInt(addzonesizeMin / 3) Then
                            zoneMap.SetValueXToValueY(zoneNr, 0)
                            For idx = 0 To continentlist(zoneNr).Counter
                                continentlist(continentlist(zoneNr).Id(idx)).Remove(zoneNr)
                            Next
                        End If
                    End If
                Next

                ' The remaining zones are regrown over all land after the peeling and removals,
                ' and water is cleared again.
                zoneMap.ExpandValueWithoutRegimesWithMaskAndMovementCost(-1, maskMap, 1, 999999, areaMap, _
                    maxHexDistanceZone, 10, True)
                For x = 0 To w
                    For y = 0 To d
                        If distanceMap.Value(x, y) = 0 Then zoneMap.Value(x, y) = 0
                    Next
                Next
                ' In the first round without navy, a water hex next to several zones keeps the
                ' zone it touches most. Hexes of the other zones next to it, where that zone is
                ' not in the leading zone's neighbour list, are unzoned, retyped to filllandscape
                ' and given the water hex's area code. Example: water touching zone 4 three times
                ' and zone 9 once, where 9 does not border 4, retypes that zone-9 hex.
                If regdist = 1 Then
                    For x = 0 To w
                        For y = 0 To d
                            If game.HandyFunctionsObj.IsHexHarbourOrSea(x, y, 0) = True Then
                                templist = New SimpleList()
                                For cnt = 1 To 6
                                    cohex1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, cnt)
                                    If cohex1.onmap = True AndAlso zoneMap.Value(cohex1.x, cohex1.y) > 0 Then
                                        templist.AddWeight(zoneMap.Value(cohex1.x, cohex1.y), 1, 0, 0, 0, 0, 0, True, False, False)
                                    End If
                                Next
                                If templist.Counter > 0 And navyZone < 1 Then
                                    templist.ReverseSort()
                                    val2 = templist.Id(0)
                                    For idx = 1 To templist.Counter
                                        val1 = templist.Id(idx)
                                        If continentlist(val1).FindNr(val2, -1, -1, -1, -1, -1) = -1 Then
                                            For cnt = 1 To 6
                                                cohex1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, cnt)
                                                If cohex1.onmap = True AndAlso zoneMap.Value(cohex1.x, cohex1.y) = val1 Then
                                                    zonesSizeList(val1) -= 1
                                                    zoneMap.Value(cohex1.x, cohex1.y) = 0
                                                    game.Data.MapObj(0).HexObj(cohex1.x, cohex1.y).LandscapeType = filllandscape
                                                    areaMap.Value(cohex1.x, cohex1.y) = areaMap.Value(x, y)
                                                    game.Data.MapObj(0).HexObj(cohex1.x, cohex1.y).AreaCode(1) = areaMap.Value(x, y)
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    Next
                End If

                'cleanup
                maxsizecontinent2 = 4
                ' Zones of 1 to 3 hexes are cleared once there are more than mincontinents of
                ' them, and the first mincontinents entries left after Sort are kept. Example: 100
                ' by 70 gives 1 + 10 = 11, so 13 tiny zones lose 2.
                mincontinents = 1 + CInt(game.Data.MapObj(0).MapWidth * game.Data.MapObj(0).MapHeight / 700)
                sortlist = New SimpleList()
                For idx = 1 To aicontinentcount
                    If zonesSizeList(idx) < maxsizecontinent2 And zonesSizeList(idx) > 0 Then
                        sortlist.Add(idx, zonesSizeList(idx), 0, 0, 0, 0, 0, True, False)
                    End If
                Next
                sortlist.Sort()
                If sortlist.Counter > mincontinents Then
                    For idx = mincontinents To sortlist.Counter
                        val1 = sortlist.Id(idx)
                        For x = 0 To w
                            For y = 0 To d
                                If zoneMap.Value(x, y) = val1 Then
                                    zoneMap.Value(x, y) = 0
                                    game.Data.MapObj(0).HexObj(x, y).LandscapeType = filllandscape
                                End If
                            Next
                        Next
                        zonesSizeList(val1) = 0
                    Next
                End If
            Next

            ' The sea stage seeds land with 1, so after the subtraction land reads 0 and sea
            ' values count from 1 on the first offshore ring. It works with the zoneMap, iceMap
            ' and poleMap left by the last regdist round.
            seaZoneMap = New AIMatrix(game.DC2AIObj)
            For x = 0 To w
                For y = 0 To d
                    areaMap.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).AreaCode(1)
                    If game.HandyFunctionsObj.IsHexHarbourOrSea(x, y, 0) = False Then
                        distanceMap.Value(x, y) = 1
                    Else
                        distanceMap.Value(x, y) = 0
                    End If
                Next
            Next
            distanceMap.ExpandValueWithoutConditionsHighest(999, 100, 1)
            distanceMap.SetAllValuesSubtractWith(1)

            templist = New SimpleList()
            DoItNow = True
            countpoles = 0
            ReDim continenttype3(0)
            ' lowerid is 1 without navy. With navy it is set by map height: 0 up to 48, 1 above
            ' 48, 2 from 65 and 3 from 78. Example: a height of 70 gives 2.
            lowerid = 1
            If navyZone > 0 Then lowerid = 0
            If navyZone > 0 And d > 48 Then lowerid = 1
            If navyZone > 0 And d >= 65 Then lowerid = 2
            If navyZone > 0 And d >= 78 Then lowerid = 3
            upperid = 1
            upperid2 = 2
            If navyZone > 0 Then upperid2 = 2
            iceMap.SetAllValuesTo(0)
            poleMap.SetAllValuesTo(0)

            ' firstloop 1 builds coastal sea zones (continenttype3 True) on the first offshore
            ' ring. firstloop 2 builds open sea zones on all remaining water.
            For firstloop As Integer = upperid To upperid2
                If firstloop = 1 Then
                    For x = 0 To w
                        For y = 0 To d
                            maskMap.Value(x, y) = 0
                            If distanceMap.Value(x, y) = 1 Then
                                maskMap.Value(x, y) = 1
                            End If
                        Next
                    Next
                ElseIf firstloop = 2 Then
                    For x = 0 To w
                        For y = 0 To d
                            maskMap.Value(x, y) = 0
                            If distanceMap.Value(x, y) >= 1 Then
                                maskMap.Value(x, y) = 1
                            End If
                        Next
                    Next
                End If
                DoItNow = True

                Do While DoItNow = True
                    templist = New SimpleList()
                    DoItNow = False
                    For x = 0 To w
                        For y = 0 To d
                            ' maskMap is rebuilt every round to hold only the unzoned candidates,
                            ' so it replaces the mask set before the loop.
                            maskMap.Value(x, y) = 0
                            If firstloop = 1 Then
                                If distanceMap.Value(x, y) = 1 Then
                                    If seaZoneMap.Value(x, y) = 0 Then
                                        templist.Add(x * 1000 + y, 1, x, y, 0, 0, 0, False, False)
                                        maskMap.Value(x, y) = 1
                                    Else 'done
                                        maskMap.Value(x, y) = 0
                                    End If
                                End If
                            ElseIf firstloop = 2 Then
                                If distanceMap.Value(x, y) >= 1 Then
                                    If seaZoneMap.Value(x, y) = 0 Then
                                        templist.Add(x * 1000 + y, 1, x, y, 0, 0, 0, False, False)
                                        maskMap.Value(x, y) = 1
                                    Else 'done
                                        maskMap.Value(x, y) = 0
                                    End If
                                End If
                            End If
                        Next
                    Next

                    startx = -1
                    If templist.Counter > -1 Then
                        val1 = DrawMod.RandyNumber.Next(0, templist.Counter + 1)
                        startx = templist.Data1(val1)
                        starty = templist.Data2(val1)
                    End If
                    If startx > -1 Then
                        DoItNow = True
                        countpoles += 1
                        seaZoneMap.Value(startx, starty) = countpoles
                        ReDim Preserve continenttype3(countpoles)
                        If firstloop = 1 Then
                            continenttype3(countpoles) = True
                        ElseIf firstloop = 2 Then
                            continenttype3(countpoles) = False
                        End If

                        ' A coastal sea zone follows a single land zone: the one its seed touches
                        ' most is taken from neighbourlist. workMap marks hexes next to that zone
                        ' with distance up to lowerid and is then cut to unzoned candidates, so
                        ' growth stays on that shore.
                        If firstloop = 1 Then
                            workMap.SetAllValuesTo(0)
                            neighbourlist = New SimpleList()
                            For cnt = 1 To 6
                                cohex1 = game.HandyFunctionsObj.HexNeighbour(startx, starty, 0, cnt)
                                If cohex1.onmap = True AndAlso zoneMap.Value(cohex1.x, cohex1.y) > 0 Then
                                    neighbourlist.Add(zoneMap.Value(cohex1.x, cohex1.y), 1, 0, 0, 0, 0, 0, True, False)
                                End If
                            Next
                            neighbourlist.ReverseSort()
                            val1 = neighbourlist.Id(0)
                            For x = 0 To w
                                For y = 0 To d
                                    If zoneMap.Value(x, y) = val1 Then
                                        For cnt = 1 To 6
                                            cohex1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, cnt)
                                            If cohex1.onmap = True AndAlso distanceMap.Value(cohex1.x, cohex1.y) <= lowerid Then
                                                workMap.Value(cohex1.x, cohex1.y) = 1
                                            End If
                                        Next
                                    End If
                                Next
                            Next
                            workMap.SetAllValuesToWithMask(0, maskMap, 0)
                            ' Both kinds of sea zone stop growing at addzonesizeMax hexes.
                            seaZoneMap.ExpandValueWithoutRegimesWithMaskAndMax(countpoles, workMap, 1, addzonesizeMax)
                        ElseIf firstloop = 2 Then
                            seaZoneMap.ExpandValueWithoutRegimesWithMaskAndMax(countpoles, maskMap, 1, addzonesizeMax)
                        End If
                    End If
                Loop

                If firstloop = 1 Then
                    ' After the coastal pass, the zones are widened by a call whose first argument
                    ' rises with lowerid. Every hex then holding a coastal zone is marked in
                    ' iceMap before land hexes are cleared from seaZoneMap, so iceMap keeps those
                    ' land marks.
                    seaZoneMap.ExpandValueWithoutConditionsHighest(2 + lowerid, 100, 0)
                    For x = 0 To w
                        For y = 0 To d
                            If seaZoneMap.Value(x, y) > 0 Then
                                iceMap.Value(x, y) = 1
                            End If
                            If distanceMap.Value(x, y) = 0 Then seaZoneMap.Value(x, y) = 0
                        Next
                    Next
                End If

                ' With navy, open-sea hexes on iceMap are cleared, and every hex without a sea
                ' zone is added to iceMap. poleMap then labels each connected group of open-sea
                ' hexes bounded by iceMap, and these labels are later written to column 16 of sea
                ' zone rows.
                If firstloop = 2 And navyZone > 0 Then
                    For x = 0 To w
                        For y = 0 To d
                            If seaZoneMap.Value(x, y) > 0 Then
                                If iceMap.Value(x, y) = 1 Then
                                    seaZoneMap.Value(x, y) = 0
                                End If
                            Else
                                iceMap.Value(x, y) = 1
                            End If
                        Next
                    Next

                    counter2 = 0
                    For x = 0 To w
                        For y = 0 To d
                            If seaZoneMap.Value(x, y) > 0 AndAlso poleMap.Value(x, y) < 1 Then
                                counter2 += 1
                                poleMap.Value(x, y) = counter2
                                poleMap.ExpandValueWithoutRegimesWithMaskAndMax(counter2, iceMap, 0, 99999)
                            End If
                        Next
                    Next

                    seaZoneMap.ExpandValueWithoutConditionsHighest(99, 100, 0)
                End If
            Next

            ' Merges one pair of small sea zones per round, recounting sizes and neighbours each
            ' time. The loop stops when no pair qualifies or after 10000 rounds.
            DoItNow = True
            screendelay = 0
            ReDim zonesSizeList(countpoles)
            ReDim continentlist(countpoles)
            Do While DoItNow = True
                DoItNow = False
                screendelay += 1
                For zoneNr = 1 To countpoles
                    continentlist(zoneNr) = New SimpleList()
                    zonesSizeList(zoneNr) = 0
                Next

                For x = 0 To w
                    For y = 0 To d
                        If seaZoneMap.Value(x, y) > 0 Then
                            zonesSizeList(seaZoneMap.Value(x, y)) += 1
                            For cnt = 1 To 6
                                cohex1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, cnt)
                                If cohex1.onmap = True Then
                                    val1 = seaZoneMap.Value(cohex1.x, cohex1.y)
                                    If val1 > 0 And val1 <> seaZoneMap.Value(x, y) Then continentlist(seaZoneMap.Value(x, y)).Add(val1, 1, 0, 0, 0, 0, 0, True, False)
                                End If
                            Next
                        End If
                    Next
                Next
                ' Zones under CInt(addzonesizeMax * minsize) may absorb a neighbour. Example: a
                ' maximum of 200 gives 200 without navy, 132 in navy pass 1 and 66 in navy pass 2.
                minsize = 1
                If navyZone > 0 Then
                    If addzonesize = 2 Then
                        minsize = 0.33
                    Else
                        minsize = 0.66
                    End If
                End If
                templist = New SimpleList()
                For zoneNr = 1 To countpoles
                    If zonesSizeList(zoneNr) < CInt(addzonesizeMax * minsize) And zonesSizeList(zoneNr) > 0 Then
                        val1 = 0
                        val2 = -1
                        For idx = 0 To continentlist(zoneNr).Counter
                            val3 = continentlist(zoneNr).Id(idx)
                            ' A zone takes only a smaller neighbour of the same kind whose
                            ' combined size stays under addzonesizeMax.
                            If continenttype3(zoneNr) = continenttype3(val3) AndAlso (zonesSizeList(val3) < zonesSizeList(zoneNr) And zonesSizeList(val3) + zonesSizeList(zoneNr) < addzonesizeMax And zonesSizeList(val3) > 0) Then
                                ' Smaller pairs score higher. Example: sizes 40 and 25 give 1000
                                ' minus CInt(6.32 + 5) = 989.
                                score = 1000 - CInt(Math.Sqrt(zonesSizeList(zoneNr)) + Math.Sqrt(zonesSizeList(val3)))
                                templist.Add(zoneNr * 1000 + val3, score, zoneNr, val3, 0, 0, 0, False, False)
                            End If
                        Next
                    End If
                Next

                If templist.Counter > -1 Then
                    ' The top-scoring pair wins, and the smaller zone in Data2 is relabelled with
                    ' the larger zone's number from Data1.
                    templist.ReverseSortHighSpeed(False)
                    val1 = templist.Data1(0)
                    val2 = templist.Data2(0)
                    seaZoneMap.SetValueXToValueY(val2, val1)
                    DoItNow = True
                End If

                If screendelay > 9999 Then Exit Do
            Loop

            ' maskMap becomes all water and polarMask all hexes of coastal sea zones, for the
            ' regrowth after the removals.
            polarMask = New AIMatrix(game.DC2AIObj)
            For x = 0 To w
                For y = 0 To d
                    maskMap.Value(x, y) = 0
                    polarMask.Value(x, y) = 0
                    If distanceMap.Value(x, y) > 0 Then
                        maskMap.Value(x, y) = 1
                    End If
                    If seaZoneMap.Value(x, y) > 0 AndAlso continenttype3(seaZoneMap.Value(x, y)) = True Then
                        polarMask.Value(x, y) = 1
                    End If
                Next
            Next

            ' Twice, open sea zone hexes touching another value are cleared, except on the first
            ' offshore ring, which is never peeled. This opens gaps between open sea zones.
            For shrinkstep As Integer = 1 To 2
                workMap = New AIMatrix(game.DC2AIObj)
                For x = 0 To w
                    For y = 0 To d
                        If seaZoneMap.Value(x, y) > 0 And distanceMap.Value(x, y) > 1 Then
                            val1 = seaZoneMap.Value(x, y)
                            If continenttype3(val1) = False Then
                                val2 = 0
                                For cnt = 1 To 6
                                    cohex1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, cnt)
                                    If cohex1.onmap = True AndAlso seaZoneMap.Value(cohex1.x, cohex1.y) <> val1 Then
                                        val2 += 1
                                    End If
                                Next
                                If val2 > 0 Then workMap.Value(x, y) = 1
                            End If
                        End If
                    Next
                Next

                For x = 0 To w
                    For y = 0 To d
                        If workMap.Value(x, y) = 1 Then
                            seaZoneMap.Value(x, y) = 0
                        End If
                    Next
                Next
            Next

            'Zones below a certain size are simply not considered a zone and removed
            For zoneNr = 1 To countpoles
                ' Rules are checked in order on sizes counted before the peeling. Example with a
                ' maximum of 200: open zones under 50 go, and isolated coastal zones under 25 go.
                ' Any isolated zone up to maxzonesize goes, and with mergezonesize 1 every zone
                ' reaching that rule goes. Coastal zones under 33.3 with neighbours join their
                ' first neighbour, which becomes coastal, and other zones under 50 with neighbours
                ' go.
                If zonesSizeList(zoneNr) < addzonesizeMax / 4 And continenttype3(zoneNr) = False Then
                    seaZoneMap.SetValueXToValueY(zoneNr, 0)
                ElseIf zonesSizeList(zoneNr) < addzonesizeMax / 8 And continentlist(zoneNr).Counter = -1 And continenttype3(zoneNr) = True Then
                    seaZoneMap.SetValueXToValueY(zoneNr, 0)
                ElseIf zonesSizeList(zoneNr) <= maxzonesize And continentlist(zoneNr).Counter = -1 Then
                    seaZoneMap.SetValueXToValueY(zoneNr, 0)
                ElseIf mergezonesize = 1 Then
                    seaZoneMap.SetValueXToValueY(zoneNr, 0)
                ElseIf zonesSizeList(zoneNr) < addzonesizeMax / 6 And continentlist(zoneNr).Counter > -1 And continenttype3(zoneNr) = True Then
                    seaZoneMap.SetValueXToValueY(zoneNr, continentlist(zoneNr).Id(0))
                    continenttype3(continentlist(zoneNr).Id(0)) = True
                    zonesSizeList(continentlist(zoneNr).Id(0)) += zonesSizeList(zoneNr)
                    zonesSizeList(zoneNr) = 0
                    For idx2 = 1 To continentlist(zoneNr).Counter
                        continentlist(continentlist(zoneNr).Id(0)).Add(continentlist(zoneNr).Id(idx2), continentlist(zoneNr).Weight(idx2), 0, 0, 0, 0, 0, True, False)
                    Next
                    continentlist(continentlist(zoneNr).Id(0)).Remove(zoneNr)
                ElseIf zonesSizeList(zoneNr) < addzonesizeMax / 4 And continentlist(zoneNr).Counter > -1 Then
                    seaZoneMap.SetValueXToValueY(zoneNr, 0)
                End If
            Next

            ' Coastal sea zones are regrown first over polarMask, then all zones over water, and
            ' land hexes are cleared.
            seaZoneMap.ExpandValueWithoutRegimesWithMaskAndMax(-1, polarMask, 1, 999999)
            seaZoneMap.ExpandValueWithoutRegimesWithMaskAndMax(-1, maskMap, 1, 999999)

            For x = 0 To w
                For y = 0 To d
                    If distanceMap.Value(x, y) = 0 Then
                        seaZoneMap.Value(x, y) = 0
                    End If
                Next
            Next

            ' Each sea zone keeps only its largest connected piece. Smaller pieces are found again
            ' by flooding from their recorded first hex and cleared.
            For zoneNr = 1 To countpoles
                islandMap.SetAllValuesTo(0)
                counter3 = 0
                startxy2.onmap = False
                templist = New SimpleList()
                For x = 0 To w
                    For y = 0 To d
                        If seaZoneMap.Value(x, y) = zoneNr AndAlso islandMap.Value(x, y) = 0 Then
                            workMap.SetAllValuesTo(0)
                            workMap.SetAllValuesToWithMask(999999, distanceMap, 0)
                            workMap.Value(x, y) = 1
                            workMap.ExpandValueWithoutRegimesWithMaskAndMax(1, seaZoneMap, zoneNr, 99999)

                            counter3 += 1
                            val1 = 0
                            For xf = 0 To w
                                For yf = 0 To d
                                    If workMap.Value(xf, yf) = 1 Then
                                        val1 += 1
                                        islandMap.Value(xf, yf) = counter3
                                    End If
                                Next
                            Next
                            templist.Add(x * 1000 + y, val1, x, y, 0, 0, 0, True, False)
                            DoItNow = True
                        End If
                    Next
                Next
                If templist.Counter > 0 Then
                    templist.ReverseSort()
                    For idx = 1 To templist.Counter
                        xf = templist.Data1(idx)
                        yf = templist.Data2(idx)
                        workMap.SetAllValuesTo(0)
                        workMap.SetAllValuesToWithMask(999999, distanceMap, 0)
                        workMap.Value(xf, yf) = 1
                        workMap.ExpandValueWithoutRegimesWithMaskAndMax(1, seaZoneMap, zoneNr, 99999)
                        For x = 0 To w
                            For y = 0 To d
                                If workMap.Value(x, y) = 1 Then
                                    seaZoneMap.Value(x, y) = 0 'remove additional regions - only the biggest will stay
                                End If
                            Next
                        Next
                    Next
                End If
            Next

            seaZoneMap.ExpandValueWithoutRegimesWithMaskAndMax(-1, maskMap, 1, 999999)

            For x = 0 To w
                For y = 0 To d
                    If distanceMap.Value(x, y) = 0 Then
                        seaZoneMap.Value(x, y) = 0
                    End If
                Next
            Next

            ' In pass 1 without navy, a zoned land hex that touches several sea zones merges each
            ' other sea zone into the one it touches most. A zone merges only when no leading-zone
            ' hex next to this land hex also touches it. After any merge, the land hex itself is
            ' retyped to filllandscape, joins that sea zone and copies area code 1 from a
            ' neighbour in it.
            If addzonesize = 1 And navyZone < 1 Then
                For x = 0 To w
                    For y = 0 To d
                        If game.HandyFunctionsObj.IsHexHarbourOrSea(x, y, 0) = False And zoneMap.Value(x, y) > 0 Then
                            templist = New SimpleList()
                            For cnt = 1 To 6
                                cohex1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, cnt)
                                If cohex1.onmap = True AndAlso (seaZoneMap.Value(cohex1.x, cohex1.y) > 0 And game.HandyFunctionsObj.IsHexHarbourOrSea(cohex1.x, cohex1.y, 0) = True) Then
                                    templist.AddWeight(seaZoneMap.Value(cohex1.x, cohex1.y), 1, 0, 0, 0, 0, 0, True, False, False)
                                End If
                            Next
                            If templist.Counter > 0 Then
                                templist.ReverseSort()
                                val1 = templist.Id(0)
                                DoItNow = False
                                For idx = 1 To templist.Counter
                                    val2 = templist.Id(idx)
                                    val3 = 1
                                    For cnt = 1 To 6
                                        cohex1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, cnt)
                                        If cohex1.onmap = True AndAlso seaZoneMap.Value(cohex1.x, cohex1.y) = val1 Then
                                            For cnt2 = 1 To 6
                                                cohex2 = game.HandyFunctionsObj.HexNeighbour(cohex1.x, cohex1.y, 0, cnt2)
                                                If cohex2.onmap = True AndAlso seaZoneMap.Value(cohex2.x, cohex2.y) = val2 Then
                                                    val3 = 0
                                                End If
                                            Next
                                        End If
                                    Next
                                    'merge if val3=1
                                    If val3 = 1 Then
                                        zonesSizeList(val1) = zonesSizeList(val1) + zonesSizeList(val2)
                                        zonesSizeList(val2) = 0
                                        For idx2 = 0 To continentlist(val2).Counter
                                            continentlist(val1).Add(continentlist(val2).Id(idx2), continentlist(val2).Weight(idx2), 0, 0, 0, 0, 0, True, False)
                                        Next
                                        seaZoneMap.SetValueXToValueY(val2, val1)
                                        DoItNow = True
                                    End If
                                Next
                                If DoItNow = True Then
                                    For cnt = 1 To 6
                                        cohex1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, cnt)
                                        If cohex1.onmap = True AndAlso seaZoneMap.Value(cohex1.x, cohex1.y) = val1 Then
                                            zonesSizeList(val1) = zonesSizeList(val1) + 1
                                            zoneMap.Value(x, y) = 0
                                            seaZoneMap.Value(x, y) = val1
                                            game.Data.MapObj(0).HexObj(x, y).LandscapeType = filllandscape
                                            areaMap.Value(x, y) = areaMap.Value(cohex1.x, cohex1.y)
                                            game.Data.MapObj(0).HexObj(x, y).AreaCode(1) = areaMap.Value(cohex1.x, cohex1.y)
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next
                Next
            End If

            ' Pass 2 numbers every hex into area code 2 and rebuilds both string lists from it.
            If addzonesize = 2 Then
                val1 = 0
                For x = 0 To w
                    For y = 0 To d
                        ' Sea zone numbers are shifted above the highest land zone so the two sets
                        ' never share a number. Example: with land zones up to 12, sea zone 3
                        ' becomes 15.
                        If zoneMap.Value(x, y) > val1 Then val1 = zoneMap.Value(x, y)
                    Next
                Next
                For x = 0 To w
                    For y = 0 To d
                        If seaZoneMap.Value(x, y) > 0 Then seaZoneMap.Value(x, y) += val1
                    Next
                Next

                templist = New SimpleList()
                For x = 0 To w
                    For y = 0 To d
                        val2 = 0
                        val3 = 0
                        If game.HandyFunctionsObj.IsHexHarbourOrSea(x, y, 0) = False Then
                            game.Data.MapObj(0).HexObj(x, y).AreaCode(2) = zoneMap.Value(x, y)
                            val2 = 1
                            ' Land hexes left unzoned read continenttype(0), which is never set,
                            ' so they are counted as interior (val3 = 2).
                            If continenttype(zoneMap.Value(x, y)) = True Then
                                val3 = 1
                            Else
                                val3 = 2
                            End If
                        Else
                            game.Data.MapObj(0).HexObj(x, y).AreaCode(2) = seaZoneMap.Value(x, y)
                            val2 = 2
                            ' Water hexes lose rivers on each side and on the matching side of the
                            ' neighbour, found as direction cnt+3 wrapped into 1 to 6. Example:
                            ' direction 5 clears RiverType(4) here and RiverType(1) on that
                            ' neighbour.
                            For cnt = 1 To 6
                                cohex1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, cnt)
                                If cohex1.onmap = True Then
                                    game.Data.MapObj(0).HexObj(x, y).RiverType(cnt - 1) = -1
                                    cnt2 = cnt + 3
                                    If cnt2 > 6 Then
                                        cnt2 = cnt2 - 6
                                    End If
                                    game.Data.MapObj(0).HexObj(cohex1.x, cohex1.y).RiverType(cnt2 - 1) = -1
                                End If
                            Next
                        End If

                        ' templist gets one entry per area code 2 value, 0 included. The Weight is
                        ' the hex count, and Data1 (1 land, 2 sea) and Data2 (1 coastal, 2
                        ' interior, 0 for sea) come from the first hex added for that value.
                        val1 = game.Data.MapObj(0).HexObj(x, y).AreaCode(2)
                        If templist.FindNr(val1, -1, -1, -1, -1, -1) > -1 Then
                            templist.AddWeight(val1, 1, val2, val3, 0, 0, 0, True, False, False)
                        Else
                            templist.Add(val1, 1, val2, val3, 0, 0, 0, True, False)
                        End If
                    Next
                Next

                ' Length is the last row index, so -1 means empty. Both result lists are cleared
                ' before being refilled.
                Do While game.Data.StringListObj(slID1).Length > -1
                    game.Data.StringListObj(slID1).RemoveRow(0)
                Loop

                Do While game.Data.StringListObj(slID4).Length > -1
                    game.Data.StringListObj(slID4).RemoveRow(0)
                Loop

                val1 = 0
                For zoneNr = 0 To templist.Counter
                    If templist.Id(zoneNr) > val1 Then val1 = templist.Id(zoneNr)
                Next

                ' Arrays are resized to the highest zone number, and the contact counts between
                ' bordering zones are rebuilt from area code 2.
                ReDim continentlist(val1)
                ReDim zonesSizeList(val1)
                For zoneNr = 1 To val1
                    zonesSizeList(zoneNr) = 0
                    continentlist(zoneNr) = New SimpleList()
                Next

                For x = 0 To w
                    For y = 0 To d
                        If game.Data.MapObj(0).HexObj(x, y).AreaCode(2) > 0 Then
                            zonesSizeList(game.Data.MapObj(0).HexObj(x, y).AreaCode(2)) += 1
                            For cnt = 1 To 6
                                cohex1 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, cnt)
                                If cohex1.onmap = True Then
                                    val1 = game.Data.MapObj(0).HexObj(cohex1.x, cohex1.y).AreaCode(2)
                                    If val1 > 0 And val1 <> game.Data.MapObj(0).HexObj(x, y).AreaCode(2) Then continentlist(game.Data.MapObj(0).HexObj(x, y).AreaCode(2)).AddWeight(val1, 1, 0, 0, 0, 0, 0, True, False, False)
                                End If
                            Next
                        End If
                    Next
                Next

                For zoneNr = 0 To templist.Counter
                    val1 = templist.Id(zoneNr)
                    If val1 > 0 Then
                        For idx = 0 To continentlist(val1).Counter
                            val2 = continentlist(val1).Id(idx)
                            If val1 > val2 And val1 > 0 And val2 > 0 Then
                                ' Each bordering pair is written once, with the larger number in
                                ' column 0 and the smaller in column 1. Column 2 holds the larger
                                ' zone's count of touching sides, and FindValue skips pairs
                                ' already listed.
                                If game.Data.StringListObj(slID4).FindValue(0, val1, 1, val2) = False Then
                                    game.Data.StringListObj(slID4).AddRow(game.Data.StringListObj(slID4).Length)
                                    If game.Data.StringListObj(slID4).Width <= 1 Then
                                        game.Data.StringListObj(slID4).AddCol(1, "New Col")
                                    End If
                                    idx2 = game.Data.StringListObj(slID4).Length
                                    game.Data.StringListObj(slID4).Data(idx2, 0) = val1.ToString
                                    game.Data.StringListObj(slID4).Data(idx2, 1) = val2.ToString
                                    game.Data.StringListObj(slID4).Data(idx2, 2) = continentlist(val1).Weight(idx).ToString
                                End If
                            End If
                        Next
                    End If
                Next

                For zoneNr = 0 To templist.Counter
                    If templist.Id(zoneNr) > 0 Then
                        ' One row per zone above 0: column 0 is the zone number, 1 the land or sea
                        ' kind, 2 the coastal or interior flag, and 3 the hex count.
                        game.Data.StringListObj(slID1).AddRow(game.Data.StringListObj(slID1).Length)
                        idx = game.Data.StringListObj(slID1).Length
                        game.Data.StringListObj(slID1).Data(idx, 0) = templist.Id(zoneNr).ToString
                        game.Data.StringListObj(slID1).Data(idx, 1) = templist.Data1(zoneNr).ToString
                        game.Data.StringListObj(slID1).Data(idx, 2) = templist.Data2(zoneNr).ToString
                        game.Data.StringListObj(slID1).Data(idx, 3) = templist.Weight(zoneNr).ToString

                        'mark polar zones here
                        If navyZone > 0 And templist.Data1(zoneNr) = 2 Then
                            ' Column 16 gets the poleMap label most common among this sea zone's
                            ' hexes, using the labels built in this second pass.
                            polelist = New SimpleList()
                            For x = 0 To w
                                For y = 0 To d
                                    If seaZoneMap.Value(x, y) = templist.Id(zoneNr) AndAlso poleMap.Value(x, y) > 0 Then
                                        polelist.AddWeight(poleMap.Value(x, y), 1, 0, 0, 0, 0, 0, True, False, False)
                                    End If
                                Next
                            Next
                            If polelist.Counter > -1 Then
                                polelist.ReverseSortHighSpeed(False)
                                game.Data.StringListObj(slID1).Data(idx, 16) = polelist.Id(0).ToString
                            End If
                        End If
                    End If
                Next
                ' highestzone is the base added to seaIdMatrix values, so the extra ids given to
                ' unzoned water follow the zone numbers.
                highestzone = game.Data.StringListObj(slID1).GetHighestValue(0, False)

                seaIdMatrix = game.DC2AIObj.SetSeaIDMatrix(False)

                nonzones = game.Data.FindLibVar("nonZones", "SE_Data")

                nonzonelist = New SimpleList()
                For x = 0 To w
                    For y = 0 To d
                        game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(nonzones, 0)
                        ' Every hex's nonZones value is reset to 0. Water left without a zone but
                        ' holding a seaIdMatrix id gets highestzone plus that id.
                        If game.Data.MapObj(0).HexObj(x, y).AreaCode(2) = 0 And seaIdMatrix.Value(x, y) > 0 Then
                            'taken from harbour map
                            val1 = highestzone + seaIdMatrix.Value(x, y)
                            If nonzonelist.FindNr(val1, -1, -1, -1, -1, -1) = -1 Then nonzonelist.Add(val1, 1, 0, 0, 0, 0, 0, True, False)
                            game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(nonzones, val1)
                        End If
                    Next
                Next
            End If
        Next

        Dim zonedata As Integer = game.Data.FindLibVar("Zones", dataLib)
        Dim temper, temparea, actseazones As Integer

        temper = CInt(Val(game.Data.StringListObj(slID2).GetData(0, 47, 2)))
        temparea = game.Data.FindLibVar("originalLandscape", "SE_Data")

        ' After both passes, sea hexes without a zone, or every sea hex when navy is off, are
        ' retyped to the fill setting (or 50 if they were 49 or 50), flagged in originalLandscape
        ' and unzoned. slID1 still lists the sea zones removed here.
        For x = 0 To w
            For y = 0 To d
                cnt = game.Data.MapObj(0).HexObj(x, y).LandscapeType
                If game.Data.LandscapeTypeObj(cnt).IsSea = True Then
                    actseazones = game.Data.MapObj(0).HexObj(x, y).AreaCode(2)
                    If actseazones < 1 Or navyZone = 0 Then
                        game.Data.MapObj(0).HexObj(x, y).LandscapeType = temper
                        If oldlandscapes(x, y) = 49 Or oldlandscapes(x, y) = 50 Then game.Data.MapObj(0).HexObj(x, y).LandscapeType = 50
                        game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(temparea, 1)
                        game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(zonedata, 0)
                        game.Data.MapObj(0).HexObj(x, y).AreaCode(2) = 0
                    End If
                End If
            Next
        Next
        ' An empty slID1 means no zone was written, and the map is left as it stands after a
        ' message.
        If game.Data.StringListObj(slID1).Length = -1 Then
            MsgBox("Error. Our apologies, but for some reason no Zones could be generated. Please RESTART Planet generation to avoid crashing the game.")
        End If
    End Sub

End Class
