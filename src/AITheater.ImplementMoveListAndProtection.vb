' Turns the AI's planned move list into updated troop-strength and ownership matrices for the
' theater, derives per-unit offensive and defensive modifiers, regrows hex ownership outward from
' anchored hexes, and sorts units by whether they need or give protection. ImplementMoveList reads
' MoveList and front.units, plus the per-front-unit MoveCostMove and MoveFromMove matrices, and
' writes into allTroops and Owner. Those matrices use matrix coordinates: the column comes from
' GetMatrixX, the row is map y minus Top, and both are bounded by Width and Height. ResetOwner
' rewrites whichever ownership and troop matrices it is handed, in place. The modifier functions
' and the protection predicates only read game and front data and return a value.
Partial Public Class AITheater

#Region "Generate Offensive/Defensive Value"

    Public Sub ImplementMoveList()
        ' Scratch values for both passes; el serves first as a reach flag and later as a loop
        ' counter, and m is the front.units index (also indexing MoveCostMove and MoveFromMove) in
        ' the first pass but the MoveList index in the second.
        Dim i, j As Integer, m, y, x As Integer
        Dim a As Boolean
        Dim aiid As Integer, unr As Integer
        Dim tAIMove As AIMove
        Dim targetUnitPower As Integer, targetUnitPowerAtTarget As Integer
        Dim el As Integer

        Dim xy As Coordinate
        Dim xMI, yMI As Integer
        Dim pathX, pathY As Integer
        Dim mcis As Boolean
        ' First pass: for each planned move of a ground unit that sits inside the matrix and can
        ' reach its destination this turn, strength in allTroops shifts from origin to destination
        ' and the route is marked in Owner.
        For i = 0 To MoveList.Counter
            m = -1
            y = -1

            tAIMove = MoveList.Move(i)
            a = False
            ' a turns True when a later MoveList entry belongs to the same unit and both
            ' destinations are on the map. Only the last such entry for a unit moves strength in
            ' allTroops, so a unit with several moves is not counted twice. Path marking still
            ' runs for every entry.
            For j = i + 1 To MoveList.Counter
                If MoveList.Move(j).UnitAIid = tAIMove.UnitAIid AndAlso (MoveList.Move(j).MoveTo.onMap And tAIMove.MoveTo.onMap) Then
                    unr = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(j).UnitAIid)
                    a = True
                    If ai.game.Data.MapObj(0).HexObj(ai.game.Data.UnitObj(unr).x, ai.game.Data.UnitObj(unr).y).UnitCounter = 0 Then
                        a = a
                    End If
                End If
            Next

            ' m ends as the last front.units index carrying this unit's AIid, or -1 when the unit
            ' is not on this front; such moves are skipped.
            For j = 0 To front.units.counter
                If front.units.AIid(j) = MoveList.Move(i).UnitAIid Then
                    m = j
                End If
            Next

            If Not IsNothing(tAIMove.MoveTo) And m > -1 Then
                If tAIMove.MoveTo.onMap Then

                    unr = ai.game.HandyFunctionsObj.GetUnitByAIid(tAIMove.UnitAIid)
                    ' xMI and yMI are the unit's current hex in matrix coordinates; the bound
                    ' checks below keep the writes to this cell inside the matrix.
                    xMI = GetMatrixX(ai.game.Data.UnitObj(unr).x)
                    yMI = ai.game.Data.UnitObj(unr).y - Top
                    ' Air moves are not applied to the ground matrices.
                    If unr > -1 And Not tAIMove.IsAir Then
                        If xMI <= Width And yMI <= Height Then
                            If xMI >= 0 And yMI >= 0 Then

                                ' A move whose destination is the unit's own hex changes nothing
                                ' and is skipped.
                                If Not (xMI = GetMatrixX(tAIMove.MoveTo.x) And yMI = tAIMove.MoveTo.y - Top) Then

                                    ' el is set to 1 only when the destination lies inside the
                                    ' matrix and the unit's lowest AP covers the front's move cost
                                    ' to it. For example, a lowest AP of 10 against a cost of 12
                                    ' leaves el at 0, and the move is ignored here.
                                    el = 0
                                    If m > -1 Then
                                        If GetMatrixX(tAIMove.MoveTo.x) >= 0 And GetMatrixX(tAIMove.MoveTo.x) <= Width Then
                                            If tAIMove.MoveTo.y - Top >= 0 And tAIMove.MoveTo.y - Top <= Height Then
                                                If ai.game.HandyFunctionsObj.GetLowestAp(unr, False) >= MoveCostMove(m).Value(GetMatrixX(tAIMove.MoveTo.x), tAIMove.MoveTo.y - Top) Then
                                                    el = 1

                                                End If
                                            End If
                                        End If
                                    End If


                                    If el = 1 Then

                                        targetUnitPower = ai.game.Data.UnitObj(unr).TempUnitPowerWithoutMatrixAbs

                                        ' targetUnitPowerAtTarget totals the strength that will
                                        ' still be on the origin hex after all planned moves. It
                                        ' counts units already there that have no on-map move
                                        ' elsewhere, plus other units moving into the hex.
                                        targetUnitPowerAtTarget = 0
                                        For el = 0 To ai.game.Data.MapObj(0).HexObj(ai.game.Data.UnitObj(unr).x, ai.game.Data.UnitObj(unr).y).UnitCounter
                                            aiid = ai.game.Data.MapObj(0).HexObj(ai.game.Data.UnitObj(unr).x, ai.game.Data.UnitObj(unr).y).UnitList(el)
                                            mcis = True

                                            ' A unit on the hex counts as staying unless some move
                                            ' for it goes to an on-map hex other than this one; a
                                            ' move back onto this hex keeps it counted. UnitList
                                            ' entries are compared with the unit numbers
                                            ' GetUnitByAIid returns.
                                            For j = 0 To MoveList.Counter
                                                If aiid = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(j).UnitAIid) Then
                                                    If MoveList.Move(j).MoveTo.onMap Then
                                                        If Not (MoveList.Move(j).MoveTo.x = GetRealX(xMI) And MoveList.Move(j).MoveTo.y = yMI + Top) Then
                                                            mcis = False
                                                        End If
                                                    End If
                                                End If
                                            Next
                                            If mcis Then
                                                targetUnitPowerAtTarget += ai.game.Data.UnitObj(aiid).TempUnitPowerWithoutMatrixAbs
                                            End If
                                        Next

                                        ' Adds each other unit whose move ends on the origin hex,
                                        ' unless a later entry for that same unit sends it
                                        ' elsewhere, so a unit's last listed move decides where
                                        ' its strength is counted.
                                        For j = 0 To MoveList.Counter
                                            mcis = False
                                            aiid = ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(j).UnitAIid)
                                            If MoveList.Move(j).MoveTo.onMap Then
                                                If unr <> aiid Then
                                                    If MoveList.Move(j).MoveTo.x = GetRealX(xMI) And MoveList.Move(j).MoveTo.y = yMI + Top Then
                                                        Dim bcis As Boolean = False
                                                        For el = j + 1 To MoveList.Counter
                                                            If ai.game.HandyFunctionsObj.GetUnitByAIid(MoveList.Move(el).UnitAIid) = aiid Then
                                                                If Not (MoveList.Move(el).MoveTo.x = GetRealX(xMI) And MoveList.Move(el).MoveTo.y = yMI + Top) Then
                                                                    bcis = True
                                                                End If
                                                            End If
                                                        Next
                                                        If Not bcis Then
                                                            mcis = True
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            If mcis Then
                                                targetUnitPowerAtTarget += ai.game.Data.UnitObj(aiid).TempUnitPowerWithoutMatrixAbs

                                            End If
                                        Next

                                        ' The origin cell loses the unit's strength, is then
                                        ' capped at the strength computed to remain, and is
                                        ' floored at 0. For example, cell 500, unit 300 and
                                        ' remaining 150 gives 200, which is capped to 150.
                                        If Not a Then
                                            If tAIMove.finalTo.onMap Then

                                                allTroops.Value(xMI, yMI) -= targetUnitPower
                                                If allTroops.Value(xMI, yMI) > targetUnitPowerAtTarget Then
                                                    allTroops.Value(xMI, yMI) = targetUnitPowerAtTarget
                                                End If
                                                If allTroops.Value(xMI, yMI) < 0 Then
                                                    allTroops.Value(xMI, yMI) = 0
                                                End If

                                                ' When a further final destination exists, the
                                                ' strength is split evenly between the intermediate
                                                ' MoveTo hex and finalTo. CInt rounds halves to
                                                ' even, so a strength of 5 adds 2 to each cell.
                                                allTroops.Value(GetMatrixX(tAIMove.MoveTo.x), tAIMove.MoveTo.y - Top) += CInt(targetUnitPower / 2)
                                                allTroops.Value(GetMatrixX(tAIMove.finalTo.x), tAIMove.finalTo.y - Top) += CInt(targetUnitPower / 2)
                                            Else
                                                ' For a single-step move, the full strength goes to
                                                ' MoveTo after the same subtract, cap and floor on
                                                ' the origin cell.
                                                allTroops.Value(xMI, yMI) -= targetUnitPower
                                                If allTroops.Value(xMI, yMI) > targetUnitPowerAtTarget Then
                                                    allTroops.Value(xMI, yMI) = targetUnitPowerAtTarget
                                                End If
                                                If allTroops.Value(xMI, yMI) < 0 Then
                                                    allTroops.Value(xMI, yMI) = 0
                                                End If
                                                allTroops.Value(GetMatrixX(tAIMove.MoveTo.x), tAIMove.MoveTo.y - Top) += targetUnitPower
                                            End If

                                        End If
                                        ' Path marking starts at finalTo when that is on the map,
                                        ' otherwise at MoveTo.
                                        xy.x = GetMatrixX(tAIMove.MoveTo.x)
                                        xy.y = tAIMove.MoveTo.y - Top
                                        xy.onmap = True
                                        If tAIMove.finalTo.onMap Then
                                            xy.x = GetMatrixX(tAIMove.finalTo.x)
                                            xy.y = tAIMove.finalTo.y - Top
                                            xy.onmap = True
                                        End If

                                        ' Walks back along the front unit's MoveFromMove
                                        ' predecessor chain, setting Owner to 1 on each cell
                                        ' visited. The walk stops when the chain reaches the
                                        ' unit's origin (which is left unmarked), leaves the
                                        ' matrix, yields an off-map coordinate, or has run 1000
                                        ' steps. bc caps the walk so a chain that never reaches
                                        ' the origin still ends.
                                        Dim bc As Integer = 0
                                        Do While xy.onmap
                                            bc += 1

                                            pathX = xy.x
                                            pathY = xy.y
                                            If pathX <= Width And pathY <= Height Then
                                                Owner.Value(pathX, pathY) = 1
                                                xy = MoveFromMove(m).Value(xy.x, xy.y)
                                            Else
                                                xy.onmap = False
                                            End If


                                            If xy.x = xMI And xy.y = yMI Then
                                                xy.onmap = False
                                            End If
                                            If bc > 999 Then
                                                Exit Do
                                            End If
                                        Loop
                                    End If
                                End If

                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' Second pass, run after every move is applied: each attack order with an on-map target
        ' claims that hex and adds the attacker's strength to it.
        For m = 0 To MoveList.Counter
            tAIMove = MoveList.Move(m)
            If Not IsNothing(tAIMove.AttackOn) Then
                If tAIMove.AttackOn.onMap Then
                    If tAIMove.AttackOn.x = 19 And tAIMove.AttackOn.y = 7 Then
                        m = m
                    End If
                    ' An attacked hex inside the matrix that Owner marks as 2 is taken over: its
                    ' troop value is cleared and it becomes Owner 1, before the attacker's
                    ' strength is added below.
                    If GetMatrixX(tAIMove.AttackOn.x) >= 0 AndAlso GetMatrixX(tAIMove.AttackOn.x) <= Width AndAlso tAIMove.AttackOn.y - Top >= 0 AndAlso tAIMove.AttackOn.y - Top <= Height AndAlso Owner.Value(GetMatrixX(tAIMove.AttackOn.x), tAIMove.AttackOn.y - Top) = 2 Then
                        allTroops.Value(GetMatrixX(tAIMove.AttackOn.x), tAIMove.AttackOn.y - Top) = 0
                        Owner.Value(GetMatrixX(tAIMove.AttackOn.x), tAIMove.AttackOn.y - Top) = 1
                    End If

                    unr = ai.game.HandyFunctionsObj.GetUnitByAIid(tAIMove.UnitAIid)
                    xMI = GetMatrixX(ai.game.Data.UnitObj(unr).x)
                    yMI = ai.game.Data.UnitObj(unr).y - Top
                    If Not tAIMove.IsAir Then
                        targetUnitPower = ai.game.Data.UnitObj(unr).TempUnitPowerWithoutMatrixAbs


                        ' The attacker's own cell is only floored at 0; its strength is not
                        ' removed there, only added to the attacked hex.
                        If xMI >= 0 And yMI >= 0 And xMI <= Width And yMI <= Height Then
                            If allTroops.Value(xMI, yMI) < 0 Then
                                allTroops.Value(xMI, yMI) = 0
                            End If
                        End If

                        xMI = GetMatrixX(tAIMove.AttackOn.x)
                        yMI = tAIMove.AttackOn.y - Top

                        If xMI >= 0 And yMI >= 0 And xMI <= Width And yMI <= Height Then
                            allTroops.Value(xMI, yMI) += targetUnitPower
                        End If

                    End If
                End If
            End If
        Next


    End Sub


    ''' <summary>
    ''' Returns the unit's offensive modifier: the OffMod of its subformations averaged with weights
    ''' Qty * PowerPts. Under the rule settings tested below, the result is then lowered by how far
    ''' the unit's supply and fuel fall short of what an attack needs. A unit with no subformations
    ''' returns 0.
    ''' </summary>
    Public Function GetAverageOffensiveMod2(ByVal unr As Integer) As Integer
        Dim totalMod As Integer, i As Integer, sf As Integer
        Dim weight As Integer

        If ai.game.Data.UnitObj(unr).SFCount > -1 Then
            For i = 0 To ai.game.Data.UnitObj(unr).SFCount
                sf = ai.game.Data.UnitObj(unr).SFList(i)
                totalMod += ai.game.Data.SFObj(sf).Qty * ai.game.Data.SFTypeObj(ai.game.Data.SFObj(sf).Type).PowerPts * ai.game.Data.SFObj(sf).OffMod
                weight += ai.game.Data.SFObj(sf).Qty * ai.game.Data.SFTypeObj(ai.game.Data.SFObj(sf).Type).PowerPts
            Next
            ' When all weights are 0, every term of totalMod is 0 too, so forcing weight to 1
            ' avoids dividing by zero and yields 0.
            If weight = 0 Then
                weight = 1
            End If

            ' When RuleVar(434) is below 1 or Product is below 6, the plain weighted average is
            ' returned, rounded to Integer.
            If ai.game.Data.RuleVar(434) < 1 Or ai.game.Data.Product < 6 Then
                Return totalMod / weight
            End If


            Dim weightSupplyPerRound As Integer
            Dim supply As Integer


            Dim UnitWeightSupplyPerRound As Integer

            Dim supplyBefore As Integer
            Dim totalFuelSupply As Integer
            Dim totalSupply As Integer

            Dim weightFuel As Integer
            Dim a3 As Single
            Dim outOfFuelMod As Single, weightOutOfSupplyMod As Integer
            Dim outOfSupplyMod As Single


            For i = 0 To ai.game.Data.UnitObj(unr).SFCount

                sf = ai.game.Data.UnitObj(unr).SFList(i)
                ' CInt(10 * 1.25) rounds 12.5 to the even value 12. Each subformation's supply
                ' need is therefore SupplyForAttack * 10 / 12 per unit of Qty, and its fuel need
                ' is FuelForAttack * 12 per unit of Qty.
                weightSupplyPerRound = 10

                weightSupplyPerRound = CInt(weightSupplyPerRound * 1.25)


                ' Each type's factors in the two averages below are weighted by Qty * 100 *
                ' TempAvgCombatMatrixAtt, so types with more attack value dominate them.
                UnitWeightSupplyPerRound = CInt(ai.game.Data.SFObj(sf).Qty * 100 * ai.game.Data.SFTypeObj(ai.game.Data.SFObj(sf).Type).TempAvgCombatMatrixAtt)

                totalSupply += CInt((ai.game.Data.SFTypeObj(ai.game.Data.SFObj(sf).Type).SupplyForAttack * 10 / weightSupplyPerRound) * ai.game.Data.SFObj(sf).Qty)


                If ai.game.Data.SFTypeObj(ai.game.Data.SFObj(sf).Type).FuelForAttack > 0 Then

                    totalFuelSupply += ai.game.Data.SFTypeObj(ai.game.Data.SFObj(sf).Type).FuelForAttack * weightSupplyPerRound * ai.game.Data.SFObj(sf).Qty
                    outOfFuelMod += ai.game.Data.SFTypeObj(ai.game.Data.SFObj(sf).Type).OutOfFuelAttack * UnitWeightSupplyPerRound
                    weightFuel += UnitWeightSupplyPerRound
                End If

                outOfSupplyMod += ai.game.Data.SFTypeObj(ai.game.Data.SFObj(sf).Type).OutOfFuelAttack * UnitWeightSupplyPerRound
                weightOutOfSupplyMod += UnitWeightSupplyPerRound
            Next
            ' The integer assignment rounds the weighted average; each factor sum becomes an
            ' average only when its weight is positive.
            totalMod = totalMod / weight
            If weightOutOfSupplyMod > 0 Then
                outOfSupplyMod = outOfSupplyMod / CSng(weightOutOfSupplyMod)
            End If
            If weightFuel > 0 Then
                outOfFuelMod = outOfFuelMod / CSng(weightFuel)
            End If


            ' supply is the percentage of the attack supply need that the unit holds, capped at
            ' 100. For example, Supply 30 against a need of 60 gives 50. A unit with no need
            ' counts as fully supplied.
            If totalSupply > 0 Then
                supply = CInt(100 * Math.Min(1, ai.game.Data.UnitObj(unr).Supply / totalSupply))

            Else
                supply = 100
            End If

            ' The averaged factor recovers part of any shortfall: supply 50 with a factor of 0.4
            ' becomes 50 + 20 = 70.
            If supply < 100 Then
                supply += CInt((100 - supply) * outOfSupplyMod)
            End If

            ' With RuleVar(435) set and some fuel needed, a3 is the share of weight held by
            ' fuel-using types, lowered by their averaged out-of-fuel factor when that share is
            ' below 1. That share of supply is scaled by the fuel ratio, capped at 1, and the rest
            ' is kept. For example, supplyBefore 70, a3 of 1 and Fuel at half the need give 35.
            If ai.game.Data.RuleVar(435) > 0 And totalFuelSupply > 0 Then
                If supply < 80 And supply > 30 Then
                    supply = supply
                End If

                a3 = weightFuel / weightOutOfSupplyMod


                If a3 < 1 Then
                    a3 = a3 * outOfFuelMod
                End If

                supplyBefore = supply
                supply = CInt(a3 * supplyBefore * Math.Min(1, ai.game.Data.UnitObj(unr).Fuel / totalFuelSupply))
                supply += CInt((1 - a3) * supplyBefore)
            End If

            ' A fully supplied unit adds 0 here; supply at 35 subtracts 65 from the modifier.
            totalMod += supply - 100

            Return totalMod
        Else
            Return 0
        End If
    End Function


    ''' <summary>
    ''' Defensive counterpart of GetAverageOffensiveMod2. It uses DefMod, TempAvgCombatMatrixDef and
    ''' the defensive supply, fuel and out-of-supply fields, with the same rounding, weighting and
    ''' zero-subformation rules.
    ''' </summary>
    Public Function GetAverageDefensiveMod2(ByVal unr As Integer) As Integer
        Dim totalMod As Integer, i As Integer, sf As Integer
        Dim weight As Integer

        If ai.game.Data.UnitObj(unr).SFCount > -1 Then
            For i = 0 To ai.game.Data.UnitObj(unr).SFCount
                sf = ai.game.Data.UnitObj(unr).SFList(i)
                totalMod += ai.game.Data.SFObj(sf).Qty * ai.game.Data.SFTypeObj(ai.game.Data.SFObj(sf).Type).PowerPts * ai.game.Data.SFObj(sf).DefMod
                weight += ai.game.Data.SFObj(sf).Qty * ai.game.Data.SFTypeObj(ai.game.Data.SFObj(sf).Type).PowerPts
            Next
            If weight = 0 Then
                weight = 1
            End If

            If ai.game.Data.RuleVar(434) < 1 Or ai.game.Data.Product < 6 Then
                Return totalMod / weight
            End If
            Dim weightSupplyPerRound As Integer
            Dim supply As Integer


            Dim UnitWeightSupplyPerRound As Integer

            Dim supplyBefore As Integer
            Dim totalFuelSupply As Integer
            Dim totalSupply As Integer

            Dim weightFuel As Integer
            Dim a3 As Single
            Dim outOfFuelMod As Single, weightOutOfSupplyMod As Integer
            Dim outOfSupplyMod As Single


            For i = 0 To ai.game.Data.UnitObj(unr).SFCount

                sf = ai.game.Data.UnitObj(unr).SFList(i)
                ' Unlike the offensive version, weightSupplyPerRound stays at 10. The supply need
                ' per unit of Qty is SupplyForAttackDef * 20 / 10, twice the type value, and the
                ' fuel need is FuelForAttackDef * 10.
                weightSupplyPerRound = 10


                UnitWeightSupplyPerRound = CInt(ai.game.Data.SFObj(sf).Qty * 100 * ai.game.Data.SFTypeObj(ai.game.Data.SFObj(sf).Type).TempAvgCombatMatrixDef)

                totalSupply += CInt((ai.game.Data.SFTypeObj(ai.game.Data.SFObj(sf).Type).SupplyForAttackDef * 20 / weightSupplyPerRound) * ai.game.Data.SFObj(sf).Qty)


                If ai.game.Data.SFTypeObj(ai.game.Data.SFObj(sf).Type).FuelForAttackDef > 0 Then

                    totalFuelSupply += ai.game.Data.SFTypeObj(ai.game.Data.SFObj(sf).Type).FuelForAttackDef * weightSupplyPerRound * ai.game.Data.SFObj(sf).Qty

                    outOfFuelMod += ai.game.Data.SFTypeObj(ai.game.Data.SFObj(sf).Type).OutOfFuelDefense * UnitWeightSupplyPerRound
                    weightFuel += UnitWeightSupplyPerRound
                End If

                outOfSupplyMod += ai.game.Data.SFTypeObj(ai.game.Data.SFObj(sf).Type).OutOfSupplyDefense * UnitWeightSupplyPerRound

                weightOutOfSupplyMod += UnitWeightSupplyPerRound
            Next
            totalMod = totalMod / weight

            If weightOutOfSupplyMod > 0 Then
                outOfSupplyMod = outOfSupplyMod / CSng(weightOutOfSupplyMod)
            End If

            If weightFuel > 0 Then
                outOfFuelMod = outOfFuelMod / CSng(weightFuel)
            End If

            If totalSupply > 0 Then
                supply = CInt(100 * Math.Min(1, ai.game.Data.UnitObj(unr).Supply / totalSupply))

            Else
                supply = 100
            End If

            If supply < 100 Then
                supply += CInt((100 - supply) * outOfSupplyMod)
            End If

            ' Uses the same fuel blend as the offensive version: a3 is the fuel-using share of
            ' weight, lowered by the out-of-fuel factor when it is below 1.
            If ai.game.Data.RuleVar(435) > 0 And totalFuelSupply > 0 Then

                a3 = weightFuel / weightOutOfSupplyMod

                If a3 < 1 Then
                    a3 = a3 * outOfFuelMod
                End If


                supplyBefore = supply
                supply = CInt(a3 * supplyBefore * Math.Min(1, ai.game.Data.UnitObj(unr).Fuel / totalFuelSupply))
                supply += CInt((1 - a3) * supplyBefore)
            End If

            totalMod += supply - 100

            Return totalMod
        Else
            Return 0
        End If
    End Function


#End Region

    ''' <summary>
    ''' Rebuilds the ownership matrix towner. Only anchored hexes keep their owner; ownership then
    ''' spreads outward from them, first along roads while halving the troop values in useTroopsMat,
    ''' then freely over the remaining cells. Both matrices are changed in place, and Product 7 or
    ''' prognosis mode 2 leaves them untouched.
    ''' </summary>
    Public Sub ResetOwner(ByRef towner As AIMatrix, ByRef useTroopsMat As AIMatrix)
        Dim maxX, maxY As Integer

        maxX = towner.Width
        maxY = towner.Height
        If ai.game.Data.Product = 7 Then
            Exit Sub
        End If
        If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 2 Then
            Exit Sub
        End If

        Dim isOK As Boolean = True
        Dim h As Integer
        Dim h3 As Integer



        Dim tOwnerTest(,) As Integer
        ReDim tOwnerTest(maxX, maxY)

        Dim a, o, i, j, x, y, z, rx, ry As Integer

        ' Seed pass: a cell keeps its current owner only when it is an anchor, meaning a supply
        ' base or supply source location, a hex with VP, a landscape with FuzzyOwnerAssured, or a
        ' cell holding troops. Every other cell starts at 0.
        z = -1
        For i = 0 To maxX
            For j = 0 To maxY
                rx = GetRealX(i)
                ry = j + Top

                tOwnerTest(i, j) = 0
                a = 0
                o = 0
                x = 0
                If ai.game.Data.MapObj(0).HexObj(rx, ry).Location2 > -1 Then
                    If ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(rx, ry).Location2).Type).isSupplyBase Then
                        a = 1
                    End If

                    If ai.game.Data.LocTypeObj(ai.game.Data.LocObj(ai.game.Data.MapObj(0).HexObj(rx, ry).Location2).Type).isSupplySource Then
                        a = 1
                    End If
                End If
                ' The troop cases sit at the end of the ElseIf chain, so they set x only on hexes
                ' without VP or an assured landscape. There, a troop cell already owned by 1 stays
                ' 1, and any other positive owner becomes 2. A cell whose towner value is 0 stays
                ' 0 even when anchored.
                If ai.game.Data.MapObj(0).HexObj(rx, ry).VP > 0 Then
                    a = 1
                ElseIf ai.game.Data.LandscapeTypeObj(ai.game.Data.MapObj(0).HexObj(rx, ry).LandscapeType).FuzzyOwnerAssured Then
                    a = 1
                ElseIf useTroopsMat.Value(i, j) > 0 And towner.Value(i, j) = 1 Then
                    y = 1
                    a = 1
                    x = y
                ElseIf useTroopsMat.Value(i, j) > 0 Then
                    y = 2
                    a = 1
                    x = y
                End If
                If a = 1 Then
                    If towner.Value(i, j) > 0 Then
                        tOwnerTest(i, j) = towner.Value(i, j)
                        If x > 0 Then
                            tOwnerTest(i, j) = x
                        End If
                    End If
                End If
            Next
        Next

        ' Road phase, a breadth-first fill: notDone records the wave in which a cell was claimed,
        ' with seeds in wave 0. Wave iF spreads only from cells claimed in that wave into
        ' unclaimed, unowned neighbours reached by a road leaving the source hex.
        h = 0
        isOK = True
        Dim [iF] As Integer
        Dim notDone(,) As Integer
        ReDim notDone(maxX, maxY)
        Dim nPos As Coordinate
        Dim h2 As Integer

        [iF] = -1
        Do While isOK
            [iF] = [iF] + 1
            isOK = False

            ' Within each wave, owners other than 1 spread first (h3 = 1) and owner 1 second, so a
            ' neighbour both sides reach in the same wave goes to the other side.
            For h3 = 1 To 2
                For i = 0 To maxX
                    For j = 0 To maxY
                        rx = GetRealX(i)
                        ry = j + Top

                        If notDone(i, j) = [iF] And tOwnerTest(i, j) > 0 Then
                            If tOwnerTest(i, j) = 1 And h3 = 2 Or tOwnerTest(i, j) <> 1 And h3 = 1 Then
                                For h2 = 1 To 6
                                    nPos = ai.TempHexNeighbour(i, j, h2 - 1)

                                    If nPos.onmap And nPos.x <= Width And nPos.y <= Height Then
                                        If notDone(nPos.x, nPos.y) = 0 AndAlso (h3 = 1 Or h3 = 2) AndAlso tOwnerTest(nPos.x, nPos.y) = 0 AndAlso ai.game.Data.MapObj(0).HexObj(rx, ry).RoadType(h2 - 1) > -1 Then
                                            tOwnerTest(nPos.x, nPos.y) = tOwnerTest(i, j)

                                            isOK = True
                                            notDone(nPos.x, nPos.y) = [iF] + 1
                                            ' Each spread halves the source's troop value and
                                            ' gives that half to the neighbour. For example, 100
                                            ' spread to two neighbours leaves 50 in the first, 25
                                            ' in the second and 25 at the source.
                                            useTroopsMat.Value(nPos.x, nPos.y) = CInt(useTroopsMat.Value(i, j) / 2)
                                            useTroopsMat.Value(i, j) = useTroopsMat.Value(nPos.x, nPos.y)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                Next
            Next
            ' Prognosis mode 1 stops after waves 0 to 2, which limits road spread to three steps.
            ' Otherwise the fill runs until a wave claims nothing, capped at 10001 waves.
            If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 1 And [iF] >= 2 Then
                Exit Do
            End If
            If [iF] > 9999 Then
                Exit Do
            End If
        Loop


        ' Free phase: notDone is cleared, so every owned cell, including those claimed along
        ' roads, becomes a wave-0 source. Ownership then spreads to any unowned neighbour in the
        ' same side order, with no road test and no troop changes.
        isOK = True
        [iF] = -1
        ReDim notDone(maxX, maxY)
        Do While isOK
            [iF] = [iF] + 1
            isOK = False

            For h3 = 1 To 2
                For i = 0 To maxX
                    For j = 0 To maxY
                        rx = GetRealX(i)
                        ry = j + Top

                        If notDone(i, j) = [iF] And tOwnerTest(i, j) > 0 Then
                            If tOwnerTest(i, j) = 1 And h3 = 2 Or tOwnerTest(i, j) <> 1 And h3 = 1 Then
                                For h2 = 1 To 6
                                    nPos = ai.TempHexNeighbour(i, j, h2 - 1)

                                    If nPos.onmap And nPos.x <= Width And nPos.y <= Height Then
                                        If notDone(nPos.x, nPos.y) = 0 AndAlso (h3 = 1 Or h3 = 2) AndAlso tOwnerTest(nPos.x, nPos.y) = 0 Then
                                            tOwnerTest(nPos.x, nPos.y) = tOwnerTest(i, j)

                                            isOK = True
                                            notDone(nPos.x, nPos.y) = [iF] + 1
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                Next
            Next
            If ai.VAR_ENEMYMOVE_PROGNOSIS_MODE = 1 And [iF] >= 2 Then
                Exit Do
            End If
            If [iF] > 9999 Then
                Exit Do
            End If
        Loop



        ' Copies the result back; cells that were never reached are left at 0.
        For i = 0 To maxX
            For j = 0 To maxY
                towner.Value(i, j) = tOwnerTest(i, j)
            Next
        Next


    End Sub


    ''' <summary>
    ''' True for units with TempCategory 2, 5 or 14, or TempCategory2 14. A TempTopUnit also
    ''' qualifies when three things hold: the front has more non-top than top units of TempCategory
    ''' 1, front.units.counter is above 4, and UnitCountRatio is above 0.75.
    ''' </summary>
    Public Function isUnitThatNeedsProtection(ByVal unr As Integer) As Boolean

        If ai.game.Data.UnitObj(unr).TempCategory = 2 Then
            Return True
        End If

        If ai.game.Data.UnitObj(unr).TempCategory = 5 Then
            Return True
        End If

        If ai.game.Data.UnitObj(unr).TempCategory2 = 14 Then
            Return True
        End If

        If ai.game.Data.UnitObj(unr).TempCategory = 14 Then
            Return True
        End If

        If ai.game.Data.UnitObj(unr).TempTopUnit Then

            Dim i As Integer
            Dim anz1 As Integer = 0
            Dim anz2 As Integer = 0

            ' front.units.counter is the last index, so the loop visits counter + 1 units, and
            ' counter > 4 means at least six.
            For i = 0 To front.units.counter
                If ai.game.Data.UnitObj(front.units.unr(i)).TempCategory = 1 Then
                    If Not ai.game.Data.UnitObj(front.units.unr(i)).TempTopUnit Then
                        anz1 += 1
                    Else
                        anz2 += 1
                    End If
                End If
            Next

            If anz1 > anz2 AndAlso front.units.counter > 4 AndAlso front.UnitCountRatio > 0.75 Then
                Return True
            End If

        End If

        Return False
    End Function

    ''' <summary>
    ''' Applies the same category tests as isUnitThatNeedsProtection but without the top-unit case,
    ''' so being a top unit alone never qualifies here.
    ''' </summary>
    Public Function isUnitThatReallyNeedsProtection(ByVal unr As Integer) As Boolean

        If ai.game.Data.UnitObj(unr).TempCategory = 2 Then
            Return True
        End If

        If ai.game.Data.UnitObj(unr).TempCategory = 5 Then
            Return True
        End If

        If ai.game.Data.UnitObj(unr).TempCategory2 = 14 Then
            Return True
        End If

        If ai.game.Data.UnitObj(unr).TempCategory = 14 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Tells whether unr can protect protectsUnr; a unit never protects itself. When protectsUnr is
    ''' a top unit, a TempCategory 5 candidate qualifies first, even if it is a top unit too, while
    ''' TempCategory 2 or 14, TempCategory2 14, or another top unit is refused. When protectsUnr is
    ''' not a top unit, candidates with TempCategory 2, 5 or 14, or TempCategory2 14, are refused.
    ''' Every other candidate qualifies.
    ''' </summary>
    Public Function isUnitThatProtects(ByVal protectsUnr As Integer, ByVal unr As Integer) As Boolean
        If protectsUnr = unr Then
            Return False
        End If

        If ai.game.Data.UnitObj(protectsUnr).TempTopUnit Then
            If ai.game.Data.UnitObj(unr).TempCategory = 5 Then
                Return True
            End If

            If ai.game.Data.UnitObj(unr).TempCategory = 2 Then
                Return False
            End If
            If ai.game.Data.UnitObj(unr).TempCategory2 = 14 Then
                Return False
            End If
            If ai.game.Data.UnitObj(unr).TempCategory = 14 Then
                Return False
            End If

            If ai.game.Data.UnitObj(unr).TempTopUnit Then
                Return False
            End If

        Else
            If ai.game.Data.UnitObj(unr).TempCategory = 2 Then
                Return False
            End If

            If ai.game.Data.UnitObj(unr).TempCategory = 5 Then
                Return False
            End If
            If ai.game.Data.UnitObj(unr).TempCategory2 = 14 Then
                Return False
            End If
            If ai.game.Data.UnitObj(unr).TempCategory = 14 Then
                Return False
            End If
        End If

        Return True

    End Function


End Class
