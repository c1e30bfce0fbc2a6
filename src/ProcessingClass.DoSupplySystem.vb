' Runs one turn of supply distribution for the units of the regime whose turn it is, then
' optionally hands out fuel from a regime-wide pool. DoSupplySystem first resets per-unit supply
' fields. It then ranks the eligible HQs into levels by following parent HQ links down from the
' top HQs. Requests are built bottom-up, deepest level first, so each HQ's request already
' contains its subordinate HQs' shortfalls. Deliveries then run top-down, so an HQ receives from
' its parent before it gives to its own units. Distances come from a movement prediction that
' fills the shared game.EditObj.TempValue and TempCameFrom grids. The delivered share feeds
' LastSupplyPercent, which in turn scales the fuel hand-out. AddSupplyLog and AddSupplyLog2 append
' rows to a configurable string list.
Partial Public Class ProcessingClass
    Inherits Object

    ''' <summary>
    ''' Calls SetCapForUnit for each unit index from 0 through UnitCounter inclusive, but only for
    ''' units of the current turn's regime whose PreDef is -1.
    ''' </summary>
    Public Sub SetCapForUnitS()
        Dim unitNr As Integer
        For unitNr = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(unitNr).Regime = game.Data.Turn And game.Data.UnitObj(unitNr).PreDef = -1 Then
                game.HandyFunctionsObj.SetCapForUnit(unitNr)
            End If
        Next unitNr
    End Sub
    ''' <summary>
    ''' supplyRequested and supplyReceived are indexed by unit number and start at zero. They link
    ''' the request phase, the delivery phase and the final LastSupplyPercent pass. hqLevel is the
    ''' HQ's depth, where -1 means the HQ was never placed. hqRequest is the shortfall an HQ passes
    ''' up to its parent.
    ''' </summary>
    Public Sub DoSupplySystem()
        Dim i, j, m, o, p, level, changed, parentHq, need, balance, available, totalNeed, requestPercent, moveLimit, amount As Integer
        Dim unitNr, requested, deliveryPercent, delivered, lost, toStockpile, toSupply, tries, pathNr As Integer
        Dim facing, oppositeFacing, roadNr, oldPointsFrom, oldPointsTo, oldLevel, newLevel As Integer
        Dim maxFuel, fuelLack, fuelGiven As Integer
        Dim shareFactor As Single
        Dim retry, congested, addTraffic As Boolean
        Dim supplyRequested(game.Data.UnitCounter) As Integer
        Dim supplyReceived(game.Data.UnitCounter) As Integer
        Dim hqDistance(game.Data.UnitCounter) As Integer
        ' Holds the deepest HQ level found; both level loops convert it back with CInt.
        Dim maxLevel As Object
        Dim antiSupplyCheck As Boolean
        Dim subUnits As SimpleList
        Dim path, prediction As CoordList
        Dim curHex, traceHex, nextHex As Coordinate

        ' With no units there is nothing to distribute, so the method leaves before any unit state
        ' is reset.
        If game.Data.UnitCounter < 0 Then Exit Sub
        Dim hqLevel(game.Data.UnitCounter) As Integer
        Dim hqRequest(game.Data.UnitCounter) As Integer

        antiSupplyCheck = False
        ' The flag is passed to every MakeMovePrediction2 call and also gates the traffic tracing
        ' done after each delivery.
        If game.Data.RuleVar(459) > 0 And game.Data.Product >= 6 Then antiSupplyCheck = True
        ' Starts at -1 because the level loop below increments it before its first pass, so that
        ' pass handles level 0.
        level = -1
        For i = 0 To game.Data.UnitCounter
            hqLevel(i) = -1
            hqDistance(i) = 0
            hqRequest(i) = 0
            ' Reserve is cleared for every unit, of any regime, when RuleVar(322) is 1. The other
            ' resets apply only to the current regime's units.
            If game.Data.RuleVar(322) = 1 Then
                game.Data.UnitObj(i).Reserve = 0
            End If
            If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                game.Data.UnitObj(i).SupplyInReq = 0
                game.Data.UnitObj(i).FuelRequested = 0
            End If
            If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 Then
                ' Given units lose this turn's SupplyIn. Other units have SupplyConsume cleared
                ' only while RuleVar(434) is below 1.
                If game.Data.UnitObj(i).UnitIsGiven = False Then
                    If game.Data.RuleVar(434) < 1 Then
                        game.Data.UnitObj(i).SupplyConsume = 0
                    End If
                Else
                    game.Data.UnitObj(i).SupplyIn = 0
                    game.Data.UnitObj(i).FuelRequested = 0

                End If

            End If
        Next i

        ' Each pass places HQs one level deeper and the loop stops after a pass that places
        ' nothing. Example: A is top, B is under A, C is under B. Pass 0 sets A=0, pass 1 sets
        ' B=1, pass 2 sets C=2, pass 3 finds nothing and exits with level 3. An HQ whose parent
        ' chain never reaches an eligible top HQ keeps -1 and is skipped by both later phases.
        Do
            changed = 0
            level = level + 1
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).UnitIsGiven = False And game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).IsHQ = True And game.Data.UnitObj(i).PreDef <= -1 Then
                    If level = 0 Then
                        If game.Data.UnitObj(i).HQ = -1 Then
                            hqLevel(i) = 0
                            changed = 1
                        End If
                    Else
                        If game.Data.UnitObj(i).UnitIsGiven = False And game.Data.UnitObj(i).HQ > -1 And hqLevel(i) = -1 And game.Data.UnitObj(i).PreDef <= -1 Then
                            parentHq = game.Data.UnitObj(i).HQ
                            ' Only parents placed in an earlier pass match level-1. A parent
                            ' placed earlier in this same pass holds the current level, so its
                            ' child waits for the next pass.
                            If hqLevel(parentHq) = level - 1 Then
                                changed = 1
                                hqLevel(i) = level
                            End If
                        End If
                    End If
                End If
            Next i
        Loop While changed > 0
        ' The final pass added nothing, so step back to the deepest filled level; in the A/B/C
        ' example this is 3-1=2. If no top HQ exists, this yields -1 and both level loops are
        ' skipped.
        level = level - 1
        maxLevel = level
        ' With RuleVar(887) set to 1, only level-0 HQs are processed, and subordinates are
        ' gathered through IsUnitInHQChain rather than the direct HQ link. Each top HQ then serves
        ' its whole chain itself.
        If game.Data.RuleVar(887) = 1 Then
            maxLevel = 0
        End If

        ' Request phase, deepest level first. An HQ at level n reads hqRequest of its subordinate
        ' HQs, which was filled while level n+1 was processed.
        For level = CInt(maxLevel) To 0 Step -1
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).UnitIsGiven = False And game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).IsHQ = True And game.Data.UnitObj(i).PreDef <= -1 Then
                    If hqLevel(i) = level Then
                        ' Lets the Windows Forms message loop run between HQs during this long
                        ' pass.
                        System.Windows.Forms.Application.DoEvents()
                        ' Only supply above Reserve counts as available here, and it is floored at
                        ' zero.
                        available = (game.Data.UnitObj(i).Supply) - (game.Data.UnitObj(i).Reserve)
                        totalNeed = 0
                        If available < 0 Then available = 0
                        For p = 0 To game.Data.UnitCounter
                            ' VB's And binds tighter than Or. A unit therefore matches when its HQ
                            ' is i, or when RuleVar(887) is 1 and it lies in i's chain.
                            If game.Data.UnitObj(p).UnitIsGiven = False And game.Data.UnitObj(p).Regime = game.Data.Turn And (game.Data.UnitObj(p).HQ = i Or game.Data.RuleVar(887) = 1 And game.HandyFunctionsObj.IsUnitInHQChain(p, i)) And game.Data.UnitObj(p).PreDef <= -1 Then
                                ' A subordinate HQ contributes its own already-computed shortfall,
                                ' not its raw need. All other units, and every unit when
                                ' RuleVar(887) is 1, contribute UnitSupplyNeed, which is also
                                ' stored as their SupplyInReq.
                                If game.Data.UnitObj(p).IsHQ = True And game.Data.RuleVar(887) < 1 Then
                                    totalNeed = totalNeed + hqRequest(p)
                                    supplyRequested(p) = hqRequest(p)
                                Else

                                    need = game.HandyFunctionsObj.UnitSupplyNeed(p, True, True)

                                    totalNeed = totalNeed + need
                                    supplyRequested(p) = need
                                    game.Data.UnitObj(p).SupplyInReq = need
                                End If
                            End If
                        Next p
                        If game.Data.RuleVar(887) = 1 Then
                            requestPercent = game.HandyFunctionsObj.GetAggregatedSupplyRequest(i, -1)

                        Else
                            requestPercent = game.Data.UnitObj(i).SOSupReqPercent

                        End If
                        ' Only HQs that have a parent scale the subordinate total by
                        ' requestPercent, then add their own need. Example: subordinates total
                        ' 400, requestPercent is 50 and own need is 30, giving 200+30=230. With
                        ' 100 available, hqRequest becomes 130; with 300 available, it becomes 0.
                        If game.Data.UnitObj(i).HQ <> -1 Then
                            totalNeed = CInt(totalNeed * (requestPercent / 100))
                        End If
                        totalNeed = totalNeed + game.HandyFunctionsObj.UnitSupplyNeed(i, False, True)

                        balance = available - totalNeed

                        If balance < 0 Then
                            hqRequest(i) = -balance
                        Else
                            hqRequest(i) = 0
                        End If
                        ' SupplyInReq of an HQ holds the shortfall passed up, not its
                        ' subordinates' total.
                        game.Data.UnitObj(i).SupplyInReq = hqRequest(i)

                    End If
                End If
            Next i
        Next level
        ' Delivery phase, top level first, so an HQ's Supply already includes what its parent sent
        ' before it distributes.
        For level = 0 To CInt(maxLevel)
            For i = 0 To game.Data.UnitCounter
                ' This test does not check UnitIsGiven or PreDef. Such HQs still hold hqLevel -1
                ' from the reset, so the level test below excludes them.
                If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).IsHQ = True Then

                    If level = hqLevel(i) Then

                        ' Unlike the request phase, the whole Supply is shared out here, without
                        ' subtracting Reserve.
                        available = game.Data.UnitObj(i).Supply

                        ' The HQ's own need is in the denominator, so the HQ keeps its
                        ' proportional share simply by not sending it.
                        totalNeed = game.HandyFunctionsObj.UnitSupplyNeed(i, False, True)

                        If available < 0 Then available = 0

                        subUnits = New SimpleList
                        For p = 0 To game.Data.UnitCounter
                            ' Only units placed on the map (X > -1) are served.
                            If game.Data.UnitObj(p).UnitIsGiven = False And game.Data.UnitObj(p).X > -1 And game.Data.UnitObj(p).PreDef <= -1 Then
                                If game.Data.UnitObj(p).Regime = game.Data.Turn And (game.Data.UnitObj(p).HQ = i Or game.Data.RuleVar(887) = 1 And game.HandyFunctionsObj.IsUnitInHQChain(p, i)) Then
                                    If game.Data.UnitObj(p).IsHQ = True And game.Data.RuleVar(887) < 1 Then
                                        totalNeed = totalNeed + hqRequest(p)
                                    Else
                                        need = game.HandyFunctionsObj.UnitSupplyNeed(p, True, True)

                                        totalNeed = totalNeed + need
                                    End If
                                End If
                            End If
                        Next p

                        ' SupplyReq records subordinate demand only; the HQ's own need is
                        ' subtracted back out.
                        game.Data.UnitObj(i).SupplyReq = totalNeed - game.HandyFunctionsObj.UnitSupplyNeed(i, False, True)

                        ' totalNeed > available >= 0 implies totalNeed is positive, so this
                        ' division cannot be by zero. Example: 300 available against 400 needed
                        ' gives 0.75, so a subordinate needing 100 is planned Int(75)=75.
                        If totalNeed > available Then
                            shareFactor = CSng(available / totalNeed)
                        Else
                            shareFactor = 1
                        End If

                        For p = 0 To game.Data.UnitCounter
                            If game.Data.UnitObj(p).UnitIsGiven = False And game.Data.UnitObj(p).X > -1 And game.Data.UnitObj(p).PreDef <= -1 Then
                                If game.Data.UnitObj(p).Regime = game.Data.Turn And (game.Data.UnitObj(p).HQ = i Or game.Data.RuleVar(887) = 1 And game.HandyFunctionsObj.IsUnitInHQChain(p, i)) Then
                                    amount = 0

                                    ' Here the HQ test is the opposite of the request phase. In
                                    ' chain mode, subordinate HQs are planned by their own
                                    ' UnitSupplyNeed rather than hqRequest.
                                    If game.Data.UnitObj(p).IsHQ = False Or game.Data.RuleVar(887) = 1 Then
                                        amount = game.HandyFunctionsObj.UnitSupplyNeed(p, True, True)

                                    ElseIf game.Data.UnitObj(p).IsHQ = True Then
                                        amount = amount + hqRequest(p)

                                    End If

                                    amount = CInt(Int(amount * shareFactor))

                                    ' Id is the unit, Data1 is the planned amount, and Data2 is
                                    ' set to 1 below to mark units that must be skipped.
                                    subUnits.Add(p, 0, amount, 0, 0, 0, 0, True, False)

                                End If
                            End If
                        Next p


                        If subUnits.Counter > -1 Then
                            ' An HQ that is off the map delivers nothing; its subordinates' plans
                            ' are dropped.
                            If game.Data.UnitObj(i).X > -1 Then

                                moveLimit = CInt(game.Data.RuleVar(99))

                                ' Between the two MakeFuzzyOwner calls, map 0's hex Regime values
                                ' are copied into TempValue2(0). The route check further down
                                ' compares this snapshot with Turn.
                                If game.Data.RuleVar(455) > 0 Then

                                    game.HandyFunctionsObj.MakeFuzzyOwner(True, False, game.Data.Turn, False)
                                    For m = 0 To game.Data.MapObj(0).MapWidth
                                        For o = 0 To game.Data.MapObj(0).MapHeight
                                            game.EditObj.TempValue2(0).Value(m, o) = game.Data.MapObj(0).HexObj(m, o).Regime
                                        Next o
                                    Next m
                                    game.HandyFunctionsObj.MakeFuzzyOwner(False, False, game.Data.Turn, False)
                                End If

                                moveLimit = CInt(game.Data.RuleVar(99))

                                ' The code below reads TempValue as a per-hex cost, compared to
                                ' RuleVar(3) and RuleVar(51..53). It reads TempCameFrom(0) as the
                                ' previous hex back toward this HQ, followed until onmap is False.
                                prediction = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, moveLimit, 99, CInt(game.Data.RuleVar(3)), game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, antiSupplyCheck, False, 0, 1.0F, 0, 0, False, 0, -1)

                                ' hqDistance(i) is recorded only when RuleVar(324) is 1 and the
                                ' regime is not AI. Adding it to every hex makes cost accumulate
                                ' down the chain. Example: an HQ reached at cost 40 serving a unit
                                ' 30 further on gives 70 against the thresholds.
                                If hqDistance(i) > 0 Then

                                    For j = 0 To game.Data.MapCounter
                                        For m = 0 To game.Data.MapObj(j).MapWidth
                                            For o = 0 To game.Data.MapObj(j).MapHeight
                                                With game.EditObj.TempValue(j)
                                                    .Value(m, o) = .Value(m, o) + hqDistance(i)
                                                End With
                                            Next
                                        Next
                                    Next j
                                End If

                                ' Units whose hex costs more than RuleVar(3) get Data2=1 and
                                ' receive nothing from this HQ.
                                For p = 0 To subUnits.Counter
                                    If game.EditObj.TempValue(game.Data.UnitObj(subUnits.Id(p)).Map).Value(game.Data.UnitObj(subUnits.Id(p)).X, game.Data.UnitObj(subUnits.Id(p)).Y) > game.Data.RuleVar(3) Then
                                        subUnits.Data2(p) = 1
                                    Else
                                        subUnits.Data2(p) = 0

                                    End If
                                Next p


                                For p = 0 To subUnits.Counter

                                    ' The route check walks TempCameFrom from the unit back toward
                                    ' the HQ. It scans the path from the HQ end, and the first hex
                                    ' not owned by Turn in the snapshot gets FuzzyBlock=1.
                                    ' Ownership and the prediction are then redone and the route
                                    ' is retried. After 1000 tries the unit is marked unreachable.
                                    If game.Data.RuleVar(455) > 0 Then

                                        If subUnits.Data2(p) = 0 Then
                                            retry = True

                                            tries = 0


                                            Do While retry

                                                tries = tries + 1


                                                retry = False
                                                path = New CoordList
                                                curHex.x = game.Data.UnitObj(subUnits.Id(p)).X
                                                curHex.y = game.Data.UnitObj(subUnits.Id(p)).Y

                                                curHex.onmap = True

                                                ' The unit's own hex is not added. Each step stores
                                                ' the predecessor, so an empty path means no
                                                ' predecessor was recorded.
                                                Do While curHex.onmap
                                                    curHex = game.EditObj.TempCameFrom(0).Value(curHex.x, curHex.y)
                                                    If curHex.onmap Then path.AddCoord(curHex.x, curHex.y, 0)
                                                Loop

                                                If path.counter > -1 Then
                                                    retry = False
                                                    For pathNr = path.counter To 0 Step -1
                                                        If game.EditObj.TempValue2(0).Value(path.coord(pathNr).x, path.coord(pathNr).y) <> game.Data.Turn Then
                                                            game.Data.MapObj(0).HexObj(path.coord(pathNr).x, path.coord(pathNr).y).FuzzyBlock = 1
                                                            game.HandyFunctionsObj.MakeFuzzyOwner(False, False, game.Data.Turn, False)
                                                            moveLimit = CInt(game.Data.RuleVar(99))

                                                            ' This replaces the shared TempValue and
                                                            ' TempCameFrom grids. Later subordinates of this HQ
                                                            ' are therefore routed and costed on the new result,
                                                            ' while their Data2 marks from the first check are
                                                            ' not recomputed.
                                                            prediction = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, moveLimit, 99, CInt(game.Data.RuleVar(3)), game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, antiSupplyCheck, False, 0, 1.0F, 0, 0, False, 0, -1)

                                                            retry = True
                                                            Exit For

                                                        End If

                                                    Next pathNr

                                                End If

                                                ' The retry loop ends only with an all-owned path.
                                                ' Data2 stays 0 if the unit's cost is still within
                                                ' RuleVar(3).
                                                If retry = False Then
                                                    If game.EditObj.TempValue(game.Data.UnitObj(subUnits.Id(p)).Map).Value(game.Data.UnitObj(subUnits.Id(p)).X, game.Data.UnitObj(subUnits.Id(p)).Y) > game.Data.RuleVar(3) Then
                                                        subUnits.Data2(p) = 1
                                                    End If
                                                End If
                                                If tries > 999 Then
                                                    retry = False
                                                    subUnits.Data2(p) = 1
                                                End If


                                            Loop
                                        End If
                                    End If

                                    If subUnits.Data2(p) = 0 Then


                                        unitNr = subUnits.Id(p)
                                        amount = subUnits.Data1(p)

                                        requested = amount


                                        ' Each later threshold test overrides the earlier ones.
                                        ' Example: with a cost of 60 and thresholds 20/40/80, the
                                        ' percentage ends at 50.
                                        deliveryPercent = 100


                                        If game.EditObj.TempValue(game.Data.UnitObj(subUnits.Id(p)).Map).Value(game.Data.UnitObj(subUnits.Id(p)).X, game.Data.UnitObj(subUnits.Id(p)).Y) > game.Data.RuleVar(51) Then deliveryPercent = 75
                                        If game.EditObj.TempValue(game.Data.UnitObj(subUnits.Id(p)).Map).Value(game.Data.UnitObj(subUnits.Id(p)).X, game.Data.UnitObj(subUnits.Id(p)).Y) > game.Data.RuleVar(52) Then deliveryPercent = 50
                                        If game.EditObj.TempValue(game.Data.UnitObj(subUnits.Id(p)).Map).Value(game.Data.UnitObj(subUnits.Id(p)).X, game.Data.UnitObj(subUnits.Id(p)).Y) > game.Data.RuleVar(53) Then deliveryPercent = 25
                                        ' With RuleVar(434) set, the percentage is taken relative
                                        ' to the unit's SOSupReqPercent. Example: 50 delivered
                                        ' against 80 gives Int(5000/80)=62; 80 or less against 50
                                        ' gives the full 100.
                                        If game.Data.RuleVar(434) > 0 Then
                                            If game.Data.UnitObj(unitNr).SOSupReqPercent <= deliveryPercent Then
                                                deliveryPercent = 100
                                            Else
                                                deliveryPercent = CInt(Int((deliveryPercent * 100) / game.Data.UnitObj(unitNr).SOSupReqPercent))
                                            End If
                                        End If
                                        ' delivered keeps this pre-loss figure. The HQ pays
                                        ' delivered, while the unit only gets amount after the
                                        ' loss below.
                                        amount = CInt(Int(requested * deliveryPercent / 100))

                                        delivered = amount

                                        lost = game.HandyFunctionsObj.GetAntiSupply(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y, game.Data.UnitObj(unitNr).Map)

                                        ' GetAntiSupply's result is used as a percentage. Example:
                                        ' 62 delivered with 10 gives a loss of Int(6.2)=6, so the
                                        ' unit gets 56.
                                        lost = CInt(Int(amount * (lost / 100)))
                                        amount = amount - lost
                                        game.Data.RegimeObj(game.Data.Turn).SASSupplyLost = game.Data.RegimeObj(game.Data.Turn).SASSupplyLost + lost
                                        game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y, game.Data.UnitObj(unitNr).Map, lost, 0, 0)

                                        If game.Data.RuleVar(324) = 1 And Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                            hqDistance(unitNr) = game.EditObj.TempValue(game.Data.UnitObj(unitNr).Map).Value(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y)
                                        End If
                                        If game.Data.UnitObj(unitNr).Supply < 0 Then game.Data.UnitObj(unitNr).Supply = 0


                                        ' Anything beyond the unit's need plus its own hqRequest
                                        ' goes to the stockpile. Example: 56 arriving against a
                                        ' need of 40 and a request of 0 puts 40 into Supply and 16
                                        ' into the stockpile. Stockpile above GetMaxStockpile is
                                        ' cut off and not returned.
                                        toStockpile = amount - (game.HandyFunctionsObj.UnitSupplyNeed(unitNr, True, False) + hqRequest(unitNr))
                                        If toStockpile < 0 Then toStockpile = 0

                                        toSupply = amount - toStockpile
                                        game.Data.UnitObj(unitNr).Supply = game.Data.UnitObj(unitNr).Supply + toSupply
                                        game.Data.UnitObj(unitNr).StockpileCurrent = game.Data.UnitObj(unitNr).StockpileCurrent + toStockpile
                                        If game.Data.UnitObj(unitNr).StockpileCurrent > game.HandyFunctionsObj.GetMaxStockpile(unitNr) Then game.Data.UnitObj(unitNr).StockpileCurrent = game.HandyFunctionsObj.GetMaxStockpile(unitNr)

                                        ' supplyReceived counts the post-loss amount, so
                                        ' LastSupplyPercent reflects both distance cuts and
                                        ' losses.
                                        supplyReceived(unitNr) = supplyReceived(unitNr) + amount

                                        game.Data.UnitObj(unitNr).SupplyLost = game.Data.UnitObj(unitNr).SupplyLost + lost

                                        game.Data.UnitObj(unitNr).SupplyIn = game.Data.UnitObj(unitNr).SupplyIn + amount


                                        game.Data.UnitObj(i).SupplyOut = game.Data.UnitObj(i).SupplyOut + delivered
                                        ' Data1 is reduced by what arrived, while the HQ's Supply
                                        ' and SupplyOut change by the pre-loss delivered amount.
                                        subUnits.Data1(p) = subUnits.Data1(p) - amount
                                        game.Data.UnitObj(i).Supply = game.Data.UnitObj(i).Supply - delivered
                                        ' Walks the route from the unit back toward the HQ, adding
                                        ' delivered as traffic on both sides of each hex edge
                                        ' crossed.
                                        If antiSupplyCheck Then

                                            traceHex.x = game.Data.UnitObj(unitNr).X
                                            traceHex.y = game.Data.UnitObj(unitNr).Y
                                            congested = False
                                            roadNr = 0
                                            Do While (game.EditObj.TempCameFrom(0).Value(traceHex.x, traceHex.y).onmap = True)
                                                roadNr = roadNr + 1
                                                nextHex = game.EditObj.TempCameFrom(0).Value(traceHex.x, traceHex.y)
                                                ' Facings run 0..5 and the opposite side is three
                                                ' steps around. Example: facing 4 gives 7, wrapped
                                                ' to 1.
                                                facing = game.HandyFunctionsObj.HexFacing(traceHex.x, traceHex.y, 0, nextHex.x, nextHex.y, 0) - 1
                                                oppositeFacing = facing + 3
                                                If oppositeFacing > 5 Then oppositeFacing = oppositeFacing - 6


                                                addTraffic = True

                                                ' No traffic is counted on an edge where
                                                ' RuleVar(723) is set, both sides carry a road whose
                                                ' type has blockRailType > -1, and neither hex has
                                                ' blockRail set.
                                                If game.Data.RuleVar(723) > 0 AndAlso game.Data.MapObj(0).HexObj(traceHex.x, traceHex.y).RoadType(facing) > -1 AndAlso game.Data.MapObj(0).HexObj(nextHex.x, nextHex.y).RoadType(oppositeFacing) > -1 Then
                                                    If game.Data.RoadTypeObj(game.Data.MapObj(0).HexObj(traceHex.x, traceHex.y).RoadType(facing)).blockRailType > -1 AndAlso game.Data.RoadTypeObj(game.Data.MapObj(0).HexObj(nextHex.x, nextHex.y).RoadType(oppositeFacing)).blockRailType > -1 Then
                                                        If game.Data.MapObj(0).HexObj(traceHex.x, traceHex.y).blockRail < 1 AndAlso game.Data.MapObj(0).HexObj(nextHex.x, nextHex.y).blockRail < 1 Then
                                                            addTraffic = False

                                                        End If

                                                    End If
                                                End If


                                                If addTraffic = True Then
                                                    oldPointsFrom = game.Data.MapObj(0).HexObj(traceHex.x, traceHex.y).LISpoints(facing)
                                                    oldPointsTo = game.Data.MapObj(0).HexObj(nextHex.x, nextHex.y).LISpoints(oppositeFacing)

                                                    game.Data.MapObj(0).HexObj(traceHex.x, traceHex.y).LISpoints(facing) = game.Data.MapObj(0).HexObj(traceHex.x, traceHex.y).LISpoints(facing) + delivered

                                                    game.Data.MapObj(0).HexObj(nextHex.x, nextHex.y).LISpoints(oppositeFacing) = game.Data.MapObj(0).HexObj(nextHex.x, nextHex.y).LISpoints(oppositeFacing) + delivered


                                                    roadNr = game.Data.MapObj(0).HexObj(traceHex.x, traceHex.y).RoadType(facing)
                                                    If roadNr > -1 Then
                                                        If game.Data.RoadTypeObj(roadNr).trafficPoints > 0 Then

                                                            ' Congestion means the integer traffic level rose.
                                                            ' Example: with trafficPoints 100, going from 180 to
                                                            ' 210 points moves the level from 1 to 2.
                                                            oldLevel = CInt(Int((oldPointsFrom * 1) / game.Data.RoadTypeObj(roadNr).trafficPoints))
                                                            newLevel = CInt(Int((game.Data.MapObj(0).HexObj(traceHex.x, traceHex.y).LISpoints(facing) * 1) / game.Data.RoadTypeObj(roadNr).trafficPoints))
                                                            If newLevel > oldLevel Then congested = True
                                                        End If
                                                    End If

                                                    roadNr = game.Data.MapObj(0).HexObj(nextHex.x, nextHex.y).RoadType(oppositeFacing)
                                                    If roadNr > -1 Then
                                                        If game.Data.RoadTypeObj(roadNr).trafficPoints > 0 Then

                                                            oldLevel = CInt(Int((oldPointsTo * 1) / game.Data.RoadTypeObj(roadNr).trafficPoints))
                                                            newLevel = CInt(Int((game.Data.MapObj(0).HexObj(nextHex.x, nextHex.y).LISpoints(oppositeFacing) * 1) / game.Data.RoadTypeObj(roadNr).trafficPoints))
                                                            If newLevel > oldLevel Then congested = True
                                                        End If
                                                    End If
                                                End If

                                                traceHex = game.EditObj.TempCameFrom(0).Value(traceHex.x, traceHex.y)
                                                If roadNr > 999 Then Exit Do
                                            Loop

                                            ' After a traffic level rises, the prediction is
                                            ' recomputed, so the remaining subordinates of this HQ
                                            ' are routed on fresh TempValue and TempCameFrom
                                            ' grids.
                                            If congested = True Then

                                                moveLimit = CInt(game.Data.RuleVar(99))

                                                prediction = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, moveLimit, 99, CInt(game.Data.RuleVar(3)), game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, game.Data.UnitObj(i).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, antiSupplyCheck, False, 0, 1.0F, 0, 0, False, 0, -1)

                                            End If
                                        End If


                                    End If
                                Next p


                            End If
                        End If
                    End If
                End If
            Next i

        Next level

        ' Gives the share of the requested supply that arrived, or -1 when nothing was requested.
        ' Example: 56 received of 100 requested gives 56.
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                If supplyRequested(i) > 0 Then
                    game.Data.UnitObj(i).LastSupplyPercent = CInt(Int((supplyReceived(i) / supplyRequested(i)) * 100))
                Else
                    game.Data.UnitObj(i).LastSupplyPercent = -1
                End If
            End If
        Next i

        ' fuel deployment
        If game.Data.RuleVar(435) > 0 Then
            ' Only runs when RuleVar(435) is above 0; that value also selects the RegimeSlot
            ' holding the regime's fuel pool. First pass: total the fuel shortfall of
            ' current-regime units with PreDef -1 and a positive maximum reserve.
            Dim fuelLackSum As Integer = 0
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 Then
                    maxFuel = game.HandyFunctionsObj.UnitMaximumFuelReserve(i)

                    If maxFuel > 0 Then


                        fuelLack = maxFuel - game.Data.UnitObj(i).Fuel
                        If fuelLack > 0 Then
                            fuelLackSum += fuelLack

                        End If
                    End If


                End If

            Next i

            If fuelLackSum > 0 Then
                Dim fuelFrac As Single = 0.0!

                If game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(game.Data.RuleVar(435))) > 0 Then
                    ' The pool is spread in proportion to each unit's shortfall, capped at 1 so no
                    ' unit gets more than it lacks. A pool of zero or less gives nothing.
                    fuelFrac = CSng(game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(game.Data.RuleVar(435))) / fuelLackSum)
                Else
                    fuelFrac = 0
                End If

                If fuelFrac > 1 Then fuelFrac = 1

                ' Every eligible unit gets its FuelRequested and FuelReceived reset and
                ' recomputed. Fuel is only granted when LastSupplyPercent is positive, so units
                ' marked -1 receive none.
                For i = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).PreDef = -1 Then

                        game.Data.UnitObj(i).FuelRequested = 0
                        game.Data.UnitObj(i).FuelReceived = 0

                        maxFuel = game.HandyFunctionsObj.UnitMaximumFuelReserve(i)
                        fuelLack = Math.Max(0, maxFuel - game.Data.UnitObj(i).Fuel)

                        game.Data.UnitObj(i).FuelRequested = fuelLack

                        If fuelLack > 0 And game.Data.UnitObj(i).LastSupplyPercent > 0 Then

                            ' Poorly supplied units get proportionally less fuel. Example: lack
                            ' 50, fraction 0.5 and LastSupplyPercent 80 give Int(20)=20, which is
                            ' taken out of the regime pool.
                            fuelGiven = CInt(Int(fuelLack * fuelFrac * game.Data.UnitObj(i).LastSupplyPercent / 100.0!))

                            game.Data.UnitObj(i).FuelReceived = fuelGiven

                            game.Data.UnitObj(i).Fuel += fuelGiven
                            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(game.Data.RuleVar(435))) -= fuelGiven

                        End If
                    End If
                Next

            End If
        End If

    End Sub
    ''' <summary>
    ''' Logging happens only when RuleVar(499) names a string list that GetStringListByID finds;
    ''' otherwise this returns silently. The row begins with the current turn, then the arguments in
    ''' order. The tenth column is left empty before ap and texty, and every remaining column is
    ''' blank.
    ''' </summary>
    Public Sub AddSupplyLog(ByVal fromUnitId As Integer, ByVal fromLocId As Integer, ByVal tooUnitId As Integer, ByVal tooLocId As Integer, ByVal type As Integer, ByVal phase As Integer, ByVal request As Integer, ByVal delivered As Integer, ByVal ap As Integer, ByVal texty As String)

        Dim listNr As Integer
        Dim turnString As String
        If game.Data.RuleVar(499) < 1 Then Exit Sub

        listNr = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(499)))
        If listNr = -1 Then Exit Sub


        turnString = game.Data.Turn.ToString
        game.Data.StringListObj(listNr).AddRowWithData(turnString, fromUnitId.ToString, fromLocId.ToString, tooUnitId.ToString, tooLocId.ToString, type.ToString, phase.ToString, request.ToString, delivered.ToString, "", ap.ToString, texty, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")


    End Sub

    ''' <summary>
    ''' Writes the same row layout as AddSupplyLog, except that the four columns after texty hold
    ''' nonDelSource, nonDelAP, nonDelTraffic and nonDelTrafficDist instead of blanks.
    ''' </summary>
    Public Sub AddSupplyLog2(ByVal fromUnitId As Integer, ByVal fromLocId As Integer, ByVal tooUnitId As Integer, ByVal tooLocId As Integer, ByVal type As Integer, ByVal phase As Integer, ByVal request As Integer, ByVal delivered As Integer, ByVal ap As Integer, ByVal texty As String, ByVal nonDelSource As Integer, ByVal nonDelAP As Integer, ByVal nonDelTraffic As Integer, ByVal nonDelTrafficDist As Integer)

        Dim listNr As Integer
        Dim turnString As String
        If game.Data.RuleVar(499) < 1 Then Exit Sub

        listNr = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(499)))
        If listNr = -1 Then Exit Sub


        turnString = game.Data.Turn.ToString

        game.Data.StringListObj(listNr).AddRowWithData(turnString, fromUnitId.ToString, fromLocId.ToString, tooUnitId.ToString, tooLocId.ToString, type.ToString, phase.ToString, request.ToString, delivered.ToString, "", ap.ToString, texty, nonDelSource.ToString, nonDelAP.ToString, nonDelTraffic.ToString, nonDelTrafficDist.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "")


    End Sub

End Class
