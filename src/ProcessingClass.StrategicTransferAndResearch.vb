' Moves a unit to a target hex as a strategic transfer, and buys a research field for a regime.
' DoStrategicTransfer charges a transporting unit's land, naval or air capacity by a weighted
' distance that MakeMovePrediction2 writes into EditObj.TempValue, and may apply losses and fuel
' costs along the way. LIS_DoStrategicTransfer instead charges points along the trajectory through
' LIS_RemovePointsFromTrajectory and reads EditObj.TempCameFrom(0), so that path data must already
' exist for the target. Both transfers must take the unit off its old hex list before changing
' X/Y/Map, then add it to the new hex, and both end with LocationProductionPrognosis. BuyResearch
' deducts the cost, marks the field as owned, then fires each model-improvement event once.
Partial Public Class ProcessingClass

    ''' <summary>
    ''' unrH is the transporter whose capacity pays for the move, and unrS is the unit being moved.
    ''' theater selects the pool: 0 is LandCap, 1 is NavyCap, 2 is AirCap.
    ''' </summary>
    Public Function DoStrategicTransfer(ByVal unrH As Integer, ByVal unrS As Integer, ByVal theater As Integer, ByVal tarx As Integer, ByVal tary As Integer, ByVal tarmap As Integer)
        Dim result As New OrderResult
        Dim VPList(250) As Coordinate
        Dim unr2 As Integer
        Dim NrHexesMoved As Integer
        Dim GasReduce As Single

        If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(tarx, tary, 0, 1, True, False, False) = True Then
            unr2 = unr2
        End If


        ' For AI turns the loss report fields are reset first, so later code starts from zero
        ' rather than from an earlier transfer's values.
        If game.Data.RegimeObj(game.Data.Turn).AI = True Then
            game.EditObj.TransferLostQty = 0
            game.EditObj.TransferLostType = -1
            game.EditObj.TransferLostTransports = 0
        End If


        ' When an AI regime acts and RuleVar(253) is 1, this whole block is skipped. The
        ' transporter then pays no capacity and no losses are rolled.
        If Not (game.Data.RegimeObj(game.Data.Turn).AI = True And game.Data.RuleVar(253) = 1) Then 'Check for Transport losses

            ' With RuleVar(350) at 0, the prediction starts at the transporter's hex. The cost is
            ' the distance to the target plus the distance back to the moved unit's hex, for
            ' example 5 + 3 = 8. Otherwise the prediction starts at the moved unit's hex and only
            ' the distance to the target counts. The theater picks the movement RuleVar (1, 2 or
            ' 0), and only naval passes 1 as the third argument.
            If game.Data.RuleVar(350) = 0 Then
                If theater = 1 Then
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(1), 1, game.Data.RuleVar(78), game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)

                    ' TempValue holds the distances written by the MakeMovePrediction2 call just
                    ' above, so it must be read before any other prediction overwrites it.
                    NrHexesMoved = game.EditObj.TempValue(tarmap).Value(tarx, tary)
                    NrHexesMoved = NrHexesMoved + game.EditObj.TempValue(game.Data.UnitObj(unrS).Map).Value(game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y)
                ElseIf theater = 2 Then
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(2), 0, game.Data.RuleVar(78), game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)

                    NrHexesMoved = game.EditObj.TempValue(tarmap).Value(tarx, tary)
                    NrHexesMoved = NrHexesMoved + game.EditObj.TempValue(game.Data.UnitObj(unrS).Map).Value(game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y)
                Else
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(0), 0, game.Data.RuleVar(78), game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)

                    NrHexesMoved = game.EditObj.TempValue(tarmap).Value(tarx, tary)
                    NrHexesMoved = NrHexesMoved + game.EditObj.TempValue(game.Data.UnitObj(unrS).Map).Value(game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y)
                End If
            Else
                If theater = 1 Then
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(1), 1, game.Data.RuleVar(78), game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)

                    NrHexesMoved = game.EditObj.TempValue(tarmap).Value(tarx, tary)
                ElseIf theater = 2 Then
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(2), 0, game.Data.RuleVar(78), game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)

                    NrHexesMoved = game.EditObj.TempValue(tarmap).Value(tarx, tary)
                Else
                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.UnitObj(unrH).Regime, game.Data.RuleVar(0), 0, game.Data.RuleVar(78), game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1, 0, 0, False, 0, -1)

                    NrHexesMoved = game.EditObj.TempValue(tarmap).Value(tarx, tary)
                End If

            End If


            ' A flat RuleVar(351) is added and then scaled by the unit's weight, with the result
            ' truncated. For example, 8 + 2 = 10, and with weight 3.5 that gives Int(35) = 35.
            NrHexesMoved = NrHexesMoved + game.Data.RuleVar(351)
            NrHexesMoved = Int(NrHexesMoved * game.HandyFunctionsObj.GetUnitWeight(unrS, True, False))

            Dim oldNrHexesMoved As Integer = NrHexesMoved

            Dim AntiSupPercent1 As Integer
            Dim AntiSupPercent2 As Integer

            ' Losses are rolled only for naval transfers, or for land transfers when RuleVar(309)
            ' is 1, and never for air. The two legs checked are transporter to target and
            ' transporter to the moved unit's own hex. Each leg with a positive percentage
            ' destroys a random share of unrS.
            If theater = 1 Or (theater = 0 And game.Data.RuleVar(309) = 1) Then
                AntiSupPercent1 = game.HandyFunctionsObj.GetAntiSupply(game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, tarx, tary, tarmap)

                If AntiSupPercent1 > 0 Then
                    game.EditObj.TransferLostQty = game.HandyFunctionsObj.DoDestroyRandom(unrS, -1, AntiSupPercent1, game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, tarx, tary, tarmap)
                End If

                AntiSupPercent2 = game.HandyFunctionsObj.GetAntiSupply(game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map)

                If AntiSupPercent2 > 0 Then
                    ' If the first leg caused no loss, TransferLostQty was not set by it here, so
                    ' the sum restarts from 0 instead of adding a leftover value.
                    game.EditObj.TransferLostQty = If(AntiSupPercent1 > 0, game.EditObj.TransferLostQty, 0) + game.HandyFunctionsObj.DoDestroyRandom(unrS, -1, AntiSupPercent2, game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map)
                End If

            End If
            ' The weighted hex count is subtracted from the transporter's pool for this theater.
            ' Any other theater value deducts nothing.
            If theater = 0 Then
                game.Data.UnitObj(unrH).LandCap = game.Data.UnitObj(unrH).LandCap - NrHexesMoved
            ElseIf theater = 1 Then
                game.Data.UnitObj(unrH).NavyCap = game.Data.UnitObj(unrH).NavyCap - NrHexesMoved
            ElseIf theater = 2 Then
                game.Data.UnitObj(unrH).AirCap = game.Data.UnitObj(unrH).AirCap - NrHexesMoved
            End If

            ' Transporters lost on each leg equal the weighted cost times that leg's percentage,
            ' for example Int(35 * 20 / 100) = 7. The first leg overwrites TransferLostTransports
            ' and the second adds to it. Both percentages stay 0 when the loss branch above did
            ' not run.
            If AntiSupPercent1 > 0 Then
                game.EditObj.TransferLostTransports = game.HandyFunctionsObj.DoDestroyTransporters(unrH, theater, Int(NrHexesMoved * (AntiSupPercent1 / 100)), game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, tarx, tary, tarmap)
            End If

            If AntiSupPercent2 > 0 Then
                game.EditObj.TransferLostTransports = game.EditObj.TransferLostTransports + game.HandyFunctionsObj.DoDestroyTransporters(unrH, theater, Int(NrHexesMoved * (AntiSupPercent2 / 100)), game.Data.UnitObj(unrH).X, game.Data.UnitObj(unrH).Y, game.Data.UnitObj(unrH).Map, game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y, game.Data.UnitObj(unrS).Map)
            End If

        End If

        ' Removal must happen while X/Y/Map still point at the old hex, because the hex list is
        ' found through those fields.
        game.Data.MapObj(game.Data.UnitObj(unrS).Map).HexObj(game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y).RemoveUnitFromList(unrS)

        'Transport units move along the map
        Dim ox As Integer = game.Data.UnitObj(unrS).X
        Dim oy As Integer = game.Data.UnitObj(unrS).Y
        Dim oldmap As Integer = game.Data.UnitObj(unrS).Map


        ' ox, oy and oldmap keep the departure hex for the recon/ZOC update and the history entry
        ' below.
        game.Data.UnitObj(unrS).X = tarx
        game.Data.UnitObj(unrS).Y = tary
        game.Data.UnitObj(unrS).Map = tarmap

        game.Data.MapObj(tarmap).HexObj(tarx, tary).AddUnitToList(unrS)

        ' Recon and zone of control are recalculated from the departure hex now that the unit has
        ' left it.
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves((ox), (oy), oldmap, -1, -1, -1, game.Data.UnitObj(unrS).Regime, unrS, False, False, True, 0)

        ' When Helper_AirEnabled reports true and the unit has a historical record, historical
        ' variables 55 to 59 are cleared to 0.
        If game.EventRelatedObj.Helper_AirEnabled() = True Then
            Dim hisNr As Integer = game.Data.UnitObj(unrS).Historical
            If hisNr > -1 Then
                game.Data.HistoricalUnitObj(hisNr).SetHisVarValue(55, 0)
                game.Data.HistoricalUnitObj(hisNr).SetHisVarValue(56, 0)
                game.Data.HistoricalUnitObj(hisNr).SetHisVarValue(57, 0)
                game.Data.HistoricalUnitObj(hisNr).SetHisVarValue(58, 0)
                game.Data.HistoricalUnitObj(hisNr).SetHisVarValue(59, 0)
            End If
        End If

        ' The step counter advances and any pending defensive battle report is dropped before the
        ' transfer is logged.
        game.Data.StepNr = game.Data.StepNr + 1
        game.EditObj.HisDefBattleReport = Nothing

        ' Two history entries are added, one at the departure hex and one at the arrival hex.
        game.HandyFunctionsObj.HistoryAddHex(ox, oy, oldmap, game.Data.UnitObj(unrS).Regime, -1, -1, -1, Nothing, -1, "Strategic Transfer...", -1, -1, False, "", "", -1)
        game.HandyFunctionsObj.HistoryAddHex(tarx, tary, tarmap, game.Data.UnitObj(unrS).Regime, -1, -1, -1, Nothing, -1, "Strategic Transfer...", -1, -1, False, "", "", -1)

        'Adjust InternalEntrechment
        If game.Data.UnitObj(unrS).SFCount > -1 Then
            Dim q As Integer
            ' Every subformation arrives with 0 AP and EP. Its entrenchment is reset to the target
            ' hex's minimum for its unit group, with initialEntrench matching. Readiness is scaled
            ' by RuleVar(131), so 80 with a factor of 0.5 becomes 40.
            For q = 0 To game.Data.UnitObj(unrS).SFCount
                unr2 = game.Data.UnitObj(unrS).SFList(q)
                game.Data.SFObj(unr2).Ap = 0
                game.Data.SFObj(unr2).EP = 0

                game.Data.SFObj(unr2).CurrentEntrench = game.HandyFunctionsObj.GetMinimumEntrench(tarx, tary, tarmap, game.Data.SFTypeObj(game.Data.SFObj(unr2).Type).UnitGroup)
                game.Data.SFObj(unr2).initialEntrench = game.Data.SFObj(unr2).CurrentEntrench

                game.Data.SFObj(unr2).Rdn = game.Data.SFObj(unr2).Rdn * game.Data.RuleVar(131)
            Next
        End If

        ' The moved unit is always revealed and identified at its destination.
        game.Data.UnitObj(unrS).Spotted = True
        game.Data.UnitObj(unrS).Identified = True

        ' The moved unit's own transport capacities are zeroed for all three theaters.
        game.Data.UnitObj(unrS).LandCap = 0
        game.Data.UnitObj(unrS).NavyCap = 0
        game.Data.UnitObj(unrS).AirCap = 0

        game.Data.UnitObj(unrS).FreeCombatX = -1
        game.Data.UnitObj(unrS).FreeCombatY = -1

        ' The readiness rule is applied after readiness has been cut above.
        game.ProcessingObj.MaxReadinessRule(unrS)

        ' If the target hex carries a conquest card, the area fields point at it. An AI regime
        ' plays the card at once, while a human player has it queued in DoCardSlot.
        If game.Data.MapObj(tarmap).HexObj(tarx, tary).CardUponConquest > -1 Then
            game.EditObj.AreaX = tarx
            game.EditObj.AreaY = tary
            game.EditObj.AreaMap = tarmap

            If game.Data.RegimeObj(game.Data.Turn).AI = True Then
                PlayCard(game.Data.MapObj(tarmap).HexObj(tarx, tary).CardUponConquest)
            Else
                game.EditObj.DoCardSlot = game.Data.MapObj(tarmap).HexObj(tarx, tary).CardUponConquest
            End If
        End If

        ' Fuel is charged only to non-AI regimes, and only for the theater whose rate RuleVar (852
        ' land, 854 naval, 856 air) is positive. The amount is Max(1, CInt(hexes / 1000) * rate).
        ' So 35 hexes costs 1, because CInt(0.035) = 0. 2600 hexes costs 3 * rate. 2500 hexes
        ' gives CInt(2.5) = 2, since CInt rounds halves to even. The slot comes from RuleVar(851),
        ' and when RuleVar(949) is positive GetFuelSlot949 may remap it based on the transporter's
        ' real position.
        If game.Data.RegimeObj(game.Data.Turn).AI = False Then 'Reduce gas consumption
            If game.Data.RuleVar(852) > 0 And theater = 0 And NrHexesMoved > 0 Then
                Dim GasReduce852 As Integer = Math.Max(1, Int(CInt(NrHexesMoved / 1000) * game.Data.RuleVar(852)))
                GasReduce = game.Data.RuleVar(851)
                If game.Data.RuleVar(949) > 0 Then
                    GasReduce = game.HandyFunctionsObj.GetFuelSlot949(GasReduce, game.Data.UnitObj(unrH).RealX(game), game.Data.UnitObj(unrH).RealY(game))
                End If
                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(GasReduce)) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(GasReduce)) - GasReduce852
            End If

            If game.Data.RuleVar(854) > 0 And theater = 1 And NrHexesMoved > 0 Then
                Dim GasReduce854 As Integer = Math.Max(1, Int(CInt(NrHexesMoved / 1000) * game.Data.RuleVar(854)))
                GasReduce = game.Data.RuleVar(851)
                If game.Data.RuleVar(949) > 0 Then
                    GasReduce = game.HandyFunctionsObj.GetFuelSlot949(GasReduce, game.Data.UnitObj(unrH).RealX(game), game.Data.UnitObj(unrH).RealY(game))
                End If
                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(GasReduce)) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(GasReduce)) - GasReduce854
            End If

            ' This is the air charge, applied to air transfers when RuleVar(856) is set.
            If game.Data.RuleVar(856) > 0 And theater = 2 And NrHexesMoved > 0 Then
                Dim GasReduce856 As Integer = Math.Max(1, Int(CInt(NrHexesMoved / 1000) * game.Data.RuleVar(856)))
                GasReduce = game.Data.RuleVar(851)
                If game.Data.RuleVar(949) > 0 Then
                    GasReduce = game.HandyFunctionsObj.GetFuelSlot949(GasReduce, game.Data.UnitObj(unrH).RealX(game), game.Data.UnitObj(unrH).RealY(game))
                End If
                game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(GasReduce)) = game.Data.RegimeObj(game.Data.Turn).RegimeSlot(CInt(GasReduce)) - GasReduce856
            End If

        End If

        ' The transporter-moved event runs only when RuleVar(843) names one.
        If game.Data.RuleVar(843) > 0 Then game.EventRelatedObj.DoCheckSpecificEvent(game.Data.RuleVar(843), 0, 0, 0, 0, 0, 0, 0, 0, False) 'Transporter moved event

        result.OK = True
        ' The production prognosis is refreshed because the unit's location has changed.
        Call LocationProductionPrognosis()
        Return result
    End Function

    ''' <summary>
    ''' There is no transporter unit in this variant. The cost is taken along the stored trajectory
    ''' to the target, weighted by the unit's weight. This needs EditObj.TempCameFrom(0) to hold a
    ''' path to (tarx, tary) on map 0.
    ''' </summary>
    Public Function LIS_DoStrategicTransfer(ByVal unrS As Integer, ByVal tarx As Integer, ByVal tary As Integer, ByVal tarmap As Integer) As OrderResult 'DoStrategicTransfer
        Dim result As New OrderResult
        Dim VPList(250) As Coordinate
        Dim unr2 As Integer

        game.EditObj.se1_lastStrategicMoveWasNaval = False
        ' The naval flag is set only when the step before the target is on the map and is a sea
        ' hex, for example a landing from the sea.
        Dim from As Coordinate = game.EditObj.TempCameFrom(0).Value(tarx, tary)
        If from.onmap AndAlso game.HandyFunctionsObj.IsHexSea(from.x, from.y, 0) Then game.EditObj.se1_lastStrategicMoveWasNaval = True

        If game.Data.RegimeObj(game.Data.Turn).AI = True Then
            game.EditObj.TransferLostQty = 0
            game.EditObj.TransferLostType = -1
            game.EditObj.TransferLostTransports = 0
        End If

        ' GetUnitWeight is called with different flags from DoStrategicTransfer, and the result is
        ' truncated to an Integer before it is charged.
        Dim weight As Integer = game.HandyFunctionsObj.GetUnitWeight(unrS, False, True)
        game.ProcessingObj.LIS_RemovePointsFromTrajectory(tarx, tary, weight, unrS, 1, 1)

        ' As in the other transfer, the unit leaves its old hex list before its coordinates
        ' change.
        game.Data.MapObj(game.Data.UnitObj(unrS).Map).HexObj(game.Data.UnitObj(unrS).X, game.Data.UnitObj(unrS).Y).RemoveUnitFromList(unrS)

        'Transport units move along the map
        Dim ox As Integer = game.Data.UnitObj(unrS).X
        Dim oy As Integer = game.Data.UnitObj(unrS).Y
        Dim oldmap As Integer = game.Data.UnitObj(unrS).Map


        game.Data.UnitObj(unrS).X = tarx
        game.Data.UnitObj(unrS).Y = tary
        game.Data.UnitObj(unrS).Map = tarmap

        game.Data.MapObj(tarmap).HexObj(tarx, tary).AddUnitToList(unrS)

        ' Only the departure hex's recon and zone of control are refreshed here, using the shorter
        ' argument list.
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(ox, oy, oldmap, -1, -1, -1, game.Data.UnitObj(unrS).Regime, unrS, False)

        ' set 1 point minimum recon
        If game.Data.UnitObj(unrS).Regime > -1 AndAlso game.Data.MapObj(0).HexObj(tarx, tary).ReconPts(game.Data.UnitObj(unrS).Regime) < 1 Then
            ' The moving regime is guaranteed at least 1 recon point at the destination on map 0,
            ' and MaxRecon is raised to at least 1 as well. A regime of -1 is skipped, so the
            ' array is never indexed with -1.
            game.Data.MapObj(0).HexObj(tarx, tary).ReconPts(game.Data.UnitObj(unrS).Regime) = 1
            If game.Data.MapObj(0).HexObj(tarx, tary).MaxRecon < 1 Then game.Data.MapObj(0).HexObj(tarx, tary).MaxRecon = 1
        End If

        game.Data.StepNr = game.Data.StepNr + 1
        game.EditObj.HisDefBattleReport = Nothing

        ' A history entry is added only when the target hex on map 0 belongs to the moving regime,
        ' and it is logged at the departure hex.
        If game.Data.MapObj(0).HexObj(tarx, tary).Regime = game.Data.UnitObj(unrS).Regime Then
            game.HandyFunctionsObj.HistoryAddHex(ox, oy, oldmap, game.Data.UnitObj(unrS).Regime, -1, -1, -1, Nothing, -1, "Strategic Transfer...")
        End If

        'Adjust InternalEntrechment

        If game.Data.UnitObj(unrS).SFCount > -1 Then
            Dim q As Integer
            For q = 0 To game.Data.UnitObj(unrS).SFCount
                ' Subformation resets match DoStrategicTransfer, except that readiness is
                ' truncated with Int after scaling by RuleVar(131).
                unr2 = game.Data.UnitObj(unrS).SFList(q)
                game.Data.SFObj(unr2).Ap = 0
                game.Data.SFObj(unr2).EP = 0

                game.Data.SFObj(unr2).CurrentEntrench = game.HandyFunctionsObj.GetMinimumEntrench(tarx, tary, tarmap, game.Data.SFTypeObj(game.Data.SFObj(unr2).Type).UnitGroup)
                game.Data.SFObj(unr2).initialEntrench = game.Data.SFObj(unr2).CurrentEntrench

                game.Data.SFObj(unr2).Rdn = Int(game.Data.SFObj(unr2).Rdn * game.Data.RuleVar(131))
            Next
        End If

        game.Data.UnitObj(unrS).LandCap = 0
        game.Data.UnitObj(unrS).NavyCap = 0
        game.Data.UnitObj(unrS).AirCap = 0

        game.Data.UnitObj(unrS).FreeCombatX = -1
        game.Data.UnitObj(unrS).FreeCombatY = -1

        ' The unit is marked as having moved, and any just-split flag is cleared.
        game.Data.UnitObj(unrS).DidMove = True
        game.Data.UnitObj(unrS).DidJustDLMsplit = False

        game.ProcessingObj.MaxReadinessRule(unrS)

        ' The transporter-moved event is raised with only its number as an argument.
        If game.Data.RuleVar(843) > 0 Then game.EventRelatedObj.DoCheckSpecificEvent(game.Data.RuleVar(843)) 'Transporter moved event

        result.OK = True
        Call LocationProductionPrognosis()
        Return result
    End Function

    ''' <summary>
    ''' The cost is Int(PointCost for the people group of pplnr times ResCostMod), for example
    ''' Int(120 * 1.25) = 150. A CostType of -1 pays from ResPts, and any other value pays from that
    ''' regime slot. When funds fall short, the method returns an error without changing anything.
    ''' </summary>
    Public Function BuyResearch(ByVal pplnr As Integer, ByVal regnr As Integer, ByVal resnr As Integer) As OrderResult
        Dim result As New OrderResult
        Dim SlotNr As Integer
        Dim rnr As Integer
        Dim sfnr As Integer
        Dim mslot, msf, a As Integer
        Dim costs As Integer

        rnr = regnr

        costs = Int(game.Data.ResearchObj(resnr).PointCost(game.Data.PeopleObj(pplnr).PeopleGroup) * game.Data.ResCostMod)

        If game.Data.ResearchObj(resnr).CostType = -1 Then
            ' The comparison is strict, so a cost exactly equal to the available points is
            ' allowed.
            If costs > game.Data.RegimeObj(regnr).ResPts Then
                result.ErrorString = "Not enough Research Pts."
                result.OK = False
                Return result
            End If
        Else
            If costs > game.Data.RegimeObj(regnr).RegimeSlot(game.Data.ResearchObj(resnr).CostType) Then
                result.ErrorString = "Not enough Research Pts."
                result.OK = False
                Return result
            End If
        End If

        If game.Data.ResearchObj(resnr).CostType = -1 Then
            game.Data.RegimeObj(regnr).ResPts = game.Data.RegimeObj(regnr).ResPts - costs
        Else : game.Data.RegimeObj(regnr).RegimeSlot(game.Data.ResearchObj(resnr).CostType) = game.Data.RegimeObj(regnr).RegimeSlot(game.Data.ResearchObj(resnr).CostType) - costs
        End If
        ' The field is marked as owned before the improvement loop, which relies on ResField being
        ' true.
        game.Data.RegimeObj(rnr).ResField(resnr) = True

        result.OK = True

        ' The loop runs up to and including SFTypeCounter, checking only model types whose
        ' ModelRegime is this regime.
        For SlotNr = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(SlotNr).ModelID >= 0 And game.Data.SFTypeObj(SlotNr).ModelRegime = rnr Then
                mslot = game.Data.SFTypeObj(SlotNr).ModelItemType
                msf = SlotNr
                'Research Improvements
                a = 0
                If game.Data.SFTypeObj(SlotNr).ModelAutoImprovement(resnr) = True Then
                    ' An improvement event fires only when auto-improvement is on for this field,
                    ' its last state is 0 and an event is set. Setting ModelLastState to 1
                    ' afterwards stops the same event from firing again on a later purchase.
                    If game.Data.SFTypeObj(SlotNr).ModelLastState(resnr) = 0 And game.Data.SFTypeObj(SlotNr).ModelImproveEvent(resnr) > 0 Then
                        If game.Data.RegimeObj(regnr).ResField(resnr) = True Then

                            ' The event receives the SF type index in msf and its model item type
                            ' in mslot, with a at 0.
                            game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(SlotNr).ModelImproveEvent(resnr), 0, 0, 0, 0, msf, a, sfnr, mslot, False)
                            game.Data.SFTypeObj(SlotNr).ModelLastState(resnr) = 1
                        End If
                    End If
                End If
            End If
        Next


        Return result

    End Function

End Class
