' Builds the per-turn target marker lists for the operational group, writes debug images and text
' logs, and tidies shared game state when the AI finishes. AddMarkers first flags hexes holding
' the group's units by category, ranks own airfields, then makes two passes over the map: occupied
' hexes first, then a second pass that may add markers only where the first left none.
' AddExtraMarkers reads the lists AddMarkers created, so it must run after it. Screenshot draws an
' integer matrix over a hex grid and saves it as a JPEG under logs. CloseAI stores the narrow area
' matrix on the regime, clears temporary fields and flushes both buffered logs.
Partial Public Class NewAIClass



    Public Sub AddMarkers()
        'Add heading markers

        Dim i As Integer
        Dim t As Integer
        Dim cTempT As Integer
        Dim ty As Integer
        Dim ii As Integer
        Dim x As Integer
        Dim y As Integer
        Dim z As Integer
        Dim xx As Integer
        Dim yy As Integer
        Dim tTempArea As Integer
        Dim Needed As Integer
        Dim xy As Coordinate
        Dim tList As SimpleList
        Dim tValue As Integer
        Dim TempCounter As Integer
        Dim tNumber As Integer
        Dim hqID As Integer
        Dim xy2 As Coordinate
        Dim MarkerDrawn(,) As Integer
        Dim ArtMarkerDrawn(,) As Integer
        Dim AirMarkerDrawn(,) As Integer
        Dim Area() As Boolean
        Dim tAverageCoord As Coordinate
        Dim TempAP As Integer
        Dim tbuilder As Integer

        Dim AirFieldCount As Integer
        Dim AirType5 As Integer
        Dim Temp5(,) As Integer
        Dim Temp5Art(,) As Integer
        Dim Temp5Air(,) As Integer

        Dim tAreaCount As Integer

        ' VB ReDim takes upper bounds, so each grid has indices 0..MapWidth by 0..MapHeight,
        ' matching every map loop below. The Drawn grids count markers already placed per hex so
        ' later steps can skip hexes that have one.
        ReDim MarkerDrawn(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim ArtMarkerDrawn(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim AirMarkerDrawn(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim Temp5(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim Temp5Art(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim Temp5Air(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        ' tList is local and holds the ranked candidate airfields. The four marker lists are
        ' fields and are replaced on every call, so earlier markers are dropped.
        tList = New SimpleList
        MarkerList = New SimpleList
        ArtMarkerList = New SimpleList
        AirMarkerList = New SimpleList
        EngineerMarkerList = New SimpleList

        ' The group's average unit position is the origin for the airfield distance weights below.
        tAverageCoord = GetAverageCorpsUnitCoord(OpGroup, -1, False)

        If Me.MoveAndAttackRound = 1 Then
        End If

        ' hqID is checked against -1 before the airfield search reads the HQ's area orders.
        hqID = GetGroupHQ(OpGroup)
        tNumber = 30

        'Getting unit positions by category
        For t = 1 To MoveMatrixCounter
            If game.Data.UnitObj(MoveMatrixUnit(t)).TempCategory = 1 Then
                Temp5(game.Data.UnitObj(MoveMatrixUnit(t)).x, game.Data.UnitObj(MoveMatrixUnit(t)).y) = 1
            ElseIf game.Data.UnitObj(MoveMatrixUnit(t)).TempCategory = 2 Then
                Temp5Art(game.Data.UnitObj(MoveMatrixUnit(t)).x, game.Data.UnitObj(MoveMatrixUnit(t)).y) = 1
                AirFieldCount += 1
            ElseIf game.Data.UnitObj(MoveMatrixUnit(t)).TempCategory = 5 Then 'Transport
                Temp5Art(game.Data.UnitObj(MoveMatrixUnit(t)).x, game.Data.UnitObj(MoveMatrixUnit(t)).y) = 1
            ElseIf game.Data.UnitObj(MoveMatrixUnit(t)).TempCategory = 3 Then 'Air
                Temp5Air(game.Data.UnitObj(MoveMatrixUnit(t)).x, game.Data.UnitObj(MoveMatrixUnit(t)).y) = 1
                AirType5 += 1
            End If
        Next

        t = 0
        If AirType5 > 0 Then
            If hqID > -1 Then
                ' Area(a) becomes True for every area that borders the HQ's chosen area. It is
                ' indexed directly by area number, so it holds areas 0..999.
                ReDim Area(999)
                tAreaCount = -1
                ' The later assignments win, so a fallback order overrides a defend order, which
                ' overrides an attack order. With none set, tTempArea keeps its Integer default of
                ' 0.
                If game.Data.UnitObj(hqID).AIAttack > -1 Then tTempArea = game.Data.UnitObj(hqID).AIAttack
                If game.Data.UnitObj(hqID).AIDefend > -1 Then tTempArea = game.Data.UnitObj(hqID).AIDefend
                If game.Data.UnitObj(hqID).AIFallback > -1 Then tTempArea = game.Data.UnitObj(hqID).AIFallback
                If tTempArea > -1 Then
                    'Getting all the areas that are around the selected area
                    'For all areas
                    For t = 0 To AreaCount
                        If AreaBorder(tTempArea, t) > 0 Then
                            tAreaCount += 1
                            Area(t) = True
                        End If
                    Next
                End If
                t = 0
                ' Every own-regime airfield hex is scanned, and z = 1 marks it eligible. It
                ' qualifies by lying in the HQ's attack, defend or fallback area, by holding own
                ' air units, by bordering the chosen area, or by being within two area steps of
                ' the defend area.
                For x = 0 To game.Data.MapObj(0).MapWidth
                    For y = 0 To game.Data.MapObj(0).MapHeight
                        z = 0
                        If game.HandyFunctionsObj.IsHexAirfield(x, y, 0) = True And GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) = GetGameDataTurn() Then
                            If GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) = GetGameDataTurn() Then
                                'If area = defend or attack area
                                If AreaMatrixNarrow(x, y) = game.Data.UnitObj(hqID).AIDefend Then z = 1
                                If AreaMatrixNarrow(x, y) = game.Data.UnitObj(hqID).AIAttack Then z = 1
                                If AreaMatrixNarrow(x, y) = game.Data.UnitObj(hqID).AIFallback Then z = 1
                                'or own air units there
                                If Temp5Air(x, y) > 0 Then z = 1
                                'or is part of interconnecting area
                                If AreaMatrixNarrow(x, y) > -1 Then
                                    If Area(AreaMatrixNarrow(x, y)) = True Then z = 1
                                End If

                                ' A hex outside every area loses the area-based eligibility. It
                                ' can still pass the test below if own air units sit there.
                                If AreaMatrixNarrow(x, y) < 0 Then z = 0 'No area

                                ' This uses > 0 rather than > -1, so area 0 never gains
                                ' eligibility through the step distance.
                                If AreaMatrixNarrow(x, y) > 0 And game.Data.UnitObj(hqID).AIDefend > -1 Then
                                    If AreaSteps(AreaMatrixNarrow(x, y), game.Data.UnitObj(hqID).AIDefend) <= 2 Then
                                        z = 1
                                    End If
                                End If


                                If z = 1 Or Temp5Air(x, y) > 0 Then
                                    xy = tAverageCoord
                                    ' The weight starts as the distance to the group's average
                                    ' position, raised to at least STRATEGY_MOVEDIVIDER.
                                    tValue = game.HandyFunctionsObj.Distance(x, y, 0, xy.x, xy.y, 0, 9999)

                                    If tValue <= STRATEGY_MOVEDIVIDER Then
                                        tValue = STRATEGY_MOVEDIVIDER
                                    End If

                                    'If the area has enemies then prioritize it
                                    If AreaMatrixNarrow(x, y) > -1 Then
                                        If AreaClosestEnemy(AreaMatrixNarrow(x, y)) < 9 Then
                                            ' A nearby enemy adds (ROLEARMOUR - enemy distance) *
                                            ' 1000. This dwarfs the distance terms, so airfields
                                            ' in areas with close enemies end up grouped by that
                                            ' bonus.
                                            tValue += (ROLEARMOUR - AreaClosestEnemy(AreaMatrixNarrow(x, y))) * 1000
                                        End If
                                    End If

                                    xy = tAverageCoord
                                    If xy.onmap = True Then
                                        ' When the average coordinate is on the map, the distance
                                        ' is added a second time. For example, a distance of 12
                                        ' above the floor gives 24 before any enemy bonus.
                                        tValue += game.HandyFunctionsObj.Distance(x, y, 0, xy.x, xy.y, 0, 9999)
                                    End If

                                    t += 1
                                    tList.Add(t, tValue, x, y, 0, 0, 0, True, False)
                                End If
                            End If
                        End If
                    Next
                Next
            End If

            ' The order after Sort decides which airfields count as best. Entries 0, 1 and 2 are
            ' reused below as the preferred bases for strikes.
            tList.Sort()
            ' Counter is the last index (-1 when empty), so this adds at most six airfields,
            ' indices 0..5, and adds none for an empty list. Each entry has no target (-1, -1) and
            ' is weighted by the hex score.
            For t = 0 To System.Math.Min(5, tList.Counter)
                TempCounter += 1
                TempAP = GetTscore(tList.Data1(t), tList.Data2(t), -1, False, False)
                AirMarkerList.Add(TempCounter, 1, tList.Data1(t), tList.Data2(t), -1, -1, TempAP, True, False)
            Next
        End If

        'Engineers
        If CorpsEngineer(OpGroup) = True Then
            For xx = 0 To game.Data.MapObj(0).MapWidth
                For yy = 0 To game.Data.MapObj(0).MapHeight
                    t = 0
                    If SupplyMatrix(xx, yy) = OpGroup And SupplyMatrixDistance(xx, yy) = 0 Then t = 1
                    If AdvanceAxisMatrix(xx, yy) >= 0 Then t = 1
                    If t = 1 Then
                        ' Neighbour direction z + 1 matches side index z of the road, river and
                        ' bridge arrays. A side with both a road and a river but no bridge gives a
                        ' type 6 marker from the hex to that neighbour, with a fixed weight of
                        ' 100.
                        For z = 0 To 5
                            xy = game.HandyFunctionsObj.HexNeighbour(xx, yy, 0, z + 1)
                            If xy.onmap = True Then
                                If game.Data.MapObj(0).HexObj(xx, yy).RoadType(z) > -1 And game.Data.MapObj(0).HexObj(xx, yy).RiverType(z) > -1 Then
                                    If game.Data.MapObj(0).HexObj(xx, yy).Bridge(z) = False Then 'Room fo bridges
                                        'Check supply
                                        t = 0
                                        If SupplyMatrix(xx, yy) = OpGroup And SupplyMatrixDistance(xx, yy) = 0 Then t = 1
                                        If AdvanceAxisMatrix(xx, yy) >= 0 Then t = 1
                                        If t = 1 Then
                                            TempCounter += 1
                                            EngineerMarkerList.Add(TempCounter, 6, xx, yy, xy.x, xy.y, 100, True, False)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        End If

        ' Pass 0 handles occupied hexes and fills MarkerDrawn and ArtMarkerDrawn. In pass 1 the
        ' first condition is always false, so every qualifying hex, occupied or empty, takes the
        ' second branch and is checked against what pass 0 drew.
        For ii = 0 To 1
            For xx = 0 To game.Data.MapObj(0).MapWidth
                For yy = 0 To game.Data.MapObj(0).MapHeight
                    If xx = 49 And yy = 33 Then
                        xx = xx
                    End If
                    ' A hex is considered when it is a bottleneck, lies in tArea, or holds any of
                    ' the group's units by category.
                    If BottleNeckMatrix(xx, yy) > 0 Or tArea(xx, yy) > 0 Or Temp5(xx, yy) > 0 Or Temp5Art(xx, yy) > 0 Or Temp5Air(xx, yy) > 0 Then
                        If game.Data.MapObj(0).HexObj(xx, yy).UnitCounter > -1 And ii = 0 Then
                            If game.HandyFunctionsObj.IsHostileNotSelf2(game.Data.Turn, game.Data.MapObj(0).HexObj(xx, yy).Regime) = True Then
                                'Add target
                                'Add air markers
                                If tList.Counter > -1 Then
                                    ' With MaxRecon above 0, the target is tied to up to three
                                    ' top-ranked airfields, one entry each, and all three carry
                                    ' the same target score. AirMarkerDrawn is counted at the
                                    ' target hex here.
                                    If game.Data.MapObj(0).HexObj(xx, yy).MaxRecon > 0 Then
                                        TempCounter += 1
                                        TempAP = GetTscore(xx, yy, -1, False, False)
                                        AirMarkerList.Add(TempCounter, 1, tList.Data1(0), tList.Data2(0), xx, yy, TempAP, True, False)
                                        If tList.Counter > 0 Then
                                            TempCounter += 1
                                            AirMarkerList.Add(TempCounter, 1, tList.Data1(1), tList.Data2(1), xx, yy, TempAP, True, False)
                                        End If
                                        If tList.Counter > 1 Then
                                            TempCounter += 1
                                            AirMarkerList.Add(TempCounter, 1, tList.Data1(2), tList.Data2(2), xx, yy, TempAP, True, False)
                                        End If
                                        AirMarkerDrawn(xx, yy) += 1
                                    Else 'Invisible so assign closest unit to it
                                        ' Here the counter is indexed by the best airfield's own
                                        ' coordinates. Only the first such target adds an
                                        ' untargeted entry for that airfield; later ones see a
                                        ' nonzero count and are skipped.
                                        If AirMarkerDrawn(tList.Data1(0), tList.Data2(0)) = 0 Then
                                            TempCounter += 1
                                            TempAP = GetTscore(xx, yy, -1, False, False)
                                            AirMarkerList.Add(TempCounter, 1, tList.Data1(0), tList.Data2(0), -1, -1, TempAP, True, False)
                                            AirMarkerDrawn(tList.Data1(0), tList.Data2(0)) += 1
                                        End If
                                    End If
                                End If

                                ' An attack-from marker is added for each non-sea neighbour that
                                ' is empty or held by the AI's own regime.
                                For i = 1 To 6
                                    xy = game.HandyFunctionsObj.HexNeighbour(xx, yy, 0, i)
                                    If xy.onmap = True Then
                                        If game.Data.MapObj(0).HexObj(xy.x, xy.y).UnitCounter = -1 Or GetRegime(game.Data.MapObj(0).HexObj(xy.x, xy.y).Regime) = GetGameDataTurn() Then
                                            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(xy.x, xy.y).LandscapeType).IsSea = False Then
                                                ' Average of the target's score toward side i - 1
                                                ' and the neighbour's own score, stored in an
                                                ' Integer. For example, (81 + 40) / 2 = 60.5 rounds
                                                ' to 60, since VB rounds halves to even.
                                                TempAP = (GetTscore(xx, yy, i - 1, False, False) + GetTscore(xy.x, xy.y, -1, False, False)) / 2
                                                If TempAP > 0 Then
                                                    TempCounter += 1
                                                    ' Both lists store the neighbour as the origin and
                                                    ' the hostile hex as the target. The Drawn counts go
                                                    ' to the target hex. Artillery gets 0.66 of the
                                                    ' weight, so 60 becomes 39.6.
                                                    MarkerList.Add(TempCounter, 1, xy.x, xy.y, xx, yy, TempAP, True, False)
                                                    MarkerDrawn(xx, yy) += 1
                                                    ArtMarkerList.Add(TempCounter, 1, xy.x, xy.y, xx, yy, TempAP * 0.66, True, False)
                                                    ArtMarkerDrawn(xx, yy) += 1
                                                    TempAP = GetTscore(xx, yy, i - 1, False, False)
                                                    If AirFieldCount > 0 Then
                                                        ' Artillery positions are hexes two steps from the
                                                        ' target, reached through each attack-from
                                                        ' neighbour. A hex reachable through two neighbours
                                                        ' is added once for each. These entries use the raw
                                                        ' directional score, not the averaged one.
                                                        For x = 1 To 6
                                                            xy2 = game.HandyFunctionsObj.HexNeighbour(xy.x, xy.y, 0, x)
                                                            If xy2.onmap = True Then
                                                                If game.HandyFunctionsObj.Distance(xx, yy, 0, xy2.x, xy2.y, 0, 9999) = 2 Then
                                                                    If GetRegime(game.Data.MapObj(0).HexObj(xy2.x, xy2.y).Regime) = GetGameDataTurn() Or game.Data.MapObj(0).HexObj(xy2.x, xy2.y).UnitCounter = -1 Then
                                                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(xy2.x, xy2.y).LandscapeType).IsSea = False Then
                                                                            TempCounter += 1
                                                                            ArtMarkerList.Add(TempCounter, 1, xy2.x, xy2.y, xx, yy, TempAP, True, False)
                                                                            ArtMarkerDrawn(xy2.x, xy2.y) += 1
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                                xx = xx
                            Else 'Only friendly
                                Needed = game.Data.MapObj(0).HexObj(xx, yy).UnitList(0)
                                ' VB And binds tighter than Or, so this reads as: the group's
                                ' unit, or a unit under the HQ, or the HQ itself, or (air and
                                ' category 1 together), or artillery. Needed is the first unit in
                                ' the hex.
                                If game.Data.UnitObj(Needed).AIGroup = OpGroup Or game.Data.UnitObj(Needed).HQ = hqID Or Needed = hqID Or Temp5Air(xx, yy) > 0 And Temp5(xx, yy) > 0 Or Temp5Art(xx, yy) > 0 Then
                                    TempAP = GetTscore(xx, yy, -1, False, False)
                                    ' Bottlenecks add twice their value. For example, a score of
                                    ' 50 with bottleneck 3 gives 56.
                                    TempAP += BottleNeckMatrix(xx, yy) * 2
                                    If Temp5(xx, yy) > 0 And MarkerDrawn(xx, yy) = 0 Then
                                        TempCounter += 1
                                        MarkerList.Add(TempCounter, 5, xx, yy, -1, -1, TempAP, True, False)
                                        MarkerDrawn(xx, yy) += 1
                                    End If
                                    If Temp5Art(xx, yy) > 0 And ArtMarkerDrawn(xx, yy) = 0 Then
                                        ' Halving here affects only the artillery marker, because
                                        ' the infantry marker was already added. In the example
                                        ' above, 56 becomes 28.
                                        TempAP = TempAP / 2
                                        TempCounter += 1
                                        ArtMarkerList.Add(TempCounter, 5, xx, yy, -1, -1, TempAP, True, False)
                                        ArtMarkerDrawn(xx, yy) += 1
                                    End If
                                End If
                            End If
                        ElseIf ii = 1 Then 'If empty
                            ' cTempT = 1 excludes the hex; tbuilder = 1 forces a type 3 marker.
                            ' Hexes with a location, bridge, road, frontline or bottleneck stay
                            ' eligible without any neighbour test.
                            cTempT = 0
                            tbuilder = 0
                            If game.Data.MapObj(0).HexObj(xx, yy).Location > -1 Or game.HandyFunctionsObj.HasHexBridge(xx, yy, 0) Then
                                cTempT = 0
                            ElseIf game.HandyFunctionsObj.HasHexRoad(xx, yy, 0) Then
                                cTempT = 0
                            ElseIf FrontlineArea(xx, yy) = 1 Then
                                cTempT = 0
                            ElseIf BottleNeckMatrix(xx, yy) > 0 Then
                                cTempT = 0
                            Else
                                cTempT = 0
                                ' Other hexes start excluded when they are landscape type 6 or
                                ' sea. The neighbour scan then decides.
                                If game.Data.MapObj(0).HexObj(xx, yy).LandscapeType = 6 Then cTempT = 1
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(xx, yy).LandscapeType).IsSea = True Then cTempT = 1
                                For i = 1 To 6
                                    xy = game.HandyFunctionsObj.HexNeighbour(xx, yy, 0, i)
                                    If xy.onmap = True Then
                                        ' Under attack style 1, a neighbour with victory points
                                        ' makes the hex eligible and ends the scan, even after an
                                        ' earlier marked neighbour excluded it. Otherwise, any
                                        ' neighbour that already has a marker excludes the hex,
                                        ' which keeps new markers from sitting next to existing
                                        ' ones.
                                        If game.Data.MapObj(0).HexObj(xy.x, xy.y).VP > 0 And game.Data.UnitObj(hqID).AIAttackStyle = 1 Then
                                            cTempT = 0
                                            Exit For
                                        ElseIf MarkerDrawn(xy.x, xy.y) > 0 Then
                                            cTempT = 1
                                            For ty = 1 To 6
                                                xy2 = game.HandyFunctionsObj.HexNeighbour(xy.x, xy.y, 0, ty)
                                                If xy2.onmap = True Then
                                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(xy2.x, xy2.y).LandscapeType).IsSea = False Then
                                                        If MarkerDrawn(xy2.x, xy2.y) > 0 Then
                                                            cTempT = 1
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                Next
                            End If

                            ' The centre hex of the HQ's defend or fallback area is made eligible
                            ' and forced, as long as it has no marker yet.
                            If hqID > -1 Then
                                If game.Data.UnitObj(hqID).AIDefend > -1 Then
                                    If xx = AreaCenter(game.Data.UnitObj(hqID).AIDefend).x And yy = AreaCenter(game.Data.UnitObj(hqID).AIDefend).y And MarkerDrawn(xx, yy) = 0 Then
                                        cTempT = 0
                                        tbuilder = 1
                                    End If
                                End If
                                If game.Data.UnitObj(hqID).AIFallback > -1 Then
                                    If xx = AreaCenter(game.Data.UnitObj(hqID).AIFallback).x And yy = AreaCenter(game.Data.UnitObj(hqID).AIFallback).y And MarkerDrawn(xx, yy) = 0 Then
                                        cTempT = 0
                                        tbuilder = 1
                                    End If
                                End If
                            End If

                            If cTempT = 0 Then
                                ' Empty-hex markers start at half the hex score. A bottleneck both
                                ' forces the marker and adds twice its value, so a score of 30
                                ' with bottleneck 2 gives 15 + 4 = 19.
                                TempAP = GetTscore(xx, yy, -1, False, False) / 2
                                If BottleNeckMatrix(xx, yy) > 0 Then
                                    tbuilder = 1
                                    TempAP += BottleNeckMatrix(xx, yy) * 2
                                End If


                                If xx = 29 And yy = 7 Then
                                    xx = xx
                                End If
                                If TempAP > 0 Then
                                    ' The id advances even when nothing is added, so ids stay
                                    ' unique but can have gaps.
                                    TempCounter += 1
                                    ' Non-hostile hexes get a type 3 marker in both lists, but
                                    ' only if unmarked and either forced or the HQ uses attack
                                    ' style 1.
                                    If game.HandyFunctionsObj.IsHostileNotSelf2(game.Data.Turn, game.Data.MapObj(0).HexObj(xx, yy).Regime) = False Then
                                        If MarkerDrawn(xx, yy) = 0 Then
                                            If tbuilder = 1 Or game.Data.UnitObj(hqID).AIAttackStyle = 1 Then
                                                MarkerList.Add(TempCounter, 3, xx, yy, -1, -1, TempAP, True, False)
                                                MarkerDrawn(xx, yy) += 1
                                                ArtMarkerList.Add(TempCounter, 3, xx, yy, -1, -1, TempAP, True, False)
                                                ArtMarkerDrawn(xx, yy) += 1
                                            End If
                                        End If
                                    Else
                                        ' Hostile hexes get a type 2 marker unless artillery
                                        ' already targets them. Under attack style 3 they also get
                                        ' an artillery copy.
                                        If ArtMarkerDrawn(xx, yy) = 0 Then
                                            MarkerList.Add(TempCounter, 2, xx, yy, -1, -1, TempAP, True, False)
                                            MarkerDrawn(xx, yy) += 1
                                            If game.Data.UnitObj(hqID).AIAttackStyle = 3 Then
                                                ArtMarkerList.Add(TempCounter, 2, xx, yy, -1, -1, TempAP, True, False)
                                                ArtMarkerDrawn(xx, yy) += 1
                                            End If
                                        End If
                                    End If
                                End If


                            End If
                        End If
                    End If
                Next
            Next
        Next
    End Sub
    Public Sub AddExtraMarkers()
        ' Add markers on hexes that the group's units can reach

        Dim tList As SimpleList
        Dim TempCounter As Integer
        Dim x As Integer
        Dim y As Integer
        Dim z As Integer
        Dim i As Integer
        Dim TempTypeObj(,) As Integer
        Dim TempTypeArt(,) As Integer
        Dim TempMarkerY(,) As Integer
        Dim TempAreaY(,) As Integer
        Dim TempAreaY2(,) As Integer
        Dim tTempArea As Integer
        Dim TempMarker(,) As Integer
        Dim unit As Integer

        ReDim TempMarker(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim TempTypeObj(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim TempTypeArt(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim TempMarkerY(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim TempAreaY(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim TempAreaY2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        tList = New SimpleList
        ' Data1 and Data2 are the marker origins, which for attack markers are the attack-from
        ' neighbours. These hexes are never added again below.
        For x = 0 To MarkerList.Counter
            TempMarker(MarkerList.Data1(x), MarkerList.Data2(x)) = 1
        Next
        For x = 0 To ArtMarkerList.Counter
            TempTypeObj(ArtMarkerList.Data1(x), ArtMarkerList.Data2(x)) = 1
        Next

        SetTArea()

        'Adding infantry markers
        TempCounter = 9999
        ' For each category-1 unit, every unmarked hex whose MoveMatrix value for that unit is at
        ' least its lowest AP cost becomes a type 2 infantry marker.
        For i = 1 To MoveMatrixCounter 'None art or air
            unit = MoveMatrixUnit(i)
            If unit > -1 Then
                If game.Data.UnitObj(unit).TempCategory = 1 Then
                    z = game.HandyFunctionsObj.GetLowestAp(unit, False)
                    For x = 0 To game.Data.MapObj(0).MapWidth
                        For y = 0 To game.Data.MapObj(0).MapHeight
                            If TempMarker(x, y) = 0 Then
                                If MoveMatrix(i, x, y) >= z Then
                                    ' The hex is flagged before the score test, so a hex scoring 0
                                    ' or less is skipped for all later units as well.
                                    TempMarker(x, y) = 1
                                    TempCounter += 1
                                    tTempArea = GetTscore(x, y, -1, False, False)
                                    If tTempArea > 0 Then MarkerList.Add(TempCounter, 2, x, y, -1, -1, tTempArea, True, False)
                                End If

                            End If
                        Next
                    Next
                End If
            End If
        Next

        ' Same pass for category-2 units, filling ArtMarkerList. It is seeded from the existing
        ' artillery origins, so it is independent of the infantry flags.
        For i = 1 To MoveMatrixCounter 'Artillery
            unit = MoveMatrixUnit(i)
            If unit > -1 Then
                If game.Data.UnitObj(unit).TempCategory = 2 Then
                    z = game.HandyFunctionsObj.GetLowestAp(unit, False)
                    For x = 0 To game.Data.MapObj(0).MapWidth
                        For y = 0 To game.Data.MapObj(0).MapHeight
                            If TempTypeObj(x, y) = 0 Then
                                If MoveMatrix(i, x, y) >= z Then
                                    TempTypeObj(x, y) = 1
                                    TempCounter += 1
                                    tTempArea = GetTscore(x, y, -1, False, False)
                                    If tTempArea > 0 Then ArtMarkerList.Add(TempCounter, 2, x, y, -1, -1, tTempArea, True, False)
                                End If
                            End If
                        Next
                    Next
                End If
            End If
        Next

    End Sub
    Public Sub Screenshot(typ As Integer, fileextension As String, ByRef tObj(,) As Integer)
        Dim tString As String
        Dim gfx As Drawing.Graphics
        Dim fs As System.IO.FileStream
        Dim bm As Drawing.Bitmap

        'Try to create the file.
        Try
            ' Trim drops the leading space Str puts before non-negative numbers. Type 1 on turn 2
            ' with extension "_a" gives logs/screenshot_typ1_pl2_a.jpg.
            tString = game.AppPath & "logs/screenshot_typ" & Trim(Str(typ)) & "_pl" & Trim(Str(game.Data.Turn)) & fileextension & ".jpg"
            fs = New System.IO.FileStream(tString, System.IO.FileMode.Create)
        Catch
            ' If the name cannot be opened, it is retried once with the suffix "name error". A
            ' second failure is not caught here.
            fileextension = "name error"
            tString = game.AppPath & "logs/screenshot_typ" & Trim(Str(typ)) & "_pl" & Trim(Str(game.Data.Turn)) & fileextension & ".jpg"
            fs = New System.IO.FileStream(tString, System.IO.FileMode.Create)
        End Try

        Try
            ' Each column is 40 px wide and each row 32 px tall. Since MapWidth is the last index,
            ' 40 * MapWidth + 80 leaves one spare column width past the grid.
            bm = New Drawing.Bitmap((game.Data.MapObj(0).MapWidth * 40) + 80, (game.Data.MapObj(0).MapHeight * 32) + 68, Drawing.Imaging.PixelFormat.Format24bppRgb)
            bm.SetResolution(DPIx, DPIy)

            gfx = Drawing.Graphics.FromImage(bm)

            ' Only typ 1 draws anything. Other values save the bitmap with nothing drawn on it.
            If typ = 1 Then
                Using tFont As New Drawing.Font("Times New Roman", 11, Drawing.FontStyle.Bold, Drawing.GraphicsUnit.Pixel)
                    DrawText(gfx, "Matrix", tFont, 10, bm.Height - 15)
                End Using
                Screenshotgrid(gfx)
                Screenshot1(gfx, tObj)
            End If

            ' The graphics object is released before Save so drawing is finished. Setting it to
            ' Nothing keeps the Finally block from disposing it again.
            If IsNothing(gfx) = False Then
                gfx.Dispose()
                gfx = Nothing
            End If

            bm.Save(fs, Drawing.Imaging.ImageFormat.Jpeg)
        Finally
            If IsNothing(gfx) = False Then gfx.Dispose()
            If IsNothing(bm) = False Then bm.Dispose()
            fs.Close()
        End Try
    End Sub
    Public Sub Screenshotgrid(ByRef g As Drawing.Graphics)
        'Draw the hexes
        Dim x As Integer
        Dim y As Integer
        Dim HexTempObj As Drawing.Bitmap
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                HexTempObj = game.CustomBitmapObj.DrawHex(x, y, 0, False, False, False, Nothing, 0, 0, 255, 0, False, True, False, Nothing, False)
                ' Odd columns are drawn 16 px lower, half a row, which gives the offset hex
                ' layout. Screenshot1 uses the same rule to place its numbers.
                If x = 0 Or x Mod 2 = 0 Then
                    DrawScaled(g, HexTempObj, x * 40, y * 32, 40, 32, False)
                    DrawRectangle(g, x * 40, y * 32, 40, 32, 255, 255, 255, 255, 1)
                Else
                    DrawScaled(g, HexTempObj, x * 40, (y * 32) + 16, 40, 32, False)
                    DrawRectangle(g, x * 40, (y * 32) + 16, 40, 32, 255, 255, 255, 255, 1)
                End If
            Next
        Next
    End Sub
    Public Sub Screenshot1(ByRef g As Drawing.Graphics, ByRef tObj(,) As Integer)
        Dim x As Integer
        Dim y As Integer

        Dim TempArea(,) As Integer

        ReDim TempArea(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        Dim tFont As New Drawing.Font("Times New Roman", 13, Drawing.FontStyle.Bold, Drawing.GraphicsUnit.Pixel)
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                ' Values of -1 or lower are skipped, so -1 works as "no value" in the matrix. Str
                ' adds a leading space to non-negative numbers.
                If tObj(x, y) > -1 Then
                    If x = 0 Or x Mod 2 = 0 Then
                        DrawTextOutline(g, Str(tObj(x, y)), tFont, (x * 40) + 2, (y * 32) + 2)
                    Else
                        DrawTextOutline(g, Str(tObj(x, y)), tFont, (x * 40) + 2, (y * 32) + 2 + 16)
                    End If
                End If
            Next
        Next
        tFont.Dispose()

    End Sub
    Public Sub CloseAI()
        Dim x As Integer
        Dim y As Integer
        Dim z As Integer

        'Save the latest AI narrow matrix in memory so they can be compared with another AI    
        game.Data.RegimeObj(GetGameDataTurn()).OldAINarrow(0) = New MapMatrix2(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                If AreaMatrixNarrow(x, y) > RealAreaCount Then 'Only unique areas
                    game.Data.RegimeObj(GetGameDataTurn()).OldAINarrow(0).Value(x, y) = AreaMatrixNarrow(x, y)
                Else
                    game.Data.RegimeObj(GetGameDataTurn()).OldAINarrow(0).Value(x, y) = 0
                End If
                ' The per-hex power temporaries are cleared in the same pass.
                game.Data.MapObj(0).HexObj(x, y).TempPowerAbove = 0
                game.Data.MapObj(0).HexObj(x, y).TempPowerMulti = 0
            Next
        Next
        ' Clear temp variables and selections on screen
        For z = 0 To game.Data.HistoricalUnitCounter
            game.Data.HistoricalUnitObj(z).TempAttack = -1
            game.Data.HistoricalUnitObj(z).TempDefend = -1
            game.Data.HistoricalUnitObj(z).TempStance = -1
            game.Data.HistoricalUnitObj(z).TempTargetX = -1
            game.Data.HistoricalUnitObj(z).TempTargetY = -1
            game.Data.HistoricalUnitObj(z).TempTargetAttackX = -1
            game.Data.HistoricalUnitObj(z).TempTargetAttackY = -1
        Next

        For z = 0 To game.Data.UnitCounter
            game.Data.UnitObj(z).TempUnitSelectable = False
        Next

        game.EditObj.TargetX = -1
        game.EditObj.TargetY = -1

        ' Both logs are flushed last, after the state cleanup.
        WriteLog()
        WriteLog2()
    End Sub
    Public Sub AddLog2(s As String)
        ' The array grows by exactly one slot per call, and ReDim Preserve copies the whole array
        ' each time.
        LogCounter2 += 1
        ReDim Preserve LogTxt2(LogCounter2)
        LogTxt2(LogCounter2) = s
    End Sub
    Public Sub WriteLog2()
        Dim x As Integer

        Dim diskSpace As Integer

        Dim tfile As System.IO.StreamWriter

        ' The drive prefix is everything up to the first colon, so "C:\Game\" gives "C:". A path
        ' without a colon passes an empty string.
        diskSpace = game.HandyFunctionsObj.CheckDiskSpace(Microsoft.VisualBasic.Left(game.AppPath, InStr(game.AppPath, ":")))
        ' Writing is blocked only for a positive result below STRATEGY_MINIMUMEPATURN. A result of
        ' 0 or less does not block it.
        If diskSpace > 0 And diskSpace < STRATEGY_MINIMUMEPATURN Then
            MsgBox("Not of space left to write to disk.")
            Exit Sub
        End If

        ' CreateText overwrites any earlier AItimer.txt, and all entries from 0 to LogCounter2 are
        ' written.
        tfile = System.IO.File.CreateText(game.AppPath & "logs/AItimer.txt")
        For x = 0 To LogCounter2
            tfile.WriteLine(LogTxt2(x))
        Next
        tfile.Close()
    End Sub
    Public Sub AddLog(s As String)
        LogCounter += 1
        ' Growth happens in blocks, so an upper bound of 1000 with LogCounter reaching 1001
        ' becomes 2001. Only indices up to LogCounter are written later.
        If LogTxt.GetUpperBound(0) < LogCounter Then
            ReDim Preserve LogTxt(LogCounter + 1000)
        End If

        LogTxt(LogCounter) = s
    End Sub
    Public Sub WriteLog()
        Dim x As Integer

        Dim diskSpace As Integer

        Dim tfile As System.IO.StreamWriter

        diskSpace = game.HandyFunctionsObj.CheckDiskSpace(Microsoft.VisualBasic.Left(game.AppPath, InStr(game.AppPath, ":")))
        If diskSpace > 0 And diskSpace < STRATEGY_MINIMUMEPATURN Then
            MsgBox("Not of space left to write to disk.")
            Exit Sub
        End If


        ' Str keeps its leading space here, so turn 3 writes "AIlog_ 3.txt". The file is
        ' overwritten on each call for the same turn.
        tfile = System.IO.File.CreateText(game.AppPath & "logs/AIlog_" & Str(game.Data.Turn) & ".txt")
        For x = 0 To LogCounter
            tfile.WriteLine(LogTxt(x))
        Next
        tfile.Close()
    End Sub
End Class
