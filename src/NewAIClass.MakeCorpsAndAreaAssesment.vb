' Builds the AI's per-turn picture of its own corps and of the map areas, filling class-level
' arrays sized by GroupCounter and AreaCount. It first goes through each AI group: it totals the
' strength of the group's units, sets bottleneck and engineer flags, picks an old defend area and
' stores AP costs from the group's average position to every area centre. Next it sums enemy
' strength per area, flags areas whose enemy supply is low, and moves part of each hostile area's
' strength onto its hostile neighbours. Last it builds border lists, an area step matrix, the
' average VP, entrenchment per area and group HQs. It reads AreaMatrixNarrow, AreaMatrixWide,
' AreaCenter, AreaNarrowBorder and AreaSeaConnect without setting them, so these must already be
' filled.
Option Strict Off
Option Explicit On

Partial Public Class NewAIClass
    Private Const STRATEGY_MOVEDIVIDER As Integer = 20 'devided by this is the group size: for larger groups=less divide of the AE's
    Private Const STRATEGY_MINIMUMEPATURN As Integer = 50 'the minimum Ep a unit has to have before usaged for an aoperation
    ''' <summary>
    ''' Every result array is ReDimmed here, so each call replaces the results of the last one. tlog
    ''' only turns logging on or off, except the area strength header, which is always logged.
    ''' </summary>
    Public Sub MakeCorpsAndAreaAssesment(tlog As Boolean)
        Dim tempHex As Integer
        Dim UnitNr As Integer
        Dim x As Integer
        Dim y As Integer
        Dim h As Integer
        Dim i As Integer
        Dim areaNr As Integer
        Dim Areanr2 As Integer
        Dim a As Integer
        Dim temp As String
        Dim temp3 As SimpleList
        Dim tc As Integer
        Dim arearegime() As Integer
        Dim tempUnitStrength As Integer
        Dim tempBase As Integer
        Dim tempGroupDefendArea As Integer
        Dim od As Integer
        Dim tc2 As Integer
        Dim erTerug As String
        Dim ic As Integer
        Dim bepZoC As Integer
        Dim y1 As Integer
        Dim x1 As Integer
        Dim r As Integer
        Dim s3 As Integer
        Dim tempGroup As Integer
        Dim bepGroup As Integer
        Dim tempMoveType As Integer
        Dim tog As Integer
        Dim VPCount As Integer
        Dim VPSum As Integer

        Dim tempBottleneck As Integer
        Dim tempBottleneckNr As Integer

        Dim tc3() As Integer
        Dim tc32() As Integer
        Dim tc4() As Integer
        Dim tc5() As Integer
        Dim ta5 As Integer
        Dim avgloc As Coordinate
        Dim lcs As Integer
        ReDim tc3(AreaCount)
        ReDim tc32(AreaCount)
        ReDim tc4(AreaCount)
        ReDim HisAreaDistance(GroupCounter, AreaCount)
        ReDim HisAreaDistanceFriendly(GroupCounter, AreaCount)
        ReDim CorpsStartLoc(GroupCounter)
        ReDim CorpsEngineer(GroupCounter)
        ReDim CorpsLandStrength(GroupCounter)
        ReDim CorpsAirStrength(GroupCounter)
        ReDim CorpsBottleneck(GroupCounter)
        ReDim CorpsOldDefend(GroupCounter)

        If tlog Then
            AddLog("")
            AddLog("CORPS STRENGTH ASSESMENT")
        End If
        For tempGroup = 0 To GroupCounter
            CorpsOldDefend(tempGroup) = -1
            'howmany
            lcs = 0
            tc = 0
            tc2 = 0
            tempBottleneck = 0
            ' This is a strength-weighted average bottleneck. Starting the divisor at 1 avoids
            ' division by zero when the group has no units.
            tempBottleneckNr = 1 'avoid div 0
            temp3 = New SimpleList
            For UnitNr = 0 To game.Data.UnitCounter
                ' Counts only units with PreDef -1 that are not HQs, belong to the current turn's
                ' regime and are assigned to this group.
                If game.Data.UnitObj(UnitNr).PreDef = -1 AndAlso (game.Data.UnitObj(UnitNr).IsHQ = False And GetRegime(game.Data.UnitObj(UnitNr).Regime) = GetGameDataTurn() And game.Data.UnitObj(UnitNr).AIGroup = tempGroup) Then
                    tempUnitStrength = GetUnitPower(UnitNr, True, -1, -1, -1, 0, False, 5, False, False, False)

                    ' The armour role percent adds half its value and role 8 adds its full value,
                    ' one after the other. For example, power 100 with 50% armour becomes 125, and
                    ' with 20% role 8 it then becomes 150.
                    tempUnitStrength = tempUnitStrength + (tempUnitStrength * (GetAIRolePercent(UnitNr, ROLEARMOUR) / 200))
                    tempUnitStrength = tempUnitStrength + (tempUnitStrength * (GetAIRolePercent(UnitNr, 8) / 100))

                    ' The divisor takes the same boosted strength as the numerator.
                    tempBottleneckNr += tempUnitStrength

                    lcs += tempUnitStrength
                    tc += GetUnitPower(UnitNr, True, -1, -1, -1, 2, False, 5, False, False, False)
                    tc2 += game.HandyFunctionsObj.GetUnitEPGrowth(UnitNr)

                    If game.Data.UnitObj(UnitNr).TempCategory = 1 Then
                        CorpsLandStrength(tempGroup) += tempUnitStrength
                    End If

                    ' Only positive bottlenecks add to the numerator, but every unit adds its
                    ' strength to the divisor, so units without a bottleneck lower the weighted
                    ' average.
                    If game.Data.UnitObj(UnitNr).AIBottleneck > 0 Then
                        tempBottleneck += (game.Data.UnitObj(UnitNr).AIBottleneck * tempUnitStrength)
                    End If
                    ' Counts how many units name each AIDefend area. The area is the list id and
                    ' the count is its weight.
                    tempGroupDefendArea = game.Data.UnitObj(UnitNr).AIDefend
                    If tempGroupDefendArea > -1 Then
                        tempBase = temp3.FindNr(tempGroupDefendArea, -1, -1, -1, -1, -1)
                        If tempBase = -1 Then
                            temp3.Add(tempGroupDefendArea, 1, 0, 0, 0, 0, 0, True, False)
                        Else
                            temp3.Weight(tempBase) += 1
                        End If
                    End If
                End If
            Next UnitNr
            ' When RuleVar 813 is 0 or 1, strength is divided by the regime's AIConservative, so a
            ' value of 2 halves it.
            If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 1 Then lcs = lcs * (1 / game.Data.RegimeObj(game.Data.Turn).AIConservative)
            CorpsStrength(tempGroup) = lcs

            ' Sorts the weighted average bottleneck into bands. A lone unit of strength 100 with
            ' bottleneck 50 gives 5000/101 ≈ 49.5, and CInt rounds that to 50, so it falls in the
            ' below-80 band and gets 25.
            If CInt(tempBottleneck / tempBottleneckNr) < ROLEARMOUR Then
                CorpsBottleneck(tempGroup) = 0
            ElseIf CInt(tempBottleneck / tempBottleneckNr) < 20 Then
                CorpsBottleneck(tempGroup) = 75
            ElseIf CInt(tempBottleneck / tempBottleneckNr) < 30 Then
                CorpsBottleneck(tempGroup) = 60
            ElseIf CInt(tempBottleneck / tempBottleneckNr) < 50 Then
                CorpsBottleneck(tempGroup) = 40
            ElseIf CInt(tempBottleneck / tempBottleneckNr) < 80 Then
                CorpsBottleneck(tempGroup) = 25
            Else
                CorpsBottleneck(tempGroup) = 15
            End If

            temp3.Sort()
            CorpsOldDefend(tempGroup) = -1
            ' Takes the entry at the end of the sorted list. If no unit had a defend area, the
            ' value stays -1.
            If temp3.Counter > -1 Then CorpsOldDefend(tempGroup) = temp3.Id(temp3.Counter)

            CorpsAirStrength(tempGroup) = tc

            ' EP growth summed over the group's units must reach 50. CorpsEngineer is only ever
            ' set to True here and otherwise keeps the False left by the ReDim.
            If tc2 >= 50 Then
                CorpsEngineer(tempGroup) = True
            End If
            CorpsStartLoc(tempGroup) = GetStartArea(tempGroup)
            avgloc = GetAverageCorpsUnitCoord(tempGroup, -1, False)
            If tlog = True Then
                AddLog("")
                AddLog(GroupName(tempGroup) & " ==> STARTLOC = " & GetAreaName(GetStartArea(tempGroup), True) & " ... CORPSSTRENGTH=" & Str(lcs) & ", CORPSAIRSTRENGTH=" & Str(tc) & "  Engineer=" & Str(CorpsEngineer(tempGroup)) & "   (avgloc=" & Str(avgloc.x) & "," & Str(avgloc.y) & ")")
            End If

            If tlog = True Then
                AddLog("")
                AddLog(GroupName(tempGroup) & " ==> OLDDEFENDAREA = " & GetAreaName(CorpsOldDefend(tempGroup), True) & " ... BOTTLENECK=" & Str(CorpsBottleneck(tempGroup)))
            End If

            ' avgloc is worked out again with the third argument True. The earlier value is only
            ' used in the log line above.
            avgloc = GetAverageCorpsUnitCoord(tempGroup, -1, True)
            tempMoveType = GetAverageMoveTypeCorpsUnit(tempGroup)
            ' The prediction writes its AP costs into game.EditObj.TempValue(0), which is read
            ' straight after. The friendly call below overwrites it, so each read must follow its
            ' own call.
            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, tempMoveType, 0, 600, avgloc.x, avgloc.y, 0, True, False, False, True, False, False, False, False, False, False, False, 0, False, True, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
            If tlog = True Then
                AddLog("")
                AddLog("HISAREADISTANCE:")
            End If
            For h = 1 To AreaCount
                HisAreaDistance(tempGroup, h) = game.EditObj.TempValue(0).Value(AreaCenter(h).x, AreaCenter(h).y)

                ' Costs of 9999 or more count as unreachable and are stored but not logged.
                If HisAreaDistance(tempGroup, h) < 9999 Then
                    If tlog = True Then
                        AddLog(GetAreaName(h, True) & " => AP cost = " & Str(HisAreaDistance(tempGroup, h)))
                    End If
                End If
            Next h

            ' Same prediction except the ninth argument is True, and its costs are stored as the
            ' friendly distances.
            game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, tempMoveType, 0, 600, avgloc.x, avgloc.y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, True, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
            If tlog = True Then
                AddLog("")
                AddLog("HISAREADISTANCE FRIENDLY:")
            End If
            For h = 1 To AreaCount
                HisAreaDistanceFriendly(tempGroup, h) = game.EditObj.TempValue(0).Value(AreaCenter(h).x, AreaCenter(h).y)

                If HisAreaDistanceFriendly(tempGroup, h) < 9999 Then
                    If tlog = True Then
                        AddLog(GetAreaName(h, True) & " => AP cost (friendly) = " & Str(HisAreaDistanceFriendly(tempGroup, h)))
                    End If
                End If
            Next h
        Next tempGroup

        ReDim AreaStrength(AreaCount)
        ReDim tc5(AreaCount)
        ReDim arearegime(AreaCount)

        ' Adds up the power of every unit not belonging to the current regime on hexes that have a
        ' narrow area. tc5 also sums power times supply percent, so it can later be divided back
        ' into an average.
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                tempHex = AreaMatrixNarrow(x, y)
                If tempHex > 0 Then
                    For h = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
                        UnitNr = game.Data.MapObj(0).HexObj(x, y).UnitList(h)
                        'getpower of the units here
                        If GetRegime(game.Data.UnitObj(UnitNr).Regime) <> GetGameDataTurn Then
                            tog = GetUnitPower(UnitNr, False, -1, -1, -1, -1, False, 5, True, False, False)
                            AreaStrength(tempHex) += tog
                            ' Units with supply -1 still count in AreaStrength but add nothing to
                            ' tc5, which pulls the average supply down.
                            If game.Data.UnitObj(UnitNr).LastSupplyPercent > -1 Then
                                tc5(tempHex) += tog * game.Data.UnitObj(UnitNr).LastSupplyPercent
                            End If
                        End If
                    Next
                End If
            Next y
        Next x

        ReDim StartEnemySupplyGone(AreaCount)
        For areaNr = 1 To AreaCount
            StartEnemySupplyGone(areaNr) = 0
            ' The ratio is the strength-weighted average supply percent, and it is only used from
            ' round 2 on. Strength 300 at 20% gives 20, which sets 1, while a ratio below 10 sets
            ' 2.
            If AreaStrength(areaNr) > 0 And game.Data.Round > 1 Then
                tog = tc5(areaNr) / AreaStrength(areaNr)
                If tog < 10 Then
                    StartEnemySupplyGone(areaNr) = 2
                ElseIf tog < 50 Then
                    StartEnemySupplyGone(areaNr) = 1
                End If
            End If

            ' For an area whose centre is not held by this regime, a third of its strength is
            ' split equally among its non-own neighbours with a border value from 1 to 98, and the
            ' same amount is taken from the area itself.
            If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(areaNr).x, AreaCenter(areaNr).y).Regime) <> GetGameDataTurn Then
                'calculate % cut of neighbours if other units moved in
                tog = 0
                For tempHex = 1 To AreaCount
                    If AreaNarrowBorder(tempHex, areaNr) > 0 And AreaNarrowBorder(tempHex, areaNr) < 99 And tempHex <> areaNr Then
                        If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(tempHex).x, AreaCenter(tempHex).y).Regime) <> GetGameDataTurn Then tog += 1
                    End If
                Next tempHex
                If tog > 0 Then
                    For tempHex = 1 To AreaCount
                        If AreaNarrowBorder(tempHex, areaNr) > 0 And AreaNarrowBorder(tempHex, areaNr) < 99 And tempHex <> areaNr Then
                            If GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(tempHex).x, AreaCenter(tempHex).y).Regime) <> GetGameDataTurn Then
                                ' Strength 900 with 3 such neighbours moves 100 to each, and the
                                ' area loses 300. The shifts go into tc3 so that later areas in
                                ' this loop still use the unshifted strengths.
                                tc3(tempHex) += CInt(AreaStrength(areaNr) / 3 / tog)
                                tc3(areaNr) -= CInt(AreaStrength(areaNr) / 3 / tog)
                            End If
                        End If
                    Next tempHex
                End If
            End If
        Next areaNr

        ' Applies all the shifts at once, after every area has been read.
        For areaNr = 1 To AreaCount
            AreaStrength(areaNr) = AreaStrength(areaNr) + tc3(areaNr)
        Next areaNr

        AddLog("AREA STRENGTH ASSESMENT")

        ReDim AreaSupplyBorder(AreaCount, AreaCount)
        ReDim AreasupplyborderSea(AreaCount, AreaCount)
        ReDim AreaSupplyBorderEither(AreaCount, AreaCount)


        ReDim AreaSupplyBorderCount(AreaCount)
        If tlog Then AddLog("SUPPLYBORDER:")
        ' Each area x gets a packed list of neighbour areas, and AreaSupplyBorderCount(x) holds
        ' its last index, with -1 meaning none. Any positive AreaNarrowBorder counts here, even
        ' values the spread above skips.
        For x = 1 To AreaCount
            AreaSupplyBorderCount(x) = -1
            For y = 1 To AreaCount
                h = 0
                If AreaNarrowBorder(x, y) > 0 Then
                    h = 1
                    AreaSupplyBorderCount(x) += 1

                    AreaSupplyBorder(x, AreaSupplyBorderCount(x)) = y
                    AreaSupplyBorderEither(x, AreaSupplyBorderCount(x)) = y

                    If tlog = True Then
                        AddLog("SUPPLY BORDER: " & GetAreaName(x, True) & "," & GetAreaName(y, True))
                    End If
                End If

                ' A neighbour that is both a land border and a sea connection reuses the slot just
                ' filled, so it appears in Either only once. The land and sea arrays share one
                ' index, so each one is zero at slots that belong to the other kind.
                If AreaSeaConnect(x, y) = True Then
                    If h = 0 Then
                        AreaSupplyBorderCount(x) += 1
                    End If
                    AreasupplyborderSea(x, AreaSupplyBorderCount(x)) = y
                    AreaSupplyBorderEither(x, AreaSupplyBorderCount(x)) = y
                    If tlog = True Then
                        AddLog("SUPPLY BORDER SEA/ EITHER: " & GetAreaName(x, True) & "," & GetAreaName(y, True))
                    End If
                End If


            Next y
        Next x


        If tlog = True Then
            AddLog("AREASTRENGTH:")
        End If
        For x = 1 To AreaStrength.GetUpperBound(0)
            temp = game.HandyFunctionsObj.GetHexName(AreaCenter(x).x, AreaCenter(x).y, 0, False)
            If AreaStrength(x) > 0 And tlog = True Then
                AddLog(Str(x) & ") " & temp & " ==> " & Str(AreaStrength(x)) & ", EnemySupplyGone = " & Str(StartEnemySupplyGone(x)))
            End If
        Next

        ReDim AreaSteps(AreaCount, AreaCount)
        For x = 1 To AreaCount
            For y = 1 To AreaCount
                If x <> y Then
                    ' Steps come from GetAreaBorderSteps with STRATEGY_MOVEDIVIDER. An area's
                    ' distance to itself is set to the 9999 sentinel.
                    AreaSteps(x, y) = GetAreaBorderSteps(x, y, STRATEGY_MOVEDIVIDER)
                Else
                    AreaSteps(x, y) = 9999
                End If
            Next y
        Next x

        VPCount = 0
        VPSum = 0
        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight
                'use both VP on map :) and AIHexVP
                If game.Data.MapObj(0).HexObj(x, y).VP > 0 Or game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(x, y) > 0 Then
                    VPSum += game.Data.MapObj(0).HexObj(x, y).VP + game.Data.RegimeObj(GetGameDataTurn).AIVP(0).Value(x, y)
                    VPCount += 1
                End If
                ' Narrow area gaps are filled from the wide matrix only after the enemy strength
                ' scan, so hexes filled here added nothing to AreaStrength. Moving this step
                ' earlier would change those totals.
                If AreaMatrixNarrow(x, y) = 0 Then AreaMatrixNarrow(x, y) = AreaMatrixWide(x, y)
            Next y
        Next x

        ReDim AverageAreaEntrench(AreaCount)
        For x = 1 To AreaCount
            AverageAreaEntrench(x) = GetAverageAreaEntrench(x, -1)
        Next
        ' If no hex has any VP, AverageVP is 0, which avoids dividing by zero. Otherwise it is the
        ' rounded mean.
        If VPCount = 0 Then
            AverageVP = 0
        Else
            AverageVP = CInt(VPSum / VPCount)
        End If

        ReDim TempGroupHQ(GroupCounter)
        ' Each group's HQ is looked up once here and kept in TempGroupHQ.
        For x = 0 To GroupCounter
            TempGroupHQ(x) = GetGroupHQ(x)
        Next

    End Sub

End Class
