' Builds roads automatically for the regime whose turn it is, in two phases. Both rely on
' MakeMovePrediction2 filling TempValue(0) with the movement cost from a start hex and
' TempCameFrom(0) with the previous hex on the cheapest path. The first phase links the unit
' shqUnitNr to far-out units in its command chain. The second links that unit's empire-zone
' locations to the assets that share their zone's resource id. After each road is laid, the phase
' restarts so the next prediction includes the new road.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Imports SdImage = System.Drawing.Image
Imports System.Drawing
Imports WindowsApplication1.DrawMod
Imports SD = System.Drawing
Imports SD2 = System.Drawing.Drawing2D
Imports SD3 = System.Drawing.Imaging
Imports Microsoft.VisualBasic
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Headers

Partial Public Class Shadow_Economic_AI


    ''' <summary>
    ''' logAddition only goes into the log title t1. The log is cleared here and written under t1 on
    ''' both exit paths, including the early skip.
    ''' </summary>
    Public Sub DoFreeRoads(ByVal logAddition As String)
        Dim nextzone, resourceid, empirezone As Integer
        Dim i, x, y As Integer
        Dim todopoint As New SimpleList
        Dim todocounter As Integer = 0

        ' Holds one flag per unit index, set once a unit is granted a road. Later passes of the
        ' first phase never route to that unit again within this call.
        Dim MakeRoadAllowed(data.UnitCounter) As Boolean

        Dim t1 As String = "9006_" + logAddition + "_DoFreeRoads"
        ai.ClearLog()
        ai.AddLog(t1)
        ai.AddLog("")

        ai.AddLog("SHQ: " + shqName)

        ' Next(0, 100) returns 0 to 99, so rolls 0 to 65 skip the call, 66 chances in 100.
        If RandyNumber.Next(0, 100) < 66 Then
            ai.AddLog("")
            ai.AddLog("Skipped this round. Only 1 in 3 rounds we give free roads. ")
            ai.WriteLog(t1)
            Exit Sub
        End If

        Dim Loop1 As Boolean
        Loop1 = True


        ' Each pass lays at most one road and then sets Loop1 so the prediction from the shqUnitNr
        ' hex is rebuilt with that road included. The loop ends on a pass that lays none.
        While Loop1
            Loop1 = False

            Dim maxsupply As Integer = 8
            TGame.HandyFunctionsObj.MakeMovePrediction2(data.Turn, maxsupply, 0, 400, data.UnitObj(shqUnitNr).X, data.UnitObj(shqUnitNr).Y, 0, False, True, False, True, True, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)

            For i = 0 To data.UnitCounter
                If data.UnitObj(i).Regime = data.Turn And data.UnitObj(i).PreDef = -1 Then
                    If MakeRoadAllowed(i) = False Then
                        If TGame.HandyFunctionsObj.IsUnitInHQChain(i, shqUnitNr) = True Then

                            ' Reads the cost from the prediction just made. Units in the band 51
                            ' to 300 count as beyond road distance yet still reachable.
                            Dim supplyrange As Integer = TGame.EditObj.TempValue(0).Value(data.UnitObj(i).X, data.UnitObj(i).Y)

                            If supplyrange > 50 And supplyrange <= 300 Then
                                'we have found a unit in the supply chain beyond road distance.

                                Dim supplylimit As Integer = 0
                                Dim roadrange As Integer = 0

                                ' Walks back along the came-from chain for at most 99 steps,
                                ' keeping the largest cost seen. That maximum, not the unit's own
                                ' cost, sets the odds below.
                                Dim newpos As Coordinate = TGame.EditObj.TempCameFrom(0).Value(data.UnitObj(i).X, data.UnitObj(i).Y)
                                While newpos.onmap = True And supplylimit < 99

                                    supplylimit += 1

                                    If TGame.EditObj.TempValue(0).Value(newpos.x, newpos.y) > roadrange Then
                                        roadrange = TGame.EditObj.TempValue(0).Value(newpos.x, newpos.y)
                                    End If

                                    newpos = TGame.EditObj.TempCameFrom(0).Value(newpos.x, newpos.y)
                                End While

                                Dim allowroad As Boolean = True

                                ' AIHelpCombat adds 10 only when it is exactly 10, and adds 20 at
                                ' 20 or more. Values such as 15 add nothing.
                                Dim total As Integer = 0
                                If data.RegimeObj(data.Turn).AIHelpCombat = 10 Then total += 10
                                If data.RegimeObj(data.Turn).AIHelpCombat >= 20 Then total += 20

                                ' Higher roadrange means lower odds. Example: roadrange 45 with
                                ' AIHelpCombat 20 gives a threshold of 30 + 20 = 50, so rolls 0 to
                                ' 50 keep the road, 51 in 100. Below 30 the road is always
                                ' allowed. A refused unit keeps its flag false and can roll again
                                ' on a later pass.
                                If roadrange >= 60 Then
                                    If RandyNumber.Next(0, 100) > 10 + total Then allowroad = False
                                ElseIf roadrange >= 50 Then
                                    If RandyNumber.Next(0, 100) > 20 + total Then allowroad = False
                                ElseIf roadrange >= 40 Then
                                    If RandyNumber.Next(0, 100) > 30 + total Then allowroad = False
                                ElseIf roadrange >= 30 Then
                                    If RandyNumber.Next(0, 100) > 50 + total Then allowroad = False
                                End If

                                If allowroad = True Then
                                    ai.AddLog("*** " + data.UnitObj(i).Name + " is at supply distance " + supplyrange.ToString)

                                    MakeRoadAllowed(i) = True

                                    newpos.x = data.UnitObj(i).X
                                    newpos.y = data.UnitObj(i).Y
                                    newpos.onmap = True

                                    Dim roaddone As Boolean = False
                                    Dim roaddonex As Integer = -1
                                    Dim roaddoney As Integer = 0


                                    ' Steps before checking, so the unit's own hex is never
                                    ' chosen. The walk stops at the first hex costing 100 or less,
                                    ' which is the hex nearest the unit that is still within that
                                    ' cost.
                                    While newpos.onmap And roaddone = False
                                        newpos = TGame.EditObj.TempCameFrom(0).Value(newpos.x, newpos.y)

                                        If newpos.onmap = True Then


                                            supplylimit = TGame.EditObj.TempValue(0).Value(newpos.x, newpos.y)

                                            If supplylimit <= 100 Then
                                                roaddonex = newpos.x
                                                roaddoney = newpos.y
                                                roaddone = True
                                            End If

                                        End If

                                    End While

                                    If roaddonex > -1 Then
                                        ai.AddLog("Make road to " + roaddonex.ToString + "," + roaddoney.ToString)
                                        ' The road runs from the shqUnitNr hex to the chosen hex,
                                        ' using the same supply 8 and range 400 as the prediction.
                                        TGame.EventRelatedObj.Helper_MakeRoad(maxsupply, 400, data.UnitObj(shqUnitNr).X, data.UnitObj(shqUnitNr).Y, roaddonex, roaddoney, 0, False)

                                        ' Exit For drops the rest of a scan whose costs are now
                                        ' stale, and the While restarts with a fresh prediction.
                                        Loop1 = True
                                        Exit For
                                    Else
                                        ' Loop1 is left untouched here, so the scan goes on with
                                        ' the next unit.
                                        ai.AddLog("Could not find road destination")
                                    End If


                                End If

                            End If
                        End If

                    End If

                End If
            Next

        End While


        ' Collects the zones whose column 8 equals RegimeId and whose column 6 names a location
        ' holding an HQ. Column 0 holds the resource id that is later matched against assets.
        For nextzone = 0 To data.StringListObj(slotZones).Length
            resourceid = Val(data.StringListObj(slotZones).Data(nextzone, 0))
            empirezone = Val(data.StringListObj(slotZones).Data(nextzone, 6))
            Dim owner As Integer = Val(data.StringListObj(slotZones).Data(nextzone, 8))
            If owner = RegimeId Then
                If empirezone > 0 Then
                    Dim LocId As Integer = ai.game.HandyFunctionsObj.GetLocationByID(empirezone)
                    If LocId > -1 Then
                        If data.LocObj(LocId).HQ > -1 Then
                            Dim tx As Integer = data.LocObj(LocId).X
                            Dim ty As Integer = data.LocObj(LocId).Y

                            ' Stored as Id = resource id, Data1/Data2 = location hex, Data3 = zone
                            ' row and Data4 = the location's HQ. Only entries whose Data4 equals
                            ' shqUnitNr are used below.
                            todopoint.Add(resourceid, 1, tx, ty, nextzone, data.LocObj(LocId).HQ, 0, True, False)
                        End If
                    End If
                End If
            End If
        Next

        ' Holds one flag per asset row, so each asset gets at most one road per call even though
        ' every pass rescans the zones.
        Dim AssetRoadDone(data.StringListObj(slotAssets).Length) As Boolean
        Loop1 = True

        While Loop1
            Loop1 = False

            ' Each pass starts again from the first zone and stops after one road, so earlier
            ' zones are predicted again on every pass. Their flagged assets are simply skipped.
            For nextzone = 0 To todopoint.Counter
                If todopoint.Data4(nextzone) = shqUnitNr Then

                    Dim tx As Integer = todopoint.Data1(nextzone)
                    Dim ty As Integer = todopoint.Data2(nextzone)

                    ' The prediction now starts at the zone's location, so TempValue(0) holds the
                    ' cost from tx,ty.
                    TGame.HandyFunctionsObj.MakeMovePrediction2(data.Turn, 8, 0, 400, tx, ty, 0, False, True, False, True, True, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)

                    For i = 0 To data.StringListObj(slotAssets).Length
                        If todopoint.Id(nextzone) = CInt(Val(data.StringListObj(slotAssets).Data(i, 0))) Then
                            x = Val(data.StringListObj(slotAssets).Data(i, 3))
                            y = Val(data.StringListObj(slotAssets).Data(i, 4))
                            ' Assets without a hex (a negative coordinate) and costs 0 and 999 or
                            ' more are skipped, so only assets the prediction reached with a
                            ' positive cost get a road.
                            If x >= 0 AndAlso y >= 0 AndAlso TGame.EditObj.TempValue(0).Value(x, y) > 0 AndAlso TGame.EditObj.TempValue(0).Value(x, y) < 999 AndAlso AssetRoadDone(i) = False Then
                                AssetRoadDone(i) = True
                                ai.AddLog("Make road from " + x.ToString + "," + y.ToString + " to " + tx.ToString + "," + ty.ToString + ".")
                                ' The road goes from the zone's location to the asset hex.
                                TGame.EventRelatedObj.Helper_MakeRoad(8, 400, tx, ty, x, y, 0, False)

                                Loop1 = True
                                Exit For
                            End If
                        End If
                    Next
                End If

                ' Leaves the zone scan after a road so the While restarts with new predictions.
                If Loop1 = True Then
                    Exit For
                End If
            Next

        End While

        ' Writes everything logged since ClearLog under the same title used by the skip path.
        ai.WriteLog(t1)
    End Sub

End Class
