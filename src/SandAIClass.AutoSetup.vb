' Divides the current regime's territory into sectors, one per HQ whose historical type equals
' autoSetupLevel, and records each sector as a SandAreaClass with a stance and its units in a new
' sandState. Sectors live as ids (HQ unit index + 1) in the centerStackUnit AIMatrix. They are
' seeded from unit power, cut back to hexes next to hexes of friendlyHexMap value 2, merged when
' small, grown over 40 rounds against their neighbours, and then spread over the rest of the map.
' totalThreatList keeps one entry per sector through every stage, with flags for higher-HQ claims,
' joining areas and merges, and the later stages read those flags rather than the map alone. At
' the end the ids become historical IDs, areas that received no units are dropped, and
' autoAddObjectviesToArea works on the result.
Partial Public Class SandAIClass : Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Rebuilds the sand AI sectors for the regime whose turn it is. autoSetupLevel selects which
    ''' historical unit type counts as a sector HQ, and blockJoiningAreas = True skips both merge
    ''' passes. tempy1 is used as a scratch variable throughout the method.
    ''' </summary>
    Public Sub AutoSetup(ByVal autoSetupLevel As Integer, Optional ByVal blockJoiningAreas As Boolean = False, Optional ByVal tempy1 As Integer = -1)
        Dim x As Integer
        Dim y As Integer
        Dim bx As Integer
        Dim by As Integer
        Dim bz As Integer
        Dim z As Integer
        Dim tx As Integer
        Dim ty As Integer
        Dim tz As Integer

        Init()

        ' msx and msy serve as inclusive upper bounds, so every hex loop below runs 0 To MapWidth
        ' and 0 To MapHeight.
        Dim msx As Integer = map.MapWidth
        Dim msy As Integer = map.MapHeight

        game.HandyFunctionsObj.MakeFuzzyOwner(True, False, game.Data.Turn, False)

        ' Clears the AI group, subfront, followup, fallback and target fields of every unit of the
        ' current regime, so none of these values carries over from an earlier assignment.
        For bx = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(bx).Regime = game.Data.Turn Then
                game.Data.UnitObj(bx).AIGroup = -1
                game.Data.UnitObj(bx).sandAIGroup = -1
                game.Data.UnitObj(bx).sandAISubfront = -1
                game.Data.UnitObj(bx).AIFollowup = -1
                game.Data.UnitObj(bx).AIFallback = -1
                game.Data.UnitObj(bx).sandAItargetX = -1
                game.Data.UnitObj(bx).sandAItargetY = -1
            End If
        Next

        Dim centerStackUnit As AIMatrix
        centerStackUnit = New AIMatrix(ai)
        Dim centerStackUnitPower As AIMatrix
        centerStackUnitPower = New AIMatrix(ai)

        Dim friendlyHexMap As AIMatrix
        friendlyHexMap = New AIMatrix(ai)

        Dim borderThreatMapFuzzy As AIMatrix
        borderThreatMapFuzzy = New AIMatrix(ai)

        ' Indexed by sector id (HQ unit number + 1). It holds the summed TempUnitPowerAbs credited
        ' to each HQ, and both merge passes use it to decide which of two sectors keeps its id.
        Dim totalSum() As Integer
        ReDim totalSum(game.Data.UnitCounter + 1)

        ' Classifies each hex. friendlyHexMap is 1 for own hexes, 2 for hexes of a regime whose
        ' RegimeRel value toward the current regime is 0, and 0 for any other owner or no owner.
        ' Own hexes also get 2 in borderThreatMapFuzzy.
        For x = 0 To msx
            For y = 0 To msy
                If map.HexObj(x, y).Regime = data.Turn Then
                    friendlyHexMap.Value(x, y) = 1
                    borderThreatMapFuzzy.Value(x, y) = 2
                ElseIf map.HexObj(x, y).Regime > -1 Then
                    If data.RegimeObj(data.Turn).RegimeRel(map.HexObj(x, y).Regime) = 0 Then
                        friendlyHexMap.Value(x, y) = 2
                    Else
                        friendlyHexMap.Value(x, y) = 0
                    End If
                Else
                    friendlyHexMap.Value(x, y) = 0
                End If

                ' Seeds sectors. On each own hex with units, every unit votes with its
                ' TempUnitPowerAbs for its HQ, or for itself if it is an HQ or has no HQ, but only
                ' when that unit's historical type equals autoSetupLevel.
                If map.HexObj(x, y).UnitCounter > -1 AndAlso map.HexObj(x, y).Regime = data.Turn Then

                    Dim subOrder As SimpleList
                    subOrder = New SimpleList

                    For bx = 0 To map.HexObj(x, y).UnitCounter
                        Dim realBx As Integer = map.HexObj(x, y).UnitList(bx)
                        Dim cy As Integer = realBx
                        If data.UnitObj(cy).IsHQ = False AndAlso data.UnitObj(cy).HQ > -1 Then
                            cy = data.UnitObj(cy).HQ
                        End If
                        ty = data.UnitObj(cy).Historical
                        If ty > -1 Then
                            tz = data.HistoricalUnitObj(ty).Type
                            If tz = autoSetupLevel Then

                                ' Power comes from the unit on the hex (realBx) but is credited to
                                ' id cy + 1. As a result totalSum(id) is the summed power of all
                                ' matching units of that HQ on own hexes. Example: units of HQ 7
                                ' with powers 30 and 20 add 50 to totalSum(8).
                                tempy1 = data.UnitObj(realBx).TempUnitPowerAbs
                                subOrder.AddWeight(cy + 1, tempy1, 0, 0, 0, 0, 0, True, False, False)
                                totalSum(cy + 1) += tempy1
                            End If
                        End If
                    Next

                    ' Sorting is skipped when there is only one entry. Otherwise the entry left at
                    ' index 0 after ReverseSortHighSpeed claims the hex, and its weight goes to
                    ' centerStackUnitPower.
                    If subOrder.Counter > 0 Then subOrder.ReverseSortHighSpeed(False)
                    If subOrder.Counter > -1 Then
                        ' Hex values here are sector ids, the HQ's unit index + 1, and every later
                        ' test uses > 0, so a value of 0 always means unclaimed, even for unit 0.
                        centerStackUnit.Value(x, y) = subOrder.Id(0)
                        centerStackUnitPower.Value(x, y) = subOrder.Weight(0)
                    End If
                End If
            Next
        Next

        Dim totalThreat As AIMatrix
        totalThreat = New AIMatrix(ai)
        Dim borderThreat As AIMatrix
        borderThreat = New AIMatrix(ai)
        Dim borderLine As AIMatrix
        borderLine = New AIMatrix(ai)
        Dim borderThreatMap As AIMatrix
        borderThreatMap = New AIMatrix(ai)
        Dim borderThreatMapHighest As AIMatrix
        borderThreatMapHighest = New AIMatrix(ai)
        Dim frontlinesMap As AIMatrix
        frontlinesMap = New AIMatrix(ai)

        game.DC2AIObj.CustomCalls = New CustomDC2AICalls(game.DC2AIObj)
        game.DC2AIObj.SetVars()
        game.DC2AIObj.SetTemp()

        totalThreat = ai.SetMatrixUnitPower(False, False)
        ' borderLine starts from DetectAndMakeEdgeMatrix of the seeded sector map. Hexes where
        ' friendlyHexMap is 0 or 3 are then removed, as are hexes filtered by
        ' RemoveValuesByLandscapeAIBlock(0), before the line is expanded.
        borderLine = centerStackUnit.DetectAndMakeEdgeMatrix(False)
        borderLine.RemoveValuesByMask(friendlyHexMap, 0, -1)
        borderLine.RemoveValuesByMask(friendlyHexMap, 3, -1)
        borderLine.RemoveValuesByLandscapeAIBlock(0)
        borderLine.ExpandAndAddValueForAnyRegime(1, False, 9999, False)

        ' borderThreat and totalThreat are unit-power maps averaged over VAR_FRONTLINE_DEPTH.
        ' totalThreat then receives two more layers, both built from unit power with the hexes
        ' masked by tempimap2, a widened copy of borderLine, removed: one layer is averaged over 4
        ' within same-regime areas, the other over 6 for any regime.
        borderThreat = ai.SetMatrixUnitPower(True, False)
        borderThreat = borderThreat.AverageValuesForAnyRegime(ai.VAR_FRONTLINE_DEPTH, False, False)
        totalThreat = ai.SetMatrixUnitPower(False, False)
        totalThreat = totalThreat.AverageValuesForAnyRegime(ai.VAR_FRONTLINE_DEPTH, False, False)
        Dim tempimap1 As AIMatrix
        tempimap1 = ai.SetMatrixUnitPower(False, False)

        Dim tempimap2 As AIMatrix
        tempimap2 = borderLine.Clone
        tempimap2.ExpandSpecificValueForAnyRegime(1, 2, False)

        tempimap1.RemoveValuesByMask(tempimap2, 1, -1)
        tempimap1 = tempimap1.AverageValuesForSameRegime(4, friendlyHexMap, False, -1)
        totalThreat.AddValue(tempimap1, 1)

        tempimap1 = ai.SetMatrixUnitPower(False, False)
        tempimap1.RemoveValuesByMask(tempimap2, 1, -1)
        tempimap1 = tempimap1.AverageValuesForAnyRegime(6, False, False)
        totalThreat.AddValue(tempimap1, 1)

        ' InitFrontlinesStrength combines the border line, both threat maps and the two hex
        ' classifications into frontlinesMap. The map is then averaged twice within same-regime
        ' areas and masked by borderLine. Areas read it later to choose their stance.
        frontlinesMap = ai.InitFrontlinesStrength(borderLine, borderThreat, totalThreat, friendlyHexMap, borderThreatMapFuzzy, True)
        frontlinesMap = frontlinesMap.AverageValuesForSameRegime(ai.VAR_FRONTLINE_DEPTH, friendlyHexMap, True, -1)
        frontlinesMap = frontlinesMap.AverageValuesForSameRegime(1, friendlyHexMap, True, -1)

        frontlinesMap.RemoveValuesByMask(borderLine, 0, 1000000)

        Dim nextToFrontline As AIMatrix
        nextToFrontline = New AIMatrix(ai)
        Dim backOfFrontlines As AIMatrix
        backOfFrontlines = New AIMatrix(ai)

        ' Marks own hexes. nextToFrontline is set to 1 where any of the six neighbours has
        ' friendlyHexMap value 2, and backOfFrontlines is set to 1 on every own hex. The
        ' expand-and-add that follows grows backOfFrontlines, and its per-hex values later serve
        ' as each sector's depth.
        For x = 0 To msx
            For y = 0 To msy
                If friendlyHexMap.Value(x, y) = 1 Then
                    tx = 0
                    backOfFrontlines.Value(x, y) = 1
                    For bx = 1 To 6
                        Dim tempHex As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, 0, bx)
                        If tempHex.onmap Then
                            If friendlyHexMap.Value(tempHex.x, tempHex.y) = 2 Then
                                nextToFrontline.Value(x, y) = 1
                            End If
                        End If
                    Next
                End If
            Next
        Next

        backOfFrontlines.ExpandAndAddValueForAnyRegime(999, True, 9999, False)

        ' Spreads the seeded ids outward with three expansions (3, 2, then 10).
        ' borderThreatMapOrig keeps this spread map as the snapshot that joining areas are
        ' restored from.
        centerStackUnit.ExpandValueForAnyRegime(3, -1, False)
        centerStackUnit.ExpandValueForAnyRegime(2, -1, False)
        centerStackUnit.ExpandValueForAnyRegime(10, -1, False)

        Dim borderThreatMapOrig As AIMatrix
        borderThreatMapOrig = centerStackUnit.Clone

        ' Sets centerStackUnit to 0 wherever nextToFrontline is 0. From here until growth, a
        ' sector consists only of hexes next to a hex of friendlyHexMap value 2.
        centerStackUnit.SetAllValuesToWithMask(0, nextToFrontline, 0)

        Dim totalThreatList As SimpleList
        totalThreatList = New SimpleList
        Dim joiningAreaList As SimpleList
        joiningAreaList = New SimpleList
        Dim borderThreatBorderList As SimpleList
        borderThreatBorderList = New SimpleList

        ' Adds weight 1 to a sector's totalThreatList entry for each of its remaining hexes. Every
        ' ordered pair of different sectors that touch goes into borderThreatBorderList, with the
        ' hex's sector as Id and the neighbour's sector as Data1.
        For x = 0 To msx
            For y = 0 To msy

                If centerStackUnit.Value(x, y) > 0 Then
                    totalThreatList.AddWeight(centerStackUnit.Value(x, y), 1, 0, 0, 0, 0, 0, True, False, False)
                    For bx = 1 To 6
                        Dim tempHex As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, 0, bx)
                        If tempHex.onmap AndAlso (centerStackUnit.Value(tempHex.x, tempHex.y) > 0 And centerStackUnit.Value(tempHex.x, tempHex.y) <> centerStackUnit.Value(x, y)) Then
                            borderThreatBorderList.AddWeight(centerStackUnit.Value(x, y), 1, centerStackUnit.Value(tempHex.x, tempHex.y), 0, 0, 0, 0, True, True, False)
                        End If
                    Next
                End If
            Next
        Next

        'min utp...
        Dim mutp As Integer = 4

        'min utp for single-hex...
        Dim minSingleHexUtp As Integer = Math.Ceiling(totalThreatList.totalWeight / Math.Max(1, totalThreatList.Counter + 1))
        ' minSingleHexUtp is the average hex count per sector, rounded up. Math.Max keeps the
        ' divisor at 1 when the list is empty (Counter -1). mutp is a third of that average,
        ' rounded up, and never below 1. Example: 60 hexes over 5 sectors gives 12, so mutp = 4.
        mutp = Math.Ceiling(minSingleHexUtp / 3)
        If mutp < 1 Then mutp = 1

        ' Collects joining areas: sector ids that appear in the snapshot on a hex that is now
        ' unclaimed but have no totalThreatList entry. These are sectors left with no front hex
        ' after the cut.
        For x = 0 To msx
            For y = 0 To msy

                If centerStackUnit.Value(x, y) < 1 And borderThreatMapOrig.Value(x, y) > 0 Then
                    If totalThreatList.FindNr(borderThreatMapOrig.Value(x, y), -1, -1, -1, -1, -1) = -1 Then
                        joiningAreaList.AddWeight(borderThreatMapOrig.Value(x, y), 1, 0, 0, 0, 0, 0, True, False, False)
                    End If

                End If
            Next
        Next

        Dim dsy As Integer
        Dim area1 As Integer
        Dim area2 As Integer
        ' First merge pass. The absorbed entry's Data5 receives the survivor's id, and any entry
        ' whose Data5 pointed at the absorbed id is redirected to it. Data5 therefore names a
        ' sector that is still live at that moment.
        If blockJoiningAreas = False Then
            For x = 0 To totalThreatList.Counter
                ' Only sectors with at most mutp front hexes merge here. Weight -2 marks an entry
                ' already absorbed, so the > -1 tests skip it, and x stops once it is absorbed.
                If totalThreatList.Weight(x) <= mutp And totalThreatList.Weight(x) > -1 Then
                    For y = 0 To totalThreatList.Counter
                        If totalThreatList.Weight(y) <= mutp And totalThreatList.Weight(y) > -1 And totalThreatList.Weight(x) > -1 Then
                            If x <> y Then
                                ' Adjacency is tested in both orders against
                                ' borderThreatBorderList, which holds the pairs recorded from the
                                ' cut map.
                                If borderThreatBorderList.FindNr(totalThreatList.Id(x), totalThreatList.Id(y), -1, -1, -1, -1) > -1 Or borderThreatBorderList.FindNr(totalThreatList.Id(y), totalThreatList.Id(x), -1, -1, -1, -1) > -1 Then
                                    area1 = 0
                                    area2 = 0
                                    ' The sector with the larger totalSum keeps its id and takes
                                    ' the other sector's hex count; on a tie, Id(x) wins. Example:
                                    ' x with weight 2 and totalSum 50 beside y with weight 3 and
                                    ' totalSum 80 leaves y at weight 5 and x at -2, with Data5 =
                                    ' Id(y).
                                    If totalSum(totalThreatList.Id(x)) >= totalSum(totalThreatList.Id(y)) Then
                                        area1 = totalThreatList.Id(x)
                                        area2 = totalThreatList.Id(y)
                                        totalThreatList.Weight(x) += totalThreatList.Weight(y)
                                        totalThreatList.Weight(y) = -2
                                        totalThreatList.Data5(y) = area1
                                        For dsy = 0 To totalThreatList.Counter
                                            If totalThreatList.Data5(dsy) = area2 Then
                                                totalThreatList.Data5(dsy) = area1
                                            End If
                                        Next

                                    Else
                                        area1 = totalThreatList.Id(y)
                                        area2 = totalThreatList.Id(x)
                                        totalThreatList.Weight(y) += totalThreatList.Weight(x)
                                        totalThreatList.Weight(x) = -2
                                        totalThreatList.Data5(x) = area1
                                        For dsy = 0 To totalThreatList.Counter
                                            If totalThreatList.Data5(dsy) = area2 Then
                                                totalThreatList.Data5(dsy) = area1
                                            End If
                                        Next
                                    End If
                                    ' Relabels every hex of the absorbed id with the survivor's
                                    ' id, so the matrix agrees with the list.
                                    centerStackUnit.SetValueXToValueY(area2, area1)

                                End If
                            End If
                        End If
                    Next
                End If
            Next
        End If

        ' borderThreatMap copies the merged front-hex sectors before growth. It is later spread
        ' across the map and read only for the per-sector maximum stored in stackUnitGroupCID.
        borderThreatMap = centerStackUnit.Clone

        ' SortHighSpeed reorders totalThreatList, so from here entries are found by id with FindNr
        ' rather than by position.
        totalThreatList.SortHighSpeed()

        Dim queue As Integer
        ' Growth runs for 40 rounds. Each round re-measures how much unclaimed contact each sector
        ' still has, and sectors weaker than their neighbours grow further. The rounds alternate
        ' between two expansion calls.
        For queue = 1 To 40


            Dim tempList As SimpleList
            tempList = New SimpleList

            Dim ignoreRoadMap As AIMatrix
            ignoreRoadMap = New AIMatrix(ai)

            ' For each sector hex that touches a hex of friendlyHexMap value 2 not yet claimed by
            ' any sector, tempList gets weight 4 if at least one such contact direction has a
            ' road, and weight 1 otherwise. RoadType(bx - 1) is read for the same direction bx
            ' that was passed to HexNeighbour.
            For x = 0 To msx
                For y = 0 To msy

                    If centerStackUnit.Value(x, y) > 0 Then
                        tx = 0
                        ty = 0
                        For bx = 1 To 6
                            Dim tempHex As Coordinate = game.HandyFunctionsObj.HexNeighbour(x, y, 0, bx)
                            If tempHex.onmap AndAlso (friendlyHexMap.Value(tempHex.x, tempHex.y) = 2 And Not centerStackUnit.Value(tempHex.x, tempHex.y) > 0) Then
                                ignoreRoadMap.Value(x, y) = 1
                                tx = 1
                                If data.MapObj(0).HexObj(x, y).RoadType(bx - 1) > -1 Then
                                    ty += 1
                                End If
                            End If
                        Next
                        If tx > 0 Then
                            If ty > 0 Then
                                tempList.AddWeight(centerStackUnit.Value(x, y), 4, 0, 0, 0, 0, 0, True, False, False)
                            Else
                                tempList.AddWeight(centerStackUnit.Value(x, y), 1, 0, 0, 0, 0, 0, True, False, False)
                            End If
                        End If
                    End If

                Next
            Next

            tempList.SortHighSpeed()

            Dim tempid As Integer
            Dim templistNr As Integer
            Dim tempPreferableSize As Integer
            Dim tempExpandDivider As Integer
            Dim canExpandAdd As Boolean
            For x = 0 To tempList.Counter
                tempid = tempList.Id(x)
                templistNr = totalThreatList.FindNr(tempid, -1, -1, -1, -1, -1)
                ' Only entries with a positive totalThreatList weight grow. FindNr is needed
                ' because sorting has moved the entries.
                If totalThreatList.Weight(templistNr) > 0 Then
                    tempPreferableSize = 0
                    ' tempExpandDivider adds one step every ten rounds: rounds 1-9 give 1, rounds
                    ' 10-19 give 2, and round 40 gives 5. canExpandAdd is True on even rounds
                    ' only, since (queue + 2) Mod 2 equals queue Mod 2.
                    tempExpandDivider = 1 + Math.Floor(queue / 10)
                    canExpandAdd = True
                    If (queue + 2) Mod 2 > 0 Then canExpandAdd = False

                    tx = 0
                    ty = 0
                    ' ty becomes the rounded-up average tempList weight of the neighbouring
                    ' sectors that still have contact (weight > 0), and tx counts those
                    ' neighbours. If there is no such neighbour, ty stays 0 and every band below
                    ' fails, giving size 0.
                    For bx = 0 To borderThreatBorderList.counter
                        If borderThreatBorderList.Id(bx) = tempid Then
                            tempy1 = tempList.FindWeight(borderThreatBorderList.Data1(bx), -1, -1, -1, -1, -1)

                            If tempy1 > 0 Then
                                tx += 1
                                ty += tempy1
                            End If
                        End If
                    Next
                    If tx > 0 Then ty = Math.Ceiling(ty / tx)

                    ' The smaller this sector's contact is relative to its neighbours' average,
                    ' the larger tempPreferableSize becomes. Example: ty = 10 and own weight 4
                    ' fails the /3 (3.33) and /2.5 (4) bands and passes /2 (5), giving 3 on odd
                    ' rounds and 2 on even rounds. Between ty/1.2 and ty/1.1, only odd rounds get
                    ' 1.
                    tempy1 = tempList.Weight(x)
                    If tempy1 < ty / 3 Then
                        If canExpandAdd = False Then
                            tempPreferableSize = 4
                        End If
                        If canExpandAdd Then
                            tempPreferableSize = 4
                        End If
                    ElseIf tempy1 < ty / 2.5 Then
                        If canExpandAdd = False Then
                            tempPreferableSize = 3
                        End If
                        If canExpandAdd Then
                            tempPreferableSize = 3
                        End If
                    ElseIf tempy1 < ty / 2 Then
                        If canExpandAdd = False Then
                            tempPreferableSize = 3
                        End If
                        If canExpandAdd Then
                            tempPreferableSize = 2
                        End If
                    ElseIf tempy1 < ty / 1.6 Then
                        If canExpandAdd = False Then
                            tempPreferableSize = 2
                        End If
                        If canExpandAdd Then
                            tempPreferableSize = 1
                        End If
                    ElseIf tempy1 < ty / 1.35 Then
                        If canExpandAdd = False Then
                            tempPreferableSize = 1
                        End If
                        If canExpandAdd Then
                            tempPreferableSize = 1
                        End If
                    ElseIf tempy1 < ty / 1.2 Then
                        If canExpandAdd = False Then
                            tempPreferableSize = 1
                        End If
                        If canExpandAdd Then
                            tempPreferableSize = 1
                        End If
                    ElseIf tempy1 < ty / 1.1 Then
                        If canExpandAdd = False Then
                            tempPreferableSize = 1
                        End If
                    Else
                        tempPreferableSize = 0
                    End If

                    If tempid = 137 Then tx = tx


                    ' Both calls are masked to friendlyHexMap value 2 and receive
                    ' tempExpandDivider + tempPreferableSize - 1 as their step argument. Even
                    ' rounds use the OverRoadOnly variant and odd rounds the specific-value
                    ' variant. Example: round 12 with size 2 passes 3, while rounds 1-9 with size
                    ' 0 pass 0.
                    If canExpandAdd Then
                        centerStackUnit.ExpandValueForAnyRegimeOverRoadOnlyWithMask(friendlyHexMap, 2, 1, tempExpandDivider + tempPreferableSize - 1, tempid)
                    Else
                        centerStackUnit.ExpandSpecificValueForAnyRegimeWithSpecificMask(friendlyHexMap, 2, tempid, tempExpandDivider + tempPreferableSize - 1, True)
                    End If


                End If
            Next
        Next

        ' Spreads borderThreatMap's pre-growth sectors with the same pair of expansions, road
        ' first and then general, that centerStackUnit receives later.
        borderThreatMap.ExpandValueForAnyRegimeOverRoadOnly(1, 999, -1)
        borderThreatMap.ExpandValueForAnyRegime(999, -1, False)

        ' When delegateHigherHQ is set, each unit on an own hex whose historical type is above
        ' autoSetupLevel claims one hex as a new sector with id realBx + 1.
        If game.delegateHigherHQ > 0 Then
            For x = 0 To msx
                For y = 0 To msy
                    If friendlyHexMap.Value(x, y) = 1 AndAlso map.HexObj(x, y).UnitCounter > -1 Then
                        For bx = 0 To map.HexObj(x, y).UnitCounter
                            Dim realBx As Integer = map.HexObj(x, y).UnitList(bx)
                            ty = data.UnitObj(realBx).Historical
                            If ty > -1 Then
                                tz = data.HistoricalUnitObj(ty).Type
                                If tz > autoSetupLevel Then
                                    Dim attachDistList As SimpleList
                                    attachDistList = New SimpleList
                                    ' Candidates are own hexes inside a 19 by 19 box of map
                                    ' coordinates around the unit. A hex qualifies if it is
                                    ' unclaimed or belongs to a sector whose HQ type is at most
                                    ' autoSetupLevel; unclaimed hexes get tempType1 = -1 and so
                                    ' pass.
                                    For by = x - 9 To x + 9
                                        For bz = y - 9 To y + 9
                                            If by >= 0 And bz >= 0 And by <= msx And bz <= msy Then
                                                If friendlyHexMap.Value(by, bz) = 1 Then

                                                    Dim tempUnit1 As Integer
                                                    tempUnit1 = centerStackUnit.Value(by, bz)
                                                    Dim tempType1 As Integer
                                                    tempType1 = -1
                                                    If tempUnit1 > 0 Then
                                                        tx = game.Data.UnitObj(tempUnit1 - 1).Historical
                                                        If tx > -1 Then
                                                            tempType1 = game.Data.HistoricalUnitObj(tx).Type
                                                        End If
                                                    End If
                                                    If tempType1 <= autoSetupLevel Then
                                                        ' The cost is (distance + 1) * 100, cut to a tenth
                                                        ' on the unit's own hex. The own hex therefore costs
                                                        ' 10 and an adjacent hex 200, so the own hex has the
                                                        ' lowest cost whenever it qualifies. The key by *
                                                        ' 1000 + bz identifies the hex, and Data1 and Data2
                                                        ' carry its coordinates.
                                                        tx = (game.HandyFunctionsObj.Distance(x, y, 0, by, bz, 0, 9999) + 1) * 100
                                                        If x = by And y = bz Then
                                                            tx = tx / 10
                                                        End If

                                                        attachDistList.Add((by * 1000) + bz, tx, by, bz, 0, 0, 0, True, False)

                                                    End If
                                                End If
                                            End If
                                        Next
                                    Next

                                    If attachDistList.Counter > -1 Then
                                        attachDistList.SortHighSpeed()
                                        tx = attachDistList.Data1(0)
                                        ty = attachDistList.Data2(0)
                                        ' The chosen hex is overwritten with realBx + 1, and a
                                        ' totalThreatList entry is added with weight 1 and Data1 =
                                        ' 1. Data1 = 1 keeps these entries out of the depth
                                        ' average and out of the second merge pass.
                                        centerStackUnit.Value(tx, ty) = realBx + 1
                                        totalThreatList.Add(realBx + 1, 1, 1, 0, 0, 0, 0, True, False)
                                    End If


                                End If
                            End If

                        Next
                    End If
                Next
            Next
        End If

        ' Spreads every sector value by one more step, including the single-hex claims just
        ' placed.
        centerStackUnit.ExpandValueForAnyRegime(1, -1, False)

        If joiningAreaList.Counter > -1 Then
            For x = 0 To joiningAreaList.Counter
                ' Each joining area becomes a totalThreatList entry with weight 1 and Data2 = 1,
                ' which later forces its stance to 21.
                totalThreatList.AddWeight(joiningAreaList.Id(x), 1, 0, 1, 0, 0, 0, True, False, False)

                For bx = 0 To msx
                    For by = 0 To msy
                        If borderThreatMapOrig.Value(bx, by) = joiningAreaList.Id(x) Then
                            ty = 1
                            If centerStackUnit.Value(bx, by) > 0 Then
                                tempy1 = game.Data.UnitObj(centerStackUnit.Value(bx, by) - 1).Historical
                                If tempy1 > -1 Then
                                    ' Hexes held by units of historical type above 5 keep their
                                    ' current owner. The joining area's other snapshot hexes go
                                    ' back to it.
                                    If game.Data.HistoricalUnitObj(tempy1).Type > 5 Then
                                        ty = 0
                                    End If
                                End If
                            End If

                            If ty = 1 Then
                                tx = borderThreatMapOrig.Value(bx, by)
                                centerStackUnit.Value(bx, by) = tx
                            End If
                        End If

                    Next
                Next
            Next
        End If

        ' Fills the rest of the map with sector ids, along roads first and then generally, before
        ' sector depths are measured.
        centerStackUnit.ExpandValueForAnyRegimeOverRoadOnly(1, 999, -1)
        centerStackUnit.ExpandValueForAnyRegime(999, -1, False)
        ' Three arrays indexed by sector id. stackUnitGroupCID takes the largest backOfFrontlines
        ' value over a sector's hexes in borderThreatMap. stackUnitGroupAverageValue takes the
        ' largest over its hexes in centerStackUnit, so it holds a maximum, not a mean.
        ' stackUnitGroupVP takes the largest VP among the sector's hexes with friendlyHexMap value
        ' 2.
        Dim stackUnitGroupAverageValue(game.Data.UnitCounter + 1) As Integer
        Dim stackUnitGroupCID(game.Data.UnitCounter + 1) As Integer
        Dim stackUnitGroupVP(game.Data.UnitCounter + 1) As Integer
        For x = 0 To msx
            For y = 0 To msy
                If borderThreatMap.Value(x, y) > 0 Then
                    tx = borderThreatMap.Value(x, y)
                    If backOfFrontlines.Value(x, y) > stackUnitGroupCID(borderThreatMap.Value(x, y)) Then
                        stackUnitGroupCID(borderThreatMap.Value(x, y)) = backOfFrontlines.Value(x, y)
                    End If
                End If
            Next
        Next
        For x = 0 To msx
            For y = 0 To msy
                If centerStackUnit.Value(x, y) > 0 Then
                    tx = centerStackUnit.Value(x, y)
                    If backOfFrontlines.Value(x, y) > stackUnitGroupAverageValue(centerStackUnit.Value(x, y)) Then
                        stackUnitGroupAverageValue(centerStackUnit.Value(x, y)) = backOfFrontlines.Value(x, y)
                    End If

                    If friendlyHexMap.Value(x, y) = 2 AndAlso game.Data.MapObj(0).HexObj(x, y).VP > stackUnitGroupVP(centerStackUnit.Value(x, y)) Then
                        stackUnitGroupVP(centerStackUnit.Value(x, y)) = game.Data.MapObj(0).HexObj(x, y).VP
                    End If
                End If
            Next
        Next
        ' The threshold averages stackUnitGroupAverageValue over live entries that are not
        ' higher-HQ claims. It takes a fifth of the rounded-up average, floored at Max(1,
        ' CInt(shorter map side / 20)), then scales by 0.75 with rounding on conversion to
        ' Integer. Example: a shorter side of 80 gives 4 and an average of 30 gives 6, so the
        ' threshold is 6 * 0.75 = 4.5, which banker's rounding turns into 4. With no qualifying
        ' entry, 0.75 rounds to 1.
        tx = 0
        ty = 0
        For bx = 0 To totalThreatList.Counter
            If totalThreatList.Weight(bx) > 0 And totalThreatList.Data1(bx) < 1 Then
                tx += stackUnitGroupAverageValue(totalThreatList.Id(bx))
                ty += 1
            End If
        Next
        Dim removeUnitGroupBelowStackValue As Integer = 1
        If ty > 0 Then removeUnitGroupBelowStackValue = Math.Max(Math.Max(1, CInt(Math.Min(map.MapWidth, map.MapHeight) / 20)), CInt(Math.Ceiling(tx / ty) * 0.2))
        removeUnitGroupBelowStackValue = removeUnitGroupBelowStackValue * 0.75
        ' Sectors with no VP among their hexes of friendlyHexMap value 2 have their depth halved.
        ' This happens after the threshold is computed. Assignment to Integer rounds, so 5 becomes
        ' 2 and 7 becomes 4.
        For bx = 0 To game.Data.UnitCounter + 1
            If stackUnitGroupAverageValue(bx) > 0 AndAlso stackUnitGroupVP(bx) < 1 Then
                stackUnitGroupAverageValue(bx) = stackUnitGroupAverageValue(bx) / 2
            End If
        Next

        If blockJoiningAreas = False Then
            For x = 0 To totalThreatList.Counter
                ' Shallow, non-delegated live sectors merge into one neighbour. The chosen
                ' neighbour is the live one with the lowest front weight * 1000 divided by its
                ' depth; a neighbour already merged away (weight -2) is passed over.
                If totalThreatList.Data1(x) < 1 And totalThreatList.Weight(x) > 0 And stackUnitGroupAverageValue(totalThreatList.Id(x)) < removeUnitGroupBelowStackValue Then
                    area1 = -1
                    area2 = 999999
                    For y = 0 To borderThreatBorderList.counter
                        If borderThreatBorderList.Id(y) = totalThreatList.Id(x) AndAlso totalThreatList.FindData(borderThreatBorderList.Data1(y), 1) < 1 AndAlso totalThreatList.FindWeight(borderThreatBorderList.Data1(y), -1, -1, -1, -1, -1) > -1 Then
                            ' Example: a neighbour with weight 6 and stackUnitGroupCID 3 scores
                            ' 2000, which beats a neighbour with weight 4 and CID 1 at 4000. A
                            ' neighbour whose stackUnitGroupAverageValue is 0 keeps its unscaled
                            ' score.
                            tempy1 = totalThreatList.FindWeight(borderThreatBorderList.Data1(y), -1, -1, -1, -1, -1) * 1000
                            If stackUnitGroupAverageValue(borderThreatBorderList.Data1(y)) > 0 Then
                                tempy1 = tempy1 / stackUnitGroupCID(borderThreatBorderList.Data1(y))
                            End If
                            If tempy1 < area2 Then
                                area2 = tempy1
                                area1 = borderThreatBorderList.Data1(y)
                            End If
                        End If
                    Next

                    ' area1 stays -1 when no neighbour qualifies, and the sector is then left as
                    ' it is.
                    If area1 > 0 Then
                        bx = 0
                        by = 0
                        ' The survivor is again the side with the larger totalSum, and a tie keeps
                        ' Id(x). In this pass the survivor's Weight is left as it was. The loser
                        ' gets -2 and Data5 = survivor id, and entries whose Data5 pointed at the
                        ' loser are redirected to the survivor.
                        If totalSum(totalThreatList.Id(x)) >= totalSum(area1) Then
                            bx = totalThreatList.Id(x)
                            by = area1

                            z = totalThreatList.FindNr(area1, -1, -1, -1, -1, -1)
                            If z > -1 Then
                                totalThreatList.Weight(z) = -2
                                totalThreatList.Data5(z) = bx
                                For tx = 0 To totalThreatList.Counter
                                    If totalThreatList.Data5(tx) = by Then
                                        totalThreatList.Data5(tx) = bx
                                    End If
                                Next
                            End If

                        Else
                            bx = area1
                            by = totalThreatList.Id(x)
                            totalThreatList.Weight(x) = -2
                            totalThreatList.Data5(x) = bx
                            For tx = 0 To totalThreatList.Counter
                                If totalThreatList.Data5(tx) = by Then
                                    totalThreatList.Data5(tx) = bx
                                End If
                            Next
                        End If
                        ' Relabels the loser's hexes with the survivor's id.
                        centerStackUnit.SetValueXToValueY(by, bx)
                    End If

                End If
            Next
        End If

        ' A new sandState replaces the field's previous object. Its sandAreaMatrix is sized to the
        ' map and receives historical IDs below.
        sandState = New SandStateClass
        sandState.Initialize(Me)
        sandState.sandAreaMatrix = New MapMatrix2(map.MapWidth, map.MapHeight)

        sandState.delegateHigherHQ = game.delegateHigherHQ

        Dim centerStackUnitTemp As AIMatrix
        centerStackUnitTemp = New AIMatrix(ai)
        ' Every sector id on the map was created from a unit whose Historical index was checked to
        ' be > -1, whether by seeding, by a higher-HQ claim, or by a joining area restored from
        ' the snapshot. The lookups below therefore index a valid historical unit.
        For x = 0 To msx
            For y = 0 To msy
                If centerStackUnit.Value(x, y) > 0 Then
                    bx = centerStackUnit.Value(x, y)
                    ' Sector ids are translated to historical IDs here. centerStackUnitTemp
                    ' holds these IDs, and they match sar.id in the cleanup below.
                    tx = game.Data.UnitObj(bx - 1).Historical
                    ty = game.Data.HistoricalUnitObj(tx).ID
                    sandState.sandAreaMatrix.Value(x, y) = ty
                    centerStackUnitTemp.Value(x, y) = ty
                End If
            Next
        Next

        Dim nextToFrontlineExpand As AIMatrix
        ' nextToFrontlineExpand sets every positive borderLine value to 1 and then expands and
        ' adds from it. Only its > 0 test is read, to choose which hexes each area samples.
        nextToFrontlineExpand = borderLine.Clone
        nextToFrontlineExpand.SetAllValuesHigherThenXTo(0, 1)
        nextToFrontlineExpand.ExpandAndAddValueForAnyRegime(1, True, 9999, False)

        Dim vpSquaresToConquer As Single = 0
        ' Maps Helper_GetVpPercToConquer to a stance bonus. Each later If overrides the earlier
        ' ones, so the highest threshold reached wins. Example: 37 gives 1.1, -25 gives -0.2, and
        ' any value from -9 to 0 gives 0.
        x = Helper_GetVpPercToConquer()
        If x > 0 Then vpSquaresToConquer = 0.1
        If x >= 5 Then vpSquaresToConquer = 0.25
        If x >= 10 Then vpSquaresToConquer = 0.4
        If x >= 15 Then vpSquaresToConquer = 0.55
        If x >= 20 Then vpSquaresToConquer = 0.7
        If x >= 25 Then vpSquaresToConquer = 0.85
        If x >= 30 Then vpSquaresToConquer = 1.0
        If x >= 35 Then vpSquaresToConquer = 1.1
        If x >= 40 Then vpSquaresToConquer = 1.2
        If x >= 45 Then vpSquaresToConquer = 1.3
        If x >= 50 Then vpSquaresToConquer = 1.35
        If x >= 60 Then vpSquaresToConquer = 1.35
        If x >= 70 Then vpSquaresToConquer = 1.4
        If x >= 80 Then vpSquaresToConquer = 1.45
        If x >= 90 Then vpSquaresToConquer = 1.5

        If x <= -10 Then vpSquaresToConquer = -0.1
        If x <= -20 Then vpSquaresToConquer = -0.2
        If x <= -30 Then vpSquaresToConquer = -0.3
        If x <= -40 Then vpSquaresToConquer = -0.4
        If x <= -50 Then vpSquaresToConquer = -0.5
        If x <= -60 Then vpSquaresToConquer = -0.6
        If x <= -70 Then vpSquaresToConquer = -0.7
        If x <= -80 Then vpSquaresToConquer = -0.8

        ' Queue 1 builds a new area for every live entry. Queue 2 revisits merged entries (-2) and
        ' hands their HQ's units to the area that absorbed them. Queue 2 relies on queue 1 having
        ' overwritten each live entry's Data5 with its area's historical ID.
        For queue = 1 To 2 'given one final chance to grab unit group that was cancelled out in the previous step
            For x = 0 To totalThreatList.Counter
                ' And binds tighter than Or, so the test reads (weight > 0 And queue = 1) Or
                ' (weight = -2 And queue = 2).
                If totalThreatList.Weight(x) > 0 And queue = 1 Or totalThreatList.Weight(x) = -2 And queue = 2 Then
                    y = totalThreatList.Id(x) - 1
                    Dim sar As SandAreaClass
                    If totalThreatList.Weight(x) > 0 Then
                        sar = New SandAreaClass

                        area1 = -1
                        area2 = -1
                        tx = 0
                        Dim tempAreaName As String = ""
                        Dim frontlineAverageSum As Integer = 0
                        Dim frontlineAverageNr As Integer = 0
                        ' Scans the sector's hexes that have friendlyHexMap value 2 and a positive
                        ' nextToFrontlineExpand. Positive frontlinesMap values are averaged. Hexes
                        ' with a location compete on the score VP * 20 + 1 + Max(0, cityLevel *
                        ' 2), and area1, area2 keep the best one. Example: a VP 2 hex in a level 3
                        ' city scores 47.
                        For bx = 0 To msx
                            For by = 0 To msy
                                If centerStackUnit.Value(bx, by) = y + 1 Then
                                    If nextToFrontlineExpand.Value(bx, by) > 0 And friendlyHexMap.Value(bx, by) = 2 Then
                                        If frontlinesMap.Value(bx, by) > 0 Then
                                            frontlineAverageSum += frontlinesMap.Value(bx, by)
                                            frontlineAverageNr += 1
                                        End If
                                        ty = map.HexObj(bx, by).VP * 20
                                        If map.HexObj(bx, by).Location > -1 Then
                                            ty += 1
                                            tz = data.LocObj(map.HexObj(bx, by).Location).Type
                                            ty += Math.Max(0, game.Data.LocTypeObj(tz).cityLevel * 2)
                                            If ty > tx Then
                                                tx = ty
                                                area1 = bx
                                                area2 = by
                                                tempAreaName = data.LocObj(map.HexObj(bx, by).Location).Name
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Next

                        ' The frontline average plus vpSquaresToConquer sets the stance: >= 4.8
                        ' gives 1, >= 4.3 gives 2, >= 3.8 gives 3, and the 3.3 and 2.9 bands give
                        ' 3 and 4 only when the bonus is positive; anything else gives 5. Example:
                        ' an average of 3.5 with bonus 0.1 gives 3.6 and stance 3, but with bonus
                        ' 0 it gives stance 5. An area with no sampled hexes gets stance 1.
                        Dim frontlineStanceValue As Single = 3
                        If frontlineAverageNr > 0 Then
                            frontlineStanceValue = frontlineAverageSum / frontlineAverageNr
                            frontlineStanceValue += vpSquaresToConquer
                            If frontlineStanceValue >= 4.8 Then
                                sar.stance = 1
                            ElseIf frontlineStanceValue >= 4.3F Then
                                sar.stance = 2
                            ElseIf frontlineStanceValue >= 3.8F Then
                                sar.stance = 3
                            ElseIf frontlineStanceValue >= 3.3F And vpSquaresToConquer > 0F Then
                                sar.stance = 3
                            ElseIf frontlineStanceValue >= 2.9F And vpSquaresToConquer > 0F Then
                                sar.stance = 4
                            Else
                                sar.stance = 5
                            End If
                        Else
                            sar.stance = 1
                        End If
                        ' A joining area gets stance 21, whatever band it reached.
                        If totalThreatList.Data2(x) = 1 Then sar.stance = 21

                        If area1 = -1 Then tempAreaName = "Area #" & game.Data.HistoricalUnitObj(game.Data.UnitObj(y).Historical).ID.ToString

                        ' The area takes its id and level from the historical unit of HQ y, so
                        ' sar.id matches the values written into sandAreaMatrix and
                        ' centerStackUnitTemp.
                        sar.id = game.Data.HistoricalUnitObj(game.Data.UnitObj(y).Historical).ID
                        sar.level = game.Data.HistoricalUnitObj(game.Data.UnitObj(y).Historical).Type

                        sar.name = game.Data.UnitObj(y).Name
                        sar.shortname = game.Data.HistoricalUnitObj(game.Data.UnitObj(y).Historical).CounterString
                        sar.red = game.Data.UnitObj(y).Red
                        sar.green = game.Data.UnitObj(y).Green
                        sar.blue = game.Data.UnitObj(y).Blue
                        ' An HQ type above 5 also forces stance 21, overriding the band.
                        If sar.level > 5 Then sar.stance = 21
                    End If

                    If totalThreatList.Weight(x) = -2 Then
                        ' For a merged entry, Data5 names the absorbing sector id. FindNr finds
                        ' that entry, and its Data5, by now the absorber's historical ID from
                        ' queue 1, locates the area. If the absorber is not found, sar is Nothing
                        ' and no units are added.
                        tx = totalThreatList.FindNr(totalThreatList.Data5(x), -1, -1, -1, -1, -1)
                        If tx > -1 Then
                            sar = sandState.FindArea(totalThreatList.Data5(tx))
                            tx = tx
                        Else
                            sar = Nothing
                        End If
                    End If

                    If IsNothing(sar) = False Then
                        ' Only units of the current regime that have a historical unit, have
                        ' PreDef = -1 and have a historical type equal to sar.level are considered
                        ' as the area's HQ. Of these, only bx = y, the entry's own HQ, goes on to
                        ' add units.
                        For bx = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(bx).Regime = game.Data.Turn Then
                                If game.Data.UnitObj(bx).Historical > -1 And game.Data.UnitObj(bx).PreDef = -1 Then
                                    ty = game.Data.UnitObj(bx).Historical
                                    If game.Data.HistoricalUnitObj(ty).Type = sar.level Then

                                        Dim tempHqNrList As SimpleList
                                        tempHqNrList = New SimpleList
                                        For by = 0 To game.Data.UnitCounter
                                            If game.Data.UnitObj(by).Regime = game.Data.Turn Then
                                                If game.Data.UnitObj(by).Historical > -1 And game.Data.UnitObj(by).PreDef = -1 And game.Data.UnitObj(by).X > -1 Then
                                                    If game.Data.UnitObj(by).HQ = bx Or by = bx Then
                                                        area1 = game.Data.UnitObj(by).X
                                                        area2 = game.Data.UnitObj(by).Y
                                                        tx = centerStackUnit.Value(area1, area2)
                                                        tempHqNrList.AddWeight(tx, game.Data.UnitObj(by).TempUnitPowerAbs, 0, 0, 0, 0, 0, True, False, False)
                                                    End If
                                                End If
                                            End If
                                        Next
                                        tempHqNrList.ReverseSortHighSpeed(False)
                                        tz = tempHqNrList.Id(0)

                                        area1 = game.Data.UnitObj(bx).X
                                        area2 = game.Data.UnitObj(bx).Y
                                        If area1 > -1 Then tx = centerStackUnit.Value(area1, area2)

                                        If tx <> tz Then tx = tx

                                        ' Adds every placed unit (X > -1) that has a historical
                                        ' unit and PreDef = -1 and lies in bx's HQ chain, plus bx
                                        ' itself. For HQ types above 5, only bx and its direct
                                        ' subordinates that are not HQs are added. Units are
                                        ' stored by historical ID and HistoricalSubPart.
                                        If bx = y Then
                                            For tz = 0 To game.Data.UnitCounter
                                                If game.Data.UnitObj(tz).Historical > -1 And game.Data.UnitObj(tz).PreDef = -1 Then

                                                    If game.Data.UnitObj(tz).X > -1 Then
                                                        If game.HandyFunctionsObj.IsUnitInHQChain(tz, bx) = True OrElse tz = bx Then
                                                            Dim add As Boolean = True
                                                            If sar.level > 5 Then
                                                                If Not (game.Data.UnitObj(tz).HQ = bx OrElse tz = bx) Then add = False
                                                                If game.Data.UnitObj(tz).IsHQ = True AndAlso tz <> bx Then add = False
                                                            End If
                                                            If add = True Then
                                                                ty = game.Data.HistoricalUnitObj(game.Data.UnitObj(tz).Historical).ID
                                                                tempy1 = game.Data.UnitObj(tz).HistoricalSubPart
                                                                sar.AddUnit(ty, tempy1)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next


                                        End If

                                    End If
                                End If
                            End If
                        Next
                    End If
                    ' Only new areas are stored. Data5 receives the area's historical ID so that
                    ' queue 2 can find it.
                    If totalThreatList.Weight(x) > 0 Then
                        totalThreatList.Data5(x) = sar.id
                        sandState.AddArea(sar)
                    End If
                End If
            Next
        Next

        ' Areas that received no units (unitCounter = -1) are removed, and their hexes are cleared
        ' in both centerStackUnit and centerStackUnitTemp. The loop counts down from the last
        ' index, so entries not yet visited sit below any removed one.
        For x = sandState.sandAreaCounter To 0 Step -1
            If sandState.sandArea(x).unitCounter = -1 Then
                For bx = 0 To msx
                    For by = 0 To msy
                        If centerStackUnitTemp.Value(bx, by) = sandState.sandArea(x).id Then
                            centerStackUnit.Value(bx, by) = 0
                            centerStackUnitTemp.Value(bx, by) = 0
                        End If
                    Next
                Next
                sandState.RemoveArea(sandState.sandArea(x).id)
            End If
        Next

        ' autoAddObjectviesToArea receives the final areas and the historical-ID hex map, with the
        ' emptied areas already cleared.
        autoAddObjectviesToArea(sandState, centerStackUnitTemp, friendlyHexMap)

    End Sub

End Class
