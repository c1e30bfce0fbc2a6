' Builds a per-front target matrix (schwerpunktMatrix) and fills the init* score fields from
' troop, supply, VP and road data on the theater's local grid. MakeSchwerpunktMatrix sets flags
' from the front's strength, scores road hexes from Advance and the enemy move-limit and
' bottleneck matrices, and picks up to two owner-2 road hexes next to owner-1 hexes. From each
' pick it walks down falling enemy supply and raises the hexes it passes. It then limits the
' result to the front and averages it. GetInitialScores and getInitialScores2 store the helper
' results below: troop totals, weighted hex scores, and the share of troops beyond the maximum
' supply range. Every loop runs 0..Width by 0..Height, and map hexes are read through GetRealX(i)
' and j + Top.
Partial Public Class AITheater


    ''' <summary>
    ''' Produces schwerpunktMatrix in three passes: score candidates and seed the best one or two;
    ''' pick connected owner-2 road hexes from the expanded values; then walk from each pick and
    ''' reshape. If no hex scores above zero in the first pass, the matrix is left zeroed with no
    ''' seeds.
    ''' </summary>
    Public Sub MakeSchwerpunktMatrix()

        Dim doschwerpunkts As Boolean = False
        Dim doattackschwerpunkts As Boolean = False
        Dim dodefenseschwerpunkts As Boolean = False
        Dim inited As Boolean = False
        Dim createdOwnAttackSchwerpunkt1 As Boolean = False
        Dim createdOwnAttackSchwerpunkt2 As Boolean = False


        ' The thresholds run from strongest to weakest. AverageStrength 4.5 with UnitCountRatio
        ' 0.45 and VAR_ZONES_TYPE 2 turns on all of defense, Advance, move-limit and attack
        ' scoring. AverageStrength 3.5 turns on Advance and move-limit scoring, and second picks
        ' only at a ratio of at least 1.
        If Me.front.AverageStrength >= 4.8 Then
            dodefenseschwerpunkts = True
            If front.UnitCountRatio >= 0.33 Then
                doattackschwerpunkts = True
                doschwerpunkts = True
            End If
        ElseIf front.AverageStrength >= 4.3 Then
            dodefenseschwerpunkts = True
            ' Reset here and set again only for zone type 2, so in this band the move-limit term
            ' depends on the zone type alone.
            createdOwnAttackSchwerpunkt2 = False
            If ai.VAR_ZONES_TYPE = 2 Then
                createdOwnAttackSchwerpunkt2 = True
            End If
            If front.UnitCountRatio >= 0.4 Then
                doattackschwerpunkts = True
                doschwerpunkts = True
            End If
        ElseIf front.AverageStrength >= 4 Then
            doschwerpunkts = True
            dodefenseschwerpunkts = True
            If ai.VAR_ZONES_TYPE = 2 Then
                createdOwnAttackSchwerpunkt2 = True
            End If
            If front.UnitCountRatio >= 0.5 Then
                doattackschwerpunkts = True
            End If
        Else
            doschwerpunkts = True
            createdOwnAttackSchwerpunkt2 = True
            If front.UnitCountRatio >= 1 Then
                doattackschwerpunkts = True
            End If
        End If

        ' The working matrix starts from the Advance values, which the first scoring pass reads as
        ' the doschwerpunkts term.
        schwerpunktMatrix = Me.Advance.Clone()

        ' The attack walk below reads enemySupplyOwnFront, so it falls back to enemySupply when
        ' nothing has been assigned.
        If IsNothing(Me.enemySupplyOwnFront) Then
            Me.enemySupplyOwnFront = Me.enemySupply
        End If

        ' hasconnection marks owner-2 hexes that touch an owner-1 hex at enemyDistance 1.
        ' bestsupply holds the lowest friendly supply that reaches such a hex across a road.
        Dim hasconnection(Me.Width, Me.Height) As Integer
        Dim bestsupply(Me.Width, Me.Height) As Integer
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim m As Integer
        Dim n As Integer
        Dim maxAdvX As Integer
        Dim maxAdvY As Integer
        Dim maxAdv As Integer
        Dim maxAdvX2 As Integer
        Dim maxAdvY2 As Integer
        Dim maxAdv2 As Integer
        Dim templ As Integer
        Dim tempnn As Integer
        Dim cnt2 As Integer
        Dim contc As Boolean
        Dim attackpts As Integer
        Dim attackpts2 As Integer
        Dim blockthreat As Integer
        Dim blockthreat2 As Integer

        Dim MadeNeighborSchwerpunkt As Boolean(,)

        Dim cnt As Integer
        Dim bestSupply2 As Integer
        Dim bestvalue As Integer
        Dim templastmovedir As Integer
        Dim tempadvance As Coordinate
        Dim next2 As Coordinate
        Dim next3 As Coordinate

        ' 999 marks a hex not reached by road; the pick filters below drop it unless
        ' VAR_SUPPLY_25PERCENT_RANGE is above 999.
        For i = 0 To Me.Width
            For j = 0 To Me.Height
                bestsupply(i, j) = 999
            Next
        Next
        ' maxAdvX and maxAdvX2 at -1 mean no candidate yet. The maxima start at 0, so a hex needs
        ' a positive score to be picked.
        maxAdv = 0
        maxAdvX = -1
        maxAdv2 = 0
        maxAdvX2 = -1
        For i = 0 To Me.Width
            For j = 0 To Me.Height
                ' Every direction l from an owner-1 contact hex is checked. An owner-2 neighbour
                ' is marked connected even without a road, but bestsupply is lowered only when the
                ' source hex has a road in side l - 1.
                If Me.enemyDistance.Value(i, j) = 1 And Me.Owner.Value(i, j) = 1 Then
                    For l = 1 To 6
                        next2 = ai.game.HandyFunctionsObj.HexNeighbour(i, j, 0, l)
                        If next2.onmap And next2.x >= 0 And next2.y >= 0 And next2.x <= Me.Width And next2.y <= Me.Height Then
                            If Me.Owner.Value(next2.x, next2.y) = 2 Then
                                hasconnection(next2.x, next2.y) = 1
                                If bestsupply(next2.x, next2.y) > Me.FriendlySupply.Value(i, j) Then
                                    If Me.ai.game.Data.MapObj(0).HexObj(Me.GetRealX(i), j + Me.Top).RoadType(l - 1) > -1 Then
                                        bestsupply(next2.x, next2.y) = Me.FriendlySupply.Value(i, j)
                                        ' A river on that side without a bridge doubles the
                                        ' carried supply. For example, friendly supply 4 becomes 8
                                        ' and is less likely to pass the 25-percent filter.
                                        If Me.ai.game.Data.MapObj(0).HexObj(Me.GetRealX(i), j + Me.Top).RiverType(l - 1) > -1 Then
                                            If Me.ai.game.Data.MapObj(0).HexObj(Me.GetRealX(i), j + Me.Top).Bridge(l - 1) = False Then
                                                bestsupply(next2.x, next2.y) = Me.FriendlySupply.Value(i, j) * 2
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
                ' Only hexes with a Location and a road can score, but every hex is zeroed in this
                ' pass after its value is read. This leaves at most the two winners to be seeded
                ' with 1000 below.
                If (Me.ai.game.Data.MapObj(0).HexObj(Me.GetRealX(i), j + Me.Top).Location > -1 And ai.game.HandyFunctionsObj.HasHexRoad(Me.GetRealX(i), j + Me.Top, 0)) Then

                    attackpts = 0
                    attackpts2 = 0
                    ' Example with every flag on: Advance 50, BaseEnemyMoveLimit 40,
                    ' EnemyBottleneckOwnFrontOnly 16 gives attackpts 50 + 20 + 8 = 78 and
                    ' attackpts2 60 + 16 = 76. The move-limit and bottleneck terms need the
                    ' Advance value to be above zero.
                    If doschwerpunkts Then
                        attackpts += Me.schwerpunktMatrix.Value(i, j)
                    End If
                    If createdOwnAttackSchwerpunkt2 And Me.schwerpunktMatrix.Value(i, j) > 0 Then
                        attackpts += CInt((100 - Me.BaseEnemyMoveLimit.Value(i, j)) / 3)
                        attackpts2 += 100 - Me.BaseEnemyMoveLimit.Value(i, j)
                    End If
                    If dodefenseschwerpunkts And Me.schwerpunktMatrix.Value(i, j) > 0 Then
                        attackpts += CInt(Math.Sqrt(Me.EnemyBottleneckOwnFrontOnly.Value(i, j)) * 2)
                        attackpts2 += CInt(Math.Sqrt(Me.EnemyBottleneckOwnFrontOnly.Value(i, j)) * 4)
                    End If

                    ' The second maximum is updated only when a hex does not beat the first one. A
                    ' new leader therefore replaces the old leader without moving it into second
                    ' place.
                    If attackpts > maxAdv Then
                        maxAdv = attackpts
                        maxAdvX = i
                        maxAdvY = j
                        Me.schwerpunktMatrix.Value(i, j) = 0
                    ElseIf attackpts2 > maxAdv2 And doattackschwerpunkts Then
                        maxAdv2 = attackpts2
                        maxAdvX2 = i
                        maxAdvY2 = j
                        Me.schwerpunktMatrix.Value(i, j) = 0
                    Else
                        Me.schwerpunktMatrix.Value(i, j) = 0
                    End If

                Else
                    Me.schwerpunktMatrix.Value(i, j) = 0
                End If

            Next
        Next

        ' The winners are seeded with 1000 and passed to
        ' ExpandValueForAnyRegimeOverRoadOnly_Dc4version with no limit matrix. The picks below
        ' read whatever values it leaves.
        If maxAdvX > -1 Then
            Me.schwerpunktMatrix.Value(maxAdvX, maxAdvY) = 1000

            If maxAdvX2 > -1 Then
                Me.schwerpunktMatrix.Value(maxAdvX2, maxAdvY2) = 1000
            End If

            schwerpunktMatrix.ExpandValueForAnyRegimeOverRoadOnly_Dc4version(0.9, Nothing, 1, False) 'Schwerpunkt

            ' The maxima are reset so the same variables now hold the actual targets, chosen from
            ' the expanded values instead of the first-pass scores.
            maxAdv = 0
            maxAdvX = -1
            maxAdv2 = 0
            maxAdvX2 = -1

            For i = 0 To Me.Width
                For j = 0 To Me.Height
                    ' A target must be an owner-2 contact hex inside this front's area, with
                    ' road-reached supply under VAR_SUPPLY_25PERCENT_RANGE and a road of its own.
                    ' The strict > keeps the first hex in i-then-j order on ties.
                    If hasconnection(i, j) = 1 And Me.FrontArea.Value(i, j) = Me.front.FrontID And bestsupply(i, j) < Me.ai.VAR_SUPPLY_25PERCENT_RANGE Then
                        If schwerpunktMatrix.Value(i, j) > maxAdv Then
                            If ai.game.HandyFunctionsObj.HasHexRoad(Me.GetRealX(i), j + Me.Top, 0) Then

                                maxAdv = schwerpunktMatrix.Value(i, j)
                                maxAdvX = i
                                maxAdvY = j

                            End If
                        End If
                    End If
                Next
            Next

            ' Before choosing a second target, the first pick and its rings one and two away are
            ' zeroed, and the ring three away is halved. A ring-three hex reached from two
            ' ring-two hexes is halved twice, for example 80 becomes 20.
            If doattackschwerpunkts And maxAdvX > -1 Then

                schwerpunktMatrix.Value(maxAdvX, maxAdvY) = 0

                For l = 1 To 6
                    next2 = ai.game.HandyFunctionsObj.HexNeighbour(maxAdvX, maxAdvY, 0, l)
                    If next2.onmap And next2.x >= 0 And next2.y >= 0 And next2.x <= Me.Width And next2.y <= Me.Height Then
                        Me.schwerpunktMatrix.Value(next2.x, next2.y) = 0

                        For k = 1 To 6
                            tempadvance = ai.game.HandyFunctionsObj.HexNeighbour(next2.x, next2.y, 0, k)
                            If tempadvance.onmap And tempadvance.x >= 0 And tempadvance.y >= 0 And tempadvance.x <= Me.Width And tempadvance.y <= Me.Height Then
                                Me.schwerpunktMatrix.Value(tempadvance.x, tempadvance.y) = 0

                                For m = 1 To 6
                                    next3 = ai.game.HandyFunctionsObj.HexNeighbour(tempadvance.x, tempadvance.y, 0, m)
                                    If next3.onmap And next3.x >= 0 And next3.y >= 0 And next3.x <= Me.Width And next3.y <= Me.Height Then
                                        ' This halving can also hit ring-one and ring-two hexes
                                        ' that are still to be zeroed by later directions, so the
                                        ' zeroing wins for those.
                                        Me.schwerpunktMatrix.Value(next3.x, next3.y) = CInt(Me.schwerpunktMatrix.Value(next3.x, next3.y) / 2)
                                    End If
                                Next

                            End If
                        Next

                    End If


                Next

                ' The second target uses the same filters as the first, but reads the suppressed
                ' matrix, so it lands away from the first. It stays at -1 if nothing remains above
                ' zero.
                For i = 0 To Me.Width
                    For j = 0 To Me.Height
                        If hasconnection(i, j) = 1 And Me.FrontArea.Value(i, j) = Me.front.FrontID And bestsupply(i, j) < Me.ai.VAR_SUPPLY_25PERCENT_RANGE Then
                            If schwerpunktMatrix.Value(i, j) > maxAdv2 Then
                                If ai.game.HandyFunctionsObj.HasHexRoad(Me.GetRealX(i), j + Me.Top, 0) Then

                                    maxAdv2 = schwerpunktMatrix.Value(i, j)
                                    maxAdvX2 = i
                                    maxAdvY2 = j

                                End If

                            End If
                        End If
                    Next
                Next



            End If

            ' The matrix is cleared again and reseeded with 100 only at the final targets.
            ' BaseEnemyMoveLimit is then passed to the expansion as its limit matrix.
            schwerpunktMatrix.SetAllValuesTo(0)

            If maxAdvX > -1 Then

                schwerpunktMatrix.Value(maxAdvX, maxAdvY) = 100

                If maxAdvX2 > -1 Then
                    schwerpunktMatrix.Value(maxAdvX2, maxAdvY2) = 100
                End If

                schwerpunktMatrix.ExpandValueForAnyRegimeOverRoadOnly_Dc4version(0.9, Me.BaseEnemyMoveLimit, 1, False)

                Dim use2Schwerpunkts As Integer = 1
                If maxAdvX2 > -1 Then
                    use2Schwerpunkts = 2
                End If

                ' Shared by both walks, so a hex on both paths is inverted once and then gets +10
                ' for the later visit.
                Dim madeadvance(Me.Width, Me.Height) As Boolean

                For cycle = 1 To use2Schwerpunkts

                    cnt2 = 0
                    cnt = 0
                    If cycle = 1 Then
                        tempadvance.x = maxAdvX
                        tempadvance.y = maxAdvY
                    Else
                        tempadvance.x = maxAdvX2
                        tempadvance.y = maxAdvY2
                    End If
                    tempadvance.onmap = True

                    ' The walk ends when HexNeighbour returns an off-map hex or the step cap is
                    ' hit. A step that finds no direction leaves tempadvance unchanged, so the
                    ' loop spins until the cap.
                    While cnt2 = 0 And tempadvance.onmap

                        cnt += 1

                        bestvalue = 9999
                        templastmovedir = 0

                        ' Picks the neighbour with lower enemySupplyOwnFront that has the smallest
                        ' drop. From 12, neighbours at 10 and 11 give drops 2 and 1, so the 11
                        ' wins; on ties the first direction is kept.
                        For l = 1 To 6

                            next2 = ai.game.HandyFunctionsObj.HexNeighbour(tempadvance.x, tempadvance.y, 0, l)
                            If next2.onmap And next2.x >= 0 And next2.y >= 0 And next2.x <= Me.Width And next2.y <= Me.Height Then
                                If Me.enemySupplyOwnFront.Value(next2.x, next2.y) < Me.enemySupplyOwnFront.Value(tempadvance.x, tempadvance.y) Then
                                    If bestvalue > Me.enemySupplyOwnFront.Value(tempadvance.x, tempadvance.y) - Me.enemySupplyOwnFront.Value(next2.x, next2.y) Then
                                        bestvalue = Me.enemySupplyOwnFront.Value(tempadvance.x, tempadvance.y) - Me.enemySupplyOwnFront.Value(next2.x, next2.y)
                                        templastmovedir = l
                                    End If
                                End If
                            End If
                        Next

                        If templastmovedir = 0 Then
                            'no lower enemy supply

                            For l = 1 To 6
                                next2 = ai.game.HandyFunctionsObj.HexNeighbour(tempadvance.x, tempadvance.y, 0, l)
                                If next2.onmap And next2.x >= 0 And next2.y >= 0 And next2.x <= Me.Width And next2.y <= Me.Height Then


                                    ' Used only when no neighbour has lower enemy supply. It moves
                                    ' toward higher friendlySupplyIdeal and scores ten times the
                                    ' rise, so a rise of 3 scores 30. bestvalue is still 9999
                                    ' here, so a rise of 1000 or more is never taken.
                                    If Me.friendlySupplyIdeal.Value(next2.x, next2.y) > Me.friendlySupplyIdeal.Value(tempadvance.x, tempadvance.y) Then
                                        If bestvalue > 10 * (Me.friendlySupplyIdeal.Value(next2.x, next2.y) - Me.friendlySupplyIdeal.Value(tempadvance.x, tempadvance.y)) Then
                                            bestvalue = 10 * (Me.friendlySupplyIdeal.Value(next2.x, next2.y) - Me.friendlySupplyIdeal.Value(tempadvance.x, tempadvance.y))
                                            templastmovedir = l
                                        End If
                                    End If
                                End If
                            Next
                        End If

                        If templastmovedir > 0 Then
                            tempadvance = ai.game.HandyFunctionsObj.HexNeighbour(tempadvance.x, tempadvance.y, 0, templastmovedir)
                            ' On first arrival the value v becomes 200 - v, so a hex the expansion
                            ' left at 70 becomes 130. This ranks hexes with lower expanded values
                            ' higher along the path. Hexes with value 0 are passed through
                            ' unchanged.
                            If schwerpunktMatrix.Value(tempadvance.x, tempadvance.y) > 0 Then
                                If madeadvance(tempadvance.x, tempadvance.y) = False Then
                                    schwerpunktMatrix.Value(tempadvance.x, tempadvance.y) = 200 - schwerpunktMatrix.Value(tempadvance.x, tempadvance.y)
                                    madeadvance(tempadvance.x, tempadvance.y) = True
                                Else
                                    schwerpunktMatrix.Value(tempadvance.x, tempadvance.y) = schwerpunktMatrix.Value(tempadvance.x, tempadvance.y) + 10
                                End If
                            End If
                        End If


                        ' Caps each walk at Width + Height + 1 steps, for example 71 steps on a 40
                        ' by 30 grid.
                        If cnt > Me.Width + Me.Height Then
                            cnt2 = 1
                        End If
                    End While 'attack precalc
                Next


                'Average the Schwerpunktmatrix so troops favor frontline vs backline

                For i = 0 To Me.Width
                    ' Inside the front, owner-1 hexes are divided by 1 + enemyDistance, so 130 at
                    ' distance 2 drops to about 43. Owner-2 and distance-0 hexes keep their
                    ' values, and hexes outside the front are cleared before the averaging step.
                    For j = 0 To Me.Height
                        If Me.FrontArea.Value(i, j) = Me.front.FrontID Then
                            If Me.Owner.Value(i, j) = 1 And Me.enemyDistance.Value(i, j) > 0 Then
                                schwerpunktMatrix.Value(i, j) = schwerpunktMatrix.Value(i, j) / (1 + Me.enemyDistance.Value(i, j))
                            End If
                        Else
                            schwerpunktMatrix.Value(i, j) = 0
                        End If
                    Next
                Next

                'Make averaging
                schwerpunktMatrix = schwerpunktMatrix.AverageValuesForAnyRegime(1, False, False)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Records two hex-score baselines for owner 1, and owner 2's share of troopsstrength on hexes
    ''' whose enemySupply exceeds the maximum range, first over all hexes and then within
    ''' FrontAreaForAttack.
    ''' </summary>
    Public Sub getInitialScores2()

        initHexes = GetInitialFrontAreaHexes(Me.allTroops, Me.Owner, 1)
        initHexesTot = GetInitialHexes(Me.allTroops, Me.Owner, 1)

        initEncRatio3 = GetTroopsRatioOutOfSupply(Me.enemySupply, Me.troopsstrength, Me.Owner, 2)
        initEncRatio4 = GetTroopsFrontRatioOutOfSupply(Me.enemySupply, Me.troopsstrength, Me.Owner, 2)

    End Sub


    Public Sub GetInitialScores()

        ' A new matrix is needed because Setsupplymatrix fills it below, and initEncRatio1 and
        ' initEncRatio2 read it afterward.
        FriendlySupplyAfterEnemyMove = New AIMatrix(ai, Width, Height, Top, Left)

        ' These two ratios read the current FriendlySupply directly, so they do not depend on the
        ' supply matrix built later in this method.
        initEncRatio5 = GetTroopsRatioOutOfSupply(Me.FriendlySupply, Me.allTroops, Me.Owner, 1) 'for convoy troop count

        initEncRatio6 = GetTroopsFrontRatioOutOfSupply(Me.FriendlySupply, Me.allTroops, Me.Owner, 1) 'for convoy troop count

        Dim temppublicthreatmatrix As AIMatrix
        Dim temppublicownermatrix As AIMatrix
        Dim i As Integer
        Dim j As Integer
        Dim threatvalue As Integer
        Dim temppublicthreatmatrix2 As AIMatrix
        Dim threatvalue2 As Integer


        ' The troop counts, the supply computation and ratios 1 and 2 all read these clones rather
        ' than allTroops and Owner themselves.
        temppublicthreatmatrix = Me.allTroops.Clone
        temppublicownermatrix = Me.Owner.Clone

        InitTotalTroops = GetInitialTotalTroops(temppublicthreatmatrix, temppublicownermatrix, 1)
        initFrontTroops = GetInitialFrontTroops(temppublicthreatmatrix, temppublicownermatrix, 1)

        Setsupplymatrix(Me.FriendlySupplyAfterEnemyMove, temppublicownermatrix, 1, False)

        initEncRatio1 = GetTroopsRatioOutOfSupply(Me.FriendlySupplyAfterEnemyMove, temppublicthreatmatrix, temppublicownermatrix, 1)
        initEncRatio2 = GetTroopsFrontRatioOutOfSupply(Me.FriendlySupplyAfterEnemyMove, temppublicthreatmatrix, temppublicownermatrix, 1)

        initOrigEnemyUnits = 0
        ' Sums UnitCounter + 1 over owner-2 hexes in this front's area; a counter of 2 adds 3, and
        ' hexes at -1 add nothing.
        For i = 0 To Me.Width
            For j = 0 To Me.Height
                If Me.ai.game.Data.MapObj(0).HexObj(Me.GetRealX(i), Me.Top + j).UnitCounter > -1 Then
                    If Me.FrontArea.Value(i, j) = Me.front.FrontID And Me.Owner.Value(i, j) = 2 Then
                        initOrigEnemyUnits += Me.ai.game.Data.MapObj(0).HexObj(Me.GetRealX(i), Me.Top + j).UnitCounter + 1
                    End If
                End If
            Next
        Next

    End Sub


    ''' <summary>
    ''' Sums tTroops over hexes whose tOwner value equals USEOWNER, bounded by tTroops' size; it
    ''' returns 0 when no hex matches.
    ''' </summary>
    Public Function GetInitialTotalTroops(ByRef tTroops As AIMatrix, ByRef tOwner As AIMatrix, ByVal USEOWNER As Integer) As Integer

        Dim tm As Integer = 0

        Dim i As Integer
        Dim j As Integer
        Dim use As Integer
        Dim a As Integer

        For i = 0 To tTroops.Width
            For j = 0 To tTroops.Height
                If tOwner.Value(i, j) = USEOWNER Then
                    a = tTroops.Value(i, j)

                    tm += a
                End If
            Next
        Next

        Return tm
    End Function
    ''' <summary>
    ''' Same sum as GetInitialTotalTroops, limited to hexes in this front's FrontArea. FrontArea is
    ''' indexed with tTroops' bounds, so both must cover the same grid.
    ''' </summary>
    Public Function GetInitialFrontTroops(ByRef tTroops As AIMatrix, ByRef tOwner As AIMatrix, ByVal USEOWNER As Integer) As Integer

        Dim tm As Integer = 0

        Dim i As Integer
        Dim j As Integer
        Dim use As Integer
        Dim a As Integer

        For i = 0 To tTroops.Width
            For j = 0 To tTroops.Height
                If tOwner.Value(i, j) = USEOWNER Then
                    If Me.FrontArea.Value(i, j) = Me.front.FrontID Then
                        a = tTroops.Value(i, j)

                        tm += a
                    End If
                End If
            Next
        Next

        Return tm

    End Function


    ''' <summary>
    ''' Scores owner hexes that pass the retreat and supply gates. Front-area hexes get a full
    ''' weighted score, and other hexes get only a small VP term. tTroops supplies only the loop
    ''' bounds.
    ''' </summary>
    Public Function GetInitialFrontAreaHexes(ByRef tTroops As AIMatrix, ByRef tOwner As AIMatrix, ByVal USEOWNER As Integer) As Integer

        Dim tm As Integer = 0

        Dim i As Integer
        Dim j As Integer
        Dim use As Integer
        Dim a As Integer
        Dim d As Integer
        Dim added As Integer

        Dim roadcount As Integer
        Dim lowestroadcost As Integer

        For i = 0 To tTroops.Width
            For j = 0 To tTroops.Height
                If tOwner.Value(i, j) = USEOWNER Then
                    ' With a Stance other than 3, hexes whose retreatBackup is above 200 are
                    ' skipped. The ">= 999" reset further down can therefore only apply under
                    ' Stance 3.
                    If Me.front.Stance = 3 Or (Me.retreatBackup.Value(i, j) <= 200) Then
                        If Me.friendlySupplyIdeal.Value(i, j) < Me.ai.VAR_SUPPLY_25PERCENT_RANGE Then

                            If Me.FrontArea.Value(i, j) = Me.front.FrontID Then
                                a = 1

                                ' The VP weight depends on where the hex sits. Hexes on this front
                                ' in ai.frontMatrix, or off the frontlines and held by another
                                ' regime, score 1 + 24 + 8·VP, so VP 2 gives 41. Hexes in
                                ' frontAreaForExtraDefend score 1 + 24 + 7·VP, and all others
                                ' score 1 + 8 + 3·VP.
                                If Me.ai.frontMatrix.Value(Me.GetRealX(i), j + Me.Top) = Me.front.FrontID Or (Me.ai.game.HandyFunctionsObj.GetRegime(Me.ai.game.Data.MapObj(0).HexObj(Me.GetRealX(i), j + Me.Top).Regime) <> Me.ai.game.HandyFunctionsObj.GetRegime(Me.ai.game.Data.Turn) And Me.ai.frontlinesMatrix.Value(Me.GetRealX(i), j + Me.Top) = 0) Then

                                    If Me.ai.map.HexObj(Me.GetRealX(i), j + Me.Top).VP > 0 Then
                                        a += 24
                                    End If
                                    If Me.ai.map.HexObj(Me.GetRealX(i), j + Me.Top).VP > 0 Then
                                        a += 8 * Me.ai.map.HexObj(Me.GetRealX(i), j + Me.Top).VP
                                    End If
                                Else

                                    If Me.frontAreaForExtraDefend.Value(i, j) = Me.front.FrontID Then

                                        If Me.ai.map.HexObj(Me.GetRealX(i), j + Me.Top).VP > 0 Then
                                            a += 24
                                        End If
                                        If Me.ai.map.HexObj(Me.GetRealX(i), j + Me.Top).VP > 0 Then
                                            a += 7 * Me.ai.map.HexObj(Me.GetRealX(i), j + Me.Top).VP
                                        End If

                                    Else

                                        If Me.ai.map.HexObj(Me.GetRealX(i), j + Me.Top).VP > 0 Then
                                            a += 8
                                        End If
                                        If Me.ai.map.HexObj(Me.GetRealX(i), j + Me.Top).VP > 0 Then
                                            a += 3 * Me.ai.map.HexObj(Me.GetRealX(i), j + Me.Top).VP
                                        End If

                                    End If
                                End If

                                ' Unless the front is really retreating, a retreatBackup between 1
                                ' and 99 scales the score by 100 / retreatBackup, so 41 at 50
                                ' becomes 82.
                                If Me.front.RealRetreat = False And a > 0 Then
                                    If Me.retreatBackup.Value(i, j) > 0 And Me.retreatBackup.Value(i, j) < 100 Then
                                        a = CInt(a * (100 / Me.retreatBackup.Value(i, j)))
                                    End If
                                End If

                                ' A road adds 3. Each bottleneck above 5 then adds 3 and
                                ' multiplies by value/10, so 82 → 85 → 88 × 20/10 = 176 for a
                                ' friendly bottleneck of 20.
                                If ai.game.HandyFunctionsObj.HasHexRoad(Me.GetRealX(i), j + Me.Top, 0) Then
                                    a += 3
                                    If Me.FriendlyBottleneckIdealOwnFrontOnly.Value(i, j) > 5 Then
                                        a += 3
                                        a = CInt(a * Me.FriendlyBottleneckIdealOwnFrontOnly.Value(i, j) / 10)
                                    End If
                                    If Me.EnemyBottleneckOwnFrontOnly.Value(i, j) > 5 Then
                                        a += 3
                                        a = CInt(a * Me.EnemyBottleneckOwnFrontOnly.Value(i, j) / 10)
                                    End If
                                End If

                                roadcount = ai.game.HandyFunctionsObj.HexRoadCount((Me.GetRealX(i)), j + Me.Top, 0)
                                lowestroadcost = ai.game.HandyFunctionsObj.HexLowestRulevar99moveCost((Me.GetRealX(i)), j + Me.Top, 0)

                                ' Stance 3 gives larger junction and cheap-road bonuses. For
                                ' example, 5 or more roads with lowest cost 1 adds 16 + 10 + 4 =
                                ' 30, against 6 + 4 = 10 otherwise.
                                If Me.front.Stance = 3 Then

                                    If roadcount >= 5 Then
                                        a = a + 16
                                        If lowestroadcost = 1 Then
                                            a = a + 10
                                        End If
                                        If lowestroadcost = 2 Then
                                            a = a + 5
                                        End If
                                    ElseIf roadcount >= 4 Then
                                        a = a + 12
                                        If lowestroadcost = 1 Then
                                            a = a + 8
                                        End If
                                        If lowestroadcost = 2 Then
                                            a = a + 4
                                        End If
                                    ElseIf roadcount >= 3 Then
                                        a = a + 6
                                    ElseIf roadcount > 0 Then
                                        a = a + 1
                                    End If
                                    If lowestroadcost = 1 Then
                                        a = a + 4
                                    End If
                                    If lowestroadcost = 2 Then
                                        a = a + 2
                                    End If

                                    ' The strength thresholds stack, so a strengthModifier below
                                    ' 40 adds 10 + 20 + 40 + 80 = 150.
                                    If Me.front.strengthModifier < 100 And Me.front.Stance = 3 Then
                                        a = a + 10
                                    End If
                                    If Me.front.strengthModifier < 80 And Me.front.Stance = 3 Then
                                        a = a + 20
                                    End If
                                    If Me.front.strengthModifier < 60 And Me.front.Stance = 3 Then
                                        a = a + 40
                                    End If
                                    If Me.front.strengthModifier < 40 And Me.front.Stance = 3 Then
                                        a = a + 80
                                    End If

                                Else

                                    If roadcount >= 5 Then
                                        a = a + 6
                                    ElseIf roadcount >= 4 Then
                                        a = a + 4
                                    ElseIf roadcount >= 3 Then
                                        a = a + 2
                                    ElseIf roadcount > 0 Then
                                        a = a + 1
                                    End If
                                    If lowestroadcost = 1 Then
                                        a = a + 4
                                    End If
                                    If lowestroadcost = 2 Then
                                        a = a + 2
                                    End If
                                End If


                                ' A bridge adds 10. With retreatBackup exactly 25 it triples, and
                                ' the next step doubles again, for ×6 in all.
                                If Me.ai.game.HandyFunctionsObj.HasHexBridge(Me.GetRealX(i), j + Me.Top, 0) Then
                                    a += 10
                                    If Me.retreatBackup.Value(i, j) = 25 Then
                                        a = a * 3
                                    End If
                                End If

                                If Me.retreatBackup.Value(i, j) = 25 Then
                                    a = a * 2
                                ElseIf retreatBackup.Value(i, j) >= 999 Then
                                    a = 1
                                End If

                                ' Scores are multiplied by ten before the Stance 3 blend so the
                                ' integer rounding there loses less.
                                a = a * 10

                                If Me.front.Stance = 3 Then
                                    ' Keeps 75% fixed and scales 25% by Advance/100. For example,
                                    ' 1000 with Advance 40 gives 750 + 100 = 850.
                                    a = CInt(a * 0.75) + (CInt(a * 0.25 * Me.Advance.Value(i, j) / 100))
                                End If

                                tm += a
                            Else

                                ' Owned hexes outside the front still count 3 + 2·VP, with no
                                ' scaling or ×10.
                                If Me.ai.map.HexObj(Me.GetRealX(i), j + Me.Top).VP > 0 Then
                                    tm += 3
                                End If
                                If Me.ai.map.HexObj(Me.GetRealX(i), j + Me.Top).VP > 0 Then
                                    tm += 2 * Me.ai.map.HexObj(Me.GetRealX(i), j + Me.Top).VP
                                End If

                            End If
                        End If
                    End If
                End If
            Next
        Next

        Return tm

    End Function

    ''' <summary>
    ''' Scores every owned hex passing the retreat and supply gates, regardless of front area.
    ''' Unlike GetInitialFrontAreaHexes, it adds this regime's AIVP layer to VP and has no bridge
    ''' bonus or Advance blend.
    ''' </summary>
    Public Function GetInitialHexes(ByRef tTroops As AIMatrix, ByRef tOwner As AIMatrix, ByVal USEOWNER As Integer) As Integer

        Dim tm As Integer = 0

        Dim i As Integer
        Dim j As Integer
        Dim use As Integer
        Dim a As Integer
        Dim d As Integer
        Dim added As Integer

        Dim roadcount As Integer
        Dim lowestroadcost As Integer

        For i = 0 To tTroops.Width
            For j = 0 To tTroops.Height
                If Me.front.Stance = 3 Or (Me.retreatBackup.Value(i, j) <= 200) Then
                    If tOwner.Value(i, j) = USEOWNER Then
                        If Me.friendlySupplyIdeal.Value(i, j) < Me.ai.VAR_SUPPLY_25PERCENT_RANGE Then

                            ' Map VP plus the current turn's regime AIVP. Any positive sum becomes
                            ' 24 + 8·sum, so VP 1 with AIVP 2 gives 48, and the +1 below makes it
                            ' 49; a hex with no VP scores 1.
                            a = Me.ai.map.HexObj(Me.GetRealX(i), j + Me.Top).VP
                            a += Me.ai.game.Data.RegimeObj(ai.game.Data.Turn).AIVP(0).Value(Me.GetRealX(i), j + Me.Top)

                            If a > 0 Then
                                a = 24 + (a * 8)
                            End If

                            a += 1

                            If Me.front.RealRetreat = False And a > 0 Then
                                If Me.retreatBackup.Value(i, j) > 0 And Me.retreatBackup.Value(i, j) < 100 Then
                                    a = CInt(a * (100 / Me.retreatBackup.Value(i, j)))
                                End If
                            End If

                            ' Under Stance 3, a road adds 5 and friendly bottlenecks multiply only
                            ' above 10, while the enemy bottleneck adds 3 and multiplies above 5.
                            ' In other stances, each friendly bottleneck above 5 adds 3 and
                            ' multiplies, and the enemy bottleneck is ignored.
                            If ai.game.HandyFunctionsObj.HasHexRoad(Me.GetRealX(i), j + Me.Top, 0) Then
                                If Me.front.Stance = 3 Then
                                    a += 5
                                    If FriendlyBottleneckIdeal.Value(i, j) > 10 Then
                                        a = CInt(a * Me.FriendlyBottleneckIdeal.Value(i, j) / 10)
                                    End If
                                    If Me.FriendlyBottleneck.Value(i, j) > 10 Then
                                        a = CInt(a * Me.FriendlyBottleneck.Value(i, j) / 10)
                                    End If
                                    If Me.EnemyBottleneck.Value(i, j) > 5 Then
                                        a += 3
                                        a = CInt(a * Me.EnemyBottleneck.Value(i, j) / 10)
                                    End If
                                Else
                                    a += 6
                                    If FriendlyBottleneckIdeal.Value(i, j) > 5 Then
                                        a += 3
                                        a = CInt(a * Me.FriendlyBottleneckIdeal.Value(i, j) / 10)
                                    End If
                                    If FriendlyBottleneck.Value(i, j) > 5 Then
                                        a += 3
                                        a = CInt(a * Me.FriendlyBottleneck.Value(i, j) / 10)
                                    End If
                                End If
                            Else
                                ' Without a road, each of the three bottlenecks multiplies by
                                ' value/10 only when above 10, with no additive bonus.
                                If FriendlyBottleneckIdeal.Value(i, j) > 10 Then
                                    a = CInt(a * Me.FriendlyBottleneckIdeal.Value(i, j) / 10)
                                End If
                                If Me.FriendlyBottleneck.Value(i, j) > 10 Then
                                    a = CInt(a * Me.FriendlyBottleneck.Value(i, j) / 10)
                                End If
                                If Me.EnemyBottleneck.Value(i, j) > 10 Then
                                    a = CInt(a * Me.EnemyBottleneck.Value(i, j) / 10)
                                End If
                            End If


                            roadcount = ai.game.HandyFunctionsObj.HexRoadCount((Me.GetRealX(i)), j + Me.Top, 0)
                            lowestroadcost = ai.game.HandyFunctionsObj.HexLowestRulevar99moveCost((Me.GetRealX(i)), j + Me.Top, 0)

                            If Me.front.Stance = 3 Then


                                If roadcount >= 5 Then
                                    a = a + 16
                                    If lowestroadcost = 1 Then
                                        a = a + 10
                                    End If
                                    If lowestroadcost = 2 Then
                                        a = a + 5
                                    End If
                                ElseIf roadcount >= 4 Then
                                    a = a + 12
                                    If lowestroadcost = 1 Then
                                        a = a + 8
                                    End If
                                    If lowestroadcost = 2 Then
                                        a = a + 4
                                    End If
                                ElseIf roadcount >= 3 Then
                                    a = a + 6
                                ElseIf roadcount > 0 Then
                                    a = a + 1
                                End If
                                If lowestroadcost = 1 Then
                                    a = a + 4
                                End If
                                If lowestroadcost = 2 Then
                                    a = a + 2
                                End If

                                ' These come on top of the cheap-road bonuses above. Under Stance
                                ' 3, lowest cost 1 with 5 or more roads adds 16 + 10 + 4 + 25 =
                                ' 55.
                                If (lowestroadcost = 1) Then
                                    a = a + 25
                                End If
                                If (lowestroadcost = 2) Then
                                    a = a + 10
                                End If

                                If Me.front.strengthModifier < 100 And Me.front.Stance = 3 Then
                                    a = a + 10
                                End If
                                If Me.front.strengthModifier < 80 And Me.front.Stance = 3 Then
                                    a = a + 20
                                End If
                                If Me.front.strengthModifier < 60 And Me.front.Stance = 3 Then
                                    a = a + 40
                                End If
                                If Me.front.strengthModifier < 40 And Me.front.Stance = 3 Then
                                    a = a + 80
                                End If

                            Else

                                If roadcount >= 5 Then
                                    a = a + 6
                                ElseIf roadcount >= 4 Then
                                    a = a + 4
                                ElseIf roadcount >= 3 Then
                                    a = a + 2
                                ElseIf roadcount > 0 Then
                                    a = a + 1
                                End If
                                If lowestroadcost = 1 Then
                                    a = a + 4
                                End If
                                If lowestroadcost = 2 Then
                                    a = a + 2
                                End If
                            End If
                            ' retreatBackup exactly 25 doubles the score, and 999 or more resets
                            ' it to 1 before the final ×10.
                            If Me.retreatBackup.Value(i, j) = 25 Then
                                a = a * 2
                            ElseIf retreatBackup.Value(i, j) >= 999 Then

                                a = 1
                            End If

                            a = a * 10

                            tm += a
                        End If
                    End If
                End If
            Next
        Next

        Return tm

    End Function

    ''' <summary>
    ''' Returns the share of USEOWNER's troop value on hexes whose tSupply exceeds
    ''' VAR_SUPPLY_MAXIMUM_RANGE. For example, 300 of 1200 gives 0.25.
    ''' </summary>
    Public Function GetTroopsRatioOutOfSupply(ByRef tSupply As AIMatrix, ByRef tTroops As AIMatrix, ByRef tOwner As AIMatrix, ByVal USEOWNER As Integer) As Single

        Dim tm As Integer = 0
        Dim tmex As Integer = 0

        Dim i As Integer
        Dim j As Integer
        Dim use As Integer

        Dim a(,) As Integer
        Dim b As Integer

        Dim e As Integer
        Dim n As Single


        For i = 0 To tSupply.Width
            For j = 0 To tSupply.Height
                If tOwner.Value(i, j) = USEOWNER Then
                    b = tTroops.Value(i, j)
                    tm += b
                    If tSupply.Value(i, j) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                        tmex += b
                    End If
                End If

            Next
        Next

        ' A zero or negative total returns 0, which avoids dividing by zero.
        If tm <= 0 Then
            Return 0

        End If

        n = CSng(tmex / tm)

        Return n


    End Function
    ''' <summary>
    ''' Same share as GetTroopsRatioOutOfSupply, limited to this front. Owner 1 is tested against
    ''' FrontArea, and any other owner against FrontAreaForAttack.
    ''' </summary>
    Public Function GetTroopsFrontRatioOutOfSupply(ByRef tSupply As AIMatrix, ByRef tTroops As AIMatrix, ByRef tOwner As AIMatrix, ByVal USEOWNER As Integer) As Single

        Dim tm As Integer = 0
        Dim tmex As Integer = 0

        Dim i As Integer
        Dim j As Integer
        Dim use As Integer

        Dim a(,) As Integer
        Dim b As Integer

        Dim e As Integer
        Dim n As Single


        For i = 0 To tSupply.Width
            For j = 0 To tSupply.Height
                If tOwner.Value(i, j) = USEOWNER Then

                    If USEOWNER = 1 Then
                        If Me.FrontArea.Value(i, j) = Me.front.FrontID Then
                            b = tTroops.Value(i, j)
                            tm += b
                            If tSupply.Value(i, j) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                                tmex += b
                            End If
                        End If
                    Else
                        If Me.FrontAreaForAttack.Value(i, j) = Me.front.FrontID Then
                            b = tTroops.Value(i, j)
                            tm += b
                            If tSupply.Value(i, j) > ai.VAR_SUPPLY_MAXIMUM_RANGE Then
                                tmex += b
                            End If
                        End If
                    End If

                End If

            Next
        Next


        ' With no counted troops on the front the ratio is 0 rather than a division by zero.
        If tm <= 0 Then
            Return 0

        End If

        n = CSng(tmex / tm)

        Return n


    End Function

End Class
