' Finds, for a move from (x1,y1) toward (x2,y2), a hex that has a LIS value, is reachable from the
' start and lies closest to the target. It reports that value and how many steps separate the hex
' from the target. Three prediction passes run in order and all write to
' game.EditObj.TempValue(0), so each result is copied out before the next pass overwrites it. The
' passes give LIS values into tempZoneTest, then movement costs from the start into a local mask,
' then costs from the target. The result holds the LIS value in x, the step count in y, and the
' chosen hex in data1/data2, which stay -1 unless a hex is chosen.
Option Strict Off
Option Explicit On

Partial Public Class EventRelatedClass

    Function Helper_RoadTrajectoryProbableLisPoints(ByVal moveType As Integer, ByVal moveAp As Integer, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, Optional ByVal minLis As Integer = 1, Optional ByVal mustHaveTruckRoads As Boolean = False) As Coordinate 'Returns lisExit and relative movementpoints used along the way
        Dim bestX As Integer
        Dim bestY As Integer
        Dim bestValue As Integer
        Dim mask(,) As Integer
        Dim value As Integer
        Dim dx As Integer
        Dim dy As Integer
        Dim lowLisExitNow As Integer = game.Data.MapObj(0).HexObj(x1, y1).LIStotalHistory(6)
        Dim movePointsUsed As Integer = 0
        Dim movePointsUsedTry As Integer
        Dim returnMe As Coordinate
        returnMe.data1 = -1
        returnMe.data2 = -1
        Dim mapWid As Integer = game.Data.MapObj(0).MapWidth
        Dim mapHei As Integer = game.Data.MapObj(0).MapHeight
        Dim checkCoor As Coordinate
        ' LIS values from the start land in TempValue(0). They are copied into tempZoneTest
        ' because the next prediction reuses that grid.
        game.HandyFunctionsObj.MakeMovePredictionLIS(x1, y1, 0, -1, True, mustHaveTruckRoads, False, 0, 999, False, False, False, -1)
        'Get mask
        ReDim game.EditObj.tempZoneTest(mapWid, mapHei)
        For dx = 0 To mapWid
            For dy = 0 To mapHei
                game.EditObj.tempZoneTest(dx, dy) = game.EditObj.TempValue(0).Value(dx, dy)
            Next dy
        Next dx
        'Get true movement cost
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, moveType, 0, moveAp, x1, y1, 0, False, True, False, True, True, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, True, True, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
        ' The mask keeps the start's movement cost for each hex. A value of 999 or more counts as
        ' unreachable in both tests below.
        ReDim mask(mapWid, mapHei)
        For dx = 0 To mapWid
            For dy = 0 To mapHei
                mask(dx, dy) = game.EditObj.TempValue(0).Value(dx, dy)
            Next dy
        Next dx

        ' If the target itself has LIS and is reachable, it is returned with zero steps and
        ' data1/data2 left at -1.
        If game.EditObj.tempZoneTest(x2, y2) > 0 And mask(x2, y2) < 999 Then
            lowLisExitNow = game.EditObj.tempZoneTest(x2, y2)
            movePointsUsed = 0
            returnMe.x = lowLisExitNow
            returnMe.y = movePointsUsed
            Return returnMe
        End If

        Dim startScanTo As Integer = 19  'Set maximum extend of relevance

        ' Costs are now measured outward from the target with move type 11, capped at startScanTo.
        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, 11, 0, moveAp, x2, y2, 0, False, True, False, True, True, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, startScanTo, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)

        bestX = -1
        bestValue = 9999

        For dx = 0 To mapWid
            For dy = 0 To mapHei
                If game.EditObj.tempZoneTest(dx, dy) >= minLis And mask(dx, dy) < 999 Then
                    value = game.EditObj.TempValue(0).Value(dx, dy)
                    ' The strict < keeps the first hex found on a tie, scanning column by column
                    ' with dx in the outer loop.
                    If value < bestValue Then
                        bestValue = value
                        bestX = dx
                        bestY = dy
                    End If
                End If
            Next dy
        Next dx
        If bestValue < 9999 Then
            lowLisExitNow = game.EditObj.tempZoneTest(bestX, bestY)

            'Count the steps back along the path
            value = 0
            movePointsUsedTry = 0
            movePointsUsed = 0
            Dim trace As Coordinate
            trace.x = bestX
            trace.y = bestY
            trace.onmap = True
            ' Follows TempCameFrom links from the chosen hex until one is off map, counting each
            ' on-map link. So y counts hops, not movement points. More than 20 hops returns x=0
            ' and y=0 with data1/data2 still -1.
            While trace.onmap
                trace = game.EditObj.TempCameFrom(0).Value(trace.x, trace.y)
                If trace.onmap Then movePointsUsed += 1
                If movePointsUsed > 20 Then Exit While
            End While
            If movePointsUsed > 20 Then
                returnMe.x = 0
                returnMe.y = 0
                Return returnMe
            Else
                returnMe.x = lowLisExitNow
                returnMe.y = movePointsUsed
                returnMe.data1 = bestX
                returnMe.data2 = bestY
                Return returnMe
            End If
        End If
        ' If no hex passed both the LIS and reachability tests, the result is x=0 and y=0.
        lowLisExitNow = 0
        movePointsUsed = 0
        returnMe.x = lowLisExitNow
        returnMe.y = movePointsUsed
        Return returnMe
    End Function


    Sub Hardcoded_Gui_Clear(ByVal feedback As Integer)
    End Sub

End Class
