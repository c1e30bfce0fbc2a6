Partial Public Class ProcessingClass

    ''' <summary>
    ''' Handles all supply related issues - delivery of supply and fuel from supply sources and supply bases to units and bases, also resets supply variables (we only do this at certain points in the turn process)
    ''' </summary>
    Sub DoSupplyBaseSystem(ByVal depleteMode As Boolean, ByVal buildUpMode As Boolean, ByVal evacuateMode As Boolean, ByVal finalMode As Boolean, ByVal supplySourceMode As Boolean)

        ' The mode flags choose the work. finalMode only removes empty sources and drained
        ' bases, then returns. Otherwise each supplier runs over PhaseCount phases: in
        ' depleteMode, bases in mode 3 feed units; in buildUpMode, bases in mode 2 draw from
        ' supply sources; in evacuateMode, bases in mode 4 push their stock to supply sources;
        ' in supplySourceMode, sources feed units.
        Dim MapNr As Integer
        ' Location index of the supplier being handled. In finalMode it is the location checked
        ' for removal. In the delivery phases it is always the base or source that is running,
        ' while TargetId names the other end of each transfer.
        Dim SourceLoc As Integer
        ' Receiver list for the running supplier, rebuilt in phase 1. Id holds a unit index in
        ' deplete and source modes, and a supply source's location index in build-up and
        ' evacuation. Data2 is 0 for a receiver in range and 1 for one that is out of range or
        ' whose path stayed blocked.
        Dim SuppSar As SimpleList
        ' Whole-call totals that only feed the summary rows at the end. The Requested pair is
        ' added to from the phase 1 receiver scan. The Given pair grows with every delivery in
        ' every phase and every pass.
        Dim TotalFuelGiven, TotalFuelRequested, TotalSupplyGiven, TotalSupplyRequested As Integer
        ' Scratch integers that are reused for unrelated values from block to block, so none of
        ' them keeps its meaning across steps. Value8 also carries the RuleVar(99) argument of the
        ' path searches, which is why it is reloaded before each search.
        Dim Value, Value2, Value3, Value4, Value5, Value6, Value7, Value8 As Integer
        ' TotalSupplyRequest and TotalFuelRequest are worked out again for each receiver in each
        ' phase. In finalMode TotalSupplyRequest holds the amount destroyed. Amount is a capacity
        ' cap in finalMode and in the request setup, and the traffic load during delivery.
        Dim TotalSupplyRequest, TotalFuelRequest, Amount As Integer
        ' Receiver index: a unit index in deplete and source modes, and a location index in
        ' build-up and evacuation. Every array or object lookup that uses it must match the mode.
        Dim TargetId As Integer
        Dim ExtraTotal, ExtraLeft, ExtraShare As Integer
        ' Cursor that walks TempCameFrom back from a receiver during the RuleVar(455) path check.
        Dim PathCoord As Coordinate
        Dim SupplyLeft, FuelLeft As Integer
        ' Step pair used to record a unit's spoke, and to take history back off the spokes of
        ' earlier phases.
        Dim PathFrom, PathTo As Coordinate
        ' Step pair for the traffic walk that adds LISpoints along the path after a delivery.
        Dim LisFrom, LisTo As Coordinate
        ' Fixed per-receiver totals that the failure branch uses to cap how much missed share may
        ' be booked onto spokes.
        Dim SupplyTotalReq, FuelTotalReq As Integer
        ' Step pair for booking a missed share onto earlier spokes in the failure branch.
        Dim SpokeFrom, SpokeTo As Coordinate
        Dim Use_New_Delivery_System As Boolean
        ' Each row links a supplier hex to the Id of the SuppBaser entry that runs it. It is only
        ' read when RuleVar(726) builds a start list.
        Dim SuppBaserR As SimpleList
        Dim SupplyStarted As Boolean
        ' StartPass is 1 or 2 and decides whether the priority pass runs. HexX and HexY first walk
        ' the map and then hold the running supplier's hex. MapX and MapY are only used to copy
        ' the ownership snapshot.
        Dim StartPass, HexX, HexY, MapX, MapY, Counter As Integer
        ' One entry per supplier to run. Id is HexX * 1000 + HexY, Data1 and Data2 hold the hex,
        ' and Weight counts how often the supplier has run.
        Dim SuppBaser As SimpleList
        ' BaseNr indexes SuppBaser, PhaseCount is 10 or 8, and Pass runs from StartPass up to 2.
        Dim BaseNr, PhaseCount, Pass As Integer
        ' The search result is stored here, but the code below reads what the search leaves in
        ' EditObj.TempValue and TempCameFrom.
        Dim PredictionList As CoordList
        ' A unit's request share in percent. A value of 999 or more puts the unit in pass 1, and
        ' the value is then capped to 100 before use.
        Dim RequestPercent As Integer
        ' Names of supply sources already met under RuleVar(726), so that later sources with the
        ' same name join the first one's supplier.
        Dim SourceNames As SimpleStringList
        Dim PathCoords(250) As Coordinate
        ' One size covers units and locations, because these arrays are indexed by unit ids in
        ' the unit modes and by location ids in the base modes. The arrays are created on
        ' every call, so they start at zero.
        Dim UnitTotal As Integer = Math.Max(game.Data.UnitCounter, game.Data.LocCounter)
        ' Supply sent to each unit so far in this call, summed over all suppliers and phases. Each
        ' phase allowance subtracts it, so a unit served by one supplier asks the next supplier
        ' only for the rest.
        Dim SupplySentUnit(UnitTotal + 1) As Integer
        ' A unit's full scaled supply request, kept as the largest value seen. It is set during
        ' phase 1 and read in every later phase.
        Dim SupplyUnitTotal(UnitTotal + 1) As Integer
        ' Supply request of a base in build-up and evacuation, indexed by the running base's
        ' location and kept as the largest value seen.
        Dim SupplyRequestBase(UnitTotal + 1) As Integer
        ' Supply moved by each running base so far in this call. It is subtracted from the base's
        ' phase allowance.
        Dim SupplySentBase(UnitTotal + 1) As Integer
        ' Fuel sent to each unit so far in this call, the fuel counterpart of SupplySentUnit.
        Dim FuelSentUnit(UnitTotal + 1) As Integer
        ' A unit's full scaled fuel request, the fuel counterpart of SupplyUnitTotal.
        Dim FuelUnitTotal(UnitTotal + 1) As Integer
        ' Fuel request of a base in build-up and evacuation, the counterpart of SupplyRequestBase.
        Dim FuelRequestBase(UnitTotal + 1) As Integer
        ' Fuel moved by each running base so far in this call.
        Dim FuelSentBase(UnitTotal + 1) As Integer
        ' Per-unit result of the binary fuel roll: -1 when no roll was made, 100 after a success
        ' and 0 after a failure. It is set in phase 1 and only read in later phases.
        Dim FuelRoll(UnitTotal + 1) As Integer
        ' Per-location flow totals for the summary rows. Out is booked on the giving location and
        ' In on the receiving one, so in build-up the source carries Out and the base carries In.
        Dim LocSupplyOut(UnitTotal + 1) As Integer
        Dim LocFuelOut(UnitTotal + 1) As Integer
        Dim LocSupplyIn(UnitTotal + 1) As Integer
        Dim LocFuelIn(UnitTotal + 1) As Integer
        ' Per unit and phase, the hexes from the unit back toward the supplier that served it
        ' first in that phase. It stays Nothing when no spoke was recorded.
        Dim FromBaseSpoke(,) As CoordList
        ' Per unit and phase, the booked share of supply and fuel together. These values become
        ' the weights when history is moved between spokes.
        Dim FromBaseSuppliedUnit(,) As Integer
        ' Per unit and phase, the supply and fuel actually delivered, summed over every supplier
        ' that reached the unit.
        Dim FromBaseSuppliedUnitTotal(,) As Integer
        ' Per unit, the logistics percent found in phase 1. Later phases compare against it to
        ' decide how the logs split a shortfall.
        Dim FirstPhasePercent() As Integer
        ' True when RuleVar(459) is set on Product 6 or later. It is passed to every path search
        ' and also allows the traffic update after a delivery.
        Dim ImprovedSupply As Boolean
        ' Set for one hex at a time in finalMode when its location is to be removed.
        Dim RemoveBase As Boolean
        ' Holds the location type index of the base checked in finalMode.
        Dim TSize As Integer
        Dim BaseChecked As Boolean
        ' Keeps the mode read at the start of the check, because Value is reused for the stock
        ' steps before the removal test.
        Dim BaseMode As Integer
        ' False until the first supplier that runs in a phase has finished. The request totals are
        ' only added to while it is False.
        Dim SuppliedBase As Boolean
        Dim Phase As Integer
        ' Per-phase shares of a request: SupplySpeed is this phase's slice and MovePointUse is the
        ' running total up to this phase.
        Dim SupplySpeed, MovePointUse As Single
        ' True when the supplier's kind and base mode match one of this call's mode flags.
        Dim Possible As Boolean
        ' Extra AP passed to the single-start search for the supplier's hex. It is 0 unless a
        ' string list row names that hex.
        Dim ExtraAP As Integer
        ' Start hexes for the multi-start search. It stays empty when RuleVar(726) is off.
        Dim StartList As CoordList
        ' BaseType is the running supplier's location type. ListNr and ListNr2 are string list
        ' indexes, and -1 means no list. MaxRange is the AP limit for the searches and the range
        ' tests.
        Dim BaseType, ListNr, ListNr2, MaxRange As Integer
        ' True once a delivery has been written for the current receiver in this phase.
        Dim Delivered As Boolean
        ' Log text for the current receiver, built up one step at a time before the delivery or
        ' failure message.
        Dim SupplyText, FuelText As String
        ' SupplyWanted and FuelWanted are the phase allowances before the distance cut. Tries
        ' counts block retries for one receiver.
        Dim FuelWanted, SupplyWanted, Tries As Integer
        ' True after the RuleVar(455) check has just blocked a hex, so the path must be traced
        ' again.
        Dim PathBlocked As Boolean
        ' Hexes from the receiver's first step back toward the supplier, rebuilt on every try.
        Dim PathList As CoordList
        ' SupplyShortage and FuelShortage hold how far the source's phase release fell short of
        ' the request. LogiPercent is the distance percent. SupplyAfterSO and FuelAfterSO are the
        ' requests scaled by the standing order.
        Dim PathNr, SupplyShortage, FuelShortage, LogiPercent, SupplyAfterSO, FuelAfterSO As Integer
        Dim SupplyLeftText, FuelLeftText As String
        ' Generator for the binary fuel roll, seeded per unit and round.
        Dim RandomGen As System.Random
        ' RollValue is the draw from 0 to 99. SentSum totals a unit's booked shares from phase 1
        ' to the current phase.
        Dim RollValue, SentSum As Integer
        Dim PhaseNr As Integer
        ' Earlier phases that have a booked share and a spoke, weighted by that share, so a
        ' correction can be spread over them.
        Dim PhaseWeights As SimpleList
        Dim PhaseNr2, WeightNr, CoordNr As Integer
        Dim SupplyMessage As String
        ' Split of a supply phase target that did not arrive, passed to AddSupplyLog2.
        Dim SupplyHexBase, SupplyStock, SupplyLand, SupplySea, SupplyPhaseTarget As Integer
        Dim TestFrom, TestTo As Coordinate
        Dim SupplyPathComplete As Boolean
        Dim TestNr As Integer
        Dim SupplyMessage2, FuelMessage As String
        ' Fuel counterpart of the split above.
        Dim FuelHexBase, FuelStock, FuelLand, FuelSea, FuelPhaseTarget As Integer
        Dim FuelTestFrom, FuelTestTo As Coordinate
        Dim FuelPathComplete As Boolean
        Dim FuelTestNr As Integer
        Dim FuelMessage2 As String
        ' True when a delivery pushed any road side past a multiple of its trafficPoints, which
        ' triggers a new search.
        Dim TrafficIncreased As Boolean
        ' False when RuleVar(723) exempts a step from traffic points.
        Dim AddPoints As Boolean
        ' Shortages and phase shares worked out again in the failure branch, with the sum that
        ' caps the booking there.
        Dim SupplyShortage2, FuelShortage2, SupplyPhaseSent, FuelPhaseSent, SentSum2 As Integer
        Dim PhaseWeights2 As SimpleList
        Dim PhaseNr3, PhaseNr4, WeightNr2, CoordNr2 As Integer
        ' Split of a missed fuel share in the failure log.
        Dim FailFuelHexBase, FailFuelStock, FailFuelLand, FailFuelSea As Integer
        Dim FailTestFrom, FailTestTo As Coordinate
        Dim FailFuelPath As Boolean
        Dim FailTestNr As Integer
        ' Split of a missed supply share in the failure log.
        Dim FailSupplyHexBase, FailSupplyStock, FailSupplyLand, FailSupplySea As Integer
        Dim FailTestFrom2, FailTestTo2 As Coordinate
        Dim FailSupplyPath As Boolean
        Dim FailTestNr2 As Integer
        ' Index of the summary string list whose ID is RuleVar(957).
        Dim LogListNr As Integer

        ' This flag switches the delivery logs to AddSupplyLog2, which also records how a
        ' shortfall splits into Stock, HexBase, Land and Sea.
        Use_New_Delivery_System = False
        ' Besides choosing the log call, this flag gates spoke recording in FromBaseSpoke. With it
        ' off no spoke ever exists, so neither the delivery path nor the failure path books any
        ' LIShistory.
        If game.Data.Product = 6 And game.Data.SubProduct = 1 Then Use_New_Delivery_System = True

        ' Trimming runs before the finalMode test, so a call with both flags trims unit stocks and
        ' then only does the removals.
        If depleteMode = True Then

            'Only run this where depleting the stores of supply bases i.e. during process
            For Counter = 0 To game.Data.UnitCounter

                With game.Data.UnitObj(Counter)

                    If .Regime = game.Data.Turn Then
                        If .PreDef = -1 And .X > -1 Then

                            ' Deplete mode first trims stocks: fuel down to the unit's maximum
                            ' reserve, and supply down to its store plus UnitSupplyUse. Only
                            ' units of the regime whose turn it is, with PreDef -1 and on the
                            ' map (X above -1), are trimmed.
                            Value = game.HandyFunctionsObj.UnitMaximumFuelReserve(Counter)
                            If .Fuel > Value Then .Fuel = Value
                            ' Both helpers are called with -1. For example, a store of 100 and a
                            ' use of 20 give a cap of 120, so a unit holding 150 keeps 120, while
                            ' one holding 90 is left alone.
                            Value = game.HandyFunctionsObj.UnitSupplyStore(Counter, -1) + game.HandyFunctionsObj.UnitSupplyUse(Counter, False, -1)
                            If .Supply > Value Then .Supply = Value
                        End If
                    End If

                End With

            Next

        End If

        ' Only map 0 is examined, because the scan walks MapObj(0) hexes, so locations placed on
        ' other maps are never removed here.
        If finalMode = True Then

            ' MapWidth and MapHeight are used as inclusive last indexes in every map scan of this
            ' method.
            For HexX = 0 To game.Data.MapObj(0).MapWidth

                For HexY = 0 To game.Data.MapObj(0).MapHeight

                    ' Only hexes that hold a location and belong to the regime whose turn it is
                    ' are examined. Foreign and empty hexes are skipped.
                    If game.Data.MapObj(0).HexObj(HexX, HexY).Location2 > -1 And game.Data.MapObj(0).HexObj(HexX, HexY).Regime = game.Data.Turn Then

                        With game.Data.MapObj(0).HexObj(HexX, HexY)

                            ' This is reset for each hex, so a removal decision never carries
                            ' over to the next location.
                            RemoveBase = False
                            ' Sources are tested first, so a location type flagged both as a
                            ' source and as a base is only handled as a source here.
                            If game.Data.LocTypeObj(game.Data.LocObj(.Location2).Type).isSupplySource = True Then

                                SourceLoc = .Location2
                                ' A source is removed only when it received nothing (supplyIn
                                ' and fuelIn not above zero) and also holds no supply and no
                                ' fuel. The deplete-mode reset below leaves supplyIn and
                                ' fuelIn of sources alone.
                                If game.Data.LocObj(SourceLoc).supplyIn <= 0 And game.Data.LocObj(SourceLoc).fuelIn <= 0 Then

                                    ' A source that received anything this turn is kept even when
                                    ' it is empty.
                                    If game.Data.LocObj(SourceLoc).supply <= 0 And game.Data.LocObj(SourceLoc).fuel <= 0 Then RemoveBase = True

                                End If
                            ElseIf game.Data.LocTypeObj(game.Data.LocObj(.Location2).Type).isSupplyBase = True Then

                                BaseChecked = False
                                ' Value holds supplyBaseMode only until the stock steps below
                                ' reuse it.
                                Value = game.Data.LocObj(.Location2).supplyBaseMode
                                BaseMode = Value
                                SourceLoc = .Location2
                                ' TSize takes the location's type, so the capacity and percent
                                ' limits below come from LocTypeObj.
                                TSize = game.Data.LocObj(SourceLoc).Type
                                ' Mode 5 destroys at most maxDestroy percent of the type's
                                ' capacity per call, for supply and fuel separately, and
                                ' records it in supplyDestroyed and fuelDestroyed. With
                                ' maxSupply 1000 and maxDestroy 25, a base holding 400 loses
                                ' 250 and keeps 150, while one holding 100 loses all 100.
                                If Value = 5 Then
                                    'evacuating this base
                                    'deplete all supply points

                                    TotalSupplyRequest = game.Data.LocObj(SourceLoc).supply
                                    ' CInt rounds halves to even, so 150 × 5 / 100 = 7.5 gives
                                    ' 8, while 250 × 5 / 100 = 12.5 gives 12.
                                    Amount = CInt(game.Data.LocTypeObj(TSize).maxSupply * game.Data.LocTypeObj(TSize).maxDestroy / 100)
                                    ' Taking the smaller of stock and cap keeps the destroyed
                                    ' amount within what the base holds, so supply never goes
                                    ' below zero through this step.
                                    If Amount < TotalSupplyRequest Then TotalSupplyRequest = Amount

                                    game.Data.LocObj(SourceLoc).supplyDestroyed += TotalSupplyRequest
                                    game.Data.LocObj(SourceLoc).supply -= TotalSupplyRequest

                                    ' TotalSupplyRequest is reused for the fuel amount, which
                                    ' follows the same cap but uses maxFuel.
                                    TotalSupplyRequest = game.Data.LocObj(SourceLoc).fuel
                                    Amount = CInt(game.Data.LocTypeObj(TSize).maxFuel * game.Data.LocTypeObj(TSize).maxDestroy / 100)
                                    If Amount < TotalSupplyRequest Then TotalSupplyRequest = Amount

                                    game.Data.LocObj(SourceLoc).fuelDestroyed += TotalSupplyRequest
                                    game.Data.LocObj(SourceLoc).fuel -= TotalSupplyRequest

                                End If

                                ' reset below so stockpiling AI doesn't keep postponing stopping to stockpile
                                If Value = 2 AndAlso game.Data.LocObj(SourceLoc).supply >= game.Data.LocTypeObj(TSize).maxSupply AndAlso game.Data.LocObj(SourceLoc).fuel >= game.Data.LocTypeObj(TSize).maxFuel AndAlso game.Data.LocObj(.Location2).supplyBaseFixed < 1 Then game.Data.LocObj(.Location2).supplyBaseMode = 1

                                ' Value and Value2 are the stocks measured in steps of
                                ' 1/Logistical of capacity, rounded down. With Logistical 10
                                ' and maxSupply 1000, supply 99 gives 0 and supply 100 gives
                                ' 1, so a mode 4 or 5 base is removed only once both supply
                                ' and fuel are below a tenth of capacity. maxSupply and
                                ' maxFuel must not be zero for a supply base type, because the
                                ' division would give infinity or NaN and CInt would throw.
                                Value = CInt(Math.Floor(game.Data.LocTypeObj(TSize).Logistical * game.Data.LocObj(SourceLoc).supply / game.Data.LocTypeObj(TSize).maxSupply))
                                Value2 = CInt(Math.Floor(game.Data.LocTypeObj(TSize).Logistical * game.Data.LocObj(SourceLoc).fuel / game.Data.LocTypeObj(TSize).maxFuel))
                                ' BaseMode was read before this call destroyed stock, so a mode 5
                                ' base is judged on the stock left after this call's destruction.
                                ' A base that holds a step's worth of either supply or fuel stays.
                                If Value <= 0 And Value2 <= 0 And (BaseMode = 4 Or BaseMode = 5) Then RemoveBase = True

                            End If

                            ' SourceLoc is only read here when RemoveBase was set for this
                            ' same hex.
                            If RemoveBase = True Then game.Data.RemoveLoc(SourceLoc)

                        End With

                    End If

                Next

            Next

            ' finalMode never reaches the delivery phases below.
            Exit Sub

        End If

        ' With no units, base build-up and evacuation are skipped as well, not just unit
        ' delivery.
        If game.Data.UnitCounter < 0 Then Exit Sub

        ' It starts False on each call, so only the RuleVar(459) test below can turn it on.
        ImprovedSupply = False
        ' ImprovedSupply turns on the road traffic (LISpoints) update after each delivery, and
        ' it is passed to every path search.
        If game.Data.RuleVar(459) > 0 And game.Data.Product >= 6 Then ImprovedSupply = True

        ' These resets make deplete mode the start of a turn's bookkeeping. Calls in other modes
        ' only add to the fields cleared here.
        If depleteMode = True Then
            ' Every unit is cleared here, whatever its regime or position.
            For Counter = 0 To game.Data.UnitCounter
                ' These per-turn counters are cleared only in deplete mode. Calls in other
                ' modes add to them without clearing, apart from the source reset below.
                game.Data.UnitObj(Counter).supplyBaseSupplyIn = 0
                game.Data.UnitObj(Counter).supplyBaseFuelIn = 0
            Next
            ' Only locations whose hex belongs to this regime are cleared. Other regimes' figures
            ' stay as they were.
            For Counter = 0 To game.Data.LocCounter
                ' A location belongs to the regime that owns its hex on map 0, so every
                ' location needs valid map 0 coordinates.
                If game.Data.MapObj(0).HexObj(game.Data.LocObj(Counter).X, game.Data.LocObj(Counter).Y).Regime = game.Data.Turn Then
                    With game.Data.LocObj(Counter)
                        .supplyEvacuated = 0
                        .supplyDestroyed = 0
                        .supplyOutUnits = 0
                        .fuelOutUnits = 0
                        If game.Data.LocTypeObj(.Type).isSupplySource = False Then
                            .supplyIn = 0
                            .fuelIn = 0
                        End If
                        ' Requests are cleared for bases and sources alike, while received amounts
                        ' are cleared only for bases.
                        .supplyReq = 0
                        .fuelReq = 0
                        .fuelEvacuated = 0
                        .fuelDestroyed = 0
                        .fuelOutUnits = 0
                    End With
                End If
            Next
        End If

        For Counter = 0 To game.Data.UnitCounter
            SupplySentUnit(Counter) = 0
            SupplyUnitTotal(Counter) = 0
        Next
        ' The location loop also clears SupplySentUnit and SupplyUnitTotal at location indexes,
        ' because all these arrays share one size.
        For Counter = 0 To game.Data.LocCounter
            SupplySentUnit(Counter) = 0
            SupplyUnitTotal(Counter) = 0
            SupplySentBase(Counter) = 0
            SupplyRequestBase(Counter) = 0
        Next

        ' Source mode starts a new round for sources and units. It clears the source counters,
        ' the units' request and received fields, and the supply hex (supplyX/Y = -1, meaning
        ' unset) before the phases fill them again.
        If supplySourceMode = True Then
            'reset supply sources
            For Counter = 0 To game.Data.LocCounter
                ' The base request array is cleared for every location, owned or not.
                SupplyRequestBase(Counter) = 0
                If game.Data.MapObj(0).HexObj(game.Data.LocObj(Counter).X, game.Data.LocObj(Counter).Y).Regime = game.Data.Turn AndAlso game.Data.LocTypeObj(game.Data.LocObj(Counter).Type).isSupplySource Then

                    game.Data.LocObj(Counter).supplyEvacuated = 0
                    game.Data.LocObj(Counter).supplyDestroyed = 0
                    game.Data.LocObj(Counter).supplyOutUnits = 0
                    game.Data.LocObj(Counter).fuelOutUnits = 0
                    game.Data.LocObj(Counter).supplyReq = 0
                    game.Data.LocObj(Counter).fuelReq = 0
                    game.Data.LocObj(Counter).fuelEvacuated = 0
                    game.Data.LocObj(Counter).fuelDestroyed = 0
                    game.Data.LocObj(Counter).fuelOutUnits = 0
                    ' Only this reset clears the outflow to bases and the excess fields of
                    ' sources, and only in source mode.
                    game.Data.LocObj(Counter).supplyOutBases = 0
                    game.Data.LocObj(Counter).fuelOutBases = 0
                    game.Data.LocObj(Counter).fuelExcess = 0
                    game.Data.LocObj(Counter).supplyExcess = 0

                End If
            Next

            ' This loop resets unit state before phase 1 writes the new requests.
            For Counter = 0 To game.Data.UnitCounter

                ' This clears Reserve for every unit, whatever its regime, whenever
                ' RuleVar(322) is 1.
                If game.Data.RuleVar(322) = 1 Then game.Data.UnitObj(Counter).Reserve = 0
                ' SupplyInReq and FuelRequested are written again from the phase 1 requests below,
                ' and supplyX/Y by the first delivery that finds a step.
                If game.Data.UnitObj(Counter).Regime = game.Data.Turn Then
                    game.Data.UnitObj(Counter).SupplyInReq = 0
                    game.Data.UnitObj(Counter).FuelRequested = 0
                    game.Data.UnitObj(Counter).supplyX = -1
                    game.Data.UnitObj(Counter).supplyY = -1
                End If
                ' Only this regime's units with PreDef -1 lose their received amounts. The phase 1
                ' listing below also accepts PreDef values under -1, and those units keep theirs.
                If game.Data.UnitObj(Counter).Regime = game.Data.Turn And game.Data.UnitObj(Counter).PreDef = -1 Then

                    ' Units that are not given have SupplyConsume cleared unless RuleVar(434)
                    ' is 1 or more. Every unit has its received supply and fuel cleared.
                    If game.Data.UnitObj(Counter).UnitIsGiven = False Then
                        If game.Data.RuleVar(434) < 1 Then game.Data.UnitObj(Counter).SupplyConsume = 0
                    End If
                    ' SupplyIn and FuelReceived then count only what the sources deliver during
                    ' this call.
                    game.Data.UnitObj(Counter).SupplyIn = 0
                    game.Data.UnitObj(Counter).FuelReceived = 0

                End If

            Next
        End If

        ' Ten even phases give MovePointUse steps of 0.1 that end at 1.
        PhaseCount = 10
        ' With RuleVar(726) set there are 8 phases, using the fixed table below; otherwise
        ' there are 10 even phases. FromBaseSpoke and the other per-phase arrays are sized for
        ' phases 0 to 10, so PhaseCount must not exceed 10.
        If game.Data.RuleVar(726) > 0 Then PhaseCount = 8

        SupplyStarted = True

        ' Suppliers are keyed as HexX * 1000 + HexY, which stays unique only while HexY is
        ' below 1000; hex (12,34) gets 12034. SuppBaser holds one entry per supplier to run.
        ' SuppBaserR lists every hex that belongs to a supplier, for the multi-start search.
        SuppBaser = New SimpleList
        ' These lists are built on each call, so a same-named group never spans calls.
        SourceNames = New SimpleStringList
        SuppBaserR = New SimpleList
        ' The scan goes by column and then by row, so in a same-named group the runner is the
        ' source with the lowest HexX, and then the lowest HexY.
        For HexX = 0 To game.Data.MapObj(0).MapWidth
            For HexY = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(HexX, HexY).Location2 > -1 And game.Data.MapObj(0).HexObj(HexX, HexY).Regime = game.Data.Turn Then

                    If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(HexX, HexY).Location2).Type).isSupplyBase = True Or game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(HexX, HexY).Location2).Type).isSupplySource = True Then

                        ' Value is a flag here: 1 when this source joins a group already found.
                        Value = 0
                        If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(HexX, HexY).Location2).Type).isSupplySource = True Then

                            ' Under RuleVar(726), supply sources with the same Name form one
                            ' supplier. The first one found is run, and it is stored in
                            ' SourceNames with its Id in Data1. Later ones are only added to
                            ' SuppBaserR under that first Id. For example, two alike-named
                            ' sources at (3,4) and (10,2) give one SuppBaser entry, 3004, and
                            ' two SuppBaserR rows with Id 3004.
                            If game.Data.RuleVar(726) > 0 And SourceNames.FindNr(game.Data.LocObj(game.Data.MapObj(0).HexObj(HexX, HexY).Location2).Name, -1, -1, -1, -1, -1) > -1 Then
                                Value = 1
                                ' The row index found is the group's, and its Data1 gives the Id
                                ' that the extra start row is filed under.
                                Value2 = SourceNames.FindNr(game.Data.LocObj(game.Data.MapObj(0).HexObj(HexX, HexY).Location2).Name, -1, -1, -1, -1, -1)
                                SuppBaserR.Add(SourceNames.Data1(Value2), 0, HexX, HexY, 0, 0, 0, False, False)
                            End If

                            ' Without RuleVar(726) every source gets its own entry and no
                            ' SuppBaserR row, so its start list stays empty later on.
                            If Value = 0 Then
                                SuppBaser.Add(HexX * 1000 + HexY, 0, HexX, HexY, 0, 0, 0, True, False)
                                If game.Data.RuleVar(726) > 0 And game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(HexX, HexY).Location2).Type).isSupplySource = True Then
                                    SourceNames.Add(game.Data.LocObj(game.Data.MapObj(0).HexObj(HexX, HexY).Location2).Name, 1, HexX * 1000 + HexY, HexX, HexY, 0, 0, False, False)
                                    SuppBaserR.Add(HexX * 1000 + HexY, 0, HexX, HexY, 0, 0, 0, False, False)
                                End If
                            End If

                        Else

                            ' Bases never group. Each gets its own entry and a start row under its
                            ' own Id.
                            SuppBaser.Add(HexX * 1000 + HexY, 0, HexX, HexY, 0, 0, 0, True, False)
                            SuppBaserR.Add(HexX * 1000 + HexY, 0, HexX, HexY, 0, 0, 0, False, False)

                        End If

                    End If
                End If
            Next HexY
        Next HexX
        ' These arrays are indexed by unit id and phase. They are only touched in depleteMode
        ' and supplySourceMode, where TargetId is a unit, and phase index 0 is never used.
        ReDim FromBaseSpoke(game.Data.UnitCounter, 10)
        ' Sized to the unit count, so the indexes run from 0 to UnitCounter and from 0 to 10.
        ReDim FromBaseSuppliedUnit(game.Data.UnitCounter, 10)
        ReDim FromBaseSuppliedUnitTotal(game.Data.UnitCounter, 10)
        ReDim FirstPhasePercent(game.Data.UnitCounter)
        ' With SubProduct 1, a first pass serves only units whose request percent is 999 or
        ' more, before any other unit is served in pass 2.
        StartPass = 2 : If game.Data.SubProduct = 1 Then StartPass = 1

        ' When pass 1 runs it lists only the high-priority units. Base transfers are added to the
        ' list only in pass 2.
        For Pass = StartPass To 2
            ' Phases run in order, so MovePointUse rises and each phase allows the next slice on
            ' top of what was sent.
            For Phase = 1 To PhaseCount
                ' The list is sorted again before every phase, after the previous phase raised
                ' the Weight of each supplier that ran, so the run order can change from phase
                ' to phase.
                SuppBaser.ReverseSort() 'make sure we always run least supplied bases first
                Value = Value
                ' MovePointUse is the share of a request that may have arrived by the end of
                ' this phase, and SupplySpeed is the share added in this phase. With 10
                ' phases, phase 3 gives 0.3 and 0.1.
                MovePointUse = CSng(Phase / PhaseCount)
                SupplySpeed = CSng(1 / PhaseCount)

                ' The table below overrides the even split, and it is sized for PhaseCount 8.
                If game.Data.RuleVar(726) > 0 Then

                    ' The table keeps MovePointUse the running sum of SupplySpeed: 0.01, 0.04,
                    ' 0.10, 0.20, 0.40, 0.60, 0.80, 1.00. Early phases therefore carry little,
                    ' and phase 8 allows the full request.
                    If Phase = 1 Then MovePointUse = 0.01 : SupplySpeed = 0.01
                    If Phase = 2 Then MovePointUse = 0.04 : SupplySpeed = 0.03
                    If Phase = 3 Then MovePointUse = 0.1 : SupplySpeed = 0.06
                    If Phase = 4 Then MovePointUse = 0.2 : SupplySpeed = 0.1
                    If Phase = 5 Then MovePointUse = 0.4 : SupplySpeed = 0.2
                    If Phase = 6 Then MovePointUse = 0.6 : SupplySpeed = 0.2
                    If Phase = 7 Then MovePointUse = 0.8 : SupplySpeed = 0.2
                    If Phase = 8 Then MovePointUse = 1 : SupplySpeed = 0.2
                End If

                ' Reset for each phase, so request totals are counted only during the first
                ' supplier of phase 1.
                SuppliedBase = False

                ' SuppBaser.Counter is the last used index, so the loop is inclusive. The order is
                ' the one set by the sort just above.
                For BaseNr = 0 To SuppBaser.Counter
                    HexX = SuppBaser.Data1(BaseNr)
                    HexY = SuppBaser.Data2(BaseNr)

                    Possible = False
                    ' Only bases have a mode. A source's eligibility depends on supplySourceMode
                    ' alone.
                    If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(HexX, HexY).Location2).Type).isSupplyBase = True Then
                        Value = game.Data.LocObj(game.Data.MapObj(0).HexObj(HexX, HexY).Location2).supplyBaseMode
                        ' Which suppliers run depends on the mode: base mode 3 in depleteMode,
                        ' 2 in buildUpMode and 4 in evacuateMode, and supply sources only in
                        ' supplySourceMode. A supplier that does not qualify is skipped for
                        ' the whole phase.
                        If Value = 3 And depleteMode = True Then Possible = True
                        If Value = 2 And buildUpMode = True Then Possible = True
                        If Value = 4 And evacuateMode = True Then Possible = True
                    End If
                    ' A type flagged both ways can pass either test, so one mode flag is enough
                    ' for it to run.
                    If game.Data.LocTypeObj(game.Data.LocObj(game.Data.MapObj(0).HexObj(HexX, HexY).Location2).Type).isSupplySource = True Then
                        If supplySourceMode = True Then Possible = True
                    End If

                    If Possible = True Then

                        ' A fresh start list is built for each supplier in each phase.
                        StartList = New CoordList
                        ' Reset so a bonus found for one supplier never carries over to the next.
                        ExtraAP = 0
                        If game.Data.RuleVar(726) > 0 Then
                            ' StartList holds every hex that shares this supplier's Id, so
                            ' same-named sources are searched from all of their hexes at once.
                            For Counter = 0 To SuppBaserR.Counter
                                ' Bases also have a row under their own Id, so under RuleVar(726)
                                ' every supplier has at least its own hex in the list.
                                If SuppBaserR.Id(Counter) = SuppBaser.Id(BaseNr) Then StartList.AddCoord(SuppBaserR.Data1(Counter), SuppBaserR.Data2(Counter), 0)
                            Next
                        End If
                        ' The data1 values written here on start hexes are read by the multi-start
                        ' search.
                        If game.Data.RuleVar(726) > 0 AndAlso game.Data.Product = 6 Then
                            ' Rows of this string list name a regime in column 0 and a hex in
                            ' columns 1 and 2. A matching start hex gets column 7 as its
                            ' data1, after RuleVar(730) is added, capped at 300. A result of
                            ' zero or less leaves data1 as it was. For example, column 7 = 20
                            ' with RuleVar(730) = 500 gives 320.
                            ListNr = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("VR Basic Lib", 48, 0, 0))
                            ' Column 7 is read, so rows must be at least that wide. Length is used
                            ' as the last row index, and -1 for ListNr means no list was found.
                            If ListNr > -1 AndAlso game.Data.StringListObj(ListNr).Width >= 7 Then
                                For Value8 = 0 To game.Data.StringListObj(ListNr).Length
                                    ' Val reads a leading number and gives 0 for text, so a
                                    ' malformed cell cannot throw here.
                                    Value = CInt(Val(game.Data.StringListObj(ListNr).Data(Value8, 0)))
                                    If Value = game.Data.Turn Then
                                        Value2 = CInt(Val(game.Data.StringListObj(ListNr).Data(Value8, 1)))
                                        Value3 = CInt(Val(game.Data.StringListObj(ListNr).Data(Value8, 2)))
                                        ' FindSlot gives the slot of that hex in StartList, or -1
                                        ' when the row names a hex that is not one of this
                                        ' supplier's.
                                        Value4 = StartList.FindSlot(Value2, Value3, 0)
                                        If Value4 > -1 Then
                                            Value7 = CInt(Val(game.Data.StringListObj(ListNr).Data(Value8, 7)))
                                            ' The RuleVar(730) bonus is added even when column 7
                                            ' is 0, so 0 plus a RuleVar(730) of 500 still gives
                                            ' 300 and is written.
                                            If game.Data.RuleVar(730) > 0 Then Value7 += Math.Min(300, CInt(game.Data.RuleVar(730)))
                                            If Value7 > 0 Then StartList.coord(Value4).data1 = Value7
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        ' When there is no start list (RuleVar(726) off), the same rows give
                        ' an ExtraAP bonus for this supplier's hex instead. For an AI regime
                        ' the value is halved each time a larger row is taken, so later rows
                        ' are compared against the halved value. Rows of 40 then 30 end at 15.
                        If StartList.counter = -1 AndAlso game.Data.Product = 6 Then
                            ListNr2 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("VR Basic Lib", 48, 0, 0))
                            If ListNr2 > -1 AndAlso game.Data.StringListObj(ListNr2).Width >= 7 Then
                                For Value8 = 0 To game.Data.StringListObj(ListNr2).Length
                                    Value = CInt(Val(game.Data.StringListObj(ListNr2).Data(Value8, 0)))
                                    If Value = game.Data.Turn Then
                                        Value2 = CInt(Val(game.Data.StringListObj(ListNr2).Data(Value8, 1)))
                                        Value3 = CInt(Val(game.Data.StringListObj(ListNr2).Data(Value8, 2)))
                                        ' Only a row that names this supplier's own hex counts
                                        ' toward its ExtraAP.
                                        If Value2 = HexX And Value3 = HexY Then
                                            Value7 = CInt(Val(game.Data.StringListObj(ListNr2).Data(Value8, 7)))
                                            If Value7 > ExtraAP Then
                                                ExtraAP = Value7
                                                If game.Data.RegimeObj(game.Data.Turn).AI Then ExtraAP = CInt(ExtraAP / 2)
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If

                        If BaseNr <> 0 Then
                            ' This raises the run count the sort uses; the entry at index 0 is
                            ' never counted.
                            SuppBaser.Weight(BaseNr) += 1
                        End If

                        ' SourceLoc is always the supplier that runs. In build-up and
                        ' evacuation it is the base, and TargetId is the source at the other
                        ' end.
                        SourceLoc = game.Data.MapObj(0).HexObj(HexX, HexY).Location2
                        ' BaseType supplies the capacity, range and evacuation fields used below.
                        BaseType = game.Data.LocObj(SourceLoc).Type

                        ' The requests for the whole call are fixed here in phase 1. Later phases
                        ' only read them.
                        If Phase = 1 Then

                            ' The receiver list is built only in phase 1 and then reused for
                            ' all later phases. The base request totals are worked out here
                            ' once per supplier in phase 1. The range flag in Data2 is set
                            ' again for each supplier.
                            SuppSar = New SimpleList
                            For Counter = 0 To game.Data.UnitCounter
                                ' Given units, units off the map (X of -1) and units with PreDef
                                ' above -1 are never listed.
                                If Not game.Data.UnitObj(Counter).UnitIsGiven And game.Data.UnitObj(Counter).X > -1 And game.Data.UnitObj(Counter).PreDef <= -1 Then
                                    If game.Data.UnitObj(Counter).Regime = game.Data.Turn Then

                                        If Pass = 1 Then Value = Value
                                        ' RuleVar(887) chooses between the aggregated request and
                                        ' the unit's own standing-order percent.
                                        If game.Data.RuleVar(887) = 1 Then
                                            If game.Data.SubProduct >= 1 And game.Data.Product = 6 Then
                                                ' With RuleVar(887) = 1 the aggregated request is
                                                ' used. It is left uncapped only for Product 6 with
                                                ' SubProduct 1 or more, where a value of 999 or more
                                                ' puts the unit in pass 1. Elsewhere it is capped at
                                                ' 100, so pass 1 finds no units.
                                                RequestPercent = game.HandyFunctionsObj.GetAggregatedSupplyRequest(Counter, -1)
                                            Else
                                                RequestPercent = Math.Min(100, game.HandyFunctionsObj.GetAggregatedSupplyRequest(Counter, -1))
                                            End If
                                        Else
                                            ' Without RuleVar(887) the standing-order percent is
                                            ' capped at 100, so pass 1 lists no units.
                                            RequestPercent = Math.Min(100, game.Data.UnitObj(Counter).SOSupReqPercent)
                                        End If

                                        ' Each unit falls into exactly one pass, decided by its
                                        ' percent before the cap just below.
                                        If (Pass = 1 And RequestPercent >= 999) Or (Pass = 2 And RequestPercent < 999) Then

                                            ' Once the pass is chosen, the percent is used as a
                                            ' plain share from 0 to 100.
                                            If RequestPercent > 100 Then RequestPercent = 100
                                            ' In build-up and evacuation neither branch matches,
                                            ' so no units are listed and SuppSar holds only the
                                            ' source rows added below.
                                            If depleteMode = True Then
                                                ' The row starts with Data2 0, and the range test
                                                ' below sets it.
                                                SuppSar.Add(Counter, 1, 0, 0, 0, 0, 0, True, False)
                                                ' A unit's request is its need scaled by the
                                                ' percent, so a need of 200 at 50% gives 100. The
                                                ' kept total then stays fixed for the rest of the
                                                ' call.
                                                TotalSupplyRequest = game.HandyFunctionsObj.UnitSupplyNeed(Counter, True, True)
                                                TotalSupplyRequest = CInt(TotalSupplyRequest * RequestPercent / 100)
                                                'get extreme value for the unit for all phases
                                                If TotalSupplyRequest > SupplyUnitTotal(Counter) Then SupplyUnitTotal(Counter) = TotalSupplyRequest
                                                ' SuppliedBase is still False only for the first
                                                ' supplier that runs in phase 1, so the turn totals
                                                ' count each unit once per pass.
                                                If SuppliedBase = False Then TotalSupplyRequested += SupplyUnitTotal(Counter)
                                                ' The fuel request is the gap up to the maximum
                                                ' reserve, never below zero, scaled like supply. A
                                                ' reserve of 80 with fuel 50 at 50% gives 15.
                                                TotalFuelRequest = Math.Max(0, game.HandyFunctionsObj.UnitMaximumFuelReserve(Counter) - game.Data.UnitObj(Counter).Fuel)
                                                TotalFuelRequest = CInt(TotalFuelRequest * RequestPercent / 100)
                                                If TotalFuelRequest > FuelUnitTotal(Counter) Then FuelUnitTotal(Counter) = TotalFuelRequest
                                                If SuppliedBase = False Then TotalFuelRequested += FuelUnitTotal(Counter)

                                            ElseIf supplySourceMode = True Then

                                                ' Source mode lists the same units with the same
                                                ' requests as deplete mode, but also stores the
                                                ' requests on the unit.
                                                SuppSar.Add(Counter, 1, 0, 0, 0, 0, 0, True, False)
                                                TotalSupplyRequest = game.HandyFunctionsObj.UnitSupplyNeed(Counter, True, True)
                                                TotalSupplyRequest = CInt(TotalSupplyRequest * RequestPercent / 100)
                                                If TotalSupplyRequest > SupplyUnitTotal(Counter) Then SupplyUnitTotal(Counter) = TotalSupplyRequest
                                                ' SupplyInReq then holds the largest supply request
                                                ' any supplier worked out for the unit.
                                                game.Data.UnitObj(Counter).SupplyInReq = SupplyUnitTotal(Counter)

                                                If SuppliedBase = False Then TotalSupplyRequested += SupplyUnitTotal(Counter)
                                                TotalFuelRequest = Math.Max(0, game.HandyFunctionsObj.UnitMaximumFuelReserve(Counter) - game.Data.UnitObj(Counter).Fuel)
                                                TotalFuelRequest = CInt(TotalFuelRequest * RequestPercent / 100)
                                                If TotalFuelRequest > FuelUnitTotal(Counter) Then FuelUnitTotal(Counter) = TotalFuelRequest
                                                game.Data.UnitObj(Counter).FuelRequested = FuelUnitTotal(Counter)

                                                If SuppliedBase = False Then TotalFuelRequested += FuelUnitTotal(Counter)

                                            End If
                                        End If
                                    End If
                                End If
                            Next Counter

                            ' Base transfers are listed only in pass 2, so source rows are
                            ' added once even when pass 1 runs. In both base modes the other
                            ' ends are this regime's supply sources, and the amounts depend
                            ' only on this base.
                            If Pass = 2 Then

                                For Counter = 0 To game.Data.LocCounter
                                    ' Each supply source of this regime becomes a receiver row for
                                    ' the base, so a base can draw from or send to several sources
                                    ' in one phase.
                                    If game.Data.MapObj(0).HexObj(game.Data.LocObj(Counter).X, game.Data.LocObj(Counter).Y).Regime = game.Data.Turn AndAlso game.Data.LocTypeObj(game.Data.LocObj(Counter).Type).isSupplySource = True Then
                                        If buildUpMode = True Then

                                            SuppSar.Add(Counter, 1, 0, 0, 0, 0, 0, True, False)
                                            ' The base may move at most maxEvacuate percent of
                                            ' its capacity per call toward filling. For example,
                                            ' maxSupply 1000 with supply 700 and maxEvacuate 20
                                            ' gives a gap of 300, capped to 200. A full or
                                            ' overfull base gives zero or less.
                                            TotalSupplyRequest = game.Data.LocTypeObj(BaseType).maxSupply - game.Data.LocObj(SourceLoc).supply
                                            Amount = CInt(game.Data.LocTypeObj(BaseType).maxSupply * game.Data.LocTypeObj(BaseType).maxEvacuate / 100)
                                            If Amount < TotalSupplyRequest Then TotalSupplyRequest = Amount
                                            'get extreme value for the base for all phases
                                            If TotalSupplyRequest > SupplyRequestBase(SourceLoc) Then SupplyRequestBase(SourceLoc) = TotalSupplyRequest
                                            ' SupplyRequestBase only rises from its zero start, so
                                            ' a full or overfull base keeps a request of 0 rather
                                            ' than a negative one.
                                            game.Data.LocObj(SourceLoc).supplyReq = SupplyRequestBase(SourceLoc)

                                            If SuppliedBase = False Then TotalSupplyRequested += SupplyRequestBase(SourceLoc)
                                            ' The fuel request follows the same rule with maxFuel.
                                            TotalSupplyRequest = game.Data.LocTypeObj(BaseType).maxFuel - game.Data.LocObj(SourceLoc).fuel
                                            Amount = CInt(game.Data.LocTypeObj(BaseType).maxFuel * game.Data.LocTypeObj(BaseType).maxEvacuate / 100)
                                            If Amount < TotalSupplyRequest Then TotalSupplyRequest = Amount
                                            If TotalSupplyRequest > FuelRequestBase(SourceLoc) Then FuelRequestBase(SourceLoc) = TotalSupplyRequest
                                            game.Data.LocObj(SourceLoc).fuelReq = FuelRequestBase(SourceLoc)
                                            If SuppliedBase = False Then TotalFuelRequested += FuelRequestBase(SourceLoc)

                                        ElseIf evacuateMode = True Then

                                            ' These evacuation totals feed only the failure
                                            ' branch and the turn totals. The actual delivery
                                            ' uses the stock-based amount worked out per phase
                                            ' below.
                                            SuppSar.Add(Counter, 1, 0, 0, 0, 0, 0, True, False)
                                            ' The request here is the fill gap, the same as in
                                            ' build-up, even though the base is emptying.
                                            TotalSupplyRequest = game.Data.LocTypeObj(BaseType).maxSupply - game.Data.LocObj(SourceLoc).supply
                                            Amount = CInt(game.Data.LocTypeObj(BaseType).maxSupply * game.Data.LocTypeObj(BaseType).maxEvacuate / 100)
                                            If Amount < TotalSupplyRequest Then TotalSupplyRequest = Amount
                                            If TotalSupplyRequest > SupplyRequestBase(SourceLoc) Then SupplyRequestBase(SourceLoc) = TotalSupplyRequest
                                            ' The supply line guards against a negative gap, and
                                            ' the fuel total adds FuelRequestBase, which never
                                            ' falls below zero.
                                            If SuppliedBase = False Then TotalSupplyRequested += Math.Max(0, TotalSupplyRequest)
                                            TotalSupplyRequest = game.Data.LocTypeObj(BaseType).maxFuel - game.Data.LocObj(SourceLoc).fuel
                                            Amount = CInt(game.Data.LocTypeObj(BaseType).maxFuel * game.Data.LocTypeObj(BaseType).maxEvacuate / 100)
                                            If Amount < TotalSupplyRequest Then TotalSupplyRequest = Amount
                                            If TotalSupplyRequest > FuelRequestBase(SourceLoc) Then FuelRequestBase(SourceLoc) = TotalSupplyRequest
                                            If SuppliedBase = False Then TotalFuelRequested += FuelRequestBase(SourceLoc)

                                        End If
                                    End If
                                Next Counter
                            End If
                        End If

                        ' With no receivers the search and the delivery loop are skipped, but the
                        ' supplier still counts as run for SuppliedBase.
                        If SuppSar.Counter > -1 Then

                            ' Value8 is set again from RuleVar(99) before every path search,
                            ' because the loops below reuse it for other values.
                            Value8 = CInt(game.Data.RuleVar(99))
                            ' The snapshot is only taken when RuleVar(455) is set, and only then
                            ' is it read by the block check.
                            If game.Data.RuleVar(455) > 0 Then
                                ' The regimes left by the first MakeFuzzyOwner call are copied
                                ' to TempValue2 before the second call. The path check below
                                ' compares hexes against this copy, not against the live map.
                                game.HandyFunctionsObj.MakeFuzzyOwner(True, False, game.Data.Turn, False)
                                ' MapNr is 0 throughout, so the snapshot covers map 0, the same
                                ' map the path walk reads.
                                For MapX = 0 To game.Data.MapObj(MapNr).MapWidth
                                    For MapY = 0 To game.Data.MapObj(MapNr).MapHeight
                                        game.EditObj.TempValue2(MapNr).Value(MapX, MapY) = game.Data.MapObj(0).HexObj(MapX, MapY).Regime
                                    Next
                                Next
                                game.HandyFunctionsObj.MakeFuzzyOwner(False, False, game.Data.Turn, False)
                            End If
                            ' RuleVar(3) is also the base that the LogiPercent steps are scaled
                            ' against.
                            MaxRange = CInt(game.Data.RuleVar(3))
                            ' Base deliveries use the base type's supplyRange, while the other
                            ' modes use RuleVar(3). The LogiPercent steps below scale with
                            ' whichever range is used.
                            If depleteMode = True Then
                                ' In deplete mode the base's own supplyRange replaces RuleVar(3)
                                ' as the limit.
                                MaxRange = game.Data.LocTypeObj(BaseType).supplyRange
                            End If

                            Value8 = CInt(game.Data.RuleVar(99))
                            ' The four calls below are repeated in the same form after a path
                            ' block and after a traffic rise.
                            If game.Data.RuleVar(726) > 0 Then
                                If supplySourceMode = True Or buildUpMode = True Or evacuateMode = True Then
                                    ' Everything below reads EditObj.TempValue as the AP
                                    ' distance of a hex (compared with MaxRange) and
                                    ' TempCameFrom as its next step back toward the supplier.
                                    ' The same search is repeated after a path block and after
                                    ' a traffic rise, so values read afterward come from the
                                    ' latest run.
                                    PredictionList = game.HandyFunctionsObj.MakeMovePrediction2_multiStart(StartList, game.Data.Turn, Value8, 99, MaxRange, game.Data.LocObj(SourceLoc).X, game.Data.LocObj(SourceLoc).Y, game.Data.LocObj(SourceLoc).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, ImprovedSupply, False, 0, 1, 0, 0, False, 0, -1)
                                Else
                                    ' Deplete mode passes True in the argument after
                                    ' ImprovedSupply and the other modes pass False. That is the
                                    ' only difference between each pair of calls.
                                    PredictionList = game.HandyFunctionsObj.MakeMovePrediction2_multiStart(StartList, game.Data.Turn, Value8, 99, MaxRange, game.Data.LocObj(SourceLoc).X, game.Data.LocObj(SourceLoc).Y, game.Data.LocObj(SourceLoc).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, ImprovedSupply, True, 0, 1, 0, 0, False, 0, -1)
                                End If
                            ElseIf supplySourceMode = True Or buildUpMode = True Or evacuateMode = True Then
                                ' Without RuleVar(726) the search starts from the supplier's hex
                                ' alone and takes ExtraAP as its last argument, where the
                                ' multi-start call passes -1.
                                PredictionList = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, Value8, 99, MaxRange, game.Data.LocObj(SourceLoc).X, game.Data.LocObj(SourceLoc).Y, game.Data.LocObj(SourceLoc).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, ImprovedSupply, False, 0, 1, 0, 0, False, 0, ExtraAP)
                            Else
                                PredictionList = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, Value8, 99, MaxRange, game.Data.LocObj(SourceLoc).X, game.Data.LocObj(SourceLoc).Y, game.Data.LocObj(SourceLoc).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, ImprovedSupply, True, 0, 1, 0, 0, False, 0, ExtraAP)
                            End If
                            ' now go through receivers and see if within range

                            For Counter = 0 To SuppSar.Counter
                                ' In base modes the receivers are locations, so their map and hex
                                ' come from LocObj.
                                If buildUpMode = True Or evacuateMode = True Then

                                    ' A receiver exactly at MaxRange still counts as in range,
                                    ' because the test is strictly greater.
                                    If game.EditObj.TempValue(game.Data.LocObj(SuppSar.Id(Counter)).Map).Value(game.Data.LocObj(SuppSar.Id(Counter)).X, game.Data.LocObj(SuppSar.Id(Counter)).Y) > MaxRange Then
                                        SuppSar.Data2(Counter) = 1
                                    Else
                                        SuppSar.Data2(Counter) = 0
                                    End If

                                ElseIf game.EditObj.TempValue(game.Data.UnitObj(SuppSar.Id(Counter)).Map).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y) > MaxRange Then
                                    SuppSar.Data2(Counter) = 1
                                Else
                                    SuppSar.Data2(Counter) = 0
                                End If
                            Next Counter


                            ' Receivers are served in list order, so earlier receivers get first
                            ' call on the source's release in each phase.
                            For Counter = 0 To SuppSar.Counter

                                ' The text is reset for each receiver, and every step below
                                ' appends to it.
                                SupplyText = "Phase " & Phase.ToString & ". "
                                FuelText = "Phase " & Phase.ToString & ". "

                                ' With RuleVar(455) the path back from the receiver is checked
                                ' from the supplier end. The first hex not owned by this
                                ' regime in the snapshot gets FuzzyBlock 1, the search is
                                ' rerun and the path is traced again. One hex is blocked per
                                ' try, and after 200 tries the receiver counts as out of
                                ' range. This method never clears FuzzyBlock, so these blocks
                                ' also shape the paths of later receivers.
                                If game.Data.RuleVar(455) > 0 Then

                                    Value8 = CInt(game.Data.RuleVar(99))

                                    ' Only receivers already in range are traced, and the others
                                    ' only get the note below.
                                    If SuppSar.Data2(Counter) = 0 Then

                                        PathBlocked = True
                                        ' Tries counts for this receiver alone, so each receiver
                                        ' may block up to 200 hexes.
                                        Tries = 0
                                        While PathBlocked

                                            Tries += 1
                                            ' Cleared at the top, so the loop ends unless a hex is
                                            ' blocked on this try.
                                            PathBlocked = False

                                            PathList = New CoordList

                                            ' Base modes trace from the receiving location, and
                                            ' unit modes from the unit.
                                            If buildUpMode = True Or evacuateMode = True Then
                                                PathCoord.x = game.Data.LocObj(SuppSar.Id(Counter)).X
                                                PathCoord.y = game.Data.LocObj(SuppSar.Id(Counter)).Y
                                            Else
                                                PathCoord.x = game.Data.UnitObj(SuppSar.Id(Counter)).X
                                                PathCoord.y = game.Data.UnitObj(SuppSar.Id(Counter)).Y
                                            End If
                                            If PathCoord.x = 41 And PathCoord.y = 27 Then Value = Value

                                            ' Set so the walk starts. Its first step reads the
                                            ' receiver's own TempCameFrom.
                                            PathCoord.onmap = True
                                            While PathCoord.onmap
                                                ' PathList starts with the receiver's first step and
                                                ' ends at the last hex whose TempCameFrom is still
                                                ' on the map. The receiver's own hex is never in it.
                                                PathCoord = game.EditObj.TempCameFrom(0).Value(PathCoord.x, PathCoord.y)
                                                If PathCoord.onmap = True Then PathList.AddCoord(PathCoord.x, PathCoord.y, 0)
                                            End While

                                            ' An empty list leaves PathBlocked False, so only
                                            ' the range test below decides.
                                            If PathList.counter > -1 Then

                                                PathBlocked = False
                                                For PathNr = PathList.counter To 0 Step -1

                                                    ' A hex counts as foreign when its owner in the
                                                    ' TempValue2 snapshot is not this regime.
                                                    If game.EditObj.TempValue2(MapNr).Value(PathList.coord(PathNr).x, PathList.coord(PathNr).y) <> game.Data.Turn Then

                                                        Value8 = CInt(game.Data.RuleVar(99))
                                                        ' Marking the hex and rebuilding ownership lets the
                                                        ' rerun search route around it.
                                                        game.Data.MapObj(0).HexObj(PathList.coord(PathNr).x, PathList.coord(PathNr).y).FuzzyBlock = 1
                                                        game.HandyFunctionsObj.MakeFuzzyOwner(False, False, game.Data.Turn, False)
                                                        If game.Data.RuleVar(726) > 0 Then
                                                            If supplySourceMode = True Or buildUpMode = True Or evacuateMode = True Then
                                                                PredictionList = game.HandyFunctionsObj.MakeMovePrediction2_multiStart(StartList, game.Data.Turn, Value8, 99, MaxRange, game.Data.LocObj(SourceLoc).X, game.Data.LocObj(SourceLoc).Y, game.Data.LocObj(SourceLoc).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, ImprovedSupply, False, 0, 1, 0, 0, False, 0, -1)
                                                            Else
                                                                PredictionList = game.HandyFunctionsObj.MakeMovePrediction2_multiStart(StartList, game.Data.Turn, Value8, 99, MaxRange, game.Data.LocObj(SourceLoc).X, game.Data.LocObj(SourceLoc).Y, game.Data.LocObj(SourceLoc).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, ImprovedSupply, True, 0, 1, 0, 0, False, 0, -1)
                                                            End If
                                                        ElseIf supplySourceMode = True Or buildUpMode = True Or evacuateMode = True Then
                                                            PredictionList = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, Value8, 99, MaxRange, game.Data.LocObj(SourceLoc).X, game.Data.LocObj(SourceLoc).Y, game.Data.LocObj(SourceLoc).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, ImprovedSupply, False, 0, 1, 0, 0, False, 0, ExtraAP)
                                                        Else
                                                            PredictionList = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, Value8, 99, MaxRange, game.Data.LocObj(SourceLoc).X, game.Data.LocObj(SourceLoc).Y, game.Data.LocObj(SourceLoc).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, ImprovedSupply, True, 0, 1, 0, 0, False, 0, ExtraAP)
                                                        End If
                                                        ' After one block the loop traces again from the
                                                        ' receiver, using the new search.
                                                        PathBlocked = True
                                                        Exit For
                                                    End If
                                                Next
                                            End If

                                            ' After a clean trace the new route may still be too
                                            ' long, because blocks can force a detour past
                                            ' MaxRange.
                                            If PathBlocked = False Then
                                                If buildUpMode = True Or evacuateMode = True Then
                                                    If game.EditObj.TempValue(game.Data.LocObj(SuppSar.Id(Counter)).Map).Value(game.Data.LocObj(SuppSar.Id(Counter)).X, game.Data.LocObj(SuppSar.Id(Counter)).Y) > MaxRange Then
                                                        SuppSar.Data2(Counter) = 1
                                                        SupplyText &= "Enemy forces blocking supply path. "
                                                        FuelText &= "Enemy forces blocking supply path. "
                                                    End If
                                                ElseIf game.EditObj.TempValue(game.Data.UnitObj(SuppSar.Id(Counter)).Map).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y) > MaxRange Then
                                                    SuppSar.Data2(Counter) = 1
                                                    SupplyText &= "Enemy forces blocking supply path. "
                                                    FuelText &= "Enemy forces blocking supply path. "
                                                End If
                                            End If

                                            ' This caps the retries, so a long chain of foreign
                                            ' hexes ends with the receiver marked out of range
                                            ' rather than looping on.
                                            If Tries > 199 Then
                                                ' This also clears PathBlocked, so the While ends
                                                ' after this try.
                                                PathBlocked = False
                                                SuppSar.Data2(Counter) = 1
                                            End If

                                        End While

                                    Else
                                        ' Receivers already out of range skip tracing and only get
                                        ' this note.
                                        SupplyText &= "No supply path possible. "
                                        FuelText &= "No supply path possible. "
                                    End If

                                End If

                                If SuppSar.Id(Counter) = 178 Then TargetId = TargetId

                                ' Reset for each receiver, so the failure test below sees only
                                ' this phase's result.
                                Delivered = False
                                ' Data2 is 0 only for receivers in range; the rest go to the
                                ' failure branch further down.
                                If SuppSar.Data2(Counter) = 0 Then

                                    TargetId = SuppSar.Id(Counter)

                                    If depleteMode = True Then
                                        ' Unit modes read the unit's fixed total. The base modes
                                        ' read the running base's figures, which are the same for
                                        ' every source row.
                                        TotalSupplyRequest = SupplyUnitTotal(TargetId)
                                    ElseIf supplySourceMode = True Then
                                        TotalSupplyRequest = SupplyUnitTotal(TargetId)
                                    ElseIf buildUpMode = True Then
                                        ' Build-up uses the base's fill request, whichever source
                                        ' is the receiver.
                                        TotalSupplyRequest = SupplyRequestBase(SourceLoc)
                                    ElseIf evacuateMode = True Then
                                        ' An evacuating base sends at most maxEvacuate percent
                                        ' of its capacity per call, and never more than it
                                        ' holds.
                                        TotalSupplyRequest = CInt(game.Data.LocTypeObj(BaseType).maxSupply * game.Data.LocTypeObj(BaseType).maxEvacuate / 100)
                                        If game.Data.LocObj(SourceLoc).supply < TotalSupplyRequest Then TotalSupplyRequest = game.Data.LocObj(SourceLoc).supply
                                    End If
                                    If TargetId = 124 Then TargetId = TargetId

                                    ' Fuel follows the same choice as supply.
                                    If depleteMode = True Then
                                        TotalFuelRequest = FuelUnitTotal(TargetId)
                                    ElseIf supplySourceMode = True Then
                                        TotalFuelRequest = FuelUnitTotal(TargetId)
                                    ElseIf buildUpMode = True Then
                                        TotalFuelRequest = FuelRequestBase(SourceLoc)
                                    ElseIf evacuateMode = True Then
                                        TotalFuelRequest = CInt(game.Data.LocTypeObj(BaseType).maxFuel * game.Data.LocTypeObj(BaseType).maxEvacuate / 100)
                                        If game.Data.LocObj(SourceLoc).fuel < TotalFuelRequest Then TotalFuelRequest = game.Data.LocObj(SourceLoc).fuel
                                    End If

                                    ' Kept before the distance cut, so Wanted shows what full
                                    ' logistics would allow.
                                    SupplyWanted = TotalSupplyRequest
                                    FuelWanted = TotalFuelRequest
                                    ' Starts at 100, and the range steps below can only lower it.
                                    LogiPercent = 100

                                    If buildUpMode = True Or evacuateMode = True Then

                                        ' LogiPercent drops with AP distance in steps set by
                                        ' RuleVar(51), (52) and (53) relative to RuleVar(3).
                                        ' For example, with MaxRange 20, RuleVar(3) 20 and the
                                        ' others 10, 15 and 18, delivery is 100% up to 10 AP,
                                        ' 75% above 10, 50% above 15, 25% above 18 and 0 above
                                        ' 20. The later test wins, so the steps only fall if
                                        ' those rule values rise in that order.
                                        If game.EditObj.TempValue(game.Data.LocObj(SuppSar.Id(Counter)).Map).Value(game.Data.LocObj(SuppSar.Id(Counter)).X, game.Data.LocObj(SuppSar.Id(Counter)).Y) > MaxRange * (game.Data.RuleVar(51) / game.Data.RuleVar(3)) Then LogiPercent = 75
                                        If game.EditObj.TempValue(game.Data.LocObj(SuppSar.Id(Counter)).Map).Value(game.Data.LocObj(SuppSar.Id(Counter)).X, game.Data.LocObj(SuppSar.Id(Counter)).Y) > MaxRange * (game.Data.RuleVar(52) / game.Data.RuleVar(3)) Then LogiPercent = 50
                                        If game.EditObj.TempValue(game.Data.LocObj(SuppSar.Id(Counter)).Map).Value(game.Data.LocObj(SuppSar.Id(Counter)).X, game.Data.LocObj(SuppSar.Id(Counter)).Y) > MaxRange * (game.Data.RuleVar(53) / game.Data.RuleVar(3)) Then LogiPercent = 25
                                        If game.EditObj.TempValue(game.Data.LocObj(SuppSar.Id(Counter)).Map).Value(game.Data.LocObj(SuppSar.Id(Counter)).X, game.Data.LocObj(SuppSar.Id(Counter)).Y) > MaxRange Then LogiPercent = 0

                                        ' The AP distance is written into the text, so the log
                                        ' shows how the percent was reached.
                                        SupplyText = SupplyText & "Logistics percentage based on " & game.EditObj.TempValue(game.Data.LocObj(SuppSar.Id(Counter)).Map).Value(game.Data.LocObj(SuppSar.Id(Counter)).X, game.Data.LocObj(SuppSar.Id(Counter)).Y).ToString & " AP distance is " & LogiPercent.ToString & "%. "
                                        FuelText = FuelText & "Logistics percentage based on " & game.EditObj.TempValue(game.Data.LocObj(SuppSar.Id(Counter)).Map).Value(game.Data.LocObj(SuppSar.Id(Counter)).X, game.Data.LocObj(SuppSar.Id(Counter)).Y).ToString & " AP distance is " & LogiPercent.ToString & "%. "
                                    Else
                                        ' Unit modes measure from the unit's own hex.
                                        If game.EditObj.TempValue(game.Data.UnitObj(SuppSar.Id(Counter)).Map).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y) > MaxRange * (game.Data.RuleVar(51) / game.Data.RuleVar(3)) Then LogiPercent = 75
                                        If game.EditObj.TempValue(game.Data.UnitObj(SuppSar.Id(Counter)).Map).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y) > MaxRange * (game.Data.RuleVar(52) / game.Data.RuleVar(3)) Then LogiPercent = 50
                                        If game.EditObj.TempValue(game.Data.UnitObj(SuppSar.Id(Counter)).Map).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y) > MaxRange * (game.Data.RuleVar(53) / game.Data.RuleVar(3)) Then LogiPercent = 25
                                        If game.EditObj.TempValue(game.Data.UnitObj(SuppSar.Id(Counter)).Map).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y) > MaxRange Then LogiPercent = 0

                                        SupplyText = SupplyText & "Logistics percentage based on " & game.EditObj.TempValue(game.Data.UnitObj(SuppSar.Id(Counter)).Map).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y).ToString & " AP distance is " & LogiPercent.ToString & "%. "
                                        FuelText = FuelText & "Logistics percentage based on " & game.EditObj.TempValue(game.Data.UnitObj(SuppSar.Id(Counter)).Map).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y).ToString & " AP distance is " & LogiPercent.ToString & "%. "
                                    End If

                                    'amend supply/fuel delivery amounts for unit standing orders here
                                    If depleteMode = True Or supplySourceMode = True Then
                                        ' SupplyAfterSO and FuelAfterSO only set the per-phase
                                        ' shares used in the spoke records and logs. The
                                        ' amount actually delivered is worked out from
                                        ' TotalSupplyRequest.
                                        SupplyAfterSO = CInt(TotalSupplyRequest * Math.Min(1, game.Data.UnitObj(TargetId).SOSupReqPercent / 100))
                                        FuelAfterSO = CInt(TotalFuelRequest * Math.Min(1, game.Data.UnitObj(TargetId).SOSupReqPercent / 100))
                                    Else
                                        ' Base transfers have no standing order, so the full
                                        ' request is kept.
                                        SupplyAfterSO = TotalSupplyRequest
                                        FuelAfterSO = TotalFuelRequest
                                    End If

                                    ' With RuleVar(434) the distance penalty is measured
                                    ' against the standing-order percent. SO 80% with
                                    ' LogiPercent 50 gives floor(100 × 50 / 80) = 62, while SO
                                    ' 40% with LogiPercent 50 gives 100. An SO of 0 always
                                    ' takes the first branch, so there is no division by zero.
                                    If game.Data.RuleVar(434) > 0 And (depleteMode = True Or supplySourceMode = True) Then
                                        If Math.Min(100, game.Data.UnitObj(TargetId).SOSupReqPercent) <= LogiPercent Then
                                            LogiPercent = 100
                                        Else
                                            LogiPercent = CInt(Math.Floor(100 * LogiPercent / Math.Min(100, game.Data.UnitObj(TargetId).SOSupReqPercent)))
                                        End If
                                    End If

                                    ' Phase 1's percent is kept per unit. Later phases compare
                                    ' against it to decide how the logs split their shortfall.
                                    If Phase = 1 And (depleteMode = True Or supplySourceMode = True) Then FirstPhasePercent(TargetId) = LogiPercent

                                    ' The text records the percent after any standing-order
                                    ' change, which is the one used for the cut.
                                    SupplyText = SupplyText & "Logistics percentage after Standing Order modifier is " & LogiPercent.ToString & "%. "
                                    FuelText = FuelText & "Logistics percentage after Standing Order modifier is " & LogiPercent.ToString & "%. "

                                    ' Only whole units are delivered and fractions are
                                    ' dropped: 45 at 62% gives 27, from 27.9.
                                    TotalSupplyRequest = CInt(Int(Math.Floor(TotalSupplyRequest * LogiPercent / 100)))

                                    ' The binary fuel rule applies only to source deliveries that
                                    ' have fuel to give.
                                    If game.Data.RuleVar(489) > 0 And supplySourceMode = True And TotalFuelRequest > 0 Then
                                        'do we receive ALL of our fuel or none of it - RANDOM
                                        If Phase = 1 Then
                                            ' At 100 or more, or below 1, no roll is made, and
                                            ' fuel follows LogiPercent like supply.
                                            If LogiPercent >= 100 Or LogiPercent < 1 Then
                                                FuelRoll(TargetId) = -1
                                            Else
                                                ' The seed is built from the unit, the game and the
                                                ' round, so the same unit gets the same roll value
                                                ' each time within a round. The roll succeeds with a
                                                ' chance of LogiPercent percent: at 60, draws of 0
                                                ' to 59 succeed.
                                                RandomGen = New System.Random(TargetId * CInt(game.Data.GameID / 10000) * game.Data.Round)
                                                RollValue = RandomGen.Next(0, 100) 'this generates the random number between the range 0 and 99

                                                If RollValue < LogiPercent Then
                                                    FuelRoll(TargetId) = 100
                                                    FuelText = FuelText & "Binary fuel delivery rule roll succesfull. "
                                                Else
                                                    FuelText = FuelText & "Binary fuel delivery rule roll failed. "
                                                    FuelRoll(TargetId) = 0
                                                End If
                                            End If
                                        ElseIf FuelRoll(TargetId) = 0 Then

                                            MapNr = MapNr
                                            FuelText = FuelText & "Binary fuel delivery rule roll failed. "

                                        End If

                                        If FuelRoll(TargetId) = -1 Then
                                            ' Without a roll the fuel is cut like supply, rounded
                                            ' down.
                                            TotalFuelRequest = CInt(Int(Math.Floor(TotalFuelRequest * LogiPercent / 100)))
                                        Else
                                            ' After a roll the fuel is all or nothing. A request
                                            ' of 40 at LogiPercent 60 gives 40 on success instead
                                            ' of 24, and 0 on failure.
                                            TotalFuelRequest = CInt(Int(Math.Floor(TotalFuelRequest * FuelRoll(TargetId) / 100)))
                                        End If

                                    Else
                                        ' All other cases use the plain distance cut, rounded
                                        ' down.
                                        TotalFuelRequest = CInt(Int(Math.Floor(TotalFuelRequest * LogiPercent / 100)))
                                    End If

                                    ' Cleared per receiver, because the texts are only filled for
                                    ' a positive request below.
                                    SupplyLeftText = ""
                                    FuelLeftText = ""

                                    ' The remainder text is only built for a positive request
                                    ' after the cut.
                                    If TotalSupplyRequest > 0 Then
                                        If depleteMode = True Then
                                            SupplyLeft = CInt(Math.Ceiling(TotalSupplyRequest)) - SupplySentUnit(TargetId)
                                        ElseIf supplySourceMode = True Then
                                            SupplyLeft = CInt(Math.Ceiling(TotalSupplyRequest)) - SupplySentUnit(TargetId)
                                        ElseIf buildUpMode = True Then
                                            SupplyLeft = CInt(Math.Ceiling(TotalSupplyRequest)) - SupplySentBase(SourceLoc)
                                        ElseIf evacuateMode = True Then
                                            SupplyLeft = CInt(Math.Ceiling(TotalSupplyRequest)) - SupplySentBase(SourceLoc)
                                        End If
                                        ' Floored at zero when earlier deliveries already exceed
                                        ' the cut request.
                                        If SupplyLeft < 0 Then SupplyLeft = 0
                                        SupplyLeftText = SupplyLeftText & "Total request left is " & SupplyLeft.ToString & " and try to deliver upto " & CInt(100 * MovePointUse).ToString & "% of " & TotalSupplyRequest.ToString & ". "
                                    End If

                                    If TotalFuelRequest > 0 Then
                                        If depleteMode = True Then
                                            FuelLeft = CInt(Math.Ceiling(TotalFuelRequest)) - FuelSentUnit(TargetId)
                                        ElseIf supplySourceMode = True Then
                                            FuelLeft = CInt(Math.Ceiling(TotalFuelRequest)) - FuelSentUnit(TargetId)
                                        ElseIf buildUpMode = True Then
                                            FuelLeft = CInt(Math.Ceiling(TotalFuelRequest)) - FuelSentBase(SourceLoc)
                                        ElseIf evacuateMode = True Then
                                            FuelLeft = CInt(Math.Ceiling(TotalFuelRequest)) - FuelSentBase(SourceLoc)
                                        End If
                                        If FuelLeft < 0 Then FuelLeft = 0
                                        FuelLeftText = FuelLeftText & "Total request left is " & FuelLeft.ToString & " and try to deliver upto " & CInt(100 * MovePointUse).ToString & "% of " & TotalFuelRequest.ToString & ". "
                                    End If

                                    ' Each phase allows the running share of the request less
                                    ' what this unit has already had from any supplier. For
                                    ' example, a request of 100 at MovePointUse 0.3 with 20
                                    ' already sent gives ceil(30) - 20 = 10. The last phase
                                    ' has MovePointUse 1, so the whole request can have
                                    ' arrived by the end.
                                    If depleteMode = True Then
                                        TotalSupplyRequest = CInt(Math.Ceiling(TotalSupplyRequest * MovePointUse)) - SupplySentUnit(TargetId)
                                    ElseIf supplySourceMode = True Then
                                        TotalSupplyRequest = CInt(Math.Ceiling(TotalSupplyRequest * MovePointUse)) - SupplySentUnit(TargetId)
                                    ElseIf buildUpMode = True Then
                                        TotalSupplyRequest = CInt(Math.Ceiling(TotalSupplyRequest * MovePointUse)) - SupplySentBase(SourceLoc)
                                    ElseIf evacuateMode = True Then
                                        TotalSupplyRequest = CInt(Math.Ceiling(TotalSupplyRequest * MovePointUse)) - SupplySentBase(SourceLoc)
                                    End If
                                    If depleteMode = True Then
                                        TotalFuelRequest = CInt(Math.Ceiling(TotalFuelRequest * MovePointUse)) - FuelSentUnit(TargetId)
                                    ElseIf supplySourceMode = True Then
                                        TotalFuelRequest = CInt(Math.Ceiling(TotalFuelRequest * MovePointUse)) - FuelSentUnit(TargetId)
                                    ElseIf buildUpMode = True Then
                                        TotalFuelRequest = CInt(Math.Ceiling(TotalFuelRequest * MovePointUse)) - FuelSentBase(SourceLoc)
                                    ElseIf evacuateMode = True Then
                                        TotalFuelRequest = CInt(Math.Ceiling(TotalFuelRequest * MovePointUse)) - FuelSentBase(SourceLoc)
                                    End If

                                    ' SupplyWanted and FuelWanted follow the same rule for the
                                    ' request before the distance cut, so they show what full
                                    ' logistics would have allowed this phase. The delivered
                                    ' amount is capped to them further down.
                                    If depleteMode = True Then
                                        SupplyWanted = CInt(Math.Ceiling(SupplyWanted * MovePointUse)) - SupplySentUnit(TargetId)
                                    ElseIf supplySourceMode = True Then
                                        SupplyWanted = CInt(Math.Ceiling(SupplyWanted * MovePointUse)) - SupplySentUnit(TargetId)
                                    ElseIf buildUpMode = True Then
                                        SupplyWanted = CInt(Math.Ceiling(SupplyWanted * MovePointUse)) - SupplySentBase(SourceLoc)
                                    ElseIf evacuateMode = True Then
                                        SupplyWanted = CInt(Math.Ceiling(SupplyWanted * MovePointUse)) - SupplySentBase(SourceLoc)
                                    End If

                                    If depleteMode = True Then
                                        FuelWanted = CInt(Math.Ceiling(FuelWanted * MovePointUse)) - FuelSentUnit(TargetId)
                                    ElseIf supplySourceMode = True Then
                                        FuelWanted = CInt(Math.Ceiling(FuelWanted * MovePointUse)) - FuelSentUnit(TargetId)
                                    ElseIf buildUpMode = True Then
                                        FuelWanted = CInt(Math.Ceiling(FuelWanted * MovePointUse)) - FuelSentBase(SourceLoc)
                                    ElseIf evacuateMode = True Then
                                        FuelWanted = CInt(Math.Ceiling(FuelWanted * MovePointUse)) - FuelSentBase(SourceLoc)
                                    End If

                                    ' Log text is only added when this phase allows something.
                                    If SupplyWanted > 0 Then SupplyText = SupplyText & SupplyLeftText & "Request is " & TotalSupplyRequest.ToString & " supply. "
                                    If FuelWanted > 0 Then FuelText = FuelText & FuelLeftText & "Request is " & TotalFuelRequest.ToString & " fuel. "

                                    If depleteMode = True Or supplySourceMode = True Then

                                        ' Negative stocks are raised to zero before anything
                                        ' is added, so a delivery is never used up paying off
                                        ' a deficit.
                                        If game.Data.UnitObj(TargetId).Supply < 0 Then game.Data.UnitObj(TargetId).Supply = 0
                                        ' Fuel is raised to zero in the same way as supply.
                                        If game.Data.UnitObj(TargetId).Fuel < 0 Then game.Data.UnitObj(TargetId).Fuel = 0

                                    End If

                                    SupplyShortage = 0
                                    FuelShortage = 0
                                    ' Only suppliers that feed units have a release rule. Base
                                    ' transfers use the stock checks further down.
                                    If depleteMode = True Or supplySourceMode = True Then
                                        ' The source releases stock in step with the phases,
                                        ' measured on what it holds plus what it has already
                                        ' sent to units. For example, with 600 left, 200 sent
                                        ' and MovePointUse 0.5, the release is ceil(800 × 0.5)
                                        ' - 200 × 0.5 = 300, capped by the 600 on hand. The
                                        ' amount the request exceeds this by becomes the stock
                                        ' shortage.
                                        Value = game.Data.LocObj(SourceLoc).supply + game.Data.LocObj(SourceLoc).supplyOutUnits
                                        Value = CInt(CInt(Math.Ceiling(Value * MovePointUse)) - game.Data.LocObj(SourceLoc).supplyOutUnits * MovePointUse)

                                        If Value > game.Data.LocObj(SourceLoc).supply Then Value = game.Data.LocObj(SourceLoc).supply
                                        If Value < 0 Then Value = 0
                                        Value2 = TotalSupplyRequest
                                        If Value < TotalSupplyRequest Then
                                            TotalSupplyRequest = Value
                                            SupplyText = SupplyText & "Limited stocks at source limit this to " & TotalSupplyRequest.ToString & ". "
                                        End If
                                        ' The shortage is the whole part the release could not
                                        ' cover.
                                        If Value2 > Value Then SupplyShortage = Value2 - Value

                                        Value = game.Data.LocObj(SourceLoc).fuel + game.Data.LocObj(SourceLoc).fuelOutUnits
                                        Value = CInt(CInt(Math.Ceiling(Value * MovePointUse)) - game.Data.LocObj(SourceLoc).fuelOutUnits * MovePointUse)
                                        If Value > game.Data.LocObj(SourceLoc).fuel Then Value = game.Data.LocObj(SourceLoc).fuel
                                        If Value < 0 Then Value = 0
                                        Value2 = TotalFuelRequest
                                        If Value < TotalFuelRequest Then
                                            TotalFuelRequest = Value
                                            FuelText = FuelText & "Limited stocks at source limit this to " & TotalFuelRequest.ToString & ". "
                                        End If
                                        If Value2 > Value Then FuelShortage = Value2 - Value
                                        If FuelShortage > 0 Then Value = Value
                                    End If

                                    ' In build-up the receiver is a source being drawn from,
                                    ' so the transfer cannot exceed what that source holds.
                                    If buildUpMode = True Then
                                        ' In build-up the receiver is a source, so its stock caps
                                        ' what the base can take.
                                        Value2 = game.Data.LocObj(TargetId).supply
                                        If Value2 < TotalSupplyRequest Then TotalSupplyRequest = Value2
                                        Value2 = game.Data.LocObj(TargetId).fuel
                                        If Value2 < TotalFuelRequest Then TotalFuelRequest = Value2
                                    End If

                                    ' After this both requests are zero or more, so a delivery
                                    ' with nothing to send still writes its message and log
                                    ' row.
                                    If TotalSupplyRequest < 0 Then TotalSupplyRequest = 0
                                    If TotalFuelRequest < 0 Then TotalFuelRequest = 0

                                    If TotalSupplyRequest >= 0 Or TotalFuelRequest >= 0 Then

                                        ' Amount is the traffic load of this delivery: supply
                                        ' times RuleVar(33), with the fraction settled by
                                        ' chance. For example, with RuleVar(33) 0.3 and 11
                                        ' supply, floor(3.3) = 3 covers 10 supply. The 1 left
                                        ' over adds one more point when a draw from 1 to 4
                                        ' (ceil(1 / 0.3)) is 1 or less, which is a 1 in 4
                                        ' chance.
                                        Value = TotalSupplyRequest
                                        Value2 = CInt(Math.Floor(Value * game.Data.RuleVar(33)))

                                        If game.Data.RuleVar(33) < 1 AndAlso Value > CInt(Value2 / game.Data.RuleVar(33)) Then
                                            Value3 = Value - CInt(Value2 / game.Data.RuleVar(33))
                                            Value4 = CInt(Math.Ceiling(1 / game.Data.RuleVar(33)))
                                            If DrawMod.RandyNumber.Next(1, Value4 + 1) <= Value3 Then Value2 += 1
                                        End If

                                        ' Amount starts as the supply load, and the fuel load is
                                        ' added further down.
                                        Amount = Value2
                                        ' Value2 is cleared so no fuel load is added when there is
                                        ' no fuel to send.
                                        Value2 = 0
                                        ' Fuel adds its own load with RuleVar(488) when that
                                        ' is set, or with the supply factor otherwise, rounded
                                        ' the same way.
                                        If TotalFuelRequest > 0 Then
                                            ' RuleVar(488) gives fuel its own factor. For example,
                                            ' 10 fuel at 0.5 gives 5 points with no fraction to
                                            ' settle.
                                            If game.Data.RuleVar(488) > 0 Then
                                                Value = TotalFuelRequest
                                                Value2 = CInt(Math.Floor(Value * game.Data.RuleVar(488)))
                                                If game.Data.RuleVar(488) < 1 Then
                                                    If Value > CInt(Value2 / game.Data.RuleVar(488)) Then
                                                        Value3 = Value - CInt(Value2 / game.Data.RuleVar(488))
                                                        Value4 = CInt(Math.Ceiling(1 / game.Data.RuleVar(488)))
                                                        If DrawMod.RandyNumber.Next(1, Value4 + 1) <= Value3 Then Value2 += 1
                                                    End If
                                                End If
                                            Else

                                                Value = TotalFuelRequest
                                                Value2 = CInt(Math.Floor(Value * game.Data.RuleVar(33)))
                                                If game.Data.RuleVar(33) < 1 AndAlso Value > CInt(Value2 / game.Data.RuleVar(33)) Then
                                                    Value3 = Value - CInt(Value2 / game.Data.RuleVar(33))
                                                    Value4 = CInt(Math.Ceiling(1 / game.Data.RuleVar(33)))
                                                    If DrawMod.RandyNumber.Next(1, Value4 + 1) <= Value3 Then Value2 += 1
                                                End If
                                            End If
                                        End If

                                        ' Amount is then the total load that the traffic walk
                                        ' below adds to each side of the path.
                                        Amount += Value2

                                        ' Nothing is delivered this phase beyond what full
                                        ' logistics would have allowed.
                                        If TotalSupplyRequest > SupplyWanted Then TotalSupplyRequest = SupplyWanted
                                        ' The cap means distance and stock cuts can lower a
                                        ' delivery, while nothing can raise it above the phase
                                        ' allowance.
                                        If TotalFuelRequest > FuelWanted Then TotalFuelRequest = FuelWanted

                                        ' Spoke bookkeeping needs a positive allowance and the
                                        ' flag set earlier.
                                        If (SupplyWanted > 0 Or FuelWanted > 0) And Use_New_Delivery_System Then

                                            ' A unit gets one spoke per phase, from the first
                                            ' supplier that reaches it in that phase. The spoke
                                            ' is the list of hexes from the unit back toward the
                                            ' supplier. Later suppliers in the same phase add
                                            ' nothing to it, because the list already exists.
                                            If supplySourceMode = True AndAlso IsNothing(FromBaseSpoke(TargetId, Phase)) Then

                                                ' The spoke is created here and filled by the walk
                                                ' below, so later suppliers in this phase find it
                                                ' already there.
                                                FromBaseSpoke(TargetId, Phase) = New CoordList

                                                PathFrom.x = game.Data.UnitObj(TargetId).X
                                                PathFrom.y = game.Data.UnitObj(TargetId).Y
                                                ' onmap is set so the unit's own hex is the first on
                                                ' the spoke.
                                                PathFrom.onmap = True

                                                If TargetId = 178 Then TargetId = TargetId

                                                ' The phase share is the standing-order request
                                                ' times SupplySpeed, less the stock shortage, kept
                                                ' between 0 and SupplyWanted. For example, 200 at
                                                ' 0.2 with a shortage of 15 gives 25. After that the
                                                ' shortage itself is capped at the phase share, so
                                                ' the logs never show more stock shortfall than the
                                                ' phase could have carried.
                                                Value = CInt(Math.Ceiling(SupplyAfterSO * SupplySpeed))
                                                Value -= SupplyShortage
                                                If SupplyShortage > Math.Ceiling(SupplyAfterSO * SupplySpeed) Then SupplyShortage = CInt(Math.Ceiling(SupplyAfterSO * SupplySpeed))
                                                If Value < 0 Then Value = 0
                                                If Value > SupplyWanted Then Value = SupplyWanted

                                                FromBaseSuppliedUnit(TargetId, Phase) += Value
                                                ' The total keeps the real delivery next to the
                                                ' share booked for the phase.
                                                FromBaseSuppliedUnitTotal(TargetId, Phase) += TotalSupplyRequest

                                                Value2 = CInt(Math.Ceiling(FuelAfterSO * SupplySpeed))
                                                Value2 -= FuelShortage
                                                If FuelShortage > Math.Ceiling(FuelAfterSO * SupplySpeed) Then FuelShortage = CInt(Math.Ceiling(FuelAfterSO * SupplySpeed))
                                                If Value2 < 0 Then Value2 = 0
                                                If Value2 > FuelWanted Then Value2 = FuelWanted

                                                FromBaseSuppliedUnit(TargetId, Phase) += Value2
                                                FromBaseSuppliedUnitTotal(TargetId, Phase) += TotalFuelRequest

                                                ' Value4 and Value5 are what was delivered beyond
                                                ' this phase's share, for supply and fuel, and
                                                ' Value5 then holds their sum. Value6 is the share
                                                ' booked onto this phase's spoke.
                                                Value4 = 0
                                                Value5 = 0
                                                If TotalSupplyRequest > Value Then Value4 = TotalSupplyRequest - Value
                                                If TotalFuelRequest > Value2 Then Value5 = TotalFuelRequest - Value2

                                                Value5 = Value4 + Value5
                                                ' Value6 is the share booked on this phase's spoke
                                                ' before the cap below.
                                                Value6 = Value + Value2

                                                ' The shares recorded over all phases so far may not
                                                ' exceed the standing-order total for supply plus
                                                ' fuel. Any excess comes off this phase's record,
                                                ' which is never set below zero.
                                                SentSum = 0
                                                ' The sum includes the current phase, which has just
                                                ' been raised above.
                                                For PhaseNr = 1 To Phase
                                                    SentSum += FromBaseSuppliedUnit(TargetId, PhaseNr)
                                                Next PhaseNr

                                                ' For example, SO totals of 100 and 50 with booked
                                                ' shares summing to 160 and a Value6 of 30 take 10
                                                ' off, leaving 20.
                                                If SentSum > SupplyAfterSO + FuelAfterSO Then
                                                    Value6 -= SentSum - (SupplyAfterSO + FuelAfterSO)
                                                    If Value6 < 0 Then Value6 = 0
                                                End If

                                                ' The walk adds the hex before testing its step
                                                ' back, so the spoke runs from the unit's hex to the
                                                ' first hex that has no step back.
                                                Do While PathFrom.onmap = True

                                                    FromBaseSpoke(TargetId, Phase).AddCoord(PathFrom.x, PathFrom.y, 0)
                                                    PathTo = game.EditObj.TempCameFrom(0).Value(PathFrom.x, PathFrom.y)

                                                    If PathTo.onmap = True Then

                                                        ' HexFacing gives 1 to 6, which becomes side index 0
                                                        ' to 5. The same road is booked on both hexes. The
                                                        ' opposite side is the index plus 3, wrapped, so
                                                        ' side 1 on the from-hex is side 4 on the to-hex,
                                                        ' and side 4 is side 1.
                                                        Value3 = game.HandyFunctionsObj.HexFacing(PathFrom.x, PathFrom.y, 0, PathTo.x, PathTo.y, 0)
                                                        Value3 -= 1
                                                        If PathFrom.x = 6 And PathFrom.y = 3 And Value3 = 4 Then TargetId = TargetId

                                                        ' LIShistory gets the phase share on the side of
                                                        ' this hex that faces the next hex.
                                                        game.Data.MapObj(0).HexObj(PathFrom.x, PathFrom.y).LIShistory(Value3) += Value6
                                                        ' LIStotalHistory gets the whole delivered supply
                                                        ' and fuel of this phase, while LIShistory only gets
                                                        ' the phase share.
                                                        game.Data.MapObj(0).HexObj(PathFrom.x, PathFrom.y).LIStotalHistory(Value3) += TotalSupplyRequest + TotalFuelRequest
                                                        ' Value3 becomes the matching side on the next hex,
                                                        ' as the earlier comment traces.
                                                        Value3 += 3
                                                        If Value3 > 5 Then Value3 -= 6
                                                        If PathTo.x = 6 And PathTo.y = 3 And Value3 = 4 Then TargetId = TargetId
                                                        game.Data.MapObj(0).HexObj(PathTo.x, PathTo.y).LIShistory(Value3) += Value6
                                                        game.Data.MapObj(0).HexObj(PathTo.x, PathTo.y).LIStotalHistory(Value3) += TotalSupplyRequest + TotalFuelRequest

                                                    End If
                                                    ' Moving on keeps PathFrom on the hex just reached.
                                                    PathFrom = PathTo
                                                Loop

                                                ' Delivery beyond this phase's share is taken back
                                                ' off the spokes of earlier phases, split by what
                                                ' each of them recorded. For example, earlier phases
                                                ' with 30 and 10 and an excess of 8 get weights 750
                                                ' and 250, so 6 and 2 are taken off. Ceiling
                                                ' rounding can overshoot, so Value6 caps the running
                                                ' total, and a side's history is never left below
                                                ' zero.
                                                If Value5 > 0 Then
                                                    ' Value6 now caps the running total taken back.
                                                    Value6 = Value5
                                                    PhaseWeights = New SimpleList

                                                    ' Only earlier phases with a positive share and a
                                                    ' spoke take part, newest first.
                                                    For PhaseNr2 = Phase - 1 To 1 Step -1
                                                        If FromBaseSuppliedUnit(TargetId, PhaseNr2) > 0 And Not IsNothing(FromBaseSpoke(TargetId, PhaseNr2)) Then
                                                            PhaseWeights.Add(PhaseNr2, FromBaseSuppliedUnit(TargetId, PhaseNr2), 0, 0, 0, 0, 0, True, False)
                                                        End If
                                                    Next
                                                    If PhaseWeights.Counter > -1 Then

                                                        PhaseWeights.PercentifyReal1000s()

                                                        For WeightNr = 0 To PhaseWeights.Counter

                                                            ' Value7 is the phase number of the spoke being
                                                            ' reduced.
                                                            Value7 = PhaseWeights.Id(WeightNr)

                                                            ' Each phase's part is rounded up, so the cap
                                                            ' against Value6 keeps the total taken back at the
                                                            ' excess.
                                                            Value8 = CInt(Math.Ceiling(Value5 * (PhaseWeights.Weight(WeightNr) / 1000)))
                                                            If Value8 > Value6 Then Value8 = Value6
                                                            Value6 -= Value8

                                                            ' The loop runs to counter - 1 because each step
                                                            ' pairs a coordinate with the next one; the last hex
                                                            ' has no successor.
                                                            For CoordNr = 0 To FromBaseSpoke(TargetId, Value7).counter - 1
                                                                ' Each pair of neighbouring hexes is one road side,
                                                                ' reduced on both hexes.
                                                                PathFrom = FromBaseSpoke(TargetId, Value7).coord(CoordNr)
                                                                PathTo = FromBaseSpoke(TargetId, Value7).coord(CoordNr + 1)
                                                                If PathTo.onmap = True Then
                                                                    Value3 = game.HandyFunctionsObj.HexFacing(PathFrom.x, PathFrom.y, 0, PathTo.x, PathTo.y, 0)
                                                                    Value3 -= 1

                                                                    game.Data.MapObj(0).HexObj(PathFrom.x, PathFrom.y).LIShistory(Value3) -= Value8
                                                                    ' History is floored at zero on the from-hex.
                                                                    If 0 > game.Data.MapObj(0).HexObj(PathFrom.x, PathFrom.y).LIShistory(Value3) Then game.Data.MapObj(0).HexObj(PathFrom.x, PathFrom.y).LIShistory(Value3) = 0

                                                                    Value3 += 3
                                                                    If Value3 > 5 Then Value3 -= 6
                                                                    game.Data.MapObj(0).HexObj(PathTo.x, PathTo.y).LIShistory(Value3) -= Value8
                                                                    If 0 > game.Data.MapObj(0).HexObj(PathTo.x, PathTo.y).LIShistory(Value3) Then game.Data.MapObj(0).HexObj(PathTo.x, PathTo.y).LIShistory(Value3) = 0

                                                                End If
                                                                PathFrom = PathTo
                                                            Next CoordNr
                                                        Next
                                                    End If

                                                End If

                                            End If

                                        End If

                                        If TotalSupplyRequest >= 0 Then

                                            Delivered = True
                                            SupplyMessage = SupplyText & TotalSupplyRequest.ToString & " supply has been given "
                                            If depleteMode = True Then
                                                SupplyMessage = SupplyMessage & "from supply base " & game.Data.LocObj(SourceLoc).X.ToString & "," & game.Data.LocObj(SourceLoc).Y.ToString & ". "
                                                ' SupplySentUnit grows so later phases and suppliers
                                                ' ask only for the remainder.
                                                SupplySentUnit(TargetId) += TotalSupplyRequest
                                                game.Data.UnitObj(TargetId).Supply = game.Data.UnitObj(TargetId).Supply + TotalSupplyRequest
                                                game.Data.UnitObj(TargetId).supplyBaseSupplyIn += TotalSupplyRequest
                                                ' supplyOutUnits feeds the release rule in later
                                                ' phases, which keeps the source's total release in
                                                ' step with MovePointUse.
                                                game.Data.LocObj(SourceLoc).supplyOutUnits += TotalSupplyRequest
                                                game.Data.LocObj(SourceLoc).supply = game.Data.LocObj(SourceLoc).supply - TotalSupplyRequest
                                                TotalSupplyGiven += TotalSupplyRequest
                                                ' LocSupplyOut adds to the base's outflow in the
                                                ' summary.
                                                LocSupplyOut(SourceLoc) += TotalSupplyRequest
                                                ' supplyX/Y record the unit's first step toward its
                                                ' supplier and are set only while still unset (-1).
                                                ' From a base this happens only from phase 3 on;
                                                ' from a source it can happen in any phase.
                                                If Phase > 2 AndAlso (game.Data.UnitObj(TargetId).supplyX = -1 And game.EditObj.TempCameFrom(0).Value(game.Data.UnitObj(TargetId).X, game.Data.UnitObj(TargetId).Y).onmap = True) Then
                                                    game.Data.UnitObj(TargetId).supplyX = game.EditObj.TempCameFrom(0).Value(game.Data.UnitObj(TargetId).X, game.Data.UnitObj(TargetId).Y).x
                                                    game.Data.UnitObj(TargetId).supplyY = game.EditObj.TempCameFrom(0).Value(game.Data.UnitObj(TargetId).X, game.Data.UnitObj(TargetId).Y).y
                                                End If

                                                ' Base supply deliveries are logged here only under
                                                ' the old system, while base fuel deliveries are
                                                ' always logged.
                                                If Use_New_Delivery_System = False Then AddSupplyLog(0, game.Data.LocObj(SourceLoc).ID, game.Data.UnitObj(TargetId).Historical * 10 + game.Data.UnitObj(TargetId).HistoricalSubPart, 0, 7, Phase, SupplyWanted, TotalSupplyRequest, game.EditObj.TempValue(0).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y), SupplyMessage)

                                            ElseIf supplySourceMode = True Then

                                                SupplyMessage = SupplyMessage & "from supply source " & game.Data.LocObj(SourceLoc).X.ToString & "," & game.Data.LocObj(SourceLoc).Y.ToString & ". "

                                                ' From a source the first step toward it is recorded
                                                ' in any phase, unlike the phase limit for bases.
                                                If game.Data.UnitObj(TargetId).supplyX = -1 And game.EditObj.TempCameFrom(0).Value(game.Data.UnitObj(TargetId).X, game.Data.UnitObj(TargetId).Y).onmap = True Then
                                                    game.Data.UnitObj(TargetId).supplyX = game.EditObj.TempCameFrom(0).Value(game.Data.UnitObj(TargetId).X, game.Data.UnitObj(TargetId).Y).x
                                                    game.Data.UnitObj(TargetId).supplyY = game.EditObj.TempCameFrom(0).Value(game.Data.UnitObj(TargetId).X, game.Data.UnitObj(TargetId).Y).y
                                                End If
                                                SupplySentUnit(TargetId) += TotalSupplyRequest
                                                TotalSupplyGiven += TotalSupplyRequest
                                                LocSupplyOut(SourceLoc) += TotalSupplyRequest
                                                game.Data.UnitObj(TargetId).Supply = game.Data.UnitObj(TargetId).Supply + TotalSupplyRequest
                                                ' SupplyIn counts source deliveries. Deplete mode
                                                ' adds to supplyBaseSupplyIn instead.
                                                game.Data.UnitObj(TargetId).SupplyIn += TotalSupplyRequest
                                                game.Data.LocObj(SourceLoc).supplyOutUnits += TotalSupplyRequest
                                                game.Data.LocObj(SourceLoc).supply = game.Data.LocObj(SourceLoc).supply - TotalSupplyRequest

                                                If Use_New_Delivery_System = True Then
                                                    ' The log splits the part of the phase target that
                                                    ' did not arrive. Stock is the source shortage. The
                                                    ' rest goes to HexBase in phase 1, or when
                                                    ' LogiPercent has not fallen below the phase 1
                                                    ' percent. Otherwise it goes to Land when a road on
                                                    ' the phase 1 spoke is at or over its trafficPoints,
                                                    ' and to Sea when none is. For example, a target of
                                                    ' 40 with 25 delivered and a shortage of 5 leaves 10
                                                    ' for HexBase, Land or Sea.
                                                    SupplyPhaseTarget = CInt(Math.Ceiling(SupplyAfterSO * SupplySpeed))
                                                    ' The stock part is the source shortage found by the
                                                    ' release rule.
                                                    SupplyStock = SupplyShortage
                                                    SupplyHexBase = 0
                                                    SupplyLand = 0
                                                    SupplySea = 0
                                                    ' The route test only runs after phase 1, once the
                                                    ' percent has fallen since phase 1 and a phase 1
                                                    ' spoke exists.
                                                    If FirstPhasePercent(TargetId) > LogiPercent And Phase > 1 And Not IsNothing(FromBaseSpoke(TargetId, 1)) Then
                                                        SupplyPathComplete = True
                                                        For TestNr = 0 To FromBaseSpoke(TargetId, 1).counter - 1
                                                            TestFrom = FromBaseSpoke(TargetId, 1).coord(TestNr)
                                                            TestTo = FromBaseSpoke(TargetId, 1).coord(TestNr + 1)
                                                            If TestTo.onmap = True Then
                                                                Value3 = game.HandyFunctionsObj.HexFacing(TestFrom.x, TestFrom.y, 0, TestTo.x, TestTo.y, 0)
                                                                Value3 -= 1
                                                                ' A side counts as congested only when it has a road
                                                                ' (RoadType above -1); sides without a road never
                                                                ' mark the route as incomplete.
                                                                If game.Data.MapObj(0).HexObj(TestFrom.x, TestFrom.y).RoadType(Value3) > -1 AndAlso game.Data.MapObj(0).HexObj(TestFrom.x, TestFrom.y).LISpoints(Value3) >= game.Data.RoadTypeObj(game.Data.MapObj(0).HexObj(TestFrom.x, TestFrom.y).RoadType(Value3)).trafficPoints Then
                                                                    SupplyPathComplete = False
                                                                    Exit For
                                                                End If
                                                                Value3 += 3
                                                                If Value3 > 5 Then Value3 -= 6
                                                                If game.Data.MapObj(0).HexObj(TestTo.x, TestTo.y).RoadType(Value3) > -1 AndAlso game.Data.MapObj(0).HexObj(TestTo.x, TestTo.y).LISpoints(Value3) >= game.Data.RoadTypeObj(game.Data.MapObj(0).HexObj(TestTo.x, TestTo.y).RoadType(Value3)).trafficPoints Then
                                                                    SupplyPathComplete = False
                                                                    Exit For
                                                                End If

                                                            End If
                                                            TestFrom = TestTo
                                                        Next TestNr
                                                        ' Sea is booked when no road side on the route is
                                                        ' congested, and Land when one is.
                                                        If SupplyPathComplete = True Then
                                                            SupplySea = Math.Max(0, SupplyPhaseTarget - TotalSupplyRequest - SupplyShortage)
                                                        Else
                                                            SupplyLand = Math.Max(0, SupplyPhaseTarget - TotalSupplyRequest - SupplyShortage)
                                                        End If
                                                    Else
                                                        SupplyHexBase = Math.Max(0, SupplyPhaseTarget - TotalSupplyRequest - SupplyShortage)
                                                    End If

                                                    ' The receiver key is the unit's Historical times 10
                                                    ' plus its HistoricalSubPart, so 12 and 3 give 123.
                                                    ' Source deliveries log supply with 1 and fuel with
                                                    ' 2.
                                                    AddSupplyLog2(0, game.Data.LocObj(SourceLoc).ID, game.Data.UnitObj(TargetId).Historical * 10 + game.Data.UnitObj(TargetId).HistoricalSubPart, 0, 1, Phase, SupplyWanted, TotalSupplyRequest, game.EditObj.TempValue(0).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y), SupplyMessage, SupplyStock, SupplyHexBase, SupplyLand, SupplySea)

                                                Else
                                                    AddSupplyLog(0, game.Data.LocObj(SourceLoc).ID, game.Data.UnitObj(TargetId).Historical * 10 + game.Data.UnitObj(TargetId).HistoricalSubPart, 0, 1, Phase, SupplyWanted, TotalSupplyRequest, game.EditObj.TempValue(0).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y), SupplyMessage)
                                                End If

                                            ElseIf evacuateMode = True Then

                                                SupplyMessage = SupplyMessage & "from evacuation of supply base " & game.Data.LocObj(SourceLoc).X.ToString & "," & game.Data.LocObj(SourceLoc).Y.ToString & ". "
                                                ' Evacuation moves stock from this base (SourceLoc)
                                                ' to the receiving source (TargetId).
                                                SupplySentBase(SourceLoc) += TotalSupplyRequest
                                                ' The receiving source gains the stock, and both
                                                ' ends record it as evacuated.
                                                game.Data.LocObj(TargetId).supply = game.Data.LocObj(TargetId).supply + TotalSupplyRequest
                                                game.Data.LocObj(TargetId).supplyEvacuated += TotalSupplyRequest
                                                game.Data.LocObj(SourceLoc).supplyEvacuated += TotalSupplyRequest
                                                game.Data.LocObj(SourceLoc).supply = game.Data.LocObj(SourceLoc).supply - TotalSupplyRequest
                                                ' Evacuation logs supply with 5 and fuel with 6,
                                                ' with the source's ID as the receiver.
                                                AddSupplyLog(0, game.Data.LocObj(SourceLoc).ID, game.Data.LocObj(TargetId).ID, 0, 5, Phase, SupplyWanted, TotalSupplyRequest, game.EditObj.TempValue(0).Value(game.Data.LocObj(SuppSar.Id(Counter)).X, game.Data.LocObj(SuppSar.Id(Counter)).Y), SupplyMessage)
                                                TotalSupplyGiven += TotalSupplyRequest
                                                LocSupplyOut(SourceLoc) += TotalSupplyRequest
                                                LocSupplyIn(TargetId) += TotalSupplyRequest

                                            ElseIf buildUpMode = True Then

                                                ' In build-up the direction is reversed: the
                                                ' receiver (TargetId) is the supply source that
                                                ' gives, and this base takes. LocSupplyOut is booked
                                                ' on the source and LocSupplyIn on the base.
                                                SupplyMessage = SupplyMessage & "from supply source " & game.Data.LocObj(TargetId).X.ToString & "," & game.Data.LocObj(TargetId).Y.ToString & ". "
                                                SupplySentBase(SourceLoc) += TotalSupplyRequest
                                                ' The source loses what the base gains, so the total
                                                ' stock of the two is unchanged.
                                                game.Data.LocObj(TargetId).supply = game.Data.LocObj(TargetId).supply - TotalSupplyRequest
                                                game.Data.LocObj(TargetId).supplyOutBases += TotalSupplyRequest
                                                game.Data.LocObj(SourceLoc).supplyIn += TotalSupplyRequest
                                                game.Data.LocObj(SourceLoc).supply = game.Data.LocObj(SourceLoc).supply + TotalSupplyRequest
                                                TotalSupplyGiven += TotalSupplyRequest

                                                ' Build-up logs supply with 11 and fuel with 12.
                                                AddSupplyLog(0, game.Data.LocObj(SourceLoc).ID, game.Data.LocObj(TargetId).ID, 0, 11, Phase, SupplyWanted, TotalSupplyRequest, game.EditObj.TempValue(0).Value(game.Data.LocObj(SuppSar.Id(Counter)).X, game.Data.LocObj(SuppSar.Id(Counter)).Y), SupplyMessage)

                                                LocSupplyOut(TargetId) += TotalSupplyRequest
                                                LocSupplyIn(SourceLoc) += TotalSupplyRequest

                                            End If

                                        ElseIf supplySourceMode = True Then

                                            SupplyMessage2 = SupplyText & TotalSupplyRequest.ToString & " supply has been given "

                                            SupplyMessage2 = SupplyMessage2 & "from supply source " & game.Data.LocObj(SourceLoc).X.ToString & "," & game.Data.LocObj(SourceLoc).Y.ToString & ". "
                                            AddSupplyLog(0, game.Data.LocObj(SourceLoc).ID, game.Data.UnitObj(TargetId).Historical * 10 + game.Data.UnitObj(TargetId).HistoricalSubPart, 0, 1, Phase, SupplyWanted, TotalSupplyRequest, game.EditObj.TempValue(0).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y), SupplyMessage2)

                                        End If


                                        If TotalFuelRequest >= 0 Then

                                            Delivered = True
                                            FuelMessage = FuelText & TotalFuelRequest.ToString & " fuel has been given "
                                            If depleteMode = True Then

                                                FuelMessage = FuelMessage & "from supply base " & game.Data.LocObj(SourceLoc).X.ToString & "," & game.Data.LocObj(SourceLoc).Y.ToString & ". "
                                                ' FuelSentUnit grows so later phases ask only for
                                                ' the rest of the unit's fuel.
                                                FuelSentUnit(TargetId) += TotalFuelRequest
                                                game.Data.UnitObj(TargetId).Fuel = game.Data.UnitObj(TargetId).Fuel + TotalFuelRequest
                                                game.Data.UnitObj(TargetId).supplyBaseFuelIn += TotalFuelRequest
                                                game.Data.LocObj(SourceLoc).fuelOutUnits += TotalFuelRequest
                                                TotalFuelGiven += TotalFuelRequest
                                                game.Data.LocObj(SourceLoc).fuel = game.Data.LocObj(SourceLoc).fuel - TotalFuelRequest
                                                ' Fuel from a base is logged with 8 under either
                                                ' system, while supply from a base uses 7 and only
                                                ' under the old system.
                                                AddSupplyLog(0, game.Data.LocObj(SourceLoc).ID, game.Data.UnitObj(TargetId).Historical * 10 + game.Data.UnitObj(TargetId).HistoricalSubPart, 0, 8, Phase, FuelWanted, TotalFuelRequest, game.EditObj.TempValue(0).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y), FuelMessage)
                                                LocFuelOut(SourceLoc) += TotalFuelRequest
                                            ElseIf supplySourceMode = True Then

                                                FuelMessage = FuelMessage & "from supply source " & game.Data.LocObj(SourceLoc).X.ToString & "," & game.Data.LocObj(SourceLoc).Y.ToString & ". "
                                                FuelSentUnit(TargetId) += TotalFuelRequest
                                                game.Data.UnitObj(TargetId).Fuel = game.Data.UnitObj(TargetId).Fuel + TotalFuelRequest
                                                ' FuelReceived counts source deliveries. Deplete
                                                ' mode adds to supplyBaseFuelIn instead.
                                                game.Data.UnitObj(TargetId).FuelReceived += TotalFuelRequest
                                                game.Data.LocObj(SourceLoc).fuelOutUnits += TotalFuelRequest
                                                TotalFuelGiven += TotalFuelRequest
                                                game.Data.LocObj(SourceLoc).fuel = game.Data.LocObj(SourceLoc).fuel - TotalFuelRequest
                                                LocFuelOut(SourceLoc) += TotalFuelRequest

                                                If Use_New_Delivery_System = True Then

                                                    ' The fuel split mirrors the supply split above,
                                                    ' using the fuel shortage and FuelAfterSO.
                                                    FuelPhaseTarget = CInt(Math.Ceiling(FuelAfterSO * SupplySpeed))
                                                    FuelStock = FuelShortage
                                                    FuelHexBase = 0
                                                    FuelLand = 0
                                                    FuelSea = 0
                                                    ' The same route test applies, on the same phase 1
                                                    ' spoke.
                                                    If FirstPhasePercent(TargetId) > LogiPercent And Phase > 1 And Not IsNothing(FromBaseSpoke(TargetId, 1)) Then
                                                        FuelPathComplete = True
                                                        For FuelTestNr = 0 To FromBaseSpoke(TargetId, 1).counter - 1
                                                            FuelTestFrom = FromBaseSpoke(TargetId, 1).coord(FuelTestNr)
                                                            FuelTestTo = FromBaseSpoke(TargetId, 1).coord(FuelTestNr + 1)
                                                            If FuelTestTo.onmap = True Then
                                                                Value3 = game.HandyFunctionsObj.HexFacing(FuelTestFrom.x, FuelTestFrom.y, 0, FuelTestTo.x, FuelTestTo.y, 0)
                                                                Value3 -= 1
                                                                If game.Data.MapObj(0).HexObj(FuelTestFrom.x, FuelTestFrom.y).RoadType(Value3) > -1 AndAlso game.Data.MapObj(0).HexObj(FuelTestFrom.x, FuelTestFrom.y).LISpoints(Value3) >= game.Data.RoadTypeObj(game.Data.MapObj(0).HexObj(FuelTestFrom.x, FuelTestFrom.y).RoadType(Value3)).trafficPoints Then
                                                                    FuelPathComplete = False
                                                                    Exit For
                                                                End If
                                                                Value3 += 3
                                                                If Value3 > 5 Then Value3 -= 6
                                                                If game.Data.MapObj(0).HexObj(FuelTestTo.x, FuelTestTo.y).RoadType(Value3) > -1 AndAlso game.Data.MapObj(0).HexObj(FuelTestTo.x, FuelTestTo.y).LISpoints(Value3) >= game.Data.RoadTypeObj(game.Data.MapObj(0).HexObj(FuelTestTo.x, FuelTestTo.y).RoadType(Value3)).trafficPoints Then
                                                                    FuelPathComplete = False
                                                                    Exit For
                                                                End If
                                                            End If
                                                            FuelTestFrom = FuelTestTo
                                                        Next FuelTestNr
                                                        If FuelPathComplete = True Then
                                                            FuelSea = Math.Max(0, FuelPhaseTarget - TotalFuelRequest - FuelShortage)
                                                        Else
                                                            FuelLand = Math.Max(0, FuelPhaseTarget - TotalFuelRequest - FuelShortage)
                                                        End If
                                                    Else
                                                        FuelHexBase = Math.Max(0, FuelPhaseTarget - TotalFuelRequest - FuelShortage)
                                                    End If
                                                    If TargetId = 260 Then TargetId = TargetId

                                                    ' Fuel from sources is logged with 2 and the same
                                                    ' receiver key as supply.
                                                    AddSupplyLog2(0, game.Data.LocObj(SourceLoc).ID, game.Data.UnitObj(TargetId).Historical * 10 + game.Data.UnitObj(TargetId).HistoricalSubPart, 0, 2, Phase, FuelWanted, TotalFuelRequest, game.EditObj.TempValue(0).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y), FuelMessage, FuelStock, FuelHexBase, FuelLand, FuelSea)
                                                Else
                                                    AddSupplyLog(0, game.Data.LocObj(SourceLoc).ID, game.Data.UnitObj(TargetId).Historical * 10 + game.Data.UnitObj(TargetId).HistoricalSubPart, 0, 2, Phase, FuelWanted, TotalFuelRequest, game.EditObj.TempValue(0).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y), FuelMessage)
                                                End If

                                            ElseIf evacuateMode = True Then

                                                FuelMessage = FuelMessage & "from evacuation of supply base " & game.Data.LocObj(SourceLoc).X.ToString & "," & game.Data.LocObj(SourceLoc).Y.ToString & ". "
                                                FuelSentBase(SourceLoc) += TotalFuelRequest
                                                ' The receiving source gains the fuel, and both ends
                                                ' record it as evacuated.
                                                game.Data.LocObj(TargetId).fuel = game.Data.LocObj(TargetId).fuel + TotalFuelRequest
                                                game.Data.LocObj(TargetId).fuelEvacuated += TotalFuelRequest
                                                game.Data.LocObj(SourceLoc).fuelEvacuated += TotalFuelRequest
                                                TotalFuelGiven += TotalFuelRequest
                                                game.Data.LocObj(SourceLoc).fuel = game.Data.LocObj(SourceLoc).fuel - TotalFuelRequest
                                                AddSupplyLog(0, game.Data.LocObj(SourceLoc).ID, game.Data.LocObj(TargetId).ID, 0, 6, Phase, FuelWanted, TotalFuelRequest, game.EditObj.TempValue(0).Value(game.Data.LocObj(SuppSar.Id(Counter)).X, game.Data.LocObj(SuppSar.Id(Counter)).Y), FuelMessage)
                                                LocFuelOut(SourceLoc) += TotalFuelRequest
                                                LocFuelIn(TargetId) += TotalFuelRequest

                                            ElseIf buildUpMode = True Then

                                                FuelMessage = FuelMessage & "from supply source " & game.Data.LocObj(TargetId).X.ToString & "," & game.Data.LocObj(TargetId).Y.ToString & ". "
                                                FuelSentBase(SourceLoc) += TotalFuelRequest
                                                game.Data.LocObj(TargetId).fuel = game.Data.LocObj(TargetId).fuel - TotalFuelRequest
                                                ' The source books the fuel as sent to bases, and
                                                ' the base as received.
                                                game.Data.LocObj(TargetId).fuelOutBases += TotalFuelRequest
                                                game.Data.LocObj(SourceLoc).fuelIn += TotalFuelRequest
                                                TotalFuelGiven += TotalFuelRequest
                                                game.Data.LocObj(SourceLoc).fuel = game.Data.LocObj(SourceLoc).fuel + TotalFuelRequest
                                                AddSupplyLog(0, game.Data.LocObj(SourceLoc).ID, game.Data.LocObj(TargetId).ID, 0, 12, Phase, FuelWanted, TotalFuelRequest, game.EditObj.TempValue(0).Value(game.Data.LocObj(SuppSar.Id(Counter)).X, game.Data.LocObj(SuppSar.Id(Counter)).Y), FuelMessage)

                                                LocFuelOut(TargetId) += TotalFuelRequest
                                                LocFuelIn(SourceLoc) += TotalFuelRequest

                                            End If
                                        ElseIf supplySourceMode = True Then

                                            FuelMessage2 = FuelText & TotalFuelRequest.ToString & " fuel has been given "
                                            FuelMessage2 = FuelMessage2 & "from supply source " & game.Data.LocObj(SourceLoc).X.ToString & "," & game.Data.LocObj(SourceLoc).Y.ToString & ". "
                                            AddSupplyLog(0, game.Data.LocObj(SourceLoc).ID, game.Data.UnitObj(TargetId).Historical * 10 + game.Data.UnitObj(TargetId).HistoricalSubPart, 0, 2, Phase, FuelWanted, TotalFuelRequest, game.EditObj.TempValue(0).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y), FuelMessage2)

                                        End If

                                        ' Every road side on the path from the receiver back
                                        ' to the supplier gets Amount traffic points, on both
                                        ' of its hexes. With RuleVar(723), a step gets no
                                        ' points when both sides carry a road whose type has
                                        ' blockRailType above -1 and neither hex has blockRail
                                        ' set.
                                        If ImprovedSupply = True And Amount > 0 Then

                                            ' Base modes start the walk at the receiving source,
                                            ' and unit modes at the unit.
                                            If evacuateMode = True Or buildUpMode = True Then
                                                LisFrom.x = game.Data.LocObj(TargetId).X
                                                LisFrom.y = game.Data.LocObj(TargetId).Y
                                            Else
                                                LisFrom.x = game.Data.UnitObj(TargetId).X
                                                LisFrom.y = game.Data.UnitObj(TargetId).Y
                                            End If

                                            TrafficIncreased = False
                                            ' Value5 counts the steps walked, until it is reused
                                            ' below for a road type.
                                            Value5 = 0

                                            ' The walk ends at the first hex that has no step
                                            ' back.
                                            While game.EditObj.TempCameFrom(0).Value(LisFrom.x, LisFrom.y).onmap = True

                                                Value5 += 1
                                                LisTo = game.EditObj.TempCameFrom(0).Value(LisFrom.x, LisFrom.y)
                                                ' The facing gives side 0 to 5 on the from-hex, and
                                                ' Value2 is the matching side on the next hex.
                                                Value = game.HandyFunctionsObj.HexFacing(LisFrom.x, LisFrom.y, 0, LisTo.x, LisTo.y, 0) - 1
                                                Value2 = Value + 3
                                                If Value2 > 5 Then Value2 -= 6
                                                ' The old points are kept before adding, so the test
                                                ' below can see a crossing.
                                                Value3 = game.Data.MapObj(0).HexObj(LisFrom.x, LisFrom.y).LISpoints(Value)
                                                Value4 = game.Data.MapObj(0).HexObj(LisTo.x, LisTo.y).LISpoints(Value2)
                                                AddPoints = True
                                                If game.Data.RuleVar(723) > 0 AndAlso game.Data.MapObj(0).HexObj(LisFrom.x, LisFrom.y).RoadType(Value) > -1 AndAlso game.Data.MapObj(0).HexObj(LisTo.x, LisTo.y).RoadType(Value2) > -1 AndAlso game.Data.RoadTypeObj(game.Data.MapObj(0).HexObj(LisFrom.x, LisFrom.y).RoadType(Value)).blockRailType > -1 AndAlso game.Data.RoadTypeObj(game.Data.MapObj(0).HexObj(LisTo.x, LisTo.y).RoadType(Value2)).blockRailType > -1 AndAlso game.Data.MapObj(0).HexObj(LisFrom.x, LisFrom.y).blockRail < 1 AndAlso game.Data.MapObj(0).HexObj(LisTo.x, LisTo.y).blockRail < 1 Then
                                                    AddPoints = False
                                                End If
                                                If AddPoints = True Then
                                                    ' Both hexes of the step get the same load.
                                                    game.Data.MapObj(0).HexObj(LisFrom.x, LisFrom.y).LISpoints(Value) += Amount
                                                    game.Data.MapObj(0).HexObj(LisTo.x, LisTo.y).LISpoints(Value2) += Amount
                                                    Value5 = game.Data.MapObj(0).HexObj(LisFrom.x, LisFrom.y).RoadType(Value)
                                                    ' Traffic counts as increased when a side crosses a
                                                    ' multiple of its trafficPoints. With trafficPoints
                                                    ' 50, going from 90 to 105 moves from 1 to 2 and
                                                    ' triggers a new search, while going from 60 to 75
                                                    ' stays at 1. Road types with trafficPoints 0 never
                                                    ' trigger it.
                                                    If Value5 > -1 AndAlso game.Data.RoadTypeObj(Value5).trafficPoints > 0 Then
                                                        Value6 = CInt(Math.Floor(Value3 * 1 / game.Data.RoadTypeObj(Value5).trafficPoints))
                                                        Value7 = CInt(Math.Floor(game.Data.MapObj(0).HexObj(LisFrom.x, LisFrom.y).LISpoints(Value) * 1 / game.Data.RoadTypeObj(Value5).trafficPoints))
                                                        If Value7 > Value6 Then TrafficIncreased = True
                                                    End If
                                                    Value5 = game.Data.MapObj(0).HexObj(LisTo.x, LisTo.y).RoadType(Value2)
                                                    If Value5 > -1 AndAlso game.Data.RoadTypeObj(Value5).trafficPoints > 0 Then
                                                        Value6 = CInt(Math.Floor(Value4 * 1 / game.Data.RoadTypeObj(Value5).trafficPoints))
                                                        Value7 = CInt(Math.Floor(game.Data.MapObj(0).HexObj(LisTo.x, LisTo.y).LISpoints(Value2) * 1 / game.Data.RoadTypeObj(Value5).trafficPoints))
                                                        If Value7 > Value6 Then TrafficIncreased = True
                                                    End If
                                                End If
                                                ' Moves on to the next hex toward the supplier.
                                                LisFrom = game.EditObj.TempCameFrom(0).Value(LisFrom.x, LisFrom.y)
                                                If Value5 > 999 Then Exit While
                                            End While

                                            ' The path search is run again so that receivers
                                            ' later in the list are routed with the new traffic.
                                            ' Receivers already served keep what they got.
                                            If TrafficIncreased = True Then
                                                ' The rerun uses the same arguments as this
                                                ' supplier's first search.
                                                Value8 = CInt(game.Data.RuleVar(99))
                                                If game.Data.RuleVar(726) > 0 Then
                                                    If supplySourceMode = True Or buildUpMode = True Or evacuateMode = True Then
                                                        PredictionList = game.HandyFunctionsObj.MakeMovePrediction2_multiStart(StartList, game.Data.Turn, Value8, 99, MaxRange, game.Data.LocObj(SourceLoc).X, game.Data.LocObj(SourceLoc).Y, game.Data.LocObj(SourceLoc).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, ImprovedSupply, False, 0, 1, 0, 0, False, 0, -1)
                                                    Else
                                                        PredictionList = game.HandyFunctionsObj.MakeMovePrediction2_multiStart(StartList, game.Data.Turn, Value8, 99, MaxRange, game.Data.LocObj(SourceLoc).X, game.Data.LocObj(SourceLoc).Y, game.Data.LocObj(SourceLoc).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, ImprovedSupply, True, 0, 1, 0, 0, False, 0, -1)
                                                    End If
                                                ElseIf supplySourceMode = True Or buildUpMode = True Or evacuateMode = True Then
                                                    PredictionList = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, Value8, 99, MaxRange, game.Data.LocObj(SourceLoc).X, game.Data.LocObj(SourceLoc).Y, game.Data.LocObj(SourceLoc).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, ImprovedSupply, False, 0, 1, 0, 0, False, 0, ExtraAP)
                                                Else
                                                    PredictionList = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, Value8, 99, MaxRange, game.Data.LocObj(SourceLoc).X, game.Data.LocObj(SourceLoc).Y, game.Data.LocObj(SourceLoc).Map, True, True, True, True, False, True, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, ImprovedSupply, True, 0, 1, 0, 0, False, 0, ExtraAP)
                                                End If
                                            End If

                                        End If

                                    End If

                                End If

                                ' This branch is reached for receivers that are out of range
                                ' or blocked. The phase amounts are recomputed from the fixed
                                ' totals only to log what was missed, and no stock moves here.
                                If SuppSar.Data2(Counter) > 0 Or Not Delivered Then

                                    ' TargetId is set here again, because the in-range branch may
                                    ' not have run.
                                    TargetId = SuppSar.Id(Counter)

                                    If depleteMode = True Then
                                        ' The missed allowance is worked out from the fixed totals
                                        ' and what was sent, ignoring distance.
                                        TotalSupplyRequest = CInt(Math.Ceiling(SupplyUnitTotal(TargetId) * MovePointUse)) - SupplySentUnit(TargetId)
                                        SupplyTotalReq = SupplyUnitTotal(TargetId)
                                    ElseIf supplySourceMode = True Then
                                        TotalSupplyRequest = CInt(Math.Ceiling(SupplyUnitTotal(TargetId) * MovePointUse)) - SupplySentUnit(TargetId)
                                        SupplyTotalReq = SupplyUnitTotal(TargetId)
                                    ElseIf buildUpMode = True Then
                                        ' Base modes use the running base's request and what it
                                        ' has sent.
                                        TotalSupplyRequest = CInt(Math.Ceiling(SupplyRequestBase(SourceLoc) * MovePointUse)) - SupplySentBase(SourceLoc)
                                        SupplyTotalReq = SupplyRequestBase(SourceLoc)
                                    ElseIf evacuateMode = True Then
                                        TotalSupplyRequest = CInt(Math.Ceiling(SupplyRequestBase(SourceLoc) * MovePointUse)) - SupplySentBase(SourceLoc)
                                        SupplyTotalReq = SupplyRequestBase(SourceLoc)
                                    End If

                                    If TargetId = 124 Then TargetId = TargetId
                                    If depleteMode = True Then
                                        TotalFuelRequest = CInt(Math.Ceiling(FuelUnitTotal(TargetId) * MovePointUse)) - FuelSentUnit(TargetId)
                                        FuelTotalReq = FuelUnitTotal(TargetId)
                                    ElseIf supplySourceMode = True Then
                                        TotalFuelRequest = CInt(Math.Ceiling(FuelUnitTotal(TargetId) * MovePointUse)) - FuelSentUnit(TargetId)
                                        FuelTotalReq = FuelUnitTotal(TargetId)
                                    ElseIf buildUpMode = True Then
                                        TotalFuelRequest = CInt(Math.Ceiling(FuelRequestBase(SourceLoc) * MovePointUse)) - FuelSentBase(SourceLoc)
                                        FuelTotalReq = FuelRequestBase(SourceLoc)
                                    ElseIf evacuateMode = True Then
                                        TotalFuelRequest = CInt(Math.Ceiling(FuelRequestBase(SourceLoc) * MovePointUse)) - FuelSentBase(SourceLoc)
                                        FuelTotalReq = FuelRequestBase(SourceLoc)
                                    End If

                                    SupplyShortage2 = 0
                                    FuelShortage2 = 0
                                    ' Stock shortage uses the same release rule as on the
                                    ' delivery path, so the failure logs can tell a stock
                                    ' shortfall apart from a distance shortfall.
                                    If depleteMode = True Or supplySourceMode = True Then
                                        ' The same release rule as on the delivery path gives the
                                        ' stock limit.
                                        Value = game.Data.LocObj(SourceLoc).supply + game.Data.LocObj(SourceLoc).supplyOutUnits
                                        Value = CInt(CInt(Math.Ceiling(Value * MovePointUse)) - game.Data.LocObj(SourceLoc).supplyOutUnits * MovePointUse)
                                        If Value > game.Data.LocObj(SourceLoc).supply Then Value = game.Data.LocObj(SourceLoc).supply
                                        If Value < 0 Then Value = 0
                                        Value2 = TotalSupplyRequest
                                        If Value < TotalSupplyRequest Then
                                            TotalSupplyRequest = Value
                                            FuelText = FuelText & "Limited stocks at source limit this to " & TotalSupplyRequest.ToString & ". "
                                        End If
                                        ' The shortage is what the release could not cover.
                                        If Value2 > Value Then SupplyShortage2 = Value2 - Value

                                        Value = game.Data.LocObj(SourceLoc).fuel + game.Data.LocObj(SourceLoc).fuelOutUnits
                                        Value = CInt(CInt(Math.Ceiling(Value * MovePointUse)) - game.Data.LocObj(SourceLoc).fuelOutUnits * MovePointUse)
                                        If Value > game.Data.LocObj(SourceLoc).fuel Then Value = game.Data.LocObj(SourceLoc).fuel
                                        If Value < 0 Then Value = 0
                                        Value2 = TotalFuelRequest
                                        If Value < TotalFuelRequest Then
                                            TotalFuelRequest = Value
                                            FuelText = FuelText & "Limited stocks at source limit this to " & TotalFuelRequest.ToString & ". "
                                        End If

                                        ' The fuel shortage is found the same way.
                                        If Value2 > Value Then FuelShortage2 = Value2 - Value

                                    End If

                                    ' Wanted now holds the missed allowance after the stock limit.
                                    SupplyWanted = TotalSupplyRequest
                                    FuelWanted = TotalFuelRequest
                                    SupplyPhaseSent = 0
                                    FuelPhaseSent = 0

                                    ' Nothing is booked or logged when nothing was missed.
                                    If SupplyWanted > 0 Or FuelWanted > 0 Then
                                        ' In source mode the missed phase share is still
                                        ' booked into FromBaseSuppliedUnit. It is spread onto
                                        ' the LIShistory of the spokes of earlier phases,
                                        ' split by what each recorded. The loop only walks
                                        ' spokes of phases before this one.
                                        If supplySourceMode = True Then

                                            SpokeFrom.x = game.Data.UnitObj(TargetId).X
                                            SpokeFrom.y = game.Data.UnitObj(TargetId).Y
                                            SpokeFrom.onmap = True

                                            ' For example, a total of 200 at SupplySpeed 0.1 with
                                            ' a shortage of 5 gives a share of 15.
                                            Value = CInt(Math.Ceiling(SupplyTotalReq * SupplySpeed))
                                            Value -= SupplyShortage2
                                            If SupplyShortage2 > Math.Ceiling(SupplyTotalReq * SupplySpeed) Then SupplyShortage2 = CInt(Math.Ceiling(SupplyTotalReq * SupplySpeed))
                                            If Value < 0 Then Value = 0
                                            ' The share is capped at SupplyWanted, the amount
                                            ' this phase would have carried, so the booked
                                            ' history matches what was missed.
                                            If Value > SupplyWanted Then Value = SupplyWanted
                                            ' The missed share still counts in the unit's booked
                                            ' shares, like a delivered one.
                                            FromBaseSuppliedUnit(TargetId, Phase) += Value
                                            SupplyPhaseSent = Value

                                            Value2 = CInt(Math.Ceiling(FuelTotalReq * SupplySpeed))
                                            Value2 -= FuelShortage2
                                            If FuelShortage2 > Math.Ceiling(FuelTotalReq * SupplySpeed) Then FuelShortage2 = CInt(Math.Ceiling(FuelTotalReq * SupplySpeed))
                                            If Value2 < 0 Then Value2 = 0
                                            If Value2 > FuelWanted Then Value2 = FuelWanted
                                            FromBaseSuppliedUnit(TargetId, Phase) += Value2
                                            FuelPhaseSent = Value2

                                            ' Value5 is the share to spread onto earlier spokes.
                                            Value5 = Value + Value2
                                            'so we don't count more than the previous phases sent to the same unit
                                            SentSum2 = 0
                                            For PhaseNr3 = 1 To Phase
                                                SentSum2 += FromBaseSuppliedUnit(TargetId, PhaseNr3)
                                            Next PhaseNr3
                                            ' The same cap as on the delivery path keeps the
                                            ' booked shares within the fixed totals.
                                            If SentSum2 > SupplyTotalReq + FuelTotalReq Then
                                                Value5 -= SentSum2 - (SupplyTotalReq + FuelTotalReq)
                                                If Value5 < 0 Then Value5 = 0
                                            End If
                                            ' Value6 is the remainder still to be booked.
                                            Value6 = Value5

                                            PhaseWeights2 = New SimpleList
                                            ' Only earlier phases with a positive share and a
                                            ' spoke take part.
                                            For PhaseNr4 = Phase - 1 To 1 Step -1
                                                If FromBaseSuppliedUnit(TargetId, PhaseNr4) > 0 And Not IsNothing(FromBaseSpoke(TargetId, PhaseNr4)) Then
                                                    PhaseWeights2.Add(PhaseNr4, FromBaseSuppliedUnit(TargetId, PhaseNr4), 0, 0, 0, 0, 0, True, False)
                                                End If
                                            Next

                                            If PhaseWeights2.Counter > -1 Then
                                                ' The weights become thousandths of their sum.
                                                PhaseWeights2.PercentifyReal1000s()
                                                For WeightNr2 = 0 To PhaseWeights2.Counter

                                                    Value7 = PhaseWeights2.Id(WeightNr2)

                                                    ' Rounded up, and capped by the remainder so the
                                                    ' total stays at Value5.
                                                    Value8 = CInt(Math.Ceiling(Value5 * (PhaseWeights2.Weight(WeightNr2) / 1000)))
                                                    If Value8 > Value6 Then Value8 = Value6
                                                    Value6 -= Value8
                                                    ExtraShare = CInt(Math.Ceiling(ExtraTotal * (PhaseWeights2.Weight(WeightNr2) / 1000)))
                                                    If ExtraShare > ExtraLeft Then ExtraShare = ExtraLeft
                                                    ExtraLeft -= ExtraShare

                                                    ' A zero share leaves the spoke untouched.
                                                    If Value8 > 0 Then

                                                        For CoordNr2 = 0 To FromBaseSpoke(TargetId, Value7).counter - 1

                                                            SpokeFrom = FromBaseSpoke(TargetId, Value7).coord(CoordNr2)
                                                            SpokeTo = FromBaseSpoke(TargetId, Value7).coord(CoordNr2 + 1)
                                                            If SpokeTo.onmap = True Then

                                                                Value3 = game.HandyFunctionsObj.HexFacing(SpokeFrom.x, SpokeFrom.y, 0, SpokeTo.x, SpokeTo.y, 0)
                                                                ' The facing is checked against -1 here before it is
                                                                ' used as a side index.
                                                                If Value3 > -1 Then
                                                                    Value3 -= 1
                                                                    If SpokeFrom.x = 6 And SpokeFrom.y = 3 And Value3 = 4 Then TargetId = TargetId
                                                                    game.Data.MapObj(0).HexObj(SpokeFrom.x, SpokeFrom.y).LIShistory(Value3) += Value8
                                                                    Value3 += 3
                                                                    If Value3 > 5 Then Value3 -= 6
                                                                    If SpokeFrom.x = 6 And SpokeFrom.y = 3 And Value3 = 4 Then TargetId = TargetId
                                                                    ' The matching side on the next hex gets the same
                                                                    ' amount.
                                                                    game.Data.MapObj(0).HexObj(SpokeTo.x, SpokeTo.y).LIShistory(Value3) += Value8

                                                                End If

                                                            End If
                                                            SpokeFrom = SpokeTo

                                                        Next CoordNr2
                                                    End If
                                                Next WeightNr2
                                            End If

                                        End If

                                    End If

                                    ' A receiver can only reach this point without a delivery
                                    ' this phase, so the log text always ends with this note.
                                    SupplyText &= "Nothing delivered. "
                                    FuelText &= "Nothing delivered. "

                                    ' Fuel failure rows are written only when some fuel was
                                    ' missed.
                                    If FuelWanted > 0 Then

                                        If Use_New_Delivery_System = True Then

                                            ' The stock part is the shortage from the release
                                            ' rule.
                                            FailFuelStock = FuelShortage2
                                            FailFuelHexBase = 0
                                            FailFuelLand = 0
                                            FailFuelSea = 0
                                            ' The failure log splits the missed phase share like
                                            ' the success log, but without the phase 1 percent
                                            ' test. Any phase after the first that has a phase 1
                                            ' spoke goes to Land or Sea.
                                            If Phase > 1 And Not IsNothing(FromBaseSpoke(TargetId, 1)) Then
                                                ' Sea is booked when no road side on the phase 1
                                                ' spoke is congested, and Land when one is.
                                                FailFuelPath = True
                                                For FailTestNr = 0 To FromBaseSpoke(TargetId, 1).counter - 1
                                                    FailTestFrom = FromBaseSpoke(TargetId, 1).coord(FailTestNr)
                                                    FailTestTo = FromBaseSpoke(TargetId, 1).coord(FailTestNr + 1)
                                                    If FailTestTo.onmap = True Then
                                                        Value3 = game.HandyFunctionsObj.HexFacing(FailTestFrom.x, FailTestFrom.y, 0, FailTestTo.x, FailTestTo.y, 0)
                                                        Value3 -= 1
                                                        If game.Data.MapObj(0).HexObj(FailTestFrom.x, FailTestFrom.y).RoadType(Value3) > -1 AndAlso game.Data.MapObj(0).HexObj(FailTestFrom.x, FailTestFrom.y).LISpoints(Value3) >= game.Data.RoadTypeObj(game.Data.MapObj(0).HexObj(FailTestFrom.x, FailTestFrom.y).RoadType(Value3)).trafficPoints Then
                                                            FailFuelPath = False
                                                            Exit For
                                                        End If
                                                        Value3 += 3
                                                        If Value3 > 5 Then Value3 -= 6
                                                        If game.Data.MapObj(0).HexObj(FailTestTo.x, FailTestTo.y).RoadType(Value3) > -1 AndAlso game.Data.MapObj(0).HexObj(FailTestTo.x, FailTestTo.y).LISpoints(Value3) >= game.Data.RoadTypeObj(game.Data.MapObj(0).HexObj(FailTestTo.x, FailTestTo.y).RoadType(Value3)).trafficPoints Then
                                                            FailFuelPath = False
                                                            Exit For
                                                        End If
                                                    End If
                                                    FailTestFrom = FailTestTo
                                                Next FailTestNr
                                                If FailFuelPath = True Then
                                                    FailFuelSea = Math.Max(0, FuelPhaseSent - FuelShortage2)
                                                Else
                                                    FailFuelLand = Math.Max(0, FuelPhaseSent - FuelShortage2)
                                                End If
                                            Else
                                                ' Without a phase 1 spoke, or in phase 1, the missed
                                                ' part goes to HexBase.
                                                FailFuelHexBase = Math.Max(0, FuelPhaseSent - FuelShortage2)
                                            End If
                                            If depleteMode = True Then
                                                ' The log codes match the delivery codes: 8 for
                                                ' deplete, 2 for source, 6 for evacuation and 12 for
                                                ' build-up.
                                                AddSupplyLog2(0, game.Data.LocObj(SourceLoc).ID, game.Data.UnitObj(TargetId).Historical, 0, 8, Phase, FuelWanted, TotalFuelRequest, game.EditObj.TempValue(0).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y), FuelText, FailFuelStock, FailFuelHexBase, FailFuelLand, FailFuelSea)
                                            ElseIf supplySourceMode = True Then
                                                AddSupplyLog2(0, game.Data.LocObj(SourceLoc).ID, game.Data.UnitObj(TargetId).Historical, 0, 2, Phase, FuelWanted, TotalFuelRequest, game.EditObj.TempValue(0).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y), FuelText, FailFuelStock, FailFuelHexBase, FailFuelLand, FailFuelSea)
                                            ElseIf evacuateMode = True Then
                                                AddSupplyLog2(0, game.Data.LocObj(SourceLoc).ID, game.Data.LocObj(TargetId).ID, 0, 6, Phase, FuelWanted, TotalFuelRequest, game.EditObj.TempValue(0).Value(game.Data.LocObj(SuppSar.Id(Counter)).X, game.Data.LocObj(SuppSar.Id(Counter)).Y), FuelText, FailFuelStock, FailFuelHexBase, FailFuelLand, FailFuelSea)
                                            ElseIf buildUpMode = True Then
                                                AddSupplyLog2(0, game.Data.LocObj(SourceLoc).ID, game.Data.LocObj(TargetId).ID, 0, 12, Phase, FuelWanted, TotalFuelRequest, game.EditObj.TempValue(0).Value(game.Data.LocObj(SuppSar.Id(Counter)).X, game.Data.LocObj(SuppSar.Id(Counter)).Y), FuelText, FailFuelStock, FailFuelHexBase, FailFuelLand, FailFuelSea)
                                            End If
                                        ElseIf depleteMode = True Then
                                            ' The old system logs the failure with the same codes
                                            ' as the new one, without the split.
                                            AddSupplyLog(0, game.Data.LocObj(SourceLoc).ID, game.Data.UnitObj(TargetId).Historical, 0, 8, Phase, FuelWanted, TotalFuelRequest, game.EditObj.TempValue(0).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y), FuelText)
                                        ElseIf supplySourceMode = True Then
                                            AddSupplyLog(0, game.Data.LocObj(SourceLoc).ID, game.Data.UnitObj(TargetId).Historical, 0, 2, Phase, FuelWanted, TotalFuelRequest, game.EditObj.TempValue(0).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y), FuelText)
                                        ElseIf evacuateMode = True Then
                                            AddSupplyLog(0, game.Data.LocObj(SourceLoc).ID, game.Data.LocObj(TargetId).ID, 0, 6, Phase, FuelWanted, TotalFuelRequest, game.EditObj.TempValue(0).Value(game.Data.LocObj(SuppSar.Id(Counter)).X, game.Data.LocObj(SuppSar.Id(Counter)).Y), FuelText)
                                        ElseIf buildUpMode = True Then
                                            AddSupplyLog(0, game.Data.LocObj(SourceLoc).ID, game.Data.LocObj(TargetId).ID, 0, 12, Phase, FuelWanted, TotalFuelRequest, game.EditObj.TempValue(0).Value(game.Data.LocObj(SuppSar.Id(Counter)).X, game.Data.LocObj(SuppSar.Id(Counter)).Y), FuelText)
                                        End If
                                    End If

                                    ' Supply failure rows are written only when some supply was
                                    ' missed.
                                    If SupplyWanted > 0 Then

                                        If Use_New_Delivery_System = True Then

                                            ' The stock part is the supply shortage from the
                                            ' release rule.
                                            FailSupplyStock = SupplyShortage2
                                            FailSupplyHexBase = 0
                                            FailSupplyLand = 0
                                            FailSupplySea = 0
                                            If Phase > 1 And Not IsNothing(FromBaseSpoke(TargetId, 1)) Then
                                                FailSupplyPath = True
                                                For FailTestNr2 = 0 To FromBaseSpoke(TargetId, 1).counter - 1
                                                    FailTestFrom2 = FromBaseSpoke(TargetId, 1).coord(FailTestNr2)
                                                    FailTestTo2 = FromBaseSpoke(TargetId, 1).coord(FailTestNr2 + 1)
                                                    If FailTestTo2.onmap = True Then
                                                        Value3 = game.HandyFunctionsObj.HexFacing(FailTestFrom2.x, FailTestFrom2.y, 0, FailTestTo2.x, FailTestTo2.y, 0)
                                                        Value3 -= 1
                                                        If game.Data.MapObj(0).HexObj(FailTestFrom2.x, FailTestFrom2.y).RoadType(Value3) > -1 AndAlso game.Data.MapObj(0).HexObj(FailTestFrom2.x, FailTestFrom2.y).LISpoints(Value3) >= game.Data.RoadTypeObj(game.Data.MapObj(0).HexObj(FailTestFrom2.x, FailTestFrom2.y).RoadType(Value3)).trafficPoints Then
                                                            FailSupplyPath = False
                                                            Exit For
                                                        End If
                                                        Value3 += 3
                                                        If Value3 > 5 Then Value3 -= 6
                                                        If game.Data.MapObj(0).HexObj(FailTestTo2.x, FailTestTo2.y).RoadType(Value3) > -1 AndAlso game.Data.MapObj(0).HexObj(FailTestTo2.x, FailTestTo2.y).LISpoints(Value3) >= game.Data.RoadTypeObj(game.Data.MapObj(0).HexObj(FailTestTo2.x, FailTestTo2.y).RoadType(Value3)).trafficPoints Then
                                                            FailSupplyPath = False
                                                            Exit For
                                                        End If
                                                    End If
                                                    FailTestFrom2 = FailTestTo2
                                                Next FailTestNr2
                                                If FailSupplyPath = True Then
                                                    FailSupplySea = Math.Max(0, SupplyPhaseSent - SupplyShortage2)
                                                Else
                                                    FailSupplyLand = Math.Max(0, SupplyPhaseSent - SupplyShortage2)
                                                End If
                                            Else
                                                ' Without a phase 1 spoke, or in phase 1, the missed
                                                ' supply goes to HexBase.
                                                FailSupplyHexBase = Math.Max(0, SupplyPhaseSent - SupplyShortage2)
                                            End If
                                            If depleteMode = True Then
                                                AddSupplyLog2(0, game.Data.LocObj(SourceLoc).ID, game.Data.UnitObj(TargetId).Historical, 0, 8, Phase, SupplyWanted, TotalSupplyRequest, game.EditObj.TempValue(0).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y), SupplyText, FailSupplyStock, FailSupplyHexBase, FailSupplyLand, FailSupplySea)
                                            ElseIf supplySourceMode = True Then
                                                AddSupplyLog2(0, game.Data.LocObj(SourceLoc).ID, game.Data.UnitObj(TargetId).Historical, 0, 2, Phase, SupplyWanted, TotalSupplyRequest, game.EditObj.TempValue(0).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y), SupplyText, FailSupplyStock, FailSupplyHexBase, FailSupplyLand, FailSupplySea)
                                            ElseIf evacuateMode = True Then
                                                AddSupplyLog2(0, game.Data.LocObj(SourceLoc).ID, game.Data.LocObj(TargetId).ID, 0, 6, Phase, SupplyWanted, TotalSupplyRequest, game.EditObj.TempValue(0).Value(game.Data.LocObj(SuppSar.Id(Counter)).X, game.Data.LocObj(SuppSar.Id(Counter)).Y), SupplyText, FailSupplyStock, FailSupplyHexBase, FailSupplyLand, FailSupplySea)
                                            ElseIf buildUpMode = True Then
                                                AddSupplyLog2(0, game.Data.LocObj(SourceLoc).ID, game.Data.LocObj(TargetId).ID, 0, 12, Phase, SupplyWanted, TotalSupplyRequest, game.EditObj.TempValue(0).Value(game.Data.LocObj(SuppSar.Id(Counter)).X, game.Data.LocObj(SuppSar.Id(Counter)).Y), SupplyText, FailSupplyStock, FailSupplyHexBase, FailSupplyLand, FailSupplySea)
                                            End If
                                        ElseIf depleteMode = True Then
                                            AddSupplyLog(0, game.Data.LocObj(SourceLoc).ID, game.Data.UnitObj(TargetId).Historical, 0, 8, Phase, SupplyWanted, TotalSupplyRequest, game.EditObj.TempValue(0).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y), SupplyText)
                                        ElseIf supplySourceMode = True Then
                                            AddSupplyLog(0, game.Data.LocObj(SourceLoc).ID, game.Data.UnitObj(TargetId).Historical, 0, 2, Phase, SupplyWanted, TotalSupplyRequest, game.EditObj.TempValue(0).Value(game.Data.UnitObj(SuppSar.Id(Counter)).X, game.Data.UnitObj(SuppSar.Id(Counter)).Y), SupplyText)
                                        ElseIf evacuateMode = True Then
                                            AddSupplyLog(0, game.Data.LocObj(SourceLoc).ID, game.Data.LocObj(TargetId).ID, 0, 6, Phase, SupplyWanted, TotalSupplyRequest, game.EditObj.TempValue(0).Value(game.Data.LocObj(SuppSar.Id(Counter)).X, game.Data.LocObj(SuppSar.Id(Counter)).Y), SupplyText)
                                        ElseIf buildUpMode = True Then
                                            AddSupplyLog(0, game.Data.LocObj(SourceLoc).ID, game.Data.LocObj(TargetId).ID, 0, 12, Phase, SupplyWanted, TotalSupplyRequest, game.EditObj.TempValue(0).Value(game.Data.LocObj(SuppSar.Id(Counter)).X, game.Data.LocObj(SuppSar.Id(Counter)).Y), SupplyText)
                                        End If
                                    End If

                                End If

                            Next Counter

                        End If
                        ' Set after the first supplier that runs in each phase. Only that
                        ' supplier's phase 1 receiver scan therefore adds to the turn request
                        ' totals.
                        SuppliedBase = True


                    End If
                Next BaseNr
            Next Phase
        Next Pass

        ' The summary is written only when RuleVar(957), the ID of a string list, and
        ' RuleVar(499) are both set. Each row holds a label, the regime, the kind of flow, the
        ' round and the amount.
        If game.Data.RuleVar(957) > 0 And game.Data.RuleVar(499) > 0 Then

            ' LogListNr is the list whose ID is RuleVar(957). Rows are appended, so the list grows
            ' on each call.
            LogListNr = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(957)))
            Value = 0
            Value2 = 0
            Value3 = 0
            Value4 = 0
            ' Value and Value2 sum what all locations sent out during this call. Rows per
            ' source are written only when RuleVar(726) is off.
            For Counter = 0 To game.Data.LocCounter

                ' Only positive entries are summed.
                If LocSupplyOut(Counter) > 0 Then Value += LocSupplyOut(Counter)
                If LocFuelOut(Counter) > 0 Then Value2 += LocFuelOut(Counter)
                If LocSupplyIn(Counter) > 0 Then Value3 += LocSupplyIn(Counter)
                If LocFuelIn(Counter) > 0 Then Value4 += LocFuelIn(Counter)
                ' Rows per source are written only for this regime's sources, and only with
                ' RuleVar(726) off.
                If game.Data.MapObj(0).HexObj(game.Data.LocObj(Counter).X, game.Data.LocObj(Counter).Y).Regime = game.Data.Turn AndAlso game.Data.LocTypeObj(game.Data.LocObj(Counter).Type).isSupplySource = True AndAlso game.Data.RuleVar(726) < 1 Then
                    ' Supply rows are written for source mode and build-up, with a label naming
                    ' the flow.
                    If supplySourceMode = True Then
                        With game.Data.StringListObj(LogListNr)
                            .AddRowWithData("Supply source " & game.Data.LocObj(Counter).X.ToString & "," & game.Data.LocObj(Counter).Y.ToString & " : Supply", game.Data.Turn.ToString, "Sent to units", game.Data.Round.ToString, LocSupplyOut(Counter).ToString)
                        End With
                    End If
                    If buildUpMode = True Then
                        With game.Data.StringListObj(LogListNr)
                            .AddRowWithData("Supply source " & game.Data.LocObj(Counter).X.ToString & "," & game.Data.LocObj(Counter).Y.ToString & " : Supply", game.Data.Turn.ToString, "Sent to supply base", game.Data.Round.ToString, LocSupplyOut(Counter).ToString)
                        End With
                    End If
                    If supplySourceMode = True Then
                        With game.Data.StringListObj(LogListNr)
                            .AddRowWithData("Supply source " & game.Data.LocObj(Counter).X.ToString & "," & game.Data.LocObj(Counter).Y.ToString & " : Fuel", game.Data.Turn.ToString, "Sent to units", game.Data.Round.ToString, LocFuelOut(Counter).ToString)
                        End With
                    End If
                    If buildUpMode = True Then
                        With game.Data.StringListObj(LogListNr)
                            .AddRowWithData("Supply source " & game.Data.LocObj(Counter).X.ToString & "," & game.Data.LocObj(Counter).Y.ToString & " : Fuel", game.Data.Turn.ToString, "Sent to supply base", game.Data.Round.ToString, LocFuelOut(Counter).ToString)
                        End With
                    End If
                End If
            Next Counter

            ' Evacuate mode writes no total rows.
            If depleteMode = True Then
                ' In deplete mode the rows hold what units received from bases during this call.
                game.Data.StringListObj(LogListNr).AddRowWithData("Unit total supply req", game.Data.Turn.ToString, "Received from supply base", game.Data.Round.ToString, TotalSupplyGiven.ToString)
                game.Data.StringListObj(LogListNr).AddRowWithData("Unit total fuel req", game.Data.Turn.ToString, "Received from supply base", game.Data.Round.ToString, TotalFuelGiven.ToString)
            ElseIf supplySourceMode = True Then
                ' Source mode writes requested and received amounts for units, then the totals
                ' sent by all sources.
                game.Data.StringListObj(LogListNr).AddRowWithData("Unit total supply req", game.Data.Turn.ToString, "Requested", game.Data.Round.ToString, TotalSupplyRequested.ToString)
                game.Data.StringListObj(LogListNr).AddRowWithData("Unit total supply req", game.Data.Turn.ToString, "Received from supply source", game.Data.Round.ToString, TotalSupplyGiven.ToString)
                game.Data.StringListObj(LogListNr).AddRowWithData("Unit total fuel req", game.Data.Turn.ToString, "Requested", game.Data.Round.ToString, TotalFuelRequested.ToString)
                game.Data.StringListObj(LogListNr).AddRowWithData("Unit total fuel req", game.Data.Turn.ToString, "Received from supply source", game.Data.Round.ToString, TotalFuelGiven.ToString)
                game.Data.StringListObj(LogListNr).AddRowWithData("All supply source : Supply", game.Data.Turn.ToString, "Sent to units", game.Data.Round.ToString, Value.ToString)
                game.Data.StringListObj(LogListNr).AddRowWithData("All supply source : Fuel", game.Data.Turn.ToString, "Sent to units", game.Data.Round.ToString, Value2.ToString)
            ElseIf evacuateMode = True Then
            ElseIf buildUpMode = True Then
                ' Build-up writes only the totals sent from sources to bases.
                game.Data.StringListObj(LogListNr).AddRowWithData("All supply source : Supply", game.Data.Turn.ToString, "Sent to supply base", game.Data.Round.ToString, Value.ToString)
                game.Data.StringListObj(LogListNr).AddRowWithData("All supply source : Fuel", game.Data.Turn.ToString, "Sent to supply base", game.Data.Round.ToString, Value2.ToString)
            End If
        End If

    End Sub

End Class
