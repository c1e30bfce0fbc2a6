' Spreads supply points from each location owned by the regime whose turn it is across the hex
' map. Each hex gets a total in LISpoints(6) and per-side flows in LISpoints(0) to (5). For every
' row of the rule-selected string list, each source runs one movement prediction. Each hex reached
' adds points to the edge it shares with its path predecessor and to its own total, tapering with
' movement cost. A final sweep fills unused road edges between adjacent supplied hexes. A
' calibration run first saves the previous totals and scales each source down to them, while a
' full run clears all history arrays first and copies its result into LIStotalHistory at the end.
Option Strict Off
Option Explicit On
Imports System.Math
Partial Public Class ProcessingClass

    ''' <summary>
    ''' the value isCalibrationCall means that this is really the test to see whether to output a yes or no 
    ''' if false, it is not a calibration call but the final LIS score 
    ''' </summary>
    Public Sub LIS_SetNetwork_BACKUP(ByVal isCalibrationCall As Boolean)

        Dim NewMove As CoordList
        Dim x, y As Integer
        Dim xx, yy As Integer
        Dim LISlist As Integer = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(405)))
        Dim IsheltListID As Integer = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(404)))
        Dim AddOn As Integer
        Dim LocIsLISsource As Boolean
        Dim sListNr As Integer
        Dim LISweight As Integer
        Dim i As Integer
        Dim RangeWeight As Integer
        Dim TotalStartWeight As Integer
        Dim SourceSrcList As Integer
        Dim Loc As Integer
        Dim mapX, mapY As Integer

        Dim tY1, tW As Integer
        Dim iX, iY As Integer
        Dim NextCoord As Coordinate
        Dim WeightOnNextHex As Integer
        Dim RoadIndex1, RoadIndex2 As Integer
        Dim LowestPoints As Integer
        Dim RangeReduction As Integer
        Dim d As Integer


        ' Slots 0 to 8 are handled per hex, though only 0 to 6 are written further down.
        ' Calibration keeps the last result in tempOldLISpoints because the per-source cap below
        ' reads its slot 6 after LISpoints has been cleared.
        If isCalibrationCall Then
            For mapX = 0 To game.Data.MapObj(0).MapWidth
                For mapY = 0 To game.Data.MapObj(0).MapHeight
                    For d = 0 To 6 + 2
                        game.Data.MapObj(0).HexObj(mapX, mapY).tempOldLISpoints(d) = game.Data.MapObj(0).HexObj(mapX, mapY).LISpoints(d)
                        game.Data.MapObj(0).HexObj(mapX, mapY).LISpoints(d) = 0
                    Next d
                Next mapY
            Next mapX
        Else
            ' A full run starts from nothing: it also clears the saved copy and the history,
            ' organic and percentage arrays. Sources are not scaled in this mode, since
            ' RangeReduction only changes under calibration.
            For mapX = 0 To game.Data.MapObj(0).MapWidth
                For mapY = 0 To game.Data.MapObj(0).MapHeight
                    For d = 0 To 6 + 2
                        game.Data.MapObj(0).HexObj(mapX, mapY).tempOldLISpoints(d) = 0
                        game.Data.MapObj(0).HexObj(mapX, mapY).LIShistory(d) = 0
                        game.Data.MapObj(0).HexObj(mapX, mapY).LISpoints(d) = 0
                        game.Data.MapObj(0).HexObj(mapX, mapY).LIStotalHistory(d) = 0
                        game.Data.MapObj(0).HexObj(mapX, mapY).LISorganic(d) = 0
                        game.Data.MapObj(0).HexObj(mapX, mapY).LISorganicPercentage(d) = 0
                    Next d
                Next mapY
            Next mapX
        End If


        'Main cycle for each Loc
        For Loc = 0 To game.Data.LocCounter

            'Mark Loc as source
            x = game.Data.LocObj(Loc).X
            y = game.Data.LocObj(Loc).Y
            LocIsLISsource = False

            ' A location is a source only when its hex belongs to the regime whose turn it is and
            ' its tempLIS list exists with at least one entry.
            If game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn Then
                If IsNothing(game.Data.LocObj(Loc).tempLIS) = False Then
                    If game.Data.LocObj(Loc).tempLIS.Counter > -1 Then
                        LocIsLISsource = True
                    End If
                End If
            End If

            If LocIsLISsource Then

                'Loop thru specified LIS lists
                RangeReduction = 100
                If isCalibrationCall Then
                    TotalStartWeight = 0
                    ' Sums the unscaled weights of only those rows the source both holds (tempLIS
                    ' weight above zero) and has free action points for (tempLISfreeAP weight
                    ' above zero). This is the same filter the emitting loop applies, so the cap
                    ' compares like with like. If the sum is zero, no division happens and
                    ' RangeReduction stays 100.
                    For SourceSrcList = 0 To game.Data.StringListObj(LISlist).Length

                        ' Column 0 of each row is the number looked up in tempLIS and
                        ' tempLISfreeAP; column 4 and column 2 are passed to the prediction as tY1
                        ' and RangeWeight.
                        sListNr = Val(game.Data.StringListObj(LISlist).Data(SourceSrcList, 0))
                        tY1 = Val(game.Data.StringListObj(LISlist).Data(SourceSrcList, 4))
                        RangeWeight = Val(game.Data.StringListObj(LISlist).Data(SourceSrcList, 2))

                        'Check for weight of regime 
                        AddOn = game.Data.LocObj(Loc).tempLIS.FindNr(sListNr, -1, -1, -1, -1, -1)
                        LISweight = 0
                        If AddOn > -1 Then
                            LISweight = game.Data.LocObj(Loc).tempLIS.Weight(AddOn)
                        End If

                        If LISweight > 0 Then
                            AddOn = game.Data.LocObj(Loc).tempLISfreeAP.FindNr(sListNr, -1, -1, -1, -1, -1)
                            tW = 0
                            If AddOn > -1 Then tW = game.Data.LocObj(Loc).tempLISfreeAP.Weight(AddOn)

                            If tW > 0 Then TotalStartWeight += LISweight
                        End If
                    Next SourceSrcList

                    'Test how much weight would be transmitted outwards
                    If TotalStartWeight > 0 Then

                        'Get Max LIS supply per turn
                        AddOn = game.Data.MapObj(0).HexObj(game.Data.LocObj(Loc).X, game.Data.LocObj(Loc).Y).tempOldLISpoints(6)

                        ' The cap is last run's total on this hex (saved from LISpoints(6) above)
                        ' against the summed start weight, as a percentage. Example: cap 300 and
                        ' weights 400 give 75. A cap of 600 gives 150, which is held at 100 so
                        ' weights stay at their listed values.
                        RangeReduction = Floor(AddOn * 100 / TotalStartWeight)
                        If RangeReduction > 100 Then RangeReduction = 100
                    End If
                End If

                For SourceSrcList = 0 To game.Data.StringListObj(LISlist).Length
                    sListNr = Val(game.Data.StringListObj(LISlist).Data(SourceSrcList, 0))
                    tY1 = Val(game.Data.StringListObj(LISlist).Data(SourceSrcList, 4))
                    RangeWeight = Val(game.Data.StringListObj(LISlist).Data(SourceSrcList, 2))

                    'Check for weight of regime 
                    AddOn = game.Data.LocObj(Loc).tempLIS.FindNr(sListNr, -1, -1, -1, -1, -1)
                    LISweight = 0
                    If AddOn > -1 Then
                        ' Scales the held weight by the calibration percentage and rounds down,
                        ' e.g. weight 250 at 75 gives 187. If the saved total was 0,
                        ' RangeReduction is 0 and this source emits nothing.
                        LISweight = Floor(game.Data.LocObj(Loc).tempLIS.Weight(AddOn) * RangeReduction / 100)
                    End If

                    If LISweight > 0 Then
                        AddOn = game.Data.LocObj(Loc).tempLISfreeAP.FindNr(sListNr, -1, -1, -1, -1, -1)
                        tW = 0
                        If AddOn > -1 Then tW = game.Data.LocObj(Loc).tempLISfreeAP.Weight(AddOn)

                        If tW > 0 Then
                            ' The source hex's own total gets the full scaled weight, regardless
                            ' of distance.
                            game.Data.MapObj(0).HexObj(x, y).LISpoints(6) += LISweight

                            ' The free-AP weight is passed in doubled, and the taper below falls
                            ' to zero at a cost of exactly twice tW.
                            NewMove = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, tY1, RangeWeight, tW * 2, x, y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, True, True, False, False, 0, 1.0F, 0, 0, False, 0, -1)

                            'Lower LIS radiating from LIS source into square
                            For i = 0 To NewMove.counter
                                If NewMove.coord(i).onmap Then
                                    xx = NewMove.coord(i).x
                                    yy = NewMove.coord(i).y

                                    'AddOn is actual LIS score in the selected hex square, using movement return scale
                                    If game.EditObj.TempCameFrom(0).Value(xx, yy).onmap And game.EditObj.TempValue(0).Value(xx, yy) < 9999 Then

                                        ' Only hexes with a recorded predecessor and a cost below
                                        ' 9999 are credited. (iX, iY) is the hex the path entered
                                        ' from.
                                        iX = game.EditObj.TempCameFrom(0).Value(xx, yy).x
                                        iY = game.EditObj.TempCameFrom(0).Value(xx, yy).y

                                        ' The facing is shifted down by one to index sides 0 to 5
                                        ' as the arrays do. RoadIndex2 is the opposite side, three
                                        ' steps round with wrap, e.g. side 4 pairs with side 1.
                                        RoadIndex1 = game.HandyFunctionsObj.HexFacing(iX, iY, 0, xx, yy, 0) - 1
                                        RoadIndex2 = RoadIndex1 + 3
                                        If RoadIndex2 > 5 Then RoadIndex2 -= 6

                                        WeightOnNextHex = game.EditObj.TempValue(0).Value(xx, yy)

                                        ' Up to a cost of tW the full weight arrives. Beyond that,
                                        ' the amount falls linearly as weight times (2*tW -
                                        ' cost)/tW. Example: weight 100 and tW 10 give 50 at cost
                                        ' 15 and 0 at cost 20. The fractional result is rounded
                                        ' when stored in the Integer AddOn.
                                        If WeightOnNextHex > tW Then
                                            AddOn = LISweight * ((tW - (WeightOnNextHex - tW)) / tW)
                                        Else
                                            AddOn = LISweight
                                        End If

                                        ' Calibration also holds the amount to what
                                        ' LIS_GetLowestPotentialPointsOnTrajectory returns for
                                        ' this hex.
                                        If isCalibrationCall Then
                                            LowestPoints = LIS_GetLowestPotentialPointsOnTrajectory(xx, yy)
                                            If AddOn > LowestPoints Then AddOn = LowestPoints
                                        End If

                                        ' The same amount goes to the predecessor's exit side,
                                        ' this hex's entry side and this hex's total. Both ends of
                                        ' the shared edge therefore carry matching flow, and
                                        ' contributions from several sources and rows simply
                                        ' accumulate.
                                        game.Data.MapObj(0).HexObj(iX, iY).LISpoints(RoadIndex1) += AddOn

                                        game.Data.MapObj(0).HexObj(xx, yy).LISpoints(RoadIndex2) += AddOn

                                        game.Data.MapObj(0).HexObj(xx, yy).LISpoints(6) += AddOn
                                    End If
                                End If
                            Next i

                        End If
                    End If
                Next SourceSrcList
            End If
        Next Loc

        ' Runs after every source has been traced, so totals are final. It only considers pairs
        ' where both hexes already have a positive total.
        For mapX = 0 To game.Data.MapObj(0).MapWidth
            For mapY = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(mapX, mapY).LISpoints(6) > 0 Then
                    For d = 0 To 5
                        NextCoord = game.HandyFunctionsObj.HexNeighbour(mapX, mapY, 0, d + 1)
                        If NextCoord.onmap Then
                            If game.Data.MapObj(0).HexObj(NextCoord.x, NextCoord.y).LISpoints(6) > 0 Then

                                RoadIndex1 = game.HandyFunctionsObj.HexFacing(mapX, mapY, 0, NextCoord.x, NextCoord.y, 0) - 1
                                RoadIndex2 = RoadIndex1 + 3

                                If RoadIndex2 > 5 Then RoadIndex2 -= 6

                                ' Only edges that no trace used on either side are touched, so
                                ' flows laid down by the predictions are never overwritten.
                                If game.Data.MapObj(0).HexObj(NextCoord.x, NextCoord.y).LISpoints(RoadIndex2) = 0 And game.Data.MapObj(0).HexObj(mapX, mapY).LISpoints(RoadIndex1) = 0 Then

                                    ' Both hexes need a road on the shared edge, meaning a
                                    ' RoadType above -1 on that side.
                                    If game.Data.MapObj(0).HexObj(NextCoord.x, NextCoord.y).RoadType(RoadIndex2) > -1 And game.Data.MapObj(0).HexObj(mapX, mapY).RoadType(RoadIndex1) > -1 Then

                                        ' The filled edge gets the smaller of the two totals, e.g.
                                        ' totals 40 and 25 set both sides to 25. Each pair is met
                                        ' once from each hex, so the second visit finds the sides
                                        ' non-zero and skips them.
                                        AddOn = Min(game.Data.MapObj(0).HexObj(NextCoord.x, NextCoord.y).LISpoints(6), game.Data.MapObj(0).HexObj(mapX, mapY).LISpoints(6))

                                        game.Data.MapObj(0).HexObj(NextCoord.x, NextCoord.y).LISpoints(RoadIndex2) = AddOn

                                        game.Data.MapObj(0).HexObj(mapX, mapY).LISpoints(RoadIndex1) = AddOn

                                    End If
                                End If

                            End If
                        End If
                    Next d
                End If
            Next mapY
        Next mapX

        ' Only a full run saves its result, copying all nine slots into LIStotalHistory. A
        ' calibration run leaves that array untouched.
        If isCalibrationCall = False Then

            For mapX = 0 To game.Data.MapObj(0).MapWidth
                For mapY = 0 To game.Data.MapObj(0).MapHeight
                    For d = 0 To 6 + 2
                        game.Data.MapObj(0).HexObj(mapX, mapY).LIStotalHistory(d) = game.Data.MapObj(0).HexObj(mapX, mapY).LISpoints(d)
                    Next d
                Next mapY
            Next mapX

        End If

    End Sub

End Class
