Option Strict Off
Option Explicit On

Imports System.Math

Partial Public Class ProcessingClass

    Public Sub LIS_AddOrganicPointsToTrajectory(ByVal ox As Integer, ByVal oy As Integer, ByVal pts As Integer, ByVal percentageWholeTrajectory As Integer, ByVal unr As Integer)
        'pakt de LIS trajectory van de organische LIS troepen en kopieert die.

        Dim i As Integer
        Dim cf As Coordinate
        Dim mycoord As Coordinate
        Dim first As Boolean = False
        Dim isfirst As Boolean = True
        Dim facing As Integer                   'de richting van LIS points naar de Origin (van waaruit de units bewogen wordt)
        Dim facingNext As Integer               'idem maar dan van Origin naar destination
        Dim data As Integer
        Dim index As Integer
        Dim mypercentage As Integer
        Dim newpercentage As Integer
        Dim nextpercentage As Integer
        Dim mylisvalue As Integer
        Dim addlisvalue As Integer

        Dim startSearchID As Integer
        Dim simcounter As Integer

        ' Both lookups must find the origin in the unit's coordinate lists, or nothing is added.
        startSearchID = game.Data.UnitObj(unr).tempComplexCoords.FindSlot(ox, oy, 0)
        index = game.Data.UnitObj(unr).tempCoords.FindSlot(ox, oy, 0)
        If startSearchID = -1 Then Exit Sub
        If index = -1 Then Exit Sub

        Dim helpList As New CoordList

        ' The stored path is copied in reverse, and the origin is appended last with its own share
        ' from tempCoords.
        For i = game.Data.UnitObj(unr).tempComplexCoords.coordList(startSearchID).counter To 0 Step -1
            helpList.AddCoord(game.Data.UnitObj(unr).tempComplexCoords.coordList(startSearchID).coord(i).x, game.Data.UnitObj(unr).tempComplexCoords.coordList(startSearchID).coord(i).y, game.Data.UnitObj(unr).tempComplexCoords.coordList(startSearchID).coord(i).map, game.Data.UnitObj(unr).tempComplexCoords.coordList(startSearchID).coord(i).data1, game.Data.UnitObj(unr).tempComplexCoords.coordList(startSearchID).coord(i).data2)
        Next i
        helpList.AddCoord(ox, oy, 0, 0, game.Data.UnitObj(unr).tempCoords.coord(index).data2)

        ' Only data2 is swapped end for end, while x and y keep their order, so each hex gets the
        ' share stored for it in the direction of travel. With counter 5 the pairs are (0,5),
        ' (1,4) and (2,3). With counter 4 the middle entry swaps with itself.
        For i = 0 To Floor(helpList.counter / 2)      'in de helpList draaien alle data2 waardes om
            simcounter = helpList.counter - i
            data = helpList.coord(i).data2
            helpList.coord(i).data2 = helpList.coord(simcounter).data2
            helpList.coord(simcounter).data2 = data
        Next i

        mypercentage = percentageWholeTrajectory 'de percentage geeft aan hoeveel van het totaal in deze unit zit, (of was)
        cf.x = helpList.coord(0).x
        cf.y = helpList.coord(0).y
        cf.map = 0
        cf.onmap = True

        If game.Data.Turn = 2 Then
            i = i
        End If

        For i = 1 To helpList.counter               'de cf.x , cf.y, mypercentage en cf.onmap zijn van de vorige hex en alle rest is van de huidige hex
            mycoord = helpList.coord(i)
            nextpercentage = mycoord.data2
            ' Spreading stops at the first coordinate not on the map. Hexes after it keep their
            ' values.
            If Not mycoord.onmap Then Exit For

            ' HexFacing is shifted down by one, so the six sides are slots 0 to 5. Slot 6 is kept
            ' for points standing on the hex itself.
            facing = game.HandyFunctionsObj.HexFacing(cf.x, cf.y, 0, mycoord.x, mycoord.y, 0) - 1
            ' This is the opposite side of the same edge, (facing + 3) mod 6. For example, facing
            ' 4 gives 1.
            facingNext = facing + 3
            If facingNext > 5 Then facingNext -= 6

            'first checken of LIS points uberhaupt wel hier naartoe zijn gegaan
            If isfirst Then
                mylisvalue = game.Data.MapObj(0).HexObj(cf.x, cf.y).LISorganic(6) * game.Data.MapObj(0).HexObj(cf.x, cf.y).LISorganicPercentage(6)
                addlisvalue = pts * mypercentage
                ' This is a weighted average of the stored share and the added share. For example,
                ' 10 points at 40 plus 5 points at 70 gives (400 + 350) / 15 = 50. The result goes
                ' into an Integer, so a fractional share is rounded.
                newpercentage = (mylisvalue + addlisvalue) / (pts + game.Data.MapObj(0).HexObj(cf.x, cf.y).LISorganic(6))

                'hex al bezocht geweest:
                game.Data.MapObj(0).HexObj(cf.x, cf.y).LISorganicPercentage(6) = newpercentage
                game.Data.MapObj(0).HexObj(cf.x, cf.y).LISorganic(6) += pts
            End If

            mylisvalue = game.Data.MapObj(0).HexObj(cf.x, cf.y).LISorganic(facing) * game.Data.MapObj(0).HexObj(cf.x, cf.y).LISorganicPercentage(facing)
            addlisvalue = pts * mypercentage
            newpercentage = (mylisvalue + addlisvalue) / (pts + game.Data.MapObj(0).HexObj(cf.x, cf.y).LISorganic(facing))
            game.Data.MapObj(0).HexObj(cf.x, cf.y).LISorganicPercentage(facing) = newpercentage
            game.Data.MapObj(0).HexObj(cf.x, cf.y).LISorganic(facing) += pts

            'mylisvalue = 0 maar er is kans dat addlisvalue ook 0 is.
            'data(facingNext) kan best wezen omdat je de point meetelt vanaf de hex waar je heenging.
            mylisvalue = game.Data.MapObj(0).HexObj(mycoord.x, mycoord.y).LISorganic(facingNext) * game.Data.MapObj(0).HexObj(mycoord.x, mycoord.y).LISorganicPercentage(facingNext)
            addlisvalue = pts * mypercentage
            newpercentage = (mylisvalue + addlisvalue) / (pts + game.Data.MapObj(0).HexObj(mycoord.x, mycoord.y).LISorganic(facingNext))
            'hex nog niet bezocht geweest:
            game.Data.MapObj(0).HexObj(mycoord.x, mycoord.y).LISorganicPercentage(facingNext) = newpercentage
            game.Data.MapObj(0).HexObj(mycoord.x, mycoord.y).LISorganic(facingNext) += pts

            'kan best wezen omdat je de point meetelt vanaf de hex waar je uitkomt. 
            'dit is voor naast op je huidige hex staanpunten
            mylisvalue = game.Data.MapObj(0).HexObj(mycoord.x, mycoord.y).LISorganic(6) * game.Data.MapObj(0).HexObj(mycoord.x, mycoord.y).LISorganicPercentage(6)
            ' The destination hex's own slot is weighted with that hex's share (nextpercentage).
            ' The two edge slots use the share of the hex being left.
            addlisvalue = pts * nextpercentage
            newpercentage = (mylisvalue + addlisvalue) / (pts + game.Data.MapObj(0).HexObj(mycoord.x, mycoord.y).LISorganic(6))
            'hex al bezocht geweest:
            game.Data.MapObj(0).HexObj(mycoord.x, mycoord.y).LISorganicPercentage(6) = newpercentage
            game.Data.MapObj(0).HexObj(mycoord.x, mycoord.y).LISorganic(6) += pts

            isfirst = False
            cf = mycoord
            ' The current hex and its share become the previous ones for the next step.
            mypercentage = nextpercentage
        Next i
    End Sub

    Public Function LIS_RemovePointsFromTrajectory(ByVal ox As Integer, ByVal oy As Integer, ByVal pts As Integer, Optional ByVal unrForDam As Integer = -1, Optional ByVal navalCostDivider As Integer = 1, Optional ByVal baseWeight As Integer = 1) As OrderResult
        'het is hetzelfde als de movement, dus MovementCoords heeft dezelfde waardes.

        'foute navalcostdivider, de ingestelde waarde wordt op 1 gezet
        If CInt(game.Data.Designer) < 196 Then navalCostDivider = 1

        ' Only human regimes take the cached path, and baseWeight is always passed on as 1 there.
        If SEuseMidcore And Not game.Data.RegimeObj(game.Data.Turn).AI And CInt(Val(game.Data.Designer)) >= 190 Then
            Return LIS_RemovePointsFromTrajectoryMIDCORE(ox, oy, pts, unrForDam, navalCostDivider, 1)
        End If
        ' After one call through this path, SEuseMidcore stays off until something sets it again.
        SEuseMidcore = False

        Dim cf As Coordinate
        Dim mycoord As Coordinate
        Dim first As Boolean = False
        Dim isfirst As Boolean = True
        Dim facing As Integer                   'de richting van LIS points naar de Origin (van waaruit de units bewogen wordt)
        Dim facingNext As Integer               'idem maar dan van Origin naar destination

        Dim unitdam As Boolean = False
        Dim success As Boolean
        Dim totalDamage As Integer = 0
        Dim result As New OrderResult
        result.OK = False
        result.Data = 0
        ' Zero or negative points change nothing and return OK false with no damage.
        If pts <= 0 Then Return result

        cf.x = ox
        cf.y = oy
        cf.onmap = True

        While cf.onmap
            ' The path is walked backwards through TempCameFrom from the given hex until an
            ' off-map coordinate is reached. The value is read again on every step, so it must
            ' hold the path that was just moved.
            mycoord = game.EditObj.TempCameFrom(0).Value(cf.x, cf.y)							'cameFrom wordt steeds bijgepast!
            If Not mycoord.onmap Then Exit While

            'first checken of LIS points uberhaupt wel hier naartoe zijn gegaan
            facing = game.HandyFunctionsObj.HexFacing(cf.x, cf.y, 0, mycoord.x, mycoord.y, 0) - 1
            unitdam = False
            ' A step counts as a normal neighbour step only when the facing is a real side (0 to
            ' 5) and data1 is below 1. Anything else is handled as an air bridge. Such a step
            ' touches no edge slots, only the destination's own slot.
            If facing >= 0 And facing <= 5 And mycoord.data1 < 1 Then
                facingNext = facing + 3
                If facingNext > 5 Then facingNext -= 6
            Else
                'we zijn uit de directe hexen van de unitlocation wanneer het begint te falen!
                unitdam = True

                If unrForDam > -1 Then
                    'als ie van LIS trajectory af moet gehaald worden, kunnen we ook damage toewijzen.
                    Dim myDam As Integer = game.HandyFunctionsObj.Air_GetDamForAirBridge(mycoord.x, mycoord.y, cf.x, cf.y)        'let op: zelfde directie van steps zoals omgekeerd van LIS flow (dus eerst origin en dan destination hex).
                    Call game.HandyFunctionsObj.Air_applyDamToUnit(unrForDam, myDam)
                    If totalDamage > 0 Then
                        ' Damage is combined as percentages of what is left, not summed. For
                        ' example, 30 then 20 gives 30 + 70 * 20 / 100 = 44. While every step
                        ' deals at most 100, the total stays at or below 100.
                        totalDamage += CInt((100 - totalDamage) * myDam / 100)
                    Else
                        totalDamage += myDam
                    End If
                End If

                'voor een naval was unitdam tot nu toe nooit gezet, er werd nooit damage op gezet. 
                success = game.HandyFunctionsObj.Air_removeLisFromAirBridge(mycoord.x, mycoord.y, cf.x, cf.y, pts)
                ' A successful removal from the air bridge alone is enough to report OK.
                If success Then first = True
            End If

            Dim myValue3 As Integer
            Dim fromOwnAmount As Integer
            Dim fromSideAmount As Integer
            Dim toSideAmount As Integer
            Dim chanceRoll As Integer ' = pts

            myValue3 = pts

            Dim cfIsSea As Boolean = game.HandyFunctionsObj.IsHexSea(cf.x, cf.y, 0)
            Dim mycoordIsSea As Boolean = game.HandyFunctionsObj.IsHexSea(mycoord.x, mycoord.y, 0)
            If navalCostDivider > 1 And baseWeight <= 1 Then			'de kost is afhankelijk van baseweight
                ' The naval cost is pts divided by the divider, rounded down. A remainder of 1, 2
                ' or 3 adds one more point with a 25, 50 or 75 percent chance. For example, pts 7
                ' with divider 4 gives 1, and 2 with a 75 percent chance. Remainders of 4 or more
                ' never add a point.
                myValue3 = Floor(pts / navalCostDivider)
                If pts Mod navalCostDivider = 2 - 1 Then
                    chanceRoll = RandyNumber.Next(0, 100)
                    If chanceRoll < 25 Then
                        myValue3 += 1
                    End If
                ElseIf pts Mod navalCostDivider = 3 - 1 Then
                    chanceRoll = RandyNumber.Next(0, 100)
                    If chanceRoll < 50 Then
                        myValue3 += 1
                    End If
                ElseIf pts Mod navalCostDivider = 4 - 1 Then
                    chanceRoll = RandyNumber.Next(0, 100)
                    If chanceRoll < 75 Then
                        myValue3 += 1
                    End If
                End If
            End If
            'als de basecost 1 was, deze aanpassing
            If Not cfIsSea And mycoordIsSea Then						'van land naar sea
                fromOwnAmount = myValue3
                fromSideAmount = myValue3
                toSideAmount = myValue3
                myValue3 = myValue3
            ElseIf cfIsSea And mycoordIsSea Then						'van sea naar sea, alles mee.
                fromOwnAmount = myValue3
                fromSideAmount = myValue3
                toSideAmount = myValue3
            ElseIf cfIsSea And Not mycoordIsSea Then					'van sea naar land, alles kan mee de richting op.
                fromOwnAmount = myValue3
                fromSideAmount = myValue3
                toSideAmount = myValue3
            Else                                                        'van land naar land, alles kan mee.
                fromOwnAmount = pts
                fromSideAmount = pts
                toSideAmount = pts
                myValue3 = pts
            End If

            ' Every amount removed from LISpoints here is added to the same slot of LIShistory
            ' below. The two blocks must stay paired.
            If isfirst Then game.Data.MapObj(0).HexObj(cf.x, cf.y).LISpoints(6) -= fromOwnAmount
            If Not unitdam Then game.Data.MapObj(0).HexObj(cf.x, cf.y).LISpoints(facing) -= fromSideAmount
            If Not unitdam Then game.Data.MapObj(0).HexObj(mycoord.x, mycoord.y).LISpoints(facingNext) -= toSideAmount
            game.Data.MapObj(0).HexObj(mycoord.x, mycoord.y).LISpoints(6) -= myValue3   'kan best zijn dat dit waarden zijn van de hex waar je uitkomt (voor waarden > grenzend op huidige pos)

            If isfirst Then game.Data.MapObj(0).HexObj(cf.x, cf.y).LIShistory(6) += fromOwnAmount
            If Not unitdam Then game.Data.MapObj(0).HexObj(cf.x, cf.y).LIShistory(facing) += fromSideAmount
            If Not unitdam Then game.Data.MapObj(0).HexObj(mycoord.x, mycoord.y).LIShistory(facingNext) += toSideAmount
            game.Data.MapObj(0).HexObj(mycoord.x, mycoord.y).LIShistory(6) += myValue3  'kan best zijn dat dit waarden zijn van de hex waar je uitkomt (voor waarden > grenzend op huidige pos)


            ' OK is reported as soon as any slot touched on this step drops to zero or below.
            If isfirst And game.Data.MapObj(0).HexObj(cf.x, cf.y).LISpoints(6) <= 0 Then first = True       'als er niet genoeg punten waren om uberhaupt een stap te veroorzaken.
            If Not unitdam AndAlso game.Data.MapObj(0).HexObj(cf.x, cf.y).LISpoints(facing) <= 0 Then first = True       'als er niet genoeg punten waren om uberhaupt een stap te veroorzaken.
            If Not unitdam AndAlso game.Data.MapObj(0).HexObj(mycoord.x, mycoord.y).LISpoints(facingNext) <= 0 Then first = True       'als er niet genoeg punten waren om uberhaupt een stap te veroorzaken.
            If game.Data.MapObj(0).HexObj(mycoord.x, mycoord.y).LISpoints(6) <= 0 Then first = True       'als er niet genoeg punten waren om uberhaupt een stap te veroorzaken.

            isfirst = False       'deze is off voor de eerste hex
            cf = mycoord
        End While

        result = New OrderResult
        result.OK = first
        result.Data = totalDamage
        Return result

    End Function

    Public Function LIS_RemovePointsFromTrajectoryMIDCORE(ByVal ox As Integer, ByVal oy As Integer, ByVal pts As Integer, Optional ByVal unrForDam As Integer = -1, Optional ByVal navalCostDivider As Integer = 0, Optional ByVal baseWeight As Integer = 1) As OrderResult
        'het is hetzelfde als de movement, dus MovementCoords heeft dezelfde waardes.
        'deze versie is enkel bedoeld voor de non-AI.

        Dim cf As Coordinate
        Dim mycoord As Coordinate
        Dim ind As Integer
        Dim gx As Integer
        Dim gy As Integer
        Dim gz As Integer
        Dim first As Boolean = False
        Dim isfirst As Boolean = True
        Dim facing As Integer                   'de richting van LIS points naar de Origin (van waaruit de units bewogen wordt)
        Dim facingNext As Integer               'idem maar dan van Origin naar destination

        Dim unitdam As Boolean = False
        Dim success As Boolean
        Dim totalDamage As Integer = 0
        Dim result As OrderResult
        Dim storedShare As Integer
        Dim i2 As Long
        Dim i3 As Long
        Dim pathSrcKey As Long
        Dim srcKey As Integer
        Dim rowSrcKey As Integer
        Dim wholePoints As Integer
        Dim i9 As Long
        Dim runnr As Integer
        Dim val1 As Integer
        Dim val2 As Integer
        Dim lisLogListId As Integer        'stringlist id
        Dim rowType As Integer
        Dim cachedRowType As Integer
        Dim num1 As Integer
        Dim i10 As Long
        Dim newpercentage As Single
        Dim dummy As Single
        Dim cacheLog As SimpleListLONG
        Dim fid As Integer
        Dim fnr As Integer
        Dim fw(,,) As Integer
        Dim siz1 As Integer
        Dim siz2 As Integer
        Dim log(,,) As Integer

        Dim counter As Integer
        Dim extraPointThreshold As Integer

        lisLogListId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 505, 0, 0))

        'cache
        If Not cacheMidSet Then
            cacheMidSet = True
            ReDim cacheMidHex(game.Data.MapObj(0).MapWidth + 1, game.Data.MapObj(0).MapHeight + 1, 9)
            cacheMidSourceCounter = -1

            ReDim cacheMidSourceId(1)
            ReDim cacheMidSourceHex(1)

            ReDim cacheMidLogInt(game.Data.StringListObj(lisLogListId).Length + 1, 10)
            ReDim cacheMidLogLong(game.Data.StringListObj(lisLogListId).Length + 1, 10)
            For runnr = 0 To game.Data.StringListObj(lisLogListId).Length
                rowType = Val(game.Data.StringListObj(lisLogListId).Data(runnr, 2))
                ' Only rows of type 1 or 2 (column 2) are indexed per hex. Columns 0 and 1 are the
                ' hex and column 3 is the slot, which must lie within 0 to 9.
                If rowType = 2 Or rowType = 1 Then
                    'log
                    For ind = 0 To 9
                        If ind < 8 Then
                            cacheMidLogInt(runnr, ind) = Val(game.Data.StringListObj(lisLogListId).Data(runnr, ind))
                        Else
                            cacheMidLogLong(runnr, ind) = CLng(Val(game.Data.StringListObj(lisLogListId).Data(runnr, ind)))
                        End If
                    Next ind
                    gx = Val(game.Data.StringListObj(lisLogListId).Data(runnr, 0))
                    gy = Val(game.Data.StringListObj(lisLogListId).Data(runnr, 1))
                    gz = Val(game.Data.StringListObj(lisLogListId).Data(runnr, 3))

                    If IsNothing(cacheMidHex(gx, gy, gz)) Then
                        cacheMidHex(gx, gy, gz) = New SimpleList
                    End If
                    cacheMidHex(gx, gy, gz).Add(runnr, 1, 0, 0, 0, 0, 0, True, False)
                End If
            Next runnr

            cacheLog = New SimpleListLONG
            For runnr = 0 To game.Data.StringListObj(lisLogListId).Length
                rowType = Val(game.Data.StringListObj(lisLogListId).Data(runnr, 2))
                If rowType = 2 Or rowType = 1 Or rowType = 4 Then

                    num1 = cacheMidLogInt(runnr, 6)
                    val2 = cacheMidLogInt(runnr, 5)
                    val1 = cacheMidLogInt(runnr, 7)
                    i9 = cacheMidLogLong(runnr, 8) * 100000
                    i10 = cacheMidLogLong(runnr, 9)
                    If i9 > 0 And i10 > 0 Then     'only lis points have influence.
                        i9 = (i9 * pts) / game.Data.MapObj(0).HexObj(cf.x, cf.y).LIStotalHistory(facing)
                        ' The key packs columns 7, 5, 6 and column 9 divided by 100 into one
                        ' number. For example, 2, 3, 4 and 12345 give 2003004 * 1000 + 123 =
                        ' 2003004123. Rows with equal keys are treated as one source.
                        srcKey = (val1 * 1000000) + (val2 * 1000) + num1
                        srcKey = (srcKey * 1000) + (i10 \ 100)  '5 decimale plaats spaart 3 nullen uit betere orde resulataat te hebben

                        fnr = cacheLog.FindNr(srcKey, -1, -1, -1, -1, -1)
                        i10 = i10 * 100000
                        If fnr = -1 Then
                            'not present yet
                            cacheLog.Add(srcKey, 1, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If


                End If
            Next runnr

            ' For each distinct key, this records every row of type 1, 2 or 4 sharing it. The
            ' spread step below uses these rows to reach hexes off the path.
            If cacheLog.Counter > -1 Then
                'not empty
                cacheMidSourceCounter = cacheLog.Counter
                ReDim cacheMidSourceId(cacheLog.Counter + 1)
                ReDim cacheMidSourceHex(cacheLog.Counter + 1)
                For fid = 0 To cacheLog.Counter
                    srcKey = cacheLog.Id(fid)
                    cacheMidSourceId(fid) = srcKey
                    cacheMidSourceHex(fid) = New SimpleList
                    For runnr = 0 To game.Data.StringListObj(lisLogListId).Length
                        rowType = Val(game.Data.StringListObj(lisLogListId).Data(runnr, 2))
                        If rowType = 2 Or rowType = 1 Or rowType = 4 Then

                            num1 = cacheMidLogInt(runnr, 6)
                            val2 = cacheMidLogInt(runnr, 5)
                            val1 = cacheMidLogInt(runnr, 7)
                            i9 = cacheMidLogLong(runnr, 8) * 100000
                            i10 = cacheMidLogLong(runnr, 9)
                            If i9 > 0 And i10 > 0 Then     'only lis points have influence.
                                i9 = (i9 * pts) / game.Data.MapObj(0).HexObj(cf.x, cf.y).LIStotalHistory(facing)
                                rowSrcKey = (val1 * 1000000) + (val2 * 1000) + num1
                                rowSrcKey = (rowSrcKey * 1000) + (i10 \ 100)  '5 decimale plaats spaart 3 nullen uit betere orde resulataat te hebben
                                If rowSrcKey = srcKey Then
                                    cacheMidSourceHex(fid).Add(runnr, 1, 0, 0, 0, 0, 0, True, False)
                                End If
                            End If


                        End If
                    Next runnr


                Next fid
            End If


        End If

        If CInt(game.Data.Designer) < 196 Then navalCostDivider = 1

        ' One threshold is drawn per call, and every remainder then gets the same chance of an
        ' extra point. This differs from the fixed 25, 50 and 75 percent in the other path.
        extraPointThreshold = RandyNumber.Next(0, 100)

        result = New OrderResult
        result.OK = False
        result.Data = 0
        If pts <= 0 Then Return result

        cf.x = ox
        cf.y = oy
        cf.onmap = True

        cacheLog = New SimpleListLONG
        siz1 = game.Data.MapObj(0).MapWidth
        siz2 = game.Data.MapObj(0).MapHeight
        ' The log marks every slot this walk already changed directly, so the spread step leaves
        ' those slots alone.
        ReDim log(siz1 + 1, siz2 + 1, 9)

        While cf.onmap
            mycoord = game.EditObj.TempCameFrom(0).Value(cf.x, cf.y)							'cameFrom wordt steeds bijgepast!
            If Not mycoord.onmap Then Exit While

            'first checken of LIS points uberhaupt wel hier naartoe zijn gegaan
            facing = game.HandyFunctionsObj.HexFacing(cf.x, cf.y, 0, mycoord.x, mycoord.y, 0) - 1
            unitdam = False
            If facing >= 0 And facing <= 5 And mycoord.data1 < 1 Then
                facingNext = facing + 3
                If facingNext > 5 Then facingNext -= 6
            Else
                'we zijn uit de directe hexen van de unitlocation wanneer het begint te falen!
                unitdam = True

                If unrForDam > -1 Then
                    'als ie van LIS trajectory af moet gehaald worden, kunnen we ook damage toewijzen.
                    Dim myDam As Integer = game.HandyFunctionsObj.Air_GetDamForAirBridge(mycoord.x, mycoord.y, cf.x, cf.y)        'let op: zelfde directie van steps zoals omgekeerd van LIS flow (dus eerst origin en dan destination hex).
                    Call game.HandyFunctionsObj.Air_applyDamToUnit(unrForDam, myDam)
                    If totalDamage > 0 Then
                        totalDamage += CInt((100 - totalDamage) * myDam / 100)
                    Else
                        totalDamage += myDam
                    End If
                End If

                'voor een naval was unitdam tot nu toe nooit gezet, er werd nooit damage op gezet. 
                success = game.HandyFunctionsObj.Air_removeLisFromAirBridge(mycoord.x, mycoord.y, cf.x, cf.y, pts)
                If success Then first = True
            End If


            Dim myValue3 As Integer
            Dim fromOwnAmount As Integer
            Dim fromSideAmount As Integer
            Dim toSideAmount As Integer

            myValue3 = pts

            Dim cfIsSea As Boolean = game.HandyFunctionsObj.IsHexSea(cf.x, cf.y, 0)
            Dim mycoordIsSea As Boolean = game.HandyFunctionsObj.IsHexSea(mycoord.x, mycoord.y, 0)
            If navalCostDivider > 1 And baseWeight <= 1 Then			'de kost is afhankelijk van baseweight
                myValue3 = Floor(pts / navalCostDivider)
                If pts Mod navalCostDivider = 2 - 1 Then
                    If RandyNumber.Next(0, 100) < extraPointThreshold Then
                        myValue3 += 1
                    End If
                ElseIf pts Mod navalCostDivider = 3 - 1 Then
                    If RandyNumber.Next(0, 100) < extraPointThreshold Then
                        myValue3 += 1
                    End If
                ElseIf pts Mod navalCostDivider = 4 - 1 Then
                    If RandyNumber.Next(0, 100) < extraPointThreshold Then
                        myValue3 += 1
                    End If
                End If
            End If
            'als de basecost 1 was, deze aanpassing
            If Not cfIsSea And mycoordIsSea Then						'van land naar sea
                fromOwnAmount = myValue3
                fromSideAmount = myValue3
                toSideAmount = myValue3
                myValue3 = myValue3
            ElseIf cfIsSea And mycoordIsSea Then						'van sea naar sea, alles mee.
                fromOwnAmount = myValue3
                fromSideAmount = myValue3
                toSideAmount = myValue3
            ElseIf cfIsSea And Not mycoordIsSea Then					'van sea naar land, alles kan mee de richting op.
                fromOwnAmount = myValue3
                fromSideAmount = myValue3
                toSideAmount = myValue3
            Else                                                        'van land naar land, alles kan mee.
                fromOwnAmount = pts
                fromSideAmount = pts
                toSideAmount = pts
                myValue3 = pts
            End If

            If isfirst Then game.Data.MapObj(0).HexObj(cf.x, cf.y).LISpoints(6) -= fromOwnAmount
            If Not unitdam Then game.Data.MapObj(0).HexObj(cf.x, cf.y).LISpoints(facing) -= fromSideAmount
            If Not unitdam Then game.Data.MapObj(0).HexObj(mycoord.x, mycoord.y).LISpoints(facingNext) -= toSideAmount
            game.Data.MapObj(0).HexObj(mycoord.x, mycoord.y).LISpoints(6) -= myValue3   'kan best zijn dat dit waarden zijn van de hex waar je uitkomt (voor waarden > grenzend op huidige pos)

            If isfirst Then game.Data.MapObj(0).HexObj(cf.x, cf.y).LIShistory(6) += fromOwnAmount
            If Not unitdam Then game.Data.MapObj(0).HexObj(cf.x, cf.y).LIShistory(facing) += fromSideAmount
            If Not unitdam Then game.Data.MapObj(0).HexObj(mycoord.x, mycoord.y).LIShistory(facingNext) += toSideAmount
            game.Data.MapObj(0).HexObj(mycoord.x, mycoord.y).LIShistory(6) += myValue3  'kan best zijn dat dit waarden zijn van de hex waar je uitkomt (voor waarden > grenzend op huidige pos)


            If isfirst And game.Data.MapObj(0).HexObj(cf.x, cf.y).LISpoints(6) <= 0 Then first = True       'als er niet genoeg punten waren om uberhaupt een stap te veroorzaken.
            If Not unitdam AndAlso game.Data.MapObj(0).HexObj(cf.x, cf.y).LISpoints(facing) <= 0 Then first = True       'als er niet genoeg punten waren om uberhaupt een stap te veroorzaken.
            If Not unitdam AndAlso game.Data.MapObj(0).HexObj(mycoord.x, mycoord.y).LISpoints(facingNext) <= 0 Then first = True       'als er niet genoeg punten waren om uberhaupt een stap te veroorzaken.
            If game.Data.MapObj(0).HexObj(mycoord.x, mycoord.y).LISpoints(6) <= 0 Then first = True       'als er niet genoeg punten waren om uberhaupt een stap te veroorzaken.


            If isfirst Then log(cf.x, cf.y, 6) = 1
            isfirst = False       'deze is off voor de eerste hex
            If facing > -1 Then log(cf.x, cf.y, facing) = 1
            log(mycoord.x, mycoord.y, 6) = 1
            If facingNext > -1 Then log(mycoord.x, mycoord.y, facingNext) = 1


            'log for destination hex
            If facingNext > -1 Then
                If Not IsNothing(cacheMidHex(mycoord.x, mycoord.y, facingNext)) And cacheMidSet Then
                    For counter = 0 To cacheMidHex(mycoord.x, mycoord.y, facingNext).Counter
                        runnr = cacheMidHex(mycoord.x, mycoord.y, facingNext).Id(counter)
                        num1 = cacheMidLogInt(runnr, 6)
                        val2 = cacheMidLogInt(runnr, 5)
                        val1 = cacheMidLogInt(runnr, 7)
                        i2 = cacheMidLogLong(runnr, 8) * 100000
                        i3 = cacheMidLogLong(runnr, 9)
                        If i2 > 0 And i3 > 0 Then     'only lis points have influence.
                            ' A cached row's share of the removal is scaled by 100000. It equals
                            ' column 8 times pts over the slot's total history. For example, 30 *
                            ' 100000 * 5 / 150 gives 1000000.
                            i2 = (i2 * pts) / game.Data.MapObj(0).HexObj(mycoord.x, mycoord.y).LIStotalHistory(facingNext)
                            pathSrcKey = ((val1 * 1000000) + (val2 * 1000) + num1) * 1000 + (i3 \ 100)  '5 decimale plaats spaart 3 nullen uit betere orde resulataat te hebben
                            storedShare = cacheLog.FindWeight(pathSrcKey, -1, -1, -1, -1, -1)
                            i3 = i3 * 100000
                            If i2 <= 0 Then
                                i2 = i2
                            End If
                            ' Per source key, the entry is added when the key is first seen or
                            ' when this share is larger than the stored value.
                            If storedShare = 0 Then
                                'not present yet
                                cacheLog.Add(pathSrcKey, i2, val2, num1, val1, i2, i3, True, False)
                            ElseIf i2 > storedShare Then
                                cacheLog.Add(pathSrcKey, i2, val2, num1, val1, i2, i3, True, False)
                            End If
                        End If

                    Next counter
                End If
            End If

            'log for source hex
            If facing > -1 Then
                If Not IsNothing(cacheMidHex(cf.x, cf.y, facing)) And cacheMidSet Then
                    For counter = 0 To cacheMidHex(cf.x, cf.y, facing).Counter
                        runnr = cacheMidHex(cf.x, cf.y, facing).Id(counter)
                        num1 = cacheMidLogInt(runnr, 6)
                        val2 = cacheMidLogInt(runnr, 5)
                        val1 = cacheMidLogInt(runnr, 7)
                        i2 = cacheMidLogLong(runnr, 8) * 100000
                        i3 = cacheMidLogLong(runnr, 9)
                        If i2 > 0 And i3 > 0 Then     'only lis points have influence.
                            i2 = (i2 * pts) / game.Data.MapObj(0).HexObj(cf.x, cf.y).LIStotalHistory(facing)
                            pathSrcKey = ((val1 * 1000000) + (val2 * 1000) + num1) * 1000 + (i3 \ 100)  '5 decimale plaats spaart 3 nullen uit betere orde resulataat te hebben
                            storedShare = cacheLog.FindWeight(pathSrcKey, -1, -1, -1, -1, -1)
                            i3 = i3 * 100000
                            If i2 <= 0 Then
                                i2 = i2
                            End If
                            If storedShare = 0 Then
                                'not present yet
                                cacheLog.Add(pathSrcKey, i2, val2, num1, val1, i2, i3, True, False)
                            ElseIf i2 > storedShare Then
                                cacheLog.Add(pathSrcKey, i2, val2, num1, val1, i2, i3, True, False)
                            End If
                        End If

                    Next counter
                End If
            End If



            cf = mycoord
        End While

        ' Each source recorded on the path now spreads a reduction over its other hexes.
        If cacheLog.Counter > -1 And cacheMidSet Then
            'deel cache

            For fid = 0 To cacheLog.Counter
                ' This is cleared for each source, so one source reduces a slot at most once.
                ' Different sources can still each reduce the same slot.
                ReDim fw(siz1 + 1, siz2 + 1, 9)
                If cacheLog.Data4(fid) > 0 Then
                    ' Both stored values carry the same 100000 factor, so dividing each by 100000
                    ' leaves their ratio unchanged.
                    newpercentage = (cacheLog.Data4(fid) / 100000) / (cacheLog.Data5(fid) / 100000)
                    fnr = -1

                    For runnr = 0 To cacheMidSourceCounter
                        If cacheMidSourceId(runnr) = cacheLog.Id(fid) Then
                            fnr = runnr
                        End If
                    Next runnr
                    If fnr > -1 Then

                        For counter = 0 To cacheMidSourceHex(fnr).Counter
                            runnr = cacheMidSourceHex(fnr).Id(counter)
                            cachedRowType = cacheMidLogInt(runnr, 2)
                            gx = cacheMidLogInt(runnr, 0)
                            gy = cacheMidLogInt(runnr, 1)
                            gz = cacheMidLogInt(runnr, 3)
                            If cachedRowType = 4 Then
                                ' Type 4 rows always act on the hex's own slot.
                                gz = 6
                            End If

                            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(gx, gy).LandscapeType).IsSea Then
                                gy = gy
                            End If

                            If log(gx, gy, gz) < 1 And fw(gx, gy, gz) < 1 Then
                                i9 = cacheMidLogLong(runnr, 8)
                                ' Half of column 8 times the ratio is removed, and the fraction
                                ' becomes a chance of one extra point. For example, 30 * 0.25 / 2
                                ' = 3.75 gives 3, and 4 with a 75 percent chance.
                                wholePoints = Floor(i9 * newpercentage / 2)

                                val1 = wholePoints
                                dummy = (i9 * newpercentage / 2) - val1

                                If dummy > 0 Then
                                    If Rnd() < dummy Then val1 += 1
                                End If

                                If gx = 112 And gy = 26 Then
                                    gx = gx
                                End If

                                fw(gx, gy, gz) = 1
                                If val1 > 0 Then
                                    If gz < 6 Then
                                        game.Data.MapObj(0).HexObj(gx, gy).LISpoints(gz) -= val1
                                        ' Indirect reductions are clamped at zero, unlike the
                                        ' direct ones on the path.
                                        If game.Data.MapObj(0).HexObj(gx, gy).LISpoints(gz) < 0 Then game.Data.MapObj(0).HexObj(gx, gy).LISpoints(gz) = 0

                                    End If
                                    ' The own slot is also reduced for type 1 rows with a side
                                    ' slot and for type 4 rows, unless the path already touched
                                    ' that slot.
                                    If log(gx, gy, 6) < 1 And (gz = 6 Or fw(gx, gy, 6) < 1) Then
                                        If 1 = cachedRowType And gz < 6 Then
                                            game.Data.MapObj(0).HexObj(gx, gy).LISpoints(6) -= val1
                                            If game.Data.MapObj(0).HexObj(gx, gy).LISpoints(6) < 0 Then game.Data.MapObj(0).HexObj(gx, gy).LISpoints(6) = 0

                                        ElseIf 4 = cachedRowType Then
                                            game.Data.MapObj(0).HexObj(gx, gy).LISpoints(6) -= val1
                                            If game.Data.MapObj(0).HexObj(gx, gy).LISpoints(6) < 0 Then game.Data.MapObj(0).HexObj(gx, gy).LISpoints(6) = 0

                                        End If
                                    Else
                                        gy = gy
                                    End If
                                End If


                            End If

                        Next counter
                    End If


                End If


            Next fid


        End If


        result = New OrderResult
        result.OK = first
        result.Data = totalDamage
        Return result

    End Function


End Class
