' Event commands that rewrite live game data: a unit's regime, per-type movement, combat and
' supply values, individual units' supply, fuel and logs, historical unit records, and per-hex
' data on the event map. Each Exec method takes five generic parameters and reads only the ones it
' needs. In many of the filter parameters, -1 means every type, unit or group. All state lives in
' the shared game object, mainly game.Data and game.EditObj, and the map-wide methods write to the
' map held in game.EditObj.EventMap. The AreaCode matrix methods can be combined: ExecClearMatrix
' fills a slot, ExecSetSupplyMatrix or ExecSetMoveMatrix only lower it to prediction values, and
' ExecSetMatrix spreads positive values outward, one less per hex.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' dat1 is the unit index and dat2 the new regime. The hex the unit stands on then has three
    ''' possible outcomes. If the hex already belongs to the new regime, or to a regime with
    ''' relation value 2 toward it, nothing more happens. If visible enemy units of the new regime
    ''' share the hex, an overrun battle is fought. Otherwise the hex changes owner and a history
    ''' entry is added.
    ''' </summary>
    Public Sub ExecChangeUnitRegime(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        'Change the regime of a unit. Can be done with both allied and enemy units.

        Dim EndThisHex As Boolean
        Dim tx, ty, tu, tregime As Integer
        tx = game.Data.UnitObj(dat1).X
        ty = game.Data.UnitObj(dat1).Y
        tu = dat1
        tregime = game.Data.UnitObj(tu).Regime
        ' ZOC points are removed while tregime still holds the old regime, so the old owner's zone
        ' of control is withdrawn before Regime is overwritten. After this call, tregime is reused
        ' for the new regime.
        game.HandyFunctionsObj.RemoveZOCPts(game.Data.UnitObj(tu).X, game.Data.UnitObj(tu).Y, game.Data.UnitObj(tu).Map, game.HandyFunctionsObj.GetUnitZOC(tu), tregime)
        game.Data.UnitObj(tu).Regime = dat2
        tregime = dat2


        ' Rebuilds recon and ZOC around the unit's hex for the new regime dat2, with tu passed as
        ' the unit.
        game.HandyFunctionsObj.SetHexReconAndZOCUnitMoves(-1, -1, -1, tx, ty, game.Data.UnitObj(tu).Map, dat2, tu, False, False, True, 0)

        EndThisHex = False
        ' A hex with regime -1 has no owner, so RegimeRel is never consulted with -1 as its index.
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(tx, ty).Regime > -1 Then
            If game.Data.RegimeObj(tregime).RegimeRel(game.Data.MapObj(game.EditObj.EventMap).HexObj(tx, ty).Regime) = 2 Then
                EndThisHex = True
            End If
        End If

        ' Either condition leaves the hex as it is: no battle is started, and neither ownership
        ' nor history changes.
        If game.Data.MapObj(game.EditObj.EventMap).HexObj(tx, ty).Regime = tregime Or EndThisHex = True Then 'this includes a bad fix for a battle always starting with a selected UNIT-number in the below
            'end battle on this hex, as can't be attacked by the moving unit
        Else
            If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(tx, ty, game.EditObj.EventMap, tregime, True, False, False) = True Then
                'Overrun the enemy unit
                game.TempCombat = New CombatClass(game, False)
                Dim tc As Coordinate
                tc = New Coordinate
                tc.x = tx
                tc.y = ty
                ' A fresh TempUnitList holding only tu makes the converted unit the sole unit in
                ' the list passed to Init.
                game.EditObj.TempUnitList = New UnitList
                game.EditObj.TempUnitList.add(tu, -1, -1, -1)

                ' Init, DoBattle and EndBattle run back to back, so the battle is fully resolved
                ' before this event method returns.
                game.TempCombat.Init(tc, 1, game.EditObj.TempUnitList, 31, False, False, False)
                game.TempCombat.DoBattle()
                game.TempCombat.EndBattle()


            Else
                'Simply change regimes if no enemy units are in the hex
                If game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(tx, ty).LandscapeType).IsSea = False Then
                    ' Only land hexes are transferred to the new regime; sea hexes keep their
                    ' previous owner.
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(tx, ty).Regime = tregime
                End If

                'Log an event if the regime changed
                'do an artificial number of data-steps, to force sprite updates
                game.Data.StepNr += 1
                ' HisDefBattleReport is cleared before HistoryAddHex records the hex, so no battle
                ' report from earlier is left in EditObj.
                game.EditObj.HisDefBattleReport = Nothing
                game.HandyFunctionsObj.HistoryAddHex(tx, ty, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit changes regime", -1, -1, False, "", "", -1)
            End If
        End If

    End Sub
    ''' <summary>
    ''' dat1 selects the landscape type, dat2 the index into its MoveCost array, and dat3 the new
    ''' cost. The new cost replaces the old value outright rather than scaling it.
    ''' </summary>
    Public Sub ExecChangeLandscapeMovementCost(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        'Change a movement cost of a terrain type.

        game.Data.LandscapeTypeObj(dat1).MoveCost(dat2) = dat3

    End Sub
    Public Sub ExecMetric(ByVal dat1 As String, ByVal dat2 As String, ByVal dat3 As String, ByVal dat4 As String, ByVal datastring As String)

        Dim DoSinglePrompt As Boolean = False
    End Sub
    ''' <summary>
    ''' dat1 is the road type, dat2 the index into MoveCostOverrule, and dat3 the value written as
    ''' is, with no percentage scaling.
    ''' </summary>
    Public Sub ExecChangeRoadTypeMovementCost(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        'Change a movement cost of a specific road type for a specific movement type
        game.Data.RoadTypeObj(dat1).MoveCostOverrule(dat2) = dat3

    End Sub
    ''' <summary>
    ''' Scales DefPower by dat3 percent for every SF type that matches both filters. dat1 is a type
    ''' index (-1 for all) and dat2 a UnitGroup (-1 for all). VB's / is floating-point, so dat3 /
    ''' 100 keeps fractions: dat3 = 50 halves a DefPower of 30 to 15.
    ''' </summary>
    Public Sub ExecModifyHitPoints(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'Change the total amount of hit points of a unit type (i.e. 50% reduction of Merc HP using dat3 here)
        Dim i As Integer
        For i = 0 To game.Data.SFTypeCounter
            If (i = dat1 Or dat1 = -1) AndAlso (dat2 = -1 Or game.Data.SFTypeObj(i).UnitGroup = dat2) Then
                game.Data.SFTypeObj(i).DefPower = game.Data.SFTypeObj(i).DefPower * (dat3 / 100)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Unlike in ExecModifyHitPoints, dat2 here is not a unit group. It is an index 0 to 99 into
    ''' the HitPoints and HitPointsDef arrays, or -1 for all. Both arrays are scaled by dat3 percent
    ''' for the selected types.
    ''' </summary>
    Public Sub ExecModifyHitPoints2(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim i As Integer
        Dim i2 As Integer
        For i = 0 To game.Data.SFTypeCounter
            If i = dat1 Or (dat1 = -1) Then
                For i2 = 0 To 99
                    If dat2 = -1 Or i2 = dat2 Then
                        ' The multiplication happens before the division. For example, HitPoints
                        ' 40 with dat3 = 150 gives 40 * 150 / 100 = 60.
                        game.Data.SFTypeObj(i).HitPoints(i2) = game.Data.SFTypeObj(i).HitPoints(i2) * dat3 / 100
                        game.Data.SFTypeObj(i).HitPointsDef(i2) = game.Data.SFTypeObj(i).HitPointsDef(i2) * dat3 / 100
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Percent scaling of AirAPRule, using the same dat1 type and dat2 group filters as
    ''' ExecModifyHitPoints. dat3 = 100 leaves values unchanged.
    ''' </summary>
    Public Sub ExecModifyAirOverrule(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim i As Integer
        For i = 0 To game.Data.SFTypeCounter
            If (i = dat1 Or dat1 = -1) AndAlso (dat2 = -1 Or game.Data.SFTypeObj(i).UnitGroup = dat2) Then
                game.Data.SFTypeObj(i).AirAPRule = game.Data.SFTypeObj(i).AirAPRule * (dat3 / 100)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Uses the same filter scheme. EntrenchPower is multiplied by dat3 / 100, so dat3 = 200
    ''' doubles it and dat3 = 0 sets it to zero.
    ''' </summary>
    Public Sub ExecModifyEntrenchment(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'Changes entrechment rate of a unit type
        Dim i As Integer
        For i = 0 To game.Data.SFTypeCounter
            If (i = dat1 Or dat1 = -1) AndAlso (dat2 = -1 Or game.Data.SFTypeObj(i).UnitGroup = dat2) Then
                game.Data.SFTypeObj(i).EntrenchPower = game.Data.SFTypeObj(i).EntrenchPower * (dat3 / 100)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Chooses a scaling from RuleVar(434) and game.Data.Product. If the rule is below 1 or Product
    ''' is below 6, the fields are scaled by dat3 percent: Product 1 or lower scales only
    ''' SupplyCarry, while higher products also scale intake, basic need and stockpile fields.
    ''' Otherwise dat4 chooses the group to rescale: 1 for supply, 2 for fuel, and any other value
    ''' does nothing.
    ''' </summary>
    Public Sub ExecModifySupplyStore(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'Increases max supply capacity of a unit type. However, also versions before 1.10 will now have an increased supplycost, which should not be done. Therefore, the perfect solution is below
        Dim i As Integer
        Dim SupOld, SupNew As Integer
        If game.Data.RuleVar(434) < 1 Or game.Data.Product < 6 Then
            'Only modify SF-values that do not affect full supply LE
            If game.Data.Product <= 1 Then
                For i = 0 To game.Data.SFTypeCounter
                    If (i = dat1 Or dat1 = -1) AndAlso (dat2 = -1 Or game.Data.SFTypeObj(i).UnitGroup = dat2) Then
                        game.Data.SFTypeObj(i).SupplyCarry = game.Data.SFTypeObj(i).SupplyCarry * (dat3 / 100)
                    End If
                Next
            Else

                For i = 0 To game.Data.SFTypeCounter
                    If (i = dat1 Or dat1 = -1) AndAlso (dat2 = -1 Or game.Data.SFTypeObj(i).UnitGroup = dat2) Then
                        game.Data.SFTypeObj(i).SupplyCarry = game.Data.SFTypeObj(i).SupplyCarry * (dat3 / 100)

                        game.Data.SFTypeObj(i).SupplyMaxIn = game.Data.SFTypeObj(i).SupplyMaxIn * (dat3 / 100)
                        game.Data.SFTypeObj(i).BasicSupplyNeed = game.Data.SFTypeObj(i).BasicSupplyNeed * (dat3 / 100)
                        game.Data.SFTypeObj(i).StockpileMax = game.Data.SFTypeObj(i).StockpileMax * (dat3 / 100)
                        game.Data.SFTypeObj(i).StockpileMaxIn = game.Data.SFTypeObj(i).StockpileMaxIn * (dat3 / 100)
                        game.Data.SFTypeObj(i).StockpileUsedPerRound = game.Data.SFTypeObj(i).StockpileUsedPerRound * (dat3 / 100)
                    End If
                Next
            End If
        Else
            'Change the supply VALUES (not max) in full-distributed LE. then, to compensate for that the changes cost, modify the supply and fuel need of the equipped units with the same percentage

            If dat4 > 0 Then
                For i = 0 To game.Data.SFTypeCounter
                    If (i = dat1 Or dat1 = -1) AndAlso (dat2 = -1 Or game.Data.SFTypeObj(i).UnitGroup = dat2) Then
                        ' dat3 = 100 would leave every value unchanged, so matching types are
                        ' skipped entirely in that case.
                        If dat3 <> 100 Then

                            If dat4 = 1 Then
                                ' Types with no basic need are skipped, which also keeps SupOld
                                ' from being zero in the division that follows.
                                If game.Data.SFTypeObj(i).BasicSupplyNeed > 0 Then
                                    ' The new need is floored and kept at least 1. SupNew then
                                    ' holds the real percentage change after rounding, and the
                                    ' carry and attack fields follow it so they stay in proportion
                                    ' to the need. Example: need 3 with dat3 = 50 gives floor(1.5)
                                    ' = 1 and SupNew = floor(100 * 1 / 3) = 33. SupplyCarry 90
                                    ' then becomes 90 * 33 / 100 = 29.7 before storage.
                                    SupOld = game.Data.SFTypeObj(i).BasicSupplyNeed
                                    game.Data.SFTypeObj(i).BasicSupplyNeed = Math.Floor(game.Data.SFTypeObj(i).BasicSupplyNeed * (dat3 / 100))
                                    If game.Data.SFTypeObj(i).BasicSupplyNeed < 1 Then
                                        game.Data.SFTypeObj(i).BasicSupplyNeed = 1
                                    End If
                                    SupNew = Math.Floor(100 * game.Data.SFTypeObj(i).BasicSupplyNeed / SupOld)


                                    ' When rounding cancels the change (SupNew = 100), the
                                    ' dependent fields are left untouched.
                                    If SupNew <> 100 Then
                                        game.Data.SFTypeObj(i).SupplyCarry = game.Data.SFTypeObj(i).SupplyCarry * SupNew / 100
                                        game.Data.SFTypeObj(i).SupplyForAttackDef = game.Data.SFTypeObj(i).SupplyForAttackDef * SupNew / 100
                                        game.Data.SFTypeObj(i).SupplyForAttack = game.Data.SFTypeObj(i).SupplyForAttack * SupNew / 100
                                        game.Data.SFTypeObj(i).SupplyMaxIn = game.Data.SFTypeObj(i).SupplyMaxIn * SupNew / 100
                                    End If
                                End If
                            End If
                            If dat4 = 2 Then
                                ' Fuel works like supply, but FuelForAttackDef is not written
                                ' directly: its floored target only sets the percentage SupNew,
                                ' and it is then scaled along with the other fuel fields. A zero
                                ' value is skipped, which avoids dividing by zero. Example: 4 with
                                ' dat3 = 150 gives 6 and SupNew = floor(600 / 4) = 150, so each
                                ' fuel field is multiplied by 1.5.
                                If game.Data.SFTypeObj(i).FuelForAttackDef > 0 Then
                                    SupOld = game.Data.SFTypeObj(i).FuelForAttackDef
                                    SupNew = Math.Floor(game.Data.SFTypeObj(i).FuelForAttackDef * (dat3 / 100))
                                    If SupNew < 1 Then 'can never be 0
                                        SupNew = 1
                                    End If
                                    SupNew = Math.Floor(100 * SupNew / SupOld)


                                    If SupNew <> 100 Then
                                        game.Data.SFTypeObj(i).FuelCarry = game.Data.SFTypeObj(i).FuelCarry * SupNew / 100
                                        game.Data.SFTypeObj(i).FuelForMove = game.Data.SFTypeObj(i).FuelForMove * SupNew / 100
                                        game.Data.SFTypeObj(i).FuelForAttackDef = game.Data.SFTypeObj(i).FuelForAttackDef * SupNew / 100
                                        game.Data.SFTypeObj(i).FuelForAttack = game.Data.SFTypeObj(i).FuelForAttack * SupNew / 100
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If


    End Sub
    ''' <summary>
    ''' dat1 is the type filter and dat2 the UnitGroup filter. dat3 is the weapon index 0 to 99, or
    ''' -1 for all. dat4 is the percentage applied to AttackArt, AttackPower and AttackPowerDef
    ''' together.
    ''' </summary>
    Public Sub ExecModifyAttackScore(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'Increases/Decreases the power of one or all weapons of one or all unit types. However, this means in-production units are unaffected, though this feature is to some extent seen as a feature rather than a bug....
        Dim i, i2 As Integer
        For i = 0 To game.Data.SFTypeCounter
            If (i = dat1 Or dat1 = -1) AndAlso (dat2 = -1 Or game.Data.SFTypeObj(i).UnitGroup = dat2) Then
                For i2 = 0 To 99
                    If i2 = dat3 Or dat3 = -1 Then
                        game.Data.SFTypeObj(i).AttackArt(i2) = game.Data.SFTypeObj(i).AttackArt(i2) * (dat4 / 100)
                        game.Data.SFTypeObj(i).AttackPower(i2) = game.Data.SFTypeObj(i).AttackPower(i2) * (dat4 / 100)
                        game.Data.SFTypeObj(i).AttackPowerDef(i2) = game.Data.SFTypeObj(i).AttackPowerDef(i2) * (dat4 / 100)
                    End If
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Same as ExecModifyAttackScore but without a group filter. Instead, dat2 selects the side: 1
    ''' scales AttackArt and AttackPower, 2 scales only AttackPowerDef, and any other value changes
    ''' nothing.
    ''' </summary>
    Public Sub ExecModifyAttackScore2(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'Increases/Decreases the power of one or all weapons of one or all unit types. However, this means in-production units are unaffected, though this feature is to some extent seen as a feature rather than a bug....
        Dim i, i2 As Integer
        For i = 0 To game.Data.SFTypeCounter
            If i = dat1 Or (dat1 = -1) Then
                If dat2 = 1 Then
                    For i2 = 0 To 99
                        If i2 = dat3 Or dat3 = -1 Then
                            game.Data.SFTypeObj(i).AttackArt(i2) = game.Data.SFTypeObj(i).AttackArt(i2) * dat4 / 100
                            game.Data.SFTypeObj(i).AttackPower(i2) = game.Data.SFTypeObj(i).AttackPower(i2) * dat4 / 100
                        End If
                    Next
                ElseIf dat2 = 2 Then
                    For i2 = 0 To 99
                        If i2 = dat3 Or dat3 = -1 Then
                            game.Data.SFTypeObj(i).AttackPowerDef(i2) = game.Data.SFTypeObj(i).AttackPowerDef(i2) * dat4 / 100
                        End If
                    Next
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Has no effect unless dat2 is 1. AttackArt is scaled by dat4 percent for weapon index dat3,
    ''' or for every index when dat3 is -1.
    ''' </summary>
    Public Sub ExecModifyAttackScore3(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'modifies only the number of attacks
        Dim i, i2 As Integer
        For i = 0 To game.Data.SFTypeCounter
            If (i = dat1 Or dat1 = -1) AndAlso dat2 = 1 Then
                For i2 = 0 To 99
                    If i2 = dat3 Or dat3 = -1 Then
                        game.Data.SFTypeObj(i).AttackArt(i2) = game.Data.SFTypeObj(i).AttackArt(i2) * dat4 / 100
                    End If
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' dat1 filters by regime and dat2 by unit index, each -1 for all. Supply is scaled by dat3
    ''' percent, then dat4 is added, then the result is capped and finally raised to 0 if negative.
    ''' Example: Supply 200 with dat3 = 50 and dat4 = 30 gives 200 * 0.5 + 30 = 130 before the
    ''' checks.
    ''' </summary>
    Public Sub ExecModifyUnitSupply(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'Increase / decrease amount of supply points carried by an individual unit or many units. Cannot exceed max of course. dat 4 is a flat increase on top of dat3
        Dim i As Integer

        For i = 0 To game.Data.UnitCounter
            If (dat2 = i Or dat2 = -1) AndAlso (dat1 = game.Data.UnitObj(i).Regime Or dat1 = -1) Then
                game.Data.UnitObj(i).Supply = game.Data.UnitObj(i).Supply * (dat3 / 100)
                game.Data.UnitObj(i).Supply += dat4
                'Test max against the max value, set to this max if necessary. Unlike ModifySupplyFuelStore, this doesn't check for 'clever' stockpiling such as 10 Trucks in a group, and instead just checks if the current unit can take it all or not
                If game.Data.UnitObj(i).Supply > game.HandyFunctionsObj.UnitSupplyStore(i, -1) + game.HandyFunctionsObj.UnitSupplyUse(i, True, -1) Then
                    game.Data.UnitObj(i).Supply = game.HandyFunctionsObj.UnitSupplyStore(i, -1) + game.HandyFunctionsObj.UnitSupplyUse(i, True, -1)
                End If
                If game.Data.UnitObj(i).Supply < 0 Then
                    game.Data.UnitObj(i).Supply = 0
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fuel counterpart of ExecModifyUnitSupply, with the same dat1 regime and dat2 unit filters.
    ''' The order is also the same: percent, flat add, cap at UnitMaximumFuelReserve, then floor at
    ''' 0.
    ''' </summary>
    Public Sub ExecModifyUnitSupplyFuel(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        'Increase / decrease amount of fuel carried by an individual unit or many units. Cannot exceed max of course. dat 4 is a flat increase on top of dat3
        Dim i As Integer

        For i = 0 To game.Data.UnitCounter
            If (dat2 = i Or dat2 = -1) AndAlso (dat1 = game.Data.UnitObj(i).Regime Or dat1 = -1) Then
                game.Data.UnitObj(i).Fuel = game.Data.UnitObj(i).Fuel * (dat3 / 100)
                game.Data.UnitObj(i).Fuel += dat4

                'Test max against the max value, set to this max if necessary. Unlike ModifySupplyFuelStore, this doesn't check for 'clever' stockpiling such as 10 Trucks in a group, and instead just checks if the current unit can take it all or not
                If game.Data.UnitObj(i).Fuel > game.HandyFunctionsObj.UnitMaximumFuelReserve(i) Then 'maximum fuel
                    game.Data.UnitObj(i).Fuel = game.HandyFunctionsObj.UnitMaximumFuelReserve(i)
                End If

                If game.Data.UnitObj(i).Fuel < 0 Then
                    game.Data.UnitObj(i).Fuel = 0
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' dat1 is a unit index and dat2 the text to append. Entries are joined with a separator so the
    ''' log stays a single string: a log of "A" plus "B" becomes "A#£#B". The first entry gets no
    ''' leading separator.
    ''' </summary>
    Public Sub ExecAddUnitTextLog(ByVal dat1 As Integer, ByVal dat2 As String, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        'sanity - make sure no leftover 'due to' in 'filename' text does not screw us over
        If dat2.Length > 0 Then
            If InStr(dat2, "Due to '' ") > 0 Then
                ' Replace drops every occurrence of the fragment, not just the first.
                dat2 = dat2.Replace("Due to '' ", "")
            End If
        End If

        ' A log that is Nothing becomes an empty string, so the Length check and the append below
        ' can work on it.
        If IsNothing(game.Data.UnitObj(dat1).txtLog) Then
            game.Data.UnitObj(dat1).txtLog = ""
        End If
        If game.Data.UnitObj(dat1).txtLog.Length > 0 Then
            game.Data.UnitObj(dat1).txtLog &= "#£#" 'special separator, unlikely to be used by anyone at all, it stands for a new line in case it is ever broken up for that
        End If
        game.Data.UnitObj(dat1).txtLog &= dat2

    End Sub
    ''' <summary>
    ''' Snapshot and restore of the whole game data. The first call stores a clone in
    ''' tempInitialData. Each later call replaces game.Data with a clone of that stored object, so
    ''' tempInitialData itself is never assigned to game.Data.
    ''' </summary>
    Public Sub ExecInitialDataCache(ByVal dat1 As Integer, ByVal dat2 As String, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        If IsNothing(tempInitialData) Then
            tempInitialData = game.Data.Clone
        Else
            game.Data = tempInitialData.Clone
            ' After the swap, the new data has its graphics loaded against the form, and the AI
            ' object is rebuilt with the game, because the existing one was created before the
            ' replacement.
            game.Data.LoadGraphics(game.FormRef)
            game.DC2AIObj = New DC2AIClass(game)
        End If
    End Sub
    ''' <summary>
    ''' Removes every on-map unit of regime dat1, not a single unit. Units with X or Y of -1, or
    ''' with a PreDef other than -1, are left in place.
    ''' </summary>
    Public Sub ExecRemoveUnit(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim i As Integer
        ' Counting down keeps the indices still to be visited (all below i) unaffected if
        ' RemoveUnit shifts higher units down.
        For i = game.Data.UnitCounter To 0 Step -1
            If game.Data.UnitObj(i).Regime = dat1 Then
                ' Position and map are read before removal, so the history entry can still name
                ' the hex afterwards.
                Dim tx, ty, tmap As Integer
                tx = game.Data.UnitObj(i).X
                ty = game.Data.UnitObj(i).Y
                tmap = game.Data.UnitObj(i).Map
                If tx > -1 And ty > -1 And game.Data.UnitObj(i).PreDef = -1 Then 'crashed the whole thing when preset units that were not yet deployed were removed
                    ' The selection is cleared first, so EditObj does not keep the index of a
                    ' removed unit.
                    If game.EditObj.UnitSelected = i Then game.EditObj.UnitSelected = -1
                    game.Data.RemoveUnit(i, game, False)
                    game.HandyFunctionsObj.HistoryAddHex(tx, ty, tmap, game.Data.Turn, -1, -1, -1, Nothing, -1, "", -1, -1, False, "", "", -1)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' regnr is the regime whose LoadTransferHistorical flag is switched on.
    ''' </summary>
    Public Sub ExecLoad_HistoricalTransfer(ByVal regnr As Integer, ByVal dat2 As Integer, ByVal perhex As Integer, ByVal tmod As Integer, ByVal datastring As String)
        'Set general transfer-on for the specified regime (dat1, which is actually REGIMENR)
        game.Data.RegimeObj(regnr).LoadTransferHistorical = True
    End Sub
    ''' <summary>
    ''' dat1 is a historical unit ID, converted to an index first, and an unknown ID ends the call.
    ''' dat2 = 1 sets Pool, 0 clears it, and any other value leaves it unchanged.
    ''' </summary>
    Public Sub ExecSetPool(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        'Set a specific unit as part of a pool or not

        Dim thisHis As Integer

        thisHis = game.HandyFunctionsObj.GetHistoricalUnitByID(dat1)
        If thisHis = -1 Then Exit Sub
        If dat2 = 1 Then
            game.Data.HistoricalUnitObj(thisHis).Pool = True
        ElseIf dat2 = 0 Then
            game.Data.HistoricalUnitObj(thisHis).Pool = False
        End If
    End Sub
    ''' <summary>
    ''' Copies commander data from the historical unit with ID dat2 onto the historical record of
    ''' unit index dat1. Portrait, modifiers, name, experience, auto events, deck and HisVar entries
    ''' are taken over, but the hand is emptied rather than copied. The method stops silently if
    ''' dat1 is -1, the unit has no historical record, or the ID is unknown.
    ''' </summary>
    Public Sub ExecChangeCommander(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        'Change the commander to a new one. dat1 is unitnr, not ID
        If dat1 = -1 Then Exit Sub
        Dim thishis, nhis, i As Integer


        thishis = game.Data.UnitObj(dat1).Historical

        If thishis = -1 Then Exit Sub

        nhis = game.HandyFunctionsObj.GetHistoricalUnitByID(dat2)


        If nhis = -1 Then Exit Sub

        game.Data.HistoricalUnitObj(thishis).OverdrawFileName = game.Data.HistoricalUnitObj(nhis).OverdrawFileName
        game.Data.HistoricalUnitObj(thishis).CombatMod = game.Data.HistoricalUnitObj(nhis).CombatMod
        game.Data.HistoricalUnitObj(thishis).MoraleMod = game.Data.HistoricalUnitObj(nhis).MoraleMod
        game.Data.HistoricalUnitObj(thishis).StaffSize = game.Data.HistoricalUnitObj(nhis).StaffSize


        game.Data.HistoricalUnitObj(thishis).CommanderName = game.Data.HistoricalUnitObj(nhis).CommanderName
        game.Data.HistoricalUnitObj(thishis).CommanderFileName = game.Data.HistoricalUnitObj(nhis).CommanderFileName
        game.Data.HistoricalUnitObj(thishis).PP = game.Data.HistoricalUnitObj(nhis).PP
        game.Data.HistoricalUnitObj(thishis).Descript = game.Data.HistoricalUnitObj(nhis).Descript
        game.Data.HistoricalUnitObj(thishis).Xp = game.Data.HistoricalUnitObj(nhis).Xp
        game.Data.HistoricalUnitObj(thishis).People = game.Data.HistoricalUnitObj(nhis).People
        game.Data.HistoricalUnitObj(thishis).TempRegime = game.Data.HistoricalUnitObj(nhis).TempRegime

        game.Data.HistoricalUnitObj(thishis).AutoEventCounter = game.Data.HistoricalUnitObj(nhis).AutoEventCounter

        game.Data.HistoricalUnitObj(thishis).DeckCardCounter = game.Data.HistoricalUnitObj(nhis).DeckCardCounter

        ' A HandCardCounter of -1 with a one-slot array leaves the target with an empty hand.
        game.Data.HistoricalUnitObj(thishis).HandCardCounter = -1
        game.Data.HistoricalUnitObj(thishis).HandCard = New Integer(0) {}


        ' The arrays are rebuilt with ReDim and filled element by element, so the target gets new
        ' arrays sized to the copied counter. A counter of -1 still leaves one slot.
        If game.Data.HistoricalUnitObj(thishis).AutoEventCounter > -1 Then
            ReDim game.Data.HistoricalUnitObj(thishis).AutoEvent(game.Data.HistoricalUnitObj(thishis).AutoEventCounter)
            ReDim game.Data.HistoricalUnitObj(thishis).AutoChance(game.Data.HistoricalUnitObj(thishis).AutoEventCounter)
            For i = 0 To game.Data.HistoricalUnitObj(thishis).AutoEventCounter
                game.Data.HistoricalUnitObj(thishis).AutoEvent(i) = game.Data.HistoricalUnitObj(nhis).AutoEvent(i)
                game.Data.HistoricalUnitObj(thishis).AutoChance(i) = game.Data.HistoricalUnitObj(nhis).AutoChance(i)
            Next
        Else
            ReDim game.Data.HistoricalUnitObj(thishis).AutoEvent(0)
            ReDim game.Data.HistoricalUnitObj(thishis).AutoChance(0)
        End If

        If game.Data.HistoricalUnitObj(thishis).DeckCardCounter > -1 Then
            ReDim game.Data.HistoricalUnitObj(thishis).DeckCard(game.Data.HistoricalUnitObj(thishis).DeckCardCounter)
            ReDim game.Data.HistoricalUnitObj(thishis).DeckChance(game.Data.HistoricalUnitObj(thishis).DeckCardCounter)
            For i = 0 To game.Data.HistoricalUnitObj(thishis).DeckCardCounter
                game.Data.HistoricalUnitObj(thishis).DeckCard(i) = game.Data.HistoricalUnitObj(nhis).DeckCard(i)
                game.Data.HistoricalUnitObj(thishis).DeckChance(i) = game.Data.HistoricalUnitObj(nhis).DeckChance(i)
            Next
        Else
            ReDim game.Data.HistoricalUnitObj(thishis).DeckCard(0)
            ReDim game.Data.HistoricalUnitObj(thishis).DeckChance(0)


        End If

        game.Data.HistoricalUnitObj(thishis).HisVarCount = game.Data.HistoricalUnitObj(nhis).HisVarCount

        ' Math.Max(0, ...) keeps the array bound at least 0 when HisVarCount is -1. In that case
        ' the copy loop below does not run.
        ReDim game.Data.HistoricalUnitObj(thishis).HisVarType(Math.Max(0, game.Data.HistoricalUnitObj(nhis).HisVarCount))
        ReDim game.Data.HistoricalUnitObj(thishis).HisVarValue(Math.Max(0, game.Data.HistoricalUnitObj(nhis).HisVarCount))
        ReDim game.Data.HistoricalUnitObj(thishis).HisVarNato(Math.Max(0, game.Data.HistoricalUnitObj(nhis).HisVarCount))
        ReDim game.Data.HistoricalUnitObj(thishis).HisVarSmall(Math.Max(0, game.Data.HistoricalUnitObj(nhis).HisVarCount))
        For i = 0 To game.Data.HistoricalUnitObj(thishis).HisVarCount
            game.Data.HistoricalUnitObj(thishis).HisVarType(i) = game.Data.HistoricalUnitObj(nhis).HisVarType(i)
            game.Data.HistoricalUnitObj(thishis).HisVarValue(i) = game.Data.HistoricalUnitObj(nhis).HisVarValue(i)
            game.Data.HistoricalUnitObj(thishis).HisVarNato(i) = game.Data.HistoricalUnitObj(nhis).HisVarNato(i)
            game.Data.HistoricalUnitObj(thishis).HisVarSmall(i) = game.Data.HistoricalUnitObj(nhis).HisVarSmall(i)
        Next


        ' Sprites are reloaded last, after the file names above have been replaced.
        game.Data.HistoricalUnitObj(thishis).LoadSprites()

    End Sub


    ''' <summary>
    ''' x, y is the target hex and reg the regime. The method acts only if that hex's owner is reg
    ''' or allied with it. MakeMovePrediction2 receives RuleVar(99) and RuleVar(3) and fills
    ''' game.EditObj.TempValue for the event map, and each hex's AreaCode(slot) is then lowered to
    ''' that value where the value is smaller.
    ''' </summary>
    Public Sub ExecSetSupplyMatrix(ByVal x As Integer, ByVal y As Integer, ByVal slot As Integer, ByVal reg As Integer, ByVal datastring As String)

        Dim tx, ty As Integer
        'Integer only version

        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime, reg, False) Then

            'finds out the distance in movepoints between the area and every possible location it could be deployed from and stores it in tempmatrix
            game.HandyFunctionsObj.MakeMovePrediction2(reg, CInt(game.Data.RuleVar(99)), 99, CInt(game.Data.RuleVar(3)), x, y, game.EditObj.EventMap, True, True, True, True, True, True, False, False, False, False, True, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)

            For tx = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
                For ty = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                    ' Values are only ever lowered: AreaCode 50 with TempValue 12 becomes 12,
                    ' while AreaCode 5 stays 5. A slot first filled with a large value by
                    ' ExecClearMatrix therefore ends up holding the lowest result of every
                    ' prediction run into it.
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(tx, ty).AreaCode(slot) > game.EditObj.TempValue(game.EditObj.EventMap).Value(tx, ty) Then
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(tx, ty).AreaCode(slot) = game.EditObj.TempValue(game.EditObj.EventMap).Value(tx, ty)
                    End If
                Next
            Next
        End If

    End Sub
    ''' <summary>
    ''' Works like ExecSetSupplyMatrix, except that the regime is the owner of hex x, y on map 0 and
    ''' movetype is passed to the prediction. An unowned hex (-1) ends the call, and AreaCode(slot)
    ''' on the event map is again only lowered.
    ''' </summary>
    Public Sub ExecSetMoveMatrix(ByVal x As Integer, ByVal y As Integer, ByVal slot As Integer, ByVal movetype As Integer, ByVal datastring As String)
        Dim setreg As Integer
        Dim tx, ty As Integer
        setreg = game.Data.MapObj(0).HexObj(x, y).Regime
        If setreg = -1 Then Exit Sub
        If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.MapObj(game.EditObj.EventMap).HexObj(x, y).Regime, setreg, False) = True Then
            game.HandyFunctionsObj.MakeMovePrediction2(setreg, movetype, 99, 9999, x, y, game.EditObj.EventMap, True, True, False, True, True, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
            For tx = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
                For ty = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                    If game.Data.MapObj(game.EditObj.EventMap).HexObj(tx, ty).AreaCode(slot) > game.EditObj.TempValue(game.EditObj.EventMap).Value(tx, ty) Then
                        game.Data.MapObj(game.EditObj.EventMap).HexObj(tx, ty).AreaCode(slot) = game.EditObj.TempValue(game.EditObj.EventMap).Value(tx, ty)
                    End If
                Next
            Next
        End If
    End Sub
    ''' <summary>
    ''' Spreads positive AreaCode values in slot outward: each neighbour is raised to one less than
    ''' the hex beside it, and full passes repeat until a pass changes nothing. Example: a lone 3
    ''' surrounded by 0s gives its neighbours 2 and theirs 1. Hexes at 1 would pass on 0, which
    ''' never beats an existing value of 0 or more.
    ''' </summary>
    Public Sub ExecSetMatrix(ByVal slot As Integer, ByVal op As Integer, ByVal disallowsea As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        'Integer only version

        Dim tx, ty, nr, regimefilter, co As Integer
        regimefilter = 1
        Dim tempval, tempval2 As Integer
        ' regimefilter acts as a changed flag: any raise during a pass sets it to 1 and forces
        ' another pass. Raised values stay below the largest starting value and only ever grow, so
        ' the loop ends.
        While regimefilter = 1
            regimefilter = 0
            For tx = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
                For ty = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight

                    tempval = game.Data.MapObj(game.EditObj.EventMap).HexObj(tx, ty).AreaCode(slot)

                    If tempval > 0 Then
                        For nr = 1 To 6
                            Dim tc As Coordinate
                            tc = game.HandyFunctionsObj.HexNeighbour(tx, ty, 0, nr)
                            If tc.onmap Then
                                ' With disallowsea at 0 or less every neighbour qualifies.
                                ' Otherwise sea neighbours are not raised.
                                If (disallowsea <= 0) Or (game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(tc.x, tc.y).LandscapeType).IsSea = False) Then
                                    tempval2 = game.Data.MapObj(game.EditObj.EventMap).HexObj(tc.x, tc.y).AreaCode(slot)
                                    'op = 0 (given that only one op is implemented in this version)

                                    co = tempval
                                    co -= 1

                                    If co > tempval2 Then
                                        game.Data.MapObj(game.EditObj.EventMap).HexObj(tc.x, tc.y).AreaCode(slot) = co
                                        regimefilter = 1
                                    End If
                                End If
                            End If
                        Next
                    End If

                Next
            Next
        End While
    End Sub
    ''' <summary>
    ''' Sets AreaCode(slot) to v on every hex of the event map, giving a uniform starting value for
    ''' the matrix methods above.
    ''' </summary>
    Public Sub ExecClearMatrix(ByVal slot As Integer, ByVal v As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        'Integer only version
        Dim tx, ty As Integer
        For tx = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For ty = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                game.Data.MapObj(game.EditObj.EventMap).HexObj(tx, ty).AreaCode(slot) = v
            Next
        Next


    End Sub
    ''' <summary>
    ''' Stores reg2 as the UberRegime of regime reg.
    ''' </summary>
    Public Sub ExecSetUnterRegime(ByVal reg As Integer, ByVal reg2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        'Set a regimes unter regime
        game.Data.RegimeObj(reg).UberRegime = reg2
    End Sub
    ''' <summary>
    ''' Records x, y and the current event map in EditObj's AreaX, AreaY and AreaMap.
    ''' </summary>
    Public Sub ExecSetCardXY(ByVal x As Integer, ByVal y As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        game.EditObj.AreaX = x
        game.EditObj.AreaY = y
        game.EditObj.AreaMap = game.EditObj.EventMap
    End Sub
    ''' <summary>
    ''' Resets both label texts and types, plus the small label and its type, on every hex of the
    ''' event map.
    ''' </summary>
    Public Sub ExecClearAllLabels(ByVal x As Integer, ByVal y As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)
        Dim tx, ty As Integer
        For tx = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For ty = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                game.Data.MapObj(game.EditObj.EventMap).HexObj(tx, ty).LabelText1 = ""
                game.Data.MapObj(game.EditObj.EventMap).HexObj(tx, ty).LabelText2 = ""
                game.Data.MapObj(game.EditObj.EventMap).HexObj(tx, ty).LabelType1 = 0
                game.Data.MapObj(game.EditObj.EventMap).HexObj(tx, ty).LabelType2 = 0
                game.Data.MapObj(game.EditObj.EventMap).HexObj(tx, ty).SmallLabel = ""
                game.Data.MapObj(game.EditObj.EventMap).HexObj(tx, ty).SmallLabelType = 0
            Next
        Next
    End Sub
    ''' <summary>
    ''' dat1 filters by SpecialType and dat2 by SpecialSprite, -1 meaning any, and matching hexes
    ''' have both set to -1. Example: dat1 = 4 with dat2 = -1 clears every hex with SpecialType 4
    ''' whatever its sprite, while dat1 = dat2 = -1 clears all hexes.
    ''' </summary>
    Public Sub ExecClearSpecialTypes(ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal dat4 As Integer, ByVal datastring As String)

        Dim tx As Integer
        Dim ty As Integer
        Dim tSpecialType As Integer
        Dim tSpecialSprite As Integer


        For tx = 0 To game.Data.MapObj(game.EditObj.EventMap).MapWidth
            For ty = 0 To game.Data.MapObj(game.EditObj.EventMap).MapHeight
                tSpecialType = game.Data.MapObj(game.EditObj.EventMap).HexObj(tx, ty).SpecialType
                tSpecialSprite = game.Data.MapObj(game.EditObj.EventMap).HexObj(tx, ty).SpecialSprite


                If (dat1 = -1 Or tSpecialType = dat1) AndAlso (dat2 = -1 Or tSpecialSprite = dat2) Then
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(tx, ty).SpecialType = -1
                    game.Data.MapObj(game.EditObj.EventMap).HexObj(tx, ty).SpecialSprite = -1
                End If
            Next
        Next

    End Sub
End Class
