' Picks the hex in a zone with the best hunting score and returns it as a coordinate. Vegetation
' and zone values are first copied into two AI matrices. Each eligible hex is then scored from its
' vegetation entry, and that score is cut down for nearby locations, distance from a reference
' point and hexes listed in CL. Randomly varied scores go into a SimpleList, which
' Helper_GetBestSafeHexes filters before the highest remaining entry is returned.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Returns onmap False when no hex scores above zero. A given tarX/tarY limits scoring to that
    ''' one hex, which may then hold a location. CL lists hexes to skip; when none is passed, an
    ''' empty list is created and handed back ByRef.
    ''' </summary>
    Function Helper_GetBestHunting(ByVal randomLib As String, ByVal dataLib As String, ByVal zoneId As Integer, Optional ByVal tarX As Integer = -1, Optional ByVal tarY As Integer = -1, Optional ByVal maxDistance As Integer = 9999, Optional ByRef CL As CoordList = Nothing) As Coordinate
        Dim result As New Coordinate
        Dim neighbour As Coordinate
        Dim sx As Integer
        Dim sy As Integer
        Dim smx As Integer
        Dim smy As Integer
        Dim tx As Integer
        Dim ty As Integer
        Dim ax As Integer
        Dim ay As Integer
        Dim i As Integer
        Dim thisDist As Integer
        Dim value As Integer
        Dim SL As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(randomLib, 100, 0, 0))
        Dim NL As Integer

        If IsNothing(CL) Then
            CL = New CoordList
        End If


        NL = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(randomLib, 132, 0, 0))


        ' The distance reference point defaults to columns 5 and 6 of the zone's row in list 132.
        tx = Val(game.Data.StringListObj(NL).GetData(0, zoneId, 5))
        ty = Val(game.Data.StringListObj(NL).GetData(0, zoneId, 6))

        smx = game.Data.MapObj(0).MapWidth
        smy = game.Data.MapObj(0).MapHeight

        Dim tempAI As New AIMatrix(game.DC2AIObj)
        Dim AI_veg As New AIMatrix(game.DC2AIObj)
        Dim RVI As Integer = game.Data.FindLibVar("vegetationMap", randomLib)
        Dim ZVI As Integer = game.Data.FindLibVar("zones", dataLib)
        ' find some location with a high hunting value, that stay in not to far from location


        ' initialize ai matrix with vegetation data, and calculate loot after that
        For sx = 0 To smx
            ' Both loops include MapWidth and MapHeight themselves as indices.
            For sy = 0 To smy
                AI_veg.Value(sx, sy) = game.Data.MapObj(0).HexObj(sx, sy).GetHexLibVarValue(RVI)
                tempAI.Value(sx, sy) = game.Data.MapObj(0).HexObj(sx, sy).GetHexLibVarValue(ZVI)
            Next
        Next

        ' After round 0, the reference point moves to the location whose ID is in column 6 of the
        ' zone's row in SE_Data list 123, but only if that ID resolves to a location.
        If game.Data.Round > 0 Then
            Dim NL2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))
            Dim thisLID As Integer = Val(game.Data.StringListObj(NL2).GetData(0, zoneId, 6))
            If thisLID > 0 Then
                Dim thisL As Integer = game.HandyFunctionsObj.GetLocationByID(thisLID)
                If thisL > -1 Then
                    tx = game.Data.LocObj(thisL).X
                    ty = game.Data.LocObj(thisL).Y

                    ax = tx
                    ay = ty

                End If
            End If

        End If

        Dim tl As New SimpleList

        For sx = 0 To smx
            For sy = 0 To smy
                ' And binds tighter than Or, so the target test reads tarX = -1 Or (tarX = sx And
                ' tarY = sy).
                If tempAI.Value(sx, sy) = zoneId And (tarX = -1 Or tarX = sx And tarY = sy) AndAlso (game.Data.MapObj(0).HexObj(sx, sy).Location = -1 Or tarX > -1) Then
                    value = 0
                    ' The base score is column 2 of the vegetation row times 10, so an entry of 8
                    ' gives 80.
                    If AI_veg.Value(sx, sy) > 0 Then value = CInt(Val(game.Data.StringListObj(SL).GetData(0, AI_veg.Value(sx, sy), 2))) * 10
                    For i = 1 To 6
                        neighbour = game.HandyFunctionsObj.HexNeighbour(sx, sy, 0, i)
                        If neighbour.onmap Then
                            If game.Data.MapObj(0).HexObj(neighbour.x, neighbour.y).Location > -1 Then
                                ' Each neighbouring location halves the score, so 80 with two such
                                ' neighbours becomes 20.
                                value = value / 2

                            End If
                        End If
                    Next i

                    ' The reference hex itself never scores.
                    If sx = tx And sy = ty Then
                        value = 0
                    End If

                    If tx > -1 Then
                        thisDist = game.HandyFunctionsObj.Distance(tx, ty, 0, sx, sy, 0, 9999)

                        ' With maxDistance 5, a distance of 6 divides by 64, 5 by 16, 4 by 9 and 3
                        ' by 4.
                        If thisDist > maxDistance Then
                            value = value / 64
                        ElseIf thisDist > maxDistance - 1 Then
                            value = value / 16
                        ElseIf thisDist > maxDistance - 2 Then
                            value = value / 9
                        ElseIf thisDist > maxDistance - 3 Then
                            value = value / 4
                        End If

                        ' After round 0, hexes beyond maxDistance are excluded outright instead of
                        ' only weakened.
                        If game.Data.Round > 0 AndAlso thisDist > maxDistance Then
                            value = 0
                        End If
                    End If

                    If CL.Exists(sx, sy, 0) Then
                        value = 0
                    End If

                    If value > 0 Then
                        ' Jitters the score between half and full value, so near-equal hexes can
                        ' win on different calls.
                        value = DrawMod.RandyNumber.Next(value / 2, value)

                        ' The key packs x and y into one number, while x and y are also stored in
                        ' Data1 and Data2.
                        tl.Add(sx * 1000 + sy, value, sx, sy, 0, 0, 0, True, False)
                    End If

                End If
            Next sy
        Next sx

        tl = Helper_GetBestSafeHexes(tl)


        If tl.Counter > -1 Then
            ' After the descending sort, index 0 holds the highest score.
            tl.ReverseSort()


            sx = tl.Data1(0)
            sy = tl.Data2(0)

            result.onmap = True
            result.x = sx
            result.y = sy


            Return result
        End If

        ' Reached when no hex survived scoring and filtering.
        result.onmap = False
        Return result
    End Function

End Class
