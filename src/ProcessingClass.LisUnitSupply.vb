' Moves requested items from each SHQ's stock to the units in its chain, and pays for each move
' with LIS points taken from the HQ hex and from the route to a pickup hex. LIS_UnitSupply first
' builds, for every subordinate, a list of reachable hexes with a percentage and a traced path,
' and collects the SHQs that have such subordinates. It then raises a share ceiling by 20 per
' superloop and, inside each SHQ, a second ceiling by 20 per pass, so early passes give each unit
' only part of its request. Per-unit tempHandledItems totals make every target cumulative, and
' flag arrays keep most warning logs to one entry per unit. LIS_LocationSupply only forwards to
' LIS_UniversalSupplyAndReturn.
Option Strict Off
Option Explicit On

Imports System.Math
Imports ICSharpCode.SharpZipLib.Zip


Imports System.Web
Imports Newtonsoft.Json

Partial Public Class ProcessingClass


    Sub LIS_LocationSupply()
        Call LIS_UniversalSupplyAndReturn(2, False)
    End Sub

    Sub LIS_UnitSupply(ByVal freeOfCost As Boolean)
        'Hands each unit its logistical supply of requested items from its supply HQ.

        Dim maxValue As Integer = 20

        ' curMaxPercent is the share of each request, in percent, that the current superloop
        ' allows. It rises by maxValue (20), so it goes 20, 40, 60, 80, 100 across five
        ' superloops. Some item ids raise it for a single request, and it is restored from
        ' savedPercent afterwards.
        Dim curMaxPercent As Integer = 0
        ' Holds the LIS points the current SHQ may still spend in this pass. It is already scaled
        ' down by the SHQ's instructions and by the superloop share.
        Dim currentlyAvailable As Integer

        'Per unit flags, so that each kind of log is only added once
        Dim pickupLoggedList() As Boolean
        Dim noPickupHexList() As Boolean
        ' Stores the pickup data2 last written in a 701 log for each unit, so a cheaper pickup
        ' found later is logged again.
        Dim pickupLoggedValue() As Integer
        Dim trajectoryShortList() As Boolean
        Dim noStockList() As Boolean
        Dim noAvailableLisPointsList() As Boolean
        Dim fuelPickupLoggedList() As Boolean

        ' The quantity of the current item to move in this step. It is cut in turn by LIS points,
        ' HQ stock, the pickup cap and the trajectory points.
        Dim tempLisPointsNeeded As Integer

        Dim hqHistoricalID As Integer
        Dim sectorPointer As Integer
        ' Holds an index, not text: the string list located through rule variable 404. Column 3 of
        ' that list gives each item's LIS cost per quantity.
        Dim string0 As Integer


        string0 = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(404)))

        ' plogcounter is set to -1 before the first AddPLog. The entries gathered are written by
        ' WritePLog at the end, under a name that depends on freeOfCost.
        plogcounter = -1

        AddPLog("LIS_UnitSupply")
        AddPLog("")


        Dim continueLoop As Boolean
        Dim SHQhasAvailableLIS As Boolean
        Dim rad As Integer
        Dim radN As Integer
        ' Holds the unit index of each SHQ that takes part, in the order found. The allocation
        ' loops serve the SHQs in that order.
        Dim shqList As New SimpleList
        Dim unitID As Integer
        Dim HQcounter As Integer
        Dim resolvedItems As Boolean
        Dim requestID As Integer
        Dim itemId As Integer
        Dim itemWeight As Integer
        Dim itemQuantity As Integer
        Dim subLoopPercentage As Integer
        Dim tempPickupHq As Integer
        Dim lowestDam As Integer
        Dim pickupHexFound As Boolean
        Dim internalCounter As Integer
        Dim itemCost As Integer
        Dim hqStock As Integer
        Dim handledIndex As Integer
        Dim stockIndex As Integer
        Dim trajectoryPoints As Integer
        Dim alreadyHandled As Integer
        Dim savedPercent As Integer
        Dim isHqInList As Boolean
        Dim reduced As Boolean
        Dim alreadyAdded As Integer
        Dim i As Integer
        Dim x As Integer
        Dim xx As Integer
        Dim tempX As Integer
        Dim tempY As Integer
        Dim tempCurrentValue As Integer
        Dim tempPercent As Integer
        Dim Percent As Integer
        Dim maxCheck As Integer
        Dim sloopCounter As Integer
        Dim pickupHexCoord As Coordinate
        Dim shqMaxPercent As Integer
        Dim localHQcounter As Integer
        Dim lowerLisStat As Integer
        Dim sucker As Integer
        Dim instruction22Weight As Integer
        Dim lisPredictionFlag As Boolean
        Dim refreshFlag As Boolean
        Dim isFuelRequest As Boolean
        Dim sloopCounter2 As Integer
        Dim actualTransfer As Integer
        Dim maxTime As Boolean
        Dim tempResult As OrderResult
        Dim trackLocOK As Boolean
        Dim dyingFromDamInHdq As Integer
        Dim damagedInHdq As Integer

        'Reset stuff. only need for non local ReturnRearoperatoins but no harm in doing it this way
        For i = 0 To game.Data.UnitCounter
            game.Data.UnitObj(i).tempCoords = Nothing
            game.Data.UnitObj(i).tempComplexCoords = Nothing
        Next i

        'Char 136 logs are turned into char 202 logs, as they should start evaluating again for req logpoints
        For i = 0 To game.Data.UnitCounter
            ' Only units of the regime whose turn it is and with PreDef -1 are touched. A 136 log
            ' with a positive item id and quantity takes that quantity off the unit's request
            ' list, drops entries left at zero or below, and records a 202 log with the same item
            ' and quantity. Units without a request list are skipped.
            If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 Then
                For x = 0 To game.Data.UnitObj(i).LogCounter
                    If game.Data.UnitObj(i).LogType(x) = 136 Then

                        xx = game.Data.UnitObj(i).LogData1(x)
                        itemQuantity = game.Data.UnitObj(i).LogData3(x)
                        If itemQuantity > 0 And xx > 0 Then
                            If Not IsNothing(game.Data.UnitObj(i).tempRequestItems) Then
                                game.Data.UnitObj(i).tempRequestItems.RemoveWeight(xx, itemQuantity, 0, 0, 0, 0, 0, True, False, True)
                                game.Data.UnitObj(i).tempRequestItems.removeWeight0orLower()
                                game.Data.UnitObj(i).AddLog(202, xx, 0, itemQuantity)
                            End If
                        End If

                    End If
                Next x
            End If
        Next i

        ' An HQ of the current regime whose historical record has Type 8 is an SHQ. For each other
        ' unit in its chain that has a historical record, hisvars 71 and 72 of that unit's own
        ' record set rad and radN, and the unit's reach lists are rebuilt from scratch.
        For HQcounter = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(HQcounter).IsHQ = True And game.Data.UnitObj(HQcounter).Regime = game.Data.Turn Then
                hqHistoricalID = game.Data.UnitObj(HQcounter).Historical
                If hqHistoricalID > -1 Then
                    If game.Data.HistoricalUnitObj(hqHistoricalID).Type = 8 Then
                        SHQhasAvailableLIS = False
                        For unitID = 0 To game.Data.UnitCounter
                            sectorPointer = game.Data.UnitObj(unitID).Historical
                            If game.HandyFunctionsObj.IsUnitInHQChain(unitID, HQcounter) = True And unitID <> HQcounter And sectorPointer > -1 Then
                                SHQhasAvailableLIS = True
                                rad = game.Data.HistoricalUnitObj(sectorPointer).GiveHisVarValue(71)
                                radN = game.Data.HistoricalUnitObj(sectorPointer).GiveHisVarValue(72)

                                game.Data.UnitObj(unitID).tempCoords = New CoordList
                                game.Data.UnitObj(unitID).tempComplexCoords = New ComplexCoordList

                                ' The scan below reads game.EditObj.TempValue(0) and
                                ' TempCameFrom(0) straight after this call, so it relies on this
                                ' prediction having filled them. rad * 2 is passed as the limit.
                                Call game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, radN, 0, rad * 2, game.Data.UnitObj(unitID).X, game.Data.UnitObj(unitID).Y, game.Data.UnitObj(unitID).Map, False, True, False, True, False, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0!, 0, 0, False, 0, -1)
                                ' The unit's own hex is stored with cost 0 and 100 percent, so
                                ' tempCoords holds it whatever the scan finds.
                                game.Data.UnitObj(unitID).tempCoords.AddCoord(game.Data.UnitObj(unitID).X, game.Data.UnitObj(unitID).Y, 0, 0, 100)

                                'REVIT THIS IS VERY IMPORTANT TO KEEP
                                For tempX = 0 To game.Data.MapObj(0).MapWidth
                                    For tempY = 0 To game.Data.MapObj(0).MapHeight
                                        ' Every hex of map 0 whose predicted cost is at most rad *
                                        ' 2 is kept. The percentage is 100 up to cost rad and then
                                        ' falls linearly to 0 at rad * 2. Example with rad = 10:
                                        ' cost 6 gives 100, cost 15 gives 100 - CInt(100 * 5 / 10)
                                        ' = 50, and cost 20 gives 0 but is still stored.
                                        If game.EditObj.TempValue(0).Value(tempX, tempY) <= rad * 2 Then
                                            tempCurrentValue = game.EditObj.TempValue(0).Value(tempX, tempY)
                                            tempPercent = 0
                                            If tempCurrentValue <= rad Then
                                                tempPercent = 100
                                            ElseIf tempCurrentValue < rad * 2 Then
                                                tempPercent = 100 - CInt(100 * (tempCurrentValue - rad) / rad)
                                            End If

                                            Dim XX1 As CoordList
                                            Dim Coord01 As Coordinate
                                            ' XX1 collects the path by following the TempCameFrom
                                            ' back-pointers from the hex. The hex itself is not
                                            ' included; the walk starts at its predecessor. Each
                                            ' step stores its map, its cost and a percentage
                                            ' computed with the same formula as above.
                                            XX1 = New CoordList(True)


                                            Coord01.onmap = True
                                            Coord01.x = tempX
                                            Coord01.y = tempY
                                            Coord01 = game.EditObj.TempCameFrom(0).Value(tempX, tempY)

                                            Dim TempValue As Integer

                                            ' A cost of 9999 or more ends the walk. If the first
                                            ' predecessor already has it, the path stays empty.
                                            ' Inside the loop, the step that reaches such a cost
                                            ' is not stored.
                                            If game.EditObj.TempValue(0).Value(Coord01.x, Coord01.y) >= 9999 Then
                                                Coord01.onmap = False
                                                GoTo EndLoop01
                                            End If

                                            While Coord01.onmap = True

                                                TempValue = game.EditObj.TempValue(0).Value(Coord01.x, Coord01.y)
                                                Percent = 0
                                                If TempValue <= rad Then
                                                    Percent = 100
                                                ElseIf TempValue < rad * 2 Then
                                                    Percent = 100 - CInt(100 * (TempValue - rad) / rad)
                                                End If


                                                XX1.AddCoord(Coord01.x, Coord01.y, Coord01.map, TempValue, Percent)
                                                Coord01 = game.EditObj.TempCameFrom(0).Value(Coord01.x, Coord01.y)
                                                If game.EditObj.TempValue(0).Value(Coord01.x, Coord01.y) >= 9999 Then
                                                    Coord01.onmap = False
                                                End If

                                            End While
EndLoop01:

                                            ' Both lists get the hex with map 0, its cost and its
                                            ' percentage, but only tempComplexCoords keeps the
                                            ' path. tempComplexCoords is cleared at the end of the
                                            ' routine, while tempCoords stays on the unit.
                                            game.Data.UnitObj(unitID).tempComplexCoords.AddCoord(tempX, tempY, 0, game.EditObj.TempValue(0).Value(tempX, tempY), tempPercent, XX1)
                                            game.Data.UnitObj(unitID).tempCoords.AddCoord(tempX, tempY, 0, game.EditObj.TempValue(0).Value(tempX, tempY), tempPercent)
                                        End If
                                    Next tempY
                                Next tempX

                            End If
                        Next unitID

                        'Record the SHQ and the LIS history it starts with.
                        If SHQhasAvailableLIS = True Then
                            ' Only an SHQ with at least one qualifying subordinate enters shqList.
                            ' Its item list is created if missing, because the stock lookups and
                            ' removals below read items.list directly. LIShistory(6) of its hex is
                            ' snapshotted so that the points spent during this run can be measured
                            ' as the growth of that value.
                            If IsNothing(game.Data.UnitObj(HQcounter).items) Then
                                game.Data.UnitObj(HQcounter).items = New ItemList
                            End If

                            game.Data.UnitObj(HQcounter).tempLisStartHistory = game.Data.MapObj(0).HexObj(game.Data.UnitObj(HQcounter).X, game.Data.UnitObj(HQcounter).Y).LIShistory(6)

                            shqList.Add(HQcounter, 1, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If
                End If
            End If
        Next HQcounter

        'set the unitTempHandledItems to 0 and the supplyInReq value
        For unitID = 0 To game.Data.UnitCounter
            ' Every unit, of any regime, gets an empty tempHandledItems list, which then totals
            ' per item what the unit receives in this run. For own-regime units with PreDef -1,
            ' the weights of all pending requests are added to SupplyInReq, on top of its current
            ' value.
            game.Data.UnitObj(unitID).tempHandledItems = New SimpleList
            If game.Data.UnitObj(unitID).Regime = game.Data.Turn And game.Data.UnitObj(unitID).PreDef = -1 Then
                If Not IsNothing(game.Data.UnitObj(unitID).tempRequestItems) Then
                    For x = 0 To game.Data.UnitObj(unitID).tempRequestItems.Counter
                        game.Data.UnitObj(unitID).SupplyInReq += game.Data.UnitObj(unitID).tempRequestItems.Weight(x)
                    Next x
                End If
            End If
        Next unitID

        ' The flag arrays are indexed by unit id and start False, so warning logs 702 to 706 are
        ' written at most once per unit per run. Log 701 may repeat when a cheaper pickup appears.
        ReDim pickupLoggedList(game.Data.UnitCounter)
        ReDim noPickupHexList(game.Data.UnitCounter)
        ReDim pickupLoggedValue(game.Data.UnitCounter)
        ReDim trajectoryShortList(game.Data.UnitCounter)
        ReDim noStockList(game.Data.UnitCounter)
        ReDim noAvailableLisPointsList(game.Data.UnitCounter)
        ReDim fuelPickupLoggedList(game.Data.UnitCounter)


        continueLoop = True
        sloopCounter = 0
        curMaxPercent = 0

        'Loop thru all available HQs
        While continueLoop

            'The maximum percentage of demand to be handled increases every superloop, ensuring an efficient filling of the pickups.
            sloopCounter += 1
            ' Each superloop raises the ceiling by maxValue, and the loop repeats until the
            ' ceiling reaches 100. Early passes therefore hand each unit only part of its request.
            curMaxPercent += maxValue
            continueLoop = False
            maxTime = True

            AddPLog(sloopCounter.ToString & ".Superloop. CurMaxPercent=" & curMaxPercent.ToString)
            sloopCounter2 = 0

            ' This loop runs one round over all SHQs. It repeats only if maxTime is set again
            ' after the round.
            While maxTime

                maxTime = False
                sloopCounter2 += 1
                AddPLog("ShqLoop")

                For localHQcounter = 0 To shqList.Counter
                    HQcounter = shqList.Id(localHQcounter)

                    shqMaxPercent = 0
                    ' The cap comes from instructions 2 and 3: their weights are summed and
                    ' limited to 100. The result is the share of the hex's LIS points and history
                    ' that the SHQ may spend in the whole run.
                    shqMaxPercent = game.Data.UnitObj(HQcounter).lisInstructions.FindWeight(2, -1, -1, -1, -1, -1) + game.Data.UnitObj(HQcounter).lisInstructions.FindWeight(3, -1, -1, -1, -1, -1)
                    If shqMaxPercent > 100 Then
                        shqMaxPercent = 100
                    End If

                    ' These instruction weights are read for each SHQ pass. Weights 13 and 12
                    ' choose which argument set and limit MakeMovePredictionLIS is called with,
                    ' and weight 23 decides its last flag.
                    lowerLisStat = 0
                    lowerLisStat = game.Data.UnitObj(HQcounter).lisInstructions.FindWeight(13, -1, -1, -1, -1, -1)
                    maxCheck = 0
                    maxCheck = game.Data.UnitObj(HQcounter).lisInstructions.FindWeight(12, -1, -1, -1, -1, -1)

                    sucker = 0
                    sucker = game.Data.UnitObj(HQcounter).lisInstructions.FindWeight(23, -1, -1, -1, -1, -1)
                    instruction22Weight = 0
                    instruction22Weight = game.Data.UnitObj(HQcounter).lisInstructions.FindWeight(22, -1, -1, -1, -1, -1)

                    AddPLog("SHQ Max Percentage Allowed " & shqMaxPercent.ToString & "%")
                    ' Available points are (LISpoints(6) + LIShistory(6)) scaled by shqMaxPercent,
                    ' minus what this run has already added to LIShistory(6), floored at 0.
                    ' Example: 300 + 100 at 50 percent gives 200, and with 40 already used, 160
                    ' remain.
                    currentlyAvailable = game.Data.MapObj(0).HexObj(game.Data.UnitObj(HQcounter).X, game.Data.UnitObj(HQcounter).Y).LISpoints(6)
                    currentlyAvailable += game.Data.MapObj(0).HexObj(game.Data.UnitObj(HQcounter).X, game.Data.UnitObj(HQcounter).Y).LIShistory(6)


                    currentlyAvailable = CInt(currentlyAvailable * shqMaxPercent / 100)
                    alreadyAdded = game.Data.MapObj(0).HexObj(game.Data.UnitObj(HQcounter).X, game.Data.UnitObj(HQcounter).Y).LIShistory(6) - game.Data.UnitObj(HQcounter).tempLisStartHistory
                    currentlyAvailable -= alreadyAdded

                    If currentlyAvailable < 1 Then
                        currentlyAvailable = 0
                    End If

                    ' Log 603 is written once per SHQ, on the very first SHQ pass. It carries the
                    ' amount before the superloop share is applied.
                    If sloopCounter2 = 1 And sloopCounter = 1 Then
                        game.Data.UnitObj(HQcounter).AddLog(603, 1, 0, currentlyAvailable)
                    End If

                    If currentlyAvailable < 1 Then
                        currentlyAvailable = 0
                    End If

                    ' The amount is scaled by the superloop ceiling, so the 160 above becomes 64
                    ' at 40 percent. CInt rounds to the nearest integer.
                    currentlyAvailable = CInt(currentlyAvailable * curMaxPercent / 100)

                    ' In charged runs, the SHQ's route prediction is rebuilt before its units are
                    ' served. Instruction 23 below 1 sets the last flag. If air is enabled and
                    ' instruction 13 equals 1, the limit passed is the weight of instruction 12
                    ' instead of 999.
                    If freeOfCost = False Then

                        lisPredictionFlag = False
                        If sucker < 1 Then
                            lisPredictionFlag = True
                        End If
                        If game.EventRelatedObj.Helper_AirEnabled() = True And lowerLisStat = 1 Then
                            game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(HQcounter).X, game.Data.UnitObj(HQcounter).Y, game.Data.UnitObj(HQcounter).Map, -1, False, False, True, 0, maxCheck, False, False, lisPredictionFlag, -1)
                        Else
                            game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(HQcounter).X, game.Data.UnitObj(HQcounter).Y, game.Data.UnitObj(HQcounter).Map, -1, False, False, False, 0, 999, False, False, lisPredictionFlag, -1)
                        End If
                    End If
                    AddPLog(sloopCounter.ToString & "." & sloopCounter2.ToString & ".Shq: " & game.Data.UnitObj(HQcounter).Name & ", CurrentLisAvailable: " & currentlyAvailable.ToString)

                    reduced = True
                    internalCounter = 0

                    ' subLoopPercentage rises 20, 40 and so on, then stays at 100. The loop
                    ' continues while it is under 100, and at 100 only as long as some item moved
                    ' in the pass. So it ends after the first 100 percent pass that transfers
                    ' nothing.
                    subLoopPercentage = 0


                    While reduced

                        reduced = False
                        internalCounter += 1
                        subLoopPercentage += 20
                        If subLoopPercentage > 100 Then
                            subLoopPercentage = 100
                        End If

                        If subLoopPercentage < 100 Then
                            reduced = True
                        End If

                        'make cycle thru each unit 
                        For unitID = 0 To game.Data.UnitCounter
                            'Only units in the HQ chain of the SHQ are handled
                            If game.HandyFunctionsObj.IsUnitInHQChain(unitID, HQcounter) = True And game.Data.UnitObj(unitID).Historical > -1 Then

                                'Revit handling of local vs non local
                                isHqInList = False

                                ' A unit on the SHQ's own hex is served locally. Its transfer
                                ' costs no LIS points, its pickup is the HQ hex with data2 100,
                                ' and no trajectory is charged.
                                If game.Data.UnitObj(HQcounter).X = game.Data.UnitObj(unitID).X And game.Data.UnitObj(HQcounter).Y = game.Data.UnitObj(unitID).Y Then
                                    isHqInList = True
                                End If

                                AddPLog(sloopCounter.ToString & "." & sloopCounter2.ToString & "." & internalCounter.ToString & ".Unit: " & game.Data.UnitObj(unitID).Name)

                                If IsNothing(game.Data.UnitObj(unitID).tempRequestItems) Then
                                    game.Data.UnitObj(unitID).tempRequestItems = New SimpleList
                                End If

                                ' curMaxPercent is saved per unit because the item rules below may
                                ' raise it for one request. Each request starts from the saved
                                ' value, and the value is restored after the request loop.
                                savedPercent = curMaxPercent
                                For requestID = 0 To game.Data.UnitObj(unitID).tempRequestItems.Counter

                                    curMaxPercent = savedPercent
                                    resolvedItems = True

                                    'Revit reducing unecessary moves
                                    If CInt(Val(game.Data.Designer)) >= 210 Then
                                        ' These rules apply when the numeric value of
                                        ' game.Data.Designer is at least 210. Superloop 1 skips
                                        ' items 10 and 1 and lifts item 7 to 50. Superloop 2 skips
                                        ' item 10, lifts item 7 to 80 and item 1 to 40. Later
                                        ' superloops lift item 1 to -20 + 30 * n and item 7 to 60
                                        ' + 10 * n, capped at 100. Example: superloop 3 gives item
                                        ' 1 70 and item 7 90, and superloop 4 gives 100 for both.
                                        If sloopCounter = 1 Then
                                            If game.Data.UnitObj(unitID).tempRequestItems.Id(requestID) = 10 Then 'intels
                                                resolvedItems = False
                                            End If
                                            If game.Data.UnitObj(unitID).tempRequestItems.Id(requestID) = 1 Then 'ammo
                                                resolvedItems = False
                                            End If
                                            If game.Data.UnitObj(unitID).tempRequestItems.Id(requestID) = 7 Then
                                                curMaxPercent = System.Math.Max(curMaxPercent, 50)
                                            End If
                                        ElseIf sloopCounter = 2 Then
                                            If game.Data.UnitObj(unitID).tempRequestItems.Id(requestID) = 10 Then 'intels
                                                resolvedItems = False
                                            End If
                                            If game.Data.UnitObj(unitID).tempRequestItems.Id(requestID) = 7 Then
                                                curMaxPercent = System.Math.Max(curMaxPercent, 80)
                                            End If
                                            If game.Data.UnitObj(unitID).tempRequestItems.Id(requestID) = 1 Then 'ammo
                                                curMaxPercent = System.Math.Max(curMaxPercent, 40)
                                            End If
                                        Else
                                            If game.Data.UnitObj(unitID).tempRequestItems.Id(requestID) = 1 Then 'ammo
                                                curMaxPercent = System.Math.Max(curMaxPercent, -20 + sloopCounter * 30)
                                            End If
                                            If game.Data.UnitObj(unitID).tempRequestItems.Id(requestID) = 7 Then
                                                curMaxPercent = System.Math.Max(curMaxPercent, 60 + sloopCounter * 10)
                                            End If
                                            If curMaxPercent > 100 Then
                                                curMaxPercent = 100
                                            End If
                                        End If
                                    End If
                                    'end revit

                                    If freeOfCost = False And internalCounter = 1 And sloopCounter2 = 1 And sloopCounter = 1 Then
                                        ' On the very first pass of a charged run, each request is
                                        ' logged as 202 on both the unit and the SHQ, whether or
                                        ' not anything can be moved.
                                        itemId = game.Data.UnitObj(unitID).tempRequestItems.Id(requestID)
                                        itemWeight = game.Data.UnitObj(unitID).tempRequestItems.Weight(requestID)
                                        game.Data.UnitObj(unitID).AddLog(202, itemId, 0, itemWeight)
                                        game.Data.UnitObj(HQcounter).AddLog(202, itemId, 0, itemWeight)
                                    End If

                                    ' A request is worked on when the SHQ has points left, the run
                                    ' is free, or the unit is local. Otherwise the unit gets a
                                    ' single 704 log.
                                    If currentlyAvailable > 0 Or freeOfCost = True Or isHqInList = True Then

                                        pickupHexFound = False
                                        ' tempPickupHq is the same hisvar 71 that served as rad
                                        ' during setup. It sets the threshold for the pickup cap
                                        ' applied further down.
                                        tempPickupHq = game.Data.HistoricalUnitObj(game.Data.UnitObj(unitID).Historical).GiveHisVarValue(71)

                                        itemId = game.Data.UnitObj(unitID).tempRequestItems.Id(requestID)
                                        itemWeight = game.Data.UnitObj(unitID).tempRequestItems.Weight(requestID)

                                        ' itemCost is the LIS price per quantity of this item.
                                        ' handledIndex finds how much of this item the unit has
                                        ' already received in this run.
                                        itemCost = CInt(game.Data.StringListObj(string0).GetData(0, itemId, 3))

                                        handledIndex = game.Data.UnitObj(unitID).tempHandledItems.FindNr(itemId, -1, -1, -1, -1, -1)
                                        alreadyHandled = 0
                                        If handledIndex > -1 Then
                                            alreadyHandled = game.Data.UnitObj(unitID).tempHandledItems.Weight(handledIndex)
                                        End If

                                        ' The target is cumulative: the request weight times the
                                        ' superloop and sub-pass percentages, rounded up, minus
                                        ' what was already handled. Example: weight 37 at 40 and
                                        ' 60 percent gives Ceiling(8.88) = 9, and with 5 already
                                        ' handled, 4 are needed. If more than the target was
                                        ' handled, the result is zero or negative and nothing
                                        ' moves.
                                        tempLisPointsNeeded = CInt(Math.Ceiling(itemWeight * (curMaxPercent / 100) * (subLoopPercentage / 100)))

                                        If itemWeight > 0 And tempLisPointsNeeded = 0 Then
                                            tempLisPointsNeeded = 1
                                        End If
                                        tempLisPointsNeeded -= alreadyHandled

                                        ' The charge in LIS points is quantity times itemCost. It
                                        ' is set to zero for local units.
                                        actualTransfer = tempLisPointsNeeded * itemCost

                                        If isHqInList = True Then
                                            actualTransfer = 0
                                        End If

                                        ' When points are short, the quantity is scaled in
                                        ' proportion and rounded down. Example: 4 needed at cost 2
                                        ' is 8 points; with 6 available, Floor(4 * 6 / 8) = 3 are
                                        ' moved for 6 points.
                                        If freeOfCost = False AndAlso actualTransfer > currentlyAvailable Then
                                            tempLisPointsNeeded = CInt(Math.Floor(tempLisPointsNeeded * currentlyAvailable / actualTransfer))
                                            actualTransfer = currentlyAvailable

                                            If noAvailableLisPointsList(unitID) = False Then
                                                noAvailableLisPointsList(unitID) = True
                                                game.Data.UnitObj(unitID).AddLog(704, 0, 0, 0)
                                            End If

                                        End If

                                        'The SHQ can not hand out more than it has in stock
                                        stockIndex = game.Data.UnitObj(HQcounter).items.list.FindNr(itemId, -1, -1, -1, -1, -1)
                                        ' The SHQ's stock caps the quantity, and a negative stock
                                        ' counts as 0. An item the SHQ does not hold at all means
                                        ' nothing is moved. The point charge is lowered to match,
                                        ' and a 703 log is written once per unit.
                                        If stockIndex > -1 Then
                                            hqStock = game.Data.UnitObj(HQcounter).items.list.Weight(stockIndex)
                                            If hqStock < 0 Then
                                                hqStock = 0
                                            End If

                                            If tempLisPointsNeeded > hqStock Then
                                                tempLisPointsNeeded = hqStock
                                                actualTransfer = Math.Min(actualTransfer, tempLisPointsNeeded * itemCost)
                                                If noStockList(unitID) = False Then
                                                    noStockList(unitID) = True
                                                    game.Data.UnitObj(unitID).AddLog(703, 0, 0, 0)
                                                End If
                                            End If
                                        Else
                                            tempLisPointsNeeded = 0
                                            If noStockList(unitID) = False Then
                                                noStockList(unitID) = True
                                                game.Data.UnitObj(unitID).AddLog(703, 0, 0, 0)
                                            End If
                                        End If

                                        ' The pickup search runs only in charged runs, and only
                                        ' when something is still to move.
                                        If freeOfCost = False And tempLisPointsNeeded > 0 Then
                                            If isHqInList = True Then
                                                pickupHexCoord.x = game.Data.UnitObj(HQcounter).X
                                                pickupHexCoord.y = game.Data.UnitObj(HQcounter).Y
                                                pickupHexCoord.data2 = 100

                                                If pickupLoggedList(unitID) = False Or pickupHexCoord.data2 < pickupLoggedValue(unitID) Then
                                                    pickupLoggedList(unitID) = True
                                                    pickupLoggedValue(unitID) = pickupHexCoord.data2
                                                    game.Data.UnitObj(unitID).AddLog(701, pickupHexCoord.x, pickupHexCoord.y, pickupHexCoord.data2)
                                                End If
                                            Else
                                                ' For units not on the SHQ hex,
                                                ' LIS_GetUnitBestCoordinate picks a hex from the
                                                ' reach list built during setup, given the quantity
                                                ' and the SHQ's position. onmap False means no
                                                ' usable hex: the unit gets one 705 log and the
                                                ' quantity drops to 0.
                                                pickupHexCoord = LIS_GetUnitBestCoordinate(game.Data.UnitObj(unitID).tempCoords, tempLisPointsNeeded, True, game.Data.UnitObj(HQcounter).X, game.Data.UnitObj(HQcounter).Y)

                                                ' With air enabled, an item costing less than 1
                                                ' whose route has an air bridge is charged 1 per
                                                ' quantity. Items for which IsItemMaximizer is true
                                                ' are then dropped, and the point clamp is redone
                                                ' with the new cost. The navy block after it does
                                                ' the same for a sea hex on the route, so an item
                                                ' can pass both checks.
                                                If pickupHexCoord.onmap = True Then
                                                    'revit adding air bridge option
                                                    If game.EventRelatedObj.Helper_AirEnabled() = True And isHqInList = False AndAlso itemCost < 1 AndAlso LIS_HasAirBridgeOnTrajectory(pickupHexCoord.x, pickupHexCoord.y, game.Data.UnitObj(HQcounter).X, game.Data.UnitObj(HQcounter).Y, False) = True Then
                                                        itemCost = 1
                                                        If IsItemMaximizer(itemId) = True Then
                                                            tempLisPointsNeeded = 0
                                                        End If
                                                        actualTransfer = tempLisPointsNeeded * itemCost
                                                        If freeOfCost = False AndAlso actualTransfer > currentlyAvailable Then
                                                            tempLisPointsNeeded = CInt(Math.Floor(tempLisPointsNeeded * currentlyAvailable / actualTransfer))
                                                            actualTransfer = currentlyAvailable

                                                            If noAvailableLisPointsList(unitID) = False Then
                                                                noAvailableLisPointsList(unitID) = True
                                                                game.Data.UnitObj(unitID).AddLog(704, 0, 0, 0)
                                                            End If

                                                        End If
                                                    End If

                                                    'revit adding sea option
                                                    If game.EventRelatedObj.Helper_NavyEnabled() = True And isHqInList = False AndAlso itemCost < 1 AndAlso LIS_HasSeaHexOnTrajectory(pickupHexCoord.x, pickupHexCoord.y, game.Data.UnitObj(HQcounter).X, game.Data.UnitObj(HQcounter).Y, False) = True Then
                                                        itemCost = 1
                                                        If IsItemMaximizer(itemId) = True Then
                                                            tempLisPointsNeeded = 0
                                                        End If
                                                        actualTransfer = tempLisPointsNeeded * itemCost
                                                        If freeOfCost = False AndAlso actualTransfer > currentlyAvailable Then
                                                            tempLisPointsNeeded = CInt(Math.Floor(tempLisPointsNeeded * currentlyAvailable / actualTransfer))
                                                            actualTransfer = currentlyAvailable

                                                            If noAvailableLisPointsList(unitID) = False Then
                                                                noAvailableLisPointsList(unitID) = True
                                                                game.Data.UnitObj(unitID).AddLog(704, 0, 0, 0)
                                                            End If

                                                        End If
                                                    End If

                                                    isFuelRequest = False

                                                    AddPLog("Best pickup adress: " & pickupHexCoord.x.ToString & "," & pickupHexCoord.y.ToString & ", organic ap need for pickup= " & pickupHexCoord.data2.ToString)

                                                    ' When the pickup's data2 is below twice hisvar 71,
                                                    ' the unit's cumulative total for this item is
                                                    ' capped. Item 7 may reach its full request; other
                                                    ' items only the share data2 / 100 of it. Example:
                                                    ' weight 50 with data2 30 caps the total at 15, so
                                                    ' with 10 handled and 8 planned, only 5 move.
                                                    If pickupHexCoord.data2 < 2 * tempPickupHq Then
                                                        If game.Data.UnitObj(unitID).tempRequestItems.Id(requestID) = 7 Then
                                                            lowestDam = CInt(Math.Floor(CDec(game.Data.UnitObj(unitID).tempRequestItems.Weight(requestID))))
                                                            isFuelRequest = True
                                                        Else
                                                            lowestDam = CInt(Math.Floor(game.Data.UnitObj(unitID).tempRequestItems.Weight(requestID) * pickupHexCoord.data2 / 100))
                                                        End If
                                                        If tempLisPointsNeeded + alreadyHandled > lowestDam Then
                                                            tempLisPointsNeeded = lowestDam - alreadyHandled
                                                            If tempLisPointsNeeded < 0 Then
                                                                tempLisPointsNeeded = 0
                                                            End If
                                                            actualTransfer = Math.Min(actualTransfer, tempLisPointsNeeded * itemCost)
                                                        End If
                                                    End If

                                                    ' A 701 log is written the first time, or again when
                                                    ' this pickup has a lower data2 than the one last
                                                    ' logged. For item 7, only a single 706 log is
                                                    ' written and the 701 record is left untouched.
                                                    If pickupLoggedList(unitID) = False Or pickupHexCoord.data2 < pickupLoggedValue(unitID) Then
                                                        If isFuelRequest = False Then
                                                            pickupLoggedList(unitID) = True
                                                            pickupLoggedValue(unitID) = pickupHexCoord.data2
                                                            game.Data.UnitObj(unitID).AddLog(701, pickupHexCoord.x, pickupHexCoord.y, pickupHexCoord.data2)
                                                        Else
                                                            If fuelPickupLoggedList(unitID) = False Then
                                                                fuelPickupLoggedList(unitID) = True
                                                                game.Data.UnitObj(unitID).AddLog(706, pickupHexCoord.x, pickupHexCoord.y, pickupHexCoord.data2)
                                                            End If
                                                        End If
                                                    End If

                                                    If tempLisPointsNeeded > 0 Then
                                                        ' trajectoryPoints is the lowest level
                                                        ' LIS_GetLowestPointsOnTrajectory reports between
                                                        ' the pickup and the SHQ for this item cost. A
                                                        ' pickup on the SHQ hex itself skips the route check
                                                        ' and the later charge.
                                                        trajectoryPoints = LIS_GetLowestPointsOnTrajectory(pickupHexCoord.x, pickupHexCoord.y, game.Data.UnitObj(HQcounter).X, game.Data.UnitObj(HQcounter).Y, True, 4, itemCost)

                                                        If pickupHexCoord.x = game.Data.UnitObj(HQcounter).X And pickupHexCoord.y = game.Data.UnitObj(HQcounter).Y Then
                                                            pickupHexFound = True
                                                        End If

                                                        'The trajectory must have enough points left for the transfer
                                                        If pickupHexFound = False Then
                                                            ' Log 702 is raised as soon as the route holds less
                                                            ' than the full request weight, even if this step
                                                            ' fits. A negative value blocks the step. A value
                                                            ' below the charge scales the quantity down in
                                                            ' proportion, as for short LIS points.
                                                            If trajectoryPoints < itemWeight Then
                                                                If trajectoryShortList(unitID) = False Then
                                                                    trajectoryShortList(unitID) = True
                                                                    game.Data.UnitObj(unitID).AddLog(702, 0, 0, 0)
                                                                End If
                                                            End If
                                                            If trajectoryPoints < 0 Then
                                                                tempLisPointsNeeded = 0
                                                                actualTransfer = 0
                                                                If trajectoryShortList(unitID) = False Then
                                                                    trajectoryShortList(unitID) = True
                                                                    game.Data.UnitObj(unitID).AddLog(702, 0, 0, 0)
                                                                End If

                                                            ElseIf trajectoryPoints < actualTransfer Then
                                                                tempLisPointsNeeded = CInt(Math.Floor(tempLisPointsNeeded * trajectoryPoints / actualTransfer))
                                                                actualTransfer = trajectoryPoints
                                                                If trajectoryShortList(unitID) = False Then
                                                                    trajectoryShortList(unitID) = True
                                                                    game.Data.UnitObj(unitID).AddLog(702, 0, 0, 0)
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                Else
                                                    AddPLog("No pickup hex found for unit.")
                                                    If noPickupHexList(unitID) = False Then
                                                        noPickupHexList(unitID) = True
                                                        game.Data.UnitObj(unitID).AddLog(705, 0, 0, 0)
                                                    End If
                                                    tempLisPointsNeeded = 0
                                                End If
                                            End If
                                        End If

                                        ' Items held back by the superloop rules are zeroed only
                                        ' here, after the pickup and shortage logs above may
                                        ' already have been written.
                                        If resolvedItems = False Then
                                            tempLisPointsNeeded = 0
                                        End If

                                        If tempLisPointsNeeded > 0 Then
                                            AddPLog("Item: ID" & itemId.ToString & ", Qty=" & tempLisPointsNeeded.ToString & ", Already transferred: " & alreadyHandled.ToString & "/" & itemWeight.ToString & ", LogPtsNeed: " & actualTransfer.ToString)

                                            reduced = True
                                            ' dyingFromDamInHdq starts as the full quantity and
                                            ' ends as what the unit actually receives.
                                            ' damagedInHdq is the part lost on the way.
                                            dyingFromDamInHdq = tempLisPointsNeeded
                                            damagedInHdq = 0
                                            If freeOfCost = False And isHqInList = False And pickupHexFound = False Then
                                                If game.EventRelatedObj.Helper_AirEnabled() = True Then
                                                    ' With air enabled, the removal also returns a value
                                                    ' in Data. When it is positive,
                                                    ' Air_GetRandomizedRoundingDam turns it into a lost
                                                    ' quantity, which is taken off the delivery and
                                                    ' logged as 107 on both the unit and the SHQ.
                                                    ' trackLocOK keeps the removal's OK flag in both
                                                    ' branches.
                                                    tempResult = LIS_RemovePointsFromTrajectory(pickupHexCoord.x, pickupHexCoord.y, actualTransfer, -1, 4, itemCost)
                                                    trackLocOK = tempResult.OK
                                                    If tempResult.Data > 0 Then

                                                        damagedInHdq = game.HandyFunctionsObj.Air_GetRandomizedRoundingDam(dyingFromDamInHdq, tempResult.Data)

                                                        dyingFromDamInHdq = dyingFromDamInHdq - damagedInHdq

                                                        game.Data.UnitObj(unitID).AddLog(107, itemId, 0, damagedInHdq)
                                                        game.Data.UnitObj(HQcounter).AddLog(107, itemId, 0, damagedInHdq)
                                                    End If
                                                Else
                                                    trackLocOK = LIS_RemovePointsFromTrajectory(pickupHexCoord.x, pickupHexCoord.y, actualTransfer, -1, 4, itemCost).OK
                                                End If
                                            End If

                                            ' The SHQ loses the full quantity, while the unit
                                            ' gains only what survived. tempHandledItems also
                                            ' records the full quantity, so a lost part is not
                                            ' requested again during this run.
                                            game.Data.UnitObj(HQcounter).items.list.RemoveWeight(itemId, tempLisPointsNeeded, 0, 0, 0, 0, 0, True, False, True)

                                            game.Data.UnitObj(unitID).items.list.AddWeight(itemId, dyingFromDamInHdq, 0, 0, 0, 0, 0, True, False, False)

                                            If freeOfCost = False Then
                                                game.Data.UnitObj(HQcounter).AddLog(103, itemId, 0, tempLisPointsNeeded)
                                            End If
                                            If freeOfCost = False Then
                                                game.Data.UnitObj(unitID).AddLog(105, itemId, 0, dyingFromDamInHdq)
                                            End If

                                            game.Data.UnitObj(unitID).SupplyIn += dyingFromDamInHdq

                                            game.Data.UnitObj(unitID).tempHandledItems.AddWeight(itemId, tempLisPointsNeeded, 0, 0, 0, 0, 0, True, False, False)

                                            ' Charged transfers to units not on the SHQ hex reduce
                                            ' the SHQ's budget for this pass. They also log 503 on
                                            ' the unit and add organic points along the route,
                                            ' using the pickup's data2.
                                            If freeOfCost = False And isHqInList = False Then
                                                currentlyAvailable -= actualTransfer
                                                game.Data.UnitObj(unitID).AddLog(503, 1, 0, tempLisPointsNeeded)
                                                LIS_AddOrganicPointsToTrajectory(pickupHexCoord.x, pickupHexCoord.y, tempLisPointsNeeded, pickupHexCoord.data2, unitID)

                                                AddPLog("--Removed " & actualTransfer.ToString & " from trajectory " & pickupHexCoord.x.ToString & "," & pickupHexCoord.y.ToString & " <> " & game.Data.UnitObj(HQcounter).Name)

                                                ' When the removal reported OK and points were
                                                ' actually charged, the SHQ's route prediction is
                                                ' rebuilt with the same argument choices as at the
                                                ' start of its pass. The next requests are then
                                                ' planned on the updated state.
                                                If trackLocOK = True And actualTransfer > 0 Then
                                                    AddPLog("--0 reached--")

                                                    refreshFlag = False
                                                    If sucker < 1 Then
                                                        refreshFlag = True
                                                    End If
                                                    If game.EventRelatedObj.Helper_AirEnabled() = True And lowerLisStat = 1 Then
                                                        game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(HQcounter).X, game.Data.UnitObj(HQcounter).Y, game.Data.UnitObj(HQcounter).Map, -1, False, False, True, 0, maxCheck, False, False, refreshFlag, -1)
                                                    Else
                                                        game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.UnitObj(HQcounter).X, game.Data.UnitObj(HQcounter).Y, game.Data.UnitObj(HQcounter).Map, -1, False, False, False, 0, 999, False, False, refreshFlag, -1)

                                                    End If
                                                End If
                                            End If
                                        End If
                                    ElseIf noAvailableLisPointsList(unitID) = False Then
                                        noAvailableLisPointsList(unitID) = True
                                        game.Data.UnitObj(unitID).AddLog(704, 0, 0, 0)
                                    End If
                                Next requestID

                                curMaxPercent = savedPercent

                            End If
                        Next unitID


                    End While

                Next localHQcounter

                If reduced = True Then
                    maxTime = True
                End If

            End While

            If curMaxPercent < 100 Then
                continueLoop = True
            End If

        End While

        'Add Lis usages to all Hq logs
        For localHQcounter = 0 To shqList.Counter
            ' This final report runs per SHQ. The growth of LIShistory(6) since the snapshot is
            ' logged as 503 on the HQ and written to the process log as its total use.
            HQcounter = shqList.Id(localHQcounter)

            actualTransfer = 0
            actualTransfer = game.Data.UnitObj(HQcounter).lisInstructions.FindWeight(2, -1, -1, -1, -1, -1) + game.Data.UnitObj(HQcounter).lisInstructions.FindWeight(3, -1, -1, -1, -1, -1)
            alreadyAdded = game.Data.MapObj(0).HexObj(game.Data.UnitObj(HQcounter).X, game.Data.UnitObj(HQcounter).Y).LIShistory(6) - game.Data.UnitObj(HQcounter).tempLisStartHistory

            AddPLog("SHQ " & game.Data.UnitObj(HQcounter).Name & " total Logistical Points use is " & alreadyAdded.ToString & ".")

            game.Data.UnitObj(HQcounter).AddLog(503, 1, 0, alreadyAdded)
        Next localHQcounter

        ' The process log is written under a name that shows whether the run was free. Only
        ' charged runs rebuild the network through LIS_SetNetwork.
        If freeOfCost = False Then
            Call WritePLog("LIS_UnitSupply_Log")
        End If
        If freeOfCost = True Then
            Call WritePLog("LIS_UnitSupply_Free_Log")
        End If

        If freeOfCost = False Then
            Call LIS_SetNetwork(True, False, -1)
        End If

        For i = 0 To game.Data.UnitCounter
            ' tempComplexCoords, with its stored paths, is dropped for every unit, while
            ' tempCoords is kept.
            game.Data.UnitObj(i).tempComplexCoords = Nothing
        Next i

        If freeOfCost = False Then
            ' Charged runs with air enabled end with an air points log update for the current
            ' regime.
            If game.EventRelatedObj.Helper_AirEnabled() = True Then
                game.HandyFunctionsObj.Air_LogUpdateForAll(game.Data.Turn, "", " Air Points left after Unit Supply")
            End If
        End If

    End Sub


End Class
