' Scores how exposed the AI's operational group is to enemy counter-moves by adding a threat value
' for each own hex that an enemy unit could take. It first marks hexes held by strong own units in
' ptemp2 and pmatrix. Then, for each unit listed in EnemyMatrixUnit, it checks own hexes within
' six columns and rows, using the EnemyMatrix costs and the EnemyMatrixCameFrom trail, and records
' taken hexes in ptemp and TempCounterOwner. A second, prediction-based pass runs when ProdBonus
' is at least 100, and a last sweep hands unguarded neighbours of taken hexes to an enemy regime.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.ControlChars
Imports System.Math
Partial Public Class NewAIClass


    Function GetCounterMoveScore(ByRef tempMove As SimpleList, ByVal makelog As Boolean) As Integer
        Dim i As Integer, c As Integer, n As Integer, x As Integer, xpos As Integer, ypos As Integer
        Dim z As Integer, xStart As Integer, yStart As Integer, xFinish As Integer, yFinish As Integer, j As Integer, HQUnit As Integer, pScore As Integer
        Dim rScore As Integer, threat As Integer
        Dim EnemyUnit As Integer
        Dim tempCoord As Coordinate, tempCoord2 As Coordinate, cameFrom As sCoordinate, adjenemycontrol As Integer
        Dim CheckPathway As Integer, MoveSuccess As Integer

        ' The HQ is used only in the slow-calc pass, where its AIAttackStyle raises each threat.
        HQUnit = GetGroupHQ(OpGroup)

        ' n is the half-width of the square window searched around each enemy unit, clipped to the
        ' CMS1..CMS2 rectangle.
        n = 6
        MakeFriendlyPowerDispersed()
        GetCounterMoveScore = 0

        For xpos = 0 To game.Data.MapObj(0).MapWidth

            For ypos = 0 To game.Data.MapObj(0).MapHeight

                ' Clears the per-call marks across the whole map: ptemp marks hexes already
                ' counted as taken, and ptemp2 counts strong own units per hex.
                ptemp(xpos, ypos) = 0
                ptemp2(xpos, ypos) = 0
                pmatrix.Value(xpos, ypos) = False

            Next

        Next


        If makelog = True Then
            AddLog("Enemy Counter Moves")
        End If


        ' Only units whose PreDef is -1 are considered.
        For i = 0 To game.Data.UnitCounter : If game.Data.UnitObj(i).PreDef <> -1 Then Continue For

            If GetRegime(game.Data.UnitObj(i).Regime) = GetGameDataTurn() Then

                ' Units of the group being scored are counted at their planned TempX/TempY spot.
                ' Other own units count where they stand, but only when their AIDefend or
                ' AIFallback area matches the narrow area of that hex.
                If game.Data.UnitObj(i).AIGroup = OpGroup Then

                    If game.Data.UnitObj(i).TempX > -1 Then

                        If GetRegime(TempCounterOwner(game.Data.UnitObj(i).TempX, game.Data.UnitObj(i).TempY)) = GetGameDataTurn() Then

                            ' A unit needs more than ROLEARMOUR absolute power points to block a
                            ' hex. ptemp2 then bars enemy moves onto or through the hex, and
                            ' pmatrix is passed to the move prediction below.
                            If game.HandyFunctionsObj.GetPowerPtsAbsolute(i, True, False) > ROLEARMOUR Then

                                ptemp2(game.Data.UnitObj(i).TempX, game.Data.UnitObj(i).TempY) += 1
                                pmatrix.Value(game.Data.UnitObj(i).TempX, game.Data.UnitObj(i).TempY) = True
                            End If

                        End If
                    End If

                Else

                    If game.Data.UnitObj(i).X > -1 Then

                        If GetRegime(TempCounterOwner(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y)) = GetGameDataTurn() Then

                            If game.Data.UnitObj(i).AIDefend = AreaMatrixNarrow(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y) Or game.Data.UnitObj(i).AIFallback = AreaMatrixNarrow(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y) Then

                                If game.HandyFunctionsObj.GetPowerPtsAbsolute(i, True, False) > ROLEARMOUR Then

                                    ptemp2(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y) += 1
                                    pmatrix.Value(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y) = True

                                End If

                            End If

                        End If

                    End If

                End If

            End If

        Next


        For j = 1 To EnemyMatrixCounter

            EnemyUnit = EnemyMatrixUnit(j)

            xStart = Max(game.Data.UnitObj(EnemyUnit).X - n, CMS1.x)
            xFinish = Min(game.Data.UnitObj(EnemyUnit).X + n, CMS2.x)
            yStart = Max(game.Data.UnitObj(EnemyUnit).Y - n, CMS1.y)
            yFinish = Min(game.Data.UnitObj(EnemyUnit).Y + n, CMS2.y)

            For xpos = xStart To xFinish

                For ypos = yStart To yFinish

                    ' Only own hexes that no strong own unit holds can be taken.
                    If GetRegime(game.Data.MapObj(0).HexObj(xpos, ypos).Regime) = GetGameDataTurn() And ptemp2(xpos, ypos) <= 0 Then

                        'skip tiles already claimed by an earlier enemy counter move

                        'Check Pathway

                        If ptemp(xpos, ypos) = 0 Then

                            ' CheckPathway decides whether the real Tscore or a flat ROLEARMOUR
                            ' value is used as the base threat. MoveSuccess starts at 1 and any
                            ' failing test below clears it.
                            CheckPathway = 0 : MoveSuccess = 0

                            If AdvanceAxisMatrix(xpos, ypos) = 0 Then CheckPathway = 1 'target in defence zone(area), try to counter move to protect

                            If game.Data.MapObj(0).HexObj(xpos, ypos).Location > -1 Or game.HandyFunctionsObj.HasHexBridge(xpos, ypos, 0) = True Then
                                CheckPathway = 1 'target is a city, or port, try to counter to protect. Capture next turn
                            End If

                            If SupplyMatrix(xpos, ypos) > -1 And SupplyMatrixDistance(xpos, ypos) = 0 Then
                                CheckPathway = 1 'target is a supply line, try to counter to protect

                            End If

                            If FrontlineArea(xpos, ypos) = 1 Then
                                CheckPathway = 1 'target is on the frontline, try to counter to protect

                            End If
                            MoveSuccess = 1

                            tempCoord.x = xpos : tempCoord.y = ypos : tempCoord.onmap = True

                            'load adjacently critical squares
                            If EnemyPowerDispersed(xpos, ypos) > FriendlyPowerDispersed(xpos, ypos) * 1 Then
                                adjenemycontrol = 300
                            ElseIf EnemyPowerDispersed(xpos, ypos) > CInt(FriendlyPowerDispersed(xpos, ypos) * 0.75) Then
                                adjenemycontrol = 250
                            ElseIf EnemyPowerDispersed(xpos, ypos) > CInt(FriendlyPowerDispersed(xpos, ypos) * 0.5) Then
                                adjenemycontrol = 200
                            ElseIf EnemyPowerDispersed(xpos, ypos) > CInt(FriendlyPowerDispersed(xpos, ypos) * 0.4) Then
                                adjenemycontrol = 175
                            ElseIf EnemyPowerDispersed(xpos, ypos) > CInt(FriendlyPowerDispersed(xpos, ypos) * 0.3) Then
                                adjenemycontrol = 150
                            ElseIf EnemyPowerDispersed(xpos, ypos) > CInt(FriendlyPowerDispersed(xpos, ypos) * 0.2) Then
                                adjenemycontrol = 125
                            ElseIf EnemyPowerDispersed(xpos, ypos) > CInt(FriendlyPowerDispersed(xpos, ypos) * 0.1) Then
                                adjenemycontrol = 100
                            Else
                                adjenemycontrol = 75
                            End If

                            ' pScore is the highest EnemyMatrix value the enemy may have at this
                            ' hex and still reach it. It is driven by the unit's average readiness
                            ' and its SupplyConsume, then raised by ROLESTRATEGICBOMBER.
                            If game.Data.UnitObj(EnemyUnit).SupplyConsume > 80 Then
                                If game.Data.UnitObj(EnemyUnit).DidAttack = True Then
                                    pScore = Min(75, game.HandyFunctionsObj.GetAverageRdn(EnemyUnit) - 25)
                                Else
                                    pScore = Min(adjenemycontrol, game.HandyFunctionsObj.GetAverageRdn(EnemyUnit) + 25)

                                End If
                            ElseIf game.Data.UnitObj(EnemyUnit).SupplyConsume > STRATEGY_MINIMUMEPATURN Then
                                pScore = Max(ROLEARMOUR, game.HandyFunctionsObj.GetAverageRdn(EnemyUnit) - 25)
                            Else
                                pScore = Max(ROLEARMOUR, game.HandyFunctionsObj.GetAverageRdn(EnemyUnit) - STRATEGY_MINIMUMEPATURN)
                            End If

                            pScore += ROLESTRATEGICBOMBER

                            If EnemyMatrix(j, xpos, ypos) > pScore Then MoveSuccess = 0

                            ' Units for which HasUnitAirSF returns True never make ground
                            ' counter-moves here.
                            If game.HandyFunctionsObj.HasUnitAirSF(EnemyUnit, False, False, False) = True Then MoveSuccess = 0

                            ' The trail is walked only when the enemy stands on a hex not owned by
                            ' the current regime, or when the target has a location. Otherwise
                            ' reach by cost alone is accepted.
                            If GetRegime(TempOwner(game.Data.UnitObj(EnemyUnit).X, game.Data.UnitObj(EnemyUnit).Y)) <> GetGameDataTurn() Or game.Data.MapObj(0).HexObj(xpos, ypos).Location > -1 Then

                                ' Follows EnemyMatrixCameFrom back from the target towards the
                                ' enemy's own hex. The move fails if the trail breaks (onmap
                                ' False) or passes a hex held by a strong own unit.
                                Do While MoveSuccess = 1 And Not (tempCoord.x = game.Data.UnitObj(EnemyUnit).X And tempCoord.y = game.Data.UnitObj(EnemyUnit).Y)

                                    MoveSuccess = 0

                                    If EnemyMatrixCameFrom(j, tempCoord.x, tempCoord.y).onmap = True Then
                                        cameFrom = EnemyMatrixCameFrom(j, tempCoord.x, tempCoord.y)
                                        tempCoord.x = cameFrom.x : tempCoord.y = cameFrom.y : tempCoord.onmap = cameFrom.onmap
                                        tempCoord.onmap = True : MoveSuccess = 1
                                    Else
                                        tempCoord.onmap = False : tempCoord.x = -1
                                    End If

                                    If tempCoord.onmap = True Then
                                        If ptemp2(tempCoord.x, tempCoord.y) > 0 Then MoveSuccess = 0
                                    End If

                                Loop

                            End If

                            If MoveSuccess = 1 Then

                                ' Only hexes with a positive tArea add score. A reachable hex is
                                ' still marked as taken below even when it adds no score.
                                If tArea(xpos, ypos) > 0 Then
                                    If CheckPathway = 1 Then
                                        threat = GetTscore(xpos, ypos, -1, True, False)
                                    Else
                                        threat = ROLEARMOUR
                                    End If

                                    ' Compresses then re-expands the threat. Example: Tscore 400
                                    ' gives 80; on a hex not owned by the regime this halves to
                                    ' 40. BottleNeck 30 gives Min(100,10) = 10, and CInt(3*3.16) =
                                    ' 9, so 40*9 = 360. The final step gives CInt(Sqrt(360)*10) =
                                    ' 190.
                                    threat = CInt(Sqrt(threat) * 4)

                                    If GetRegime(TempOwner(xpos, ypos)) <> GetGameDataTurn() Then threat = CInt(threat / 2)

                                    If BottleNeckMatrix(xpos, ypos) > 0 Then

                                        ' The bottleneck factor is at most 3*Sqrt(100) = 30.
                                        threat = threat * CInt(3 * Sqrt(Min(100, (BottleNeckMatrix(xpos, ypos) / 3))))

                                    End If

                                    If game.Data.RuleVar(265) > 0 Then

                                        ' When losing this hex's VP would drop the regime below
                                        ' the RuleVar(265) threshold, the threat is sharply raised
                                        ' before the final square root.
                                        If game.HandyFunctionsObj.GetRegimeVP(GetGameDataTurn()) - game.Data.MapObj(0).HexObj(xpos, ypos).VP < game.Data.RuleVar(265) Then
                                            threat = threat + 200
                                            threat = threat * 10
                                        End If

                                    End If

                                    threat = CInt(Sqrt(threat) * 10)

                                    If makelog = True Then
                                        AddLog("Enemy counter move on <" & Str(xpos) & "," & Str(ypos) & "> give " & Str(threat) & "pts. with unit: " & game.Data.UnitObj(EnemyUnit).Name)
                                    End If

                                    GetCounterMoveScore = GetCounterMoveScore + threat

                                End If

                                ' Marking the hex in ptemp stops later enemies from scoring it
                                ' again. TempCounterOwner records the enemy regime, so the owner
                                ' checks at the top of this method see the hex as lost on a later
                                ' call.
                                ptemp(xpos, ypos) = 1
                                TempCounterOwner(xpos, ypos) = game.Data.UnitObj(EnemyUnit).Regime

                            End If

                        End If

                    End If

                Next

            Next

        Next

        ' A slower pass runs only for a regime with ProdBonus of at least 100. It uses a full move
        ' prediction per enemy unit and scores any own hex in CMS1..CMS2 that the earlier pass did
        ' not already take.
        If game.Data.RegimeObj(game.Data.Turn).ProdBonus >= 100 Then

            pScore = 0

            For j = 1 To EnemyMatrixCounter

                EnemyUnit = EnemyMatrixUnit(j)

                rScore = game.HandyFunctionsObj.GetAverageRdn(EnemyUnit)

                ' Readiness plus 30 if the unit has supply in, capped at 100. Example: average
                ' readiness 80 with supply gives 110, which is cut to 100.
                If game.Data.UnitObj(EnemyUnit).SupplyIn > 0 Then rScore = rScore + 30

                If rScore > 100 Then rScore = 100

                ' pmatrix, filled with strong own unit hexes above, is passed to the prediction.
                ' The values it leaves in game.EditObj.TempValue(0) are then compared with rScore.
                game.HandyFunctionsObj.MakeMovePrediction3(EnemyUnit, game.Data.UnitObj(EnemyUnit).X, game.Data.UnitObj(EnemyUnit).Y, 0, True, False, False, False, False, 0, False, False, False, False, False, False, False, -1, 0, pmatrix, 9999, Nothing, Nothing)

                For xpos = CMS1.x To CMS2.x

                    For ypos = CMS1.y To CMS2.y

                        If GetRegime(game.Data.MapObj(0).HexObj(xpos, ypos).Regime) = GetGameDataTurn() Then

                            If ptemp(xpos, ypos) = 0 Then

                                If game.EditObj.TempValue(0).Value(xpos, ypos) <= rScore Then

                                    ptemp(xpos, ypos) = 1
                                    TempCounterOwner(xpos, ypos) = game.Data.UnitObj(EnemyUnit).Regime

                                    ' This pass uses half the raw Tscore with no square-root
                                    ' scaling, raised by half again when the HQ's AIAttackStyle is
                                    ' 1.
                                    threat = CInt(GetTscore(xpos, ypos, -1, True, False) / 2)

                                    If game.Data.UnitObj(HQUnit).AIAttackStyle = 1 Then
                                        threat = CInt(threat * 1.5)
                                    End If

                                    If makelog = True Then
                                        AddLog("Enemy counter move on (AI slow calc mode) <" & Str(xpos) & "," & Str(ypos) & "> give " & Str(threat) & "pts. with unit: " & game.Data.UnitObj(EnemyUnit).Name)
                                    End If

                                    GetCounterMoveScore = GetCounterMoveScore + threat

                                End If

                            End If

                        End If

                    Next

                Next

            Next

        End If

        ' Each land, non-location own neighbour of a taken hex is given to an enemy regime when
        ' neither it nor any of its own-regime neighbours holds a unit or a strong own unit mark.
        ' The regime comes from EnemyUnit as left by the last loop.
        For xpos = CMS1.x To CMS2.x

            For ypos = CMS1.y To CMS2.y

                If ptemp(xpos, ypos) = 1 Then

                    For c = 1 To 6

                        tempCoord = game.HandyFunctionsObj.HexNeighbour(xpos, ypos, 0, c)

                        If tempCoord.onmap = True Then

                            If game.Data.LandscapeTypeObj(game.Data.MapObj(tempCoord.map).HexObj(tempCoord.x, tempCoord.y).LandscapeType).IsSea = False Then

                                x = 0

                                If game.Data.MapObj(0).HexObj(tempCoord.x, tempCoord.y).Location <= -1 And GetRegime(game.Data.MapObj(0).HexObj(tempCoord.x, tempCoord.y).Regime) = GetGameDataTurn() Then

                                    ' x counts nearby presence: units on the neighbour itself,
                                    ' plus units on each of its own-regime neighbours.
                                    If game.Data.MapObj(0).HexObj(tempCoord.x, tempCoord.y).UnitCounter > -1 Or ptemp2(tempCoord.x, tempCoord.y) > 0 Then
                                        x = x + 1
                                    End If

                                    For z = 1 To 6

                                        tempCoord2 = game.HandyFunctionsObj.HexNeighbour(tempCoord.x, tempCoord.y, 0, z)

                                        If tempCoord2.onmap = True Then
                                            If GetRegime(game.Data.MapObj(0).HexObj(tempCoord2.x, tempCoord2.y).Regime) = GetGameDataTurn() Then

                                                If game.Data.MapObj(0).HexObj(tempCoord2.x, tempCoord2.y).UnitCounter > -1 Or ptemp2(tempCoord2.x, tempCoord2.y) > 0 Then
                                                    x = x + 1
                                                End If

                                            End If

                                        End If

                                    Next

                                    If x = 0 Then
                                        TempCounterOwner(tempCoord.x, tempCoord.y) = game.Data.UnitObj(EnemyUnit).Regime
                                    End If


                                End If

                            End If

                        End If

                    Next

                End If

            Next

        Next

    End Function

End Class
