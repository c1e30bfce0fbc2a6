' Picks map hexes to add as objectives for the AI's sand areas, and separately turns victory
' library variables into a capped percentage. Both objective routines build graded matrices from
' the owner matrix, one seeded from owner value 1 and one from owner value 2. They scan the hexes
' of an area in the area matrix whose graded value lies in a band. Each hex is scored by city
' level, VP, position in the band and road count, and the best is passed to
' SandAreaClass.AddObjective. An objective counts as open while its data1 is below 1.
Partial Public Class SandAIClass

    ''' <summary>
    ''' Adds objectives only to the area with id 1, one pass at a time. It stops when that area's
    ''' open objectives reach the number of qualifying HQs counted below, or when no hex scores
    ''' above zero. A candidate hex must be in area 1, inside an unused HQ zone in thm1, below 100
    ''' in the spacing matrix fm1, and have at least one road. It must also have riverm 0, be owned
    ''' by value 2, and have a tm1 value above 0 and below 15.
    ''' </summary>
    Sub autoAddObjectviesToVirtualArea1(ByRef state As SandStateClass, ByRef areamatrix As AIMatrix, ByRef ownermatrix As AIMatrix)
        Dim c, d As Integer
        Dim v, v1, maxx, maxy, maxValue As Integer
        Dim thv1, th1, th2, thv, printarea2 As Integer
        Dim thvx, thx, thy As Integer
        Dim t1 As SandAreaClass
        Dim printarea1, thok, h2 As Boolean
        Dim tobj As Coordinate
        Dim thcoord As AIMatrix
        Dim tm1, fm1, thm1, thm2, tm2, riverm As AIMatrix
        Dim mX, mY As Integer
        Dim cu, u, cux, cuy As Integer

        mX = map.MapWidth
        mY = map.MapHeight
        ' tm1 is seeded from owner value 1 and tm2 from owner value 2. The scan reads tm1 as a
        ' graded value, and the 15 - tm1 factor gives lower values a higher score, except where
        ' values 1 to 4 are cut back by the divisions.
        tm1 = ownermatrix.Clone
        tm1.SetAllValuesNotValueXTo(0, 1)
        tm1.ExpandAndAddValueForAnyRegime(40, True, 9999, False)
        tm2 = ownermatrix.Clone
        tm2.SetAllValuesNotValueXTo(0, 2)
        tm2.ExpandAndAddValueForAnyRegime(40, True, 9999, False)


        fm1 = New AIMatrix(ai, mX, mY, 0, 0)
        thm2 = New AIMatrix(ai, mX, mY, 0, 0)
        th1 = 8
        ' riverm flags every hex whose area value is 2 or more, then widens those flags with the
        ' expansion. Candidates need riverm 0, so objectives for area 1 stay off hexes of
        ' higher-numbered areas and whatever the expansion adds around them.
        riverm = New AIMatrix(ai, mX, mY, 0, 0)
        For c = 0 To mX
            For d = 0 To mY
                If areamatrix.Value(c, d) >= 2 Then
                    riverm.Value(c, d) = 1
                End If

            Next
        Next
        riverm.ExpandAndAddValueForAnyRegime(0, True, 9999, False)
        'count own hq's

        cu = 0
        ' Each counted HQ writes its own number 1, 2, 3 and so on at its hex. Counted HQs belong
        ' to the regime whose turn it is, are linked to a historical unit of type 5, and have
        ' sandAIGroup below 1. After the expansion, a hex's nonzero value names the HQ zone it
        ' belongs to.
        thm1 = New AIMatrix(ai, mX, mY, 0, 0)
        For cux = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(cux).Regime = game.Data.Turn Then
                If game.Data.UnitObj(cux).IsHQ Then
                    If game.Data.UnitObj(cux).Historical > -1 Then
                        If game.Data.HistoricalUnitObj(game.Data.UnitObj(cux).Historical).Type = 5 Then
                            If game.Data.UnitObj(cux).sandAIGroup < 1 Then
                                cu = cu + 1
                                thm1.Value(game.Data.UnitObj(cux).X, game.Data.UnitObj(cux).Y) = cu

                            End If

                        End If

                    End If

                End If

            End If

        Next
        thm1.ExpandValueForAnyRegime(25, -1, False)
        ' The target is one open objective per counted HQ. For example, three such HQs give th1 =
        ' 3, so an area already holding one open objective can get up to two more.
        th1 = cu * 1


        'mark the objectives of each sand area
        For u = 0 To state.sandAreaCounter
            t1 = state.sandArea(u)
            If t1.id <> 1 Then
                For cu = 0 To t1.objectiveCounter
                    fm1.Value(t1.objective(cu).x, t1.objective(cu).y) = 10
                Next
            End If
        Next
        ' The multiply turns the stamp of 10 into 100, so a stamped objective hex fails the fm1 <
        ' 100 candidate test. Surrounding hexes keep smaller positive values, which later divide
        ' their scores.
        fm1.ExpandValueWithoutConditionsDimishWithOne(99)
        fm1.MultiplyAllValues(10)


        For cux = 0 To state.sandAreaCounter
            t1 = state.sandArea(cux)
            thvx = 0
            For cuy = 0 To t1.objectiveCounter
                If t1.objective(cuy).data1 < 1 Then
                    thvx = thvx + 1
                End If
            Next
            ' Every area except id 1 gets thvx 999, which skips the Do loop, so only area 1
            ' receives objectives here.
            If t1.id <> 1 Then
                thvx = 999
            End If


            ' Each pass adds at most one objective. The loop ends once the open count reaches th1
            ' or a scan finds no hex scoring above zero.
            Do While thvx < th1

                ' These resets run on every pass, so the band is always tm1 above 0 and below 15,
                ' and thok stays True.
                printarea1 = False
                thv = -1
                printarea2 = 1
                If thvx < th1 Then
                    maxValue = 0
                    th2 = 0
                    thv1 = 15
                    If printarea2 = 2 Then
                        th2 = 14
                        thv1 = 30

                    End If
                    'find only highest
                    'if area has unclaimed objectives then wait on the others
                    thok = True
                    If thv > -1 Then
                        If printarea1 = False Then
                            v = tm1.Value(t1.objective(thv).x, t1.objective(thv).y)

                        End If

                        If printarea1 Then
                            v = tm2.Value(t1.objective(thv).x, t1.objective(thv).y)

                        End If
                        If v > th2 And v < thv1 Then
                            thok = False
                        End If
                    End If
                    'do not add new objective to area of older objective has not reached the border yet
                    If thok Then

                        For thx = 0 To mX
                            For thy = 0 To mY
                                ' Hexes already at 100 or more in fm1 are skipped, as are hexes
                                ' whose HQ zone has been zeroed after supplying an objective.
                                If areamatrix.Value(thx, thy) = t1.id And fm1.Value(thx, thy) < 100 And thm1.Value(thx, thy) > 0 Then
                                    h2 = False

                                    If printarea1 = False And tm1.Value(thx, thy) > th2 And tm1.Value(thx, thy) < thv1 Then
                                        h2 = True
                                    End If
                                    If printarea1 = True And tm2.Value(thx, thy) > th2 And tm2.Value(thx, thy) < thv1 Then
                                        h2 = True
                                    End If


                                    If h2 Then
                                        ' area hex required
                                        If game.HandyFunctionsObj.HexRoadCount(thx, thy, 0) > 0 And riverm.Value(thx, thy) = 0 Then
                                            'settlement weighted sum score
                                            If printarea1 = False And ownermatrix.Value(thx, thy) = 2 Then
                                                ' Worked score: take a hex with no location, VP 0,
                                                ' tm1 3, two roads and fm1 0. It gives 1, then 2,
                                                ' then 2 × (15 − 3) = 24, plus 2 roads = 26. Then 26
                                                ' / 1.5 rounds to 17, 17 / 1.33 rounds to 13, and
                                                ' times 10 gives 130.
                                                v = 1


                                                If game.Data.MapObj(0).HexObj(thx, thy).Location > -1 Then
                                                    ' City level adds half its value rounded up here, so
                                                    ' level 3 adds 2. autoAddObjectviesToArea adds the
                                                    ' full level instead.
                                                    v = v + CInt(Math.Ceiling(game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(thx, thy).Location).Type).cityLevel / 2))

                                                End If
                                                v = v * 2
                                                v = v + (game.Data.MapObj(0).HexObj(thx, thy).VP * 5)
                                                v1 = thv1 - tm1.Value(thx, thy)
                                                v = v * v1
                                                v = v + game.HandyFunctionsObj.HexRoadCount(thx, thy, 0)

                                                ' The four tests are cumulative. At tm1 1 the score
                                                ' is divided by 2, 1.75, 1.5 and 1.33 in turn,
                                                ' roughly a factor of 7, while at tm1 4 it is
                                                ' divided only by 1.33.
                                                If tm1.Value(thx, thy) <= 1 Then
                                                    v = CInt(v / 2)
                                                End If
                                                If tm1.Value(thx, thy) <= 2 Then
                                                    v = CInt(v / 1.75)
                                                End If
                                                If tm1.Value(thx, thy) <= 3 Then
                                                    v = CInt(v / 1.5)
                                                End If
                                                If tm1.Value(thx, thy) <= 4 Then
                                                    v = CInt(v / 1.33)
                                                End If
                                                v = v * 10

                                                ' The score is multiplied by 5 / fm1. So fm1 10
                                                ' halves it, fm1 50 leaves a tenth, fm1 5 leaves it
                                                ' unchanged, and fm1 below 5 raises it.
                                                If fm1.Value(thx, thy) > 0 Then
                                                    v = CInt((v * 5) / fm1.Value(thx, thy))
                                                End If

                                                ' Because the test is strictly greater, ties go to
                                                ' the first hex found, scanning x outer and y inner.
                                                If v > maxValue Then
                                                    maxx = thx
                                                    maxy = thy
                                                    maxValue = v
                                                End If

                                            End If
                                            If printarea1 = True And ownermatrix.Value(thx, thy) = 1 Then
                                                v = 1
                                                If game.Data.MapObj(0).HexObj(thx, thy).Location > -1 Then
                                                    v = v + game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(thx, thy).Location).Type).cityLevel
                                                End If
                                                v = v * 2
                                                v = v + (game.Data.MapObj(0).HexObj(thx, thy).VP * 5)
                                                v1 = thv1 - tm2.Value(thx, thy)
                                                v = v * v1
                                                v = v + game.HandyFunctionsObj.HexRoadCount(thx, thy, 0)
                                                If tm2.Value(thx, thy) <= 1 Then
                                                    v = CInt(v / 2)
                                                End If
                                                If tm2.Value(thx, thy) <= 2 Then
                                                    v = CInt(v / 1.75)
                                                End If
                                                If tm2.Value(thx, thy) <= 3 Then
                                                    v = CInt(v / 1.5)
                                                End If
                                                If tm2.Value(thx, thy) <= 4 Then
                                                    v = CInt(v / 1.33)
                                                End If
                                                If fm1.Value(thx, thy) > 0 Then
                                                    v = CInt((v * 5) / fm1.Value(thx, thy))
                                                End If


                                                If v > maxValue Then
                                                    maxx = thx
                                                    maxy = thy
                                                    maxValue = v
                                                End If
                                            End If

                                        End If
                                    End If
                                End If
                            Next
                        Next
                    End If


                    ' A positive best score commits the hex: it becomes an objective of area 1 and
                    ' the open count rises. fm1 gains +100 at that hex plus a new stamped spread,
                    ' so later picks in this loop cannot reuse it and score lower near it.
                    If maxValue > 0 Then
                        fm1.Value(maxx, maxy) = fm1.Value(maxx, maxy) + 100
                        tobj.onmap = True
                        tobj.x = maxx
                        tobj.y = maxy
                        t1.AddObjective(tobj)
                        thvx = thvx + 1
                        thcoord = New AIMatrix(ai, mX, mY, 0, 0)
                        thcoord.Value(maxx, maxy) = 10
                        thcoord.ExpandValueWithoutConditionsDimishWithOne(99)
                        thcoord.MultiplyAllValues(10)
                        fm1.AddValue(thcoord, 1)


                        thm2.Value(maxx, maxy) = 100
                        ' Zeroes every hex that carries the chosen HQ zone's number, so each
                        ' counted HQ yields at most one objective per call.
                        thm1.SetValueXToValueY(thm1.Value(maxx, maxy), 0)

                    Else
                        ' No hex scored above zero, so the area is abandoned even if its open
                        ' count is still below th1. Without this the loop would never end.
                        If printarea2 = 1 Then
                            thvx = 999
                            Exit Do
                        End If
                    End If
                End If
            Loop
        Next




    End Sub

    ''' <summary>
    ''' Gives each area except id 1 that has no open objective up to two new objectives. Pass 1
    ''' takes band values above 0 and below 15; pass 2 takes values above 14 and below 30. Stance 3
    ''' or less scores owner-2 hexes against thm1. Stance above 3 scores owner-1 hexes against
    ''' zerom1 and also divides each score by the hex's distance to the area's unit centre.
    ''' </summary>
    Sub autoAddObjectviesToArea(ByRef state As SandStateClass, ByRef areamatrix As AIMatrix, ByRef ownermatrix As AIMatrix)

        Dim hoofdframeitem2 As Coordinate
        Dim printarea1, thok, hexok As Boolean
        Dim t1 As SandAreaClass
        Dim thm1 As AIMatrix
        Dim thv2 As Integer
        Dim thv3 As Integer
        Dim thx As Integer
        Dim thy As Integer

        Dim zerom1 As AIMatrix

        Dim mX, mY As Integer

        Dim thx1, thy1, hexdist1 As Integer
        Dim thv, v1, v2, uid As Integer
        Dim thvx, thvy, thx3, thy3, psu1, revH As Integer
        Dim hu1, th1, th2, printarea2 As Integer
        Dim k, p As Integer


        mX = map.MapWidth
        mY = map.MapHeight

        ' thm1 is seeded from owner value 1 and zerom1 from owner value 2. Each one selects the
        ' band, and through hexdist1 minus its value it favours lower values.
        thm1 = ownermatrix.Clone
        thm1.SetAllValuesNotValueXTo(0, 1)
        thm1.ExpandAndAddValueForAnyRegime(40, True, 9999, False)
        zerom1 = ownermatrix.Clone


        zerom1.SetAllValuesNotValueXTo(0, 2)
        zerom1.ExpandAndAddValueForAnyRegime(40, True, 9999, False)


        For thvx = 0 To state.sandAreaCounter
            t1 = state.sandArea(thvx)
            thv = 0
            For thvy = 0 To t1.objectiveCounter
                If t1.objective(thvy).data1 < 1 Then
                    thv = thv + 1
                End If
            Next
            If t1.id = 1 Then
                thv = 999
            End If
            ' Area id 1 gets 999, so it is never filled here. An area with even one open objective
            ' is skipped as well.
            If thv = 0 Then
                'AREA HAS NO COMPLETED OBJECTIVES SO KEEP LOOKING
                thx3 = 0
                thy3 = 0
                psu1 = 0
                ' Averages the positions of the area's units that still resolve from historical ID
                ' and subpart to a unit index; units giving hu1 -1 are skipped. For example, units
                ' at x 10 and 13 give 23 / 2 = 11.5, which CInt rounds to 12.
                For thvy = 0 To t1.unitCounter
                    uid = t1.unitListHisID(thvy)
                    p = t1.unitListHisSubPart(thvy)
                    revH = game.HandyFunctionsObj.GetHistoricalUnitByID(uid)
                    hu1 = game.HandyFunctionsObj.GetUnitByHistorical(revH, p)

                    If hu1 > -1 Then
                        thx3 = thx3 + game.Data.UnitObj(hu1).X
                        thy3 = thy3 + game.Data.UnitObj(hu1).Y
                        psu1 = psu1 + 1
                        If t1.level >= 7 Then
                            For k = 1 To 10
                                thx3 = thx3 + game.Data.UnitObj(hu1).X
                                thy3 = thy3 + game.Data.UnitObj(hu1).Y
                                psu1 = psu1 + 1
                            Next
                        End If
                    End If

                Next
                ' If no unit resolved, psu1 stays 0 and the centre stays at 0,0. The distance
                ' division further down is then skipped.
                If psu1 > 0 Then
                    thx3 = CInt(thx3 / psu1)
                    thy3 = CInt(thy3 / psu1)
                End If

                printarea1 = False
                If t1.stance > 3 Then
                    printarea1 = True
                End If
                thv = 0
                thv2 = -1
                For thvy = 0 To t1.objectiveCounter
                    If t1.objective(thvy).data1 < 1 Then
                        thv = thv + 1
                        If thv2 = -1 Then
                            thv2 = thvy
                        End If
                    End If
                Next


                ' th1 is reset on each pass, so each band picks its own best hex. After pass 1
                ' adds an objective, thv is 1, which is still below 2, so pass 2 also runs.
                For printarea2 = 1 To 2
                    If thv < 2 Then
                        th1 = 0
                        th2 = 0
                        hexdist1 = 15
                        If printarea2 = 2 Then
                            th2 = 14
                            hexdist1 = 30
                        End If
                        'find only highest
                        'if area has unclaimed objectives then wait on the others
                        thok = True
                        If thv2 > -1 Then
                            If printarea1 = False Then
                                v1 = thm1.Value(t1.objective(thv2).x, t1.objective(thv2).y)
                            End If
                            If printarea1 Then
                                v1 = zerom1.Value(t1.objective(thv2).x, t1.objective(thv2).y)
                            End If


                            If v1 > th2 And v1 < hexdist1 Then
                                thok = False
                            End If
                        End If
                        'do not add new objective to area of older objective has not reached the border yet
                        If thok Then
                            For thx = 0 To mX
                                For thy = 0 To mY
                                    'if area found
                                    If areamatrix.Value(thx, thy) = t1.id Then
                                        hexok = False
                                        If printarea1 = False And thm1.Value(thx, thy) > th2 And thm1.Value(thx, thy) < hexdist1 Then
                                            hexok = True

                                        End If
                                        If printarea1 = True And zerom1.Value(thx, thy) > th2 And zerom1.Value(thx, thy) < hexdist1 Then
                                            hexok = True
                                        End If
                                        If hexok Then
                                            ' area hex required
                                            If printarea1 = False And ownermatrix.Value(thx, thy) = 2 Then
                                                ' Worked pass-2 score: take city level 2, VP 1, thm1
                                                ' 20 and three roads. 1 + 2 = 3, × 2 = 6, + 5 = 11,
                                                ' × (30 − 20) = 110, + 3 = 113. No division applies
                                                ' because 20 is above 4.
                                                v1 = 1


                                                If game.Data.MapObj(0).HexObj(thx, thy).Location > -1 Then
                                                    v1 = v1 + game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(thx, thy).Location).Type).cityLevel
                                                End If
                                                v1 = v1 * 2
                                                v1 = v1 + (game.Data.MapObj(0).HexObj(thx, thy).VP * 5)
                                                ' Inside the band, hexdist1 minus the graded value
                                                ' is at least 1, so the multiplier never turns the
                                                ' score to zero or negative.
                                                v2 = hexdist1 - thm1.Value(thx, thy)
                                                v1 = v1 * v2
                                                v1 = v1 + game.HandyFunctionsObj.HexRoadCount(thx, thy, 0)
                                                If thm1.Value(thx, thy) <= 1 Then
                                                    v1 = CInt(v1 / 2)
                                                End If
                                                If thm1.Value(thx, thy) <= 2 Then
                                                    v1 = CInt(v1 / 1.75)
                                                End If
                                                If thm1.Value(thx, thy) <= 3 Then
                                                    v1 = CInt(v1 / 1.5)
                                                End If
                                                If thm1.Value(thx, thy) <= 4 Then
                                                    v1 = CInt(v1 / 1.33)
                                                End If

                                                If v1 > th1 Then
                                                    thx1 = thx
                                                    thy1 = thy
                                                    th1 = v1
                                                End If


                                            End If
                                            If printarea1 = True And ownermatrix.Value(thx, thy) = 1 Then

                                                v1 = 1
                                                If game.Data.MapObj(0).HexObj(thx, thy).Location > -1 Then
                                                    v1 = v1 + game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(thx, thy).Location).Type).cityLevel
                                                End If
                                                v1 = v1 * 2
                                                v1 = v1 + (game.Data.MapObj(0).HexObj(thx, thy).VP * 5)
                                                v2 = hexdist1 - zerom1.Value(thx, thy)
                                                v1 = v1 * v2
                                                v1 = v1 + game.HandyFunctionsObj.HexRoadCount(thx, thy, 0)
                                                If zerom1.Value(thx, thy) <= 1 Then
                                                    v1 = CInt(v1 / 2)
                                                End If
                                                If zerom1.Value(thx, thy) <= 2 Then
                                                    v1 = CInt(v1 / 1.75)
                                                End If
                                                If zerom1.Value(thx, thy) <= 3 Then
                                                    v1 = CInt(v1 / 1.5)
                                                End If
                                                If zerom1.Value(thx, thy) <= 4 Then
                                                    v1 = CInt(v1 / 1.33)
                                                End If

                                                ' Dividing by distance to the unit centre favours
                                                ' hexes near the area's units, and Math.Max(1, …)
                                                ' keeps the centre hex from dividing by zero. A far
                                                ' hex can round down to 0; for example, a score of
                                                ' 40 at distance 100 becomes 0.
                                                If psu1 > 0 Then
                                                    thv3 = game.HandyFunctionsObj.Distance(thx, thy, 0, thx3, thy3, 0, 29)

                                                    v1 = CInt(v1 / Math.Max(1, thv3))

                                                End If
                                                If v1 > th1 Then
                                                    thx1 = thx
                                                    thy1 = thy
                                                    th1 = v1
                                                End If




                                            End If
                                        End If

                                    End If


                                Next
                            Next
                        End If


                        ' th1 starts at 0 on each pass, so an objective is added only when some
                        ' hex scored above zero.
                        If th1 > 0 Then
                            'add the new objective

                            hoofdframeitem2.onmap = True
                            hoofdframeitem2.x = thx1
                            hoofdframeitem2.y = thy1

                            t1.AddObjective(hoofdframeitem2)
                            thv = thv + 1


                        End If

                    End If


                Next




            End If


        Next
    End Sub

    ''' <summary>
    ''' Returns 0 when neither VictoryRegimeA nor VictoryRegimeB is above 0. Otherwise it takes
    ''' regime A's held VP relative to the midpoint of VictoryMajorA and VictoryMinorA. That gap is
    ''' scaled by half of |VictoryMajorA − VictoryMajorB| plus all map VP and expressed as a
    ''' percentage. The result is capped at 100 but has no lower limit, so it can be negative.
    ''' </summary>
    Public Function Helper_GetVpPercToConquer() As Integer
        Dim vRTime, h1, h2, roundKillsAt, RednKillsBt, totalRoundKills As Integer
        Dim vrPctA, vrPctB, vp, totalVP, stepsNeeded, stepsTaken, realVpPct As Integer
        Dim vrLocAv, vrLocKombt, VaVrKo, VaVrLR As Integer
        Dim roundKillsAtModifier, averageVpCasualtiesPerRound As Integer
        Dim i, j As Integer


        Dim thv1 As String = "VictoryRegimeA"
        ' If a library variable is not found, the regime and threshold values stay at -1, and the
        ' divider and last-round values stay at 0.
        h2 = game.Data.FindLibVar(thv1, "VR Basic Lib")
        vrPctA = -1
        If h2 > -1 Then

            vrPctA = game.Data.LibVarObj(h2).value
        End If
        thv1 = "VictoryRegimeB"
        h2 = game.Data.FindLibVar(thv1, "VR Basic Lib")
        vrPctB = -1
        If h2 > -1 Then

            vrPctB = game.Data.LibVarObj(h2).value
        End If

        If vrPctA <= 0 And vrPctB <= 0 Then
            Helper_GetVpPercToConquer = 0
            Exit Function
        End If


        thv1 = "VictoryMajorA"
        h2 = game.Data.FindLibVar(thv1, "VR Basic Lib")
        vp = -1
        If h2 > -1 Then

            vp = game.Data.LibVarObj(h2).value
        End If

        thv1 = "VictoryMinorA"
        h2 = game.Data.FindLibVar(thv1, "VR Basic Lib")
        vRTime = -1
        If h2 > -1 Then

            vRTime = game.Data.LibVarObj(h2).value
        End If


        thv1 = "VictoryMajorB"
        h2 = game.Data.FindLibVar(thv1, "VR Basic Lib")
        vrLocAv = -1
        If h2 > -1 Then

            vrLocAv = game.Data.LibVarObj(h2).value
        End If

        thv1 = "VictoryMinorB"
        h2 = game.Data.FindLibVar(thv1, "VR Basic Lib")
        vrLocKombt = -1
        If h2 > -1 Then

            vrLocKombt = game.Data.LibVarObj(h2).value
        End If

        thv1 = "VictoryCasualtyDivider"
        h2 = game.Data.FindLibVar(thv1, "VR Basic Lib")
        VaVrKo = 0
        If h2 > -1 Then

            VaVrKo = game.Data.LibVarObj(h2).value
        End If
        thv1 = "VictoryLastRound"
        h2 = game.Data.FindLibVar(thv1, "VR Basic Lib")
        VaVrLR = 0
        If h2 > -1 Then

            VaVrLR = game.Data.LibVarObj(h2).value
        End If

        'get all kills
        If game.Data.Round > 1 Then
            ' Kills are read only after round 1. When a regime's casualtyModifier is above 0, its
            ' kills are scaled by that percentage; for example, 120 kills with modifier 50 become
            ' 60.
            roundKillsAt = game.EventRelatedObj.CheckRegimeKills(vrPctA, -1, -1, 1)
            roundKillsAtModifier = CInt(Val(game.EventRelatedObj.CheckLibVarRegime(vrPctA, "VR Basic Lib", "casualtyModifier", 0)))
            If roundKillsAtModifier > 0 Then
                roundKillsAt = CInt(roundKillsAt * (roundKillsAtModifier / 100))


            End If

            RednKillsBt = game.EventRelatedObj.CheckRegimeKills(vrPctB, -1, -1, 1)
            roundKillsAtModifier = CInt(Val(game.EventRelatedObj.CheckLibVarRegime(vrPctB, "VR Basic Lib", "casualtyModifier", 0)))
            If roundKillsAtModifier > 0 Then
                RednKillsBt = CInt(RednKillsBt * (roundKillsAtModifier / 100))


            End If

        Else
            roundKillsAt = 0
            RednKillsBt = 0
        End If
        totalRoundKills = roundKillsAt - RednKillsBt
        averageVpCasualtiesPerRound = 0
        If VaVrKo > 0 Then
            ' Int rounds down before CInt, so negative differences go further down. For example,
            ' −7 with divider 2 gives −3.5, which becomes −4.
            totalRoundKills = CInt(Int(totalRoundKills / VaVrKo))

            averageVpCasualtiesPerRound = totalRoundKills
        End If

        totalVP = 0
        realVpPct = 0
        ' totalVP sums the VP of every hex, while realVpPct counts only hexes whose Regime equals
        ' regime A. Both branches below therefore measure from A's holdings.
        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                totalVP = totalVP + game.Data.MapObj(0).HexObj(i, j).VP
                If vrPctA = game.Data.MapObj(0).HexObj(i, j).Regime Then
                    realVpPct = realVpPct + game.Data.MapObj(0).HexObj(i, j).VP
                End If
            Next
        Next


        ' Example on A's turn: VictoryMajorA 60 and VictoryMinorA 40 give a midpoint of 50, and
        ' holding 30 leaves 20 needed. With VictoryMajorB 40 and 100 map VP the scale is (20 +
        ' 100) / 2 = 60, so 2000 / 60 rounds to 33.
        If game.Data.Turn = vrPctA Then

            stepsNeeded = CInt((vRTime + vp) / 2) - realVpPct

            stepsTaken = CInt((Math.Abs(vp - vrLocAv) + totalVP) / 2)
            h1 = CInt((stepsNeeded * 100) / stepsTaken)

            If h1 > 100 Then
                h1 = 100

            End If
            Helper_GetVpPercToConquer = h1

        Else

            ' On any other regime's turn the sign flips. The same numbers give −20 needed and −33
            ' percent.
            stepsNeeded = realVpPct - CInt((vRTime + vp) / 2)

            stepsTaken = CInt((Math.Abs(vp - vrLocAv) + totalVP) / 2)
            h1 = CInt((stepsNeeded * 100) / stepsTaken)

            If h1 > 100 Then
                h1 = 100

            End If
            Helper_GetVpPercToConquer = h1


        End If


    End Function
 
End Class
