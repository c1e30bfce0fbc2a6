' Moves supply items from a regime's zone storage locations into the units standing in those
' zones, and builds the per-unit request lists that drive those transfers.
' LIS_UnitAutoReinforceSetTempLists fills each unit's tempRequestItems with the gap between its
' template force and its current force, and it fills tempMaxItems. LIS_UnitSupply_FromZone reads
' tempRequestItems as the amounts to deliver. The supply routine first works out each unit's
' reachable hexes, with a warmth percentage and a back-path for each. Then, for each zone
' location, it hands out items in rising fractions of each request, capped by the location's
' stock, its logistic points and the weakest point of the route, and it records what was already
' given in tempHandledItems.
Option Strict Off
Option Explicit On

Imports SharpDX
Imports System.Math
Imports System.Windows.Forms
Imports System.Net.Http
Imports Newtonsoft.Json


Partial Public Class ProcessingClass


    ''' <summary>
    ''' Runs only for a human, awake regime that has at least one enabled zone. initialMode and
    ''' shortfallMode choose which storage column enables a zone and which log codes are written.
    ''' When both are True, a zone can be queued and served twice.
    ''' </summary>
    Public Sub LIS_UnitSupply_FromZone(ByVal initialMode As Boolean, ByVal shortfallMode As Boolean)
        'shortfall: done while in shortfall mode, when supply available from a zone.
        Dim tempcoord1 As Coordinate
        Dim pickupAdress As Coordinate
        Dim tempComplexCoord As CoordList

        Dim transferQtyThis As Integer
        Dim transferWeightThis As Integer
        Dim transferItemsThis As Integer
        Dim transferItemsTotal As Integer
        Dim itemcounter As Integer
        Dim fullitemcounter As Integer
        Dim roundCounter As Integer

        Dim ITUrestitems As Integer
        Dim candoSomething As Boolean

        Dim correctAddorgAPTotal As Boolean
        Dim pickupPoints As Integer

        Dim remainingTransferWeight As Integer
        Dim remainingTransferWeight2 As Integer
        Dim removeSuccess As Boolean
        Dim airResult As OrderResult
        Dim relationship As Integer
        Dim findentry As Integer
        Dim savedWarmth As Integer
        Dim transferListItemID As Integer
        Dim reinfListItemID As Integer
        Dim enoughfullqty As Boolean
        Dim maxQty As Integer
        Dim recalcPrediction As Boolean

        Dim unitAPdone() As Boolean
        Dim noPickupHexFound() As Boolean
        Dim lowestLISonTrajectory() As Integer
        Dim reducedAPInTrajectory() As Boolean
        Dim reducedPickupTons() As Boolean
        Dim reducedPickupPoints() As Boolean
        Dim tempint1 As Integer
        Dim uas As Integer

        Dim x2 As Integer
        Dim x3 As Integer
        Dim y2 As Integer
        Dim y3 As Integer
        Dim k As Integer                    'used as counter/index
        Dim m As Integer
        Dim shqLoop As Integer
        Dim debuglong As Integer
        Dim unitwasmovedthisloop As Boolean
        Dim pickupAtSource As Boolean
        Dim MotherHexId As Integer
        Dim zoneRegimeID As Integer
        Dim locDetailsID As Integer
        Dim zoneLibVar As Integer
        Dim StackA As SimpleList

        Dim givenWarmth As Integer
        givenWarmth = 0
        ' Item type string list; column 3 of an item's row is read below as the logistic points
        ' each unit of that cargo costs to move.
        Dim itemTypeListID As Integer = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(404)))

        ' Zone table: column 0 is read as the zone ID, column 6 as the ID of its mother location
        ' and column 8 as the owning regime ID.
        Dim zoneListID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))
        ' Per-zone storage table: column 11 is checked in shortfall mode and column 12 in initial
        ' mode, and a value above 0 enables the zone.
        Dim MaintenanceStorageId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 289, 0, 0))

        Dim thisGiveWarmth As Integer
        Dim thisUnitCurrentWarmthLevel As Integer

        ' Hex variable holding the zone ID of each hex; units are matched to a queued zone through
        ' it.
        zoneLibVar = game.Data.FindLibVar("zones", "SE_Data")

        ' StackA gets one entry per enabled zone: Id is the zone ID and Data1 is the location
        ' index of its mother hex.
        StackA = New SimpleList
        For k = 0 To game.Data.StringListObj(zoneListID).Length
            zoneRegimeID = CInt(Val(game.Data.StringListObj(zoneListID).Data(k, 8)))
            If zoneRegimeID = game.Data.RegimeObj(game.Data.Turn).id Then
                MotherHexId = CInt(Val(game.Data.StringListObj(zoneListID).Data(k, 6)))
                If MotherHexId > 0 Then
                    ' A location result of -1 is treated as no location, and the zone is then
                    ' skipped by the > -1 tests below.
                    ITUrestitems = game.HandyFunctionsObj.GetLocationByID(MotherHexId)
                    locDetailsID = CInt(Val(game.Data.StringListObj(zoneListID).Data(k, 0)))

                    If shortfallMode = True Then
                        If ITUrestitems > -1 And CInt(Val(game.Data.StringListObj(MaintenanceStorageId).GetData(0, locDetailsID, 11))) > 0 Then
                            StackA.Add(locDetailsID, 1, ITUrestitems, 0, 0, 0, 0, False, False)
                        End If
                    End If
                    If initialMode = True Then
                        If ITUrestitems > -1 And CInt(Val(game.Data.StringListObj(MaintenanceStorageId).GetData(0, locDetailsID, 12))) > 0 Then
                            StackA.Add(locDetailsID, 1, ITUrestitems, 0, 0, 0, 0, False, False)
                        End If
                    End If
                End If
            End If
        Next

        ' A Counter below 0 means no zone was queued.
        If StackA.Counter < 0 Or game.Data.RegimeObj(game.Data.Turn).AI = True Or game.Data.RegimeObj(game.Data.Turn).Sleep = True Then
            Exit Sub            'Nonhuman players dont do anything
        End If

        ' Resets the processing log counter before writing this run's header.
        plogcounter = -1
        AddPLog("LIS_UnitSupply_FromZones")
        AddPLog("")

        'Start: Create All Units Temp Location Lists
        For uas = 0 To game.Data.UnitCounter
            ' Every unit's temp lists are cleared first, so units that fail the filter below hold
            ' Nothing rather than reach data from an earlier run.
            game.Data.UnitObj(uas).tempCoords = Nothing
            game.Data.UnitObj(uas).tempComplexCoords = Nothing
        Next
        For m = 0 To game.Data.UnitCounter
            uas = game.Data.UnitObj(m).Historical
            If uas > -1 And game.Data.UnitObj(m).PreDef = -1 And game.Data.UnitObj(m).Regime = game.Data.Turn Then
                ' x3 is the cost up to which delivery is full, and twice x3 is the limit of reach;
                ' y3 is passed to the move prediction.
                x3 = game.Data.HistoricalUnitObj(uas).GiveHisVarValue(71)    'Logistic warmth tolerance
                y3 = game.Data.HistoricalUnitObj(uas).GiveHisVarValue(72)    'Logistic warmth normal

                game.Data.UnitObj(m).tempCoords = New CoordList()
                game.Data.UnitObj(m).tempComplexCoords = New ComplexCoordList()

                ' Fills EditObj.TempValue(0) with the route cost from the unit's hex to each hex,
                ' and TempCameFrom(0) with the previous hex on that route; both grids are read
                ' straight after this.
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, y3, 0, x3 * 2, game.Data.UnitObj(m).X, game.Data.UnitObj(m).Y, game.Data.UnitObj(m).Map, False, True, False, True, False, True, True, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)

                ' The unit's own hex is listed first at cost 0 with full warmth; the map scan
                ' below adds it again, since its cost is within range.
                game.Data.UnitObj(m).tempCoords.AddCoord(game.Data.UnitObj(m).X, game.Data.UnitObj(m).Y, 0, 0, 100)
                For x2 = 0 To game.Data.MapObj(0).MapWidth
                    For y2 = 0 To game.Data.MapObj(0).MapHeight
                        ' Only hexes whose cost is within twice the tolerance are recorded.
                        If game.EditObj.TempValue(0).Value(x2, y2) <= x3 * 2 Then
                            debuglong = game.EditObj.TempValue(0).Value(x2, y2)
                            thisGiveWarmth = 0

                            ' Warmth falls linearly from 100 at cost x3 to 0 at 2 * x3. With x3 =
                            ' 10, a cost of 15 gives 100 - CInt(100 * 5 / 10) = 50, and a cost of
                            ' exactly 20 matches neither case and stays 0.
                            Select Case True
                                Case debuglong <= x3
                                    thisGiveWarmth = 100
                                Case debuglong < x3 * 2
                                    thisGiveWarmth = 100 - CInt(100 * (debuglong - x3) / x3)
                            End Select

                            ' Holds the route from this hex back toward the unit, one entry per
                            ' hex, each with its cost and warmth.
                            tempComplexCoord = New CoordList(True)
                            tempcoord1.onmap = True
                            tempcoord1.x = x2
                            tempcoord1.y = y2
                            ' The walk starts at the hex this one was reached from, so the target
                            ' hex is not part of its own route list.
                            tempcoord1 = game.EditObj.TempCameFrom(0).Value(x2, y2)
                            ' A cost of 9999 or more ends the back-chain; setting onmap to False
                            ' stops the walk.
                            If game.EditObj.TempValue(0).Value(tempcoord1.x, tempcoord1.y) >= 9999 Then tempcoord1.onmap = False
                            Do Until tempcoord1.onmap = False
                                tempint1 = game.EditObj.TempValue(0).Value(tempcoord1.x, tempcoord1.y)
                                thisUnitCurrentWarmthLevel = 0
                                Select Case True
                                    Case tempint1 <= x3
                                        thisUnitCurrentWarmthLevel = 100
                                    Case tempint1 < x3 * 2
                                        thisUnitCurrentWarmthLevel = 100 - CInt(100 * (tempint1 - x3) / x3)
                                End Select

                                tempComplexCoord.AddCoord(tempcoord1.x, tempcoord1.y, tempcoord1.map, tempint1, thisUnitCurrentWarmthLevel)

                                tempcoord1 = game.EditObj.TempCameFrom(0).Value(tempcoord1.x, tempcoord1.y)
                                If game.EditObj.TempValue(0).Value(tempcoord1.x, tempcoord1.y) >= 9999 Then tempcoord1.onmap = False
                            Loop
                            ' Both lists get the same hex, cost and warmth; the complex list also
                            ' carries the route.
                            game.Data.UnitObj(m).tempComplexCoords.AddCoord(x2, y2, 0, game.EditObj.TempValue(0).Value(x2, y2), thisGiveWarmth, tempComplexCoord)
                            game.Data.UnitObj(m).tempCoords.AddCoord(x2, y2, 0, game.EditObj.TempValue(0).Value(x2, y2), thisGiveWarmth)
                        End If
                    Next
                Next
            End If
        Next

        'End: Create ALL UNITS Temp Coords


        ReDim unitAPdone(game.Data.UnitCounter)
        ' These per-unit arrays, indexed by unit number, persist across all zones in this call.
        ' unitAPdone and lowestLISonTrajectory keep the lowest pickup value seen for each unit,
        ' and the other arrays flag why a unit's delivery was cut.
        ReDim noPickupHexFound(game.Data.UnitCounter)
        ReDim lowestLISonTrajectory(game.Data.UnitCounter)
        ReDim reducedAPInTrajectory(game.Data.UnitCounter)
        ReDim reducedPickupTons(game.Data.UnitCounter)
        ReDim reducedPickupPoints(game.Data.UnitCounter)

        'Main loop
        shqLoop = shqLoop + 1
        AddPLog("ShqLoop")

        ' Base delivery percentage. Item rules below can only raise it, since each rule uses Max.
        givenWarmth = 100

        ' Each queued zone is served in turn, and its mother location supplies every unit standing
        ' inside the zone.
        For k = 0 To StackA.Counter
            ITUrestitems = StackA.Data1(k)
            ' Logistic points at the location's hex (index 6), clamped at 0. They are spent as
            ' goods leave by route, and each charge is first capped to what is left.
            pickupPoints = game.Data.MapObj(0).HexObj(game.Data.LocObj(ITUrestitems).X, game.Data.LocObj(ITUrestitems).Y).LISpoints(6)
            If pickupPoints < 1 Then pickupPoints = 0

            ' Builds the logistic route data from the location; the trajectory helpers called
            ' later for this zone use it.
            game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.LocObj(ITUrestitems).X, game.Data.LocObj(ITUrestitems).Y, 0, -1, False, False, False, 0, 999, False, False, True, -1)
            AddPLog(CStr(roundCounter) & "." & CStr(shqLoop) & ".Shq: " & game.Data.LocObj(ITUrestitems).Name & ", CurrentLisAvailable: " & CStr(pickupPoints))
            candoSomething = True
            itemcounter = 0
            fullitemcounter = 0
            ' Pass loop: fullitemcounter rises through 20, 40, 60, 80 and 100 percent, so each
            ' unit gets a fifth of its need before any unit gets more. At 100 the loop goes on
            ' only while a pass still moved something, and it stops after a pass that moves
            ' nothing.
            Do While candoSomething = True
                candoSomething = False
                itemcounter = itemcounter + 1
                fullitemcounter = fullitemcounter + 20
                If fullitemcounter > 100 Then fullitemcounter = 100
                If fullitemcounter < 100 Then candoSomething = True

                For m = 0 To game.Data.UnitCounter
                    ' Only the current regime's non-template units on the map qualify; an X of -1
                    ' marks a unit off the map.
                    If game.Data.UnitObj(m).Regime = game.Data.Turn And game.Data.UnitObj(m).PreDef = -1 And game.Data.UnitObj(m).X > -1 Then

                        x2 = game.Data.MapObj(0).HexObj(game.Data.UnitObj(m).X, game.Data.UnitObj(m).Y).GetHexLibVarValue(zoneLibVar)
                        ' A unit belongs to this zone when its hex's zone variable equals the
                        ' queued zone ID.
                        If x2 = StackA.Id(k) And game.Data.UnitObj(m).Historical > -1 Then
                            pickupAtSource = False
                            unitwasmovedthisloop = False
                            ' Set when the unit stands on the location hex. Such a unit takes
                            ' goods directly: no logistic points are charged and no route is used.
                            If game.Data.LocObj(ITUrestitems).X = game.Data.UnitObj(m).X And game.Data.LocObj(ITUrestitems).Y = game.Data.UnitObj(m).Y Then unitwasmovedthisloop = True
                            AddPLog("*** Unit: " & game.Data.UnitObj(m).Name)
                            ' A unit that has no request list gets an empty one, and the item loop
                            ' then does nothing for it.
                            If IsNothing(game.Data.UnitObj(m).tempRequestItems) = True Then game.Data.UnitObj(m).tempRequestItems = New SimpleList

                            ' givenWarmth is restored for each item, so one item's raised
                            ' percentage does not carry over to the next.
                            savedWarmth = givenWarmth
                            For transferItemsTotal = 0 To game.Data.UnitObj(m).tempRequestItems.Counter
                                givenWarmth = savedWarmth
                                correctAddorgAPTotal = True

                                ' From designer value 210, per-item rules apply by roundCounter.
                                ' In round 1, items 10 and 1 are blocked and item 7 gets at least
                                ' 50. In round 2, item 10 is blocked, item 7 gets at least 80 and
                                ' item 1 at least 40. Otherwise item 1 gets at least -20 + 30 *
                                ' round and item 7 at least 60 + 10 * round, capped at 100; round
                                ' 3 gives 70 and 90.
                                If CInt(Val(game.Data.Designer)) >= 210 Then
                                    If roundCounter = 1 Then
                                        If game.Data.UnitObj(m).tempRequestItems.Id(transferItemsTotal) = 10 Then
                                            correctAddorgAPTotal = False
                                        End If
                                        If game.Data.UnitObj(m).tempRequestItems.Id(transferItemsTotal) = 1 Then
                                            correctAddorgAPTotal = False
                                        End If
                                        If game.Data.UnitObj(m).tempRequestItems.Id(transferItemsTotal) = 7 Then
                                            givenWarmth = System.Math.Max(givenWarmth, 50)
                                        End If

                                    ElseIf roundCounter = 2 Then
                                        If game.Data.UnitObj(m).tempRequestItems.Id(transferItemsTotal) = 10 Then
                                            correctAddorgAPTotal = False
                                        End If
                                        If game.Data.UnitObj(m).tempRequestItems.Id(transferItemsTotal) = 7 Then
                                            givenWarmth = System.Math.Max(givenWarmth, 80)     '80% warmth
                                        End If
                                        If game.Data.UnitObj(m).tempRequestItems.Id(transferItemsTotal) = 1 Then
                                            givenWarmth = System.Math.Max(givenWarmth, 40)     '40% warmth
                                        End If
                                    Else
                                        If game.Data.UnitObj(m).tempRequestItems.Id(transferItemsTotal) = 1 Then
                                            givenWarmth = System.Math.Max(givenWarmth, -20 + (roundCounter * 30))
                                        End If
                                        If game.Data.UnitObj(m).tempRequestItems.Id(transferItemsTotal) = 7 Then
                                            givenWarmth = System.Math.Max(givenWarmth, 60 + (roundCounter * 10))
                                        End If
                                        If givenWarmth > 100 Then givenWarmth = 100
                                    End If
                                End If

                                ' The request's Weight holds the wanted quantity, as stored by
                                ' LIS_UnitAutoReinforceSetTempLists.
                                transferListItemID = game.Data.UnitObj(m).tempRequestItems.Id(transferItemsTotal)
                                transferWeightThis = game.Data.UnitObj(m).tempRequestItems.Weight(transferItemsTotal)
                                ' Search logs are written only in the first pass, so each item is
                                ' logged once per zone.
                                If itemcounter = 1 Then
                                    If shortfallMode = True Then
                                        game.Data.UnitObj(m).AddLog(232, transferListItemID, 0, transferWeightThis)       'Searching Shortage Supply
                                        game.Data.LocObj(ITUrestitems).AddLog(232, transferListItemID, 0, transferWeightThis)
                                    End If
                                    If initialMode = True Then
                                        game.Data.UnitObj(m).AddLog(233, transferListItemID, 0, transferWeightThis)       'Searching Initial Supply
                                        game.Data.LocObj(ITUrestitems).AddLog(233, transferListItemID, 0, transferWeightThis)
                                    End If
                                End If
                                ' Delivery needs logistic points left at the location, unless the
                                ' unit stands on it.
                                If (pickupPoints > 0 Or unitwasmovedthisloop = True) Then
                                    x3 = game.Data.HistoricalUnitObj(game.Data.UnitObj(m).Historical).GiveHisVarValue(71)
                                    transferListItemID = game.Data.UnitObj(m).tempRequestItems.Id(transferItemsTotal)
                                    transferWeightThis = game.Data.UnitObj(m).tempRequestItems.Weight(transferItemsTotal)

                                    reinfListItemID = CInt(game.Data.StringListObj(itemTypeListID).GetData(0, transferListItemID, 3))  'LISpointsneeded per cargo
                                    If IsNothing(game.Data.UnitObj(m).tempHandledItems) = True Then game.Data.UnitObj(m).tempHandledItems = New SimpleList
                                    ' transferItemsThis is what this unit already received of the
                                    ' item during this call, from any zone. It lets each pass top
                                    ' up to its target instead of adding the full share again.
                                    findentry = game.Data.UnitObj(m).tempHandledItems.FindNr(transferListItemID, -1, -1, -1, -1, -1)
                                    transferItemsThis = 0
                                    If findentry > -1 Then transferItemsThis = game.Data.UnitObj(m).tempHandledItems.Weight(findentry)
                                    ' Target = ceil(request * warmth% * pass%), at least 1 for a
                                    ' positive request. For example, request 37 with warmth 100 in
                                    ' the 40 percent pass gives ceil(14.8) = 15, and with 10
                                    ' already received, 5 more are sought.
                                    transferQtyThis = CInt(Ceiling(transferWeightThis * (givenWarmth / 100) * (fullitemcounter / 100)))
                                    If transferWeightThis > 0 And transferQtyThis = 0 Then transferQtyThis = 1

                                    transferQtyThis = transferQtyThis - transferItemsThis
                                    ' Cost in logistic points is the quantity times the item's
                                    ' points per unit.
                                    remainingTransferWeight = transferQtyThis * reinfListItemID

                                    If unitwasmovedthisloop = True Then
                                        remainingTransferWeight = 0
                                    End If

                                    ' When points run short, the quantity is scaled down in
                                    ' proportion. For example, 15 units at 2 points cost 30; with
                                    ' 20 points left, floor(15 * 20 / 30) = 10 units go, at a cost
                                    ' of 20.
                                    If remainingTransferWeight > pickupPoints Then
                                        transferQtyThis = CInt(Floor(transferQtyThis * pickupPoints / remainingTransferWeight))
                                        remainingTransferWeight = pickupPoints
                                        If reducedPickupPoints(m) = False Then reducedPickupPoints(m) = True
                                    End If

                                    ' The location's stock caps the quantity: a negative stock
                                    ' counts as 0, and an item it does not hold gives 0.
                                    findentry = game.Data.LocObj(ITUrestitems).items.list.FindNr(transferListItemID, -1, -1, -1, -1, -1)

                                    If findentry > -1 Then
                                        relationship = game.Data.LocObj(ITUrestitems).items.list.Weight(findentry)
                                        If relationship < 0 Then relationship = 0
                                        If transferQtyThis > relationship Then
                                            transferQtyThis = relationship
                                            If reducedPickupTons(m) = False Then reducedPickupTons(m) = True
                                        End If
                                    Else
                                        transferQtyThis = 0
                                        If reducedPickupTons(m) = False Then reducedPickupTons(m) = True
                                    End If

                                    If transferQtyThis > 0 Then

                                        If unitwasmovedthisloop = True Then

                                            ' Goods taken on the location hex are treated as a
                                            ' pickup with value 100.
                                            pickupAdress.x = game.Data.LocObj(ITUrestitems).X
                                            pickupAdress.y = game.Data.LocObj(ITUrestitems).Y
                                            pickupAdress.data2 = 100

                                            ' Keeps the lowest pickup value per unit across items
                                            ' and zones; the first value seen is always taken.
                                            If Not unitAPdone(m) Or pickupAdress.data2 < lowestLISonTrajectory(m) Then
                                                unitAPdone(m) = True
                                                lowestLISonTrajectory(m) = pickupAdress.data2
                                            End If
                                        Else
                                            ' Picks a hex from the unit's reach list for a pickup
                                            ' of this quantity from the location; data2 is the
                                            ' value logged as the organic AP needed there.
                                            pickupAdress = LIS_GetUnitBestCoordinate(game.Data.UnitObj(m).tempCoords, transferQtyThis, True, game.Data.LocObj(ITUrestitems).X, game.Data.LocObj(ITUrestitems).Y)
                                            If pickupAdress.onmap = True Then
                                                enoughfullqty = False
                                                AddPLog("Best pickup adress: " & CStr(pickupAdress.x) & "," & CStr(pickupAdress.y) & ", organic ap need for pickup= " & CStr(pickupAdress.data2))

                                                ' Within twice the tolerance, item 7 may reach its
                                                ' full request, while other items are capped at
                                                ' request * data2 / 100. For example, request 50
                                                ' with data2 40 gives a cap of 20, so with 15
                                                ' already received, at most 5 more go.
                                                If pickupAdress.data2 < 2 * x3 Then
                                                    If game.Data.UnitObj(m).tempRequestItems.Id(transferItemsTotal) = 7 Then
                                                        maxQty = CInt(Floor(game.Data.UnitObj(m).tempRequestItems.Weight(transferItemsTotal)))
                                                        enoughfullqty = True
                                                    Else
                                                        maxQty = CInt(Floor(game.Data.UnitObj(m).tempRequestItems.Weight(transferItemsTotal) * pickupAdress.data2 / 100))
                                                    End If

                                                    If transferQtyThis + transferItemsThis > maxQty Then
                                                        transferQtyThis = maxQty - transferItemsThis
                                                        If transferQtyThis < 0 Then transferQtyThis = 0
                                                    End If
                                                End If

                                                ' An item 7 pickup with full allowance is left out
                                                ' of the lowest pickup value.
                                                If (Not unitAPdone(m) Or pickupAdress.data2 < lowestLISonTrajectory(m)) AndAlso enoughfullqty = False Then
                                                    unitAPdone(m) = True
                                                    lowestLISonTrajectory(m) = pickupAdress.data2
                                                End If

                                                If transferQtyThis > 0 Then
                                                    ' Lowest logistic points along the route between the
                                                    ' pickup hex and the location. It limits the load
                                                    ' unless the pickup hex is the location itself.
                                                    tempint1 = LIS_GetLowestPointsOnTrajectory(pickupAdress.x, pickupAdress.y, game.Data.LocObj(ITUrestitems).X, game.Data.LocObj(ITUrestitems).Y, True, 0, 1)
                                                    If pickupAdress.x = game.Data.LocObj(ITUrestitems).X And pickupAdress.y = game.Data.LocObj(ITUrestitems).Y Then pickupAtSource = True
                                                    If pickupAtSource = False Then
                                                        If tempint1 < transferWeightThis Then
                                                            If reducedAPInTrajectory(m) = False Then reducedAPInTrajectory(m) = True
                                                        End If

                                                        ' A negative lowest value blocks the item; a
                                                        ' positive value below the cost scales the quantity
                                                        ' in proportion, as with the location's points
                                                        ' above.
                                                        If tempint1 < 0 Then
                                                            transferQtyThis = 0
                                                            remainingTransferWeight = 0
                                                            If reducedAPInTrajectory(m) = False Then reducedAPInTrajectory(m) = True
                                                        ElseIf tempint1 < remainingTransferWeight Then
                                                            transferQtyThis = CInt(Floor(transferQtyThis * tempint1 / remainingTransferWeight))
                                                            remainingTransferWeight = tempint1
                                                            If reducedAPInTrajectory(m) = False Then reducedAPInTrajectory(m) = True
                                                        End If
                                                    End If
                                                End If

                                            Else            'If no pickup adress was found, there can be no transfer to the unit from here.
                                                AddPLog("No pickup hex found for unit.")
                                                If noPickupHexFound(m) = False Then noPickupHexFound(m) = True
                                                transferQtyThis = 0
                                            End If
                                        End If
                                    End If
                                    ' Items blocked by the round rules move nothing, whatever the
                                    ' caps above allowed.
                                    If correctAddorgAPTotal = False Then transferQtyThis = 0
                                    If transferQtyThis > 0 Then
                                        AddPLog("Item: ID" & CStr(transferListItemID) & ", Qty=" & CStr(transferQtyThis) & ", Already transferred: " & CStr(transferItemsThis) & "/" & CStr(transferWeightThis) & ", LogPtsNeed: " & CStr(remainingTransferWeight))
                                        ' Any transfer keeps the pass loop running.
                                        candoSomething = True

                                        remainingTransferWeight2 = transferQtyThis
                                        ' Route points are removed only when goods travel, so not
                                        ' for a unit on the location and not for a pickup at the
                                        ' location hex; both branches use only the OK result.
                                        If (unitwasmovedthisloop = True Or pickupAtSource = True) = False Then
                                            If game.EventRelatedObj.Helper_AirEnabled() = True Then
                                                airResult = LIS_RemovePointsFromTrajectory(pickupAdress.x, pickupAdress.y, remainingTransferWeight, -1, 1, 1)
                                                removeSuccess = airResult.OK
                                            Else
                                                removeSuccess = LIS_RemovePointsFromTrajectory(pickupAdress.x, pickupAdress.y, remainingTransferWeight, -1, 1, 1).OK
                                            End If
                                        End If
                                        ' Stock leaves the location and reaches the unit in the
                                        ' same amount; tempHandledItems records it for the top-up
                                        ' math of later passes and zones.
                                        game.Data.LocObj(ITUrestitems).items.list.RemoveWeight(transferListItemID, transferQtyThis, 0, 0, 0, 0, 0, True, False, True)
                                        game.Data.UnitObj(m).items.list.AddWeight(transferListItemID, remainingTransferWeight2, 0, 0, 0, 0, 0, True, False, False)

                                        game.Data.LocObj(ITUrestitems).AddLog(131, transferListItemID, 0, transferQtyThis)
                                        If shortfallMode = True Then game.Data.UnitObj(m).AddLog(135, transferListItemID, 0, remainingTransferWeight2)
                                        If initialMode = True Then game.Data.UnitObj(m).AddLog(136, transferListItemID, 0, remainingTransferWeight2)
                                        ' SupplyIn is increased by the quantity received.
                                        game.Data.UnitObj(m).SupplyIn = game.Data.UnitObj(m).SupplyIn + remainingTransferWeight2

                                        game.Data.UnitObj(m).tempHandledItems.AddWeight(transferListItemID, transferQtyThis, 0, 0, 0, 0, 0, True, False, False)
                                        ' The location's points and the route bookkeeping apply
                                        ' only to units away from the location hex.
                                        If unitwasmovedthisloop = False Then

                                            ' For a pickup at the location hex, no route points
                                            ' were removed, but the cost still comes off the
                                            ' location's points.
                                            pickupPoints = pickupPoints - remainingTransferWeight
                                            LIS_AddOrganicPointsToTrajectory(pickupAdress.x, pickupAdress.y, transferQtyThis, pickupAdress.data2, m)

                                            AddPLog("--Removed " & CStr(remainingTransferWeight) & " from trajectory " & CStr(pickupAdress.x) & "," & CStr(pickupAdress.y) & " <> " & game.Data.LocObj(ITUrestitems).Name)

                                            ' After route points were removed at a positive cost,
                                            ' the route data from the location is rebuilt with the
                                            ' recalc switch on, so later units see the reduced
                                            ' points.
                                            If removeSuccess = True And remainingTransferWeight > 0 Then
                                                AddPLog("--0 reached--")
                                                recalcPrediction = True
                                                game.HandyFunctionsObj.MakeMovePredictionLIS(game.Data.LocObj(ITUrestitems).X, game.Data.LocObj(ITUrestitems).Y, 0, -1, False, False, False, 0, 999, False, False, recalcPrediction, -1)
                                            End If
                                        End If
                                    End If
                                Else
                                    ' With no points left and the unit off the location, it is
                                    ' flagged as cut by points and gets nothing of this item from
                                    ' this zone.
                                    If reducedPickupPoints(m) = False Then reducedPickupPoints(m) = True
                                End If
                            Next
                            givenWarmth = savedWarmth
                        End If
                    End If
                Next
            Loop
        Next
    End Sub

    ''' <summary>
    ''' Builds each unit's request and maximum item lists from the gap between its template force
    ''' and its current force. When underUnr is given, only that unit and the units in its HQ chain
    ''' are filled. makeLogs controls the request log entries.
    ''' </summary>
    Public Sub LIS_UnitAutoReinforceSetTempLists(Optional ByVal underUnr As Integer = -1, Optional ByVal makeLogs As Boolean = True)
        Dim unr As Integer
        Dim hisID As Integer
        Dim s As Integer
        Dim y As Integer
        Dim undunr As Integer
        Dim sid As Integer
        Dim spa As Integer
        Dim sfReinMinQty As Integer
        Dim sfReinMinQty2 As Integer
        Dim sfQty As Integer
        Dim rtype As Integer
        Dim sld As Boolean
        Dim i As Integer

        Dim sfremainList As SimpleList
        Dim sfremainListB As SimpleList
        Dim sfremainListitems As SimpleList

        ' Every unit gets fresh empty lists first, so units that are skipped, or that fall outside
        ' underUnr, request nothing.
        For unr = 0 To game.Data.UnitCounter
            game.Data.UnitObj(unr).tempRequestItems = New SimpleList()
            game.Data.UnitObj(unr).tempMaxItems = New SimpleList()


            ' Qualifying units belong to the current regime, are not templates, pass the
            ' auto-reinforce rules and are not battlegroups.
            If game.Data.UnitObj(unr).Regime = game.Data.Turn And game.Data.UnitObj(unr).PreDef = -1 And game.HandyFunctionsObj.LIS_AutoReinforceRulesValid(unr) = True And game.HandyFunctionsObj.CheckIsBattlegroup(unr) = False Then
                sld = True
                If underUnr > -1 Then
                    If underUnr = unr Then 'for selected units: They have to be called to be processed immediately.
                        sld = True
                    Else
                        If game.HandyFunctionsObj.IsUnitInHQChain(unr, underUnr) = False Then sld = False
                    End If
                End If

                If sld = True Then
                    hisID = game.Data.UnitObj(unr).Historical
                    If hisID > -1 Then
                        ' The historical unit's first sub part gives the template; when s is -1,
                        ' both lists stay empty.
                        undunr = game.Data.HistoricalUnitObj(hisID).SubParts(0)
                        s = game.HandyFunctionsObj.GetPreDef(undunr)

                        ' y receives the HQ-side log: the direct HQ, or, if that HQ's historical
                        ' type is below 8, its own HQ. If that one is also below 8, no HQ log is
                        ' written, and if the direct HQ has no HQ, the direct HQ is kept.
                        y = -1          'HQ units unr
                        If game.Data.UnitObj(unr).HQ > -1 Then y = game.Data.UnitObj(unr).HQ
                        If y > -1 AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(y).Historical).Type < 8 Then             'If this HQ is a HQ unit, go up again, so requests will be made to the division level
                            If game.Data.UnitObj(y).HQ > -1 Then
                                y = game.Data.UnitObj(y).HQ
                                If game.Data.HistoricalUnitObj(game.Data.UnitObj(y).Historical).Type < 8 Then
                                    y = -1
                                End If
                            End If
                        End If

                        ' Targets come from the template, with each subformation's quantity scaled
                        ' by the unit's replacement percent; for example, 10 at 80 percent gives
                        ' 8. sfremainListB holds only the current reinforcement type, while
                        ' sfremainList also adds the next-state type with the same quantity.
                        sfremainListB = New SimpleList()
                        sfremainList = New SimpleList
                        If s > -1 Then
                            For spa = 0 To game.Data.UnitObj(s).SFCount
                                sid = game.Data.UnitObj(s).SFList(spa)
                                rtype = game.Data.SFObj(sid).Type
                                sfReinMinQty = game.Data.SFTypeObj(rtype).ReinforcementType
                                sfReinMinQty2 = game.Data.SFTypeObj(rtype).ReinforcementType2
                                sfQty = game.Data.SFObj(sid).Qty
                                sfQty = CInt(sfQty * game.Data.UnitObj(unr).SOReplacementPercent / 100)
                                If sfReinMinQty > -1 And sfQty > 0 Then sfremainListB.AddWeight(sfReinMinQty, sfQty, 0, 0, 0, 0, 0, True, False, False)
                                If sfReinMinQty > -1 And sfQty > 0 Then sfremainList.AddWeight(sfReinMinQty, sfQty, 0, 0, 0, 0, 0, True, False, False)      'priority - current state
                                If sfReinMinQty2 > -1 And sfQty > 0 Then sfremainList.AddWeight(sfReinMinQty2, sfQty, 0, 0, 0, 0, 0, True, False, False)    'priority - next state
                            Next
                        End If

                        'Get the current force of the unit into a separate list
                        sfremainListitems = New SimpleList()
                        ' The current force is counted unscaled and only under ReinforcementType.
                        If s > -1 Then
                            For spa = 0 To game.Data.UnitObj(unr).SFCount
                                sid = game.Data.UnitObj(unr).SFList(spa)
                                rtype = game.Data.SFObj(sid).Type
                                sfReinMinQty = game.Data.SFTypeObj(rtype).ReinforcementType
                                sfQty = game.Data.SFObj(sid).Qty
                                If sfReinMinQty > -1 And sfQty > 0 Then sfremainListitems.AddWeight(sfReinMinQty, sfQty, 0, 0, 0, 0, 0, True, False, False)
                            Next
                        End If

                        ' Subtracting the current force from the target leaves the shortfall. For
                        ' example, a target of 8 with 5 present leaves 3, while 9 present leaves
                        ' -1, which removeWeight0orLower drops.
                        sfremainListB.RemoveWeight(sfremainListitems)
                        sfremainList.RemoveWeight(sfremainListitems)

                        sfremainList.removeWeight0orLower()
                        sfremainListB.removeWeight0orLower()

                        ' The shortfall becomes the request list read by LIS_UnitSupply_FromZone;
                        ' log 1 goes to the unit and log 11 to the HQ chosen above.
                        If sfremainListB.Counter > -1 Then
                            game.Data.UnitObj(unr).tempRequestItems = sfremainListB
                            For i = 0 To sfremainListB.Counter
                                If makeLogs = True Then
                                    game.Data.UnitObj(unr).AddLog(1, sfremainListB.Id(i), 0, sfremainListB.Weight(i))
                                    If y > -1 Then game.Data.UnitObj(y).AddLog(11, sfremainListB.Id(i), 0, sfremainListB.Weight(i))
                                End If
                            Next
                        End If

                        ' The max list replaces the empty one when it has at least one entry.
                        If sfremainList.Counter > -1 Then
                            game.Data.UnitObj(unr).tempMaxItems = sfremainList
                        End If
                    End If
                End If
            End If
        Next
    End Sub

End Class
