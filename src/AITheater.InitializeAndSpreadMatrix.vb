' Builds the analysis matrices an AI theater uses for one front, and picks the values the AI acts
' on from them. Initialize runs in a fixed order: bounds, Owner and FrontArea, supply, troops,
' advance, distance, move cost and reach, enemy pressure, force ratio, then bottlenecks. Each step
' reads matrices from earlier steps, so moving a call can leave it reading empty or stale fields.
' Initialize then picks a retreat threshold and a base Score, may blow bridges on a river line and
' tallies air power. MakeSpreadMatrix reads Owner, allTroops and the supply matrices Initialize
' sets, so it must run after Initialize.
Partial Public Class AITheater

    ''' <summary>
    ''' Returns True only when at least one BlowBridge call below reports OK. Explicit bounds are
    ''' used only when tleft is above -1; otherwise SetMatrixDimensions picks the box. extraAP and
    ''' isArt choose the FrontArea variant and the troop flag, and front2mode changes the move
    ''' costs.
    ''' </summary>
    Public Function Initialize(ByVal Iteration As Integer, Optional ByVal extraAP As Integer = 0, Optional ByVal isArt As Boolean = False, Optional ByVal tleft As Integer = -1, Optional ByVal ttop As Integer = -1, Optional ByVal tright As Integer = -1, Optional ByVal tbottom As Integer = -1, Optional ByVal front2mode As Boolean = False) As Boolean
        EnemyUnitCounter = -1

        ' ttop, tright and tbottom are taken as given without checks. Width and Height are plain
        ' differences, so left 10 and right 30 give Width 20, and the loops below run 0 To Width
        ' inclusive, which covers 21 columns.
        If tleft > -1 Then
            Me.Left = tleft
            Me.Top = ttop
            Me.Right = tright
            Me.Bottom = tbottom
            Me.Width = Me.Right - Me.Left
            Me.Height = Me.Bottom - Me.Top
        Else
            SetMatrixDimensions()
        End If
        Owner = ai.SetOwnerMatrix(Me.Left, Me.Top, Me.Width, Me.Height)

        ' Sums VP over the whole map, not just the theater box, for every hex whose regime
        ' resolves to the current turn's regime.
        currentVP = 0
        For x = 0 To ai.map.MapWidth
            For y = 0 To ai.map.MapHeight
                If ai.game.HandyFunctionsObj.GetRegime(ai.map.HexObj(x, y).Regime) = ai.GetGameDataTurn Then
                    currentVP = currentVP + Me.map.HexObj(x, y).VP
                End If
            Next
        Next

        ' FrontArea variant: a defensive zone takes precedence over stance. Stance 3 sets the last
        ' flag. A front with receivedJoin > 0 passes -1 instead of its own FrontID. When extraAP
        ' or isArt is set, the stance and join tests are skipped.
        If extraAP = 0 And isArt = False Then
            If front.DefensiveZone > 0 Then
                FrontArea = ai.SetFrontAreaMatrix(Me, Owner, front.FrontID, True, False, False)
            ElseIf front.Stance = 3 Then
                If front.receivedJoin > 0 Then
                    FrontArea = ai.SetFrontAreaMatrix(Me, Owner, -1, False, True, True)
                Else
                    FrontArea = ai.SetFrontAreaMatrix(Me, Owner, front.FrontID, False, True, True)
                End If
            Else
                If front.receivedJoin > 0 Then
                    FrontArea = ai.SetFrontAreaMatrix(Me, Owner, -1, False, True, False)
                Else
                    FrontArea = ai.SetFrontAreaMatrix(Me, Owner, front.FrontID, False, True, False)
                End If
            End If
        Else
            FrontArea = ai.SetFrontAreaMatrix(Me, Owner, front.FrontID, False, True, False)
        End If

        ' Ideal friendly supply: any value above VAR_SUPPLY_MAXIMUM_RANGE becomes 9999.
        ' MakeSpreadMatrix later spreads friendly strength along this matrix.
        friendlySupplyIdeal = New AIMatrix(ai, Me.Width, Me.Height, Me.Top, Me.Left)
        Setsupplymatrix(friendlySupplyIdeal, Owner, 1, True)
        friendlySupplyIdeal.SetAllValuesHigherThenXTo(ai.VAR_SUPPLY_MAXIMUM_RANGE, 9999)

        FriendlySupply = New AIMatrix(ai, Me.Width, Me.Height, Me.Top, Me.Left)
        Setsupplymatrix(FriendlySupply, Owner, 1, False)

        ' The tenth argument is False when extra AP is granted and True otherwise. Both calls fill
        ' allTroops and troopsMove for the same box.
        If extraAP > 0 Then
            ai.SetTroopsAndAPMatrix(allTroops, troopsMove, Me.Width, Me.Height, Me.Left, Me.Top, Nothing, -1, True, False, FrontArea, front.FrontID, False)
        Else

            ai.SetTroopsAndAPMatrix(allTroops, troopsMove, Me.Width, Me.Height, Me.Left, Me.Top, Nothing, -1, True, True, FrontArea, front.FrontID, False)
        End If
        ' Kept as origAllTroops before any later step reads allTroops.
        origAllTroops = allTroops.Clone

        ' retreatBackup is set up here, ModifyRetreatBackup changes it for stances 1 and 2, and
        ' the retreat tally after getInitialScores2 reads it.
        InitializeRetreatBackup()

        GetInitialScores()

        ' tempT starts from troopsMove, is masked by Owner value 2 and by this front's ID in
        ' FrontArea, then expanded by 3. Its only use is as the mask for the extra-defend
        ' expansion.
        Dim tempT As AIMatrix = troopsMove.Clone
        tempT.RemoveValuesByMask(Owner, 2, -1)
        tempT.RemoveValuesByMask(FrontArea, front.FrontID, -1)
        tempT.ExpandValueForAnyRegime(3, -1, False)

        ' The attack area is FrontArea expanded by one step for this FrontID and then masked by
        ' Owner value 0.
        FrontAreaForAttack = FrontArea.Clone
        FrontAreaForAttack.ExpandSpecificValueForAnyRegime(front.FrontID, 1, False)
        FrontAreaForAttack.RemoveValuesByMask(Owner, 0, -1)

        frontAreaForExtraDefend = FrontAreaForAttack.Clone
        frontAreaForExtraDefend.ExpandSpecificValueForAnyRegimeMasked(front.FrontID, 4, tempT, False)

        ' Extra-defend cells are cleared where the global frontMatrix is 0 while Owner is 1, and
        ' anywhere outside FrontArea. So the extra zone can never reach past FrontArea. GetRealX
        ' maps local x to map x, and y only adds Top, so with Top 5 a local y of 3 reads map row
        ' 8.
        For x = 0 To Width
            For y = 0 To Height
                If ai.frontMatrix.Value(GetRealX(x), y + Top) = 0 AndAlso Owner.Value(x, y) = 1 Then
                    frontAreaForExtraDefend.Value(x, y) = 0
                End If

                If FrontArea.Value(x, y) = 0 Then
                    frontAreaForExtraDefend.Value(x, y) = 0
                End If
            Next
        Next

        vpMatrix = ai.SetAveragedVPMatrix(FrontArea, front.FrontID)
        vpMatrix.Percentify()

        ' tempOwner adds hexes to Owner's value-1 set for SetAdvanceMatrix only. It adds hexes
        ' whose regime has RegimeRel 2 or 1 toward the current turn, hexes with regime index 0 or
        ' 1, and minor regimes that tempActuallyNotAtWarForAttack accepts. Hexes with regime -1
        ' keep their Owner value.
        Dim tempOwner As AIMatrix = Owner.Clone
        For x = 0 To Width
            For y = 0 To Height
                Dim tempR = ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).Regime
                If tempR > -1 Then
                    If ai.game.Data.RegimeObj(tempR).RegimeRel(ai.game.Data.Turn) = 2 Then
                        tempOwner.Value(x, y) = 1
                    ElseIf ai.game.Data.RegimeObj(tempR).RegimeRel(ai.game.Data.Turn) = 1 Then
                        tempOwner.Value(x, y) = 1
                    ElseIf tempR < 2 Then
                        tempOwner.Value(x, y) = 1
                    ElseIf ai.CustomCalls.tempIsMinor(tempR) Then
                        If ai.CustomCalls.tempActuallyNotAtWarForAttack(ai.game.Data.Turn, tempR) Then
                            tempOwner.Value(x, y) = 1
                        End If
                    End If
                End If
            Next
        Next

        Advance = ai.SetAdvanceMatrix(Me, FrontArea, tempOwner)
        Advance.Percentify()
        origAdvance = Advance.Clone

        ' Starts from Owner masked by value 1, expands outward with 19 and 9999, then lowers every
        ' value by 2. The result is kept as origEnemyDistance.
        enemyDistance = Owner.Clone
        enemyDistance.RemoveValuesByMask(Owner, 1, -1)
        enemyDistance.ExpandAndAddValueForAnyRegime(19, False, 9999, False)
        enemyDistance.SetAllValuesSubtractWith(2)
        origEnemyDistance = enemyDistance.Clone

        origOwner = Owner.Clone

        ' Move costs must be set before SetTroopReach, which reads them. front2mode uses the lower
        ' enemy costs 20 and 50 instead of 30 and 100.
        Me.SetMoveCost(extraAP, front2mode)
        If front2mode = True Then
            Me.SetEnemyMoveCost(20, 50)
        Else
            Me.SetEnemyMoveCost(30, 100)
        End If
        TroopsReach = ai.SetTroopReach(Me)
        TroopsReach.Percentify()

        Dim vulnerableStratPoints As AIMatrix = Owner.Clone
        vulnerableStratPoints.RemoveValuesByNotMask(Owner, 1)
        Dim vulnStratPointsEdges As AIMatrix = vulnerableStratPoints.DetectAndMakeEdgeMatrix(False)
        ' troopsstrength is refilled with this front's ID as the unit filter, and own temporary
        ' power is then added. Both steps must finish before the pressure averaging reads
        ' troopsstrength.
        ai.SetTroopsAndAPMatrix(Me.troopsstrength, Me.troopsMove, Me.Width, Me.Height, Me.Left, Me.Top, Nothing, front.FrontID, False, True, Me.FrontArea, front.FrontID, False)
        ai.SetTroopsWithOwnTempPower(Me.troopsstrength, Me.Width, Me.Height, Me.Left, Me.Top, False)
        ' The smoothing level of enemy pressure depends on UnitCountRatio: below 0.45 gives 0,
        ' below 0.8 gives 1, otherwise 2. A ratio of 0.6 therefore gets level 1.
        Dim EnemyPressureMin1 As AIMatrix = troopsstrength.AverageAndDivideValuesForSameRegime(3, Owner, False, 2, 6, -1, -1, False, -1, -1, False)
        enemyPressureFull = ai.SetEnemyPressureFullMatrix(Owner, EnemyPressureMin1, FrontAreaForAttack, front.FrontID)
        If front.UnitCountRatio < 0.45 Then
            EnemyPressure = ai.SetEnemyPressureMatrix(Owner, EnemyPressureMin1.Clone.AverageValuesForSameRegime(0, Owner, False, 2), FrontAreaForAttack, front.FrontID, -1, -1, -1, -1)
        ElseIf front.UnitCountRatio < 0.8 Then
            EnemyPressure = ai.SetEnemyPressureMatrix(Owner, EnemyPressureMin1.Clone.AverageValuesForSameRegime(1, Owner, False, 2), FrontAreaForAttack, front.FrontID, -1, -1, -1, -1)
        Else
            EnemyPressure = ai.SetEnemyPressureMatrix(Owner, EnemyPressureMin1.Clone.AverageValuesForSameRegime(2, Owner, False, 2), FrontAreaForAttack, front.FrontID, -1, -1, -1, -1)
        End If
        ' ForceRatio is built from the pressure before the two smoothing passes below, so only
        ' later users see the smoothed EnemyPressure. Value 999 becomes 0, and 998 is spread
        ' within the same owner.
        ForceRatio = ai.SetRatioInPercentage(troopsstrength, EnemyPressure, FrontAreaForAttack, front.FrontID)
        ForceRatio.SetValueXToValueY(999, 0)
        ForceRatio.ExpandAndAddValueForSameOwner(998, Owner)

        EnemyPressure = EnemyPressure.AverageAndDivideValuesForSameRegime(5, Owner, False, 1, 200, -1, -1, False, -1, -1, False)
        EnemyPressure = EnemyPressure.AverageAndDivideValuesForSameRegime(2, Owner, False, 1, 50, -1, -1, False, -1, -1, False)

        ' FindIsland only acts when useNavy is set. ForceRatio is then kept only on Owner value-1
        ' cells.
        Me.FindIsland()
        ForceRatio.RemoveValuesByNotMask(Owner, 1)

        enemySupply = New AIMatrix(ai, Me.Width, Me.Height, Me.Top, Me.Left)
        Setsupplymatrix(enemySupply, Owner, 2, False)

        ' Ideal enemy supply starts from the plain enemy supply and is widened along the enemy
        ' supply move type. Both enemy bottleneck matrices read it.
        enemySupplyIdeal = enemySupply.Clone
        enemySupplyIdeal.ExpandAsSimplifiedSupplyRouteMatrix_SuperSpeed(ai.VAR_SUPPLY_ENEMY_MOVETYPE, Owner, 2, True, False, False, 5, 1)

        enemySupplyOwnFront = New AIMatrix(ai, Me.Width, Me.Height, Me.Top, Me.Left)
        Setsupplymatrix(enemySupplyOwnFront, Owner, 2, False)

        ' The full bottleneck passes False and 2. The own-front-only variant passes True and 1
        ' with its own supply matrix.
        EnemyBottleneck = ai.SetEnemyBottleNeckMatrix_DC4version(front, FrontArea, enemySupply, Owner, False, 2, enemySupplyIdeal)
        EnemyBottleneckOwnFrontOnly = ai.SetEnemyBottleNeckMatrix_DC4version(front, FrontArea, enemySupplyOwnFront, Owner, True, 1, enemySupplyIdeal)
        ' FriendlySupply is rebuilt with the same arguments as before, and FriendlyBottleneck
        ' reads it.
        FriendlySupply = New AIMatrix(ai, Me.Width, Me.Height, Me.Top, Me.Left)
        Setsupplymatrix(FriendlySupply, Owner, 1, False)
        FriendlyBottleneck = ai.SetFriendlyBottleNeckMatrix(front, FriendlySupply, Owner, False, 2, FrontArea)

        ' FrontType 12 sets the last flag of the ideal supply. For that type the own-front-only
        ' bottleneck also uses 2 and no FrontArea mask, where other types use 0 and FrontArea.
        Dim ownSupplyIdeal As AIMatrix = New AIMatrix(ai, Me.Width, Me.Height, Me.Top, Me.Left)
        If front.FrontType = 12 Then
            SetsupplymatrixIdeal(ownSupplyIdeal, Owner, 1, enemySupply, Me.troopsstrength, True)
        Else
            SetsupplymatrixIdeal(ownSupplyIdeal, Owner, 1, enemySupply, Me.troopsstrength, False)
        End If
        FriendlyBottleneckIdeal = ai.SetFriendlyBottleNeckMatrix(front, ownSupplyIdeal, Owner, False, 1, FrontArea)
        If front.FrontType = 12 Then
            FriendlyBottleneckIdealOwnFrontOnly = ai.SetFriendlyBottleNeckMatrix(Me.front, ownSupplyIdeal, Me.Owner, True, 2, Nothing)
        Else
            FriendlyBottleneckIdealOwnFrontOnly = ai.SetFriendlyBottleNeckMatrix(Me.front, ownSupplyIdeal, Me.Owner, True, 0, Me.FrontArea)
        End If

        schwerpunktMatrix = New AIMatrix(ai, Me.Width, Me.Height, Me.Top, Me.Left)
        ' MakeSchwerpunktMatrix runs whenever Stance is 3. Otherwise schwerpunktMatrix stays as
        ' freshly constructed.
        If front.Stance = 3 And (front.AverageStrength >= 3.8 Or front.Stance = 3) Then
            MakeSchwerpunktMatrix()
        End If

        ' Retreat backup changes for stances 1 and 2 only, after the supply and bottleneck
        ' matrices exist and before the tally reads retreatBackup.
        If front.Stance = 2 Or front.Stance = 1 Then
            ModifyRetreatBackup()
        End If

        getInitialScores2()
        Dim temp As Integer = 0
        Dim countTemp As Integer = 0
        Dim countLow As Integer = 0
        Dim countMed As Integer = 0
        Dim countIffy As Integer = 0
        ' Counts own hexes that belong to this front both in FrontArea and in the global
        ' frontMatrix. The bands nest, so a backup value of 20 counts as iffy, medium and low at
        ' once.
        For x = 0 To Width
            For y = 0 To Height
                If ai.game.HandyFunctionsObj.GetRegime(ai.map.HexObj(GetRealX(x), y + Top).Regime) = ai.GetGameDataTurn AndAlso (FrontArea.Value(x, y) = front.FrontID And ai.frontMatrix.Value(GetRealX(x), y + Top) = front.FrontID) Then
                    countTemp = countTemp + 1
                    temp = temp + retreatBackup.Value(x, y)
                    If retreatBackup.Value(x, y) <= 75 Then
                        countIffy = countIffy + 1
                    End If
                    If retreatBackup.Value(x, y) <= 50 Then
                        countMed = countMed + 1
                    End If
                    If retreatBackup.Value(x, y) <= 25 Then
                        countLow = countLow + 1
                    End If
                End If
            Next
        Next
        ' Each later test overrides the earlier one, so the lowest band that passes wins. With
        ' countTemp 30 and depth 3, the limits are 10, round(6.67)=7 and 5. Iffy 6, med 3 and low
        ' 2 sum to 11 ≥ 10, giving 75; 5 < 7 keeps it there. Math.Round rounds halves to even, and
        ' a small countTemp can round a limit to 0, which any count meets: countTemp 1 gives 25.
        If countTemp > 0 Then
            LowestRetreatModifierAllowed = 100
            Dim MaxAllowed As Integer
            MaxAllowed = Math.Round(countTemp / (Me.ai.VAR_FRONTLINE_DEPTH))
            If countIffy + countMed + countLow >= MaxAllowed Then
                LowestRetreatModifierAllowed = 75

            End If
            MaxAllowed = Math.Round(countTemp / (Me.ai.VAR_FRONTLINE_DEPTH * 1.5))
            If countMed + countLow >= MaxAllowed Then
                LowestRetreatModifierAllowed = 50
            End If
            MaxAllowed = Math.Round(countTemp / (Me.ai.VAR_FRONTLINE_DEPTH * 2))
            If countLow >= MaxAllowed Then
                LowestRetreatModifierAllowed = 25
            End If

        Else
            ' With no qualifying hexes, the lowest threshold is allowed.
            LowestRetreatModifierAllowed = 25
        End If

        ' Base Score rises as UnitCountRatio falls, and Stance 2 uses a larger table. The tests
        ' are strict, so a ratio of exactly 1 falls to the next band: 220 at Stance 2, 133
        ' otherwise. A ratio of 0.6 gives 280 or 166.
        If front.Stance = 2 Then
            If front.UnitCountRatio > 3 Then
                Score = 60
            ElseIf front.UnitCountRatio > 2 Then
                Score = 90
            ElseIf front.UnitCountRatio > 1.5 Then
                Score = 120
            ElseIf front.UnitCountRatio > 1 Then
                Score = 160
            ElseIf front.UnitCountRatio > 0.75 Then
                Score = 220
            ElseIf front.UnitCountRatio > 0.5 Then
                Score = 280
            ElseIf front.UnitCountRatio > 0.33 Then
                Score = 350
            ElseIf front.UnitCountRatio > 0.22 Then
                Score = 425
            ElseIf front.UnitCountRatio > 0.1 Then
                Score = 480
            Else
                Score = 550
            End If
        Else
            If front.UnitCountRatio > 3 Then
                Score = 20
            ElseIf front.UnitCountRatio > 2 Then
                Score = 50
            ElseIf front.UnitCountRatio > 1.5 Then
                Score = 75
            ElseIf front.UnitCountRatio > 1 Then
                Score = 100
            ElseIf front.UnitCountRatio > 0.75 Then
                Score = 133
            ElseIf front.UnitCountRatio > 0.5 Then
                Score = 166
            ElseIf front.UnitCountRatio > 0.33 Then
                Score = 200
            ElseIf front.UnitCountRatio > 0.22 Then
                Score = 235
            ElseIf front.UnitCountRatio > 0.1 Then
                Score = 270
            Else
                Score = 300
            End If
        End If

        Dim bridgeBlown As Boolean = False
        Dim dir As Integer
        ' Bridges are considered only when riverLineSegmentForce is positive. The limit grows with
        ' AverageStrength, so 2.2 gives 50. A bridge is blown if the force is at or below the
        ' limit, or if the hex across it has Owner value 2.
        If riverLineSegmentForce > 0 Then
            Dim bridgeBlowLimit As Integer
            If front.AverageStrength <= 1.0 Then
                bridgeBlowLimit = 20
            ElseIf front.AverageStrength <= 1.5 Then
                bridgeBlowLimit = 30
            ElseIf front.AverageStrength <= 2.0 Then
                bridgeBlowLimit = 40
            ElseIf front.AverageStrength <= 2.5 Then
                bridgeBlowLimit = 50
            ElseIf front.AverageStrength <= 3.0 Then
                bridgeBlowLimit = 60
            ElseIf front.AverageStrength <= 3.5 Then
                bridgeBlowLimit = 70
            ElseIf front.AverageStrength <= 4.0 Then
                bridgeBlowLimit = 80
            ElseIf front.AverageStrength <= 4.5 Then
                bridgeBlowLimit = 90
            Else
                bridgeBlowLimit = 95
            End If

            ' For each unit standing on a river-line cell of value 1, the code checks all six
            ' neighbours for value 2. HexFacing's result is lowered by one before it indexes
            ' Bridge. Only the upper bounds are checked against the box.
            For cou = 0 To front.units.counter
                Dim actUnit As Integer = front.units.unr(cou)
                Dim targetX As Integer = GetMatrixX(ai.game.Data.UnitObj(actUnit).X)
                Dim targetY As Integer = ai.game.Data.UnitObj(actUnit).Y - Top
                If riverLineSegment.Value(targetX, targetY) = 1 Then
                    For dir = 1 To 6
                        Dim result As Coordinate = ai.game.HandyFunctionsObj.HexNeighbour(targetX, targetY, 0, dir)
                        If result.onmap = True AndAlso (result.x <= Width And result.y <= Height) Then
                            If riverLineSegment.Value(result.x, result.y) = 2 Then
                                Dim facing As Integer = ai.game.HandyFunctionsObj.HexFacing(targetX, targetY, 0, result.x, result.y, 0) - 1
                                If ai.game.Data.MapObj(0).HexObj(GetRealX(targetX), targetY + Top).Bridge(facing) = True AndAlso (riverLineSegmentForce <= bridgeBlowLimit Or Owner.Value(result.x, result.y) = 2) Then
                                    Dim lowestAp As Integer = ai.game.HandyFunctionsObj.GetLowestAp(actUnit, False)
                                    ' A unit needs at least 50 lowest AP. If the first BlowBridge
                                    ' fails, AP is read again and one retry is made. Success does
                                    ' not stop the loops, so more bridges and units are still
                                    ' tried.
                                    If lowestAp >= 50 Then
                                        Dim bridgeWasBlown As OrderResult
                                        bridgeWasBlown = ai.game.ProcessingObj.BlowBridge(actUnit, GetRealX(targetX), targetY + Top, 0, facing)
                                        If bridgeWasBlown.OK = False Then
                                            lowestAp = ai.game.HandyFunctionsObj.GetLowestAp(actUnit, False)
                                            If lowestAp >= 50 Then
                                                bridgeWasBlown = ai.game.ProcessingObj.BlowBridge(actUnit, GetRealX(targetX), targetY + Top, 0, facing)
                                                If bridgeWasBlown.OK = True Then
                                                    bridgeBlown = True
                                                End If
                                            End If
                                        Else
                                            bridgeBlown = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next

            ' Same pass for artillery units. Here the hexside must also have RiverType above -1.
            For cou = 0 To front.artUnits.counter
                Dim actUnit As Integer = front.artUnits.unr(cou)
                Dim targetX As Integer = GetMatrixX(ai.game.Data.UnitObj(actUnit).X)
                Dim targetY As Integer = ai.game.Data.UnitObj(actUnit).Y - Top
                If riverLineSegment.Value(targetX, targetY) = 1 Then
                    For dir = 1 To 6
                        Dim result As Coordinate = ai.game.HandyFunctionsObj.HexNeighbour(targetX, targetY, 0, dir)
                        If result.onmap = True AndAlso (result.x <= Width And result.y <= Height) Then
                            If riverLineSegment.Value(result.x, result.y) = 2 Then
                                Dim facing As Integer = ai.game.HandyFunctionsObj.HexFacing(targetX, targetY, 0, result.x, result.y, 0) - 1
                                If (ai.game.Data.MapObj(0).HexObj(GetRealX(targetX), targetY + Top).Bridge(facing) And ai.game.Data.MapObj(0).HexObj(GetRealX(targetX), targetY + Top).RiverType(facing) > -1) AndAlso (riverLineSegmentForce <= bridgeBlowLimit Or Owner.Value(result.x, result.y) = 2) Then
                                    Dim lowestAp As Integer = ai.game.HandyFunctionsObj.GetLowestAp(actUnit, False)
                                    If lowestAp >= 50 Then
                                        Dim bridgeWasBlown As OrderResult
                                        bridgeWasBlown = ai.game.ProcessingObj.BlowBridge(actUnit, GetRealX(targetX), targetY + Top, 0, facing)
                                        If bridgeWasBlown.OK = False Then
                                            lowestAp = ai.game.HandyFunctionsObj.GetLowestAp(actUnit, False)
                                            If lowestAp >= 50 Then
                                                bridgeWasBlown = ai.game.ProcessingObj.BlowBridge(actUnit, GetRealX(targetX), targetY + Top, 0, facing)
                                                If bridgeWasBlown.OK = True Then
                                                    bridgeBlown = True
                                                End If
                                            End If
                                        Else
                                            bridgeBlown = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        End If


        ' Only when the current regime's ProdBonus is at least 100. Units of type 4 or 5 fronts
        ' that target this front count if air readiness and lowest air AP are both at least 75 and
        ' air range is at least 5 hexes. Their TempUnitPower is added onto airforcesPresent, which
        ' this method does not zero.
        If DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.Data.Turn).ProdBonus >= 100 Then
            For fr = 0 To frontList.Counter
                If frontList.Front(fr).FrontType = 5 Or frontList.Front(fr).FrontType = 4 Then
                    If frontList.Front(fr).TargetFrontID = front.FrontID Then
                        For cou = 0 To frontList.Front(fr).units.counter
                            Dim actUnitAiID As Integer = frontList.Front(fr).units.AIid(cou)
                            Dim tempUnit As Integer = DrawMod.TGame.HandyFunctionsObj.GetUnitByAIid(actUnitAiID)
                            If tempUnit > -1 Then
                                If DrawMod.TGame.HandyFunctionsObj.GetAverageAirRdn(tempUnit, False) >= 75 AndAlso DrawMod.TGame.HandyFunctionsObj.GetLowestAirAp(tempUnit) >= 75 Then
                                    If ai.game.HandyFunctionsObj.GetUnitAirRangeInHex(tempUnit) >= 5 Then
                                        actUnitAiID = DrawMod.TGame.Data.UnitObj(tempUnit).TempUnitPower
                                        airforcesPresent = airforcesPresent + actUnitAiID
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        End If

        Return bridgeBlown
    End Function

    ''' <summary>
    ''' Scans FrontArea with x in the outer loop and takes the first cell of this front whose island
    ''' map value is positive. If none is found, islandNr is left unchanged.
    ''' </summary>
    Public Sub FindIsland()
        If useNavy = False Then
            Exit Sub
        End If

        For x = 0 To FrontArea.Width
            For y = 0 To FrontArea.Height
                If FrontArea.Value(x, y) = front.FrontID Then
                    Dim tempNr As Integer = ai.se1ai.iMap.Value(GetRealX(x), y + Top)
                    If tempNr > 0 Then
                        islandNr = tempNr
                        Exit Sub
                    End If
                End If
            Next
        Next
    End Sub

    Public Sub MakeSpreadMatrix()
        Dim tempStr As Integer = 0
        Dim tempCount As Integer = 0
        ' tempStr is an Integer, so each step rounds. The total power plus 10 is divided by the
        ' unit count, then the fourth root is taken, with a floor of 3. With four units totalling
        ' 150: 160/4 = 40, root ≈ 2.51, which rounds to 3. With one unit of 1000: 1010, root ≈
        ' 5.64, which rounds to 6. With no units: 10, root 1.78, which rounds to 2 and is raised
        ' to 3.
        For z = 0 To front.units.counter
            Dim actUnit As Integer = front.units.unr(z)
            tempStr = tempStr + ai.game.Data.UnitObj(actUnit).TempUnitPower
            tempCount = tempCount + 1
        Next
        tempStr = tempStr + 10
        If tempCount > 0 Then tempStr = tempStr / tempCount
        tempStr = Math.Sqrt(Math.Sqrt(tempStr))
        If 3 > tempStr Then
            tempStr = 3
        End If
        spreadMatrixEnemy = New AIMatrix(ai, Width, Height, Top, Left)
        spreadMatrixFriendly = New AIMatrix(ai, Width, Height, Top, Left)
        ' Cells with Owner value 1 or 2 get 100 times the fourth root of their troops, so 16
        ' troops give 200; other cells keep the value the new matrix starts with. Enemy cells with
        ' troops add 2×tempStr. Near supply adds tempStr, other supply below 999 adds half of it,
        ' and otherwise the value falls to a sixth with tempStr as the floor. For 16 troops and
        ' tempStr 3, that is 206, then 206/6 ≈ 34.
        For x = 0 To Width
            For y = 0 To Height
                If Owner.Value(x, y) = 1 Then
                    spreadMatrixFriendly.Value(x, y) = Math.Sqrt(Math.Sqrt(allTroops.Value(x, y))) * 100
                ElseIf Owner.Value(x, y) = 2 Then
                    spreadMatrixEnemy.Value(x, y) = Math.Sqrt(Math.Sqrt(allTroops.Value(x, y))) * 100
                    If allTroops.Value(x, y) > 0 Then
                        spreadMatrixEnemy.Value(x, y) = spreadMatrixEnemy.Value(x, y) + (tempStr * 2)
                    End If
                    If enemySupply.Value(x, y) < ai.VAR_SUPPLY_25PERCENT_RANGE Then
                        spreadMatrixEnemy.Value(x, y) = spreadMatrixEnemy.Value(x, y) + tempStr
                    ElseIf enemySupply.Value(x, y) < 999 Then
                        spreadMatrixEnemy.Value(x, y) = spreadMatrixEnemy.Value(x, y) + CInt(tempStr / 2)
                    Else
                        spreadMatrixEnemy.Value(x, y) = Math.Max(tempStr, CInt(spreadMatrixEnemy.Value(x, y) / 6))
                    End If
                End If
            Next
        Next

        ' The enemy spread factors are the same in both branches. Stance 3 spreads friendly
        ' strength more strongly (0.6/0.33 rather than 0.4/0.25) and passes 3 instead of 4 as the
        ' last argument.
        If front.Stance = 3 Then
            spreadMatrixEnemy.ExpandValueForSpreadOut(enemySupplyIdeal, 0.7, 0.5, EnemyMoveLimit, 3)
            spreadMatrixFriendly.ExpandValueForSpreadOut(friendlySupplyIdeal, 0.6, 0.33, Nothing, 3)
        Else
            spreadMatrixEnemy.ExpandValueForSpreadOut(enemySupplyIdeal, 0.7, 0.5, EnemyMoveLimit, 4)
            spreadMatrixFriendly.ExpandValueForSpreadOut(friendlySupplyIdeal, 0.4, 0.25, Nothing, 4)
        End If

        ' The full enemy spread is kept before subtraction. Where both matrices are positive,
        ' friendly spread is taken off enemy spread with a floor of 0, so enemy 120 against
        ' friendly 200 gives 0. Cells where only one side is positive are left as they are.
        spreadMatrixEnemyFull = spreadMatrixEnemy.Clone
        For x = 0 To Width
            For y = 0 To Height
                If spreadMatrixFriendly.Value(x, y) > 0 AndAlso spreadMatrixEnemy.Value(x, y) > 0 Then
                    spreadMatrixEnemy.Value(x, y) = spreadMatrixEnemy.Value(x, y) - spreadMatrixFriendly.Value(x, y)
                    If 0 > spreadMatrixEnemy.Value(x, y) Then

                        spreadMatrixEnemy.Value(x, y) = 0
                    End If
                End If
            Next
        Next
    End Sub
End Class
