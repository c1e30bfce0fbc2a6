' Prunes and upgrades the road network of the regime whose turn it is. It first marks the road
' legs on paths back to each supreme HQ from that HQ's units, sampled own-territory hexes, zone
' locations and zone assets, and upgrades the roads between each HQ and its larger cities. It then
' deletes the unmarked type-0 road sides between two hexes the regime owns. Zone rows flow into
' values8, ownership and unit presence flow into two AIMatrix layers that pick the sample hexes,
' and MakeMovePrediction2 fills the TempValue(0) and TempCameFrom(0) grids in TGame.EditObj that
' every backward walk reads. RoadMatrix gathers kept sides across all HQs and is read only by the
' final deletion pass, so all marking must finish first.
Imports System.Math
Imports WindowsApplication1.DrawMod

Partial Public Class Shadow_Economic_AI

    ''' <summary>
    ''' logAddition only becomes part of the log name. The method returns early, changing nothing on
    ''' the map, while a recent political system change is in effect. Otherwise it overwrites the
    ''' class fields shqHisId, shqUnitNr, shqStage, shqName and shqZoneId for each HQ it visits.
    ''' </summary>
    Sub CleanUpRoads(ByVal logAddition As String)
        Dim tsk As Integer
        ' Holds one entry per zone owned by RegimeId whose location has an HQ. Id is the zone id,
        ' Data1/Data2 are the location hex, Data3 is the zone row and Data4 is the HQ unit number
        ' that later loops match against shqUnitNr.
        Dim values8 As New SimpleList
        Dim actualZoneId As Integer
        Dim closeNrFound As Integer
        Dim t1, dist As Integer
        Dim tot1 As Integer
        Dim vstr As String

        Dim shqY As Integer
        Dim I As Integer
        Dim city1Y As Integer
        Dim city1X As Integer
        Dim found As Boolean
        Dim shqX As Integer
        Dim hqNr As Integer
        Dim locNr As Integer
        Dim zoneX As Integer
        Dim zoneY As Integer
        Dim citySize As Integer
        Dim tempFrom As Coordinate
        Dim actualLoc As Coordinate
        ' Indexed [x, y, side 0..5]. A value of 1 means that hex side lies on a kept road path,
        ' and both ends of a leg are always set together. The final pass deletes only sides still
        ' at 0 here.
        Dim RoadMatrix(,,) As Integer
        ' Set alongside RoadMatrix whenever a leg is kept, flagging every hex that carries at
        ' least one kept side.
        Dim RoadSearchMatrix(,) As Integer
        Dim localShqNr(99) As SimpleList
        Dim ownersZones As AIMatrix
        Dim x As Integer
        Dim y As Integer
        Dim cx As Integer
        Dim cy As Integer
        Dim currx As Integer
        Dim curry As Integer

        Dim updows As String
        Dim lastSystemChange As Integer


        ' The same name is used for AddLog and for both WriteLog calls, so the early-exit log and
        ' the full log end up under one name.
        vstr = "9006b_" & logAddition & "_CleanUpRoads"
        ai.ClearLog()
        ai.AddLog(vstr)
        ' The change round is read from the regime key list of the regime on turn. For example,
        ' with lastSystemChange = 10, rounds up to 13 skip the cleanup and round 14 runs it. A
        ' value of 0 or a non-numeric value (Val gives 0) never blocks.
        If TGame.EventRelatedObj.Helper_PolticsEnabled = True Then
            updows = TGame.Data.StringListObj(slotRegimeKeys).GetData2(0, TGame.Data.RegimeObj(TGame.Data.Turn).id, 1, "lastSystemChange", 2)
            lastSystemChange = Val(updows)
            If lastSystemChange > 0 AndAlso TGame.Data.Round <= lastSystemChange + 3 Then
                found = True
            End If
        End If



        ai.AddLog("")
        ai.AddLog("ROAD CLEANUP OPERATION")
        If found = True Then
            ai.AddLog("No road cleanup first 3 rounds after Political System Change.")
            ai.WriteLog(vstr)
            Return
        End If

        ' VB ReDim bounds are inclusive, so every map coordinate 0..MapWidth / 0..MapHeight is
        ' valid and the third index covers the six hex sides 0..5.
        ReDim RoadMatrix(data.MapObj(0).MapWidth, data.MapObj(0).MapHeight, 5)
        ReDim RoadSearchMatrix(data.MapObj(0).MapWidth, data.MapObj(0).MapHeight)
        ' Zone rows are read by column: 0 is the zone id, 6 is the location id and 8 is the owning
        ' regime id. The loop runs up to Length inclusive, and rows owned by another regime or
        ' without a positive location id are skipped.
        For tsk = 0 To data.StringListObj(slotZones).Length
            city1Y = Val(data.StringListObj(slotZones).Data(tsk, 0))
            city1X = Val(data.StringListObj(slotZones).Data(tsk, 6))
            t1 = Val(data.StringListObj(slotZones).Data(tsk, 8))
            If t1 = RegimeId Then
                If city1X > 0 Then
                    locNr = ai.game.HandyFunctionsObj.GetLocationByID(city1X)
                    If locNr > -1 Then
                        If data.LocObj(locNr).HQ > -1 Then
                            shqX = data.LocObj(locNr).X
                            shqY = data.LocObj(locNr).Y
                            ' Only locations that currently hold an HQ are recorded. The HQ number
                            ' stored as the sixth argument is what ties a zone to one supreme HQ
                            ' in every later loop.
                            values8.Add(city1Y, 1, shqX, shqY, tsk, data.LocObj(locNr).HQ, 0, True, False)


                        End If
                    End If
                End If
            End If

        Next
        ownersZones = New AIMatrix(ai)
        ' The owner matrix is built over the whole map. The value rewrites, the sea zeroing and
        ' the expansion below shape which hexes count as territory (value >= 1) when sample hexes
        ' are picked.
        ownersZones = ai.SetOwnerMatrix(0, 0, data.MapObj(0).MapWidth, data.MapObj(0).MapHeight)
        ownersZones.SetValueXToValueY(0, 2)
        For currx = 0 To data.MapObj(0).MapWidth
            For curry = 0 To data.MapObj(0).MapHeight
                ' Sea hexes are cleared before the expansion step, so the expansion cannot start
                ' from them.
                If TGame.Data.LandscapeTypeObj(data.MapObj(0).HexObj(currx, curry).LandscapeType).IsSea = True Then
                    ownersZones.Value(currx, curry) = 0
                End If
            Next
        Next
        ownersZones.SetValueXToValueY(1, 0)
        ownersZones.ExpandValueWithoutConditionsDimishWithOne(1)


        Dim PresenceMatrix As New AIMatrix(ai)


        ' Territory is narrowed to hexes of the regime on turn. Among those, any hex with a unit
        ' counter > -1 seeds PresenceMatrix.
        For currx = 0 To data.MapObj(0).MapWidth
            For curry = 0 To data.MapObj(0).MapHeight
                If data.MapObj(0).HexObj(currx, curry).Regime <> data.Turn Then
                    ownersZones.Value(currx, curry) = 0
                Else
                    If data.MapObj(0).HexObj(currx, curry).UnitCounter > -1 Then
                        PresenceMatrix.Value(currx, curry) = 1
                    End If
                End If
            Next
        Next

        ' The presence marks are spread by 4, so sample hexes are taken only away from where the
        ' regime's units already stand.
        PresenceMatrix.ExpandAndAddValueForAnyRegime(4, False, 9999, False)

        ' The first pass over supreme HQs only marks roads in RoadMatrix and does not yet change
        ' the map.
        For t1 = 0 To ShqList.Counter
            shqHisId = ShqList.Id(t1)
            shqHisNr = ai.game.HandyFunctionsObj.GetHistoricalUnitByID(shqHisId)
            shqUnitNr = ai.game.HandyFunctionsObj.GetUnitByHistorical(shqHisNr)
            shqStage = ShqList.Data1(t1)
            shqName = data.HistoricalUnitObj(shqHisNr).Name


            ' The HQ's zone id is read from the class-level zones matrix at the HQ unit's current
            ' hex, so shqUnitNr must resolve to a unit on the map.
            shqZoneId = zones.Value(data.UnitObj(shqUnitNr).X, data.UnitObj(shqUnitNr).Y)

            ' Collects target hexes for this HQ, with Id = x * 1000 + y. Sparse empty territory in
            ' the HQ's own zones is sampled with spacing, and every territory hex that has a road
            ' is added without spacing.
            Dim cls1 As New SimpleList
            For currx = 0 To data.MapObj(0).MapWidth
                For curry = 0 To data.MapObj(0).MapHeight
                    If ownersZones.Value(currx, curry) >= 1 Then
                        If PresenceMatrix.Value(currx, curry) <= 0 Then
                            ' FindNr looks up the hex's zone id in values8. The hex is sampled
                            ' only if that zone is listed and is served by the current HQ (Data4).
                            If values8.FindNr(zones.Value(currx, curry), -1, -1, -1, -1, -1) > -1 Then
                                If values8.Data4(values8.FindNr(zones.Value(currx, curry), -1, -1, -1, -1, -1)) = shqUnitNr Then
                                    x = 0
                                    y = 0
                                    ' Lowercase i is the same variable as I, because VB names are
                                    ' case-insensitive. y counts hits, and a candidate is rejected
                                    ' as soon as one earlier sample is closer than 5 (for example,
                                    ' a sample 3 hexes away blocks it, one 5 away does not).
                                    For i = 0 To cls1.Counter
                                        x = TGame.HandyFunctionsObj.Distance(cls1.Data1(i), cls1.Data2(i), 0, currx, curry, 0, 5)
                                        If x < 5 Then
                                            y += 1
                                            Exit For
                                        End If
                                    Next
                                    If y = 0 Then
                                        cls1.Add(currx * 1000 + curry, 1, currx, curry, 0, 0, 0, False, False)
                                    End If
                                End If
                            End If

                        End If
                        ' This check sits outside the presence test, so road hexes in territory
                        ' are targets even where units are near, and they may duplicate a sampled
                        ' hex.
                        If TGame.HandyFunctionsObj.HasHexRoad(currx, curry, 0) = True Then
                            cls1.Add(currx * 1000 + curry, 1, currx, curry, 0, 0, 0, False, False)
                        End If
                    End If
                Next
            Next
            ' tot1 stays 8 for the first prediction pass and for the later per-zone asset
            ' predictions.
            tot1 = 8

            ' Two predictions are run from the HQ hex, one with arguments 8 and 400 and one with
            ' 11 and 900. Every target is walked against each result, so a leg kept under either
            ' prediction stays marked.
            For t3 = 1 To 2
                If t3 = 1 Then
                    TGame.HandyFunctionsObj.MakeMovePrediction2(data.Turn, tot1, 0, 400, data.UnitObj(shqUnitNr).X, data.UnitObj(shqUnitNr).Y, 0, False, True, False, True, True, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
                End If
                If t3 = 2 Then
                    TGame.HandyFunctionsObj.MakeMovePrediction2(data.Turn, 11, 0, 900, data.UnitObj(shqUnitNr).X, data.UnitObj(shqUnitNr).Y, 0, False, True, False, True, True, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
                End If
                ' Only this regime's units with PreDef = -1 that sit in this HQ's chain are traced
                ' back to the HQ.
                For t2 = 0 To data.UnitCounter
                    If data.UnitObj(t2).Regime = data.Turn And data.UnitObj(t2).PreDef = -1 Then
                        If TGame.HandyFunctionsObj.IsUnitInHQChain(t2, shqUnitNr) = True Then
                            currx = data.UnitObj(t2).X
                            curry = data.UnitObj(t2).Y
                            If currx = 18 And curry = 39 Then
                                currx = currx
                            End If
                            ' A TempValue of 999 or more is treated as unreachable in the latest
                            ' prediction, and such targets are skipped.
                            If TGame.EditObj.TempValue(0).Value(currx, curry) < 999 Then
                                actualLoc.x = currx
                                actualLoc.y = curry
                                actualLoc.onmap = True
                                cx = 0
                                cy = 0
                                ' This first walk only tests the path. It follows TempCameFrom
                                ' back toward the HQ, allowing off-road legs only until the first
                                ' road leg is met (cy = 1). After that, a non-road leg leaves
                                ' onmap False and ends the walk there, so the walk reaches the HQ
                                ' only if the path is road from the HQ out to that point.
                                Do Until actualLoc.onmap = False
                                    cx += 1
                                    actualLoc.onmap = False
                                    tempFrom = TGame.EditObj.TempCameFrom(0).Value(actualLoc.x, actualLoc.y)
                                    If tempFrom.onmap = True Then
                                        ' The HexFacing result is used as a 1-based side number
                                        ' (RoadType index I - 1). A value of 0 or less leaves
                                        ' onmap False and stops the walk.
                                        I = TGame.HandyFunctionsObj.HexFacing(actualLoc.x, actualLoc.y, 0, tempFrom.x, tempFrom.y, 0)
                                        If I > 0 Then
                                            If data.MapObj(0).HexObj(actualLoc.x, actualLoc.y).RoadType(I - 1) > -1 Then
                                                actualLoc = tempFrom
                                                cy = 1

                                            Else
                                                If cy < 1 Then

                                                    actualLoc = tempFrom
                                                Else
                                                    If cy = 1 Then

                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' This caps every walk at 200 steps, so a cyclic or very long
                                    ' came-from chain cannot hang the loop.
                                    If cx > 199 Then
                                        Exit Do
                                    End If
                                Loop
                                ' The same path is walked a second time only when the test walk
                                ' ended exactly on the HQ hex. This time every road leg is
                                ' recorded, and off-road legs are stepped over without marking.
                                If actualLoc.x = data.UnitObj(shqUnitNr).X And actualLoc.y = data.UnitObj(shqUnitNr).Y Then
                                    actualLoc.x = currx
                                    actualLoc.y = curry
                                    actualLoc.onmap = True
                                    cx = 0
                                    Do Until actualLoc.onmap = False
                                        cx += 1
                                        actualLoc.onmap = False
                                        tempFrom = TGame.EditObj.TempCameFrom(0).Value(actualLoc.x, actualLoc.y)

                                        If tempFrom.onmap = True Then
                                            I = TGame.HandyFunctionsObj.HexFacing(actualLoc.x, actualLoc.y, 0, tempFrom.x, tempFrom.y, 0)

                                            If I > 0 Then
                                                If data.MapObj(0).HexObj(actualLoc.x, actualLoc.y).RoadType(I - 1) > -1 Then
                                                    RoadMatrix(actualLoc.x, actualLoc.y, I - 1) = 1
                                                    RoadSearchMatrix(actualLoc.x, actualLoc.y) = 1
                                                    ' The side number is mirrored for the predecessor
                                                    ' hex by adding 3 and wrapping past 6, for example
                                                    ' side 2 becomes 5 and side 5 becomes 2. That way
                                                    ' both ends of the leg are marked.
                                                    I = I + 3
                                                    If I > 6 Then
                                                        I = I - 6
                                                    End If
                                                    RoadMatrix(tempFrom.x, tempFrom.y, I - 1) = 1
                                                    RoadSearchMatrix(tempFrom.x, tempFrom.y) = 1
                                                    actualLoc = tempFrom

                                                Else
                                                    actualLoc = tempFrom
                                                End If
                                            End If
                                        End If
                                        If cx > 199 Then
                                            Exit Do
                                        End If
                                    Loop
                                End If

                            End If
                        End If
                    End If
                Next


                ' The sampled and road hexes of cls1 go through the same test-then-mark walks
                ' against the same prediction.
                For t2 = 0 To cls1.Counter
                    currx = cls1.Data1(t2)
                    curry = cls1.Data2(t2)

                    If TGame.EditObj.TempValue(0).Value(currx, curry) < 999 Then
                        actualLoc.x = currx
                        actualLoc.y = curry
                        actualLoc.onmap = True
                        cx = 0
                        cy = 0
                        Do Until actualLoc.onmap = False
                            cx += 1
                            actualLoc.onmap = False
                            tempFrom = TGame.EditObj.TempCameFrom(0).Value(actualLoc.x, actualLoc.y)
                            If tempFrom.onmap = True Then
                                I = TGame.HandyFunctionsObj.HexFacing(actualLoc.x, actualLoc.y, 0, tempFrom.x, tempFrom.y, 0)
                                If I > 0 Then
                                    If data.MapObj(0).HexObj(actualLoc.x, actualLoc.y).RoadType(I - 1) > -1 Then
                                        actualLoc = tempFrom
                                        cy = 1
                                    Else
                                        If cy < 1 Then

                                            actualLoc = tempFrom
                                        Else
                                            If cy = 1 Then

                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            If cx > 199 Then
                                Exit Do
                            End If
                        Loop
                        If actualLoc.x = data.UnitObj(shqUnitNr).X And actualLoc.y = data.UnitObj(shqUnitNr).Y Then
                            actualLoc.x = currx
                            actualLoc.y = curry
                            actualLoc.onmap = True
                            cx = 0
                            Do Until actualLoc.onmap = False
                                cx += 1
                                actualLoc.onmap = False
                                tempFrom = TGame.EditObj.TempCameFrom(0).Value(actualLoc.x, actualLoc.y)

                                If tempFrom.onmap = True Then
                                    I = TGame.HandyFunctionsObj.HexFacing(actualLoc.x, actualLoc.y, 0, tempFrom.x, tempFrom.y, 0)

                                    If I > 0 Then
                                        If data.MapObj(0).HexObj(actualLoc.x, actualLoc.y).RoadType(I - 1) > -1 Then
                                            RoadMatrix(actualLoc.x, actualLoc.y, I - 1) = 1
                                            RoadSearchMatrix(actualLoc.x, actualLoc.y) = 1
                                            I = I + 3
                                            If I > 6 Then
                                                I = I - 6
                                            End If
                                            RoadMatrix(tempFrom.x, tempFrom.y, I - 1) = 1
                                            RoadSearchMatrix(tempFrom.x, tempFrom.y) = 1
                                            actualLoc = tempFrom

                                        Else
                                            actualLoc = tempFrom
                                        End If
                                    End If
                                End If
                                If cx > 199 Then
                                    Exit Do
                                End If
                            Loop
                        End If
                    End If
                Next
                ' The location hex of each zone served by this HQ is also traced back to the HQ,
                ' keeping the road from HQ to zone.
                For t2 = 0 To values8.Counter
                    If values8.Data4(t2) = shqUnitNr Then


                        currx = values8.Data1(t2)
                        curry = values8.Data2(t2)

                        If TGame.EditObj.TempValue(0).Value(currx, curry) < 999 Then
                            actualLoc.x = currx
                            actualLoc.y = curry
                            actualLoc.onmap = True
                            cx = 0
                            cy = 0
                            Do Until actualLoc.onmap = False
                                cx += 1
                                actualLoc.onmap = False
                                tempFrom = TGame.EditObj.TempCameFrom(0).Value(actualLoc.x, actualLoc.y)
                                If tempFrom.onmap = True Then
                                    I = TGame.HandyFunctionsObj.HexFacing(actualLoc.x, actualLoc.y, 0, tempFrom.x, tempFrom.y, 0)
                                    If I > 0 Then
                                        If data.MapObj(0).HexObj(actualLoc.x, actualLoc.y).RoadType(I - 1) > -1 Then
                                            actualLoc = tempFrom
                                            cy = 1
                                        Else
                                            If cy < 1 Then

                                                actualLoc = tempFrom
                                            Else
                                                If cy = 1 Then

                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                                If cx > 199 Then
                                    Exit Do
                                End If
                            Loop
                            If actualLoc.x = data.UnitObj(shqUnitNr).X And actualLoc.y = data.UnitObj(shqUnitNr).Y Then
                                actualLoc.x = currx
                                actualLoc.y = curry
                                actualLoc.onmap = True
                                cx = 0
                                Do Until actualLoc.onmap = False
                                    cx += 1
                                    actualLoc.onmap = False
                                    tempFrom = TGame.EditObj.TempCameFrom(0).Value(actualLoc.x, actualLoc.y)

                                    If tempFrom.onmap = True Then
                                        I = TGame.HandyFunctionsObj.HexFacing(actualLoc.x, actualLoc.y, 0, tempFrom.x, tempFrom.y, 0)

                                        If I > 0 Then
                                            If data.MapObj(0).HexObj(actualLoc.x, actualLoc.y).RoadType(I - 1) > -1 Then
                                                RoadMatrix(actualLoc.x, actualLoc.y, I - 1) = 1
                                                RoadSearchMatrix(actualLoc.x, actualLoc.y) = 1
                                                I = I + 3
                                                If I > 6 Then
                                                    I = I - 6
                                                End If
                                                RoadMatrix(tempFrom.x, tempFrom.y, I - 1) = 1
                                                RoadSearchMatrix(tempFrom.x, tempFrom.y) = 1
                                                actualLoc = tempFrom

                                            Else
                                                actualLoc = tempFrom
                                            End If
                                        End If
                                    End If
                                    If cx > 199 Then
                                        Exit Do
                                    End If
                                Loop
                            End If
                        End If
                    End If
                Next
            Next

            ' The asset pass runs once per HQ after both prediction passes. It predicts from each
            ' zone location instead of from the HQ.
            For t2 = 0 To values8.Counter
                If values8.Data4(t2) = shqUnitNr Then
                    zoneX = values8.Data1(t2)
                    zoneY = values8.Data2(t2)
                    ' This prediction replaces the TempValue and TempCameFrom grids, so the walks
                    ' below lead back to zoneX/zoneY and not to the HQ.
                    TGame.HandyFunctionsObj.MakeMovePrediction2(data.Turn, tot1, 0, 240, zoneX, zoneY, 0, False, True, False, True, True, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
                    For t4 = 0 To data.StringListObj(slotAssets).Length
                        ' Asset rows are matched to the zone by column 0. Columns 3 and 4 hold the
                        ' asset hex, and negative coordinates skip the asset.
                        If values8.Id(t2) = CInt(Val(data.StringListObj(slotAssets).Data(t4, 0))) Then
                            currx = Val(data.StringListObj(slotAssets).Data(t4, 3))
                            curry = Val(data.StringListObj(slotAssets).Data(t4, 4))
                            If currx >= 0 AndAlso curry >= 0 AndAlso TGame.EditObj.TempValue(0).Value(currx, curry) < 999 Then
                                actualLoc.x = currx
                                actualLoc.y = curry
                                actualLoc.onmap = False
                                ' An asset standing on the zone hex starts with onmap False. The
                                ' test walk then does nothing, but actualLoc already equals the
                                ' zone hex, so the marking walk still starts from there.
                                If actualLoc.x >= 0 And actualLoc.y >= 0 And Not (actualLoc.x = zoneX And actualLoc.y = zoneY) Then
                                    actualLoc.onmap = True
                                End If
                                cx = 0
                                cy = 0
                                Do Until actualLoc.onmap = False
                                    cx += 1
                                    actualLoc.onmap = False
                                    tempFrom = TGame.EditObj.TempCameFrom(0).Value(actualLoc.x, actualLoc.y)
                                    If tempFrom.onmap = True Then
                                        I = TGame.HandyFunctionsObj.HexFacing(actualLoc.x, actualLoc.y, 0, tempFrom.x, tempFrom.y, 0)
                                        If I > 0 Then
                                            If data.MapObj(0).HexObj(actualLoc.x, actualLoc.y).RoadType(I - 1) > -1 Then
                                                actualLoc = tempFrom
                                                cy = 1
                                            Else
                                                If cy < 1 Then

                                                    actualLoc = tempFrom
                                                Else
                                                    If cy = 1 Then

                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                    If cx > 199 Then
                                        Exit Do
                                    End If
                                Loop
                                ' The road legs from the asset to its zone location are marked the
                                ' same way as the HQ paths, with the mirrored side on the
                                ' predecessor hex.
                                If actualLoc.x = zoneX And actualLoc.y = zoneY Then
                                    actualLoc.x = currx
                                    actualLoc.y = curry
                                    actualLoc.onmap = True
                                    cx = 0
                                    Do Until actualLoc.onmap = False
                                        cx += 1
                                        actualLoc.onmap = False
                                        tempFrom = TGame.EditObj.TempCameFrom(0).Value(actualLoc.x, actualLoc.y)

                                        If tempFrom.onmap = True Then
                                            I = TGame.HandyFunctionsObj.HexFacing(actualLoc.x, actualLoc.y, 0, tempFrom.x, tempFrom.y, 0)

                                            If I > 0 Then
                                                If data.MapObj(0).HexObj(actualLoc.x, actualLoc.y).RoadType(I - 1) > -1 Then
                                                    RoadMatrix(actualLoc.x, actualLoc.y, I - 1) = 1
                                                    RoadSearchMatrix(actualLoc.x, actualLoc.y) = 1
                                                    I = I + 3
                                                    If I > 6 Then
                                                        I = I - 6
                                                    End If
                                                    RoadMatrix(tempFrom.x, tempFrom.y, I - 1) = 1
                                                    RoadSearchMatrix(tempFrom.x, tempFrom.y) = 1
                                                    actualLoc = tempFrom

                                                Else
                                                    actualLoc = tempFrom
                                                End If
                                            End If
                                        End If
                                        If cx > 199 Then
                                            Exit Do
                                        End If
                                    Loop
                                End If
                            End If
                        End If
                    Next
                End If
            Next

        Next
        cx = cx


        ' The second pass over supreme HQs changes the map. It upgrades the road types on paths
        ' from each HQ to its zones with a city value of 3 or more.
        For t1 = 0 To ShqList.Counter
            shqHisId = ShqList.Id(t1)
            shqHisNr = ai.game.HandyFunctionsObj.GetHistoricalUnitByID(shqHisId)
            shqUnitNr = ai.game.HandyFunctionsObj.GetUnitByHistorical(shqHisNr)
            shqStage = ShqList.Data1(t1)
            shqName = data.HistoricalUnitObj(shqHisNr).Name

            shqZoneId = zones.Value(data.UnitObj(shqUnitNr).X, data.UnitObj(shqUnitNr).Y)
            ' An HQ standing on a hex with zone id 0 or less gets no upgrades.
            If shqZoneId > 0 Then
                ' Unlike the first pass, only one prediction from the HQ is used here, with
                ' arguments 11 and 400.
                tot1 = 11
                TGame.HandyFunctionsObj.MakeMovePrediction2(data.Turn, tot1, 0, 400, data.UnitObj(shqUnitNr).X, data.UnitObj(shqUnitNr).Y, 0, False, True, False, True, True, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
                For t2 = 0 To values8.Counter
                    If values8.Data4(t2) = shqUnitNr Then


                        currx = values8.Data1(t2)
                        curry = values8.Data2(t2)
                        ' The "city" key of the zone is read by zone id. A missing or non-numeric
                        ' value gives 0, and that zone is skipped.
                        citySize = Val(data.StringListObj(slotZoneKeys).GetData2(0, values8.Id(t2), 1, "city", 2))
                        If citySize >= 3 Then
                            If TGame.EditObj.TempValue(0).Value(currx, curry) < 999 Then
                                actualLoc.x = currx
                                actualLoc.y = curry
                                actualLoc.onmap = True
                                cx = 0
                                cy = 0
                                ' This test walk has no off-road allowance. Any leg without a road
                                ' on the current hex's side ends the walk, so only an all-road
                                ' path can reach the HQ.
                                Do Until actualLoc.onmap = False
                                    cx += 1
                                    actualLoc.onmap = False
                                    tempFrom = TGame.EditObj.TempCameFrom(0).Value(actualLoc.x, actualLoc.y)
                                    If tempFrom.onmap = True Then
                                        I = TGame.HandyFunctionsObj.HexFacing(actualLoc.x, actualLoc.y, 0, tempFrom.x, tempFrom.y, 0)
                                        If I > 0 Then
                                            If data.MapObj(0).HexObj(actualLoc.x, actualLoc.y).RoadType(I - 1) > -1 Then
                                                actualLoc = tempFrom
                                                cy = 1
                                            End If
                                        End If
                                    End If
                                    If cx > 199 Then
                                        Exit Do
                                    End If
                                Loop
                                ' The extra cx < 199 check ensures a walk cut off by the step cap
                                ' does not count, even if it happened to stop on the HQ hex.
                                If actualLoc.x = data.UnitObj(shqUnitNr).X And actualLoc.y = data.UnitObj(shqUnitNr).Y And cx < 199 Then
                                    actualLoc.x = currx
                                    actualLoc.y = curry
                                    actualLoc.onmap = True
                                    cx = 0
                                    Do Until actualLoc.onmap = False
                                        cx += 1
                                        actualLoc.onmap = False
                                        tempFrom = TGame.EditObj.TempCameFrom(0).Value(actualLoc.x, actualLoc.y)
                                        If tempFrom.onmap = True Then
                                            I = TGame.HandyFunctionsObj.HexFacing(actualLoc.x, actualLoc.y, 0, tempFrom.x, tempFrom.y, 0)
                                            If I > 0 Then
                                                ' cy is reused here as the mirrored 1-based side of
                                                ' the predecessor, for example I = 4 gives 7 - 6 =
                                                ' 1.
                                                cy = I + 3
                                                If cy > 6 Then
                                                    cy = cy - 6
                                                End If
                                                ' Upgrade rule on each end of every leg: type 0
                                                ' becomes 1, and types 2 and 3 become 4. Other
                                                ' values are left alone. Because the final pass
                                                ' deletes only type-0 sides, upgraded legs are also
                                                ' spared from deletion even though this pass does
                                                ' not mark RoadMatrix.
                                                If data.MapObj(0).HexObj(actualLoc.x, actualLoc.y).RoadType(I - 1) = 0 Then
                                                    data.MapObj(0).HexObj(actualLoc.x, actualLoc.y).RoadType(I - 1) = 1
                                                Else
                                                    If data.MapObj(0).HexObj(actualLoc.x, actualLoc.y).RoadType(I - 1) = 2 Then
                                                        data.MapObj(0).HexObj(actualLoc.x, actualLoc.y).RoadType(I - 1) = 4
                                                    Else
                                                        If data.MapObj(0).HexObj(actualLoc.x, actualLoc.y).RoadType(I - 1) = 3 Then
                                                            data.MapObj(0).HexObj(actualLoc.x, actualLoc.y).RoadType(I - 1) = 4
                                                        End If
                                                    End If
                                                End If
                                                If data.MapObj(0).HexObj(tempFrom.x, tempFrom.y).RoadType(cy - 1) = 0 Then
                                                    data.MapObj(0).HexObj(tempFrom.x, tempFrom.y).RoadType(cy - 1) = 1
                                                Else
                                                    If data.MapObj(0).HexObj(tempFrom.x, tempFrom.y).RoadType(cy - 1) = 2 Then
                                                        data.MapObj(0).HexObj(tempFrom.x, tempFrom.y).RoadType(cy - 1) = 4
                                                    Else
                                                        If data.MapObj(0).HexObj(tempFrom.x, tempFrom.y).RoadType(cy - 1) = 3 Then
                                                            data.MapObj(0).HexObj(tempFrom.x, tempFrom.y).RoadType(cy - 1) = 4

                                                        End If
                                                    End If
                                                End If
                                                actualLoc = tempFrom
                                            End If
                                        End If
                                        If cx > 199 Then
                                            Exit Do
                                        End If
                                    Loop
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Next


        ' The deletion pass visits each hex owned by the regime on turn and checks both ends of
        ' all six of its legs.
        For currx = 0 To data.MapObj(0).MapWidth
            For curry = 0 To data.MapObj(0).MapHeight
                If data.MapObj(0).HexObj(currx, curry).Regime = data.Turn Then
                    For rd1 = 0 To 5
                        ' HexNeighbour takes a 1-based side (rd1 + 1), while rd1 itself indexes
                        ' RoadType and RoadMatrix from 0.
                        actualLoc = TGame.HandyFunctionsObj.HexNeighbour(currx, curry, 0, rd1 + 1)
                        If actualLoc.onmap = True Then
                            ' This gives the opposite side in 0-based form, for example rd1 = 4
                            ' gives 7 - 6 = 1 and rd1 = 1 gives 4.
                            cy = rd1
                            cy = cy + 3
                            If cy > 5 Then
                                cy = cy - 6
                            End If
                            ' A side is removed (set to -1) only when it was never marked, its
                            ' road type is exactly 0, and both hexes belong to the regime on turn.
                            ' Roads touching foreign or unowned hexes and roads of other types
                            ' stay.
                            If RoadMatrix(currx, curry, rd1) < 1 And data.MapObj(0).HexObj(currx, curry).RoadType(rd1) = 0 Then
                                If TGame.Data.MapObj(0).HexObj(currx, curry).Regime = data.Turn And TGame.Data.MapObj(0).HexObj(actualLoc.x, actualLoc.y).Regime = data.Turn Then
                                    If currx = 19 And curry = 35 Then
                                        currx = currx
                                    End If
                                    If currx = 20 And curry = 35 Then
                                        currx = currx
                                    End If
                                    If currx = 22 And curry = 34 Then
                                        currx = currx
                                    End If
                                    If currx = 11 And curry = 27 Then
                                        currx = currx
                                    End If
                                    data.MapObj(0).HexObj(currx, curry).RoadType(rd1) = -1
                                End If
                            End If
                            ' The neighbour's matching side is checked on its own, so an unmarked
                            ' type-0 half of a leg is removed even when the other half has a
                            ' different type.
                            If RoadMatrix(actualLoc.x, actualLoc.y, cy) < 1 Then
                                If TGame.Data.MapObj(0).HexObj(actualLoc.x, actualLoc.y).Regime = data.Turn AndAlso data.MapObj(0).HexObj(actualLoc.x, actualLoc.y).RoadType(cy) = 0 Then
                                    If TGame.Data.MapObj(0).HexObj(currx, curry).Regime = data.Turn Then
                                        If actualLoc.x = 19 And actualLoc.y = 35 Then
                                            currx = currx
                                        End If
                                        If actualLoc.x = 20 And actualLoc.y = 35 Then
                                            currx = currx
                                        End If
                                        If actualLoc.x = 22 And actualLoc.y = 34 Then
                                            currx = currx
                                        End If
                                        If actualLoc.x = 11 And actualLoc.y = 27 Then
                                            currx = currx
                                        End If
                                        data.MapObj(0).HexObj(actualLoc.x, actualLoc.y).RoadType(cy) = -1
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next
        ' The log is written under the same name used at the start.
        ai.WriteLog(vstr)

    End Sub

End Class
