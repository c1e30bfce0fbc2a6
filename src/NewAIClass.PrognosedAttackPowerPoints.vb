' Estimates how much land or air attack power can be brought against a single hex, either by the
' AI's own operation group (OpGroup) or by enemy units, and how crowded that attack would be.
' Own-side land estimates start from units' planned positions (TempX/TempY, TempSlot,
' TempCategory) and the MoveMatrix tables. Enemy estimates read EnemyMatrix. Real estimates use
' current unit positions and full AP instead. Before calling the concentric-bonus and max-stack
' prognosis helpers, which take no hex or unit argument, each estimator writes the target hex and
' the participating unit list into game.EditObj. The enemy path also writes TempX/TempY into enemy
' units, and the UseTempCoord path reads those values back later. The role-percent,
' reinforcement-percent and slowest-air-speed helpers turn a unit's subformations into the weights
' and per-hex costs these estimates use.
Partial Public Class NewAIClass



    ''' <summary>
    ''' Returns the enemy land power expected to reach hex (x,y). With UseTempCoord it counts enemy
    ''' units whose recorded TempX/TempY lies next to the hex. Otherwise it walks every EnemyMatrix
    ''' slot and reduces each unit's power by how far it must travel from its CameFrom hex. The sum
    ''' is then multiplied by the concentric bonus and cut down when the total stack points exceed
    ''' the predicted maximum attack stack. OptimisticStack softens that cut, and
    ''' LeaveFrontLineEmptyPenalty divides the power of units that would step off an enemy
    ''' front-line hex by 3.
    ''' </summary>
    Public Function GetPrognosedEnemyLandAttackPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal UseTempCoord As Boolean = False, Optional ByVal OptimisticStack As Boolean = False, Optional ByVal LeaveFrontLineEmptyPenalty As Boolean = False) As Integer

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim h As Integer
        Dim tempreal As Integer
        Dim range2 As Integer
        Dim tempCoord2 As New Coordinate
        Dim destcoord As Coordinate
        Dim tempcoord3 As New Coordinate
        Dim AttackPower As Integer
        Dim destx As Integer
        Dim desty As Integer
        Dim TotalInAttackStack As Integer
        Dim TempUnitList As New UnitList
        Dim unitpower As Integer

        If x = -1 Or y = -1 Then Return 0
        ' Rejects -1 and any coordinate beyond MapWidth/MapHeight with 0 before EnemyMatrix is
        ' indexed with x,y.
        If x > game.Data.MapObj(0).MapWidth Or y > game.Data.MapObj(0).MapHeight Then Return 0

        Dim ContactArea As Integer

        ContactArea = 0

        If UseTempCoord = True Then

            ' Reuses positions stored by an earlier non-temp pass, so that pass (or other code
            ' that fills TempX/TempY/TempSlot) must have run first.
            For i = 0 To game.Data.UnitCounter

                ' Selects only placed units (PreDef -1) whose regime, as mapped by GetRegime,
                ' differs from the side whose turn it is, and which hold an EnemyMatrix slot in
                ' TempSlot.
                If (game.Data.UnitObj(i).PreDef = -1 AndAlso GetRegime(game.Data.UnitObj(i).Regime) <> GetGameDataTurn) And game.Data.UnitObj(i).TempSlot > -1 Then
                    tempcoord3.x = game.Data.UnitObj(i).TempX
                    tempcoord3.y = game.Data.UnitObj(i).TempY
                    If tempcoord3.x > -1 And tempcoord3.y > -1 Then
                        ' Each of the six neighbours is tested. range2 - 1 (0..5) is handed to
                        ' GetUnitPower as the side the attack comes from, so a unit adjacent on
                        ' several sides is counted once per matching side.
                        For range2 = 1 To 6
                            destcoord = game.HandyFunctionsObj.HexNeighbour(x, y, 0, range2)
                            If destcoord.onmap = True AndAlso tempcoord3.x = destcoord.x And tempcoord3.y = destcoord.y Then
                                ' A unit counts when the matrix cost to the hex does not exceed
                                ' its average readiness plus 30, capped at 120. For example,
                                ' readiness 50 allows a cost up to 80, and readiness 95 still
                                ' allows only 120.
                                If Math.Min(120, game.HandyFunctionsObj.GetAverageRdn(i) + 30) - EnemyMatrix(game.Data.UnitObj(i).TempSlot, x, y) >= 0 Then
                                    unitpower = GetUnitPower(i, True, x, y, range2 - 1, -1, False, 5, False, True, False)
                                    TotalInAttackStack += game.HandyFunctionsObj.GetUnitStackPts(i)
                                    ContactArea += unitpower
                                    TempUnitList.add(i, -1, -1, -1)
                                End If
                            End If
                        Next
                    End If

                End If

            Next
        Else

            ' Matrix slots are numbered from 1, and EnemyMatrixUnit maps each slot to a unit
            ' index.
            For j = 1 To EnemyMatrixCounter

                i = EnemyMatrixUnit(j)
                If Math.Min(120, game.HandyFunctionsObj.GetAverageRdn(i) + 30) - EnemyMatrix(j, x, y) >= 0 Then
                    unitpower = GetUnitPower(i, True, x, y, range2 - 1, -1, False, 5, False, True, False)
                    TotalInAttackStack += game.HandyFunctionsObj.GetUnitStackPts(i)
                    ' Stores the hex the unit would attack from in TempX/TempY. This is the data
                    ' the UseTempCoord branch reads on later calls.
                    game.Data.UnitObj(i).TempX = EnemyMatrixCameFrom(j, x, y).x
                    game.Data.UnitObj(i).TempY = EnemyMatrixCameFrom(j, x, y).y

                    ' A unit that must move before attacking loses power in proportion to the last
                    ' step's matrix cost, plus 30, out of 70.
                    If game.Data.UnitObj(i).TempX <> game.Data.UnitObj(i).X Or game.Data.UnitObj(i).TempY <> game.Data.UnitObj(i).Y Then
                        tempreal = EnemyMatrix(j, x, y) - EnemyMatrix(j, game.Data.UnitObj(i).TempX, game.Data.UnitObj(i).TempY)
                        tempreal += 30
                        ' Example: a final step of cost 10 gives 40, so 700 power becomes 700 -
                        ' CInt(700 * 40 / 70) = 300. A step costing 40 or more gives 70 or above,
                        ' and the unit then contributes nothing.
                        If tempreal > 0 And tempreal < 70 Then
                            unitpower -= CInt(unitpower * (tempreal / 70))
                        Else
                            unitpower = 0
                        End If
                        ' Only applies when the attack-from hex is marked in EnemyFrontlineArea.
                        ' Integer /= rounds the quotient back to an Integer.
                        If LeaveFrontLineEmptyPenalty = True AndAlso EnemyFrontlineArea(game.Data.UnitObj(i).TempX, game.Data.UnitObj(i).TempY) > 0 Then
                            unitpower /= 3
                        End If

                    End If

                    ' Units whose power dropped to 0 are left out of both the sum and the unit
                    ' list, but their stack points were already added above.
                    If unitpower > 0 Then
                        ContactArea += unitpower
                        TempUnitList.add(i, -1, -1, -1)
                    End If

                End If

            Next

        End If

        If ContactArea > 0 Then

            ' The prognosis helpers below receive no hex or units, so the order hex, target hex
            ' and unit list are published through game.EditObj first. TargetX/TargetY are reset to
            ' -1 afterwards, while OrderX/OrderY and TempUnitList stay set.
            game.EditObj.OrderX = x
            game.EditObj.OrderY = y

            game.EditObj.TargetX = x
            game.EditObj.TargetY = y

            game.EditObj.TempUnitList = TempUnitList

            ContactArea *= game.HandyFunctionsObj.GetConcentricBonus2Prognosis(False, False)

            AttackPower = game.HandyFunctionsObj.maxAttackStackPrognosis(False)

            game.EditObj.TargetX = -1
            game.EditObj.TargetY = -1

            ' When the attackers exceed the predicted stack limit, 85% of the power is scaled by
            ' limit/total. Example: power 1000, limit 10, total 20 gives 150 + 0.85 * 500 = 575.
            If TotalInAttackStack > AttackPower Then
                If OptimisticStack = False Then
                    ContactArea = 0.15 * ContactArea + 0.85 * CInt(ContactArea * (AttackPower / TotalInAttackStack))
                Else
                    If TotalInAttackStack > AttackPower Then
                        ' The optimistic weighting keeps 25% unscaled, so the same example gives
                        ' 250 + 0.75 * 500 = 625.
                        ContactArea = 0.25 * ContactArea + 0.75 * CInt(ContactArea * (AttackPower / TotalInAttackStack))
                    End If
                End If
            End If

        End If

        Return ContactArea

    End Function
    ''' <summary>
    ''' Returns only the stack points of the enemy units that could reach hex (x,y), selected like
    ''' the power estimate above. The reach test here is plain readiness against matrix cost,
    ''' without the +30 allowance or the 120 cap. OptimisticStack is accepted but does not change
    ''' the result.
    ''' </summary>
    Public Function GetPrognosedEnemyStackPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal UseTempCoord As Boolean = False, Optional ByVal OptimisticStack As Boolean = False) As Integer

        Dim i As Integer
        Dim j As Integer
        Dim h As Integer
        Dim range2 As Integer
        Dim tempCoord2 As New Coordinate
        Dim destcoord As Coordinate
        Dim tempcoord3 As New Coordinate
        Dim destx As Integer
        Dim desty As Integer
        Dim TotalInAttackStack As Integer
        Dim TempUnitList As New UnitList

        If x = -1 Or y = -1 Then Return 0
        If x > game.Data.MapObj(0).MapWidth Or y > game.Data.MapObj(0).MapHeight Then Return 0

        Dim ContactArea As Integer

        ContactArea = 0

        If UseTempCoord = True Then

            For i = 0 To game.Data.UnitCounter

                If (game.Data.UnitObj(i).PreDef = -1 AndAlso GetRegime(game.Data.UnitObj(i).Regime) <> GetGameDataTurn) And game.Data.UnitObj(i).TempSlot > -1 Then
                    tempcoord3.x = game.Data.UnitObj(i).TempX
                    tempcoord3.y = game.Data.UnitObj(i).TempY
                    If tempcoord3.x > -1 And tempcoord3.y > -1 Then
                        For range2 = 1 To 6
                            destcoord = game.HandyFunctionsObj.HexNeighbour(x, y, 0, range2)
                            If destcoord.onmap = True AndAlso tempcoord3.x = destcoord.x And tempcoord3.y = destcoord.y Then
                                ' Example: readiness 60 admits hexes whose matrix cost is at most
                                ' 60.
                                If game.HandyFunctionsObj.GetAverageRdn(i) - EnemyMatrix(game.Data.UnitObj(i).TempSlot, x, y) >= 0 Then

                                    TotalInAttackStack += game.HandyFunctionsObj.GetUnitStackPts(i)

                                End If
                            End If
                        Next
                    End If

                End If

            Next
        Else

            For j = 1 To EnemyMatrixCounter

                i = EnemyMatrixUnit(j)
                If game.HandyFunctionsObj.GetAverageRdn(i) - EnemyMatrix(j, x, y) >= 0 Then

                    TotalInAttackStack += game.HandyFunctionsObj.GetUnitStackPts(i)

                End If

            Next

        End If

        Return TotalInAttackStack

    End Function
    ''' <summary>
    ''' Returns, as a whole percent, how much of a unit's power points (Qty * PowerPts per
    ''' subformation, indices 0 through SFCount inclusive) serve role rolenr, each weighted by its
    ''' AIRoleScore percentage.
    ''' </summary>
    Public Function GetAIRolePercent(ByVal unr As Integer, ByVal rolenr As Integer) As Integer

        Dim x As Integer
        Dim typescore As Integer
        Dim ptsum As Integer
        Dim sfnr As Integer
        Dim sftypenr As Integer
        Dim multiplier As Integer

        For x = 0 To game.Data.UnitObj(unr).SFCount

            sfnr = game.Data.UnitObj(unr).SFList(x)
            sftypenr = game.Data.SFObj(sfnr).Type

            multiplier = game.Data.SFObj(sfnr).Qty * game.Data.SFTypeObj(sftypenr).PowerPts

            ptsum += multiplier

            ' Example: two subformations of 50 points each, with role scores 100 and 0, give
            ' typescore 50 out of ptsum 100, which is 50%. A score of 60 on the first would give
            ' 30%.
            If game.Data.SFTypeObj(sftypenr).AIRoleScore(rolenr) > 0 Then
                typescore += CInt(game.Data.SFObj(sfnr).Qty * game.Data.SFTypeObj(sftypenr).PowerPts * (game.Data.SFTypeObj(sftypenr).AIRoleScore(rolenr) / 100))
            End If

        Next

        ' A unit with no power points returns 0 instead of dividing by zero.
        If ptsum = 0 Then Return 0

        ' Int truncates, so 2 of 3 points yields 66, not 67.
        Return Int((100 * typescore) / ptsum)

    End Function
    ''' <summary>
    ''' Percent of a unit's power points (Qty * PowerPts) held by subformation types whose
    ''' ReinforcementType equals rolenr. It returns 0 when the unit has no power points, and the
    ''' result is truncated like GetAIRolePercent.
    ''' </summary>
    Public Function GetReinforcementTypePercent(ByVal unr As Integer, ByVal rolenr As Integer) As Integer

        Dim x As Integer
        Dim typescore As Integer
        Dim ptsum As Integer
        Dim sfnr As Integer
        Dim sftypenr As Integer

        For x = 0 To game.Data.UnitObj(unr).SFCount

            sfnr = game.Data.UnitObj(unr).SFList(x)
            sftypenr = game.Data.SFObj(sfnr).Type

            ptsum += game.Data.SFObj(sfnr).Qty * game.Data.SFTypeObj(sftypenr).PowerPts

            If game.Data.SFTypeObj(sftypenr).ReinforcementType = rolenr Then
                typescore += game.Data.SFObj(sfnr).Qty * game.Data.SFTypeObj(sftypenr).PowerPts
            End If

        Next

        If ptsum = 0 Then Return 0

        Return Int((100 * typescore) / ptsum)

    End Function
    ''' <summary>
    ''' Returns the land power the AI's own operation group can bring against hex (x,y) from the
    ''' neighbouring hexes its units plan to stand on. Each unit must pass a readiness test and have
    ''' enough AP to attack after the planned move. The sum is scaled by the concentric and division
    ''' bonuses, then reduced by a stack-limit factor whose harshness depends on
    ''' CorpsTopRatio(OpGroup).
    ''' </summary>
    Public Function GetPrognosedLandAttackPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal AdjustedForAp As Boolean = False, Optional ByVal FullAp As Boolean = False, Optional ByVal ForContainment As Boolean = False) As Integer

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim h As Integer
        Dim tempreal As Single
        Dim range2 As Integer
        Dim tempCoord2 As New Coordinate
        Dim destcoord As Coordinate
        Dim tempcoord3 As New Coordinate
        Dim AttackPower As Integer
        Dim destx As Integer
        Dim desty As Integer
        Dim TotalInAttackStack As Integer
        Dim TempUnitList As New UnitList
        Dim unitpower As Integer
        Dim requiredap As Integer
        Dim availap As Integer
        Dim movecost As Integer
        Dim apratio As Integer

        Dim ContactArea As Integer

        ContactArea = 0


        For h = 1 To 6

            destcoord = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)
            If destcoord.onmap = True Then
                For j = 1 To MoveMatrixCounter
                    i = MoveMatrixUnit(j)
                    ' A unit qualifies only if its planned position (TempX/TempY) is this
                    ' neighbour, it belongs to the attack marker on (x,y), it has a move-matrix
                    ' slot, its TempCategory is 1, it is in OpGroup, and it is not an HQ.
                    If game.Data.UnitObj(i).TempX = destcoord.x And game.Data.UnitObj(i).TempY = destcoord.y AndAlso IsUnitPartOfMarker(i, x, y) And game.Data.UnitObj(i).TempSlot > -1 And
                        game.Data.UnitObj(i).TempCategory = 1 AndAlso game.Data.UnitObj(i).AIGroup = OpGroup AndAlso game.Data.UnitObj(i).IsHQ = False Then

                        Dim tempconservative = game.Data.RegimeObj(GetGameDataTurn).AIConservative
                        ' When rule variable 813 is 0 or 2, the regime's conservatism is ignored
                        ' and treated as 1.
                        If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then tempconservative = 1

                        ' Conservatism 0 lowers the readiness bar to 70 * 0.5 = 35, while 1 or
                        ' more gives 70. Units with SupplyIn 0 pass regardless of readiness.
                        If game.HandyFunctionsObj.GetAverageRdn(i) >= 70 * ((1 + Math.Min(1, tempconservative)) / 2) Or game.Data.UnitObj(i).SupplyIn = 0 Then
                            ' Available AP is the unit's lowest AP minus the matrix cost of
                            ' reaching the neighbour. FullAp instead uses SupplyConsume as the
                            ' budget.
                            If FullAp = False Then
                                availap = game.HandyFunctionsObj.GetLowestAp(i, False) - MoveMatrix(game.Data.UnitObj(i).TempSlot,
                                            destcoord.x, destcoord.y)
                            Else
                                availap = game.Data.UnitObj(i).SupplyConsume
                            End If

                            ' Only the x field of the preview is used, as the AP cost of attacking
                            ' from the neighbour into (x,y).
                            requiredap = game.HandyFunctionsObj.MoveApCostPreview(i, destcoord.x, destcoord.y,
                                        destcoord.x, destcoord.y, 0, x, y, 0, True, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False, 0).x

                            If availap >= requiredap Then

                                unitpower = GetUnitPower(i, True, x, y, h - 1, -1, False, 5, False, False, False)
                                TotalInAttackStack += game.HandyFunctionsObj.GetUnitStackPts(i)

                                ' AP adjustment reserves 25 AP: 100 available AP keeps 75% of the
                                ' power, 50 keeps 50%, and 25 or less keeps none.
                                If AdjustedForAp = True Then
                                    apratio = availap
                                    If apratio <= 25 Then
                                        unitpower = 0
                                    Else
                                        unitpower = unitpower * ((apratio - 25) / apratio)
                                    End If
                                End If

                                ' In containment estimates, a unit that consumes supply but
                                ' receives under a quarter of its requirement has its power
                                ' multiplied by ROLEARMOUR.
                                If ForContainment = True Then
                                    If game.Data.UnitObj(i).SupplyConsume > 0 AndAlso game.Data.UnitObj(i).SupplyIn < (game.Data.UnitObj(i).SupplyInReq * 0.25) Then
                                        unitpower = unitpower * ROLEARMOUR
                                    End If
                                End If

                                ContactArea += unitpower
                                TempUnitList.add(i, -1, -1, -1)
                            End If

                        End If
                    End If
                Next
            End If

        Next

        If ContactArea > 0 Then

            game.EditObj.OrderX = x
            game.EditObj.OrderY = y

            game.EditObj.TargetX = x
            game.EditObj.TargetY = y

            game.EditObj.TempUnitList = TempUnitList

            ' The division bonus is a percentage. For example, a bonus of 20 multiplies the power
            ' by 1.2.
            ContactArea *= game.HandyFunctionsObj.GetConcentricBonus2Prognosis(False, False)
            ContactArea *= (100 + game.HandyFunctionsObj.GetDivBonusForAttackPrognosis(x, y)) / 100


            AttackPower = game.HandyFunctionsObj.maxAttackStackPrognosis(False)

            game.EditObj.TargetX = -1
            game.EditObj.TargetY = -1

            ' Stack points already committed against this hex for the current turn (BattleStack)
            ' count toward the limit as well.
            TotalInAttackStack += game.Data.MapObj(0).HexObj(x, y).BattleStack(game.Data.Turn)

            ' The higher the corps ratio, the more power is kept unscaled. Example: with ratio 5,
            ' power 1000, limit 10 and total 20, the 0.6/0.4 branch gives 600 + 0.4 * 500 = 800.
            ' With ratio 1 it gives 400 + 300 = 700.
            If TotalInAttackStack > AttackPower Then
                If CorpsTopRatio(OpGroup) > 9 Then
                    ContactArea = 0.8 * ContactArea + 0.2 * ContactArea * (AttackPower / TotalInAttackStack)
                ElseIf CorpsTopRatio(OpGroup) > 6 Then
                    ContactArea = 0.7 * ContactArea + 0.3 * ContactArea * (AttackPower / TotalInAttackStack)
                ElseIf CorpsTopRatio(OpGroup) > 4 Then
                    ContactArea = 0.6 * ContactArea + 0.4 * ContactArea * (AttackPower / TotalInAttackStack)
                ElseIf CorpsTopRatio(OpGroup) > 3 Then
                    ContactArea = 0.55 * ContactArea + 0.45 * ContactArea * (AttackPower / TotalInAttackStack)
                ElseIf CorpsTopRatio(OpGroup) > 2 Then
                    ContactArea = 0.5 * ContactArea + 0.5 * ContactArea * (AttackPower / TotalInAttackStack)
                ElseIf CorpsTopRatio(OpGroup) > 1.5 Then
                    ContactArea = 0.45 * ContactArea + 0.55 * ContactArea * (AttackPower / TotalInAttackStack)
                Else
                    ContactArea = 0.4 * ContactArea + 0.6 * ContactArea * (AttackPower / TotalInAttackStack)
                End If
            End If

        End If

        Return ContactArea

    End Function
    ''' <summary>
    ''' Writes a log line naming each own-group unit that would join an attack on (x,y), with its
    ''' remaining AP. It uses the same selection as GetPrognosedLandAttackPowerPointsOn but scans
    ''' every unit instead of the move-matrix list. The power and stack sums are gathered but not
    ''' returned.
    ''' </summary>
    Public Sub GetPrognosedLandUnitOn(ByVal x As Integer, ByVal y As Integer)

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim h As Integer
        Dim tempreal As Single
        Dim range2 As Integer
        Dim tempCoord2 As New Coordinate
        Dim destcoord As Coordinate
        Dim AttackPower As Integer
        Dim destx As Integer
        Dim desty As Integer
        Dim TotalInAttackStack As Integer
        Dim TempUnitList As New UnitList
        Dim unitpower As Integer
        Dim requiredap As Integer
        Dim availap As Integer
        Dim movecost As Integer
        Dim apratio As Integer
        Dim message As String

        message = "PARTICIPANTS: "

        Dim ContactArea As Integer

        For h = 1 To 6

            destcoord = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)
            If destcoord.onmap = True Then
                For j = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(j).PreDef = -1 AndAlso game.Data.UnitObj(j).TempX = destcoord.x And game.Data.UnitObj(j).TempY = destcoord.y AndAlso IsUnitPartOfMarker(j, x, y) And game.Data.UnitObj(j).TempSlot > -1 And
                        game.Data.UnitObj(j).TempCategory = 1 AndAlso game.Data.UnitObj(j).AIGroup = OpGroup AndAlso game.Data.UnitObj(j).IsHQ = False Then

                        Dim tempconservative = game.Data.RegimeObj(GetGameDataTurn).AIConservative
                        If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then tempconservative = 1

                        If game.HandyFunctionsObj.GetAverageRdn(j) >= 70 * ((1 + Math.Min(1, tempconservative)) / 2) Or game.Data.UnitObj(j).SupplyIn = 0 Then
                            ' Requires strictly more available AP than the attack cost, while the
                            ' power estimators accept equality.
                            availap = game.HandyFunctionsObj.GetLowestAp(j, False) - MoveMatrix(game.Data.UnitObj(j).TempSlot,
                                        destcoord.x, destcoord.y)
                            requiredap = game.HandyFunctionsObj.MoveApCostPreview3(j, destcoord.x, destcoord.y, 0, x, y, 0,
                                        True, False, False, False, False, False, False, False, -1, 0, Nothing, 9999, Nothing)

                            If availap > requiredap Then

                                unitpower = GetUnitPower(j, True, x, y, h - 1, -1, False, 5, False, False, False)
                                TotalInAttackStack += game.HandyFunctionsObj.GetUnitStackPts(j)
                                ' Each participant adds "name (ap), " to the message.
                                message &= game.Data.UnitObj(j).Name & " (" & Str(availap) & "ap), "
                                ContactArea += unitpower
                                TempUnitList.add(j, -1, -1, -1)
                            End If

                        End If
                    End If
                Next
            End If

        Next

        ' The message is logged even when no unit qualified, leaving just the "PARTICIPANTS: "
        ' prefix.
        AddLog(message)

    End Sub
    ''' <summary>
    ''' Uses the same participant selection as GetPrognosedLandAttackPowerPointsOn. It returns a
    ''' Coordinate whose x is the total stack points, including those already committed this turn on
    ''' the hex, and whose y is the predicted maximum attack stack. game.EditObj.TargetX/TargetY and
    ''' TempUnitList are left pointing at this hex and unit list.
    ''' </summary>
    Public Function GetPrognosedLandAttackStackOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal AdjustedForAp As Boolean = False, Optional ByVal FullAp As Boolean = False, Optional ByVal ForContainment As Boolean = False) As Coordinate

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim h As Integer
        Dim tempreal As Single
        Dim range2 As Integer
        Dim destcoord As Coordinate
        Dim AttackPower As Integer
        Dim TotalInAttackStack As Integer
        Dim TempUnitList As New UnitList
        Dim unitpower As Integer
        Dim requiredap As Integer
        Dim availap As Integer
        Dim movecost As Integer
        Dim apratio As Integer

        Dim ContactArea As Integer

        For h = 1 To 6

            destcoord = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)
            If destcoord.onmap = True Then
                For j = 0 To game.Data.UnitCounter
                    If game.Data.UnitObj(j).PreDef = -1 AndAlso game.Data.UnitObj(j).TempX = destcoord.x And game.Data.UnitObj(j).TempY = destcoord.y AndAlso IsUnitPartOfMarker(j, x, y) And game.Data.UnitObj(j).TempSlot > -1 And
                        game.Data.UnitObj(j).TempCategory = 1 AndAlso game.Data.UnitObj(j).AIGroup = OpGroup AndAlso game.Data.UnitObj(j).IsHQ = False Then

                        Dim tempconservative = game.Data.RegimeObj(GetGameDataTurn).AIConservative
                        If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then tempconservative = 1

                        If game.HandyFunctionsObj.GetAverageRdn(j) >= 70 * ((1 + Math.Min(1, tempconservative)) / 2) Or game.Data.UnitObj(j).SupplyIn = 0 Then
                            If FullAp = False Then
                                availap = game.HandyFunctionsObj.GetLowestAp(j, False) - MoveMatrix(game.Data.UnitObj(j).TempSlot,
                                            destcoord.x, destcoord.y)
                            Else
                                availap = game.Data.UnitObj(j).SupplyConsume
                            End If
                            requiredap = game.HandyFunctionsObj.MoveApCostPreview(j, destcoord.x, destcoord.y,
                                        destcoord.x, destcoord.y, 0, x, y, 0, True, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False, 0).x

                            If availap >= requiredap Then

                                unitpower = GetUnitPower(j, True, x, y, h - 1, -1, False, 5, False, False, False)
                                TotalInAttackStack += game.HandyFunctionsObj.GetUnitStackPts(j)

                                If AdjustedForAp = True Then
                                    ' Unlike the power estimator, the AP ratio here is the unit's
                                    ' full lowest AP, not the AP left after its planned move.
                                    apratio = game.HandyFunctionsObj.GetLowestAp(j, False)
                                    If apratio <= 25 Then
                                        unitpower = 0
                                    Else
                                        unitpower = unitpower * ((apratio - 25) / apratio)
                                    End If
                                End If

                                If ForContainment = True Then
                                    If game.Data.UnitObj(j).SupplyConsume > 0 AndAlso game.Data.UnitObj(j).SupplyIn < (game.Data.UnitObj(j).SupplyInReq * 0.25) Then
                                        unitpower = unitpower * ROLEARMOUR
                                    End If
                                End If

                                ContactArea += unitpower
                                TempUnitList.add(j, -1, -1, -1)
                            End If

                        End If
                    End If
                Next
            End If

        Next

        game.EditObj.TargetX = x
        game.EditObj.TargetY = y
        game.EditObj.TempUnitList = TempUnitList

        AttackPower = game.HandyFunctionsObj.maxAttackStackPrognosis(False)
        TotalInAttackStack += game.Data.MapObj(0).HexObj(x, y).BattleStack(game.Data.Turn)

        ' destcoord is reused only as a pair carrier. Its x and y hold stack values, not map
        ' coordinates.
        destcoord.x = TotalInAttackStack
        destcoord.y = AttackPower

        Return destcoord


    End Function
    ''' <summary>
    ''' Estimates the air power OpGroup can strike hex (x,y) with. Each air unit (TempCategory 3) in
    ''' the move matrix must have enough air AP to fly from its planned base to the target after the
    ''' cost of re-basing. The sum is reduced by the air stack rule and, where FighterMatrix marks
    ''' the hex, by the ratio of fighter power to bomber power.
    ''' </summary>
    Public Function GetPrognosedAirAttackPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal AdjustedForAp As Boolean = False, Optional ByVal FullAp As Boolean = False, Optional ByVal ForContainment As Boolean = False) As Integer

        Dim i As Integer
        Dim j As Integer
        Dim h As Integer
        Dim range2 As Integer
        Dim TotalInAttackStack As Integer
        Dim TempUnitList As New UnitList
        Dim unitpower As Integer
        Dim requiredap As Integer
        Dim availap As Integer
        Dim movecost As Integer
        Dim apratio As Integer

        Dim CurrentDefence As Integer
        Dim ContactArea As Integer
        Dim availairap As Integer
        Dim ContactAreaFighter As Integer
        Dim ContactAreaTBomber As Integer
        Dim ContactAreaSBomber As Integer

        ContactArea = 0


        For i = 1 To MoveMatrixCounter
            j = MoveMatrixUnit(i)
            If game.Data.UnitObj(j).TempCategory = 3 AndAlso IsUnitPartOfMarker(j, x, y) AndAlso
                game.Data.UnitObj(j).TempSlot > -1 AndAlso game.Data.UnitObj(j).TempCategory = 3 AndAlso game.Data.UnitObj(j).AIGroup = OpGroup Then

                Dim tempconservative = game.Data.RegimeObj(GetGameDataTurn).AIConservative
                If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then tempconservative = 1

                ' Air readiness threshold: conservatism 0 gives 80 * 2/3, about 53.3, and 1 or
                ' more gives 80.
                If game.HandyFunctionsObj.GetAverageAirRdn(j, False) >= 80 * ((2 + Math.Min(1, tempconservative)) / 3) Then
                    If FullAp = False Then
                        ' The cost of moving from the current hex to the planned base
                        ' (TempX/TempY) is the hex distance times the costliest per-hex air move
                        ' cost. It is charged first, so only the remainder counts toward the
                        ' strike.
                        movecost = game.HandyFunctionsObj.Distance(game.Data.UnitObj(j).TempX, game.Data.UnitObj(j).TempY, 0,
                                    game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y, 0, 9999) * GetSlowestAirSpeed(j)
                        availap = game.HandyFunctionsObj.GetLowestAirAp(j) - movecost
                    Else
                        availap = game.Data.UnitObj(j).SupplyConsume
                    End If
                    ' The strike range is measured from the planned base to the target hex.
                    movecost = game.HandyFunctionsObj.Distance(game.Data.UnitObj(j).TempX, game.Data.UnitObj(j).TempY, 0,
                                x, y, 0, 9999) * GetSlowestAirSpeed(j)

                    If availap >= movecost Then

                        unitpower = GetUnitPower(j, True, x, y, -1, -1, True, 2, False, False, False)

                        ' Splits each unit's power by its role percentages. Fighter share feeds
                        ' ContactAreaFighter, and the tactical and strategic bomber shares both
                        ' add into ContactAreaTBomber.
                        ContactAreaFighter += CInt(unitpower * (GetAIRolePercent(j, ROLEFIGHTER) / 100))
                        ContactAreaTBomber += CInt(unitpower * (GetAIRolePercent(j, ROLETACTICALBOMBER) / 100))
                        ContactAreaTBomber += CInt(unitpower * (GetAIRolePercent(j, ROLESTRATEGICBOMBER) / 100))

                        If AdjustedForAp = True Then
                            apratio = game.HandyFunctionsObj.GetLowestAirAp(j)
                            ' Here ROLEARMOUR is the AP reserve. Power is scaled by (ap -
                            ' ROLEARMOUR) / ap and drops to 0 at or below it.
                            If apratio <= ROLEARMOUR Then
                                unitpower = 0
                            Else
                                unitpower = unitpower * ((apratio - ROLEARMOUR) / apratio)
                            End If
                        End If
                        TotalInAttackStack += game.HandyFunctionsObj.GetUnitairStackPts(j)
                        ContactArea += unitpower

                        TempUnitList.add(j, -1, -1, -1)
                    End If
                End If
            End If
        Next

        game.EditObj.TempUnitList = TempUnitList

        i = GetCurrentDefendingPowerPointsOn(x, y, False, False, False)
        CurrentDefence = i

        If ContactArea > 0 And TotalInAttackStack > 0 Then
            ' When rule variable 833 is positive, rule variable 834 is the air stack limit, and
            ' air stack already committed on the hex this turn counts toward it. Example: limit 10
            ' and total 20 keep 0.3 + 0.7 * 0.5 = 65% of the power.
            If game.Data.RuleVar(833) > 0 Then
                Dim AttackUnit As Integer = game.Data.RuleVar(834)


                TotalInAttackStack += game.Data.MapObj(0).HexObj(x, y).BattleStackAir(game.Data.Turn)

                If TotalInAttackStack > AttackUnit Then
                    ContactArea = 0.3 * ContactArea + 0.7 * ContactArea * (AttackUnit / TotalInAttackStack)
                End If
            End If

        End If

        If ContactAreaTBomber > 0 AndAlso FighterMatrix(x, y) > 0 Then
            ' Example: fighter share 300 against bomber share 600 halves the power. Once fighters
            ' match or exceed bombers the factor is capped at 1.
            ContactArea *= Math.Min(1, ContactAreaFighter / ContactAreaTBomber)
        End If

        Return ContactArea

    End Function
    ''' <summary>
    ''' Selects own-group air units like the air power estimate, but with a fixed readiness floor of
    ''' 66. It returns the fighter-role share of their power (ContactAreaFighter). With Prognosis,
    ''' ranges are measured from the planned base after paying the re-basing cost. Without it, they
    ''' are measured from the current position with full air AP.
    ''' </summary>
    Public Function GetPrognosedorRealFighterPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal AdjustedForAp As Boolean = False, Optional ByVal FullAp As Boolean = False, Optional ByVal ForContainment As Boolean = False, Optional ByVal Prognosis As Boolean = True) As Integer

        Dim i As Integer
        Dim h As Integer
        Dim range2 As Integer
        Dim TotalInAttackStack As Integer
        Dim TempUnitList As New UnitList
        Dim unitpower As Integer
        Dim requiredap As Integer
        Dim availap As Integer
        Dim movecost As Integer
        Dim apratio As Integer

        Dim CurrentDefence As Integer
        Dim availairap As Integer
        Dim ContactAreaFighter As Integer
        Dim ContactAreaTBomber As Integer
        Dim ContactAreaSBomber As Integer

        Dim ContactArea As Integer

        ContactArea = 0

        For i = 1 To MoveMatrixCounter
            Dim Unit As Integer
            Unit = MoveMatrixUnit(i)
            If game.Data.UnitObj(Unit).TempCategory = 3 AndAlso IsUnitPartOfMarker(Unit, x, y) AndAlso
                game.Data.UnitObj(Unit).TempSlot > -1 AndAlso game.Data.UnitObj(Unit).TempCategory = 3 AndAlso
                game.Data.UnitObj(Unit).AIGroup = OpGroup AndAlso game.HandyFunctionsObj.GetAverageAirRdn(Unit, False) >= 66 Then
                ' FullAp replaces the AP budget with SupplyConsume in both modes. Only the
                ' distance used for movecost still depends on Prognosis.
                If FullAp = False Then

                    If Prognosis = True Then
                        movecost = game.HandyFunctionsObj.Distance(game.Data.UnitObj(Unit).TempX, game.Data.UnitObj(Unit).TempY, 0,
                                game.Data.UnitObj(Unit).X, game.Data.UnitObj(Unit).Y, 0, 9999) * GetSlowestAirSpeed(Unit)
                        availap = game.HandyFunctionsObj.GetLowestAirAp(Unit) - movecost
                    Else
                        availap = game.HandyFunctionsObj.GetLowestAirAp(Unit)
                    End If
                Else
                    availap = game.Data.UnitObj(Unit).SupplyConsume
                End If

                If Prognosis = True Then
                    movecost = game.HandyFunctionsObj.Distance(game.Data.UnitObj(Unit).TempX, game.Data.UnitObj(Unit).TempY, 0,
                            x, y, 0, 9999) * GetSlowestAirSpeed(Unit)
                Else
                    movecost = game.HandyFunctionsObj.Distance(game.Data.UnitObj(Unit).X, game.Data.UnitObj(Unit).Y, 0,
                            x, y, 0, 9999) * GetSlowestAirSpeed(Unit)
                End If

                If availap >= movecost Then

                    unitpower = GetUnitPower(Unit, True, x, y, -1, -1, True, 5, False, False, False)

                    If AdjustedForAp = True Then
                        apratio = game.HandyFunctionsObj.GetLowestAirAp(Unit)
                        If apratio <= ROLEARMOUR Then
                            unitpower = 0
                        Else
                            unitpower = unitpower * ((apratio - ROLEARMOUR) / apratio)
                        End If
                    End If

                    ContactAreaFighter += CInt(unitpower * (GetAIRolePercent(Unit, ROLEFIGHTER) / 100))
                    ContactAreaTBomber += CInt(unitpower * (GetAIRolePercent(Unit, ROLETACTICALBOMBER) / 100))
                    ContactAreaTBomber += CInt(unitpower * (GetAIRolePercent(Unit, ROLESTRATEGICBOMBER) / 100))

                    TotalInAttackStack += game.HandyFunctionsObj.GetUnitairStackPts(Unit)
                    ContactArea += unitpower

                    TempUnitList.add(Unit, -1, -1, -1)
                End If
            End If
        Next

        i = GetCurrentDefendingPowerPointsOn(x, y, False, False, False)
        CurrentDefence = i

        ' When defence exceeds the gathered power, 75% of it is scaled by power/defence. Example:
        ' power 100 against defence 400 gives 25 + 75 * 0.25, rounded to 44.
        If CurrentDefence > ContactArea AndAlso ContactArea > 0 Then
            ContactArea = ContactArea * 0.25 + ContactArea * 0.75 * (ContactArea / CurrentDefence)
        End If

        ' Bombers outnumbering fighters scale ContactArea by fighter/bomber share, capped at 1.
        If ContactAreaTBomber > 0 Then
            ContactArea *= Math.Min(1, ContactAreaFighter / ContactAreaTBomber)
        End If


        ' The value returned is the summed fighter share, which already includes the AP adjustment
        ' but none of the ContactArea adjustments above.
        Return ContactAreaFighter

    End Function
    ''' <summary>
    ''' Sums the air power of OpGroup units that can reach hex (x,y) right now, using their current
    ''' positions and lowest air AP (or SupplyConsume with FullAp). Units are found by scanning all
    ''' units, not the move matrix. It returns 0 when x or y is negative, and unlike the prognosis
    ''' it applies no stack or fighter scaling.
    ''' </summary>
    Public Function GetRealAirAttackPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal AdjustedForAp As Boolean = False, Optional ByVal FullAp As Boolean = False, Optional ByVal ForContainment As Boolean = False) As Integer

        Dim i As Integer
        Dim tempreal As Single
        Dim destx As Integer
        Dim desty As Integer
        Dim TotalInAttackStack As Integer
        Dim TempUnitList As New UnitList
        Dim unitpower As Integer
        Dim requiredap As Integer
        Dim availap As Integer
        Dim movecost As Integer
        Dim apratio As Integer

        Dim CurrentDefence As Integer
        Dim ContactArea As Integer
        Dim availairap As Integer

        ContactArea = 0

        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).PreDef = -1 AndAlso IsUnitPartOfMarker(i, x, y) And game.Data.UnitObj(i).TempSlot > -1 AndAlso
                game.Data.UnitObj(i).TempCategory = 3 AndAlso game.Data.UnitObj(i).AIGroup = OpGroup Then

                Dim tempconservative = game.Data.RegimeObj(GetGameDataTurn).AIConservative
                If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then tempconservative = 1

                If game.HandyFunctionsObj.GetAverageAirRdn(i, False) >= 80 * ((2 + Math.Min(1, tempconservative)) / 3) Then
                    If FullAp = False Then
                        availap = game.HandyFunctionsObj.GetLowestAirAp(i)
                    Else
                        availap = game.Data.UnitObj(i).SupplyConsume
                    End If

                    ' Range is the hex distance from the unit's current hex to the target, times
                    ' its costliest per-hex air move cost.
                    movecost = game.HandyFunctionsObj.Distance(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y, 0,
                            x, y, 0, 9999) * GetSlowestAirSpeed(i)

                    If availap >= movecost Then
                        unitpower = GetUnitPower(i, True, x, y, -1, -1, False, 2, False, False, False)

                        If AdjustedForAp = True Then
                            apratio = game.HandyFunctionsObj.GetLowestAirAp(i)
                            If apratio <= ROLEARMOUR Then
                                unitpower = 0
                            Else
                                unitpower = unitpower * ((apratio - ROLEARMOUR) / apratio)
                            End If
                        End If

                        ContactArea += unitpower
                        TempUnitList.add(i, -1, -1, -1)

                    End If

                End If
            End If
        Next

        ' The coordinate check comes after the unit loop, so a -1 hex still scans every unit
        ' before returning 0.
        If x > -1 And y > -1 Then
            i = GetCurrentDefendingPowerPointsOn(x, y, False, False, False)
            CurrentDefence = i
        Else
            Return 0
        End If


        Return ContactArea

    End Function
    ''' <summary>
    ''' Returns the highest per-hex move cost among a unit's air subformations (Theater 2): the
    ''' open-terrain cost of landscape type 0 for their move type, scaled by that type's percentage
    ''' penalty. It returns 999 when the unit has none, which makes any distance unaffordable for
    ''' the callers.
    ''' </summary>
    Public Function GetSlowestAirSpeed(ByVal unr As Integer) As Integer

        Dim j As Integer
        Dim sftypenr As Integer
        Dim slowest As Integer = -1
        Dim tempnum As Integer

        For j = 0 To game.Data.UnitObj(unr).SFCount

            sftypenr = game.Data.SFObj(game.Data.UnitObj(unr).SFList(j)).Type

            If game.Data.SFTypeObj(sftypenr).Theater = 2 Then

                ' Example: a base cost of 10 with a penalty of 150 gives 10 * 1.5 = 15. The result
                ' is rounded into an Integer.
                tempnum = game.Data.LandscapeTypeObj(0).MoveCost(game.Data.SFTypeObj(sftypenr).MoveType) *
                    (game.Data.MoveTypePenalty(game.Data.SFTypeObj(sftypenr).MoveType) / 100)
                If tempnum > slowest Then slowest = tempnum

            End If

        Next

        If slowest = -1 Then GetSlowestAirSpeed = 999 Else GetSlowestAirSpeed = slowest

    End Function
    ''' <summary>
    ''' Estimates the land power OpGroup can attack hex (x,y) with from units already standing on
    ''' its neighbours, using their current lowest AP. The sum goes through the non-prognosis
    ''' concentric, division-bonus and max-stack helpers, with a fixed 0.3/0.7 stack cut.
    ''' </summary>
    Public Function GetRealLandAttackPowerPointsOn(ByVal x As Integer, ByVal y As Integer, Optional ByVal adjustedforap As Boolean = False) As Integer

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim h As Integer
        Dim tempreal As Single
        Dim range2 As Integer
        Dim tempCoord2 As New Coordinate
        Dim destcoord As Coordinate
        Dim destx As Integer
        Dim desty As Integer
        Dim TotalInAttackStack As Integer
        Dim TempUnitList As New UnitList
        Dim unitpower As Integer
        Dim requiredap As Integer
        Dim availap As Integer
        Dim movecost As Integer
        Dim apratio As Integer

        Dim ContactArea As Integer

        ContactArea = 0

        TempUnitList = New UnitList

        For h = 1 To 6

            destcoord = game.HandyFunctionsObj.HexNeighbour(x, y, 0, h)
            If destcoord.onmap = True Then
                For j = 1 To MoveMatrixCounter
                    i = MoveMatrixUnit(j)
                    ' Filters on the unit's actual X/Y rather than its planned position, and skips
                    ' any -1 entries in MoveMatrixUnit.
                    If i > -1 AndAlso game.Data.UnitObj(i).X = destcoord.x And game.Data.UnitObj(i).Y = destcoord.y AndAlso IsUnitPartOfMarker(i, x, y) And
                        game.Data.UnitObj(i).IsHQ = False AndAlso game.Data.UnitObj(i).AIGroup = OpGroup And game.Data.UnitObj(i).TempCategory = 1 Then

                        Dim tempconservative = game.Data.RegimeObj(GetGameDataTurn).AIConservative
                        If game.Data.RuleVar(813) = 0 Or game.Data.RuleVar(813) = 2 Then tempconservative = 1

                        If game.HandyFunctionsObj.GetAverageRdn(i) >= 70 * ((1 + Math.Min(1, tempconservative)) / 2) Or game.Data.UnitObj(i).SupplyIn = 0 Then

                            ' The unit must afford the attack from its current hex with its whole
                            ' lowest AP. No move cost is subtracted.
                            If game.HandyFunctionsObj.GetLowestAp(i, False) >= game.HandyFunctionsObj.MoveApCostPreview(i, destcoord.x, destcoord.y,
                                        destcoord.x, destcoord.y, 0, x, y, 0, True, False, False, False, False, False, False, False, -1, 0, 0, False, 0, -1, False, 0).x Then

                                TempUnitList.add(i, -1, -1, -1)
                                unitpower = GetUnitPower(i, True, x, y, h - 1, -1, False, 5, False, False, False)

                                If adjustedforap = True Then
                                    apratio = game.HandyFunctionsObj.GetLowestAp(i, False)
                                    If apratio <= 25 Then
                                        unitpower = 0
                                    Else
                                        unitpower = unitpower * ((apratio - 25) / apratio)
                                    End If
                                End If

                                ContactArea += unitpower

                            End If

                        End If
                    End If
                Next
            End If

        Next

        If ContactArea > 0 Then

            game.EditObj.OrderX = x
            game.EditObj.OrderY = y

            game.EditObj.TargetX = x
            game.EditObj.TargetY = y

            game.EditObj.TempUnitList = TempUnitList

            ' As in the prognosis, EditObj is primed with the hex and unit list first, so these
            ' real-value helpers see the same attack.
            ContactArea *= game.HandyFunctionsObj.GetConcentricBonus2()
            ContactArea *= (100 + game.HandyFunctionsObj.GetDivBonusForAttack(x, y, 0)) / 100

            Dim AttackPower As Integer = game.HandyFunctionsObj.maxAttackStack()

            game.EditObj.TargetX = -1
            game.EditObj.TargetY = -1

            TotalInAttackStack += game.Data.MapObj(0).HexObj(x, y).BattleStack(game.Data.Turn)

            If TotalInAttackStack > AttackPower Then
                ' Example: power 1000, limit 10 and total 20 give 300 + 0.7 * 500 = 650.
                ContactArea = 0.3 * ContactArea + 0.7 * ContactArea * (AttackPower / TotalInAttackStack)
            End If

        End If

        Return ContactArea

    End Function

End Class
