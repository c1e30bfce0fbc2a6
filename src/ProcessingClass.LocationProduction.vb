' Runs each turn's location production for the regime whose turn it is, and computes a forecast of
' that production without changing the real game state. LocationProduction works in three passes
' over a SimpleList of qualifying locations. The first builds and sorts the list. The second marks
' each entry as cut off (Data1), stores the move-prediction value from its HQ (Data2) and stores a
' disruption percent (Data3). The third turns each production slot into supply, research points,
' regime slot amounts or new subformations, then updates the slot's carried-over production
' points. LocationProductionPrognosis repeats the selection and multiplier arithmetic with no
' distance or disruption penalties, and restores the regime slots it spends while forecasting.
' GoToMarchMode switches a unit to move mode 1.
Option Strict Off
Option Explicit On

Partial Public Class ProcessingClass
    Inherits Object

    ''' <summary>
    ''' Must run on the regime whose turn it is, because ownership checks, regime slots, research
    ''' points and subformation morale all read game.Data.Turn. Regime slots are spent as each item
    ''' is produced, so locations earlier in the sorted list get first claim on them.
    ''' </summary>
    Public Sub LocationProduction()

        Dim u As Integer
        Dim i As Integer, j As Integer, l As Integer, k As Integer
        Dim b As Integer, c As Integer, d As Integer, ps As Integer, pc As Integer, ct As Integer

        Dim f As Integer, g As Integer, h As Integer, e As Integer, m As Integer, n As Integer, a As Integer, o As Integer
        Dim p As Integer = Nothing
        Dim bo As Integer, bf As Integer, cj As Integer
        Dim bz As CoordList
        Dim yes As Boolean
        Dim lostProd As Integer, staffPts As Integer, xp As Integer, sfNr As Integer, targetUnit As Integer

        Dim totalProduction As Integer, singlesfproduction As Integer, actualProduction As Integer = Nothing
        Dim SFTick As Integer = Nothing
        Dim actuator As Integer
        Dim variability As Single, staffRatio As Single, fraction As Single

        Dim st As New SimpleList

        ' n and u are only passed to MakeMovePrediction2. They are read again in the second pass
        ' because u can be set to 0 there for human regimes when RuleVar(312) is 1.
        n = CInt(game.Data.RuleVar(99))
        u = CInt(game.Data.RuleVar(3))

        st = New SimpleList

        ' A LocCounter of -1 means there are no locations, so there is nothing to produce and no
        ' event to fire.
        If (game.Data.LocCounter = -1) Then Return

        For i = 0 To game.Data.LocCounter
            ' p is the owner of the location's hex, not the location's HQ owner. Only hexes owned
            ' by game.Data.Turn are selected, so p also serves later as the regime whose SProd
            ' statistics are updated.
            p = game.Data.MapObj(game.Data.LocObj(i).Map).HexObj(game.Data.LocObj(i).X, game.Data.LocObj(i).Y).Regime
            o = game.Data.LocObj(i).Type
            'locations of the regime on turn that have an HQ (or play without supply), plus its NoHQ locations
            If p = game.Data.Turn And (game.Data.LocObj(i).HQ > -1 Or game.Data.RuleVar(332) = 1) Then
                ' Both branches add the same entry. The second one catches NoHQ location types
                ' that have no HQ assigned. When RuleVar(332) is 1, every location on an owned hex
                ' qualifies through the first branch.
                st.Add(i, game.Data.LocTypeObj(o).ZOrder, 0, 0, 0, 0, 0, True, False)
            ElseIf p = game.Data.Turn And (game.Data.LocTypeObj(game.Data.LocObj(i).Type).NoHQ Or game.Data.RuleVar(332) = 1) Then
                st.Add(i, game.Data.LocTypeObj(o).ZOrder, 0, 0, 0, 0, 0, True, False)
            End If
        Next i

        ' None of the turn regime's locations qualified, so the later passes and the closing event
        ' are skipped.
        If (st.Counter = -1) Then Return

        ' The sort fixes the processing order for both later passes, which matters because regime
        ' slot availability is checked against values that earlier items have already spent.
        st.Sort()

        For i = 0 To st.Counter
            g = st.Id(i)
            bo = game.Data.LocObj(g).X
            bf = game.Data.LocObj(g).Y
            cj = game.Data.LocObj(g).Map
            c = game.Data.LocObj(g).HQ

            ' Every listed hex is owned by game.Data.Turn, so after this pass p equals the turn
            ' regime. The third pass relies on that value and never reassigns it.
            p = game.Data.MapObj(game.Data.LocObj(g).Map).HexObj(game.Data.LocObj(g).X, game.Data.LocObj(g).Y).Regime

            ' Only locations with an HQ and a type that needs one are measured. An HQ whose X is
            ' -1 is off the map, so the location is cut off and gets no move prediction.
            If c > -1 And Not game.Data.LocTypeObj(game.Data.LocObj(g).Type).NoHQ Then
                'If the HQ is not on the map, the location is cut off (Data1)

                If game.Data.UnitObj(c).X = -1 Then
                    st.Data1(i) = 1
                Else
                    n = CInt(game.Data.RuleVar(99))
                    u = CInt(game.Data.RuleVar(3))
                    If Not game.Data.RegimeObj(game.Data.Turn).AI And game.Data.RuleVar(312) = 1 Then u = 0

                    ' The prediction starts from the HQ's hex. Its results are read from
                    ' game.EditObj.TempValue straight afterwards, so this call must come before
                    ' the lookup below.
                    bz = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, n, 99, u, game.Data.UnitObj(c).X, game.Data.UnitObj(c).Y, game.Data.UnitObj(c).Map, True, True, False, True,
                                               False, False, False, False, False, False, False, 0, False, False, False, False,
                                               -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)

                    ' A value of 9999 or more at the location's hex counts as unreachable from the
                    ' HQ. The value is stored in Data2 for the distance tiers in the third pass,
                    ' and GetAntiSupply along the HQ-to-location route gives the Data3 percent.
                    If game.EditObj.TempValue(cj).Value(bo, bf) < 9999 Then
                        st.Data2(i) = game.EditObj.TempValue(cj).Value(bo, bf)
                        'Set Data3 (cutoff percent) for disruption
                        j = game.HandyFunctionsObj.GetAntiSupply(game.Data.UnitObj(c).X, game.Data.UnitObj(c).Y, game.Data.UnitObj(c).Map, bo, bf, cj)
                        st.Data3(i) = j
                    Else
                        ' An unreachable location is cut off and gets Data2 = 9999, which exceeds
                        ' every distance threshold.
                        st.Data1(i) = 1
                        st.Data2(i) = 9999
                    End If

                End If
            ElseIf game.Data.LocTypeObj(game.Data.LocObj(g).Type).NoHQ Then
                ' NoHQ types never suffer distance penalties or disruption, because both values
                ' stay at 0.
                st.Data2(i) = 0
                st.Data3(i) = 0
            Else
                ' With RuleVar(332) at 1, a location without an HQ keeps its flags clear and
                ' produces at full rate.
                If game.Data.RuleVar(332) = 1 Then GoTo NextI
                st.Data1(i) = 1
            End If

NextI:
        Next i

        'now produce FOR real
        For i = 0 To st.Counter

            g = st.Id(i)
            bo = game.Data.LocObj(g).X
            bf = game.Data.LocObj(g).Y
            cj = game.Data.LocObj(g).Map
            c = game.Data.LocObj(g).HQ

            ' This runs again for each location. It gives the same result every time because it
            ' depends only on the turn regime and a rule value.
            If Not game.Data.RegimeObj(game.Data.Turn).AI And game.Data.RuleVar(312) = 1 Then u = 0

            o = game.Data.LocObj(g).Type
            'redefine bz if supply is used and the location type has an HQ
            If game.Data.RuleVar(332) = 0 And Not game.Data.LocTypeObj(o).NoHQ Then
                bz = game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, n, 99, u, game.Data.UnitObj(c).X, game.Data.UnitObj(c).Y, game.Data.UnitObj(c).Map, True, True, False, True,
                                           False, False, False, False, False, False, False, 0, False, False, False, False,
                                           -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
            End If

            ' Each location has four production slots. Production(j) holds an item type index, and
            ' -1 means the slot is empty.
            For j = 0 To 3
                k = game.Data.LocObj(g).Production(j)
                If k > -1 Then
                    If game.Data.LocObj(g).Name = "Sydney" Then d = d
                    ' The first flag of GetEstimatedProduction is True only when the location is
                    ' within the RuleVar(51) distance. f is the amount actually produced. ct,
                    ' computed with the last flag set, is the amount used for the regime slot cost
                    ' check and for restoring production points when production is blocked.
                    If st.Data2(i) > game.Data.RuleVar(51) Then
                        f = CInt(Int(game.HandyFunctionsObj.GetEstimatedProduction(j, g, False, False, False)))

                        ct = CInt(Int(game.HandyFunctionsObj.GetEstimatedProduction(j, g, False, False, True)))
                    Else
                        f = CInt(Int(game.HandyFunctionsObj.GetEstimatedProduction(j, g, True, False, False)))
                        ct = CInt(Int(game.HandyFunctionsObj.GetEstimatedProduction(j, g, True, False, True)))
                    End If
                    ' yes marks the item as blocked, either because CanProduceItem refuses it or
                    ' because regime slots run short. It only changes how the production point
                    ' remainder is recalculated at the end.
                    yes = False

                    If k > -1 Then

                        'hQ must have can designed production units flag or not be able to produce
                        With game.HandyFunctionsObj.CanProduceItem(g, game.Data.Turn, k, -1, False, True)
                            If .result = False Then
                                f = 0
                                yes = True
                            End If
                        End With
                    End If
                    ' variability records the distance tier and is passed to AddTroops3 as a
                    ' percent for subformations delivered to the HQ.
                    variability = 1
                    'reduce supply and replacements by cutoffs
                    If game.Data.RuleVar(332) = 0 Then
                        ' Distance tiers are checked from farthest to nearest and cut the amount
                        ' to 25%, 50% or 75%. CInt rounds halves to even. For example, if f is 5
                        ' and Data2 lies between the RuleVar(52) and RuleVar(53) thresholds, f
                        ' becomes CInt(2.5) = 2.
                        If st.Data2(i) > game.Data.RuleVar(53) Then
                            f = CInt(f * 0.25)
                            variability = 0.25
                        ElseIf st.Data2(i) > game.Data.RuleVar(52) Then
                            f = CInt(f * 0.5)
                            variability = 0.5
                        ElseIf st.Data2(i) > game.Data.RuleVar(51) Then
                            f = CInt(f * 0.75)
                            variability = 0.75
                        End If
                    End If
                    ' A cut-off location produces nothing. Everything below then skips delivery,
                    ' because pc stays at 0.
                    If (st.Data1(i) = 1) Then f = 0

                    'adjust for MULTIPLIER
                    pc = f 'assign to variable to get multiplier
                    If (pc > 0) Then
                        pc *= game.Data.ItemTypeObj(k).Multiplier
                    End If
                    lostProd = 0 'remember lost production (for restoration)

                    ' The regime slot shortage check uses ct and not pc. It only sets yes and
                    ' leaves pc unchanged.
                    For d = 0 To 4

                        If game.Data.ItemTypeObj(k).RegimeSlotsCost(d) > -1 Then
                            If game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.ItemTypeObj(k).RegimeSlotsCost(d)) < ct * game.Data.ItemTypeObj(k).RegimeSlotsCostQty(d) Then
                                yes = True
                            End If
                        End If

                    Next d
                    'random disruption
                    If st.Data3(i) > 0 And pc <> 0 Then
                        If game.Data.ItemTypeObj(k).IsSFType > -1 Then
                            If game.Data.SFTypeObj(game.Data.ItemTypeObj(k).IsSFType).Theater <> 1 Then
                                'if unit being created is NOT a ship unit (theater 1)
                                m = pc
                                ' Int truncates toward zero, so pc = 10 with Data3 = 25 gives
                                ' Int(7.5) = 7 and a loss of 3, and pc = 1 with Data3 = 30 gives 0
                                ' and a loss of 1.
                                pc = CInt(Int(pc * (1 - st.Data3(i) / 100)))
                                ' When truncation leaves the amount unchanged, a random roll
                                ' against the same percent can still remove one point.
                                If m = pc Then
                                    If Rnd() < st.Data3(i) / 100 Then
                                        pc = pc - 1
                                        lostProd = 1
                                    End If
                                End If
                                ' Any loss is added to the regime's SASProdLost for this item and
                                ' reported to SetAntiSupplyKills along the HQ-to-location route.
                                ' Supply losses use the supply argument, and subformation losses
                                ' use the type and count arguments.
                                If m > pc Then
                                    lostProd = m - pc
                                    game.Data.RegimeObj(game.Data.Turn).SASProdLost(k) += m - pc
                                    If game.Data.ItemTypeObj(k).IsSupply Then game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(c).X, game.Data.UnitObj(c).Y, game.Data.UnitObj(c).Map, bo, bf, cj, m - pc, 0, 0)
                                    If game.Data.ItemTypeObj(k).IsSFType > -1 Then game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(c).X, game.Data.UnitObj(c).Y, game.Data.UnitObj(c).Map, bo, bf, cj, 0, game.Data.ItemTypeObj(k).IsSFType, m - pc)
                                    m = m
                                End If
                            End If
                        ElseIf game.Data.ItemTypeObj(k).IsSupply Then
                            m = pc
                            pc = CInt(Int(pc * (1 - st.Data3(i) / 100)))
                            If m = pc Then
                                If Rnd() < st.Data3(i) / 100 Then
                                    pc = pc - 1
                                    lostProd = 1
                                End If
                            End If
                            If m > pc Then
                                lostProd = m - pc
                                game.Data.RegimeObj(game.Data.Turn).SASProdLost(k) += m - pc
                                If game.Data.ItemTypeObj(k).IsSupply Then game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(c).X, game.Data.UnitObj(c).Y, game.Data.UnitObj(c).Map, bo, bf, cj, m - pc, 0, 0)
                                If game.Data.ItemTypeObj(k).IsSFType > -1 Then game.HandyFunctionsObj.SetAntiSupplyKills(game.Data.UnitObj(c).X, game.Data.UnitObj(c).Y, game.Data.UnitObj(c).Map, bo, bf, cj, 0, game.Data.ItemTypeObj(k).IsSFType, m - pc)
                                m = m
                            End If
                        End If
                    End If

                    ' Only a positive amount is delivered. actuator makes sure SProd for this item
                    ' and round is increased at most once per slot, whichever branch delivers.
                    If (pc) > 0 Then
                        actuator = 0
                        ' ps is the experience given to new subformations. It is the item's XpMod
                        ' clamped to the range 0 to RuleVar(81).
                        ps = 0 + game.Data.ItemTypeObj(k).XpMod
                        If ps < 0 Then ps = 0
                        If ps > game.Data.RuleVar(81) Then ps = CInt(game.Data.RuleVar(81))

                        ' e is the people of new troops. It is the location's people by default,
                        ' PeopleMod replaces it when 0 or more, and PeopleMod -2 uses the regime's
                        ' people.
                        e = game.Data.LocObj(g).People
                        If game.Data.ItemTypeObj(k).PeopleMod > -1 Then
                            e = game.Data.ItemTypeObj(k).PeopleMod
                        End If
                        If game.Data.ItemTypeObj(k).PeopleMod = -2 Then
                            e = game.Data.RegimeObj(game.Data.Turn).People
                        End If
                        ' Morale is the location people's base morale toward the turn regime's
                        ' people group, plus any positive MorMod, capped at 100.
                        a = game.Data.PeopleObj(game.Data.LocObj(g).People).BaseMorale(game.Data.PeopleObj(game.Data.RegimeObj(game.Data.Turn).People).PeopleGroup)
                        If game.Data.ItemTypeObj(k).MorMod > 0 Then
                            a = a + game.Data.ItemTypeObj(k).MorMod
                            If a > 100 Then a = 100
                        End If
                        b = game.Data.ItemTypeObj(k).MoveTypeMod

                        If game.Data.ItemTypeObj(k).IsRegimeSlot > -1 Then
                            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.ItemTypeObj(k).IsRegimeSlot) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.ItemTypeObj(k).IsRegimeSlot) + pc
                            If actuator = 0 Then
                                game.Data.RegimeObj(p).SProd(k, game.Data.Round) = game.Data.RegimeObj(p).SProd(k, game.Data.Round) + pc
                                actuator = 1
                            End If
                        End If

                        ' Research points from NoHQ locations are added here. The HQ branch below
                        ' handles them only for locations that are not NoHQ, so they are never
                        ' counted twice.
                        If game.Data.LocTypeObj(o).NoHQ And game.Data.ItemTypeObj(k).IsResPt Then
                            game.Data.RegimeObj(game.Data.Turn).ResPts += pc
                            If actuator = 0 Then
                                game.Data.RegimeObj(p).SProd(k, game.Data.Round) = game.Data.RegimeObj(p).SProd(k, game.Data.Round) + pc
                                actuator = 1
                            End If
                        End If

                        ' Slot costs are charged on the delivered quantity pc, so one unit with a
                        ' cost quantity of 3 uses 3 of that slot.
                        For d = 0 To 4
                            If game.Data.ItemTypeObj(k).RegimeSlotsCost(d) > -1 Then
                                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.ItemTypeObj(k).RegimeSlotsCost(d)) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.ItemTypeObj(k).RegimeSlotsCost(d)) - pc * game.Data.ItemTypeObj(k).RegimeSlotsCostQty(d) 'decrease regime slots available
                            End If
                        Next d

                        If Not game.Data.LocTypeObj(o).NoHQ Then
                            If game.Data.ItemTypeObj(k).IsSupply Then
                                ' Supply goes straight to the location's HQ, raising both its
                                ' stock and its SupplyIn total.
                                game.Data.UnitObj(c).Supply = game.Data.UnitObj(c).Supply + pc
                                game.Data.UnitObj(c).SupplyIn = game.Data.UnitObj(c).SupplyIn + pc
                                If actuator = 0 Then
                                    game.Data.RegimeObj(p).SProd(k, game.Data.Round) = game.Data.RegimeObj(p).SProd(k, game.Data.Round) + pc
                                    actuator = 1
                                End If

                            ElseIf game.Data.ItemTypeObj(k).IsResPt Then
                                game.Data.RegimeObj(game.Data.Turn).ResPts += pc
                                If actuator = 0 Then
                                    game.Data.RegimeObj(p).SProd(k, game.Data.Round) = game.Data.RegimeObj(p).SProd(k, game.Data.Round) + pc
                                    actuator = 1
                                End If
                            ElseIf game.Data.ItemTypeObj(k).IsSFType > -1 Then
                                ' When RuleVar(332) is 0, new subformations go to the HQ, or for
                                ' theater 1 to a navy unit at the location. Otherwise, any
                                ' suitable unit at the location receives them.
                                If game.Data.RuleVar(332) = 0 Then
                                    totalProduction = game.HandyFunctionsObj.GetPowerPtsAbsolute(c, True, True)
                                    'when staff is short, reduce the experience of the staff units by the ratio below
                                    If game.Data.SFTypeObj(game.Data.ItemTypeObj(k).IsSFType).Theater = 0 Then
                                        SFTick = game.Data.ItemTypeObj(k).IsSFType
                                        If game.Data.SFTypeObj(SFTick).StaffPts < 1 And Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                            staffPts = game.HandyFunctionsObj.GetStaffPoints(c)
                                            l = game.HandyFunctionsObj.GetGroupPowerPoints(c)
                                            If game.Data.SFTypeObj(SFTick).Theater = 0 Then
                                                m = l + game.Data.SFTypeObj(SFTick).PowerPts * pc
                                            Else
                                                m = l
                                            End If
                                            ' h starts as the added power and is reduced by any
                                            ' excess over staffPts, which leaves staffPts - l when
                                            ' capacity is exceeded. For example, l = 80, staffPts
                                            ' = 100 and 30 added power gives m = 110 and h = 20,
                                            ' so staffRatio = 0.2 × RuleVar(36), capped at
                                            ' RuleVar(36).
                                            h = m - l
                                            If m > staffPts Then h -= m - staffPts
                                            If h > 0 And staffPts > 0 Then
                                                staffRatio = h / staffPts * game.Data.RuleVar(36)
                                                If game.Data.RuleVar(36) < staffRatio Then staffRatio = game.Data.RuleVar(36)
                                            Else
                                                staffRatio = 0
                                            End If

                                            For m = 0 To game.Data.UnitObj(c).SFCount
                                                sfNr = game.Data.UnitObj(c).SFList(m)
                                                If game.Data.SFTypeObj(game.Data.SFObj(sfNr).Type).StaffPts > 0 Then
                                                    xp = game.Data.SFObj(sfNr).Xp
                                                    singlesfproduction = xp
                                                    ' Experience is scaled and rounded up. The
                                                    ' fractional part then decides, at random, whether
                                                    ' to drop back one. For example, 47 at ratio 0.1
                                                    ' gives 42.3, which becomes 43, and then becomes 42
                                                    ' when the draw exceeds 0.3.
                                                    xp = CInt(Math.Ceiling(xp * (1 - staffRatio)))
                                                    fraction = singlesfproduction * (1 - staffRatio) Mod 1
                                                    If fraction > 0 Then
                                                        If DrawMod.RandyNumber.Next(0, 100) / 100 > fraction Then xp -= 1
                                                    End If
                                                    If xp < 0 Then xp = 0
                                                    game.Data.SFObj(sfNr).Xp = xp
                                                End If
                                            Next m
                                        End If
                                    End If

                                    ' Theater 1 types produced away from the HQ's hex need a navy
                                    ' unit at the location. If none is found, pc and f are zeroed,
                                    ' so nothing is delivered and the production points carry over
                                    ' through the accumulate branch below.
                                    If game.Data.SFTypeObj(game.Data.ItemTypeObj(k).IsSFType).Theater = 1 And Not (game.Data.LocObj(g).X = game.Data.UnitObj(c).X And game.Data.LocObj(g).Y = game.Data.UnitObj(c).Y) Then
                                        targetUnit = game.HandyFunctionsObj.GetNavyUnitForProduction(game.Data.LocObj(g).X, game.Data.LocObj(g).Y, game.Data.LocObj(g).Map, game.Data.ItemTypeObj(k).IsSFType, game.Data.LocObj(g).People, b)
                                        If targetUnit > -1 Then
                                            game.HandyFunctionsObj.AddTroops3(targetUnit, game.Data.ItemTypeObj(k).IsSFType, e, pc, ps, 100, 100, a, -1, 0, 0, 0, b, 0, 100)
                                            If game.Data.RegimeObj(game.Data.Turn).AI Then game.Data.UnitObj(targetUnit).Supply += game.Data.SFTypeObj(game.Data.ItemTypeObj(k).IsSFType).SupplyCarry * pc
                                            If actuator = 0 Then
                                                game.Data.RegimeObj(p).SProd(k, game.Data.Round) = game.Data.RegimeObj(p).SProd(k, game.Data.Round) + pc
                                                actuator = 1
                                            End If

                                        Else
                                            f = 0
                                            pc = 0
                                            If actuator = 0 Then
                                                game.Data.RegimeObj(p).SProd(k, game.Data.Round) = game.Data.RegimeObj(p).SProd(k, game.Data.Round) + pc
                                                actuator = 1
                                            End If

                                        End If

                                    Else
                                        ' AI regimes also get the supply the new troops can carry,
                                        ' added to the receiving unit. Theater 2 production sets
                                        ' the HQ's SOInterceptRdnStop to 100.
                                        If game.Data.RegimeObj(game.Data.Turn).AI Then game.Data.UnitObj(c).Supply += game.Data.SFTypeObj(game.Data.ItemTypeObj(k).IsSFType).SupplyCarry * pc
                                        If game.Data.SFTypeObj(game.Data.ItemTypeObj(k).IsSFType).Theater = 2 Then
                                            game.Data.UnitObj(c).SOInterceptRdnStop = 100
                                        End If
                                        ' The readiness argument follows the distance tier, so a
                                        ' 0.75 variability gives CInt(75) = 75.
                                        game.HandyFunctionsObj.AddTroops3(c, game.Data.ItemTypeObj(k).IsSFType, e, pc, ps, CInt(100 * variability), 0, a, -1, 0, 0, 0, b, 0, 100)

                                        If actuator = 0 Then
                                            game.Data.RegimeObj(p).SProd(k, game.Data.Round) = game.Data.RegimeObj(p).SProd(k, game.Data.Round) + pc
                                            actuator = 1
                                        End If

                                    End If
                                Else
                                    ' Without the supply rule, production goes to any unit at the
                                    ' location found by GetAnyUnitForProduction. When no unit is
                                    ' found, the amount is dropped in the same way as for the navy
                                    ' case.
                                    targetUnit = game.HandyFunctionsObj.GetAnyUnitForProduction(game.Data.LocObj(g).X, game.Data.LocObj(g).Y, game.Data.LocObj(g).Map, game.Data.ItemTypeObj(k).IsSFType, game.Data.LocObj(g).People, b)
                                    If (targetUnit > -1) Then
                                        game.HandyFunctionsObj.AddTroops3(targetUnit, game.Data.ItemTypeObj(k).IsSFType, e, pc, ps, 100, 0, a, -1, 0, 0, 0, b, 0, 100)
                                        If game.Data.RegimeObj(game.Data.Turn).AI Then game.Data.UnitObj(targetUnit).Supply += game.Data.SFTypeObj(game.Data.ItemTypeObj(k).IsSFType).SupplyCarry * pc

                                        If actuator = 0 Then
                                            game.Data.RegimeObj(p).SProd(k, game.Data.Round) = game.Data.RegimeObj(p).SProd(k, game.Data.Round) + pc
                                            actuator = 1
                                        End If

                                    Else
                                        f = 0
                                        pc = 0
                                        If actuator = 0 Then
                                            game.Data.RegimeObj(p).SProd(k, game.Data.Round) = game.Data.RegimeObj(p).SProd(k, game.Data.Round) + pc
                                            actuator = 1
                                        End If

                                    End If
                                End If
                            Else
                                ' Item types that are not supply, research or subformations are
                                ' only recorded in SProd.
                                If actuator = 0 Then
                                    game.Data.RegimeObj(p).SProd(k, game.Data.Round) = game.Data.RegimeObj(p).SProd(k, game.Data.Round) + pc
                                    actuator = 1
                                End If

                            End If
                        End If
                    End If
                    ' actualProduction keeps the amount really delivered, before the blocked case
                    ' below adds restored points to pc for the remainder arithmetic.
                    actualProduction = pc
                    'part 3: if there are no more regime slots, restore lost ones
                    If yes And ct > f Then
                        pc = pc + ct - f

                    End If
                    If Not yes Then
                        ' When production is zero or reduced by distance, unspent points
                        ' accumulate across turns. Otherwise the remainder is reset from the full
                        ' estimate. Both subtract produced plus lost units times ProdWeight.
                        If f = 0 Or st.Data2(i) > game.Data.RuleVar(51) Then

                            game.Data.LocObj(g).ProdPointRemainder(j) += game.HandyFunctionsObj.GetProdPtsForLoc(g, j, False) - (pc + lostProd) * game.Data.ItemTypeObj(k).ProdWeight
                        Else
                            game.Data.LocObj(g).ProdPointRemainder(j) = game.HandyFunctionsObj.GetProdPtsForLoc(g, j, True) - (pc + lostProd) * game.Data.ItemTypeObj(k).ProdWeight
                        End If
                    Else
                        ' Blocked items reset the remainder using the actually delivered amount.
                        ' For example, 50 points with 3 delivered, 1 lost and ProdWeight 10 leaves
                        ' 10. Negative results are clamped to 0 below.
                        game.Data.LocObj(g).ProdPointRemainder(j) = game.HandyFunctionsObj.GetProdPtsForLoc(g, j, True) - (actualProduction + lostProd) * game.Data.ItemTypeObj(k).ProdWeight
                    End If
                    If game.Data.LocObj(g).ProdPointRemainder(j) < 0 Then game.Data.LocObj(g).ProdPointRemainder(j) = 0

                End If
            Next j
        Next i
        ' A positive RuleVar(843) names an event that is checked once, after all locations have
        ' produced.
        If game.Data.RuleVar(843) > 0 Then game.EventRelatedObj.DoCheckSpecificEvent(CInt(game.Data.RuleVar(843)), 0, 0, 0, 0, 0, 0, 0, 0, False)

    End Sub


    'LocationProductionPrognosis is a variant of LocationProduction, designed
    'to give an estimate of predicted location production before location production is determined.
    Public Sub LocationProductionPrognosis()
        ' Fills TempProdPredict per location slot, TempPPIncrease per regime and the
        ' TempRegimeSlot arrays for the turn regime. Live regime slots are charged during the
        ' forecast and restored from a saved copy afterwards.
        Dim b As Integer, c As Integer
        Dim e As Integer, f As Integer, g As Integer, h As Integer, i As Integer, j As Integer, k As Integer, m As Integer, v As Integer, ct As Integer
        Dim yes As Boolean
        Dim dc As Integer, dd As Integer
        Dim de As Integer, df As Integer
        'variables for totalling regime slot changes
        Dim df1 As Integer()
        Dim df2 As Integer()

        Dim st As New SimpleList

        c = CInt(game.Data.RuleVar(0))
        b = CInt(game.Data.RuleVar(3))
        st = New SimpleList


        ' Research forecasts are cleared for every regime before the early return, so they read 0
        ' even when there are no locations.
        For i = 0 To game.Data.RegimeCounter
            game.Data.RegimeObj(i).TempPPIncrease = 0
        Next i

        If (game.Data.LocCounter = -1) Then Return

        ' Selects and sorts the same locations as LocationProduction, so forecasts follow the same
        ' processing order.
        For i = 0 To game.Data.LocCounter
            dd = game.Data.MapObj(game.Data.LocObj(i).Map).HexObj(game.Data.LocObj(i).X, game.Data.LocObj(i).Y).Regime
            m = game.Data.LocObj(i).Type
            'locations of the regime on turn that have an HQ (or play without supply), plus its NoHQ locations
            If dd = game.Data.Turn And (game.Data.LocObj(i).HQ > -1 Or game.Data.RuleVar(332) = 1) Then
                If dd <> -1 Then
                    st.Add(i, game.Data.LocTypeObj(m).ZOrder, 0, 0, 0, 0, 0, True, False)
                End If

            ElseIf dd = game.Data.Turn And (game.Data.LocTypeObj(game.Data.LocObj(i).Type).NoHQ Or game.Data.RuleVar(332) = 1) Then
                If dd <> -1 Then
                    st.Add(i, game.Data.LocTypeObj(m).ZOrder, 0, 0, 0, 0, 0, True, False)
                End If

            End If
        Next i

        If (st.Counter = -1) Then Return

        st.Sort()

        ' df1 totals the forecast increase per regime slot, and df2 snapshots the live slots. Both
        ' assume the regime has at least 500 slots.
        df1 = New Integer(499) {}

        df2 = New Integer(499) {}

        ' The snapshot and the restore at the end use the same condition, so slots are only
        ' restored when they were saved.
        If game.Data.Round > 0 And game.Data.Turn > -1 Then
            For i = 0 To 499
                df2(i) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(i)
            Next i 'remember original regime slot status: we will restore this later
        End If

        ' Clearing Data2 and Data3 makes the forecast ignore distance tiers and disruption, so it
        ' estimates production as if every location were within the first distance threshold.
        For i = 0 To st.Counter
            j = st.Id(i)
            de = game.Data.LocObj(j).X
            df = game.Data.LocObj(j).Y
            dc = game.Data.LocObj(j).Map
            f = game.Data.LocObj(j).HQ
            dd = game.Data.MapObj(game.Data.LocObj(j).Map).HexObj(game.Data.LocObj(j).X, game.Data.LocObj(j).Y).Regime
            st.Data2(i) = 0
            e = 0
            st.Data3(i) = 0

        Next i

        For i = 0 To st.Counter
            j = st.Id(i)
            dd = game.Data.MapObj(game.Data.LocObj(j).Map).HexObj(game.Data.LocObj(j).X, game.Data.LocObj(j).Y).Regime

            de = game.Data.LocObj(j).X
            df = game.Data.LocObj(j).Y
            dc = game.Data.LocObj(j).Map
            f = game.Data.LocObj(j).HQ
            m = game.Data.LocObj(j).Type
            For k = 0 To 3
                game.Data.LocObj(j).TempProdPredict(k) = 0
                v = game.Data.LocObj(j).Production(k)
                If v > -1 Then
                    ' Always uses the in-range flag, which the real pass uses only for locations
                    ' within RuleVar(51).
                    h = CInt(Int(game.HandyFunctionsObj.GetEstimatedProduction(k, j, True, False, False)))

                    ct = CInt(Int(game.HandyFunctionsObj.GetEstimatedProduction(k, j, True, False, True)))

                    If v > -1 Then
                        'hQ must have can designed production units flag or not be able to produce
                        With game.HandyFunctionsObj.CanProduceItem(j, dd, v, -1, False, True)
                            If .result = False Then
                                h = 0
                                yes = True
                            End If
                        End With
                    End If

                    If (st.Data1(i) = 1) Then h = 0

                    'adjust for MULTIPLIER
                    g = h 'assign to variable to get multiplier
                    If (g > 0) Then
                        g *= game.Data.ItemTypeObj(v).Multiplier
                    End If

                    ' Only positive amounts are recorded. Regime slot gains go into df1 and are
                    ' kept apart from the live slots, while research gains go to the hex owner's
                    ' TempPPIncrease.
                    If g > 0 Then
                        game.Data.LocObj(j).TempProdPredict(k) = g
                        If game.Data.ItemTypeObj(v).IsRegimeSlot > -1 Then
                            df1(game.Data.ItemTypeObj(v).IsRegimeSlot) += g
                        End If
                        If game.Data.ItemTypeObj(v).IsResPt Then
                            game.Data.RegimeObj(dd).TempPPIncrease += g
                        End If
                    End If
                    ' Costs are charged to the live slots with ct, as the real check does. These
                    ' charges are what TempRegimeSlotPredict captures before the restore.
                    If dd = game.Data.Turn AndAlso ct > 0 Then
                        For m = 0 To 4
                            If game.Data.ItemTypeObj(v).RegimeSlotsCost(m) > -1 Then
                                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.ItemTypeObj(v).RegimeSlotsCost(m)) =
                                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.ItemTypeObj(v).RegimeSlotsCost(m)) -
                                   ct * game.Data.ItemTypeObj(v).RegimeSlotsCostQty(m)  'decrease regime slots available
                            End If
                        Next m
                    End If
                End If
            Next k

        Next i

        ' TempRegimeSlotPredict holds the slots after forecast costs, with gains stored separately
        ' in TempRegimeSlotIncrease. For example, a slot of 20 charged ct = 3 at quantity 2
        ' predicts 14 and is then restored to 20.
        If game.Data.Round > 0 And game.Data.Turn > -1 Then
            For i = 0 To 499
                game.Data.RegimeObj(game.Data.Turn).TempRegimeSlotPredict(i) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(i)

                game.Data.RegimeObj(game.Data.Turn).TempRegimeSlotIncrease(i) = df1(i)

                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(i) = df2(i)

                game.Data.RegimeObj(game.Data.Turn).LastTempRegimeSlotPredict(i) = game.Data.RegimeObj(game.Data.Turn).TempRegimeSlotPredict(i)
            Next i
        End If 'then reset regime slots to original model status

    End Sub

    ''' <summary>
    ''' Human-controlled units pay for entering march mode. Each subformation loses 25 action
    ''' points, floored at 0, and keeps 75% readiness. For example, readiness 90 becomes CInt(67.5)
    ''' = 68. AI units switch to mode 1 for free.
    ''' </summary>
    Public Sub GoToMarchMode(ByVal unr As Integer)
        Dim a As Integer, b As Integer

        If game.Data.UnitObj(unr).Regime <> game.Data.Turn Then a = a

        For a = 0 To game.Data.UnitObj(unr).SFCount
            b = game.Data.UnitObj(unr).SFList(a)
            If Not game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AI Then
                game.Data.SFObj(b).Ap -= 25

                If game.Data.SFObj(b).Ap < 0 Then game.Data.SFObj(b).Ap = 0

                game.Data.SFObj(b).Rdn = CInt(0.75 * game.Data.SFObj(b).Rdn)
            End If
        Next a

        game.Data.UnitObj(unr).moveMode = 1

    End Sub


End Class
