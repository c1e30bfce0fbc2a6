' Scores theater matrix hexes for defence and picks a single fallback move for a front's units.
' IsLastUnit and GetUnitDirectRangeModifier inspect individual units. EvacuateHex,
' HexDefendedScore and HexDefendImportance read the theater's precomputed matrices (Owner,
' enemyPressureFull, troopsstrength, enemyDistance, the bottleneck and move-limit matrices) at
' matrix coordinates, and some map reads convert to map coordinates with GetRealX and Top.
' HexDefendImportance calls EvacuateHex, whose per-hex answers are memoized in cacheEvacuate, and
' copyCache lets another theater share that array. SetFallbackMove routes one unit through
' per-unit MoveCost and MoveFrom matrices indexed in step with front.units and front.artUnits, and
' leaves its result in MoveList, Score, triedX and triedY.
Option Explicit On

Imports System.Math
Imports WindowsApplication1.DC2AIClass
Imports WindowsApplication1.HandyFunctionsclass
Imports WindowsApplication1.ScenEditClass


Partial Public Class AITheater


    ' ============================================================================================================
    Public Function IsLastUnit(ByVal unr As Integer, ByVal front As AIFront) As Boolean

        ' Counts the front's non-artillery units (indices 0 to units.counter inclusive) that stand
        ' on the same map X and Y as unit unr, skipping ids that no longer resolve (GetUnitByAIid
        ' below 0). Unit unr is counted too when it is in front.units, so True means it is alone
        ' there among those units; if it is not in the list, a count of 0 also gives True.
        Dim count As Integer = 0
        Dim looplengthmax As Integer = front.units.counter
        For a = 0 To looplengthmax
            Dim tunr As Integer = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(a))
            If tunr > -1 Then
                If ai.game.Data.UnitObj(tunr).X = ai.game.Data.UnitObj(unr).X Then
                    If ai.game.Data.UnitObj(tunr).Y = ai.game.Data.UnitObj(unr).Y Then count += 1
                End If
            End If
        Next
        If count <= 1 Then
            Return True
        End If
        Return False

    End Function

    ''' <summary>
    ''' Returns the share of the unit's power points held by subformations able to fire at distance
    ''' dist, each subformation contributing Qty times its type's PowerPts. Example: 2 x 10 pts with
    ''' directRange 1 plus 1 x 20 pts with directRange 3, at dist 2, gives 20 / 40 = 0.5.
    ''' </summary>
    Public Function GetUnitDirectRangeModifier(ByVal unr As Integer, ByVal dist As Integer) As Single

        Dim totalPow As Integer = 0
        Dim totalAvailPow As Integer = 0

        For a = 0 To ai.game.Data.UnitObj(unr).SFCount
            Dim b As Integer = ai.game.Data.UnitObj(unr).SFList(a)
            Dim c As Integer = ai.game.Data.SFObj(b).Type
            totalPow += ai.game.Data.SFObj(b).Qty * ai.game.Data.SFTypeObj(c).PowerPts
            ' A type qualifies if its direct range reaches dist, or, only at distance 1, if it has
            ' any artillery range at all.
            If ai.game.Data.SFTypeObj(c).directRange >= dist Or (dist = 1 And ai.game.Data.SFTypeObj(c).ArtRange >= 1) Then
                totalAvailPow += ai.game.Data.SFObj(b).Qty * ai.game.Data.SFTypeObj(c).PowerPts
            End If
        Next
        Dim rangeMod As Single
        ' Dividing only when some power qualifies avoids a division by zero; a unit with no
        ' qualifying subformations gets 0.
        If totalAvailPow > 0 Then
            rangeMod = CSng(totalAvailPow / totalPow)
        Else
            rangeMod = 0
        End If
        Return rangeMod

    End Function


    ''' <summary>
    ''' Copies the evacuation cache flag and array reference. Arrays are reference types, so
    ''' afterwards both theaters read and write the same cacheEvacuate until one of them ReDims it
    ''' in EvacuateHex.
    ''' </summary>
    Public Sub copyCache(ByRef fromTheater As AITheater, ByRef toTheater As AITheater)

        toTheater.cacheEvacuateHexSet = fromTheater.cacheEvacuateHexSet
        toTheater.cacheEvacuate = fromTheater.cacheEvacuate

    End Sub



    ''' <summary>
    ''' Returns True for an exposed hex at matrix (x, y), memoizing the answer in cacheEvacuate: 0
    ''' means not yet evaluated, 1 means True, 2 means False. Only hexes with Owner value 1 can
    ''' return True; the test counts direct neighbours with Owner value 2 and, for neighbours with
    ''' Owner value 1, weighs their own surroundings.
    ''' </summary>
    Public Function EvacuateHex(ByVal x As Integer, ByVal y As Integer) As Boolean
        'X and Y is matrix values to the theater

        'Check cache
        If cacheEvacuateHexSet = False Then
            ' First use allocates the cache with indices 0..Width and 0..Height, all entries 0.
            cacheEvacuateHexSet = True
            ReDim cacheEvacuate(Width, Height)
        Else
            ' If Width or Height no longer match the cache bounds, a fresh zeroed cache replaces
            ' it and all earlier answers are dropped; otherwise stored answers are reused without
            ' re-reading Owner or the front's stance.
            If Width <> cacheEvacuate.GetUpperBound(0) Or Height <> cacheEvacuate.GetUpperBound(1) Then
                cacheEvacuateHexSet = True
                ReDim cacheEvacuate(Width, Height)
            End If
        End If
        ' The flag is always True by this point, so the cache lookup always runs.
        If cacheEvacuateHexSet = True Then
            If cacheEvacuate(x, y) = 1 Then Return True
            If cacheEvacuate(x, y) = 2 Then Return False
        End If

        ' Marking 1 before evaluating means every True return below leaves 1 in place; only the
        ' fall-through to the end overwrites it with 2.
        cacheEvacuate(x, y) = 1

        Dim TempHex As Boolean
        Dim TempHex2 As Boolean
        Dim oldx As Integer
        Dim oldy As Integer
        Dim count As Integer = 0
        Dim count2 As Integer = 0
        Dim count3 As Integer = 0
        If Owner.Value(x, y) = 1 Then

            ' count tallies the hex's direct neighbours whose Owner value is 2.
            For z1 = 0 To 5
                oldx = ai.TempHexNeighbour(x, y, z1).x
                oldy = ai.TempHexNeighbour(x, y, z1).y
                TempHex = ai.TempHexNeighbour(x, y, z1).onmap
                If TempHex And oldx <= Width And oldy <= Height Then
                    If Owner.Value(oldx, oldy) = 2 Then
                        count += 1
                    ElseIf Owner.Value(oldx, oldy) = 1 Then
                        ' For a neighbour with Owner value 1, its six neighbours are scanned:
                        ' count3 adds 2 for Owner value 1 or 2 and 1 otherwise, and count2 counts
                        ' those with Owner value 1.
                        For z3 = 0 To 5
                            Dim neighbour2 As Coordinate = ai.TempHexNeighbour(oldx, oldy, z3)
                            TempHex2 = neighbour2.onmap
                            If TempHex2 Then
                                If Not (neighbour2.x = oldx And neighbour2.y = oldy) Then
                                    If neighbour2.x <= Width And neighbour2.y <= Height Then
                                        If Owner.Value(neighbour2.x, neighbour2.y) = 2 Then
                                            count3 += 2
                                        ElseIf Owner.Value(neighbour2.x, neighbour2.y) = 1 Then
                                            count3 += 2
                                            count2 += 1
                                        Else
                                            count3 += 1
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        Else
            count = 0
        End If
        ' Thresholds loosen as the front's UnitCountRatio falls: 5 or more Owner-2 neighbours
        ' return True unless the front is in Ambush with a ratio of at least 0.9, 4 or more need a
        ' ratio below 0.57, 3 or more need below 0.2.
        If count >= 5 And Not (front.Stance = Stance.Ambush And front.UnitCountRatio >= 0.9) Then
            Return True
        ElseIf count >= 4 And front.UnitCountRatio < 0.57 Then
            Return True
        ElseIf count >= 3 And front.UnitCountRatio < 0.2 Then
            Return True
        ElseIf count2 > 0 And count >= 3 Then
            Dim ratio As Single
            ' count3 is at least 2 whenever count2 is above 0, so the divisor is never zero.
            ' Example: one Owner-1 neighbour whose surroundings hold three Owner-2, one Owner-1
            ' and two other hexes gives count3 = 6 + 2 + 2 = 10 and count2 = 1, so ratio 0.1.
            ratio = CSng(count2 / count3)
            ' Lower ratios return True in more stances: up to 0.25 in any stance, up to 0.5 except
            ' in Ambush, up to 0.75 except in Ambush or Hold.
            If ratio <= 0.25 Then
                Return True
            ElseIf ratio <= 0.5 Then
                If Not front.Stance = Stance.Ambush Then Return True
            ElseIf ratio <= 0.75 Then
                If Not front.Stance = Stance.Ambush And Not front.Stance = Stance.Hold Then Return True
            End If
        End If

        ' Reached when no rule fired, which includes every hex whose Owner value is not 1.
        cacheEvacuate(x, y) = 2

        Return False

    End Function


    ''' <summary>
    ''' Scores how well matrix hex (x, y) would be held, optionally with unit withUnit added, unit
    ''' withoutUnit removed and other forces' power moved out or in. The core is friendly strength
    ''' over enemy pressure times 100 (999 with no pressure), capped by a distance-based target
    ''' value, then cut by bottleneck matrices and scaled up with enemy distance; larger results
    ''' come from more strength relative to threat or a more distant enemy.
    ''' </summary>
    Public Function HexDefendedScore(ByVal x As Integer, ByVal y As Integer, ByVal withUnit As Integer, ByVal withoutUnit As Integer, ByVal otherForcesMovedOut As Integer, ByVal otherForcesMovedIn As Integer, ByVal emphasisOnDistance As Boolean) As Integer
        'x and y is matrix coordinates for the theater

        Dim dscore As Integer
        Dim totalScore As Integer = 0
        Dim bestTargetHexScore As Integer

        ' enemyPressureFull is read here and, for important hexes, added a second time below.
        Dim enemy As Integer = enemyPressureFull.Value(x, y)
        Dim friendly As Integer
        Dim hexScore As Integer
        Dim importantHex As Boolean = False
        ' A hex counts as important if it has victory points, a FuzzyOwnerAssured landscape, a
        ' bridge, or at least three roads.
        If ai.game.Data.MapObj(0).HexObj(x, y).VP > 0 Then
            importantHex = True
        ElseIf ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(x, y).LandscapeType).FuzzyOwnerAssured Then
            importantHex = True
        ElseIf ai.game.HandyFunctionsObj.HasHexBridge(x, y, 0) Then
            importantHex = True
        ElseIf ai.game.HandyFunctionsObj.HexRoadCount(x, y, 0) >= 3 Then
            importantHex = True
        End If
        ' A riverLineSegment value of 2 cancels importance from the checks above, but a supply
        ' base or source at Location2, checked afterwards, still sets it.
        If IsNothing(riverLineSegment) = False Then
            If riverLineSegment.Value(x, y) = 2 Then importantHex = False
        End If

        If ai.game.Data.MapObj(0).HexObj(x, y).Location2 > -1 Then
            If ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(x, y).Location2).Type).isSupplyBase Then importantHex = True
            If ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(x, y).Location2).Type).isSupplySource Then importantHex = True
        End If

        If importantHex = True Then
            enemy = enemy + enemyPressureFull.Value(x, y)
        End If


        'Also modify enemy if near no-man-land

        If EnemyUnitCounter > -1 Then
            ' When enemy units are known (EnemyUnitCounter above -1), low BaseEnemyMoveLimit
            ' values shrink the pressure in bands: below 1 clears it, below 5 scales by value/100,
            ' below 10 by value/40, below 20 by value/20. Example: value 8 and pressure 200 give
            ' 200 * 8 / 40 = 40.
            If BaseEnemyMoveLimit.Value(x, y) < 1 Then
                enemy = 0
            ElseIf BaseEnemyMoveLimit.Value(x, y) < 5 Then
                enemy = CInt(enemy * BaseEnemyMoveLimit.Value(x, y) / 100)
            ElseIf BaseEnemyMoveLimit.Value(x, y) < 10 Then
                enemy = CInt(enemy * BaseEnemyMoveLimit.Value(x, y) / 40)
            ElseIf BaseEnemyMoveLimit.Value(x, y) < 20 Then
                enemy = CInt(enemy * BaseEnemyMoveLimit.Value(x, y) / 20)
            End If
        End If

        friendly = troopsstrength.Value(x, y)
        If withUnit > -1 Then
            friendly = friendly + ai.game.Data.UnitObj(withUnit).TempUnitPower
        End If
        If withoutUnit > -1 Then
            ' Removing a unit subtracts 110% of its TempUnitPower, so taking a unit out costs more
            ' than adding it gains.
            friendly = friendly - CInt(ai.game.Data.UnitObj(withoutUnit).TempUnitPower * 1.1)
        End If
        friendly -= otherForcesMovedOut
        friendly += otherForcesMovedIn
        ' Clamped so moved-out forces cannot push the strength ratio below 0.
        If friendly < 0 Then
            friendly = 0
        End If
        If enemy < 0 Then enemy = 0
        ' Ambush doubles friendly strength, so the hex reads as twice as well held.
        If front.Stance = Stance.Ambush Then
            friendly *= 2
        End If

        ' Hexes with VP 10 or more count only 40% of their friendly strength, and VP 5 to 9 only
        ' 66%, making them look less defended.
        If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).VP >= 10 Then
            friendly = CInt(friendly * 0.4)
        ElseIf ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).VP >= 5 Then
            friendly = CInt(friendly * 0.66)
        End If

        hexScore = 999
        If enemy > 0 Then
            ' Example: friendly 150 against enemy 300 gives 50.
            hexScore = CInt(friendly / Max(1, enemy) * 100)
        End If

        bestTargetHexScore = 999
        If enemyDistance.Value(x, y) > 0 Then
            bestTargetHexScore = 999
            ' With a positive enemy distance the target starts at 125 per hex of distance,
            ' overwriting the 999 just set; at distance 0 or below it stays 999 and only the
            ' hexScore cap applies.
            bestTargetHexScore = 125 * enemyDistance.Value(x, y)

            Dim TempHex As Coordinate

            Dim BestOtherHex As Integer = 9999
            ' Finds the lowest troop-to-pressure ratio (times 100) among neighbours with enemy
            ' pressure; HexNeighbour is called with directions 1 to 6 here, while TempHexNeighbour
            ' elsewhere takes 0 to 5.
            For b = 1 To 6
                TempHex = ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, b)
                If TempHex.onmap Then
                    If TempHex.x < troopsstrength.Width And TempHex.y < troopsstrength.Height Then
                        Dim troopvalue2, pressurevalue2 As Integer

                        troopvalue2 = troopsstrength.Value(TempHex.x, TempHex.y)
                        pressurevalue2 = enemyPressureFull.Value(TempHex.x, TempHex.y)
                        Dim tempscore2 As Integer
                        If pressurevalue2 > 0 Then
                            tempscore2 = CInt(troopvalue2 / Max(1, pressurevalue2) * 100)
                            If tempscore2 < BestOtherHex Then BestOtherHex = tempscore2
                        End If

                    End If
                End If
            Next


            ' A weaker neighbour pulls the target halfway down. Example: distance 2 gives 250 and
            ' a best neighbour of 50 gives (50 + 250) / 2 = 150.
            If BestOtherHex < bestTargetHexScore Then
                bestTargetHexScore = CInt((BestOtherHex + bestTargetHexScore) / 2)
            End If

            'Neighbour Advance Evaluation
            If front.Stance = Stance.Ambush Then
                ' Ambush doubles the target and adds 75, so 150 becomes 375.
                bestTargetHexScore = bestTargetHexScore * 2 + 75
            End If

        End If
        ' The target never exceeds this hex's own strength ratio.
        If bestTargetHexScore > hexScore Then bestTargetHexScore = hexScore

        'Determine/evaluate concentric attacks 

        If ai.VAR_EMPHASIS_AGAINST_CONCENTRIC = True Then
            Dim b As Integer
            Dim cascore As Single
            Dim hexNeighbour As New Neighbours
            Dim theHex As Coordinate

            ' Marks each neighbour held by a regime other than the one indexed by Data.Turn,
            ' excluding regime -1; GetConcentricBonus turns that pattern into a divisor, applied
            ' only when above 1.
            For b = 0 To 5
                theHex = ai.TempHexNeighbour(GetRealX(x), y + Top, b)
                If theHex.onmap Then
                    If Not ai.game.Data.MapObj(0).HexObj(theHex.x, theHex.y).Regime = ai.game.Data.Turn Then
                        If Not ai.game.Data.MapObj(0).HexObj(theHex.x, theHex.y).Regime = -1 Then
                            hexNeighbour.data(b) = 1
                        End If
                    End If
                End If
            Next
            cascore = ai.game.HandyFunctionsObj.GetConcentricBonus(hexNeighbour, False, True)
            If cascore > 1 Then
                bestTargetHexScore = CInt(bestTargetHexScore / cascore)
            End If
        End If

        totalScore += bestTargetHexScore


        ' Example: a target of 150 gives 250 here, which is below 800, so the bottleneck cuts
        ' below apply.
        totalScore += 100
        If totalScore < 800 Then 'this 800 check may cause bottle-hex to be not found actually...
            ' dscore caps, in percent, how much each bottleneck matrix may cut the total. It
            ' starts at 50 and shrinks in proportion when enemy pressure is under 33, e.g.
            ' pressure 11 gives CInt(50 * 11 / 33) = 17.
            dscore = 50
            If enemyPressureFull.Value(x, y) < 33 Then
                dscore = CInt(dscore * enemyPressureFull.Value(x, y) / 33)
            End If
            If IsNothing(BaseEnemyMoveLimit) = False And EnemyUnitCounter > -1 Then
                ' In Ambush a move limit below 5 scales 90% of dscore by limit/50 and keeps 10%;
                ' otherwise a limit below 20 scales half of it by limit/20 and keeps the other
                ' half. Example: dscore 50, limit 8, no Ambush gives 10 + 25 = 35.
                If BaseEnemyMoveLimit.Value(x, y) < 5 And front.Stance = Stance.Ambush Then
                    dscore = CInt(dscore * 0.9 * BaseEnemyMoveLimit.Value(x, y) / 50) + CInt(dscore * 0.1)
                ElseIf BaseEnemyMoveLimit.Value(x, y) < 20 Then
                    dscore = CInt(dscore * 0.5 * BaseEnemyMoveLimit.Value(x, y) / 20) + CInt(dscore * 0.5)
                End If
                ' With a target below 2, Ambush raises the cap to at least the move limit value,
                ' and other stances raise it to at least 100 where the limit is positive, letting
                ' a bottleneck value of 100 remove the whole total.
                If front.Stance = Stance.Ambush Then
                    If bestTargetHexScore < 2 Then
                        dscore = Max(dscore, BaseEnemyMoveLimit.Value(x, y))
                    End If

                Else
                    If bestTargetHexScore < 2 And BaseEnemyMoveLimit.Value(x, y) > 0 Then
                        If dscore < 100 Then dscore = 100
                    End If
                End If

            End If


            ' Each cut removes Min(dscore, bottleneck) percent of the running total. Example:
            ' total 300, dscore 50, own-front bottleneck 20 and general bottleneck 40 give 300 -
            ' 60 = 240, then 240 - 96 = 144.
            totalScore -= CInt(totalScore * Min(dscore, FriendlyBottleneckIdealOwnFrontOnly.Value(x, y)) / 100)
            totalScore -= CInt(totalScore * Min(dscore, FriendlyBottleneck.Value(x, y)) / 100)
            ' A hex with a Location takes three further cuts, each based on the smaller of dscore
            ' and the running total, with the general bottleneck applied twice.
            If ai.game.Data.MapObj(0).HexObj(GetRealX(x), y + Top).Location > -1 Then
                totalScore -= CInt(Min(dscore, totalScore) * Min(dscore, FriendlyBottleneckIdealOwnFrontOnly.Value(x, y)) / 100)
                totalScore -= CInt(Min(dscore, totalScore) * Min(dscore, FriendlyBottleneck.Value(x, y)) / 100)
                totalScore -= CInt(Min(dscore, totalScore) * Min(dscore, FriendlyBottleneck.Value(x, y)) / 100)
            End If


        End If

        ' In Ambush the advance value lowers the score by a third of itself.
        If front.Stance = Stance.Ambush And Advance.Value(x, y) > 0 Then
            totalScore = totalScore - CInt(Advance.Value(x, y) / 3)
        End If

        ' Enemy distance, capped at 9, scales the total: linearly when emphasisOnDistance is set,
        ' otherwise by its square root. Example: distance 4 multiplies by 4 or by 2.
        If emphasisOnDistance = True And enemyDistance.Value(x, y) > 1 Then
            totalScore = totalScore * Min(9, Max(1, enemyDistance.Value(x, y)))
        ElseIf enemyDistance.Value(x, y) > 1 Then
            totalScore = CInt(totalScore * (Sqrt(Min(9, Max(1, enemyDistance.Value(x, y))))))
        End If
        If EnemyUnitCounter > -1 Then
            If bestTargetHexScore > 1 Then
                ' With known enemy units and a target above 1, the total is multiplied by (200 -
                ' limit) / 100, so limit 100 keeps it and limit 0 doubles it; a target of 1 or
                ' less still doubles when the limit is below 1.
                totalScore = CInt(totalScore * (200 - BaseEnemyMoveLimit.Value(x, y)) / 100)
            ElseIf BaseEnemyMoveLimit.Value(x, y) < 1 Then
                totalScore = totalScore * 2
            End If
        End If

        Return totalScore

    End Function


    ''' <summary>
    ''' Rates how much matrix hex (x, y) is worth defending, summing bonuses and penalties from
    ''' bottlenecks, EvacuateHex, front membership, victory points, rivers in Hold, retreat values,
    ''' roads and enemy distance, then scaling by enemy pressure and move limit. Calling EvacuateHex
    ''' fills and reuses the evacuation cache.
    ''' </summary>
    Public Function HexDefendImportance(ByVal x As Integer, ByVal y As Integer) As Integer
        Dim totalScore As Integer = 0


        Dim forwardscore As Integer

        ' Bottleneck value doubled plus 15, floored at 0, then cut to 10% in Ambush or 20% in Hold
        ' and divided by enemy distance. Example: bottleneck 20 at distance 3 outside those
        ' stances gives CInt(55 / 3) = 18.
        forwardscore = FriendlyBottleneck.Value(x, y) * 2
        forwardscore += 15
        forwardscore = Max(0, forwardscore)

        If front.Stance = Stance.Ambush Then
            forwardscore = CInt(forwardscore * 0.1)
        End If

        If front.Stance = Stance.Hold Then
            forwardscore = CInt(forwardscore * 0.2)
        End If


        forwardscore = forwardscore * 1
        If enemyDistance.Value(x, y) >= 1 Then forwardscore = CInt(forwardscore / Max(1, enemyDistance.Value(x, y)))
        totalScore += forwardscore


        ' The own-front bottleneck gets the same base, halved in Ambush, but is divided only from
        ' distance 2 on, so adjacent hexes keep it whole.
        forwardscore = FriendlyBottleneckIdealOwnFrontOnly.Value(x, y) * 2
        forwardscore += 15
        forwardscore = Max(0, forwardscore)
        forwardscore = forwardscore * 1
        If front.Stance = Stance.Ambush Then
            forwardscore = CInt(forwardscore * 0.5)
        End If
        If enemyDistance.Value(x, y) >= 2 Then forwardscore = CInt(forwardscore / Max(2, enemyDistance.Value(x, y)))
        totalScore += forwardscore

        ' A hex for which EvacuateHex returns True loses 250, or 150 in Ambush.
        Dim tempEvac As Boolean = EvacuateHex(x, y)
        If tempEvac Then
            If front.Stance = Stance.Ambush Then
                totalScore -= 150
            Else
                totalScore -= 250
            End If
        End If

        ' Loses 200 when the hex belongs to this front neither as front area nor as attack area.
        If Not FrontArea.Value(x, y) = front.FrontID And Not FrontAreaForAttack.Value(x, y) = front.FrontID Then
            totalScore -= 200
        End If

        Dim vpScore As Integer
        ' Ambush uses a quarter of the VP matrix value and a smaller multiplier on the hex's own
        ' VP. The multiplier is CInt of 1 or 3 plus vpScoreAveragePercent / 10 with banker's
        ' rounding: 25 percent gives CInt(3.5) = 4 in Ambush and CInt(5.5) = 6 otherwise.
        If front.Stance = Stance.Ambush Then
            vpScore = vpMatrix.Value(x, y)
            If ai.CustomCalls.HasCustumCalls Then vpScore = CInt(vpScore * ai.CustomCalls.CustomRuleTheaterModifiers_VpModifier(x, y))
            vpScore = CInt(vpScore / 4)
            totalScore += vpScore
            totalScore += ai.map.HexObj(GetRealX(x), y + Top).VP * CInt(1 + front.vpScoreAveragePercent / 10)
        Else
            vpScore = vpMatrix.Value(x, y)
            If ai.CustomCalls.HasCustumCalls Then vpScore = CInt(vpScore * ai.CustomCalls.CustomRuleTheaterModifiers_VpModifier(x, y))
            totalScore += vpScore
            totalScore += ai.map.HexObj(GetRealX(x), y + Top).VP * CInt(3 + front.vpScoreAveragePercent / 10)
        End If

        If front.Stance = Stance.Hold Then
            If ai.map.HexObj(GetRealX(x), y + Top).Location > -1 Then
                totalScore += 50
            End If
        End If

        ' In Hold, each hex side with a river (RiverType above -1) is compared with the hex across
        ' it: if this hex is farther from the enemy, or its retreatBackup is 25 while the
        ' neighbour's is 999 or more, it gains two thirds of the river's TempDefenseBonus; if it
        ' is nearer, it loses a third. Neighbours outside the matrix, including column and row 0,
        ' are skipped.
        If front.Stance = Stance.Hold Then
            ' Any exception during the river scan is swallowed, and bonuses already added are
            ' kept.
            Try
                For z = 1 To 6
                    If ai.map.HexObj(GetRealX(x), y + Top).RiverType(z - 1) > -1 Then
                        Dim neighbour2 As Coordinate = ai.TempHexNeighbour(GetRealX(x), y + Top, z - 1)
                        If neighbour2.onmap = True And neighbour2.x >= 0 And neighbour2.y >= 0 And neighbour2.x <= ai.game.Data.MapObj(0).MapWidth And neighbour2.y <= ai.game.Data.MapObj(0).MapHeight Then
                            If neighbour2.y - Top > 0 And GetMatrixX(neighbour2.x) > 0 And GetMatrixX(neighbour2.x) <= Width And neighbour2.y - Top <= Height Then
                                If enemyDistance.Value(x, y) >= 0 And enemyDistance.Value(GetMatrixX(neighbour2.x), neighbour2.y - Top) >= 0 Then
                                    If enemyDistance.Value(x, y) > enemyDistance.Value(GetMatrixX(neighbour2.x), neighbour2.y - Top) Or (retreatBackup.Value(x, y) = 25 And retreatBackup.Value(GetMatrixX(neighbour2.x), neighbour2.y - Top) >= 999) Then
                                        totalScore += CInt(ai.game.Data.RiverTypeObj(ai.map.HexObj(GetRealX(x), y + Top).RiverType(z - 1)).TempDefenseBonus / 1.5)
                                    ElseIf enemyDistance.Value(x, y) < enemyDistance.Value(GetMatrixX(neighbour2.x), neighbour2.y - Top) Then
                                        totalScore -= CInt(ai.game.Data.RiverTypeObj(ai.map.HexObj(GetRealX(x), y + Top).RiverType(z - 1)).TempDefenseBonus / 3)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            Catch
            End Try
        End If

        ' retreatBackup up to 75 adds up to 75 and values of 200 or more subtract up to 75; values
        ' from 76 to 199 change nothing.
        If retreatBackup.Value(x, y) <= 25 Then
            totalScore += 75
        ElseIf retreatBackup.Value(x, y) <= 50 Then
            totalScore += 50
        ElseIf retreatBackup.Value(x, y) <= 75 Then
            totalScore += 25
        ElseIf retreatBackup.Value(x, y) >= 400 Then
            totalScore -= 75
        ElseIf retreatBackup.Value(x, y) >= 300 Then
            totalScore -= 50
        ElseIf retreatBackup.Value(x, y) >= 200 Then
            totalScore -= 25
        End If

        ' Hold adds a third of the advance value to the score.
        If front.Stance = Stance.Hold Then
            totalScore += CInt(Advance.Value(x, y) / 3)
        End If

        Dim riverLine As Boolean = False

        If IsNothing(riverLineSegment) = False Then
            If riverLineSegment.Value(x, y) = 2 Then riverLine = True
        End If

        ' Road and landmark bonuses are skipped on hexes whose riverLineSegment value is 2.
        If riverLine = False Then
            Dim roadcount As Integer
            Dim roadCount2 As Integer
            roadcount = ai.game.HandyFunctionsObj.HexRoadCount(x, y, 0)
            roadCount2 = ai.game.HandyFunctionsObj.HexLowestRulevar99moveCost(x, y, 0)
            ' roadCount2 from HexLowestRulevar99moveCost counts only in Ambush and is zeroed in
            ' other stances.
            If Not front.Stance = Stance.Ambush Then roadCount2 = 0

            ' The first matching feature gives its bonus plus a roadCount2 extra, and the extra
            ' after the chain is added on top. Example: a VP hex in Ambush with roadCount2 1 gains
            ' 75 + 100 + 50 = 225. Road counts only count when no feature above matched.
            If ai.game.Data.MapObj(0).HexObj(x, y).VP > 0 Then
                totalScore += 75
                If roadCount2 = 1 Then totalScore += 100
                If roadCount2 = 2 Then totalScore += 50
            ElseIf ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(x, y).LandscapeType).FuzzyOwnerAssured Then
                totalScore += 75
                If roadCount2 = 1 Then totalScore += 100
                If roadCount2 = 2 Then totalScore += 50
            ElseIf ai.game.HandyFunctionsObj.HasHexBridge(x, y, 0) Then
                totalScore += 50
                If roadCount2 = 1 Then totalScore += 50
                If roadCount2 = 2 Then totalScore += 25
            ElseIf ai.game.HandyFunctionsObj.HasHexBrokenBridge(x, y, 0) Then
                totalScore += 25
                If roadCount2 = 1 Then totalScore += 25
                If roadCount2 = 2 Then totalScore += 15
            ElseIf roadcount >= 5 Then
                totalScore += 50
            ElseIf roadcount >= 4 Then
                totalScore += 25
            ElseIf roadcount >= 3 Then
                totalScore += 12
            End If

            If roadCount2 = 1 Then totalScore += 50
            If roadCount2 = 2 Then totalScore += 25

        End If


        ' Enemy distance 1 to 5 moves the score from +40 down to -40 in steps of 20; 6 or more
        ' gives -80 and a negative distance -480.
        If enemyDistance.Value(x, y) = 1 Then
            totalScore += 40
        End If
        If enemyDistance.Value(x, y) = 2 Then
            totalScore += 20
        End If
        If enemyDistance.Value(x, y) = 3 Then
            totalScore += 0
        End If
        If enemyDistance.Value(x, y) = 4 Then
            totalScore -= 20
        End If
        If enemyDistance.Value(x, y) = 5 Then
            totalScore -= 40
        End If
        If enemyDistance.Value(x, y) >= 6 Then
            totalScore -= 80
        End If
        If enemyDistance.Value(x, y) < 0 Then
            totalScore -= 480
        End If

        Dim vpevac As Integer = 0
        ' If the hex has VP and Owner value 1, and losing its VP would bring currentVP down to a
        ' positive VAR_VP_AT_DEFEAT or below, it gains 450, and vpevac then skips the
        ' production-bonus penalties below.
        If Owner.Value(x, y) = 1 And ai.map.HexObj(GetRealX(x), y + Top).VP > 0 Then
            If currentVP - ai.map.HexObj(GetRealX(x), y + Top).VP <= ai.VAR_VP_AT_DEFEAT And ai.VAR_VP_AT_DEFEAT > 0 Then
                totalScore = totalScore + 450
                vpevac = 1
            End If
        End If

        ' Low enemy pressure shrinks the total in bands, from 20% below 1 up to 90% below 100; 100
        ' or more keeps it whole.
        If enemyPressureFull.Value(x, y) < 1 Then
            totalScore = CInt(totalScore * 0.2)
        ElseIf enemyPressureFull.Value(x, y) < 5 Then
            totalScore = CInt(totalScore * 0.42)
        ElseIf enemyPressureFull.Value(x, y) < 15 Then
            totalScore = CInt(totalScore * 0.66)
        ElseIf enemyPressureFull.Value(x, y) < 50 Then
            totalScore = CInt(totalScore * 0.8)
        ElseIf enemyPressureFull.Value(x, y) < 100 Then
            totalScore = CInt(totalScore * 0.9)
        End If

        If EnemyUnitCounter > -1 Then
            ' With known enemy units, 20% is kept and 80% is scaled by the move limit in percent.
            ' Example: 500 with limit 50 gives 100 + 200 = 300.
            totalScore = CInt(totalScore * 0.2) + CInt(totalScore * 0.8 * BaseEnemyMoveLimit.Value(x, y) / 100)
        End If

        ' Only in Hold and when the regime indexed by Data.Turn has a positive ProdBonus:
        ' countEnemy adds 1 for each neighbour of another regime that holds units (UnitCounter
        ' above -1) and 2 for each off-map neighbour, which is also counted in countNML.
        If vpevac = 0 And front.Stance = Stance.Hold Then   'and regime production bonus > 0
            If ai.game.Data.RegimeObj(ai.game.Data.Turn).ProdBonus > 0 Then
                Dim b As Integer
                Dim c As Integer
                Dim countEnemy As Integer = 0
                Dim countNML As Integer = 0
                Dim neighbour2 As Coordinate
                For b = 1 To 6
                    neighbour2 = ai.game.HandyFunctionsObj.HexNeighbour(GetRealX(x), y + Top, 0, b)
                    If neighbour2.onmap Then
                        If Not ai.game.Data.MapObj(0).HexObj(neighbour2.x, neighbour2.y).Regime = ai.game.Data.Turn Then
                            c = ai.game.Data.MapObj(0).HexObj(neighbour2.x, neighbour2.y).UnitCounter
                            If c > -1 Then countEnemy += 1
                        End If
                    Else
                        countEnemy += 2
                        countNML += 1
                    End If
                Next
                ' Scores above 50 are shrunk first, and a flat penalty follows. Example: 300 with
                ' countEnemy 4 gives 150 - 110 = 40.
                If totalScore > 50 Then
                    If countEnemy = 3 Then totalScore = CInt(totalScore / 1.5)
                    If countEnemy = 4 Then totalScore = CInt(totalScore / 2)
                    If countEnemy >= 5 Then totalScore -= CInt(totalScore / 3.5)
                End If
                If countEnemy = 3 Then
                    totalScore -= 50
                Else
                    If countEnemy = 4 Then
                        totalScore -= 110
                    Else
                        If countEnemy >= 5 Then totalScore -= 185
                    End If
                End If
                ' Any off-map neighbour costs a further 100.
                If countNML > 0 Then
                    totalScore -= 100
                End If

            End If
        End If


        Return totalScore

    End Function



    ''' <summary>
    ''' Picks one fallback move for the front. It first finds the matrix hex with Owner value 1 or 3
    ''' in this front's area that has the largest troopsstrength times (UnitCounter + 1) and is
    ''' absent, with tag 3, from all three pass lists. For a non-protector unit on that hex it then
    ''' searches hexes with Owner value 1 within the unit's lowest AP and maxFallbackHex distance,
    ''' walks the stored path back to its first step and adds that move.
    ''' </summary>
    Public Sub SetFallbackMove(ByRef passList As PassHexList, ByRef tempPassList As PassHexList, ByRef tryPassList As PassHexList, ByVal maxFallbackHex As Integer)

        ' A fresh move list and triedX/triedY of -1 show that nothing was tried if no candidate
        ' hex is found.
        MoveList = New AIMoveList
        Dim considerScore As Integer = 0
        triedX = -1
        triedY = -1

        Dim unr As Integer
        Dim loopc As Integer
        Dim loopmax As Integer
        Dim areaScore, bestAreaX, bestAreaY As Integer
        Dim tempx, tempy As Integer
        Dim offset As Integer

        Dim bestCoordScore As Integer
        Dim bestCoordX As Integer
        Dim bestCoordY As Integer
        Dim tempFromX As Integer
        Dim tempFromY As Integer
        Dim bypass As Integer
        Dim coordScore As Integer
        Dim coordSuppliedUnitCounter As Integer
        Dim move As AIMove
        Dim counter As Integer

        ' Pass 0 walks front.units and pass 1 front.artUnits; loopc also indexes
        ' MoveCostMove/MoveFromMove or their Art counterparts, so those must be in the same order
        ' as these lists.
        For offset = 0 To 1     'infantry / art
            If offset = 0 Then loopmax = front.units.counter
            If offset = 1 Then loopmax = front.artUnits.counter

            For loopc = 0 To loopmax
                If offset = 0 Then unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(loopc))
                If offset = 1 Then unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(loopc))

                If unr > -1 Then
                tempx = GetMatrixX(ai.game.Data.UnitObj(unr).X)
                tempy = ai.game.Data.UnitObj(unr).Y - Top

                If Owner.Value(tempx, tempy) = 1 Or Owner.Value(tempx, tempy) = 3 Then
                    If FrontArea.Value(tempx, tempy) = front.FrontID Then
                        ' Example: strength 40 with UnitCounter 2 gives 40 * 3 = 120. Only a
                        ' strictly larger score replaces the best, so ties keep the first hex
                        ' found and a score of 0 is never chosen.
                        areaScore = troopsstrength.Value(tempx, tempy) * (ai.game.Data.MapObj(0).HexObj(GetRealX(tempx), tempy + Top).UnitCounter + 1)
                        If areaScore > considerScore Then
                            If passList.Exists(tempx, tempy, 3) = False Then
                                If tempPassList.Exists(tempx, tempy, 3) = False Then
                                    If tryPassList.Exists(tempx, tempy, 3) = False Then
                                        considerScore = areaScore
                                        bestAreaX = tempx
                                        bestAreaY = tempy
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                End If

            Next

        Next

        ' considerScore stays 0 when no hex qualified, and then only Score is reset at the end.
        If considerScore > 0 Then
            triedX = bestAreaX
            triedY = bestAreaY
            For offset = 0 To 1     'infantry / art
                If offset = 0 Then loopmax = front.units.counter
                If offset = 1 Then loopmax = front.artUnits.counter

                For loopc = 0 To loopmax
                    If offset = 0 Then unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.units.AIid(loopc))
                    If offset = 1 Then unr = ai.game.HandyFunctionsObj.GetUnitByAIid(front.artUnits.AIid(loopc))

                    If unr > -1 Then
                        ' Units with TempProtector set are never moved off the hex.
                        If ai.game.Data.UnitObj(unr).TempProtector = False Then
                            tempFromX = GetMatrixX(ai.game.Data.UnitObj(unr).X)
                            tempFromY = ai.game.Data.UnitObj(unr).Y - Top
                            If tempFromX = bestAreaX And tempFromY = bestAreaY Then

                                bestCoordScore = 999999
                                bestCoordX = -1
                                bestCoordY = -1
                                For tempx = 0 To Width
                                    For tempy = 0 To Height
                                        If Owner.Value(tempx, tempy) = 1 Then
                                            bypass = 0
                                            If offset = 0 Then
                                                ' Only hexes whose move cost fits within the unit's
                                                ' lowest AP are candidates.
                                                If MoveCostMove(loopc).Value(tempx, tempy) <= ai.game.HandyFunctionsObj.GetLowestAp(unr, False) Then
                                                    bypass = 1
                                                End If
                                            Else
                                                If offset = 1 Then
                                                    If MoveCostArtMove(loopc).Value(tempx, tempy) <= ai.game.HandyFunctionsObj.GetLowestAp(unr, False) Then
                                                        bypass = 1
                                                    End If

                                                End If
                                            End If
                                            If bypass = 1 Then
                                                coordScore = 0


                                                If offset = 0 Then
                                                    ' The lowest coordScore wins: both supply matrices
                                                    ' plus the move cost plus 20 times the square of the
                                                    ' crowding count.
                                                    coordScore = FriendlySupplyAfterEnemyMove.Value(tempx, tempy) + MoveCostMove(loopc).Value(tempx, tempy) + FriendlySupply.Value(tempx, tempy)
                                                ElseIf offset = 1 Then
                                                    coordScore = FriendlySupplyAfterEnemyMove.Value(tempx, tempy) + MoveCostArtMove(loopc).Value(tempx, tempy) + FriendlySupply.Value(tempx, tempy)
                                                End If

                                                ' The crowding count is UnitCounter + 1, less 1 on
                                                ' the unit's own hex so it does not count itself.
                                                ' Example: UnitCounter 1 gives 2 and adds 80;
                                                ' UnitCounter -1 adds nothing.
                                                coordSuppliedUnitCounter = ai.game.Data.MapObj(0).HexObj(GetRealX(tempx), tempy + Top).UnitCounter + 1
                                                If tempFromX = tempx And tempFromY = tempy Then
                                                    coordSuppliedUnitCounter -= 1
                                                End If
                                                coordScore += 20 * coordSuppliedUnitCounter * coordSuppliedUnitCounter


                                                If coordScore < bestCoordScore Then
                                                    ' Distance is checked only for a hex that would
                                                    ' improve the best score.
                                                    If ai.game.HandyFunctionsObj.Distance(tempFromX, tempFromY, 0, tempx, tempy, 0, 19) <= maxFallbackHex Then
                                                        bestCoordX = tempx
                                                        bestCoordY = tempy
                                                        bestCoordScore = coordScore
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                Next

                                ' Nothing moves if no hex qualified or the unit's own hex scored
                                ' best.
                                If bestCoordX > -1 And Not (bestCoordX = tempFromX And bestCoordY = tempFromY) Then

                                    Dim bestMoveTile As New Coordinate

                                    bestMoveTile.x = bestCoordX
                                    bestMoveTile.y = bestCoordY
                                    bestMoveTile.onmap = True
                                    bestMoveTile.map = 0

                                    counter = 0
                                    ' Follows the stored predecessors back from the chosen hex and
                                    ' stops on the hex whose predecessor is the unit's own hex, so
                                    ' the move becomes the first step of the path; it also stops
                                    ' on an invalid predecessor or after 99 steps, keeping the
                                    ' last tile reached.
                                    Do While bestMoveTile.onmap = True And counter < 99
                                        If offset = 0 Then
                                            If MoveFromMove(loopc).Value(bestMoveTile.x, bestMoveTile.y).x = tempFromX And MoveFromMove(loopc).Value(bestMoveTile.x, bestMoveTile.y).y = tempFromY Then
                                                bestMoveTile.onmap = False
                                            Else
                                                If MoveFromMove(loopc).Value(bestMoveTile.x, bestMoveTile.y).onmap = True And MoveFromMove(loopc).Value(bestMoveTile.x, bestMoveTile.y).x <= Width And MoveFromMove(loopc).Value(bestMoveTile.x, bestMoveTile.y).y <= Height Then
                                                    bestMoveTile = MoveFromMove(loopc).Value(bestMoveTile.x, bestMoveTile.y)
                                                Else
                                                    bestMoveTile.onmap = False
                                                End If
                                                counter += 1
                                            End If
                                        ElseIf offset = 1 Then
                                            If MoveFromArtMove(loopc).Value(bestMoveTile.x, bestMoveTile.y).x = tempFromX And MoveFromArtMove(loopc).Value(bestMoveTile.x, bestMoveTile.y).y = tempFromY Then
                                                bestMoveTile.onmap = False
                                            Else
                                                If MoveFromArtMove(loopc).Value(bestMoveTile.x, bestMoveTile.y).onmap = True And MoveFromArtMove(loopc).Value(bestMoveTile.x, bestMoveTile.y).x <= Width And MoveFromArtMove(loopc).Value(bestMoveTile.x, bestMoveTile.y).y <= Height Then
                                                    bestMoveTile = MoveFromArtMove(loopc).Value(bestMoveTile.x, bestMoveTile.y)
                                                Else
                                                    bestMoveTile.onmap = False
                                                End If
                                                counter += 1
                                            End If
                                        End If
                                    Loop


                                    ' No move is made when the walk ends on the start hex itself.
                                    If Not (bestMoveTile.x = tempFromX And bestMoveTile.y = tempFromY) Then

                                        move = New AIMove

                                        move.UnitAIid = ai.game.Data.UnitObj(unr).AIid
                                        ' Converts matrix coordinates back to map coordinates.
                                        move.MoveTo.x = GetRealX(bestMoveTile.x)
                                        move.MoveTo.y = bestMoveTile.y + Top
                                        move.MoveTo.onmap = True
                                        ' Score uses the move cost to the final chosen hex, not to
                                        ' the first step. Example: cost 20 in Hold gives (100 +
                                        ' 50) / 5 = 30; Attack adds 100 instead of 50.
                                        If offset = 0 Then
                                            Score = 120 - MoveCostMove(loopc).Value(bestCoordX, bestCoordY)
                                        ElseIf offset = 1 Then
                                            Score = 120 - MoveCostArtMove(loopc).Value(bestCoordX, bestCoordY)
                                        End If


                                        'special GZ support..
                                        If front.Stance = Stance.Hold Then Score += 50
                                        If front.Stance = Stance.Attack Then Score += 100
                                        Score = CInt(Score / 5)

                                        MoveList.AddMove(move)

                                        ' One move is made per call; returning here skips the
                                        ' pass-list entry and the Score reset below.
                                        Return
                                    End If
                                End If
                            End If
                        End If
                    End If

                Next
            Next

            ' When no unit on the hex could move, the hex is tagged 3 in passList so later calls
            ' skip it.
            passList.AddCoord(bestAreaX, bestAreaY, 3)

        End If

        ' Score 0 marks that no move was produced.
        Score = 0
    End Sub


End Class
