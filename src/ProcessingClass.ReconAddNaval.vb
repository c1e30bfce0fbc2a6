' Adds this turn's naval reconnaissance for the current regime by writing hex snapshots and recon
' points straight into the map. RECON_AddNaval first flags base tiles from the evidence list, then
' reads the navy list: fleet rows (type 2) light a sea path between two tiles, while rows of type
' 1 and 3 sample random tiles of a sea zone and then spread recon onto the nearby land. The land
' values collect in a shared seaRange grid that is applied only after the whole navy list is read.
' Each row of the port list then draws extra samples over its trade zones, sized partly by the
' navy rows found earlier. A last pass gives each zone whose sea hexes this regime has seen a
' 'recon' entry of at least 1.
Partial Public Class ProcessingClass

    Public Sub RECON_AddNaval(preview As Boolean)
        Dim RegID As Integer
        Dim i As Integer
        Dim j As Integer
        Dim x As Integer
        Dim y As Integer
        Dim c As Integer
        Dim e As Integer
        Dim f As Integer
        Dim u As Integer
        Dim v As Integer
        Dim w As Integer
        Dim weight As Integer
        Dim x2 As Integer
        Dim y2 As Integer
        Dim dircount As Integer
        Dim markcount As Integer
        Dim r As Integer
        Dim dir As Integer
        Dim newdir As Integer
        Dim tmpCord1 As Coordinate
        Dim loops As Integer
        Dim Cord1 As Coordinate
        Dim newCount As Integer
        Dim Cord2 As Coordinate
        Dim Cord3 As Coordinate
        Dim x3 As Integer
        Dim y3 As Integer
        Dim g As Integer
        Dim h As Integer
        Dim counter As Integer
        Dim Cord As Coordinate
        Dim loops2 As Integer
        Dim loops3 As Integer
        Dim loops4 As Integer
        Dim zoneType As Integer
        Dim newList As SimpleList
        Dim d As Integer
        Dim evidenceWeight As Integer
        Dim aiM As AIMatrix
        Dim explStringList As Integer
        Dim x3v As Integer
        Dim y3v As Integer
        Dim extLoop As Integer
        Dim extCounter As Integer
        Dim coastTiles As Boolean(,)
        Dim RegionList As SimpleList
        Dim fromTile As Integer
        Dim reg As Integer
        Dim comm As Integer
        Dim totalStock As Integer
        Dim owStock As Integer
        Dim NavyUnit As Integer
        Dim tradeList As SimpleList
        Dim tileCounter As Integer

        ' RegID is the regime's id value, used as a key in list lookups; game.Data.Turn, the
        ' regime's index, selects the per-regime slots of LastReg, LastLT, LastSpr and ReconPts.
        RegID = game.Data.RegimeObj(game.Data.Turn).id

        ' Only a human regime that is awake gets naval recon; AI or sleeping regimes leave the map
        ' untouched.
        If game.Data.RegimeObj(game.Data.Turn).AI = True Or game.Data.RegimeObj(game.Data.Turn).Sleep = True Then
            Exit Sub
        End If


        Dim MareNostrum As Integer
        Dim StraitPassage As Integer
        Dim NavyPos As Integer
        Dim TradeListID As Integer
        Dim BASportID As Integer
        Dim BaseEvidID As Integer

        ' Each list is found by library name and numeric id and resolved to an index into
        ' StringListObj; every later lookup goes through these indices.
        TradeListID = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Trade", 253, 0, 0))
        BASportID = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Trade", 252, 0, 0))
        MareNostrum = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Trade", 550, 0, 0))
        StraitPassage = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Trade", 549, 0, 0))
        explStringList = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))
        NavyPos = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Navy", 555, 0, 0))
        BaseEvidID = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 148, 0, 0))

        'sea zone list
        Dim libVar As Integer

        ' libVar is the hex library variable whose value on each hex is its zone number; the zone
        ' tests below compare that value with a row's zone or with a port's trade zones.
        libVar = game.Data.FindLibVar("Zones", "SE_Data")

        'new list to create
        newList = New SimpleList
        ' seaRange keeps the largest recon value asked for each tile across all navy rows, so
        ' overlapping coasts take the maximum, not a sum.
        Dim seaRange As Integer(,) 'recon points to add per tile
        Dim seaTiles As Integer(,) 'marked base tiles
        ' Both grids use MapWidth and MapHeight as upper bounds, so indices run 0 to MapWidth and
        ' 0 to MapHeight, matching every map loop here.
        ReDim seaRange(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)
        ReDim seaTiles(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)


        'LOOP: BASport

        For i = 0 To game.Data.StringListObj(BaseEvidID).Length
            ' Evidence rows flag a base tile only when column 1 lies in 571 to 599, column 8 is
            ' below 1, column 5 is not negative and column 3 is above -1; the tile is (column 3,
            ' column 4).
            x = Val(game.Data.StringListObj(BaseEvidID).Data(i, 1))
            If x >= 571 And x <= 599 Then

                'STATE
                e = Val(game.Data.StringListObj(BaseEvidID).Data(i, 8))
                If e < 1 Then
                    f = Val(game.Data.StringListObj(BaseEvidID).Data(i, 5))
                    If f >= 0 Then
                        u = Val(game.Data.StringListObj(BaseEvidID).Data(i, 3))
                        v = Val(game.Data.StringListObj(BaseEvidID).Data(i, 4))
                        ' Skipping column 3 values of -1 and below keeps negative indices out of
                        ' seaTiles; seaTiles is read later only for type 3 rows.
                        If u > -1 Then
                            seaTiles(u, v) = 1
                        End If
                    End If
                End If
            End If
        Next

        'LOOP: NAVY/Ship positions
        For i = 0 To game.Data.StringListObj(NavyPos).Length

            ' Column 0 is the key each active row adds to newList; the port pass looks it up with
            ' the port row's column 0, so navy rows feed the port sample size.
            r = Val(game.Data.StringListObj(NavyPos).Data(i, 0))
            x = Val(game.Data.StringListObj(NavyPos).Data(i, 1))

            ' Column 1 holds the owning regime id and is compared with RegID, not with the turn
            ' index.
            If x = RegID Then
                'only this regimes fleets
                y = Val(game.Data.StringListObj(NavyPos).Data(i, 2))
                ' Column 2 selects the handling: 2 traces a fleet path, 1 and 3 cover a sea zone
                ' and its coast, with 3 giving more samples and stronger coastal ranges; rows with
                ' other values add nothing.
                If y = 2 Then
                    'Fleet
                    u = Val(game.Data.StringListObj(NavyPos).Data(i, 3))
                    v = Val(game.Data.StringListObj(NavyPos).Data(i, 4))
                    e = Val(game.Data.StringListObj(NavyPos).Data(i, 5))
                    g = Val(game.Data.StringListObj(NavyPos).Data(i, 6)) 'MinRound
                    h = Val(game.Data.StringListObj(NavyPos).Data(i, 7)) 'MaxRound
                    f = Val(game.Data.StringListObj(NavyPos).Data(i, 8))
                    w = Val(game.Data.StringListObj(NavyPos).Data(i, 9))
                    c = Val(game.Data.StringListObj(NavyPos).Data(i, 10))

                    ' A row counts only while the current round lies in its inclusive window; for
                    ' example, 3 and 5 keep it active in rounds 3, 4 and 5.
                    If g <= game.Data.Round And h >= game.Data.Round Then

                        ' One newList entry per active row; a type 1 or 3 row passes both of the
                        ' blocks below and so adds its key twice.
                        newList.Add(r, 1, 0, 0, 0, 0, 0, True, False)


                        x2 = u
                        y2 = v
                        dircount = f
                        markcount = w
                        evidenceWeight = c
                        ' aiM is the passability mask for this fleet row: only sea hexes are set
                        ' to 1, and it is rebuilt for each fleet row.
                        aiM = New AIMatrix(game.DC2AIObj)
                        For x3 = 0 To game.Data.MapObj(0).MapWidth
                            For y3 = 0 To game.Data.MapObj(0).MapHeight
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x3, y3).LandscapeType).IsSea = True Then
                                    'sea tiles only
                                    aiM.Value(x3, y3) = 1

                                End If
                            Next
                        Next


                        ' The path runs from (column 3, column 8) to (column 4, column 9), since
                        ' dircount and markcount hold columns 8 and 9; forcing both ends to 1
                        ' means they need not be sea hexes.
                        aiM.Value(x2, dircount) = 1
                        aiM.Value(y2, markcount) = 1

                        Dim aiMpath As AIMatrix
                        aiMpath = New AIMatrix(game.DC2AIObj)
                        aiMpath.Value(x2, dircount) = 1 'start tile

                        ' The expansion gets 999 and the mask; the code after it treats a positive
                        ' value at the end tile as reachable and walks back along strictly falling
                        ' values, so it relies on values rising away from the seeded start.
                        aiMpath.ExpandAndAddValueForSameOwner(999, aiM)


                        ' If the end tile stays at zero, no path is traced, yet the row still
                        ' counts in newList.
                        If aiMpath.Value(y2, markcount) > 0 Then

                            tmpCord1.x = y2
                            tmpCord1.y = markcount
                            tmpCord1.onmap = True


                            ' Walk back from the end tile: onmap doubles as a 'moved this pass'
                            ' flag, so the loop stops at the first tile with no positive, lower
                            ' neighbour, such as the seeded start tile.
                            Do While tmpCord1.onmap = True
                                tmpCord1.onmap = False

                                ' Directions are tried 1 to 6 and the first lower neighbour wins,
                                ' so a tie between equally short routes goes to the lower
                                ' direction number.
                                For dir = 1 To 6
                                    Cord1 = game.HandyFunctionsObj.HexNeighbour(tmpCord1.x, tmpCord1.y, 0, dir)
                                    If Cord1.onmap = True Then
                                        If aiMpath.Value(Cord1.x, Cord1.y) > 0 Then
                                            If aiMpath.Value(Cord1.x, Cord1.y) < aiMpath.Value(tmpCord1.x, tmpCord1.y) Then
                                                'next best tile
                                                tmpCord1.onmap = True
                                                newdir = dir + 3
                                                If newdir > 6 Then
                                                    newdir -= 6
                                                End If

                                                'add recon
                                                game.Data.MapObj(0).HexObj(tmpCord1.x, tmpCord1.y).LastReg(game.Data.Turn) = game.Data.MapObj(0).HexObj(tmpCord1.x, tmpCord1.y).Regime
                                                game.Data.MapObj(0).HexObj(tmpCord1.x, tmpCord1.y).LastLT(game.Data.Turn) = game.Data.MapObj(0).HexObj(tmpCord1.x, tmpCord1.y).LandscapeType
                                                game.Data.MapObj(0).HexObj(tmpCord1.x, tmpCord1.y).LastSpr(game.Data.Turn) = game.Data.MapObj(0).HexObj(tmpCord1.x, tmpCord1.y).SpriteNr

                                                ' Recon on a traced tile is raised to at least 10
                                                ' and never lowered, and MaxRecon follows it; the
                                                ' tile marked is the one being left, so the tile
                                                ' where the walk stops gets nothing here.
                                                game.Data.MapObj(0).HexObj(tmpCord1.x, tmpCord1.y).ReconPts(game.Data.Turn) = Math.Max(10, game.Data.MapObj(0).HexObj(tmpCord1.x, tmpCord1.y).ReconPts(game.Data.Turn))
                                                game.Data.MapObj(0).HexObj(tmpCord1.x, tmpCord1.y).MaxRecon = Math.Max(game.Data.MapObj(0).HexObj(tmpCord1.x, tmpCord1.y).ReconPts(game.Data.Turn), game.Data.MapObj(0).HexObj(tmpCord1.x, tmpCord1.y).MaxRecon)


                                                ' Exit For makes each pass take exactly one step;
                                                ' the Do loop then retries from the new tile.
                                                tmpCord1 = Cord1
                                                Exit For

                                            End If
                                        End If
                                    End If
                                Next

                            Loop


                            ' The end tile is raised to 10 again, ReconPts and MaxRecon only; its
                            ' snapshot fields are written in the walk only if it had a lower
                            ' neighbour.
                            game.Data.MapObj(0).HexObj(y2, markcount).ReconPts(game.Data.Turn) = Math.Max(10, game.Data.MapObj(0).HexObj(y2, markcount).ReconPts(game.Data.Turn))
                            game.Data.MapObj(0).HexObj(y2, markcount).MaxRecon = Math.Max(game.Data.MapObj(0).HexObj(y2, markcount).ReconPts(game.Data.Turn), game.Data.MapObj(0).HexObj(y2, markcount).MaxRecon)

                        End If

                    End If

                End If

                ' Zone sampling: for these rows column 4 is a zone number matched against libVar,
                ' not a coordinate.
                If y = 1 Or y = 3 Then


                    u = Val(game.Data.StringListObj(NavyPos).Data(i, 3))
                    v = Val(game.Data.StringListObj(NavyPos).Data(i, 4))

                    g = Val(game.Data.StringListObj(NavyPos).Data(i, 6))
                    h = Val(game.Data.StringListObj(NavyPos).Data(i, 7))
                    If g <= game.Data.Round And h >= game.Data.Round Then

                        newList.Add(r, 1, 0, 0, 0, 0, 0, True, False)


                        ' coastTiles is rebuilt per row and flags every tile already in or counted
                        ' around the zone.
                        ReDim coastTiles(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)


                        ' Candidates go in with key x*5000+y and weight 10, and are read back
                        ' through Data1, Data2 and Data3 as x, y and type: 1 unseen zone sea, 2
                        ' bordering land, 3 bordering sea of another zone. Keys stay distinct
                        ' while the map height is under 5000.
                        RegionList = New SimpleList

                        counter = 0

                        For x3 = 0 To game.Data.MapObj(0).MapWidth
                            For y3 = 0 To game.Data.MapObj(0).MapHeight
                                If game.Data.MapObj(0).HexObj(x3, y3).GetHexLibVarValue(libVar) = v Then
                                    'same region
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x3, y3).LandscapeType).IsSea = True Then
                                        'sea tiles only
                                        counter = counter + 1
                                        coastTiles(x3, y3) = True
                                        ' Zone sea hexes enter the draw only while their LastLT
                                        ' for this regime is -1; hexes with a recorded landscape
                                        ' are not drawn but still get flagged.
                                        If game.Data.MapObj(0).HexObj(x3, y3).LastLT(game.Data.Turn) = -1 Then
                                            'sea hex
                                            RegionList.Add(x3 * 5000 + y3, 10, x3, y3, 1, 0, 0, True, False)
                                        End If

                                        For dir = 1 To 6
                                            Cord1 = game.HandyFunctionsObj.HexNeighbour(x3, y3, 0, dir)

                                            If Cord1.onmap = True Then
                                                'beware neighbour landscape type
                                                If coastTiles(Cord1.x, Cord1.y) = False Then
                                                    ' A land neighbour becomes a type 2 entry; drawing
                                                    ' it later also reveals its zone sea neighbours.
                                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).LandscapeType).IsSea = False Then
                                                        counter = counter + 1


                                                        coastTiles(Cord1.x, Cord1.y) = True
                                                        RegionList.Add(Cord1.x * 5000 + Cord1.y, 10, Cord1.x, Cord1.y, 2, 0, 0, True, False)
                                                    Else
                                                        'sea tile, outside region
                                                        If game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).GetHexLibVarValue(libVar) <> v Then
                                                            ' A sea neighbour in a different zone becomes type
                                                            ' 3; a sea neighbour in the same zone is left to the
                                                            ' main scan.
                                                            counter = counter + 1


                                                            coastTiles(Cord1.x, Cord1.y) = True
                                                            RegionList.Add(Cord1.x * 5000 + Cord1.y, 10, Cord1.x, Cord1.y, 3, 0, 0, True, False)


                                                        End If
                                                    End If
                                                End If

                                            End If
                                        Next

                                    End If
                                End If

                            Next
                        Next

                        ' Each zone row draws 50 tiles, or 100 for type 3; a type 2 draw also
                        ' reveals up to six zone sea hexes beside it, so more hexes can be
                        ' revealed than draws made.
                        newCount = 50
                        extLoop = 0
                        If y = 3 Then
                            newCount *= 2 'more tiles for coast tiles
                        End If


                        ' The loop ends when the quota is spent, RegionList is empty (Counter -1)
                        ' or after 2500 passes, which bounds it if draws keep returning -1.
                        Do While newCount > 0 And RegionList.Counter > -1 And extLoop < 2500
                            extLoop += 1
                            ' The seed comes from round, turn and game id and is scaled by the
                            ' remaining quota, so it changes with each draw. Example: round 3,
                            ' turn 1, GameID 5000 gives CInt(1200 + 1 + 5) = 1206, times 50 =
                            ' 60300 for the first draw.
                            extCounter = RegionList.GetRandomSlotbasedOnWeightWithSeed(CInt(game.Data.Round * 400 + game.Data.Turn + game.Data.GameID / 1000) * newCount)
                            ' A -1 slot costs a pass but not quota.
                            If extCounter > -1 Then
                                newCount -= 1
                                x3 = RegionList.Data1(extCounter)
                                y3 = RegionList.Data2(extCounter)
                                zoneType = RegionList.Data3(extCounter)

                                game.Data.MapObj(0).HexObj(x3, y3).LastReg(game.Data.Turn) = game.Data.MapObj(0).HexObj(x3, y3).Regime
                                game.Data.MapObj(0).HexObj(x3, y3).LastLT(game.Data.Turn) = game.Data.MapObj(0).HexObj(x3, y3).LandscapeType
                                game.Data.MapObj(0).HexObj(x3, y3).LastSpr(game.Data.Turn) = game.Data.MapObj(0).HexObj(x3, y3).SpriteNr

                                ' A drawn tile gets its current regime, landscape and sprite
                                ' recorded for this regime and at least 1 recon point; existing
                                ' higher values stay.
                                game.Data.MapObj(0).HexObj(x3, y3).ReconPts(game.Data.Turn) = Math.Max(1, game.Data.MapObj(0).HexObj(x3, y3).ReconPts(game.Data.Turn))
                                game.Data.MapObj(0).HexObj(x3, y3).MaxRecon = Math.Max(1, game.Data.MapObj(0).HexObj(x3, y3).MaxRecon)
                                ' For a drawn land tile, its sea neighbours in the same zone are
                                ' revealed too, even ones already seen.
                                If zoneType = 2 Then
                                    'direct coast tile
                                    For dir = 1 To 6
                                        Cord1 = game.HandyFunctionsObj.HexNeighbour(x3, y3, 0, dir)

                                        If Cord1.onmap = True Then
                                            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).LandscapeType).IsSea = True Then
                                                If game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).GetHexLibVarValue(libVar) = v Then
                                                    'add recon
                                                    game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).LastReg(game.Data.Turn) = game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).Regime
                                                    game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).LastLT(game.Data.Turn) = game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).LandscapeType
                                                    game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).LastSpr(game.Data.Turn) = game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).SpriteNr

                                                    game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).ReconPts(game.Data.Turn) = Math.Max(1, game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).ReconPts(game.Data.Turn))
                                                    game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).MaxRecon = Math.Max(1, game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).MaxRecon)

                                                    coastTiles(Cord1.x, Cord1.y) = True

                                                End If
                                            End If
                                        End If
                                    Next

                                End If
                                ' The drawn slot is removed before the next draw, which lets
                                ' Counter reach -1 once all candidates are used.
                                RegionList.RemoveNr(extCounter)

                            End If
                        Loop

                    End If

                End If

                ' Coastal spread runs after the zone draw for the same row, so hexes just given
                ' MaxRecon 1 there already count as sources here.
                If y = 3 Or y = 1 Then


                    u = Val(game.Data.StringListObj(NavyPos).Data(i, 3))
                    v = Val(game.Data.StringListObj(NavyPos).Data(i, 4))
                    g = Val(game.Data.StringListObj(NavyPos).Data(i, 6))
                    h = Val(game.Data.StringListObj(NavyPos).Data(i, 7))

                    c = Val(game.Data.StringListObj(NavyPos).Data(i, 8))
                    d = Val(game.Data.StringListObj(NavyPos).Data(i, 9))
                    weight = Val(game.Data.StringListObj(NavyPos).Data(i, 10))
                    If g <= game.Data.Round And h >= game.Data.Round Then

                        newList.Add(r, 1, 0, 0, 0, 0, 0, True, False)


                        x2 = u
                        y2 = v
                        dircount = c
                        markcount = d
                        fromTile = 0

                        ' Every sea hex of the zone with MaxRecon above 0 is a source; the spread
                        ' then walks outward over land only, one ring per nested loop, up to four
                        ' land steps from the water.
                        For x3v = 0 To game.Data.MapObj(0).MapWidth
                            For y3v = 0 To game.Data.MapObj(0).MapHeight

                                If game.Data.MapObj(0).HexObj(x3v, y3v).GetHexLibVarValue(libVar) = v Then
                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(x3v, y3v).LandscapeType).IsSea = True Then
                                        'sea tiles only
                                        If game.Data.MapObj(0).HexObj(x3v, y3v).MaxRecon > 0 Then

                                            For dir = 1 To 6
                                                Cord1 = game.HandyFunctionsObj.HexNeighbour(x3v, y3v, 0, dir)

                                                If Cord1.onmap = True Then
                                                    'beware neighbour landscape type
                                                    If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).LandscapeType).IsSea = False Then
                                                        ' fromTile is reset for each first-ring land tile,
                                                        ' so a flagged base tile boosts only the rings grown
                                                        ' from it.
                                                        fromTile = 0
                                                        ' A type 3 row adds 100 when this first land tile is
                                                        ' flagged in seaTiles.
                                                        If y = 3 And seaTiles(Cord1.x, Cord1.y) > 0 Then
                                                            fromTile = 100
                                                        End If
                                                        If y = 1 Then
                                                            ' Ring values for type 1: 5 on land touching the
                                                            ' zone, 2 one step further, nothing beyond. For type
                                                            ' 3: 20, 5, 2, 0, or from a flagged base tile 120,
                                                            ' 25, 7, 2 (100/5 = 20, 100/20 = 5, 100/50 = 2).
                                                            seaRange(Cord1.x, Cord1.y) = Math.Max(seaRange(Cord1.x, Cord1.y), 5)
                                                        End If
                                                        If y = 3 Then
                                                            ' Math.Max keeps the largest value any source or row
                                                            ' gives, so a tile reached as a first ring from one
                                                            ' hex and a third ring from another keeps the
                                                            ' first-ring value.
                                                            seaRange(Cord1.x, Cord1.y) = Math.Max(seaRange(Cord1.x, Cord1.y), 20 + fromTile)
                                                        End If

                                                        ' The second ring can include tiles reached before,
                                                        ' even other first-ring tiles; Math.Max makes such
                                                        ' repeats harmless.
                                                        For loops2 = 1 To 6
                                                            Cord2 = game.HandyFunctionsObj.HexNeighbour(Cord1.x, Cord1.y, 0, loops2)
                                                            If Cord2.onmap = True Then
                                                                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(Cord2.x, Cord2.y).LandscapeType).IsSea = False Then
                                                                    'neighbour2
                                                                    If y = 1 Then
                                                                        seaRange(Cord2.x, Cord2.y) = Math.Max(seaRange(Cord2.x, Cord2.y), 2)
                                                                    End If
                                                                    If y = 3 Then
                                                                        seaRange(Cord2.x, Cord2.y) = Math.Max(seaRange(Cord2.x, Cord2.y), 5 + CInt(fromTile / 5))
                                                                    End If

                                                                    ' The third and fourth rings are walked for type 1
                                                                    ' rows too, but only type 3 rows write there.
                                                                    For loops3 = 1 To 6
                                                                        Cord3 = game.HandyFunctionsObj.HexNeighbour(Cord2.x, Cord2.y, 0, loops3)

                                                                        If Cord3.onmap = True Then
                                                                            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(Cord3.x, Cord3.y).LandscapeType).IsSea = False Then

                                                                                'distant land tiles around

                                                                                If y = 3 Then
                                                                                    seaRange(Cord3.x, Cord3.y) = Math.Max(seaRange(Cord3.x, Cord3.y), 2 + CInt(fromTile / 20))
                                                                                End If

                                                                                'distant tiles around
                                                                                For loops4 = 1 To 6
                                                                                    Cord = game.HandyFunctionsObj.HexNeighbour(Cord3.x, Cord3.y, 0, loops4)

                                                                                    If Cord.onmap = True Then
                                                                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(Cord.x, Cord.y).LandscapeType).IsSea = False Then
                                                                                            If y = 3 Then
                                                                                                ' Without a flagged base tile this writes Max(old,
                                                                                                ' 0), which changes nothing; only the boosted case
                                                                                                ' gives 2.
                                                                                                seaRange(Cord.x, Cord.y) = Math.Max(seaRange(Cord.x, Cord.y), 0 + CInt(fromTile / 50))
                                                                                            End If


                                                                                        End If
                                                                                    End If


                                                                                Next loops4

                                                                            End If
                                                                        End If


                                                                    Next loops3
                                                                End If
                                                            End If

                                                        Next loops2

                                                    End If



                                                End If

                                            Next dir


                                        End If
                                    End If
                                End If


                            Next y3v
                        Next x3v

                    End If
                End If

            End If

        Next i


        ' seaRange is applied once, after all rows, raising each tile's recon and MaxRecon to the
        ' grid value; tiles at 0 are left alone.
        For x3 = 0 To game.Data.MapObj(0).MapWidth
            For y3 = 0 To game.Data.MapObj(0).MapHeight
                If seaRange(x3, y3) > 0 Then
                    game.Data.MapObj(0).HexObj(x3, y3).LastReg(game.Data.Turn) = game.Data.MapObj(0).HexObj(x3, y3).Regime
                    game.Data.MapObj(0).HexObj(x3, y3).LastLT(game.Data.Turn) = game.Data.MapObj(0).HexObj(x3, y3).LandscapeType
                    game.Data.MapObj(0).HexObj(x3, y3).LastSpr(game.Data.Turn) = game.Data.MapObj(0).HexObj(x3, y3).SpriteNr

                    game.Data.MapObj(0).HexObj(x3, y3).ReconPts(game.Data.Turn) = Math.Max(seaRange(x3, y3), game.Data.MapObj(0).HexObj(x3, y3).ReconPts(game.Data.Turn))
                    game.Data.MapObj(0).HexObj(x3, y3).MaxRecon = Math.Max(seaRange(x3, y3), game.Data.MapObj(0).HexObj(x3, y3).MaxRecon)
                End If

            Next
        Next


        ' Port pass: each row's draw count comes from navy evidence, trade stock and a comm entry,
        ' and is then spent sampling tiles over the zones listed for that port in the trade list.
        For loops = 0 To game.Data.StringListObj(BASportID).Length
            NavyUnit = 0
            reg = Val(game.Data.StringListObj(BASportID).Data(loops, 0))
            ' comm and totalStock are read from the MareNostrum list for reg, owStock from the
            ' StraitPassage list for reg and this regime; Val turns a non-numeric result into 0.
            comm = Val(game.Data.StringListObj(MareNostrum).GetData2(0, reg, 1, "comm", 2))
            totalStock = Val(game.Data.StringListObj(MareNostrum).GetData2(0, reg, 1, "totalStock", 2))
            owStock = Val(game.Data.StringListObj(StraitPassage).GetData3(0, reg, 1, RegID, 2, "stock", 3))

            ' FindWeight looks up reg among the keys of this regime's active navy rows; 0 or less
            ' adds nothing.
            evidenceWeight = newList.FindWeight(reg, -1, -1, -1, -1, -1)
            If evidenceWeight > 0 Then
                ' The square root damps the evidence: a weight of 4 adds CInt(2*4) = 8 draws, 9
                ' adds 12.
                NavyUnit += CInt(Math.Sqrt(evidenceWeight) * 4)
            End If

            ' A comm above 0 is counted here and again below, 4 draws in all.
            If comm > 0 Then
                NavyUnit += 2
            End If

            If owStock > 0 And totalStock > 0 Then
                ' This regime's share of the stock gives up to 20 draws; the division is floating
                ' point and CInt rounds half to even, so 1 of 8 gives 2.5 and then 2. Example
                ' total: weight 4, comm 1, 3 of 10 gives 8 + 4 + 6 = 18 draws.
                NavyUnit += CInt(20 * owStock / totalStock)
            End If

            If comm > 0 Then
                NavyUnit += 2
            End If


            ' tradeList gathers the zone (column 0) of each trade row whose column 1 equals reg; a
            ' positive FindWeight later means the zone belongs to this port.
            tradeList = New SimpleList

            For i = 0 To game.Data.StringListObj(TradeListID).Length

                y = Val(game.Data.StringListObj(TradeListID).Data(i, 1))

                If y = reg Then
                    u = Val(game.Data.StringListObj(TradeListID).Data(i, 0))

                    ' Only whether a zone's weight is positive is tested later, so a zone listed
                    ' more than once still just counts as included.
                    tradeList.AddWeight(u, 1, 0, 0, 0, 0, 0, True, False, False)
                End If
            Next


            tileCounter = 0
            ' Same candidate build as the zone rows, but a hex counts as in-zone when its zone is
            ' in tradeList, and bordering sea is foreign only when its zone is outside all of this
            ' port's trade zones.
            ReDim coastTiles(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

            RegionList = New SimpleList

            For loops3 = 0 To game.Data.MapObj(0).MapWidth
                For loops4 = 0 To game.Data.MapObj(0).MapHeight
                    If tradeList.FindWeight(game.Data.MapObj(0).HexObj(loops3, loops4).GetHexLibVarValue(libVar), -1, -1, -1, -1, -1) > 0 Then

                        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(loops3, loops4).LandscapeType).IsSea = True Then
                            'sea tiles only
                            tileCounter += 1
                            coastTiles(loops3, loops4) = True
                            ' Hexes revealed earlier in this call already have LastLT set for this
                            ' regime and are not drawn again.
                            If game.Data.MapObj(0).HexObj(loops3, loops4).LastLT(game.Data.Turn) = -1 Then
                                'sea hex
                                RegionList.Add(loops3 * 5000 + loops4, 10, loops3, loops4, 1, 0, 0, True, False)
                            End If

                            For dir = 1 To 6
                                Cord1 = game.HandyFunctionsObj.HexNeighbour(loops3, loops4, 0, dir)

                                If Cord1.onmap = True Then
                                    'beware neighbour landscape type
                                    If coastTiles(Cord1.x, Cord1.y) = False Then
                                        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).LandscapeType).IsSea = False Then
                                            tileCounter += 1


                                            coastTiles(Cord1.x, Cord1.y) = True
                                            RegionList.Add(Cord1.x * 5000 + Cord1.y, 10, Cord1.x, Cord1.y, 2, 0, 0, True, False)
                                        Else
                                            'sea tile, outside region
                                            If tradeList.FindWeight(game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).GetHexLibVarValue(libVar), -1, -1, -1, -1, -1) <= 0 Then
                                                ' A bordering sea hex whose zone is not in tradeList
                                                ' becomes type 3.
                                                tileCounter += 1


                                                coastTiles(Cord1.x, Cord1.y) = True
                                                RegionList.Add(Cord1.x * 5000 + Cord1.y, 10, Cord1.x, Cord1.y, 3, 0, 0, True, False)


                                            End If
                                        End If
                                    End If

                                End If
                            Next
                        End If
                    End If

                Next
            Next



            ' NavyUnit is the quota; at 0 the loop does not run and the port reveals nothing.
            newCount = NavyUnit
            extLoop = 0


            Do While newCount > 0 And RegionList.Counter > -1 And extLoop < 2500
                extLoop += 1
                ' Same seeding scheme with other constants: round 3, turn 1, GameID 2300 gives
                ' CInt(3690 + 1 + 100) = 3791 before scaling by the remaining quota.
                extCounter = RegionList.GetRandomSlotbasedOnWeightWithSeed(CInt(game.Data.Round * 1230 + game.Data.Turn + game.Data.GameID / 23) * newCount)

                If extCounter > -1 Then
                    newCount -= 1
                    x3 = RegionList.Data1(extCounter)
                    y3 = RegionList.Data2(extCounter)
                    zoneType = RegionList.Data3(extCounter)

                    game.Data.MapObj(0).HexObj(x3, y3).LastReg(game.Data.Turn) = game.Data.MapObj(0).HexObj(x3, y3).Regime
                    game.Data.MapObj(0).HexObj(x3, y3).LastLT(game.Data.Turn) = game.Data.MapObj(0).HexObj(x3, y3).LandscapeType
                    game.Data.MapObj(0).HexObj(x3, y3).LastSpr(game.Data.Turn) = game.Data.MapObj(0).HexObj(x3, y3).SpriteNr

                    game.Data.MapObj(0).HexObj(x3, y3).ReconPts(game.Data.Turn) = Math.Max(1, game.Data.MapObj(0).HexObj(x3, y3).ReconPts(game.Data.Turn))
                    game.Data.MapObj(0).HexObj(x3, y3).MaxRecon = Math.Max(1, game.Data.MapObj(0).HexObj(x3, y3).MaxRecon)
                    ' A drawn land tile also reveals its sea neighbours whose zone is in
                    ' tradeList.
                    If zoneType = 2 Then
                        'direct coast tile
                        For dir = 1 To 6
                            Cord1 = game.HandyFunctionsObj.HexNeighbour(x3, y3, 0, dir)

                            If Cord1.onmap = True Then
                                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).LandscapeType).IsSea = True Then
                                    If tradeList.FindWeight(game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).GetHexLibVarValue(libVar), -1, -1, -1, -1, -1) > 0 Then
                                        'add recon
                                        game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).LastReg(game.Data.Turn) = game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).Regime
                                        game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).LastLT(game.Data.Turn) = game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).LandscapeType
                                        game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).LastSpr(game.Data.Turn) = game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).SpriteNr

                                        game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).ReconPts(game.Data.Turn) = Math.Max(1, game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).ReconPts(game.Data.Turn))
                                        game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).MaxRecon = Math.Max(1, game.Data.MapObj(0).HexObj(Cord1.x, Cord1.y).MaxRecon)

                                        coastTiles(Cord1.x, Cord1.y) = True

                                    End If
                                End If
                            End If
                        Next

                    End If
                    ' Removing the drawn slot keeps later draws to tiles not yet picked.
                    RegionList.RemoveNr(extCounter)

                End If

            Loop


        Next


        'explored (relations with other regimes)
        Dim expiredList As SimpleList

        ' expiredList gathers each zone id that has a seen sea hex; its Id values drive the
        ' write-back below.
        expiredList = New SimpleList


        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight

                ' dir is reused as the hex's zone number; 0 or less means no zone.
                dir = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(libVar)

                If dir > 0 Then


                    ' Only zones whose entry in the explored list is 2 are handled.
                    c = CInt(game.Data.StringListObj(explStringList).GetData(0, dir, 1))
                    If c = 2 Then
                        'sea tiles only
                        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(i, j).LandscapeType).IsSea = True AndAlso (game.Data.MapObj(0).HexObj(i, j).LastLT(game.Data.Turn) > -1 Or game.Data.ShrowdOn = False) Then
                            ' A sea hex counts when this regime has a recorded landscape for it,
                            ' including ones set earlier in this call, or when shroud is off; each
                            ' such hex adds its zone and gets at least 1 recon point.
                            expiredList.AddWeight(dir, 1, 0, 0, 0, 0, 0, True, False, False)

                            game.Data.MapObj(0).HexObj(i, j).ReconPts(game.Data.Turn) = Math.Max(1, game.Data.MapObj(0).HexObj(i, j).ReconPts(game.Data.Turn))
                            game.Data.MapObj(0).HexObj(i, j).MaxRecon = Math.Max(game.Data.MapObj(0).HexObj(i, j).ReconPts(game.Data.Turn), game.Data.MapObj(0).HexObj(i, j).MaxRecon)


                        End If
                    End If

                End If


            Next j
        Next i


        Dim expLibVar As Integer
        ' expLibVar indexes the string list holding 'recon' entries keyed by regime and zone.
        expLibVar = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 288, 0, 0))

        For i = 0 To expiredList.Counter

            x = expiredList.Id(i)
            ' Reads this regime's 'recon' entry for the zone.
            c = Val(game.Data.StringListObj(expLibVar).GetData3(0, RegID, 1, x, 2, "recon", 3))

            ' Anything below 1, including a result Val turns into 0, becomes 1; higher values pass
            ' through unchanged, so this pass only ever raises the entry to 1.
            If c < 1 Then
                'It is a knowledge, no evidence here
                c = 1

            End If

            ' The value is written back for every listed zone, whether or not it changed.
            game.Data.StringListObj(expLibVar).SetData3(0, RegID, 1, x, 2, "recon", 3, c, False)

        Next i

    End Sub
End Class
