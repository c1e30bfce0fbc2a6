' Plans moves for one front of an AI theater; each routine reads the theater's matrices and the
' current `front`. propUpWithFantasticUnits does not build moves. It adds virtual strength to
' empty road hexes in the caller's tTroops matrix and raises the caller's EnemyMoveLimit around
' each chosen hex, so later planning sees those hexes as held. SetDefendFlakMove scores own hexes
' for one anti-air unit, moves the cheapest-to-arrive AA unit there and sets the shared MoveList
' and Score. SetOverseasMove spreads a step count outward from the target's coastal hexes and
' sends each idle front unit to its reachable hex with the lowest count. MoveCostArtMove(i) and
' MoveCostMove(i) are indexed by position in front.artUnits and front.units.
Imports System.Math
Partial Public Class AITheater
    ''' <summary>
    ''' Changes tTroops and EnemyMoveLimit in place and returns nothing. Each placement adds
    ''' MorethanOneCounter to one hex. It also blocks that hex's first two rings from the next pick
    ''' and lowers the score of rings three and four.
    ''' </summary>
    Sub propUpWithFantasticUnits(ByVal EnemyMoveLimit As AIMatrix, ByVal tTroops As AIMatrix, ByVal ByValtOwner As AIMatrix)
        Dim x As Integer
        Dim y As Integer
        Dim NHex As Coordinate
        Dim half As Integer
        Dim powerUnderFront As Integer
        Dim aae As Integer
        Dim ii As Integer
        Dim i As Integer
        Dim i2 As Integer
        Dim u As Integer
        Dim MaxSearchHex As Integer
        Dim maxScreen As Integer
        Dim fullhex As Integer
        Dim emptyhex As Integer
        Dim MarginHex As Integer
        Dim dist As Integer
        Dim d As Integer
        Dim unitsPerHex As Integer
        Dim AttackerID As Integer
        'start on front and try to move
        If front.addedFictivePower <= front.enemyPower / 2 Then Exit Sub
        If front.AverageStrength < 4.3 Then Exit Sub
        If ai.VAR_POWERPERENEMYHEX / 3 < CInt(front.enemyPower / front.FrontHexes) Then Exit Sub
        powerUnderFront = front.GetPowerUnderFront(True)

        ' Power under the front must be at least six times the enemy power.
        If powerUnderFront / 6 < front.enemyPower Then Exit Sub
        ' Roughly one placement per three front units, e.g. counter 8 gives 9 units and 3
        ' placements. The strength per placement is half the fictive power split across those
        ' placements.
        unitsPerHex = CInt((front.units.counter + 1) / 3)
        Dim MorethanOneCounter As Integer = 0
        If unitsPerHex > 0 Then MorethanOneCounter = CInt(front.addedFictivePower / 2) / unitsPerHex
        aae = 0
        If front.units.counter > -1 Then
            aae = CInt(powerUnderFront / (front.units.counter + 1))
        End If
        ' Clamps the per-hex strength to between a tenth and a third of the average unit power.
        ' E.g. power 900 over 9 units gives aae 100, so a value of 100 becomes 33.
        If MorethanOneCounter > aae / 3 Then MorethanOneCounter = CInt(aae / 3)
        If MorethanOneCounter < aae / 10 Then MorethanOneCounter = CInt(aae / 10)
        If unitsPerHex > CInt(front.FrontHexes / 3) Then unitsPerHex = CInt(front.FrontHexes / 3)
        ' The two steps chain. A single placement on a front of 12 hexes (cap 4) becomes 2 and
        ' then 3, and the strength is divided by 3 twice, i.e. by 9.
        If unitsPerHex = 1 And front.FrontHexes >= 5 Then
            unitsPerHex = 2
            MorethanOneCounter = CInt(MorethanOneCounter / 3)
        End If
        If unitsPerHex = 2 And front.FrontHexes >= 10 Then
            unitsPerHex = 3
            MorethanOneCounter = CInt(MorethanOneCounter / 3)
        End If
        ' Marks hexes held by the regime whose turn it is, and each such hex's neighbours, with 1.
        ' The next ring out is marked 2 when still 0. The placement filter skips values 1 and 2,
        ' keeping picks away from own territory.
        Dim AIHexArea As New AIMatrix(ai, Me.Width, Me.Height, Top, Left)
        maxScreen = 40
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Top).Regime = ai.game.Data.Turn Then
                    AIHexArea.Value(x, y) = 1
                    For i = 1 To 6
                        NHex = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(x, y, 0, i)
                        ' Neighbours outside the theater matrix are skipped, so hexes on the
                        ' theater edge get fewer marks.
                        If NHex.onmap And NHex.x >= 0 And NHex.y >= 0 And NHex.x <= Me.Width And NHex.y <= Me.Height Then
                            If AIHexArea.Value(NHex.x, NHex.y) = 0 Then
                                AIHexArea.Value(NHex.x, NHex.y) = 1
                                For i2 = 1 To 6
                                    Dim NHex2 As Coordinate = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(NHex.x, NHex.y, 0, i2)
                                    If NHex2.onmap And NHex2.x >= 0 And NHex2.y >= 0 And NHex2.x <= Me.Width And NHex2.y <= Me.Height Then

                                        If AIHexArea.Value(NHex2.x, NHex2.y) = 0 Then
                                            AIHexArea.Value(NHex2.x, NHex2.y) = 2
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            Next
        Next

        ' Allows at most nine placements. Once unitsPerHex reaches 0, the remaining passes do
        ' nothing.
        For u = 1 To 9
            If unitsPerHex > 0 Then
                Dim rangeX As Integer = -1
                Dim rangeY As Integer = -1
                Dim rangeK As Integer = 0


                For x = 0 To Me.Width
                    For y = 0 To Me.Height

                        If Me.FrontAreaForAttack.Value(x, y) = front.FrontID Or Me.frontAreaForExtraDefend.Value(x, y) = front.FrontID Then
                            ' A candidate must be in this front's attack or extra-defend area. It
                            ' also needs TroopsReach at least maxScreen, owner value 2 in the
                            ' caller's matrix, and an area mark other than 1 or 2. Later in the
                            ' test it must have no troops yet and a road.
                            If Me.TroopsReach.Value(x, y) >= maxScreen And ByValtOwner.Value(x, y) = 2 And (AIHexArea.Value(x, y) = 0 Or AIHexArea.Value(x, y) > 2) Then
                                If ((Me.vpMatrix.Value(x, y) > 0 Or Me.Advance.Value(x, y) > 0) Or 1 = 1) And tTroops.Value(x, y) < 1 Then
                                    If ai.game.HandyFunctionsObj.HasHexRoad(Me.GetRealX(x), y + Top, 0) Then

                                        ' The score is the largest of schwerpunkt, advance and VP
                                        ' value, floored at 0 and scaled by 100. A ring-3 or
                                        ' ring-4 hex from an earlier pick is divided by 3 or 4,
                                        ' e.g. 5*100 in ring 3 becomes 167.
                                        d = Math.Max(Math.Max(0, Me.schwerpunktMatrix.Value(x, y)), Math.Max(Me.Advance.Value(x, y), Me.vpMatrix.Value(x, y))) * 100
                                        If AIHexArea.Value(x, y) > 1 Then
                                            d = CInt(d / AIHexArea.Value(x, y))
                                        End If
                                        ' When enemy units exist, a hex whose enemy move limit is
                                        ' above 20 is ruled out. That covers the chosen hex and
                                        ' its first two rings after a placement (values 50, 40,
                                        ' 25).
                                        If Me.EnemyUnitCounter > -1 Then
                                            If EnemyMoveLimit.Value(x, y) > 20 Then
                                                d = -1
                                            End If
                                        End If
                                        ' Because rangeK starts at 0, only positive scores can
                                        ' win. On equal scores the first hex in scan order is
                                        ' kept.
                                        If d > rangeK Then
                                            rangeK = d
                                            rangeX = x
                                            rangeY = y
                                        End If

                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
                If rangeK > 0 And rangeX > -1 Then
                    ' Books the strength, uses up one placement and marks the hex 1, so it is
                    ' never chosen again in this call.
                    tTroops.Value(rangeX, rangeY) += MorethanOneCounter
                    unitsPerHex -= 1
                    AIHexArea.Value(rangeX, rangeY) = 1
                    If IsNothing(EnemyMoveLimit) = False Then
                        ' Raises EnemyMoveLimit to a floor without lowering it: 50 on the hex, 40
                        ' on neighbours, 25 on the second ring and 10 on the third. E.g. a
                        ' neighbour at 15 goes to 40, and one at 60 stays 60.
                        If 50 > EnemyMoveLimit.Value(rangeX, rangeY) Then
                            EnemyMoveLimit.Value(rangeX, rangeY) += (50 - EnemyMoveLimit.Value(rangeX, rangeY))
                        End If
                        For i = 1 To 6
                            NHex = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(rangeX, rangeY, 0, i)
                            If NHex.onmap And NHex.x >= 0 And NHex.y >= 0 And NHex.x <= Me.Width And NHex.y <= Me.Height Then
                                If 40 > EnemyMoveLimit.Value(NHex.x, NHex.y) Then
                                    EnemyMoveLimit.Value(NHex.x, NHex.y) += (40 - EnemyMoveLimit.Value(NHex.x, NHex.y))
                                End If
                                ' Rings are marked 2, 3 and 4 outward, but a lower existing mark
                                ' is kept. Own territory (1) stays excluded and overlapping rings
                                ' keep their strongest penalty.
                                If AIHexArea.Value(NHex.x, NHex.y) = 0 Or AIHexArea.Value(NHex.x, NHex.y) > 2 Then
                                    AIHexArea.Value(NHex.x, NHex.y) = 2
                                End If
                                For i2 = 1 To 6
                                    Dim NHex2 As Coordinate = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(NHex.x, NHex.y, 0, i2)
                                    If NHex2.onmap And NHex2.x >= 0 And NHex2.y >= 0 And NHex2.x <= Me.Width And NHex2.y <= Me.Height Then
                                        If 25 > EnemyMoveLimit.Value(NHex2.x, NHex2.y) Then
                                            EnemyMoveLimit.Value(NHex2.x, NHex2.y) += (25 - EnemyMoveLimit.Value(NHex2.x, NHex2.y))
                                        End If
                                        If AIHexArea.Value(NHex2.x, NHex2.y) = 0 Or AIHexArea.Value(NHex2.x, NHex2.y) > 3 Then
                                            AIHexArea.Value(NHex2.x, NHex2.y) = 3
                                        End If
                                        For i3 = 1 To 6
                                            Dim NHex3 As Coordinate = DrawMod.TGame.HandyFunctionsObj.HexNeighbour(NHex2.x, NHex2.y, 0, i3)
                                            If NHex3.onmap And NHex3.x >= 0 And NHex3.y >= 0 And NHex3.x <= Me.Width And NHex3.y <= Me.Height Then
                                                If 10 > EnemyMoveLimit.Value(NHex3.x, NHex3.y) Then
                                                    EnemyMoveLimit.Value(NHex3.x, NHex3.y) += (10 - EnemyMoveLimit.Value(NHex3.x, NHex3.y))
                                                End If
                                                If AIHexArea.Value(NHex3.x, NHex3.y) = 0 Or AIHexArea.Value(NHex3.x, NHex3.y) > 4 Then
                                                    AIHexArea.Value(NHex3.x, NHex3.y) = 4
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next
                    End If
                End If
                ' Lowers the reach threshold for the next pick even when none was found: 40, 30,
                ' 22, 16, 12, 9, 7 with CInt rounding.
                maxScreen = CInt(maxScreen * 0.75)
            End If
        Next
        'end on targethex and try to move AIHexArea(.., ..)=1
        'end on hex nearby on treuheit AIHexArea(.., ..)=2
    End Sub
    '******************************************************************
    Sub SetDefendFlakMove(ByRef passList As PassHexList, ByRef tempPassList As PassHexList, ByRef tryPassList As PassHexList, ByVal stimulateDefend As Integer, Optional ByVal MoveToFrontline As Boolean = False)
        ' Picks the single hex with the lowest score for anti-air cover, then moves one AA unit
        ' (TempCategory 5) there. A target that no AA unit can reach is recorded in passList with
        ' tag 2, so later calls skip it. triedX and triedY hold the chosen hex.
        Dim i As Integer
        MoveList = New AIMoveList
        Dim x As Integer
        Dim y As Integer
        Dim BestScore As Integer = 1
        Dim NewScore As Integer
        Dim maxRange As Integer
        Dim xx As Integer
        Dim yy As Integer
        Dim uid As Integer
        Dim r As Integer
        Dim aliveHexes As Integer
        Dim ii As Integer
        Dim u As Integer
        Dim DistancetoFront As Integer
        Dim valid As Boolean
        Dim un As Integer

        Dim MoveCost As Integer
        Dim MovePossible As Boolean
        Dim artMove As AIMove
        Dim AHex As Coordinate
        'set up only one flakunit
        BestScore = 9999
        triedX = -1
        triedY = -1
        maxRange = 2
        ' Product 6 and later uses the smallest AA range among the front's AA units, with
        ' negatives treated as 0. Earlier products use a fixed range of 2 and never take the exit
        ' below.
        If DrawMod.TGame.Data.Product >= 6 Then
            maxRange = 99
            For i = 0 To front.artUnits.counter
                uid = front.artUnits.unr(i)
                If uid > -1 Then
                    If ai.game.Data.UnitObj(uid).TempCategory = 5 Then
                        ii = DrawMod.TGame.HandyFunctionsObj.GetMaxAARange(uid)
                        If ii < maxRange Then
                            maxRange = ii
                        End If
                    End If
                End If
            Next
            If maxRange < 1 Then
                maxRange = 0
            End If
        End If
        ' When the AA range is computed and no AA unit is found, the value stays 99 and no move is
        ' planned.
        If maxRange = 99 Then Exit Sub
        For x = 0 To Me.Width
            For y = 0 To Me.Height
                If Me.Owner.Value(x, y) = 1 Then
                    ' VB's And binds tighter than Or. A hex passes if it is in this front's area,
                    ' or if it is in its attack area and has no troops. Both sides are always
                    ' evaluated.
                    If Me.FrontArea.Value(x, y) = front.FrontID Or Me.FrontAreaForAttack.Value(x, y) = front.FrontID And Me.allTroops.Value(x, y) = 0 Then
                        ' Starts at 700 and adds 200 when an enemy is within AA range. More units
                        ' on the hex lower the score further: -60, -110, -140 or -160 for 0, 1, 2
                        ' or more.
                        NewScore = 700

                        If maxRange >= 1 Then
                            If Me.enemyDistance.Value(x, y) < maxRange + 1 Then NewScore += 200
                        End If
                        If ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Top).UnitCounter = 0 Then
                            NewScore -= 60
                        ElseIf ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Top).UnitCounter = 1 Then
                            NewScore -= 110
                        ElseIf ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Top).UnitCounter = 2 Then
                            NewScore -= 140
                        ElseIf ai.game.Data.MapObj(0).HexObj(Me.GetRealX(x), y + Top).UnitCounter > 2 Then
                            NewScore -= 160
                        End If
                        ' Counts front units within AA range of the hex. The score then drops by
                        ' up to 75% in proportion to the share of units covered.
                        aliveHexes = 0
                        If front.units.counter > -1 Then
                            For r = 0 To front.units.counter
                                un = front.units.unr(r)
                                If un > -1 Then
                                    DistancetoFront = ai.game.HandyFunctionsObj.Distance(Me.GetRealX(x), y + Top, 0, ai.game.Data.UnitObj(un).X, ai.game.Data.UnitObj(un).Y, 0, 9999)
                                    If DistancetoFront <= maxRange Then
                                        aliveHexes += 1
                                    End If
                                End If
                            Next
                            ' Example: 790 with 4 of 8 units covered gives 790 - CInt(296.25) =
                            ' 494. A defend importance of 300 then subtracts 30.
                            NewScore = NewScore - CInt(NewScore * 0.75 * aliveHexes / (front.units.counter + 1))
                        End If
                        NewScore -= CInt(Me.HexDefendImportance(x, y) / 10)

                        If NewScore < BestScore Then
                            ' Hexes already tagged 2 in any of the three pass lists are skipped,
                            ' so a hex that failed once is not retried.
                            If Not passList.Exists(x, y, 2) AndAlso Not tempPassList.Exists(x, y, 2) AndAlso Not tryPassList.Exists(x, y, 2) Then

                                valid = False
                                ' Valid is set when any AA unit that passed the filter can reach
                                ' the hex. Every AA unit that can only arrive in a later turn adds
                                ' twice its cost to NewScore.
                                For u = 0 To front.artUnits.counter
                                    uid = front.artUnits.unr(u)
                                    If uid > -1 AndAlso ai.game.Data.UnitObj(uid).TempCategory = 5 AndAlso (Not MoveToFrontline OrElse (Not ai.game.Data.UnitObj(uid).DidMove And Not ai.game.Data.UnitObj(uid).DidAttack)) Then

                                        ' MoveCostArtMove is indexed by the unit's position u in
                                        ' front.artUnits, not by unit number. A cost within the
                                        ' unit's lowest AP means it can arrive this turn.
                                        If Me.MoveCostArtMove(u).Value(x, y) <= DrawMod.TGame.HandyFunctionsObj.GetLowestAp(uid, False) Then
                                            valid = True
                                        ElseIf Me.MoveCostArtMove(u).Value(x, y) < 999 Then
                                            valid = True

                                            NewScore = NewScore + 2 * Me.MoveCostArtMove(u).Value(x, y)
                                        End If
                                    End If
                                Next
                                ' The test is repeated because the travel-cost additions above can
                                ' push the score back above the best.
                                If NewScore < BestScore Then
                                    If valid Then
                                        BestScore = NewScore
                                        triedX = x
                                        triedY = y
                                    End If
                                End If

                            End If
                        End If
                    End If
                End If
            Next
        Next

        'bewegen
        If BestScore < 9999 Then
            xx = triedX
            yy = triedY

            Dim unitsMoved As New UnitList
            Dim unr As Integer
            Dim mover As Integer
            Dim ii1 As Integer
            Dim moveCostS As Integer
            Dim Dirhex As Coordinate
            Dim AHex2 As Coordinate
            Dim AHex3 As Coordinate
            Dim xy As Integer
            Dim cost As Integer
            Dim canMove(,) As Integer
            ReDim canMove(Me.Width, Me.Height)
            ' valid is false when the Loop Until is reached, so the body runs once and at most one
            ' AA unit is chosen.
            Do
                valid = False
                moveCostS = 9999
                mover = -1
                ii1 = -1
                For un = 0 To front.artUnits.counter
                    unr = front.artUnits.unr(un)
                    If unr > -1 Then
                        If ai.game.Data.UnitObj(unr).TempCategory = 5 Then
                            maxRange = 2

                            If DrawMod.TGame.Data.Product >= 6 Then
                                maxRange = DrawMod.TGame.HandyFunctionsObj.GetMaxAARange(unr)
                                If maxRange < 1 Then
                                    maxRange = 0
                                End If
                            End If

                            ' Looks for the AA unit with the lowest move cost to the target,
                            ' skipping units already on it. Under MoveToFrontline, units that
                            ' moved or attacked are skipped. The lines computing NewScore, i and
                            ' xy do not affect the choice.
                            If Not unitsMoved.CheckIfPresent(unr) AndAlso Me.MoveCostArtMove(un).Value(xx, yy) < moveCostS Then

                                If Not MoveToFrontline Or (Not ai.game.Data.UnitObj(unr).DidMove And Not ai.game.Data.UnitObj(unr).DidAttack) Then
                                    x = GetMatrixX(ai.game.Data.UnitObj(unr).X)
                                    y = ai.game.Data.UnitObj(unr).Y - Top
                                    If x <> xx Or y <> yy Then
                                        If maxRange >= 1 Then
                                            If Me.enemyDistance.Value(x, y) < maxRange + 1 Then NewScore = 200
                                        End If

                                        NewScore -= CInt(Me.HexDefendImportance(x, y) / 10)
                                        NewScore -= CInt(Me.MoveCostArtMove(un).Value(xx, yy) / 5)
                                        i = NewScore
                                        xy = BestScore
                                        If moveCostS > Me.MoveCostArtMove(un).Value(xx, yy) Then
                                            moveCostS = Me.MoveCostArtMove(un).Value(xx, yy)
                                            mover = unr
                                            AHex = Me.MoveFromArtMove(un).Value(xx, yy)
                                            ii1 = un
                                        End If

                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

                ' A cost of 999 or more is treated as unreachable, so no unit is added.
                If moveCostS < 999 Then
                    unitsMoved.add(mover, ii1, -1, -1)
                End If
                valid = False
            Loop Until Not valid
            ' With a unit chosen, each one gets an artillery-flagged move. With none, the hex goes
            ' into passList so the search above skips it next time.
            If unitsMoved.counter > -1 Then
                For ii = 0 To unitsMoved.counter
                    mover = unitsMoved.unr(ii)
                    ii1 = unitsMoved.data(ii)

                    Dirhex.onmap = True
                    Dirhex.x = xx
                    Dirhex.y = yy
                    ' Under MoveToFrontline the route is walked back from the target via
                    ' MoveFromArtMove until a hex is reached within the unit's lowest AP. The walk
                    ' stops after 99 steps or at an off-map step, and that off-map case produces
                    ' no move.
                    If MoveToFrontline Then
                        NewScore = 0
                        Do While Dirhex.onmap And NewScore < 99
                            NewScore += 1
                            If Me.MoveCostArtMove(ii1).Value(Dirhex.x, Dirhex.y) <= ai.game.HandyFunctionsObj.GetLowestAp(mover, False) Then
                                Exit Do
                            End If
                            Dirhex = Me.MoveFromArtMove(ii1).Value(Dirhex.x, Dirhex.y)
                        Loop

                        xx = Dirhex.x
                        yy = Dirhex.y
                    End If
                    If Dirhex.onmap Then
                        artMove = New AIMove
                        artMove.UnitAIid = ai.game.Data.UnitObj(mover).AIid
                        artMove.IsArt = True

                        artMove.MoveTo.x = Me.GetRealX(xx)
                        artMove.MoveTo.y = yy + Top
                        artMove.MoveTo.onmap = True

                        MoveList.AddMove(artMove)
                        MoveList.ArtPresent = True

                    End If

                Next
            Else
                'condition not passable
                passList.AddCoord(xx, yy, 2)
            End If
        End If
        ' The score falls as BestScore and stimulateDefend rise, floored at 0. E.g. BestScore 150
        ' and stimulateDefend 20 give 200-150-40 = 10. It is only set when a move was made.
        If MoveList.Counter > -1 Then
            Score = 200 - BestScore - stimulateDefend * 2
            If 0 > Score Then
                Score = 0
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sends idle front units toward the sea coast of the target's landmass. Each unit goes to the
    ''' reachable hex with the lowest step count from that coast.
    ''' </summary>
    Sub SetOverseasMove()
        MoveList = New AIMoveList
        ' Without the iMap grid the move list stays empty.
        If IsNothing(ai.se1ai.iMap) Then Exit Sub

        Dim triedValid As Boolean
        Dim AnyIsland As Boolean
        Dim BestX As Integer
        Dim BestY As Integer
        Dim newX As Integer
        Dim newY As Integer
        Dim moveToCount As Integer
        Dim done As Boolean
        Dim ii As Integer
        Dim NewMove As AIMove
        Dim AIHex As New AIMatrix(ai, Me.Width, Me.Height, Top, Left)
        Dim selectMatrix(ai.game.Data.MapObj(0).MapWidth, ai.game.Data.MapObj(0).MapHeight) As Integer
        Dim oneiMapValue As Integer
        Dim NHex As Coordinate
        Dim unr As Integer
        ' Every hex starts at 9999. The target is 0. Hexes with the target's iMap value that
        ' border the sea are 1. Both are seeded into wave 1 of selectMatrix.
        AIHex.SetAllValuesTo(9999)
        AIHex.Value(front.targetX, front.targetY) = 0
        selectMatrix(front.targetX, front.targetY) = 1
        oneiMapValue = ai.se1ai.iMap.Value(front.targetX, front.targetY)
        For x = 0 To ai.game.Data.MapObj(0).MapWidth
            For y = 0 To ai.game.Data.MapObj(0).MapHeight
                If ai.se1ai.iMap.Value(x, y) = oneiMapValue Then

                    If ai.game.HandyFunctionsObj.IsHexNextToSea(x, y, 0) Then
                        AIHex.Value(x, y) = 1
                        selectMatrix(x, y) = 1
                    End If
                End If
            Next
        Next

        done = False

        moveToCount = 0
        AnyIsland = False
        ' Pass k expands only hexes first reached in wave k. A neighbour gets the hex's count plus
        ' 1 when that is lower than its current count. The edge also needs a positive
        ' LIStotalHistory entry for that direction. The loop ends on a pass with no change.
        Do While done = False
            moveToCount = moveToCount + 1
            done = True
            For x = 0 To ai.game.Data.MapObj(0).MapWidth
                For y = 0 To ai.game.Data.MapObj(0).MapHeight
                    If selectMatrix(x, y) = moveToCount Then
                        For xy = 1 To 6
                            NHex = ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, xy)
                            If NHex.onmap Then
                                If AIHex.Value(x, y) < AIHex.Value(NHex.x, NHex.y) _
                                    AndAlso Me.ai.game.Data.MapObj(0).HexObj(x, y).LIStotalHistory(xy - 1) > 0 Then
                                    AIHex.Value(NHex.x, NHex.y) = AIHex.Value(x, y) + 1
                                    selectMatrix(NHex.x, NHex.y) = moveToCount + 1
                                    done = False
                                    AnyIsland = True
                                End If
                            End If
                        Next
                    End If
                Next
            Next

        Loop
        'test complete supply zone
        AIHex.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, Me.Owner, 1, False, False, True, 0, False, 1.0F, 0, Nothing, -1, -1, -1, -1)

        ' If the wave never spread past the seeds, no moves are made.
        If AnyIsland = False Then
            Exit Sub
        End If
        ' x is the position in front.units, matching the MoveCostMove(x) matrix used below.
        For x = 0 To front.units.counter
            unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(x))
            If unr > -1 Then
                If Not ai.game.Data.UnitObj(unr).DidMove And Not ai.game.Data.UnitObj(unr).DidAttack Then
                    Dim falseX As Boolean = False
                    ' A unit already on the target is left in place.
                    If ai.game.Data.UnitObj(unr).X = front.targetX And ai.game.Data.UnitObj(unr).Y = front.targetY Then
                        falseX = True
                    End If

                    If Not falseX Then
                        Dim DistancetoFront As Integer
                        DistancetoFront = 9999999
                        BestX = -1
                        For newX = 0 To Me.Width
                            For newY = 0 To Me.Height
                                ' Among hexes reachable this turn, the pick minimises step count
                                ' times 100 plus move cost, so step count dominates. E.g. count 2
                                ' at cost 30 (230) beats count 3 at cost 0 (300).
                                If MoveCostMove(x).Value(newX, newY) <= ai.game.HandyFunctionsObj.GetLowestAp(unr, False) Then
                                    If AIHex.Value(newX, newY) * 100 + MoveCostMove(x).Value(newX, newY) < DistancetoFront Then
                                        DistancetoFront = AIHex.Value(newX, newY) * 100
                                        DistancetoFront += MoveCostMove(x).Value(newX, newY)
                                        BestX = newX
                                        BestY = newY
                                    End If
                                End If
                            Next
                        Next
                        If BestX > -1 Then
                            NewMove = New AIMove
                            NewMove.UnitAIid = ai.game.Data.UnitObj(unr).AIid

                            NewMove.MoveTo.x = Me.GetRealX(BestX)
                            NewMove.MoveTo.y = BestY + Top
                            NewMove.MoveTo.onmap = True

                            MoveList.AddMove(NewMove)

                        End If
                    End If


                End If
            End If
        Next
    End Sub

End Class
