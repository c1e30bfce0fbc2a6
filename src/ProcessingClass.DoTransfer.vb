' Moves a quantity of supply or of one subformation from a source unit to a target unit in the
' same game state, and reports the outcome through EditObj fields and an OrderResult. First it
' picks which HQ pays for the move and decides whether the troops move on their own AP or are
' carried. It then runs a movement prediction whose path cost to the target, read from
' EditObj.TempValue, drives the AP cost, the capacity charged and the fuel use. Interdiction on
' the route removes part of the quantity before the rest is added to the target. After that, staff
' readiness penalties, carry capacity, fuel and regime slots are updated. Finally, the source's
' capacity is clamped to what it still holds and production is forecast again.
Option Strict Off
Option Explicit On

Partial Public Class ProcessingClass

    ''' <summary>
    ''' Returns an OrderResult that is always OK, because no branch exits early. SfNr = -2 moves Qty
    ''' points of supply instead of a subformation. MoveMatrixDone = True tells the method that
    ''' EditObj.TempValue already holds a prediction from the source, so several predictions are
    ''' skipped. IsDisbandTransfer scales the carried experience by RuleVar(926). byHQ forces which
    ''' unit pays the capacity cost.
    ''' </summary>
    Public Function DoTransfer(ByVal unr As Integer, ByVal unrT As Integer, ByVal theater As Integer, ByVal SfNr As Integer, ByVal Qty As Integer, Optional ByVal OwnPower As Boolean = False, Optional ByVal AddtoHistory As Boolean = True, Optional ByVal byHQ As Integer = -1, Optional ByVal MoveMatrixDone As Boolean = False, Optional ByVal IsDisbandTransfer As Boolean = False)
        Dim OrderResult As New OrderResult
        Dim cp, a, [type], qty1, cost, qui As Integer
        Dim readi, sfref, exp_redux, txp As Integer
        Dim q As Integer
        Dim j, k As Integer
        Dim mt, eq As Integer

        Dim lostpwr As Integer
        Dim lostqty As Integer
        Dim x As Integer
        Dim h As Integer
        Dim sp As Integer
        Dim supplytransfer As Integer
        Dim apused As Integer
        Dim def_mod As Integer

        Dim ftheater As Integer
        Dim category, capuseslot, capuseid, navycapuseid, aircapuseid As Integer
        Dim supplyslots, supplycost, give As Integer
        Dim hqq, hqq2, hqq3, hqqneed, hqqexist, hqqexist2 As Integer
        Dim staffloss, staffloss2 As Integer
        Dim stafflossfrac As Single
        Dim slots As Integer
        Dim hqx As Integer
        Dim can_transfer_ignore_cp As Boolean
        Dim HQMap() As Coordinate = New Coordinate(250) {}
        ' These EditObj fields are the transfer report a caller can read afterwards. They are
        ' cleared first so that a transfer without interdiction losses reports zeros and type -1.
        game.EditObj.SFSelected = -1
        Dim staffid As Integer = -1
        Dim fuelunr As Integer
        game.EditObj.TransferLostQty = 0
        game.EditObj.TransferLostType = -1
        game.EditObj.TransferLostTransports = 0

        ' Own-power moves have no paying HQ unless byHQ names one. Otherwise the HQ side pays: a
        ' lone HQ pays whether it sends or receives, an HQ-to-HQ move is paid by the sender, and
        ' two non-HQ units leave staffid at -1.
        If OwnPower = False Then
            If game.Data.UnitObj(unr).IsHQ = True And game.Data.UnitObj(unrT).IsHQ = False Then
                staffid = unr
            End If
            If game.Data.UnitObj(unr).IsHQ = False And game.Data.UnitObj(unrT).IsHQ = True Then
                staffid = unrT
            End If
            If game.Data.UnitObj(unr).IsHQ = True And game.Data.UnitObj(unrT).IsHQ = True Then
                staffid = unr
            End If
        End If
        If byHQ > -1 Then
            staffid = byHQ
        End If
        ' The fuel slot is read at the paying HQ, or at the source unit when no HQ pays.
        fuelunr = staffid
        If fuelunr = -1 Then fuelunr = unr

        ' A category of -2 marks a supply transfer, so every later lookup of SFTypeObj(category)
        ' sits behind an SfNr check.
        If SfNr = -2 Then
            category = -2
        Else
            category = game.Data.SFObj(SfNr).Type
        End If

        ' This call is paired with the one near the end, which passes the same hex in the second
        ' coordinate set. Together they bracket the change in what the source unit holds.
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, -1, -1, -1, game.Data.UnitObj(unr).Regime, unr, False, False, True, 0)

        ' On AI turns, a carried subformation is first tested against its own AP. If the predicted
        ' path cost to the target hex is within its Ap, the order becomes an own-power move in its
        ' type's theater. The naval branch recomputes even when MoveMatrixDone is set. checkopcost
        ' starts at 9999 so a theater that yields no value fails the test.
        If game.Data.RegimeObj(game.Data.Turn).AI = True And category > -1 And OwnPower = False Then
            Dim checkopcost As Integer = 9999
            If game.Data.SFTypeObj(game.Data.SFObj(SfNr).Type).Theater = 2 Then
                If MoveMatrixDone = False Then
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.SFTypeObj(category).MoveType, 2, game.Data.SFObj(SfNr).Ap, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, False, True, False, False, False, False, False, True, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
                End If
                checkopcost = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
            ElseIf game.Data.SFTypeObj(game.Data.SFObj(SfNr).Type).Theater = 1 Then
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.SFTypeObj(category).MoveType, 1, game.Data.SFObj(SfNr).Ap, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, False, True, False, False, False, False, False, True, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
                checkopcost = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
            Else
                If MoveMatrixDone = False Then
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.SFTypeObj(category).MoveType, game.Data.SFTypeObj(category).Theater, game.Data.SFObj(SfNr).Ap, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
                End If
                checkopcost = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
            End If
            If checkopcost <= game.Data.SFObj(SfNr).Ap Then
                OwnPower = True
                theater = game.Data.SFTypeObj(category).Theater
            End If
        End If

        ' In a carried move, the prediction uses the rule move type for the theater (RuleVar(1),
        ' (2) or (0)) and RuleVar(78) as the AP budget. cp is the path cost found at the target
        ' hex.
        If OwnPower = False Then
            If theater = 1 Then
                If MoveMatrixDone = False Then
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.RuleVar(1), 1, game.Data.RuleVar(78), game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, False, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
                End If
                If byHQ = unrT Then
                    cp = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
                Else
                    cp = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
                End If
            Else
                If theater = 2 Then
                    If MoveMatrixDone = False Then
                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.RuleVar(2), 0, game.Data.RuleVar(78), game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
                    End If
                    If byHQ = unrT Then
                        cp = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
                    Else
                        cp = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
                    End If
                Else
                    If MoveMatrixDone = False Then
                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.RuleVar(0), 0, game.Data.RuleVar(78), game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
                    End If
                    cp = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
                End If
            End If
        Else
            ' In an own-power move, the theater always comes from the subformation's type. The
            ' prediction uses its own Ap, MoveRedux, type and Qty, and cp is again the path cost
            ' at the target hex. The fuel code further down reads this same TempValue.
            theater = game.Data.SFTypeObj(category).Theater

            If theater = 2 Then
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.SFTypeObj(category).MoveType, 2, game.Data.SFObj(SfNr).Ap, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, False, True, False, False, False, False, False, True, False, False, False, game.Data.SFTypeObj(category).MoveRedux, False, False, False, False, -1, -1, -1, -1, 0, 9999, category, Qty, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
                cp = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
            Else
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unr).Regime, game.Data.SFTypeObj(category).MoveType, game.Data.SFTypeObj(category).Theater, game.Data.SFObj(SfNr).Ap, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, True, True, False, True, False, False, False, False, False, False, False, game.Data.SFTypeObj(category).MoveRedux, False, False, False, False, -1, -1, -1, -1, 0, 9999, category, Qty, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)
                cp = game.EditObj.TempValue(game.Data.UnitObj(unrT).Map).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y)
            End If
        End If

        ' a is treated as a percentage of interdiction between the two hexes. It sets both the
        ' share of the quantity lost and the share of carried capacity whose transporters are put
        ' at risk.
        a = game.HandyFunctionsObj.GetAntiSupply(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map)

        If a > 0 And OwnPower = False Then
            ' Because And binds tighter than Or, carried losses apply to supply, to naval moves,
            ' and to land moves only when RuleVar(309) = 1. Air-carried transfers lose nothing
            ' here.
            If SfNr = -2 Or theater = 1 Or theater = 0 And game.Data.RuleVar(309) = 1 Then
                ' The whole part of Qty*a% is always lost. Any fraction adds one more loss with
                ' probability a/100. For example, with Qty 7 and a 30: 2.1 gives 2, and a 30% roll
                ' may make it 3, so 4 or 5 arrive.
                lostpwr = Int(Qty * (a / 100))
                If Qty * (a / 100) Mod 1 > 0 Then
                    If Rnd() < a / 100 Then
                        lostpwr = lostpwr + 1
                    End If
                End If
                lostqty = Qty - lostpwr
                If SfNr = -2 Then
                    game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map, lostpwr, 0, 0)
                Else
                    game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map, 0, game.Data.SFObj(SfNr).Type, lostpwr)
                End If
                game.EditObj.TransferLostQty = lostpwr
                If SfNr = -2 Then
                    game.EditObj.TransferLostType = -2
                Else
                    game.EditObj.TransferLostType = game.Data.SFObj(SfNr).Type
                End If
            Else
                lostpwr = 0
                lostqty = Qty
            End If
        ElseIf SfNr > -1 And a > 0 And theater = 1 And OwnPower = True Then
            lostpwr = Int(Qty * (a / 100))
            If Qty * (a / 100) Mod 1 > 0 Then
                If Rnd() < a / 100 Then
                    lostpwr = lostpwr + 1
                End If
            End If
            lostqty = Qty - lostpwr
            game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map, 0, game.Data.SFObj(SfNr).Type, lostpwr)
            game.EditObj.TransferLostQty = lostpwr
            game.EditObj.TransferLostType = game.Data.SFObj(SfNr).Type
        Else
            lostpwr = 0
            lostqty = Qty
        End If
        If SfNr = -2 Then
            ' For supply, the capacity used is the path cost times the quantity, scaled by
            ' RuleVar(33). For example, a path cost of 4, 500 supply and a factor of 0.01 give 20.
            cp = Int(cp * Qty * game.Data.RuleVar(33))
            supplytransfer = cp
        Else
            sfref = game.Data.SFObj(SfNr).People
            txp = game.Data.SFObj(SfNr).Xp
            If IsDisbandTransfer = True Then
                ' For a disband transfer, experience is scaled by the rule factor before it is
                ' passed to the target.
                txp = txp * game.Data.RuleVar(926)
            End If
            exp_redux = game.Data.SFObj(SfNr).Rdn
            sp = game.Data.SFObj(SfNr).Mor
            ' The source keeps EP in proportion to what stays behind. For example, EP 90 with 3 of
            ' 9 moving gives apused 30, and the source keeps 60.
            apused = Int(game.Data.SFObj(SfNr).EP * (Qty / game.Data.SFObj(SfNr).Qty))
            game.Data.SFObj(SfNr).EP = game.Data.SFObj(SfNr).EP - apused
            cost = game.Data.SFObj(SfNr).Ap
            mt = game.Data.SFObj(SfNr).OffMod
            def_mod = game.Data.SFObj(SfNr).DefMod
            eq = game.Data.SFObj(SfNr).MoveType
            ' Within the same hex, entrenchment and AP carry over unchanged. Across hexes, the
            ' target hex's minimum entrenchment for the unit group is used instead.
            If game.Data.UnitObj(unr).X = game.Data.UnitObj(unrT).X And game.Data.UnitObj(unr).Y = game.Data.UnitObj(unrT).Y Then
                readi = game.Data.SFObj(SfNr).CurrentEntrench
            Else
                readi = game.HandyFunctionsObj.GetMinimumEntrench(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map, game.Data.SFTypeObj(game.Data.SFObj(SfNr).Type).UnitGroup)
                ' The moved troops arrive with their Ap minus the path cost, never below 0.
                ' Carried troops arrive with no AP and pass no EP along.
                If OwnPower = True Then
                    cost = cost - cp
                    If cost < 0 Then
                        cost = 0
                    End If
                Else
                    apused = 0
                    cost = 0
                End If
            End If
            ftheater = game.Data.SFTypeObj(category).Theater
            ' From here on, cp is the capacity the move consumes: path cost × quantity × type
            ' weight. The HQ capacity charge, the transporter losses and the slot cost all use
            ' this value.
            cp = Int(cp * Qty * game.Data.SFTypeObj(category).Weight)
            qui = game.Data.UnitObj(unr).SupplyConsume

            ' A naval type carried by sea to a non-sea hex is charged no capacity.
            If theater = 1 And game.Data.SFTypeObj(game.Data.SFObj(SfNr).Type).Theater = 1 Then
                If game.Data.LandscapeTypeObj(game.Data.MapObj(game.Data.UnitObj(unrT).Map).HexObj(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y).LandscapeType).IsSea = False Then
                    cp = 0
                End If
            End If
            supplytransfer = cp


        End If

        If SfNr = -2 Then
            game.Data.UnitObj(unrT).Supply = game.Data.UnitObj(unrT).Supply + lostqty
            game.Data.UnitObj(unr).Supply = game.Data.UnitObj(unr).Supply - Qty
        Else
            ' The supply that leaves is the moving troops' share of the source's total
            ' supply-carry capacity. That total is counted before RemoveTroops, so it includes the
            ' movers. For example, supply 200, total carry 400 and movers carrying 100 give 50.
            ' The result is capped at the movers' own carry, and it stays 0 when no subformation
            ' can carry supply.
            For j = 0 To game.Data.UnitObj(unr).SFCount
                k = game.Data.UnitObj(unr).SFList(j)
                supplyslots = supplyslots + Int(game.Data.SFTypeObj(game.Data.SFObj(k).Type).SupplyCarry * game.Data.SFObj(k).Qty)
            Next j
            supplycost = game.Data.SFTypeObj(category).SupplyCarry * Qty
            If supplyslots > 0 Then
                give = Int(game.Data.UnitObj(unr).Supply * (supplycost / supplyslots))
            End If
            If give > supplycost Then
                give = supplycost
            End If
            game.HandyFunctionsObj.RemoveTroops(unr, category, sfref, Qty, eq)
            game.Data.UnitObj(unr).Supply = game.Data.UnitObj(unr).Supply - give
            ' Lost troops never arrive. When every unit is intercepted, the target gains nothing,
            ' but the removal and history entries still happen.
            If lostqty > 0 Then
                can_transfer_ignore_cp = False
                ' Transfers within one HQ chain skip the staff penalty. However, staff types
                ' moving into an HQ and HQ-to-HQ transfers always take the penalty path. The two
                ' paths differ in which rule factor, RuleVar(49) or RuleVar(50), scales land
                ' experience reduction.
                If game.Data.UnitObj(unrT).HQ = game.Data.UnitObj(unr).HQ Or game.Data.UnitObj(unr).HQ = unrT Or game.Data.UnitObj(unrT).HQ = unr Then
                    can_transfer_ignore_cp = True
                End If
                If game.Data.SFTypeObj(category).StaffPts > 0 And game.Data.UnitObj(unrT).IsHQ = True Then
                    can_transfer_ignore_cp = False
                End If
                If game.Data.UnitObj(unr).IsHQ = True And game.Data.UnitObj(unrT).IsHQ = True Then
                    can_transfer_ignore_cp = False
                End If
                If can_transfer_ignore_cp = True Then
                    If ftheater = 0 Then
                        exp_redux = exp_redux * game.Data.RuleVar(49)
                    End If
                    game.HandyFunctionsObj.WinterStockTransfer(unr, unrT, category, lostqty)
                    game.HandyFunctionsObj.AddTroops3(unrT, category, sfref, lostqty, txp, exp_redux, cost, sp, qui, readi, mt, def_mod, eq, apused, 100)
                Else
                    If ftheater = 0 Then
                        exp_redux = exp_redux * game.Data.RuleVar(50)
                    End If

                    ' The HQ judged is the target's own HQ, or the target itself when it is an HQ.
                    ' The readiness penalty applies only on human turns.
                    hqx = game.Data.UnitObj(unrT).HQ
                    If game.Data.UnitObj(unrT).IsHQ = True Then hqx = unrT
                    If hqx > -1 Then hqq = game.HandyFunctionsObj.GetStaffPercent(hqx, False, 0, 0)
                    If hqx > -1 And game.Data.RegimeObj(game.Data.Turn).AI = False Then
                        Dim effect_readiness As Single = 0
                        If game.Data.SFTypeObj(category).StaffPts > 0 And game.Data.UnitObj(unrT).IsHQ = True Then
                            ' hqcheck4 is the HQ's staff percentage after the new staff points are
                            ' added. At or below 100 the full RuleVar(36) applies. If the HQ was
                            ' already at 100 or more, nothing applies. Otherwise only the share
                            ' under 100 counts: hqq 80 and hqcheck4 120 give RuleVar(36) × (1 −
                            ' 20/40).
                            Dim hqcheck4 As Integer = game.HandyFunctionsObj.GetStaffPercent(hqx, False, game.Data.SFTypeObj(category).StaffPts * lostqty, 0)
                            If hqcheck4 <= 100 Then
                                effect_readiness = game.Data.RuleVar(36)
                            Else
                                If hqq > 99 Then
                                    effect_readiness = 0
                                Else
                                    hqq2 = hqcheck4 - hqq
                                    hqq3 = hqcheck4 - 100
                                    effect_readiness = game.Data.RuleVar(36) * (1 - (hqq3 / hqq2))
                                End If
                            End If
                            staffloss = txp
                            ' Experience is cut by the effect factor and rounded up, then dropped
                            ' by one with a chance equal to one minus the fraction. The expected
                            ' value stays txp × (1 − effect). For example, 50 with effect 0.25
                            ' gives 37.5, which becomes 38, or 37 half the time.
                            txp = Math.Ceiling(txp * (1 - effect_readiness))
                            stafflossfrac = (staffloss * (1 - effect_readiness)) Mod 1
                            If stafflossfrac > 0 Then
                                If DrawMod.RandyNumber.Next(0, 100) / 100 > stafflossfrac Then
                                    txp = txp - 1
                                End If
                                If txp < 0 Then txp = 0
                            End If
                        ElseIf game.Data.SFTypeObj(category).StaffPts < 1 Then
                            ' For non-staff troops, only land power points count toward the HQ's
                            ' need, and any part above hqqneed is ignored. For example, need 100,
                            ' existing 80 and 30 added give hqq3 = 30 − 10 = 20, so the effect is
                            ' 0.2 × RuleVar(36), capped at RuleVar(36).
                            hqqneed = game.HandyFunctionsObj.GetStaffPoints(hqx)
                            hqqexist = game.HandyFunctionsObj.GetGroupPowerPoints(hqx)
                            If game.Data.SFTypeObj(category).Theater = 0 Then
                                hqqexist2 = hqqexist + game.Data.SFTypeObj(category).PowerPts * lostqty
                            Else
                                hqqexist2 = hqqexist
                            End If
                            hqq3 = hqqexist2 - hqqexist
                            If hqqexist2 > hqqneed Then
                                hqq3 = hqq3 - (hqqexist2 - hqqneed)
                            End If
                            If hqq3 > 0 And hqqneed > 0 Then
                                effect_readiness = (hqq3 / hqqneed) * game.Data.RuleVar(36)
                                If game.Data.RuleVar(36) < effect_readiness Then effect_readiness = game.Data.RuleVar(36)
                            Else
                                effect_readiness = 0
                            End If
                            ' Here the penalty falls on every staff subformation already in the
                            ' HQ, using the same probabilistic rounding, instead of on the
                            ' arriving troops.
                            For k = 0 To game.Data.UnitObj(hqx).SFCount
                                q = game.Data.UnitObj(hqx).SFList(k)
                                If game.Data.SFTypeObj(game.Data.SFObj(q).Type).StaffPts > 0 Then
                                    staffloss = game.Data.SFObj(q).Xp
                                    staffloss2 = staffloss
                                    staffloss = Math.Ceiling(staffloss * (1 - effect_readiness))
                                    stafflossfrac = (staffloss2 * (1 - effect_readiness)) Mod 1
                                    If stafflossfrac > 0 Then
                                        If DrawMod.RandyNumber.Next(0, 100) / 100 > stafflossfrac Then
                                            staffloss = staffloss - 1
                                        End If
                                    End If
                                    If staffloss < 0 Then staffloss = 0
                                    game.Data.SFObj(q).Xp = staffloss
                                End If
                            Next k
                        End If
                    End If
                    game.HandyFunctionsObj.WinterStockTransfer(unr, unrT, category, lostqty)
                    game.HandyFunctionsObj.AddTroops3(unrT, category, sfref, lostqty, txp, exp_redux, cost, sp, qui, readi, mt, def_mod, eq, apused, 100)
                End If
                ' Clearing LastAP and the free combat hex forces both units' stored move and
                ' combat state to be recomputed after the change in composition.
                game.Data.UnitObj(unr).LastAP = -1
                game.Data.UnitObj(unrT).LastAP = -1
                game.Data.UnitObj(unrT).FreeCombatX = -1
                game.Data.UnitObj(unrT).FreeCombatY = -1
                ' The target receives the supply only in proportion to what arrived. For example,
                ' give 50 with 4 of 7 arriving passes about 28.6. The rest was already taken from
                ' the source and is lost.
                game.Data.UnitObj(unrT).Supply = game.Data.UnitObj(unrT).Supply + give * (lostqty / Qty)
            End If
            If AddtoHistory = True Then
                game.Data.StepNr += 1
                game.EditObj.HisDefBattleReport = Nothing
                Dim txt As String
                ' Under fog of war, the log shows only "Transfer", so the type and destination
                ' stay hidden. Both hexes are logged under the source's regime.
                If game.Data.FOWOn = True Then
                    txt = "Transfer"
                Else
                    txt = "Transferred " & Str(Qty) & "x " & game.Data.SFTypeObj(category).Name & " to " & game.Data.UnitObj(unrT).Name & "."
                End If
                game.HandyFunctionsObj.HistoryAddHex(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unr).Regime, 2, 0, unr, Nothing, -1, txt, -1, -1, False, "", "", -1)
                game.HandyFunctionsObj.HistoryAddHex(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map, game.Data.UnitObj(unr).Regime, 2, 0, unrT, Nothing, -1, txt, -1, -1, False, "", "", -1)
            End If
        End If

        ' Transporters are put at risk only for carried moves, and the capacity at risk is cp
        ' scaled by the interdiction percentage.
        If OwnPower = False Then
            If a > 0 And cp > 0 Then
                game.EditObj.TransferLostTransports = game.HandyFunctionsObj.DoDestroyTransporters(unr, theater, cp * (a / 100), game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y, game.Data.UnitObj(unrT).Map)
            End If
        End If
        ' The paying HQ loses capacity equal to cp in the theater used. For supply, this is the
        ' rule-scaled figure, not the per-type weight.
        If staffid > -1 And OwnPower = False Then
            If theater = 0 Then
                game.Data.UnitObj(staffid).LandCap = game.Data.UnitObj(staffid).LandCap - cp
            ElseIf theater = 1 Then
                game.Data.UnitObj(staffid).NavyCap = game.Data.UnitObj(staffid).NavyCap - cp
            ElseIf theater = 2 Then
                game.Data.UnitObj(staffid).AirCap = game.Data.UnitObj(staffid).AirCap - cp
            End If
        End If
        ' Fuel and slot costs are charged only on human turns. Both read the path cost left in
        ' TempValue by the last prediction, so no other prediction may run before this point.
        x = game.Data.UnitObj(unrT).Map
        If game.Data.RegimeObj(game.Data.Turn).AI = False Then
            If OwnPower = True Then
                If game.Data.RuleVar(886) = 0 Then
                    If game.Data.SFTypeObj(category).FuelForMove > 0 And game.Data.SFTypeObj(category).FuelRegimeVar > -1 Then
                        If game.Data.RuleVar(435) > 0 Then
                            ' Fuel per unit is FuelForMove × path cost / 10, but never less than
                            ' FuelForMove once the path cost is above 0. For example, FuelForMove
                            ' 5 and path cost 4 give 2, which is raised to 5, so 15 for 3 units.
                            ' With RuleVar(435) set, fuel comes from the source unit's own store,
                            ' which is floored at 0.
                            h = game.Data.SFTypeObj(category).FuelForMove * game.EditObj.TempValue(x).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y) / 10
                            If game.Data.SFTypeObj(category).FuelForMove > h And game.EditObj.TempValue(x).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y) > 0 Then
                                h = game.Data.SFTypeObj(category).FuelForMove
                            End If
                            h = h * Qty
                            game.Data.UnitObj(unr).Fuel = game.Data.UnitObj(unr).Fuel - h
                            If game.Data.UnitObj(unr).Fuel < 0 Then game.Data.UnitObj(unr).Fuel = 0
                            game.Data.UnitObj(unr).FuelUsedMove = game.Data.UnitObj(unr).FuelUsedMove + h
                        Else
                            ' Otherwise fuel comes from the regime slot, located at the paying HQ
                            ' or at the source when RuleVar(949) is set. If the slot cannot cover
                            ' the cost, it is emptied, and only that amount is recorded as used.
                            qty1 = game.Data.SFTypeObj(category).FuelRegimeVar
                            If game.Data.RuleVar(949) > 0 Then
                                qty1 = game.HandyFunctionsObj.GetFuelSlot949(qty1, game.Data.UnitObj(fuelunr).RealX(game), game.Data.UnitObj(fuelunr).RealY(game))
                            End If

                            h = game.Data.SFTypeObj(category).FuelForMove * (game.EditObj.TempValue(x).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y) / 10)
                            If game.Data.SFTypeObj(category).FuelForMove > h And game.EditObj.TempValue(x).Value(game.Data.UnitObj(unrT).X, game.Data.UnitObj(unrT).Y) > 0 Then
                                h = game.Data.SFTypeObj(category).FuelForMove
                            End If
                            h = h * Qty
                            If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(qty1) >= h Then
                                game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(qty1) = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(qty1) - h
                                game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).TempRegimeSlotPredict(qty1) = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).TempRegimeSlotPredict(qty1) - h
                                game.Data.UnitObj(unr).FuelUsedMove = game.Data.UnitObj(unr).FuelUsedMove + h
                            Else
                                h = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(qty1)
                                game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(qty1) = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).RegimeSlot(qty1) - h
                                game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).TempRegimeSlotPredict(qty1) = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).TempRegimeSlotPredict(qty1) - h
                                game.Data.UnitObj(unr).FuelUsedMove = game.Data.UnitObj(unr).FuelUsedMove + h
                            End If
                        End If
                    End If
                End If
            Else
                ' Carried moves charge the current turn's regime the RuleVar(851) slot at the
                ' theater's rate. For example, cp 2600 rounds to 3, and at a rate of 0.5 gives
                ' 1.5, which becomes 1. Any charge is at least 1.
                If game.Data.RuleVar(852) > 0 And theater = 0 And cp > 0 Then
                    slots = Math.Max(1, Int(CInt(cp / 1000) * game.Data.RuleVar(852)))
                    qty1 = game.Data.RuleVar(851)
                    If game.Data.RuleVar(949) > 0 Then
                        qty1 = game.HandyFunctionsObj.GetFuelSlot949(qty1, game.Data.UnitObj(fuelunr).RealX(game), game.Data.UnitObj(fuelunr).RealY(game))
                    End If
                    game.Data.RegimeObj(game.Data.Turn).RegimeSlot(qty1) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(qty1) - slots
                End If
                If game.Data.RuleVar(854) > 0 And theater = 1 And cp > 0 Then
                    slots = Math.Max(1, Int(CInt(cp / 1000) * game.Data.RuleVar(854)))
                    qty1 = game.Data.RuleVar(851)
                    If game.Data.RuleVar(949) > 0 Then
                        qty1 = game.HandyFunctionsObj.GetFuelSlot949(qty1, game.Data.UnitObj(fuelunr).RealX(game), game.Data.UnitObj(fuelunr).RealY(game))
                    End If
                    game.Data.RegimeObj(game.Data.Turn).RegimeSlot(qty1) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(qty1) - slots
                End If
                If game.Data.RuleVar(856) > 0 And theater = 2 And cp > 0 Then
                    slots = Math.Max(1, Int(CInt(cp / 1000) * game.Data.RuleVar(856)))
                    qty1 = game.Data.RuleVar(851)
                    If game.Data.RuleVar(949) > 0 Then
                        qty1 = game.HandyFunctionsObj.GetFuelSlot949(qty1, game.Data.UnitObj(fuelunr).RealX(game), game.Data.UnitObj(fuelunr).RealY(game))
                    End If
                    game.Data.RegimeObj(game.Data.Turn).RegimeSlot(qty1) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(qty1) - slots
                End If
            End If
        End If

        ' The target's readiness is re-applied against the cap after it has gained troops or had
        ' its experience reduced.
        game.ProcessingObj.MaxReadinessRule(unrT)

        ' Capacity is summed from what remains in the source: Cap for land and naval types by
        ' theater, and RailCap from every subformation for air. The source's capacity is only ever
        ' lowered to these sums, never raised.
        For j = 0 To game.Data.UnitObj(unr).SFCount
            k = game.Data.UnitObj(unr).SFList(j)
            [type] = game.Data.SFObj(k).Type
            qty1 = game.Data.SFObj(k).Qty
            capuseslot = game.Data.SFTypeObj([type]).Theater
            If capuseslot = 0 Then
                capuseid = capuseid + (game.Data.SFTypeObj([type]).Cap * qty1)
            End If
            If capuseslot = 1 Then
                navycapuseid = navycapuseid + (game.Data.SFTypeObj([type]).Cap * qty1)
            End If
            aircapuseid = aircapuseid + (game.Data.SFTypeObj([type]).RailCap * qty1)
        Next j

        If game.Data.UnitObj(unr).LandCap > capuseid Then
            game.Data.UnitObj(unr).LandCap = capuseid
        End If
        If game.Data.UnitObj(unr).AirCap > aircapuseid Then
            game.Data.UnitObj(unr).AirCap = aircapuseid
        End If
        If game.Data.UnitObj(unr).NavyCap > navycapuseid Then
            game.Data.UnitObj(unr).NavyCap = navycapuseid
        End If

        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(-1, -1, 0, game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y, game.Data.UnitObj(unr).Map, game.Data.UnitObj(unr).Regime, unr, False, False, True, 0)

        ' RuleVar(843) names an event to run after every transfer. A value of 0 or below disables
        ' it.
        If game.Data.RuleVar(843) > 0 Then
            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.RuleVar(843), 0, 0, 0, 0, 0, 0, 0, 0, False)
        End If

        ' The production forecast is refreshed because supply and troop positions have changed.
        LocationProductionPrognosis()
        OrderResult.OK = True
        Return OrderResult
    End Function


End Class
