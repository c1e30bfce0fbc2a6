' Picks a fallback line for the current front by banding its hexes by route cost from where the
' front touches friendly-owned ground, then writes the result into the shared matrices. Seed hexes
' get their FriendlySupply value and TempMatrix.ExpandAsSimplifiedSupplyRouteMatrix fills the
' rest, after which every thousand-wide value band is treated as one range index. Owner counts per
' band pick and score a candidate band against front.AverageStrength. If a band matches,
' retreatBackup is raised for hexes beyond it, riverLineSegment is split into zones 1 and 2, and
' riverLineSegmentForce is set from the power of the front's units in each zone. riverLineSegment
' is cleared on every call, but retreatBackup is only overwritten where it already holds
' particular values, so earlier writers still affect the outcome.
Partial Public Class AITheater



    ''' <summary>
    ''' All loops run from 0 to Width and from 0 to Height inclusive, so every matrix read here must
    ''' cover that full range. Reads FrontArea, FriendlySupply, Owner, enemyDistance and the front
    ''' object, and writes riverLineSegment, retreatBackup and riverLineSegmentForce.
    ''' </summary>
    Public Sub ModifyRetreatBackup()

        'we implicitly retreat units on the same route!
        Dim TempMatrix As New AIMatrix(ai, Width, Height, Top, Left)
        Dim x As Integer
        Dim y As Integer
        Dim i As Integer
        Dim b As Boolean
        Dim AltSupply As Integer
        Dim bestsupply As Integer = 9999
        Dim bestduedistance As Integer = -1
        Dim NearestFriendly As Boolean = False

        ' First pass: clear riverLineSegment, default every front hex to 9000, and seed the hexes
        ' from which the later expansion starts.
        For x = 0 To Width
            For y = 0 To Height

                riverLineSegment.Value(x, y) = 0
                TempMatrix.Value(x, y) = 9000
                ' Hexes of other fronts get 9999. That keeps them out of every band and out of
                ' riverLineSegment zone 2 below.
                If FrontArea.Value(x, y) = front.FrontID Then
                    AltSupply = FriendlySupply.Value(x, y)
                    If AltSupply <= ai.VAR_SUPPLY_75PERCENT_RANGE Then
                        NearestFriendly = False
                        ' A front hex within the 75% supply range becomes a seed if any of its six
                        ' neighbours lies outside this front's area with Owner 1.
                        For i = 1 To 6
                            Dim h As Coordinate = ai.game.HandyFunctionsObj.HexNeighbour(x, y, 0, i)
                            If h.onmap And h.y <= Height And h.x <= Width Then
                                If FrontArea.Value(h.x, h.y) <> front.FrontID Then
                                    If Owner.Value(h.x, h.y) = 1 Then
                                        NearestFriendly = True
                                    End If
                                End If
                            End If
                        Next
                        ' A hex on the matrix border also seeds when the map continues beyond that
                        ' border. For example, x = 0 with Left = 5 means more map lies to the left
                        ' of the matrix.
                        If NearestFriendly = False Then
                            If x = 0 And Left > 0 Then NearestFriendly = True
                            If x = Width And Left + x < ai.game.Data.MapObj(0).MapWidth Then NearestFriendly = True
                            If y = 0 And Top > 0 Then NearestFriendly = True
                            If y = Height And Top + y < ai.game.Data.MapObj(0).MapHeight Then NearestFriendly = True
                        End If
                        ' A hex whose FriendlySupply is 0 always seeds, even if nothing else
                        ' qualifies it.
                        If FriendlySupply.Value(x, y) = 0 Then NearestFriendly = True
                        If NearestFriendly = True Then

                            ' The seed keeps its own supply cost, so it starts below 9000 and
                            ' inside a low band.
                            TempMatrix.Value(x, y) = FriendlySupply.Value(x, y)
                        End If
                    End If
                Else
                    TempMatrix.Value(x, y) = 9999
                End If
            Next
        Next
        ' From here on, TempMatrix values are read only in bands of 1000. Band n covers the values
        ' strictly between n*1000 and (n+1)*1000.
        TempMatrix.ExpandAsSimplifiedSupplyRouteMatrix(ai.VAR_SUPPLY_FRIENDLY_MOVETYPE, Owner, 1, True, True, False, 0, False, 1, 1000, Nothing, -1, -1, -1, -1)
        y = y

        If front.FrontID = 3 Then y = y


        Dim RangeEmpty(99) As Boolean
        Dim RangeEnemyLand(99) As Integer
        Dim RangeUnitNumbers(99) As Integer
        Dim RangeFriendlyLand(99) As Integer
        Dim RangeFriendlyUnits(99) As Integer
        Dim RangeEmpty2(99) As Boolean
        Dim RangeUnitSupplyRanges(99) As Integer

        b = True

        Dim LocalFriendlyIsolated As Integer
        Dim LocalFriendlyNonIsolated As Integer
        Dim LocalEnemyIsolated As Integer
        Dim LocalEnemyNonIsolated As Integer
        Dim EnemyIsolatedUnitPowerTotal As Integer
        Dim FriendlyIsolatedTotal As Integer
        Dim FriendlyTotal As Integer
        Dim EnemyTotal As Integer
        FriendlyTotal = 0
        EnemyTotal = 0
        FriendlyIsolatedTotal = 0
        EnemyIsolatedUnitPowerTotal = 0
        y = 0
        ' Counts Owner values per band for bands 0 to 8. b goes false once a band has no hexes,
        ' and after that the later bands are skipped and keep their zero defaults.
        Do
            If b = True Then
                b = False
                LocalEnemyIsolated = 0
                LocalFriendlyNonIsolated = 0
                LocalEnemyNonIsolated = 0
                LocalFriendlyIsolated = 0
                For x = 0 To Width
                    For i = 0 To Height

                        If FrontArea.Value(x, i) = front.FrontID Then
                            ' FriendlyTotal is counted only during the band-0 pass. It is the
                            ' number of front hexes that the expansion reached below 9000.
                            If y = 0 And TempMatrix.Value(x, i) < 9000 Then FriendlyTotal += 1
                            ' The bounds are strict. A value of exactly 1000 falls in neither band
                            ' 0 nor band 1, and a value of 0 is not counted in band 0.
                            If TempMatrix.Value(x, i) > y * 1000 And TempMatrix.Value(x, i) < (y + 1) * 1000 Then
                                b = True
                                ' Owner 1 hexes feed RangeUnitNumbers and EnemyTotal. Owner 2
                                ' hexes feed RangeEnemyLand and FriendlyIsolatedTotal.
                                If Owner.Value(x, i) = 1 Then
                                    LocalEnemyIsolated += 1
                                    EnemyTotal += 1
                                ElseIf Owner.Value(x, i) = 2 Then
                                    LocalFriendlyNonIsolated += 1
                                    FriendlyIsolatedTotal += 1
                                End If
                            End If
                        End If

                    Next
                Next
                RangeEnemyLand(y) = LocalFriendlyNonIsolated
                RangeUnitNumbers(y) = LocalEnemyIsolated
                RangeFriendlyLand(y) = LocalFriendlyIsolated
                RangeFriendlyUnits(y) = LocalEnemyNonIsolated
                ' A band is flagged RangeEmpty when it holds Owner 1 hexes and at most
                ' CInt(FriendlyTotal/15) Owner 2 hexes. For example, FriendlyTotal 45 gives 3,
                ' while 37 gives CInt(2.47) = 2.
                If LocalEnemyIsolated > 0 And LocalFriendlyNonIsolated <= CInt(FriendlyTotal / 15) Then
                    RangeEmpty(y) = True
                End If
                If LocalEnemyNonIsolated > 0 And LocalFriendlyIsolated <= CInt(FriendlyTotal / 15) Then
                    RangeEmpty2(y) = True
                End If
            End If

            y += 1
        Loop Until y = 9
        'DevelopFrontLine
        Dim PrimeRange As Integer = -1
        Dim LowestAttackableRange As Integer = -1
        Dim RangeSuitabilty As Single = 1
        Dim RangeMatch As Integer = -1
        Dim GoneIntoUncontrolledTerritory As Boolean = False
        y = 0
        ' A band qualifies when its Owner 2 count exceeds a tenth of FriendlyIsolatedTotal, or its
        ' Owner 1 count exceeds a fifth of EnemyTotal. Both use floating-point division.
        Do
            If RangeEnemyLand(y) > FriendlyIsolatedTotal / 10 Or RangeUnitNumbers(y) > EnemyTotal / 5 Then
                If RangeEmpty(y) = True And GoneIntoUncontrolledTerritory = False Then
                    ' PrimeRange ends as the last qualifying RangeEmpty band before the first
                    ' qualifying band that is not RangeEmpty.
                    PrimeRange = y
                End If
                ' This latch stops any later band from becoming PrimeRange once a qualifying
                ' non-empty band has been seen.
                If RangeEmpty(y) = False Then GoneIntoUncontrolledTerritory = True
                ' Any qualifying band already has a positive count, so LowestAttackableRange ends
                ' as the largest qualifying index, not the smallest.
                If RangeUnitNumbers(y) > 0 Or RangeEnemyLand(y) > 0 Then
                    LowestAttackableRange = y
                End If
            End If
            y += 1
        Loop Until y > 9
        If ai.game.data.turn = 1 Then AltSupply = AltSupply
        ' Scoring runs only when some qualifying band lies beyond PrimeRange. RangeSuitabilty
        ' starts at 1 and gains bonuses and multipliers.
        If PrimeRange > -1 And LowestAttackableRange > PrimeRange Then
            'obviously we need a higher score modifier for modifyfrontsline!
            If RangeEmpty2(PrimeRange) = False Then
                RangeSuitabilty += 0.5
            End If
            Dim DestEnemyRatio As Single
            ' When the next band has fewer RangeFriendlyUnits than RangeUnitNumbers, the bonus
            ' uses 1 minus their ratio. For example, 15 against 40 gives 0.625, which is above 0.5
            ' with 15 > 10, so it adds 0.5. With 12 against 40 the ratio is 0.7, above 0.5 with 12
            ' > 10, so it adds 0.5 as well.
            If RangeUnitNumbers(PrimeRange + 1) > 0 And RangeFriendlyUnits(PrimeRange + 1) > 0 Then   'avoid divide by zero errors
                If RangeFriendlyUnits(PrimeRange + 1) < RangeUnitNumbers(PrimeRange + 1) Then
                    DestEnemyRatio = (RangeFriendlyUnits(PrimeRange + 1) / RangeUnitNumbers(PrimeRange + 1))
                    DestEnemyRatio = 1 - DestEnemyRatio
                    If DestEnemyRatio > 0.5 And RangeFriendlyUnits(PrimeRange + 1) > 10 Then
                        RangeSuitabilty += 0.5
                    ElseIf DestEnemyRatio > 0.25 And RangeFriendlyUnits(PrimeRange + 1) > 20 Then
                        RangeSuitabilty += 0.4
                    ElseIf DestEnemyRatio > 0.1 And RangeFriendlyUnits(PrimeRange + 1) > 40 Then
                        RangeSuitabilty += 0.3
                    ElseIf DestEnemyRatio > 0.05 And RangeFriendlyUnits(PrimeRange + 1) > 80 Then
                        RangeSuitabilty += 0.2
                    End If

                End If
            End If
            If RangeUnitSupplyRanges(PrimeRange) >= RangeUnitSupplyRanges(PrimeRange + 1) Then
                RangeSuitabilty += 0.5
            End If
            ' Multiplier tiers compare this band's RangeUnitNumbers with the next band's
            ' RangeFriendlyUnits. For example, 30 against 10 fails 80 and 40 but meets CInt(25),
            ' giving a factor of 1.3. If the next band's value is 0, the first tier always matches
            ' and gives 1.5.
            If RangeUnitNumbers(PrimeRange) >= RangeFriendlyUnits(PrimeRange + 1) * 8 Then
                RangeSuitabilty *= 1.5
            ElseIf RangeUnitNumbers(PrimeRange) >= RangeFriendlyUnits(PrimeRange + 1) * 4 Then
                RangeSuitabilty *= 1.4
            ElseIf RangeUnitNumbers(PrimeRange) >= CInt(RangeFriendlyUnits(PrimeRange + 1) * 2.5) Then
                RangeSuitabilty *= 1.3
            ElseIf RangeUnitNumbers(PrimeRange) >= CInt(RangeFriendlyUnits(PrimeRange + 1) * 1.7) Then
                RangeSuitabilty *= 1.2
            ElseIf RangeUnitNumbers(PrimeRange) >= CInt(RangeFriendlyUnits(PrimeRange + 1) * 1.33) Then
                RangeSuitabilty *= 1.1
            ElseIf RangeUnitNumbers(PrimeRange) >= RangeFriendlyUnits(PrimeRange + 1) * 1 Then
                RangeSuitabilty *= 1
            Else
                RangeSuitabilty *= 0.8
            End If
            ' The smaller front.UnitCountRatio is, the larger the bonus. A ratio of 0.66 or more
            ' adds nothing here.
            If front.UnitCountRatio < 0.1 Then
                RangeSuitabilty += 1.5
            ElseIf front.UnitCountRatio < 0.2 Then
                RangeSuitabilty += 1
            ElseIf front.UnitCountRatio < 0.33 Then
                RangeSuitabilty += 0.5
            ElseIf front.UnitCountRatio < 0.5 Then
                RangeSuitabilty += 0.35
            ElseIf front.UnitCountRatio < 0.66 Then
                RangeSuitabilty += 0.2
            End If
            'test
            RangeSuitabilty += 0.4
            ' Worked score: 1 + 0.5 + 0.5 = 2.0, times 1.5 = 3.0, plus 0.35 for a ratio of 0.4,
            ' plus 0.4 gives 3.75. That matches when front.AverageStrength is 3.75 or less.
            If RangeSuitabilty >= front.AverageStrength Then RangeMatch = PrimeRange
            ' Only one retry is made, on the next band, and only if a qualifying band still lies
            ' beyond it. The retry repeats the first three adjustments but adds neither the
            ' UnitCountRatio bonus nor the flat 0.4.
            If RangeMatch = -1 Then
                PrimeRange += 1
                RangeSuitabilty = 1
                If LowestAttackableRange >= PrimeRange + 1 Then
                    If RangeEmpty2(PrimeRange) = False Then
                        RangeSuitabilty += 0.5
                    End If
                    If RangeUnitNumbers(PrimeRange + 1) > 0 And RangeFriendlyUnits(PrimeRange + 1) > 0 Then   'avoid divide by zero errors
                        If RangeFriendlyUnits(PrimeRange + 1) < RangeUnitNumbers(PrimeRange + 1) Then
                            DestEnemyRatio = (RangeFriendlyUnits(PrimeRange + 1) / RangeUnitNumbers(PrimeRange + 1))
                            DestEnemyRatio = 1 - DestEnemyRatio
                            If DestEnemyRatio > 0.5 And RangeFriendlyUnits(PrimeRange + 1) > 10 Then
                                RangeSuitabilty += 0.5
                            ElseIf DestEnemyRatio > 0.25 And RangeFriendlyUnits(PrimeRange + 1) > 20 Then
                                RangeSuitabilty += 0.4
                            ElseIf DestEnemyRatio > 0.1 And RangeFriendlyUnits(PrimeRange + 1) > 40 Then
                                RangeSuitabilty += 0.3
                            ElseIf DestEnemyRatio > 0.05 And RangeFriendlyUnits(PrimeRange + 1) > 80 Then
                                RangeSuitabilty += 0.2
                            End If

                        End If
                    End If

                    If RangeUnitSupplyRanges(PrimeRange) >= RangeUnitSupplyRanges(PrimeRange + 1) Then
                        RangeSuitabilty += 0.5
                    End If
                    If RangeUnitNumbers(PrimeRange) >= RangeFriendlyUnits(PrimeRange + 1) * 8 Then
                        RangeSuitabilty *= 1.5
                    ElseIf RangeUnitNumbers(PrimeRange) >= RangeFriendlyUnits(PrimeRange + 1) * 4 Then
                        RangeSuitabilty *= 1.4
                    ElseIf RangeUnitNumbers(PrimeRange) >= CInt(RangeFriendlyUnits(PrimeRange + 1) * 2.5) Then
                        RangeSuitabilty *= 1.3
                    ElseIf RangeUnitNumbers(PrimeRange) >= CInt(RangeFriendlyUnits(PrimeRange + 1) * 1.7) Then
                        RangeSuitabilty *= 1.2
                    ElseIf RangeUnitNumbers(PrimeRange) >= CInt(RangeFriendlyUnits(PrimeRange + 1) * 1.33) Then
                        RangeSuitabilty *= 1.1
                    ElseIf RangeUnitNumbers(PrimeRange) >= RangeFriendlyUnits(PrimeRange + 1) * 1 Then
                        RangeSuitabilty *= 1
                    Else
                        RangeSuitabilty *= 0.8
                    End If
                    If RangeSuitabilty >= front.AverageStrength Then RangeMatch = PrimeRange

                End If

            End If
        End If
        'If an appropriate range has been found we can now search for our actual fallback line
        If front.FrontID = 2 Then AltSupply = AltSupply
        If RangeMatch > -1 Then
            Dim safetyfactor As Single
            ' safetyfactor stays 0 when no tier matches. The product test below is then below 1,
            ' so such hexes get 999.
            If RangeFriendlyUnits(RangeMatch) > RangeFriendlyUnits(RangeMatch + 1) * 20 Then
                safetyfactor = 0.08
            ElseIf RangeFriendlyUnits(RangeMatch) > RangeFriendlyUnits(RangeMatch + 1) * 9 Then
                safetyfactor = 0.15
            ElseIf RangeFriendlyUnits(RangeMatch) > RangeFriendlyUnits(RangeMatch + 1) * 6 Then
                safetyfactor = 0.25
            ElseIf RangeFriendlyUnits(RangeMatch) > RangeFriendlyUnits(RangeMatch + 1) * 4 Then
                safetyfactor = 0.4
            ElseIf RangeFriendlyUnits(RangeMatch) > RangeFriendlyUnits(RangeMatch + 1) * 2 Then
                safetyfactor = 0.7
            End If

            For x = 0 To Width
                For i = 0 To Height
                    ' Only front hexes with enemyDistance below 8 are marked.
                    If FrontArea.Value(x, i) = front.FrontID And enemyDistance.Value(x, i) < 8 Then
                        If TempMatrix.Value(x, i) > RangeMatch * 1000 And TempMatrix.Value(x, i) < (RangeMatch + 1) * 1000 Then
                            AltSupply = 0
                            ' y and AltSupply are reused here, as the neighbour index and as the
                            ' "touches next band" flag.
                            For y = 0 To 5
                                Dim h As Coordinate = ai.TempHexNeighbour(x, i, y)
                                If h.onmap And h.y <= Height And h.x <= Width Then

                                    If TempMatrix.Value(h.x, h.y) > (RangeMatch + 1) * 1000 And TempMatrix.Value(h.x, h.y) < (RangeMatch + 2) * 1000 Then
                                        AltSupply = 1
                                        Exit For
                                    End If
                                End If
                            Next
                            If AltSupply = 1 Then
                                'aggressive enemy
                                If retreatBackup.Value(x, i) <= 100 Then
                                    retreatBackup.Value(x, i) = 25
                                End If
                            End If
                        ElseIf TempMatrix.Value(x, i) > (RangeMatch + 1) * 1000 Then


                            ' Hexes past the matched band are written only while they hold 0 or
                            ' 100. Other values set earlier are kept.
                            If retreatBackup.Value(x, i) = 0 Or retreatBackup.Value(x, i) = 100 Then
                                If front.Stance = 1 Then
                                    retreatBackup.Value(x, i) = 999
                                ElseIf front.AverageStrength * front.UnitCountRatio * safetyfactor < 1 Then
                                    retreatBackup.Value(x, i) = 999
                                ElseIf front.AverageStrength < 2.2 Or front.UnitCountRatio < 0.66 Then
                                    retreatBackup.Value(x, i) = 500
                                ElseIf front.AverageStrength < 3 Or front.UnitCountRatio < 0.75 Then
                                    retreatBackup.Value(x, i) = 250
                                ElseIf front.AverageStrength >= 3 Then
                                    retreatBackup.Value(x, i) = 100
                                Else
                                    retreatBackup.Value(x, i) = 200
                                End If
                            End If

                        End If
                    End If
                Next
            Next
            Dim force1 As Integer = 0
            Dim force2 As Integer = 0

            Dim AccumlatedRange As Integer = 1
            ' Zone 1 is every hex below the upper edge of the matched band. Zone 2 is everything
            ' else below 9999, including front hexes left at 9000. Other-front hexes stay 0.
            For x = 0 To Width
                For i = 0 To Height
                    If TempMatrix.Value(x, i) < 1000 * (RangeMatch + 1) Then
                        riverLineSegment.Value(x, i) = 1
                    ElseIf TempMatrix.Value(x, i) < 9999 Then
                        riverLineSegment.Value(x, i) = 2
                    End If
                Next
            Next

            ' Counts only units within the 75% supply range. Their positions are converted with
            ' GetMatrixX for X and by subtracting Top for Y.
            For y = 0 To front.units.counter


                If FriendlySupply.Value(GetMatrixX(ai.game.Data.UnitObj(front.units.unr(y)).X), ai.game.Data.UnitObj(front.units.unr(y)).Y - Top) <= ai.VAR_SUPPLY_75PERCENT_RANGE Then
                    If riverLineSegment.Value(GetMatrixX(ai.game.Data.UnitObj(front.units.unr(y)).X), ai.game.Data.UnitObj(front.units.unr(y)).Y - Top) = 1 Then
                        force1 += ai.game.Data.UnitObj(front.units.unr(y)).TempUnitPower
                    ElseIf riverLineSegment.Value(GetMatrixX(ai.game.Data.UnitObj(front.units.unr(y)).X), ai.game.Data.UnitObj(front.units.unr(y)).Y - Top) = 2 Then
                        ' A zone 2 unit counts as exposed (force2) only at enemyDistance 1 to 5.
                        ' Any other unit's power goes to AccumlatedRange.
                        If enemyDistance.Value(GetMatrixX(ai.game.Data.UnitObj(front.units.unr(y)).X), ai.game.Data.UnitObj(front.units.unr(y)).Y - Top) < 6 And enemyDistance.Value(GetMatrixX(ai.game.Data.UnitObj(front.units.unr(y)).X), ai.game.Data.UnitObj(front.units.unr(y)).Y - Top) > 0 Then
                            force2 += ai.game.Data.UnitObj(front.units.unr(y)).TempUnitPower
                        Else
                            AccumlatedRange += ai.game.Data.UnitObj(front.units.unr(y)).TempUnitPower
                        End If
                    Else
                        AccumlatedRange += ai.game.Data.UnitObj(front.units.unr(y)).TempUnitPower
                    End If
                End If

            Next
            ' Artillery units are tallied under the same rules as the front's other units.
            For y = 0 To front.artunits.counter
                If FriendlySupply.Value(GetMatrixX(ai.game.Data.UnitObj(front.artUnits.unr(y)).X), ai.game.Data.UnitObj(front.artUnits.unr(y)).Y - Top) <= ai.VAR_SUPPLY_75PERCENT_RANGE Then
                    If riverLineSegment.Value(GetMatrixX(ai.game.Data.UnitObj(front.artUnits.unr(y)).X), ai.game.Data.UnitObj(front.artUnits.unr(y)).Y - Top) = 1 Then
                        force1 += ai.game.Data.UnitObj(front.artUnits.unr(y)).TempUnitPower
                    ElseIf riverLineSegment.Value(GetMatrixX(ai.game.Data.UnitObj(front.artUnits.unr(y)).X), ai.game.Data.UnitObj(front.artUnits.unr(y)).Y - Top) = 2 Then
                        If enemyDistance.Value(GetMatrixX(ai.game.Data.UnitObj(front.artUnits.unr(y)).X), ai.game.Data.UnitObj(front.artUnits.unr(y)).Y - Top) < 6 And enemyDistance.Value(GetMatrixX(ai.game.Data.UnitObj(front.artUnits.unr(y)).X), ai.game.Data.UnitObj(front.artUnits.unr(y)).Y - Top) > 0 Then
                            force2 += ai.game.Data.UnitObj(front.artUnits.unr(y)).TempUnitPower
                        Else
                            AccumlatedRange += ai.game.Data.UnitObj(front.artUnits.unr(y)).TempUnitPower
                        End If
                    Else
                        AccumlatedRange += ai.game.Data.UnitObj(front.artUnits.unr(y)).TempUnitPower

                    End If
                End If

            Next
            ' Percentage of the counted power that is not exposed. AccumlatedRange starts at 1, so
            ' the divisor is at least 1 for non-negative powers. For example, force1 30, force2 20
            ' and AccumlatedRange 50 give 100 * 80 / 100 = 80.
            riverLineSegmentForce = 100 * (force1 + AccumlatedRange) / (force2 + force1 + AccumlatedRange)
        End If

    End Sub


End Class
