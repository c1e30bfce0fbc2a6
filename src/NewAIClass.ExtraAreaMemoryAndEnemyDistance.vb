' Two AI preparation passes over the regime whose turn it is. ResetExtraAreaMemory finds each
' remembered attack, followup, defend or fallback area above RealAreaCount on the regime's on-map,
' non-predefined units. It points that memory at the extra area whose hexes most often carried the
' remembered id in OldAINarrow(0), or sets it to -1. MakeDistanceEnemyToArea fills
' AreaClosestEnemy with a per-area distance to the nearest strong foreign unit. Both read
' AreaCount, AreaMatrixNarrow and AreaCenter, so these must be built before either is called.
Imports WindowsApplication1.CustomDrawing
Imports WindowsApplication1.Constants

Partial Public Class NewAIClass

    ''' <summary>
    ''' tlog gates only the headers and the per-memory notices; the reassignment messages further
    ''' down are logged whether or not tlog is set.
    ''' </summary>
    Sub ResetExtraAreaMemory(tlog As Boolean)
        ' If an area in regime memory is past RealAreaCount it should be changed
        Dim area As Integer
        Dim bestarea As Integer
        ' Indexed by area id from 0 to AreaCount, counting matching hexes per candidate area.
        Dim tcount(AreaCount) As Integer
        Dim maxtcount As Integer
        Dim x, y, i, j As Integer
        Dim tint As Integer

        If tlog = True Then
            AddLog("")
        End If
        If tlog = True Then
            AddLog("RESET EXTRA AREA MEMORY:")
        End If

        ' The outer loop picks which of the four memory fields tint is read from and written back
        ' to, so each unit is visited four times.
        For i = 0 To 3 'Attack/Followup/Defend/Fallback
            For j = 0 To game.Data.UnitCounter
                ' Only units placed on the map (X above -1) with PreDef of -1 are considered.
                If game.Data.UnitObj(j).X > -1 And game.Data.UnitObj(j).PreDef = -1 Then

                    If GetRegime(game.Data.UnitObj(j).Regime) = GetGameDataTurn() Then 'Only AI units
                        If i = 0 Then tint = game.Data.UnitObj(j).AIAttack
                        If i = 1 Then tint = game.Data.UnitObj(j).AIFollowup
                        If i = 2 Then tint = game.Data.UnitObj(j).AIDefend
                        If i = 3 Then tint = game.Data.UnitObj(j).AIFallback

                        ' Ids at or below RealAreaCount are left untouched; only extra-area ids
                        ' are remapped.
                        If tint > RealAreaCount Then
                            If i = 0 Then
                                If tlog = True Then
                                    AddLog("")
                                    AddLog(Trim(Str(j)) + ", " + game.Data.UnitObj(j).Name + " memory AIAttack is set to attack an extra area")
                                End If
                            End If
                            If i = 1 Then
                                If tlog = True Then
                                    AddLog("")
                                    AddLog(Trim(Str(j)) + ", " + game.Data.UnitObj(j).Name + " memory AIFollowUp is set to attack an extra area")
                                End If
                            End If
                            If i = 2 Then
                                If tlog = True Then
                                    AddLog("")
                                    AddLog(Trim(Str(j)) + ", " + game.Data.UnitObj(j).Name + " memory AIDefend is set to attack an extra area")
                                End If
                            End If
                            If i = 3 Then
                                If tlog = True Then
                                    AddLog("")
                                    AddLog(Trim(Str(j)) + ", " + game.Data.UnitObj(j).Name + " memory AIFallBack is set to attack an extra area")
                                End If
                            End If

                            ' Reallocating clears the counts so each unit and memory field gets a
                            ' fresh tally.
                            ReDim tcount(AreaCount)
                            For x = 0 To game.Data.MapObj(0).MapWidth
                                For y = 0 To game.Data.MapObj(0).MapHeight
                                    ' For example, if old id 14 covered five hexes now in area 12
                                    ' and three in area 13, tcount(12) ends at 5, tcount(13) at 3,
                                    ' and area 12 is chosen.
                                    If AreaMatrixNarrow(x, y) > RealAreaCount Then
                                        If game.Data.RegimeObj(GetGameDataTurn()).OldAINarrow(0).Value(x, y) = tint Then
                                            tcount(AreaMatrixNarrow(x, y)) += 1
                                        End If
                                    End If
                                Next y
                            Next x
                            bestarea = 0
                            maxtcount = 0
                            For area = 0 To AreaCount
                                ' A strict comparison means ties keep the lowest area id. bestarea
                                ' stays 0 when no hex matched.
                                If tcount(area) > maxtcount Then
                                    maxtcount = tcount(area)
                                    bestarea = area
                                End If
                            Next area
                            ' When no hex matched, the memory is cleared to -1 rather than left
                            ' pointing at a stale id.
                            If bestarea > 0 Then
                                If i = 0 Then
                                    game.Data.UnitObj(j).AIAttack = bestarea
                                End If
                                If i = 1 Then
                                    game.Data.UnitObj(j).AIFollowup = bestarea
                                End If
                                If i = 2 Then
                                    game.Data.UnitObj(j).AIDefend = bestarea
                                End If
                                If i = 3 Then
                                    game.Data.UnitObj(j).AIFallback = bestarea
                                End If
                                AddLog(Trim(Str(j)) + ", " + game.Data.UnitObj(j).Name + " has been given area " + GetAreaName(bestarea, True))
                            Else
                                If i = 0 Then
                                    game.Data.UnitObj(j).AIAttack = -1
                                End If
                                If i = 1 Then
                                    game.Data.UnitObj(j).AIFollowup = -1
                                End If
                                If i = 2 Then
                                    game.Data.UnitObj(j).AIDefend = -1
                                End If
                                If i = 3 Then
                                    game.Data.UnitObj(j).AIFallback = -1
                                End If
                                AddLog(Trim(Str(j)) + ", " + game.Data.UnitObj(j).Name + " is set to attack -1")
                            End If
                        End If
                    End If
                End If
            Next j
        Next i

    End Sub

    ''' <summary>
    ''' Each area's value is either 0, when the area's center hex is not held by the AI regime, or
    ''' the smallest distance found, capped at 99.
    ''' </summary>
    Sub MakeDistanceEnemyToArea(tlog As Boolean)
        Dim area As Integer
        ' A unit counts as an enemy presence only when its power exceeds a tenth of this average.
        ' For example, an average of 500 requires power above 50.
        Dim Threshold As Integer = GetAverageEnemyUnitPowerPointsAbsolute()

        Dim k, x, y, x2, y2, MinDist As Integer
        Dim dist As Integer
        Dim j As Integer

        ' The search covers a square of 17 by 17 coordinates around the area center, clipped to
        ' the map edges.
        Dim areasearchrange As Integer = 8

        ' Reallocating resets every entry to 0, so area 0, which the loop skips, always stays 0.
        ReDim AreaClosestEnemy(AreaCount)

        If tlog = True Then
            AddLog("")
        End If
        If tlog = True Then
            AddLog("MAKE DISTANCE ENEMY TO AREA:")
        End If

        For area = 1 To AreaCount 'No neutral areas
            x = AreaCenter(area).x
            y = AreaCenter(area).y

            ' 99 is what the area keeps if no qualifying enemy hex lies within the search square.
            MinDist = 99
            If GetRegime(game.Data.MapObj(0).HexObj(x, y).Regime) <> GetGameDataTurn() Then
                AreaClosestEnemy(area) = 0
            Else
                For x2 = x - areasearchrange To x + areasearchrange
                    For y2 = y - areasearchrange To y + areasearchrange

                        If x2 > -1 And y2 > -1 And x2 <= game.Data.MapObj(0).MapWidth And y2 <= game.Data.MapObj(0).MapHeight Then
                            ' Only hexes not owned by the AI regime are examined for units.
                            If GetRegime(game.Data.MapObj(0).HexObj(x2, y2).Regime) <> GetGameDataTurn() Then
                                If game.Data.MapObj(0).HexObj(x2, y2).UnitCounter > -1 Then
                                    ' j acts as a flag; the scan stops at the first unit strong
                                    ' enough, because one is enough to mark the hex.
                                    j = 0
                                    For k = 0 To game.Data.MapObj(0).HexObj(x2, y2).UnitCounter
                                        If GetUnitPower(game.Data.MapObj(0).HexObj(x2, y2).UnitList(k), False, -1, -1, -1, -1, False, 5.0F, False, False, False) > Threshold / 10 Then
                                            j = 1
                                            Exit For
                                        End If
                                    Next k

                                    If j = 1 Then
                                        dist = game.HandyFunctionsObj.Distance(x, y, 0, x2, y2, 0, 9999)

                                        ' Only the minimum over all qualifying hexes survives, so
                                        ' the nearest one decides the area's value.
                                        If dist < MinDist Then
                                            MinDist = dist
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next y2
                Next x2
                ' The stored value is the nearest qualifying distance or 99; areas not held by the
                ' AI regime were already set to 0 above.
                AreaClosestEnemy(area) = MinDist
                If tlog = True Then
                    AddLog(GetAreaName(area, True) + " => " + Trim(Str(MinDist)))
                End If
            End If
        Next area
    End Sub

End Class
