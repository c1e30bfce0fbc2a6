' Builds per-theater supply-distance grids and simulates how far enemy pressure could push into
' friendly-held hexes. Local coordinates run 0..Width by 0..Height and map to the global map
' through GetRealX(x) and y + Top. The supply methods seed tSupply from the AI's global supply
' matrices and then let the AIMatrix expansion routines spread the distances, with 9999 marking
' cells not reached. GetEnemyMove reads owner codes (1 friendly, 2 enemy) and troop values, first
' summing enemy pressure on each friendly hex and then comparing it with a defense estimate. It
' rewrites the caller's tOwner, tTroops and the shared enemyDistance grid in place, so later calls
' see the flipped hexes.
Partial Public Class AITheater


    ''' <summary>
    ''' Seeds are 0 at the chosen HQ hex, 0 at the best coastal VP hex (owner 1, FrontType 11 only),
    ''' 0 at global supply sources in navy mode, and the global distance at border hexes owned by
    ''' USEOWNER. Expansion runs once all of these are set. USEOWNER 1 reads the friendly matrices;
    ''' any other value reads the enemy ones.
    ''' </summary>
    Public Sub Setsupplymatrix(ByRef tSupply As AIMatrix, ByRef tOwner As AIMatrix, ByVal USEOWNER As Integer, Optional enterEnemy As Boolean = False)
        Dim x, y As Integer
        Dim highestVPx, highestVPy As Integer
        Dim highestCoastVP As Integer
        Dim highestVP As Integer
        Dim HQSet As Boolean
        Dim HQx, HQy As Integer
        Dim check As Boolean


        ' This first reset is overwritten before use. The scan below only picks coordinates and
        ' never writes tSupply.
        tSupply.SetAllValuesTo(9999)
        ' Starting at -999 lets any hex VP beat it. highestVPx = -1 means no coastal hex has been
        ' found yet. highestCoastVP keeps its default of 0, so a coastal seed needs VP above 0.
        highestVP = -999
        highestVPx = -1
        For x = 0 To Width
            For y = 0 To Height
                If tOwner.Value(x, y) = USEOWNER Then

                    check = True
                    If useNavy Then
                        ' In navy mode a hex counts only if the island map marks it with this
                        ' theater's islandNr.
                        If ai.se1ai.iMap.Value(GetRealX(x), y + Top) <> islandNr Then check = False
                    End If

                    If check Then

                        If USEOWNER = 1 Then

                            '*********************** 
                            '  Theaters overlappen op gebied n voormalige fronten. Daarom moeten HQ's niet in front naburige
                            'theaters (gebied n front) worden opgenomen,  Kies daarom functioneel HQ gekeken naar supply,
                            'ongeacht front mogelijk gedeeltelijk in ander theater ligt.
                            If ai.friendlySupplyMatrix.Value(GetRealX(x), Top + y) = 0 And highestVP < ai.map.HexObj(GetRealX(x), y + Top).VP Then
                                ' The HQ must be a global supply source (distance 0) with a VP
                                ' strictly higher than the best so far. Because the test is
                                ' strictly greater, ties keep the first hex in x-then-y scan
                                ' order. For example, VPs 5 then 5 keep the first hex, while 5
                                ' then 8 move the HQ to the second.
                                HQx = x
                                HQy = y
                                HQSet = True
                                highestVP = ai.map.HexObj(GetRealX(x), y + Top).VP
                            End If
                            ' A hex with VP 10 or more may become HQ even if it is not a supply
                            ' source, but only when the custom rule allows it. It shares highestVP
                            ' with the test above, so the higher VP of either kind wins.
                            If ai.map.HexObj(GetRealX(x), y + Top).VP >= 10 Then
                                If ai.CustomCalls.CustomRuleHQtoFrontAssign_AllowHQGroupsWithoutHQ(-1) And highestVP < ai.map.HexObj(GetRealX(x), y + Top).VP Then
                                    HQx = x
                                    HQy = y
                                    HQSet = True
                                    highestVP = ai.map.HexObj(GetRealX(x), y + Top).VP
                                End If
                            End If

                        Else
                            ' The enemy side has no VP>=10 fallback. Its HQ must be an enemy
                            ' supply source.
                            If ai.enemySupplyMatrix.Value(GetRealX(x), Top + y) = 0 And highestVP < ai.map.HexObj(GetRealX(x), y + Top).VP Then
                                HQx = x
                                HQy = y
                                HQSet = True
                                highestVP = ai.map.HexObj(GetRealX(x), y + Top).VP
                            End If
                        End If

                        ' The coastal candidate is tracked for either owner, but it is seeded only
                        ' for USEOWNER 1 (see below).
                        If front.FrontType = 11 Then
                            If ai.map.HexObj(GetRealX(x), y + Top).VP > highestCoastVP Then
                                highestCoastVP = ai.map.HexObj(GetRealX(x), y + Top).VP
                                highestVPx = x
                                highestVPy = y
                            End If
                        End If
                    End If
                End If
            Next
        Next

        ' This is the real start of the seeding. Every cell that no later step writes stays
        ' unreached at 9999.
        tSupply.SetAllValuesTo(9999)
        If highestVPx > -1 And USEOWNER = 1 Then tSupply.Value(highestVPx, highestVPy) = 0

        For x = 0 To Width
            For y = 0 To Height
                If useNavy Then
                    If USEOWNER = 1 Then
                        ' In navy mode every global source inside the box becomes a seed, whatever
                        ' tOwner says about that cell.
                        If ai.friendlySupplyMatrix.Value(GetRealX(x), Top + y) = 0 Then tSupply.Value(x, y) = ai.friendlySupplyMatrix.Value(GetRealX(x), Top + y)
                    Else
                        If ai.enemySupplyMatrix.Value(GetRealX(x), Top + y) = 0 Then tSupply.Value(x, y) = ai.enemySupplyMatrix.Value(GetRealX(x), Top + y)
                    End If
                End If
                'edge points
                If x = 0 Or y = 0 Or x = Width Or y = Height Then
                    ' A border cell owned by USEOWNER inherits its global distance, so routes
                    ' arriving from outside the theater keep their length. For example, a border
                    ' hex at global distance 7 starts at 7 rather than 9999.
                    If tOwner.Value(x, y) = USEOWNER Then
                        If USEOWNER = 1 Then
                            tSupply.Value(x, y) = ai.friendlySupplyMatrix.Value(GetRealX(x), Top + y)
                        Else
                            tSupply.Value(x, y) = ai.enemySupplyMatrix.Value(GetRealX(x), Top + y)
                        End If
                    End If
                End If
            Next
        Next

        ' Outside navy mode, border seeds are filtered by where their global route came from.
        If useNavy = False Then
            Dim cameFromX, cameFromY As Integer
            For x = 0 To Width
                For y = 0 To Height

                    '***erf, het is soms heel moeilijk as Matrix grenzen overstijgen. Doet dan '-1..9999 heen en weer
                    'make sure, dat de cell waar hij vandaan kwam, ook niet in max matrix ligt, anders is het -1..9999
                    'BELANGRIJK***
                    If (x = 0 Or y = 0 Or x = Width Or y = Height) Then
                        ' Only border cells that actually received a finite value are checked.
                        If tSupply.Value(x, y) < 9999 Then
                            If USEOWNER = 1 Then
                                ' Cells whose came-from entry is off-map keep their value
                                ' unchanged.
                                If ai.friendlySupplyMatrixCameFrom.Value(GetRealX(x), Top + y).onmap Then
                                    ' The came-from x is converted to local columns, but y stays
                                    ' global. That is why the y test below compares it with
                                    ' Top..Top+Height.
                                    cameFromX = GetMatrixX(ai.friendlySupplyMatrixCameFrom.Value(GetRealX(x), Top + y).x)
                                    cameFromY = ai.friendlySupplyMatrixCameFrom.Value(GetRealX(x), Top + y).y
                                    ' The border value survives only when its predecessor lies
                                    ' outside the box. If the predecessor is inside, the seed is
                                    ' reset to 9999 and the cell is left to the local expansion.
                                    If cameFromX < 0 Or cameFromY < Top Or cameFromX > Width Or cameFromY > Top + Height Then
                                        cameFromX = cameFromX
                                    Else
                                        tSupply.Value(x, y) = 9999
                                    End If
                                End If
                            Else
                                If ai.enemySupplyMatrixCameFrom.Value(GetRealX(x), Top + y).onmap Then
                                    cameFromX = GetMatrixX(ai.enemySupplyMatrixCameFrom.Value(GetRealX(x), Top + y).x)
                                    cameFromY = ai.enemySupplyMatrixCameFrom.Value(GetRealX(x), Top + y).y
                                    If cameFromX < 0 Or cameFromY < Top Or cameFromX > Width Or cameFromY > Top + Height Then
                                        cameFromX = cameFromX
                                    Else
                                        tSupply.Value(x, y) = 9999
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            Next

        End If ' navy

        ' The HQ is written last, so neither the border clearing nor the navy copies can overwrite
        ' it. HQx and HQy are local coordinates.
        If HQSet Then
            tSupply.Value(HQx, HQy) = 0
        End If

        ' With enterEnemy set, the general expansion runs with extra flag arguments. Otherwise the
        ' theater-only variant runs. Both receive owner code 1 or 2 and the 9999 unreached value.
        If enterEnemy = True Then
            If USEOWNER = 1 Then
                tSupply.ExpandAsSimplifiedSupplyRouteMatrix_SuperSpeed(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, tOwner, 1, True, False, False, 9999, 1)
            Else
                tSupply.ExpandAsSimplifiedSupplyRouteMatrix_SuperSpeed(ai.VAR_SUPPLY_ENEMY_MOVETYPE, tOwner, 2, True, False, False, 9999, 1)
            End If
        Else
            If USEOWNER = 1 Then
                tSupply.ExpandAsSimplifiedSupplyRouteMatrix_SETheaterOnly_SuperSpeed(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, tOwner, 1, 9999)
            Else
                tSupply.ExpandAsSimplifiedSupplyRouteMatrix_SETheaterOnly_SuperSpeed(ai.VAR_SUPPLY_ENEMY_MOVETYPE, tOwner, 2, 9999)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Seeds always come from the friendly global supply matrix; USEOWNER only filters which hexes
    ''' are seeded. Expansion then uses both move types, the enemy supply grid and troop grid, and
    ''' optionally blocks sea cells.
    ''' </summary>
    Public Sub SetsupplymatrixIdeal(ByRef tSupply As AIMatrix, ByRef tOwner As AIMatrix, ByVal USEOWNER As Integer, ByRef tenemysupply As AIMatrix, ByRef ttroops As AIMatrix, Optional ByVal blockSea As Boolean = False)
        Dim x, y As Integer
        Dim check As Boolean

        ' Cells that receive no seed stay at 9999.
        tSupply.SetAllValuesTo(9999)
        For x = 0 To Width
            For y = 0 To Height
                check = True
                If useNavy Then
                    ' The navy island filter is the same as in Setsupplymatrix: cells outside
                    ' islandNr are never seeded.
                    If ai.se1ai.iMap.Value(GetRealX(x), y + Top) <> islandNr Then check = False
                End If

                If check Then
                    ' An interior seed is placed only at a global source (distance 0) on a hex
                    ' owned by USEOWNER.
                    If ai.friendlySupplyMatrix.Value(GetRealX(x), Top + y) = 0 AndAlso tOwner.Value(x, y) = USEOWNER Then tSupply.Value(x, y) = ai.friendlySupplyMatrix.Value(GetRealX(x), Top + y)
                    'edge points
                    If x = 0 Or y = 0 Or x = Width Or y = Height Then
                        If tOwner.Value(x, y) = USEOWNER Then
                            ' Border cells copy their global distance with no came-from filtering,
                            ' unlike in Setsupplymatrix.
                            tSupply.Value(x, y) = ai.friendlySupplyMatrix.Value(GetRealX(x), Top + y)
                        End If
                    End If
                End If


            Next
        Next

        ' The owner code passed here is fixed at 1, whatever USEOWNER is.
        tSupply.ExpandAsSupplyIdealRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, ai.VAR_SUPPLY_ENEMY_MOVETYPE, tOwner, 1, tenemysupply, ttroops, blockSea)

        ' After expansion, cells with owner 0 are forced back to 9999, so blockSea leaves no route
        ' value on them.
        If blockSea = True Then
            For x = 0 To Width
                For y = 0 To Height
                    If tOwner.Value(x, y) = 0 Then tSupply.Value(x, y) = 9999
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' Pass one adds weighted enemy strength within RANGE of each friendly hex into ArrTroops. Pass
    ''' two turns a friendly hex into an enemy hex when that pressure beats RatioNeeded times a
    ''' defense estimate. RANGE sets both the search box and the weighting.
    ''' </summary>
    Sub GetEnemyMove(ByVal RatioNeeded As Single, ByVal DiminishForMultipleTarget As Boolean, ByRef tOwner As AIMatrix, ByRef tTroops As AIMatrix, ByVal RANGE As Integer, ByVal onlyOverRoad As Boolean, Optional ByVal notAdjustedForEnemyMoveMatrix As Boolean = False)
        Dim targetsTroops, targetsTroopsEnemy As Integer
        Dim x, y, n As Integer
        Dim i, j, k, jj As Integer
        Dim dist As Integer
        Dim AttackRatio As Single
        Dim tempratio As Single
        Dim LimitedByEnemyMoveMatrix As Boolean
        Dim eee, eee2 As Coordinate
        Dim RoadNr, HexSideUsed, RiverTypeNr, RiverTypevalue As Integer
        ' ArrTroops is indexed 0..Width by 0..Height, starts at zero on each call, and holds the
        ' pressure on each friendly hex.
        Dim ArrTroops(Width, Height) As Integer
        Dim thc As Integer
        Dim diminish As Boolean
        Dim targetJustOverRoad As Boolean
        Dim board As Neighbours
        Dim targetsRoadBonus As Boolean
        Dim ctt As Integer
        Dim thm As AIMove
        Dim realdefense As Integer

        ' diminish is reset per hex below, because the bottleneck test can switch it off for a
        ' single hex.
        diminish = DiminishForMultipleTarget

        For x = 0 To Width
            For y = 0 To Height

                If x + Left = 19 And y + Top = 4 Then i = i


                ' Only friendly-owned hexes are evaluated as targets.
                If tOwner.Value(x, y) = 1 Then '2=enemy

                    diminish = DiminishForMultipleTarget

                    '************************************** THIS IS WHAT MATTERS
                    If FriendlyBottleneck.Value(x, y) >= 66 Then
                        ' On a strong bottleneck, AttackRatio stays at 1 and the attack pass runs
                        ' even if no enemy stands within range.
                        diminish = False
                    End If
                    '**************************************


                    If enemyDistance.Value(x, y) = 1 Or 1 = 1 Then

                        ' Per-hex accumulators: thc sums enemy strength and targetsTroops sums
                        ' weighted defenders.
                        targetsTroops = 0
                        AttackRatio = 1
                        thc = 0
                        targetsRoadBonus = False

                        ' Distance weights are (RANGE+1-dist)/RANGE. For RANGE=2 that gives 1.5 at
                        ' dist 0, 1.0 at dist 1 and 0.5 at dist 2.
                        If diminish Then
                            For i = x - (RANGE + 0) To x + (RANGE + 0)
                                For j = y - (RANGE + 0) To y + (RANGE + 0)
                                    If i <= Width And i >= 0 And j <= Height And j >= 0 Then
                                        If tTroops.Value(i, j) > 0 Then

                                            If x = i And y = j Then
                                                dist = 0
                                            Else
                                                ' For RANGE 1, a non-neighbour in the 3x3 box gets
                                                ' dist 2, so the dist<=RANGE test drops it.
                                                If RANGE = 1 Then
                                                    If ai.IsTempHexNeighbour(x, y, i, j) Then
                                                        dist = 1
                                                    Else
                                                        dist = 2
                                                    End If
                                                Else
                                                    ' For larger ranges the game's hex distance is used,
                                                    ' with RANGE passed as its limit argument.
                                                    dist = ai.game.HandyFunctionsObj.Distance(x, y, 0, i, j, 0, RANGE)
                                                End If
                                            End If

                                            If dist <= RANGE Then

                                                If tOwner.Value(i, j) = 2 Then
                                                    thc = thc + CInt(tTroops.Value(i, j) * ((RANGE + 1 - dist) / RANGE))
                                                ElseIf tOwner.Value(i, j) = 1 Then

                                                    If dist = 0 Then 'defending 'zelf
                                                        ' The target hex's own troops count at full weight.
                                                        targetsTroops = targetsTroops + CInt(tTroops.Value(i, j) * ((RANGE + 1 - dist) / RANGE))

                                                    Else
                                                        ' Neighbouring friendly troops support the target
                                                        ' less as its road count rises. VP, Location2 or
                                                        ' four or more roads set targetsRoadBonus and add
                                                        ' nothing. For example, with RANGE 1 and 12 troops
                                                        ' at dist 1: three roads add 1, one or two roads add
                                                        ' 3, and none add 6.
                                                        RoadNr = ai.game.HandyFunctionsObj.HexRoadCount(GetRealX(x), y + Top, 0)
                                                        If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).VP > 0 Then
                                                            targetsRoadBonus = True
                                                        ElseIf ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).Location2 > -1 Then
                                                            targetsRoadBonus = True
                                                        ElseIf RoadNr >= 4 Then
                                                            targetsRoadBonus = True
                                                        ElseIf RoadNr = 3 Then
                                                            targetsTroops = targetsTroops + CInt(tTroops.Value(i, j) * ((RANGE + 1 - dist) / (RANGE * 12)))
                                                        ElseIf RoadNr > 0 Then
                                                            targetsTroops = targetsTroops + CInt(tTroops.Value(i, j) * ((RANGE + 1 - dist) / (RANGE * 4)))
                                                        Else
                                                            targetsTroops = targetsTroops + CInt(tTroops.Value(i, j) * ((RANGE + 1 - dist) / (RANGE * 2)))

                                                        End If

                                                    End If

                                                End If
                                            End If

                                        End If
                                    End If
                                Next
                            Next

                            If targetsTroops > 0 Then
                                ' The ratio of enemy strength to defenders is clamped to 0.3..1
                                ' and scales every enemy contribution below. For example, thc 20
                                ' against 40 defenders gives 0.5, and thc 5 gives 0.125, which is
                                ' raised to 0.3. With no defenders the ratio stays at 1.
                                AttackRatio = thc / targetsTroops
                                If AttackRatio > 1 Then AttackRatio = 1
                                If AttackRatio < 0.3 Then AttackRatio = 0.3
                            End If
                        End If

                        ' Pressure is only gathered when an enemy was found in range, or when
                        ' diminishing is off.
                        If thc > 0 Or diminish = False Then 'we attacken alleen waar we iets kunen bereiken (?)
                            For i = x - (RANGE + 0) To x + (RANGE + 0)
                                For j = y - (RANGE + 0) To y + (RANGE + 0)
                                    If i <= Width And i >= 0 And j <= Height And j >= 0 Then
                                        If tOwner.Value(i, j) = 2 Then
                                            If x = i And y = j Then
                                                dist = 0
                                            Else
                                                If RANGE = 1 Then
                                                    If ai.IsTempHexNeighbour(x, y, i, j) Then
                                                        dist = 1
                                                    Else
                                                        dist = 2
                                                    End If
                                                Else
                                                    dist = ai.game.HandyFunctionsObj.Distance(x, y, 0, i, j, 0, RANGE)
                                                End If
                                            End If

                                            If dist <= RANGE Then

                                                ' HexFacing returns 0 for non-adjacent hexes. After
                                                ' the -1, a value of 0 or more is the hexside index
                                                ' used for the river lookup.
                                                HexSideUsed = ai.game.HandyFunctionsObj.HexFacing(x, y, 0, i, j, 0) - 1

                                                'rivers only affect target if adjacent
                                                If HexSideUsed > -1 Then

                                                    'Bijvoorbeeld Vyazma als target isoleert Yelnia bijna. Het moet mogelijk zijn
                                                    'Yliana met tegennaslagen erg open te laten. De corridor is te klein voor Russische tegennaslag dus loopt de
                                                    'exploitatie zonder risico naar Moscow, ZONDER dat de enemy movematrix wordt aangepast... tenzij
                                                    'onder een stance=accept risk
                                                    LimitedByEnemyMoveMatrix = False
                                                    ' A move limit applies only when enemy units exist
                                                    ' and the target hex has a positive EnemyMoveLimit
                                                    ' value.
                                                    If EnemyUnitCounter > -1 Then
                                                        'indien bottleneck is geverifieerd met eigen front stance
                                                        If EnemyMoveLimit.Value(x, y) > 0 Then LimitedByEnemyMoveMatrix = True
                                                    End If


                                                    ' An adjacent enemy adds pressure only under stance
                                                    ' 2, a move limit, the caller's flag, or a road
                                                    ' bonus on the target.
                                                    If front.Stance = 2 Or LimitedByEnemyMoveMatrix Or notAdjustedForEnemyMoveMatrix Or targetsRoadBonus Then

                                                        'if type = terrain and you want to go into cities, this is the position to change the code
                                                        'hier terug naar oud system ivm aid hulp. Dit is Enemy needed
                                                        targetsTroopsEnemy = tTroops.Value(i, j) * ((RANGE + 1 - dist) / RANGE)

                                                        targetsTroopsEnemy = targetsTroopsEnemy * AttackRatio

                                                        If Not targetsRoadBonus Then
                                                            If EnemyUnitCounter > -1 And Not notAdjustedForEnemyMoveMatrix Then
                                                                'enemymovematrix reduceert

                                                                RoadNr = EnemyMoveLimit.Value(i, j) * (EnemyUnitCounter + 1) ^ 0.3
                                                                If RoadNr < 0 Then RoadNr = 0 'geldt niet voor enemy, geldt immers voor enemy die over wordt genomen
                                                                If RoadNr > 100 Then RoadNr = 100
                                                                targetsTroopsEnemy = targetsTroopsEnemy * RoadNr / 100

                                                            End If

                                                        Else
                                                            RoadNr = RoadNr

                                                        End If

                                                        ' The river is read on the target hex's side facing
                                                        ' the attacker. It matters only when the target
                                                        ' holds more than 4 troops.
                                                        RiverTypeNr = ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).RiverType(HexSideUsed)
                                                        If RiverTypeNr > -1 And tTroops.Value(x, y) > 4 Then
                                                            ' Higher river defense keeps a smaller share. For
                                                            ' example, a bonus of 120 falls in the >=100 band
                                                            ' and keeps 0.33 of the strength; 300 or more keeps
                                                            ' 0.05.
                                                            RiverTypevalue = ai.game.Data.RiverTypeObj(RiverTypeNr).TempDefenseBonus
                                                            If RiverTypevalue >= 300 Then
                                                                targetsTroopsEnemy = targetsTroopsEnemy * 0.05
                                                            ElseIf RiverTypevalue >= 225 Then
                                                                targetsTroopsEnemy = targetsTroopsEnemy * 0.1
                                                            ElseIf RiverTypevalue >= 150 Then
                                                                targetsTroopsEnemy = targetsTroopsEnemy * 0.2
                                                            ElseIf RiverTypevalue >= 100 Then
                                                                targetsTroopsEnemy = targetsTroopsEnemy * 0.33
                                                            ElseIf RiverTypevalue >= 50 Then
                                                                targetsTroopsEnemy = targetsTroopsEnemy * 0.5
                                                            ElseIf RiverTypevalue >= 25 Then
                                                                targetsTroopsEnemy = targetsTroopsEnemy * 0.66
                                                            ElseIf RiverTypevalue > 0 Then
                                                                targetsTroopsEnemy = targetsTroopsEnemy * 0.75
                                                            End If
                                                        End If

                                                        ' Contributions from all enemy hexes in range add up
                                                        ' on the target.
                                                        ArrTroops(x, y) += targetsTroopsEnemy
                                                    End If
                                                ElseIf dist > 1 Then
                                                    ' Enemies two or more hexes away always count, with
                                                    ' distance weight and AttackRatio but no river or
                                                    ' move-limit reduction.
                                                    targetsTroopsEnemy = tTroops.Value(i, j) * ((RANGE + 1 - dist) / RANGE)
                                                    targetsTroopsEnemy = targetsTroopsEnemy * AttackRatio
                                                    ArrTroops(x, y) += targetsTroopsEnemy
                                                End If
                                            End If

                                        End If
                                    End If
                                Next
                            Next
                        End If

                    End If
                End If
            Next
        Next

        x = x
        ' Pass two: each friendly hex under pressure is compared with its defense estimate.
        For x = 0 To Width
            For y = 0 To Height
                If tOwner.Value(x, y) = 1 And ArrTroops(x, y) > 0 Then
                    ' The required ratio starts at RatioNeeded and is lowered by a concentric
                    ' bonus.
                    tempratio = RatioNeeded
                    targetJustOverRoad = False

                    If ai.VAR_EMPHASIS_AGAINST_CONCENTRIC Then
                        ' The mask marks sides with enemy-owned neighbours. A road on any such
                        ' neighbour sets targetJustOverRoad, which is only set here.
                        board = New Neighbours
                        For n = 0 To 5
                            eee = ai.TempHexNeighbour(x, y, n)
                            If eee.onmap And eee.x <= Width And eee.y <= Height Then
                                If tOwner.Value(eee.x, eee.y) = 2 Then
                                    board.data(n) = 1
                                    If ai.game.HandyFunctionsObj.HasHexRoad(GetRealX(eee.x), eee.y + Top, 0) Then targetJustOverRoad = True
                                End If
                            End If
                        Next
                        ' A bonus above 1 divides the needed ratio. For example, RatioNeeded 2
                        ' with a bonus of 1.25 becomes 1.6.
                        Dim ratioOFC As Single = ai.game.HandyFunctionsObj.GetConcentricBonus(board, False, False)
                        If ratioOFC > 1 Then
                            If ratioOFC >= 1.5 Then ratioOFC = ratioOFC
                            tempratio = tempratio / ratioOFC
                        End If
                    End If


                    ' RoadNr now holds the defense estimate, starting from the hex's troops. Hexes
                    ' with VP, a location or roads divide it further. For example, 30 troops at VP
                    ' 12 become 30/4 = 7.5, stored as 8.
                    RoadNr = tTroops.Value(x, y)
                    If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).VP > 14 Then
                        RoadNr = RoadNr / 5
                    ElseIf ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).VP > 9 Then
                        RoadNr = RoadNr / 4
                    ElseIf ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).VP > 4 Then
                        RoadNr = RoadNr / 3
                    ElseIf ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).VP > 0 Then
                        RoadNr = RoadNr / 2
                    ElseIf ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).Location2 > -1 Then
                        RoadNr = RoadNr / 2
                    ElseIf ai.game.HandyFunctionsObj.HexRoadCount(GetRealX(x), y + Top, 0) >= 4 Then
                        RoadNr = RoadNr / 2
                    ElseIf ai.game.HandyFunctionsObj.HexRoadCount(GetRealX(x), y + Top, 0) >= 2 Then
                        RoadNr = RoadNr / 1.5
                    End If

                    ' Small garrisons get a flat addition based on RuleVar(476). For example, if
                    ' that value were 10, a hex with 40 troops (below 50) would gain 22.
                    If allTroops.Value(x, y) > 0 Then
                        If allTroops.Value(x, y) < CInt(ai.game.Data.RuleVar(476) * 5) Then
                            RoadNr = RoadNr + CInt(ai.game.Data.RuleVar(476) * 2.2)
                        ElseIf allTroops.Value(x, y) < CInt(ai.game.Data.RuleVar(476) * 10) Then
                            RoadNr = RoadNr + CInt(ai.game.Data.RuleVar(476) * 2)
                        ElseIf allTroops.Value(x, y) < CInt(ai.game.Data.RuleVar(476) * 20) Then
                            RoadNr = RoadNr + CInt(ai.game.Data.RuleVar(476) * 1.66)
                        ElseIf allTroops.Value(x, y) < CInt(ai.game.Data.RuleVar(476) * 30) Then
                            RoadNr = RoadNr + CInt(ai.game.Data.RuleVar(476))
                        End If
                    End If


                    ' This checks the theater's own Owner grid, not tOwner. Entrenchment counts
                    ' only when the hex's first unit belongs to the regime whose turn it is.
                    If Owner.Value(x, y) = 1 Then

                        If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter > -1 Then
                            If ai.game.Data.UnitObj(ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitList(0)).Regime = ai.game.Data.Turn Then
                                ' Average entrenchment adds a percentage of the estimate. For
                                ' example, with an estimate of 10 and entrenchment 80, it adds 8.
                                ' Stance 2 adds CInt(30/60*10) = 5 more, for 13.
                                RiverTypeNr = ai.game.HandyFunctionsObj.HexAverageEntrenchment(GetRealX(x), y + Top)
                                RiverTypevalue = (RoadNr * RiverTypeNr / 100)
                                If front.Stance = 2 And RiverTypeNr > 50 Then RiverTypevalue = RiverTypevalue + CInt(((RiverTypeNr - 50) / 60) * RoadNr)

                                'recalc for units already on hex
                                For ctt = 0 To MoveList.Counter
                                    ' For each planned move of a unit already on this hex, the
                                    ' entrenchment part is scaled by c/(c+1), where c is
                                    ' UnitCounter. Matches compound, so two matching moves with
                                    ' c=2 give a factor of 4/9.
                                    thm = MoveList.Move(ctt)

                                    For k = 0 To ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter

                                        If thm.UnitAIid = ai.game.Data.UnitObj(ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitList(k)).AIid Then

                                            If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter > 0 Then
                                                RiverTypevalue = RiverTypevalue * ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter / (ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).UnitCounter + 1)
                                            Else
                                                RiverTypevalue = 0
                                            End If

                                        End If
                                    Next
                                Next

                                ' The entrenchment part is added to the estimate only after all
                                ' move scaling is done.
                                RoadNr = RoadNr + RiverTypevalue
                            End If
                        End If
                    End If

                    If allTroops.Value(x, y) > 0 Then

                        ' Terrain defense adds RoadNr*bonus/66, and stance 2 adds more above 100.
                        ' For example, an estimate of 20 with bonus 33 gains 10, giving 30.
                        If ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).LandscapeType).TempDefenseBonus > 0 Then
                            RiverTypeNr = ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).LandscapeType).TempDefenseBonus
                            RiverTypevalue = (RoadNr * RiverTypeNr / 66)
                            If front.Stance = 2 And RiverTypeNr > 100 Then RiverTypevalue = RiverTypevalue + CInt(((RiverTypeNr - 100) / 16) * RoadNr)
                            RoadNr = RoadNr + RiverTypevalue

                        End If

                    End If

                    ' A takeover needs pressure above tempratio times the estimate. With
                    ' onlyOverRoad, it also needs an enemy neighbour on a road, which can only be
                    ' true when the concentric option is on.
                    If ArrTroops(x, y) > CInt(tempratio * RoadNr) And (onlyOverRoad = False Or targetJustOverRoad) Then


                        'only enemymove against nearby troops and circles thereupon
                        targetsTroops = 0
                        realdefense = 0
                        AttackRatio = 1

                        ' Enemy strength is summed over the first and second rings. A second-ring
                        ' hex reached through several neighbours is counted once per route.
                        For n = 0 To 5
                            eee = ai.TempHexNeighbour(x, y, n)

                            If eee.onmap And eee.x <= Width And eee.y <= Height Then

                                If tOwner.Value(eee.x, eee.y) = 1 Then
                                    ' Friendly neighbours of a hex under attack are marked at
                                    ' enemy distance 1.
                                    enemyDistance.Value(eee.x, eee.y) = 1

                                ElseIf tOwner.Value(eee.x, eee.y) = 2 And tTroops.Value(eee.x, eee.y) > 0 Then
                                    targetsTroops = targetsTroops + tTroops.Value(eee.x, eee.y)
                                    realdefense = realdefense + 1

                                End If

                                For jj = 0 To 5
                                    eee2 = ai.TempHexNeighbour(eee.x, eee.y, jj)
                                    If eee2.onmap And eee2.x <= Width And eee2.y <= Height Then
                                        If tOwner.Value(eee2.x, eee2.y) = 2 And tTroops.Value(eee2.x, eee2.y) > 0 Then
                                            targetsTroops = targetsTroops + tTroops.Value(eee2.x, eee2.y)
                                            realdefense = realdefense + 1
                                        End If
                                    End If
                                Next

                            End If

                        Next

                        ' AttackRatio is the pressure's share of surrounding enemy strength,
                        ' capped at 1 and inverted into the share the enemy keeps. For example,
                        ' pressure 30 against 60 keeps 0.5. With zero surrounding strength the
                        ' division gives infinity, capped to 1, so nothing is kept.
                        AttackRatio = ArrTroops(x, y) / targetsTroops
                        If AttackRatio > 1 Then AttackRatio = 1
                        AttackRatio = 1 - AttackRatio


                        ' The hex becomes enemy-owned and holds half the pressure as troops. This
                        ' can feed later targets in the same scan.
                        tOwner.Value(x, y) = 2
                        tTroops.Value(x, y) = ArrTroops(x, y) / 2

                        For n = 0 To 5
                            eee = ai.TempHexNeighbour(x, y, n)

                            If eee.onmap And eee.x <= Width And eee.y <= Height Then
                                If tOwner.Value(eee.x, eee.y) = 2 And tTroops.Value(eee.x, eee.y) > 0 And Not (eee.x = x And eee.y = y) Then
                                    ' Surrounding enemy troops shrink by the kept share, excluding
                                    ' the captured hex. A hex reached through several paths is
                                    ' scaled repeatedly.
                                    tTroops.Value(eee.x, eee.y) = tTroops.Value(eee.x, eee.y) * AttackRatio
                                End If
                                For jj = 0 To 5
                                    eee2 = ai.TempHexNeighbour(eee.x, eee.y, jj)
                                    If eee2.onmap And eee2.x <= Width And eee2.y <= Height Then
                                        If tOwner.Value(eee2.x, eee2.y) = 2 And tTroops.Value(eee2.x, eee2.y) > 0 And Not (eee2.x = x And eee2.y = y) Then
                                            tTroops.Value(eee2.x, eee2.y) = tTroops.Value(eee2.x, eee2.y) * AttackRatio
                                        End If
                                    End If
                                Next
                            End If
                        Next

                    End If

                End If
            Next
        Next

    End Sub

End Class
