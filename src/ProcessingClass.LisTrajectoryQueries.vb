' These functions follow a path stored in game.EditObj.TempCameFrom(0), a per-hex grid of
' Coordinate links, and reduce LIS values along it to one number or a yes/no answer. Each walk
' starts at (ox, oy) and follows each hex's link until it reaches a link whose onmap is False.
' They only read the grid, so it must already hold the links when they are called. Index 6 of the
' per-hex LIS arrays is read as the hex's own value, and 0 to 5 as the hex side facing a
' neighbour. LIS_GetUnitBestCoordinate ranks CoordList candidates, either by each hex's own points
' or through LIS_GetLowestPointsOnTrajectory toward a target.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class ProcessingClass

    ''' <summary>
    ''' Returns the chosen candidate with onmap set True, or the (-1, -1) coordinate with onmap
    ''' False when CL is Nothing or nothing qualifies. Candidates are ranked by data2 first, and
    ''' then by LIS points. data1 is only used by the distance fallback in the non-trajectory
    ''' branch.
    ''' </summary>
    Public Function LIS_GetUnitBestCoordinate(ByVal CL As CoordList, ByVal lisPtsNeeded As Integer, Optional ByVal lowestOnTrajectCheck As Boolean = False, Optional ByVal shqX As Integer = -1, Optional ByVal shqY As Integer = -1) As Coordinate
        Dim dejavufound As Boolean
        Dim verif As Boolean
        Dim i As Integer
        Dim counterZ As Integer
        Dim airMalus As Integer

        dejavufound = True

        Dim closestDistance As Integer = 9999999
        Dim closestPoints As Integer = 0
        Dim closestPointsLIN As Integer = 0
        Dim coordOUT As Coordinate
        Dim lowestTrajPts As Integer
        Dim thisOneAllowsAirMove As Boolean

        'default as a null coord
        coordOUT.x = -1
        coordOUT.y = -1
        coordOUT.onmap = False

        ' Raising 0 or negative requests to 1 means every pick needs at least one point, and the
        ' fallback passes below never run for such a request.
        If lisPtsNeeded < 1 Then
            lisPtsNeeded = 1
        End If

        Dim airAllowed As Boolean = game.EventRelatedObj.Helper_AirEnabled()


        If IsNothing(CL) Then
            Return coordOUT
        End If

        ' AI regimes always use the hex-only ranking, even when the caller asked for the
        ' trajectory check.
        If lowestOnTrajectCheck = True Then
            If game.Data.RegimeObj(game.Data.Turn).AI = True Then
                lowestOnTrajectCheck = False
            End If
        End If

        If lowestOnTrajectCheck = False Then
            'find coord closest to origin with most LIS point potential (not actually verified)
            For counterZ = 0 To CL.counter
                ' The loop runs from 0 to CL.counter inclusive, so counter is the last used index.
                ' A counter of -1 means no candidates and gives the null result.
                If game.Data.MapObj(0).HexObj(CL.coord(counterZ).x, CL.coord(counterZ).y).LISpoints(6) >= lisPtsNeeded Then
                    ' Example: A (data2 3, 5 pts), B (data2 3, 8 pts) and C (data2 2, 20 pts) all
                    ' meet the need. B wins, because data2 decides before points and C's higher
                    ' points never count. On a full tie the earlier entry stays.
                    If CL.coord(counterZ).data2 > closestPointsLIN Or (CL.coord(counterZ).data2 = closestPointsLIN And game.Data.MapObj(0).HexObj(CL.coord(counterZ).x, CL.coord(counterZ).y).LISpoints(6) > closestPoints) Then

                        ' data1 of the winner is recorded here. The fallback only runs when this
                        ' pass picked nothing, and then closestDistance is still 9999999.
                        closestDistance = CL.coord(counterZ).data1
                        closestPointsLIN = CL.coord(counterZ).data2
                        closestPoints = game.Data.MapObj(0).HexObj(CL.coord(counterZ).x, CL.coord(counterZ).y).LISpoints(6)
                        coordOUT = CL.coord(counterZ)
                        coordOUT.onmap = True
                    End If
                End If
            Next
            'find coord closest to origin with minimal LIS total (not actually verified)
            If coordOUT.onmap = False And lisPtsNeeded > 1 Then
                ' This runs when no hex met a requirement above 1. It takes any hex with at least
                ' 1 point and keeps the smallest data1. The strict less-than means the first of
                ' equal distances wins.
                For counterZ = 0 To CL.counter
                    If game.Data.MapObj(0).HexObj(CL.coord(counterZ).x, CL.coord(counterZ).y).LISpoints(6) >= 1 Then
                        If CL.coord(counterZ).data1 < closestDistance Then
                            closestDistance = CL.coord(counterZ).data1
                            coordOUT = CL.coord(counterZ)
                            coordOUT.onmap = True
                        End If
                    End If
                Next
            End If
        Else 'find coord with best on-trajectory path
            ' Each candidate's score is the minimum LIS from that candidate's path toward (shqX,
            ' shqY). verifyTargetReached is passed True, so a path that never reaches the target
            ' scores -1 and can never meet a need of at least 1.
            For counterZ = 0 To CL.counter
                lowestTrajPts = LIS_GetLowestPointsOnTrajectory(CL.coord(counterZ).x, CL.coord(counterZ).y, shqX, shqY, True)
                If lowestTrajPts >= lisPtsNeeded Then
                    If CL.coord(counterZ).data2 > closestPointsLIN Or (CL.coord(counterZ).data2 = closestPointsLIN And lowestTrajPts > closestPoints) Then

                        closestDistance = CL.coord(counterZ).data1
                        closestPointsLIN = CL.coord(counterZ).data2
                        closestPoints = lowestTrajPts
                        airMalus = 0
                        If game.EditObj.TempCameFrom(0).Value(CL.coord(counterZ).x, CL.coord(counterZ).y).data2 > 0 Then
                            If game.EditObj.TempCameFrom(0).Value(CL.coord(counterZ).x, CL.coord(counterZ).y).data2 < 999 Then
                                airMalus = 1
                            End If
                        End If
                        coordOUT = CL.coord(counterZ)
                        coordOUT.onmap = True
                    End If
                End If
            Next
            'find coord  with minimal LIS total (not actually verified)
            If coordOUT.onmap = False And lisPtsNeeded > 1 Then
                ' This fallback recomputes every trajectory and keeps the data2/points ranking
                ' rather than distance. closestPointsLIN and closestPoints are still 0 here,
                ' because the first pass selected nothing.
                For counterZ = 0 To CL.counter
                    lowestTrajPts = LIS_GetLowestPointsOnTrajectory(CL.coord(counterZ).x, CL.coord(counterZ).y, shqX, shqY, True)
                    If lowestTrajPts >= 1 Then
                        If CL.coord(counterZ).data2 > closestPointsLIN Or (CL.coord(counterZ).data2 = closestPointsLIN And lowestTrajPts > closestPoints) Then
                            closestDistance = CL.coord(counterZ).data1
                            closestPointsLIN = CL.coord(counterZ).data2
                            closestPoints = lowestTrajPts
                            coordOUT = CL.coord(counterZ)
                            coordOUT.onmap = True
                        End If
                    End If
                Next
            End If
        End If


        Return coordOUT


    End Function

    ''' <summary>
    ''' Returns the lowest LIS met while walking from (ox, oy), covering hex values and both sides
    ''' of each crossed edge. It returns -1 after 300 steps, or when verification is on and the
    ''' target never appeared. When origin equals target, it returns the hex's own points at once,
    ''' without target verification.
    ''' </summary>
    Public Function LIS_GetLowestPointsOnTrajectory(ByVal ox As Integer, ByVal oy As Integer, ByVal tarX As Integer, ByVal tarY As Integer, Optional ByVal verifyTargetReached As Boolean = False, Optional ByVal navalLisMulti As Integer = 0, Optional ByVal baseWeight As Integer = 1) As Integer
        Dim thisCoord As Coordinate
        Dim nextCoord As Coordinate
        Dim counterZ As Integer
        Dim airMalus As Integer

        Dim firstRun As Boolean = True

        Dim closestPoints As Integer = 9999999
        Dim intendedTargetReached As Boolean = False

        thisCoord.x = ox
        thisCoord.y = oy
        thisCoord.onmap = True

        counterZ = 0


        ' navalLisMulti only acts as a switch: above 1 it quadruples sea-step values by a fixed 4.
        ' Any baseWeight above 1 turns that off.
        If baseWeight > 1 Then
            navalLisMulti = 1
        End If


        ' Data whose Designer value is below 196 never gets the sea quadrupling.
        If CInt(game.Data.Designer) < 196 Then
            navalLisMulti = 1
        End If

        'incase you target your unit to the same hex in which its at...
        If ox = tarX And oy = tarY Then
            'something's weird here... this is fishy!!!
            Return game.Data.MapObj(0).HexObj(ox, oy).LISpoints(6)
        End If

        While thisCoord.onmap = True
            counterZ = counterZ + 1
            ' nextCoord is where the path continues from this hex. When its onmap is False, the
            ' current hex is the end of the path.
            nextCoord = game.EditObj.TempCameFrom(0).Value(thisCoord.x, thisCoord.y)
            If nextCoord.onmap = True Then
                Dim lowestLisTrigraph As Integer
                ' HexFacing minus 1 gives a side index 0 to 5 for a neighbouring step. A result
                ' outside that range, or a link whose data1 is 1 or more, is handled as an air
                ' step.
                Dim thisHexMovedir As Integer = game.HandyFunctionsObj.HexFacing(thisCoord.x, thisCoord.y, 0, nextCoord.x, nextCoord.y, 0) - 1
                Dim nextHexMovedir As Integer
                Dim airTransport As Boolean = False
                If thisHexMovedir >= 0 And thisHexMovedir <= 5 And nextCoord.data1 < 1 Then
                    ' This is the opposite side as seen from the next hex. Example: leaving by
                    ' side 4 gives 7, and 7 - 6 = 1.
                    nextHexMovedir = thisHexMovedir + 3
                    If nextHexMovedir > 5 Then
                        nextHexMovedir -= 6
                    End If
                Else
                    airTransport = True
                    ' An air step takes its value from the air bridge, passing the next hex first
                    ' and then this hex. Edge sides are skipped for this step, but the hex values
                    ' below still count.
                    lowestLisTrigraph = game.HandyFunctionsObj.Air_getLisFromAirBridge(nextCoord.x, nextCoord.y, thisCoord.x, thisCoord.y)
                    If lowestLisTrigraph < closestPoints Then
                        closestPoints = lowestLisTrigraph
                    End If
                End If
                ' The origin's own value is read only on the first step. Every later hex is read
                ' once, as nextCoord of the step before it.
                If firstRun = True Then
                    ' Quadrupling applies when either end of the step is sea. Example: with
                    ' navalLisMulti 2, a 5-point sea hex counts as 20.
                    If navalLisMulti > 1 And (game.HandyFunctionsObj.IsHexSea(thisCoord.x, thisCoord.y, 0) Or game.HandyFunctionsObj.IsHexSea(nextCoord.x, nextCoord.y, 0)) Then
                        If (game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LISpoints(6) * 4) < closestPoints Then
                            closestPoints = game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LISpoints(6) * 4
                        End If
                    Else
                        If game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LISpoints(6) < closestPoints Then
                            closestPoints = game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LISpoints(6)
                        End If
                    End If
                End If

                'check now for lowest trajectory
                If airTransport = False Then
                    ' Both faces of the crossed edge are checked: this hex's exit side and the
                    ' next hex's entry side.
                    If navalLisMulti > 1 And (game.HandyFunctionsObj.IsHexSea(thisCoord.x, thisCoord.y, 0) Or game.HandyFunctionsObj.IsHexSea(nextCoord.x, nextCoord.y, 0)) Then
                        If (game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LISpoints(thisHexMovedir) * 4) < closestPoints Then
                            closestPoints = game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LISpoints(thisHexMovedir) * 4
                        End If
                        If (game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LISpoints(nextHexMovedir) * 4) < closestPoints Then
                            closestPoints = game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LISpoints(nextHexMovedir) * 4
                        End If
                    Else
                        If game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LISpoints(thisHexMovedir) < closestPoints Then
                            closestPoints = game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LISpoints(thisHexMovedir)
                        End If
                        If game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LISpoints(nextHexMovedir) < closestPoints Then
                            closestPoints = game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LISpoints(nextHexMovedir)
                        End If
                    End If
                End If

                If navalLisMulti > 1 And (game.HandyFunctionsObj.IsHexSea(thisCoord.x, thisCoord.y, 0) Or game.HandyFunctionsObj.IsHexSea(nextCoord.x, nextCoord.y, 0)) Then
                    If (game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LISpoints(6) * 4) < closestPoints Then
                        closestPoints = game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LISpoints(6) * 4
                    End If
                Else
                    If game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LISpoints(6) < closestPoints Then
                        closestPoints = game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LISpoints(6)
                    End If
                End If


                firstRun = False

                thisCoord = nextCoord

                ' The target only has to appear somewhere after the origin. The walk still
                ' continues past it to the end of the path.
                If thisCoord.x = tarX And thisCoord.y = tarY Then
                    intendedTargetReached = True
                End If
            Else
                If thisCoord.x = tarX And thisCoord.y = tarY Then
                    intendedTargetReached = True
                End If

                ' When the origin has no link at all, its own points are the result, because
                ' nothing else was read.
                If ox = thisCoord.x And oy = thisCoord.y And firstRun = True Then  ' only one coord on trajectory
                    closestPoints = game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LISpoints(6)
                End If
                Exit While
            End If
            ' This caps the walk at 300 steps, so a link grid that loops back cannot run forever.
            ' Hitting the cap reports -1 whatever was found.
            If counterZ > 299 Then
                counterZ = counterZ
                closestPoints = -1
                Exit While
            End If
        End While

        ' A sentinel that was never lowered is reported as 0.
        If closestPoints >= 9999999 Then
            closestPoints = 0
        End If

        ' Verification overrides any found minimum with -1 when the target hex never appeared on
        ' the path.
        If verifyTargetReached = True And intendedTargetReached = False Then
            closestPoints = -1
        End If
        Return closestPoints
    End Function
    ''' <summary>
    ''' Returns True at the first step that the lowest-points walk would treat as an air step: a
    ''' non-neighbour facing, or a link with data1 above 0. Otherwise it returns False at the end of
    ''' the path. There is no step cap here, and the target arguments do not affect the result.
    ''' </summary>
    Public Function LIS_HasAirBridgeOnTrajectory(ByVal ox As Integer, ByVal oy As Integer, ByVal tarX As Integer, ByVal tarY As Integer, Optional ByVal verifyTargetReached As Boolean = False) As Boolean
        Dim thisCoord As Coordinate
        Dim nextCoord As Coordinate
        Dim airMalus As Integer

        Dim firstRun As Boolean = True

        Dim closestPoints As Integer = 9999999
        Dim intendedTargetReached As Boolean = False

        thisCoord.x = ox
        thisCoord.y = oy
        thisCoord.onmap = True

        While thisCoord.onmap = True
            nextCoord = game.EditObj.TempCameFrom(0).Value(thisCoord.x, thisCoord.y)
            ' Only steps are inspected, so a path consisting of the origin alone returns False.
            If nextCoord.onmap = True Then
                Dim thisHexMovedir As Integer = game.HandyFunctionsObj.HexFacing(thisCoord.x, thisCoord.y, 0, nextCoord.x, nextCoord.y, 0) - 1
                If thisHexMovedir >= 0 And thisHexMovedir <= 5 Then
                    If nextCoord.data1 > 0 Then
                        Return True
                    End If
                Else
                    Return True
                End If
                thisCoord = nextCoord
            Else
                Exit While
            End If
        End While
        Return False
    End Function

    ''' <summary>
    ''' Tests the landscape type of each hex that has an outgoing link. The final hex is never
    ''' tested, so for path A, B, C with only C at sea, the result is False.
    ''' </summary>
    Public Function LIS_HasSeaHexOnTrajectory(ByVal ox As Integer, ByVal oy As Integer, ByVal tarX As Integer, ByVal tarY As Integer, Optional ByVal verifyTargetReached As Boolean = False) As Boolean
        Dim thisCoord As Coordinate
        Dim nextCoord As Coordinate
        Dim airMalus As Integer

        Dim firstRun As Boolean = True

        Dim closestPoints As Integer = 9999999
        Dim intendedTargetReached As Boolean = False

        thisCoord.x = ox
        thisCoord.y = oy
        thisCoord.onmap = True

        While thisCoord.onmap = True
            nextCoord = game.EditObj.TempCameFrom(0).Value(thisCoord.x, thisCoord.y)
            If nextCoord.onmap = True Then
                Dim thisHexMovedir As Integer = game.HandyFunctionsObj.HexFacing(thisCoord.x, thisCoord.y, 0, nextCoord.x, nextCoord.y, 0) - 1
                ' This reads LandscapeTypeObj directly instead of calling IsHexSea, as the
                ' lowest-points walk does.
                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LandscapeType).IsSea = True Then
                    Return True
                End If
                thisCoord = nextCoord
            Else
                Exit While
            End If
        End While
        Return False
    End Function

    ''' <summary>
    ''' True for item numbers 16 through 20 and for 22; every other number, including 21, is False.
    ''' </summary>
    Public Function IsItemMaximizer(ByVal itemNr As Integer) As Boolean
        If itemNr >= 16 And itemNr <= 20 Then
            Return True
        End If
        If itemNr = 22 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same walk as LIS_GetLowestPointsOnTrajectory, but it reads tempPreviewLIS. It has no sea
    ''' multiplier, no air-step handling and no step cap. Every step is indexed as a neighbour step,
    ''' and the same-hex and verification rules give 0, own value or -1 as there.
    ''' </summary>
    Public Function LIS_GetLowestPointsOnTrajectory_PREVIEW(ByVal ox As Integer, ByVal oy As Integer, ByVal tarX As Integer, ByVal tarY As Integer, Optional ByVal verifyTargetReached As Boolean = False) As Integer
        Dim thisCoord As Coordinate
        Dim nextCoord As Coordinate

        Dim firstRun As Boolean = True

        Dim closestPoints As Integer = 9999999
        Dim intendedTargetReached As Boolean = False

        thisCoord.x = ox
        thisCoord.y = oy
        thisCoord.onmap = True

        While thisCoord.onmap = True
            nextCoord = game.EditObj.TempCameFrom(0).Value(thisCoord.x, thisCoord.y)
            If nextCoord.onmap = True Then
                Dim thisHexMovedir As Integer = game.HandyFunctionsObj.HexFacing(thisCoord.x, thisCoord.y, 0, nextCoord.x, nextCoord.y, 0) - 1
                ' The same opposite-side rule applies: direction d plus 3, wrapped below 6.
                Dim nextHexMovedir As Integer = thisHexMovedir + 3
                If nextHexMovedir > 5 Then
                    nextHexMovedir -= 6
                End If
                If firstRun = True And game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).tempPreviewLIS(6) < closestPoints Then
                    closestPoints = game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).tempPreviewLIS(6)
                End If

                'check now for lowest trajectory
                If game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).tempPreviewLIS(thisHexMovedir) < closestPoints Then
                    closestPoints = game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).tempPreviewLIS(thisHexMovedir)
                End If
                If game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).tempPreviewLIS(nextHexMovedir) < closestPoints Then
                    closestPoints = game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).tempPreviewLIS(nextHexMovedir)
                End If

                If game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).tempPreviewLIS(6) < closestPoints Then
                    closestPoints = game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).tempPreviewLIS(6)
                End If


                firstRun = False

                thisCoord = nextCoord

                If thisCoord.x = tarX And thisCoord.y = tarY Then
                    intendedTargetReached = True
                End If
            Else
                If thisCoord.x = tarX And thisCoord.y = tarY Then
                    intendedTargetReached = True
                End If

                ' A lone origin with no link reports its own preview value instead of the 0 the
                ' sentinel would give.
                If ox = thisCoord.x And oy = thisCoord.y And firstRun = True Then  ' only one coord on trajectory
                    closestPoints = game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).tempPreviewLIS(6)
                End If
                Exit While
            End If
        End While

        If closestPoints >= 9999999 Then
            closestPoints = 0
        End If

        If verifyTargetReached = True And intendedTargetReached = False Then
            closestPoints = -1
        End If
        Return closestPoints
    End Function

    ''' <summary>
    ''' The value at each index is LIShistory plus LISpoints, and the minimum is taken over origin,
    ''' edges and hexes along the path. Example: history 3 and points 4 give 7 for that face. There
    ''' is no target check and no step cap.
    ''' </summary>
    Public Function LIS_GetLowestTotalHistoryTrajectory(ByVal ox As Integer, ByVal oy As Integer) As Integer
        Dim thisCoord As Coordinate
        Dim nextCoord As Coordinate
        Dim firstRun As Boolean = True

        Dim closestPoints As Integer = 9999999

        thisCoord.x = ox
        thisCoord.y = oy
        thisCoord.onmap = True

        While thisCoord.onmap = True
            nextCoord = game.EditObj.TempCameFrom(0).Value(thisCoord.x, thisCoord.y)
            If nextCoord.onmap = True Then
                Dim thisHexMovedir As Integer = game.HandyFunctionsObj.HexFacing(thisCoord.x, thisCoord.y, 0, nextCoord.x, nextCoord.y, 0) - 1
                Dim nextHexMovedir As Integer = thisHexMovedir + 3
                If nextHexMovedir > 5 Then
                    nextHexMovedir -= 6
                End If
                ' The origin's hex-wide sum counts only on the first step, as in the other walks.
                If firstRun = True And game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LIShistory(6) + game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LISpoints(6) < closestPoints Then
                    closestPoints = game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LIShistory(6) + game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LISpoints(6)
                End If

                'check now for lowest trajectory
                If game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LIShistory(thisHexMovedir) + game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LISpoints(thisHexMovedir) < closestPoints Then
                    closestPoints = game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LIShistory(thisHexMovedir) + game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LISpoints(thisHexMovedir)
                End If
                If game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LIShistory(nextHexMovedir) + game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LISpoints(nextHexMovedir) < closestPoints Then
                    closestPoints = game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LIShistory(nextHexMovedir) + game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LISpoints(nextHexMovedir)
                End If

                If game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LIShistory(6) + game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LISpoints(6) < closestPoints Then
                    closestPoints = game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LIShistory(6) + game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LISpoints(6)
                End If

                firstRun = False

                thisCoord = nextCoord
            Else
                Exit While
            End If
        End While
        ' When the origin has no link, nothing was read, and the result is 0.
        If closestPoints >= 9999999 Then
            closestPoints = 0
        End If
        Return closestPoints
    End Function

    ''' <summary>
    ''' The value at each index is LIStotalHistory minus LIShistory, and the smallest difference
    ''' along the path is returned. Example: a total of 10 with history 6 gives 4.
    ''' </summary>
    Public Function LIS_GetLowestPotentialPointsOnTrajectory(ByVal ox As Integer, ByVal oy As Integer) As Integer
        Dim thisCoord As Coordinate
        Dim nextCoord As Coordinate
        Dim firstRun As Boolean = True

        Dim closestPoints As Integer = 9999999


        thisCoord.x = ox
        thisCoord.y = oy
        thisCoord.onmap = True

        ' The walk has no step cap, so it relies on the link grid ending in an off-map link.
        While thisCoord.onmap = True
            nextCoord = game.EditObj.TempCameFrom(0).Value(thisCoord.x, thisCoord.y)
            If nextCoord.onmap = True Then
                Dim thisHexMovedir As Integer = game.HandyFunctionsObj.HexFacing(thisCoord.x, thisCoord.y, 0, nextCoord.x, nextCoord.y, 0) - 1
                Dim nextHexMovedir As Integer = thisHexMovedir + 3
                If nextHexMovedir > 5 Then
                    nextHexMovedir -= 6
                End If
                If firstRun = True And game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LIStotalHistory(6) - game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LIShistory(6) < closestPoints Then
                    closestPoints = game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LIStotalHistory(6) - game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LIShistory(6)
                End If

                'check now for lowest trajectory
                If game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LIStotalHistory(thisHexMovedir) - game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LIShistory(thisHexMovedir) < closestPoints Then
                    closestPoints = game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LIStotalHistory(thisHexMovedir) - game.Data.MapObj(0).HexObj(thisCoord.x, thisCoord.y).LIShistory(thisHexMovedir)
                End If
                If game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LIStotalHistory(nextHexMovedir) - game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LIShistory(nextHexMovedir) < closestPoints Then
                    closestPoints = game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LIStotalHistory(nextHexMovedir) - game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LIShistory(nextHexMovedir)
                End If

                If game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LIStotalHistory(6) - game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LIShistory(6) < closestPoints Then
                    closestPoints = game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LIStotalHistory(6) - game.Data.MapObj(0).HexObj(nextCoord.x, nextCoord.y).LIShistory(6)
                End If

                firstRun = False

                thisCoord = nextCoord
            Else
                Exit While
            End If
        End While

        ' The sentinel is not reset here, so an origin without a link returns 9999999 rather than
        ' 0.
        Return closestPoints
    End Function

End Class
