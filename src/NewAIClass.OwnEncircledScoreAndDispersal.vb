' Scores how badly a set of planned moves would cut the AI's own units off from supply, and
' spreads enemy and friendly unit power over nearby hexes into two map grids.
' GetOurSelvesEncircledScore starts each unit in the MoveMatrixUnit list at its planned
' TempX/TempY hex. From there it walks back along the came-from pointers of the supply grids,
' first toward the group HQ's supply and then toward the operational HQ's, and adds a penalty when
' no route is found. Unless called as a test, it writes TempEncircled on units, and it reuses the
' class-level ptemp3 grid to mark visited hexes. The two dispersal routines rebuild
' EnemyPowerDispersed and FriendlyPowerDispersed from scratch, dividing each stack's power by the
' square of its distance plus one, out to five hexes.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class NewAIClass




    ''' <summary>
    ''' Returns the summed penalty, times 8, for units whose walk found no supply route; 0 means
    ''' every walk succeeded. It reads SupplyMatrixReal, SupplyMatrixPrognosis, their OpHQ
    ''' counterparts and the matching CameFrom grids, plus MoveMatrixUnit and each unit's
    ''' TempX/TempY, so these must describe the move set being judged before the call. tempMove is
    ''' not read here.
    ''' </summary>
    Function GetOurSelvesEncircledScore(ByRef tempMove As SimpleList, ByVal makelog As Boolean, Optional ByVal IsTest As Boolean = False) As Integer
        '. Param IsTest only when it is just used to determine best move. Normally if we factor in own HQ encircled group of units, then

        Dim UnitNr, i, j, OpGroupCharHQ As Integer
        Dim MovePoints, ditchfactor As Integer
        Dim pos, posCameFrom, tmpCoord As Coordinate
        Dim k As Integer
        Dim RequiredSupply As Integer

        If makelog Then
            AddLog("Get Ourselves Encircled Score")
        End If

        ' Group HQ of OpGroup. Pass a = 0 traces only this unit, and a failure there clears
        ' hqbonus for pass a = 1.
        OpGroupCharHQ = GetGroupHQ(OpGroup)

        ' Zeroes all three scratch grids over the whole map, including the MapWidth and MapHeight
        ' indices. ptemp3 is cleared again for each unit before each hard walk.
        For j = 0 To game.Data.MapObj(0).MapWidth
            For k = 0 To game.Data.MapObj(0).MapHeight
                ptemp(j, k) = 0
                ptemp2(j, k) = 0
                ptemp3(j, k) = 0
            Next
        Next


        'Store average unit power points
        Dim AbsolutePowerPoints As Integer
        ' Average absolute unit power, used as the divisor that scales an HQ's penalty by its own
        ' power. When it is 0 or less, HQs fall back to the flat base penalty.
        AbsolutePowerPoints = GetAverageUnitPowerPointsAbsolute()

        ' Resets the encircled flag on every unit, so after the call only units that failed a walk
        ' in this call carry 1 (easy walk failed) or 2 (hard walk failed). The hard walk runs
        ' after the easy one, so a unit failing both ends with 2. With IsTest set, the flags stay
        ' 0.
        For UnitNr = 0 To game.Data.UnitCounter
            game.Data.UnitObj(UnitNr).TempEncircled = 0
        Next

        OpGroupCharHQ = GetGroupHQ(OpGroup)

        Dim hqbonus As Boolean
        hqbonus = True
        Dim a, CurrentData As Integer

        ' Pass a = 0 traces the group HQ against SupplyMatrixReal, and pass a = 1 traces every
        ' other listed unit against the OpHQ grids. If the group HQ is not an HQ, a is forced to
        ' 2, so one combined pass checks every listed unit against SupplyMatrixReal, and the For
        ' ends when a steps to 3.
        For a = 0 To 1
            If a = 0 And game.Data.UnitObj(OpGroupCharHQ).IsHQ = 0 Then
                'If first loop our HighHQ is not on map, so we only check allied units, only loop 1
                'If second loop, also check all enemy units together (check as HQ), only loop 1
                hqbonus = True
                a = 2
            End If
            If a = 0 Or a = 2 Then
                'only check allied units (but first time also check HHQ)
                For i = 1 To MoveMatrixCounter
                    UnitNr = MoveMatrixUnit(i)
                    ' In pass 0 only the group HQ is traced here; in the combined pass 2 every
                    ' listed unit is.
                    If UnitNr = OpGroupCharHQ Or a = 2 Then


                        'Determine the supply reach of the unit. We only calculate for units that are encircled.
                        CurrentData = 1
                        ' The threshold is RuleVar(52), capped at the unit's own hex value minus
                        ' RuleVar(51) and floored at 0. Example: an own hex value of 12 with
                        ' RuleVar(51) at 4 gives a cap of 8, so RequiredSupply becomes 8 whenever
                        ' RuleVar(52) is larger.
                        RequiredSupply = CInt(game.Data.RuleVar(52))
                        Dim maxSupply As Integer = Math.Max(0, CInt(SupplyMatrixReal(game.Data.UnitObj(UnitNr).X, game.Data.UnitObj(UnitNr).Y) - game.Data.RuleVar(51)))  'if unit used some supply putting its supply to 0, do not allow it to go
                        If RequiredSupply > maxSupply Then RequiredSupply = maxSupply
                        'harder than is own supplyinrequired!

                        MovePoints = 0

                        'do we have supply on dio now
                        pos.x = game.Data.UnitObj(UnitNr).TempX
                        pos.y = game.Data.UnitObj(UnitNr).TempY
                        pos.onmap = False
                        ' A TempX or TempY of -1 leaves pos off the map, so the loop never runs,
                        ' CurrentData stays 1 and no penalty is charged.
                        If pos.x > -1 And pos.y > -1 Then
                            pos.onmap = True
                        End If


                        ' Each round sets CurrentData to 0 and only sets it back to 1 when it can
                        ' step to a came-from hex. A round that cannot step charges the penalty,
                        ' and the loop then ends because CurrentData is 0, so each unit is charged
                        ' at most once per walk.
                        Do While pos.onmap = True And CurrentData = 1
                            CurrentData = 0


                            'is field we are checking within supply distance of unit itself (true means yes)
                            If SupplyMatrixReal(game.Data.UnitObj(UnitNr).X, game.Data.UnitObj(UnitNr).Y) <= RequiredSupply Then
                                'it is so we have supply yes to next line
                                CurrentData = 1
                                Exit Do
                            End If

                            ' Steps are only taken while the current hex is ours, either by its
                            ' map regime or in the TempOwner grid. On any other hex no step is
                            ' made, and the round ends in a penalty unless the hex already meets
                            ' RequiredSupply below.
                            If GetRegime(game.Data.MapObj(0).HexObj(pos.x, pos.y).Regime) = GetGameDataTurn() Or GetGameDataTurn() = GetRegime(TempOwner(pos.x, pos.y)) Then

                                'first is there is already a calculation in SupplyMatrixReal for
                                'the supply from this pos in SupplyMatrixReal
                                If SupplyMatrixReal(pos.x, pos.y) <= game.Data.RuleVar(52) Then
                                    ' Follows the real supply path one hex back, but only if
                                    ' TempOwner marks the current hex as ours or the hex has no
                                    ' regime (-1).
                                    posCameFrom = SupplyMatrixRealCameFrom(pos.x, pos.y)
                                    If GetGameDataTurn() = GetRegime(TempOwner(pos.x, pos.y)) Or game.Data.MapObj(0).HexObj(pos.x, pos.y).Regime = -1 Then
                                        pos = posCameFrom
                                        CurrentData = 1
                                    End If
                                End If


                                ' Falls back to the prognosis grid only when the real grid gave no
                                ' step. Here ownership is tested on the came-from hex in
                                ' TempOwner, or by the current hex having regime -1.
                                If CurrentData = 0 And SupplyMatrixPrognosis(pos.x, pos.y) <= game.Data.RuleVar(52) Then
                                    posCameFrom = SupplyMatrixPrognosisCameFrom(pos.x, pos.y)
                                    If GetGameDataTurn() = GetRegime(TempOwner(posCameFrom.x, posCameFrom.y)) Or game.Data.MapObj(0).HexObj(pos.x, pos.y).Regime = -1 Then
                                        pos = posCameFrom
                                        CurrentData = 1
                                    End If
                                End If


                            End If

                            ' Ends the walk without a penalty once the current hex's real value is
                            ' within RequiredSupply. CurrentData keeps whatever this round set,
                            ' and the hqbonus test after the loop reads it.
                            If SupplyMatrixReal(pos.x, pos.y) <= RequiredSupply Then
                                Exit Do
                            End If

                            'if no supply from DIO 

                            If CurrentData = 0 Then

                                ' An HQ's penalty scales with its power relative to the average.
                                ' An HQ at twice average power gets 100 × 2 × 0.75 = 150 here,
                                ' then × 3 for being an HQ = 450. Other units start at a flat 150.
                                If game.Data.UnitObj(UnitNr).IsHQ And AbsolutePowerPoints > 0 Then
                                    ditchfactor = CInt(100 * (CDbl(game.HandyFunctionsObj.GetPowerPtsAbsolute(UnitNr, False, True)) / AbsolutePowerPoints) * 0.75)
                                Else
                                    ditchfactor = 150
                                End If

                                ' Multipliers stack, and each product is stored back into an
                                ' Integer, rounding to even on .5. A non-HQ at 150 with SupplyIn
                                ' under a quarter of SupplyInReq becomes 375; if Supply is also
                                ' under a tenth of SupplyInReq, 375 × 1.5 = 562.5 is stored as
                                ' 562.
                                If game.Data.UnitObj(UnitNr).SupplyIn < game.Data.UnitObj(UnitNr).SupplyInReq * 0.25 Then ditchfactor *= 2.5
                                If game.Data.UnitObj(UnitNr).Supply < game.Data.UnitObj(UnitNr).SupplyInReq * 0.1 Then ditchfactor *= 1.5
                                If game.Data.UnitObj(UnitNr).IsHQ Then ditchfactor *= 3


                                ' Test calls used to compare candidate moves leave unit flags
                                ' untouched and only return the score.
                                If IsTest = False Then
                                    game.Data.UnitObj(UnitNr).TempEncircled = 1
                                End If

                                If makelog Then
                                    AddLog("NO EASY SUPPLY ROUTE TO HIGH HQ for " & game.Data.UnitObj(UnitNr).Name & ". Penalty pts =" & Str(ditchfactor))
                                End If

                                If game.Data.UnitObj(OpGroupCharHQ).AIFallback > -1 Then
                                    If game.Data.UnitObj(UnitNr).FinalX = Me.AreaCenter(game.Data.UnitObj(OpGroupCharHQ).AIFallback).x AndAlso game.Data.UnitObj(UnitNr).FinalY = Me.AreaCenter(game.Data.UnitObj(OpGroupCharHQ).AIFallback).y Then
                                    End If
                                End If

                                ' Accumulates into the function's own return value, which starts
                                ' at 0 and is multiplied by 8 at the end.
                                GetOurSelvesEncircledScore += ditchfactor

                            End If

                        Loop

                        ' A failed group HQ trace in pass 0 clears hqbonus. In pass 1 this makes
                        ' every other unit's walk fail and halves its base penalty.
                        If CurrentData = 0 And a = 0 Then
                            hqbonus = False
                        End If
                    End If
                Next


                ' Hard walk for the group HQ. Besides the real and prognosis came-from pointers,
                ' it may step to a neighbouring own hex, and it uses ptemp3 to avoid revisiting
                ' hexes.
                For i = 1 To MoveMatrixCounter
                    UnitNr = MoveMatrixUnit(i)
                    If OpGroupCharHQ = UnitNr Then

                        ' ptemp3 is zeroed for each traced unit, so hexes visited by one unit's
                        ' walk do not block another's.
                        For j = 0 To game.Data.MapObj(0).MapWidth
                            For k = 0 To game.Data.MapObj(0).MapHeight
                                ptemp3(j, k) = 0
                            Next
                        Next

                        ' Unlike the easy walk, this loop also stops on reaching a hex whose
                        ' SupplyMatrixReal value is 0, and ownership is read from TempCounterOwner
                        ' instead of TempOwner.
                        CurrentData = 1
                        pos.x = game.Data.UnitObj(UnitNr).TempX
                        pos.y = game.Data.UnitObj(UnitNr).TempY
                        pos.onmap = False

                        MovePoints = 0
                        RequiredSupply = CInt(game.Data.RuleVar(52))
                        Dim maxSupply As Integer = Math.Max(0, CInt(SupplyMatrixReal(game.Data.UnitObj(UnitNr).X, game.Data.UnitObj(UnitNr).Y) - game.Data.RuleVar(51)))  'if unit used some supply putting its supply to 0, do not allow it to go
                        If RequiredSupply > maxSupply Then RequiredSupply = maxSupply
                        'harder than is own supplyinrequired!

                        'first determine which supplysources used, we check through empty path adjacency or through free supply

                        If pos.x > -1 And pos.y > -1 Then
                            pos.onmap = True
                        End If


                        ' If pos is off the map or the start hex's value is 0, the loop does not
                        ' run and no penalty is charged.
                        Do While pos.onmap = True AndAlso CurrentData = 1 AndAlso SupplyMatrixReal(pos.x, pos.y) <> 0
                            CurrentData = 0

                            'is field we are checking within supply distance of unit
                            If SupplyMatrixReal(pos.x, pos.y) <= game.Data.RuleVar(52) Then
                                ' Steps taken from the real grid are counted. After 25 of them the
                                ' walk stops with CurrentData at 1, so a long but unbroken route
                                ' is not penalised.
                                posCameFrom = SupplyMatrixRealCameFrom(pos.x, pos.y)
                                If ptemp3(posCameFrom.x, posCameFrom.y) = 0 Then
                                    If GetGameDataTurn() = GetRegime(TempCounterOwner(posCameFrom.x, posCameFrom.y)) Or game.Data.MapObj(0).HexObj(posCameFrom.x, posCameFrom.y).Regime = -1 Then
                                        pos = posCameFrom

                                        CurrentData = 1
                                        MovePoints = MovePoints + 1
                                        If MovePoints >= 25 Then
                                            Exit Do
                                        End If

                                    End If
                                End If
                            End If

                            ' Prognosis steps in the hard walk do not count toward the 25-step
                            ' limit.
                            If CurrentData = 0 And SupplyMatrixPrognosis(pos.x, pos.y) <= game.Data.RuleVar(52) Then
                                posCameFrom = SupplyMatrixPrognosisCameFrom(pos.x, pos.y)
                                If ptemp3(posCameFrom.x, posCameFrom.y) = 0 Then
                                    If GetGameDataTurn() = GetRegime(TempCounterOwner(posCameFrom.x, posCameFrom.y)) Or game.Data.MapObj(0).HexObj(posCameFrom.x, posCameFrom.y).Regime = -1 Then
                                        pos = posCameFrom
                                        CurrentData = 1
                                    End If
                                End If
                            End If

                            If CurrentData = 0 Then
                                posCameFrom.onmap = False
                                ' Of the six neighbours, picks the on-map, own-counter-owned,
                                ' unvisited hex with the lowest prognosis value below
                                ' RequiredSupply; on a tie, the neighbour found first is kept.
                                ' Example: prognosis values 7, 4 and 4 in directions 2, 3 and 5,
                                ' with RequiredSupply at 6, pick direction 3.
                                For j = 1 To 6
                                    tmpCoord = game.HandyFunctionsObj.HexNeighbour(pos.x, pos.y, 0, j)
                                    If tmpCoord.onmap Then
                                        If GetGameDataTurn() = GetRegime(TempCounterOwner(tmpCoord.x, tmpCoord.y)) Then
                                            If ptemp3(tmpCoord.x, tmpCoord.y) = 0 Then
                                                If SupplyMatrixPrognosis(tmpCoord.x, tmpCoord.y) < RequiredSupply Then
                                                    If posCameFrom.onmap = False Then
                                                        posCameFrom = tmpCoord
                                                    Else
                                                        If SupplyMatrixPrognosis(tmpCoord.x, tmpCoord.y) < SupplyMatrixPrognosis(posCameFrom.x, posCameFrom.y) Then
                                                            posCameFrom = tmpCoord
                                                        End If

                                                    End If
                                                End If
                                            End If


                                        End If
                                    End If

                                Next

                                ' The chosen neighbour is marked as visited, which keeps the walk
                                ' from cycling between neighbours. Came-from steps check ptemp3
                                ' but never set it.
                                If posCameFrom.onmap Then
                                    pos = posCameFrom
                                    CurrentData = 1
                                    ptemp3(posCameFrom.x, posCameFrom.y) = 1
                                End If

                            End If

                            ' Same success test as the easy walk: reaching a hex within
                            ' RequiredSupply ends the walk with no penalty.
                            If SupplyMatrixReal(pos.x, pos.y) <= RequiredSupply Then
                                Exit Do
                            End If

                            If CurrentData = 0 Then

                                ' The hard-walk HQ penalty uses a factor of 0.25 instead of 0.75,
                                ' so the same HQ at twice average power starts at 50 before the ×
                                ' 3 for being an HQ.
                                If game.Data.UnitObj(UnitNr).IsHQ And AbsolutePowerPoints > 0 Then
                                    ditchfactor = CInt(100 * (CDbl(game.HandyFunctionsObj.GetPowerPtsAbsolute(UnitNr, False, True)) / AbsolutePowerPoints) * 0.25)
                                Else
                                    ' The non-HQ base comes from the constant
                                    ' STRATEGY_MINIMUMEPATURN rather than 150, and the low-Supply
                                    ' multiplier below is 3 instead of 1.5.
                                    ditchfactor = STRATEGY_MINIMUMEPATURN
                                End If

                                If game.Data.UnitObj(UnitNr).SupplyIn < game.Data.UnitObj(UnitNr).SupplyInReq * 0.25 Then ditchfactor *= 2.5
                                If game.Data.UnitObj(UnitNr).Supply < game.Data.UnitObj(UnitNr).SupplyInReq * 0.1 Then ditchfactor *= 3
                                If game.Data.UnitObj(UnitNr).IsHQ Then ditchfactor *= 3


                                ' Overwrites the 1 set by a failed easy walk, so 2 marks units
                                ' with no hard route.
                                If IsTest = False Then
                                    game.Data.UnitObj(UnitNr).TempEncircled = 2
                                End If

                                If makelog Then
                                    AddLog("NO HARD SUPPLY ROUTE TO HIGH HQ for " & game.Data.UnitObj(UnitNr).Name & ". Penalty pts =" & Str(ditchfactor))
                                End If

                                If game.Data.UnitObj(OpGroupCharHQ).AIFallback > -1 Then
                                    If game.Data.UnitObj(UnitNr).FinalX = Me.AreaCenter(game.Data.UnitObj(OpGroupCharHQ).AIFallback).x AndAlso game.Data.UnitObj(UnitNr).FinalY = Me.AreaCenter(game.Data.UnitObj(OpGroupCharHQ).AIFallback).y Then
                                    End If
                                End If

                                GetOurSelvesEncircledScore += ditchfactor

                            End If

                        Loop

                        If CurrentData = 0 And a = 0 Then
                            hqbonus = False
                        End If


                    End If
                Next
            End If

            ' Pass 1 runs only when the group HQ is an HQ. It traces every other listed unit
            ' against the OpHQ supply grids, with RuleVar(53) as the step limit.
            If a = 1 Then


                For i = 1 To MoveMatrixCounter
                    UnitNr = MoveMatrixUnit(i)
                    If UnitNr <> OpGroupCharHQ Then


                        CurrentData = 1
                        pos.x = game.Data.UnitObj(UnitNr).TempX
                        pos.y = game.Data.UnitObj(UnitNr).TempY
                        ' A unit with no planned hex is traced from its current map hex instead.
                        If pos.x = -1 Then
                            pos.x = game.Data.UnitObj(UnitNr).X
                            pos.y = game.Data.UnitObj(UnitNr).Y
                        End If
                        pos.onmap = False

                        'first determine which supplysources used, we check through empty path adjacency or through free supply

                        If pos.x > -1 And pos.y > -1 Then
                            pos.onmap = True
                        End If

                        Do While pos.onmap = True AndAlso CurrentData = 1 AndAlso SupplyMatrixOpHQReal(pos.x, pos.y) <> 0
                            CurrentData = 0

                            'is field we are checking within supply distance of unit
                            If SupplyMatrixOpHQReal(game.Data.UnitObj(UnitNr).X, game.Data.UnitObj(UnitNr).Y) <= game.Data.RuleVar(52) Then
                                'it is so we have supply yes
                                CurrentData = 1
                                ' When the unit's current map hex in the OpHQ grid is already
                                ' within RuleVar(52), the loop jumps straight to the next unit. No
                                ' penalty is charged, even when hqbonus is False.
                                Continue For
                            End If

                            ' Only the checked hex's ownership gates these steps: its map regime
                            ' is ours, TempOwner matches game.Data.Turn directly, or the hex has
                            ' no regime.
                            If GetRegime(game.Data.MapObj(0).HexObj(pos.x, pos.y).Regime) = GetGameDataTurn() Or game.Data.Turn = TempOwner(pos.x, pos.y) Or game.Data.MapObj(0).HexObj(pos.x, pos.y).Regime = -1 Then

                                'first is there is already a calculation in SupplyMatrixReal for
                                'the supply from this pos in SupplyMatrixReal
                                If SupplyMatrixOpHQReal(pos.x, pos.y) <= game.Data.RuleVar(53) Then
                                    posCameFrom = SupplyMatrixOpHQRealCameFrom(pos.x, pos.y)
                                    If GetGameDataTurn() = GetRegime(TempOwner(pos.x, pos.y)) Then 'if the posCamefrom is already checked (Temp() then we are  OK here)
                                        ' A real OpHQ step moves to the came-from hex and then
                                        ' jumps to the next unit at once, so a single real step
                                        ' counts as a found route.
                                        pos = posCameFrom
                                        CurrentData = 1
                                        Continue For
                                    End If
                                End If


                                ' A prognosis step instead keeps the loop going, with the next
                                ' round starting from the came-from hex.
                                If CurrentData = 0 And SupplyMatrixOpHQPrognosis(pos.x, pos.y) <= game.Data.RuleVar(53) Then
                                    posCameFrom = SupplyMatrixOpHQPrognosisCameFrom(pos.x, pos.y)
                                    If GetGameDataTurn() = GetRegime(TempOwner(posCameFrom.x, posCameFrom.y)) Then 'if the posCamefrom is already checked (Temp() then we are  OK here)
                                        pos = posCameFrom
                                        CurrentData = 1
                                    End If
                                End If


                            End If

                            ' Without the HQ bonus, every round that gets this far counts as
                            ' failed, so the unit is charged once and the loop ends.
                            If hqbonus = False Then
                                CurrentData = 0
                            End If

                            If CurrentData = 0 Then

                                If game.Data.UnitObj(UnitNr).IsHQ And AbsolutePowerPoints > 0 Then
                                    ditchfactor = CInt(100 * (CDbl(game.HandyFunctionsObj.GetPowerPtsAbsolute(UnitNr, False, True)) / AbsolutePowerPoints) * 0.75)
                                Else
                                    ditchfactor = 150
                                End If
                                ' Halving comes before the supply and HQ multipliers. A non-HQ at
                                ' 150 becomes 75, then 187.5, stored as 188, if SupplyIn is low.
                                If hqbonus = False Then ditchfactor /= 2
                                If game.Data.UnitObj(UnitNr).SupplyIn < game.Data.UnitObj(UnitNr).SupplyInReq * 0.25 Then ditchfactor *= 2.5
                                If game.Data.UnitObj(UnitNr).Supply < game.Data.UnitObj(UnitNr).SupplyInReq * 0.1 Then ditchfactor *= 1.5
                                If game.Data.UnitObj(UnitNr).IsHQ Then ditchfactor *= 3

                                If IsTest = False Then
                                    game.Data.UnitObj(UnitNr).TempEncircled = 1
                                End If

                                If makelog Then
                                    AddLog("NO EASY SUPPLY ROUTE TO OPHQ for " & game.Data.UnitObj(UnitNr).Name & ". Penalty pts =" & Str(ditchfactor))
                                End If

                                If game.Data.UnitObj(OpGroupCharHQ).AIFallback > -1 Then
                                    If game.Data.UnitObj(UnitNr).FinalX = Me.AreaCenter(game.Data.UnitObj(OpGroupCharHQ).AIFallback).x AndAlso game.Data.UnitObj(UnitNr).FinalY = Me.AreaCenter(game.Data.UnitObj(OpGroupCharHQ).AIFallback).y Then
                                    End If
                                End If

                                GetOurSelvesEncircledScore += ditchfactor
                            End If

                        Loop


                    End If
                Next

                ' Hard OpHQ walk for every other unit. It mirrors the group HQ's hard walk but
                ' uses the OpHQ grids, with RuleVar(53) as both the step limit and the neighbour
                ' limit.
                For i = 1 To MoveMatrixCounter
                    UnitNr = MoveMatrixUnit(i)
                    If UnitNr <> OpGroupCharHQ Then


                        For j = 0 To game.Data.MapObj(0).MapWidth
                            For k = 0 To game.Data.MapObj(0).MapHeight
                                ptemp3(j, k) = 0
                            Next
                        Next

                        CurrentData = 1
                        pos.x = game.Data.UnitObj(UnitNr).TempX
                        pos.y = game.Data.UnitObj(UnitNr).TempY
                        pos.onmap = False

                        MovePoints = 0
                        If pos.x = -1 Then
                            pos.x = game.Data.UnitObj(UnitNr).X
                            pos.y = game.Data.UnitObj(UnitNr).Y
                        End If

                        'first determine which supplysources used, we check through empty path adjacency or through free supply

                        If pos.x > -1 And pos.y > -1 Then
                            pos.onmap = True
                        End If

                        Do While pos.onmap = True AndAlso CurrentData = 1 AndAlso SupplyMatrixOpHQReal(pos.x, pos.y) <> 0
                            CurrentData = 0


                            'is field we are checking within supply distance of unit
                            If SupplyMatrixOpHQReal(pos.x, pos.y) <= game.Data.RuleVar(53) Then
                                posCameFrom = SupplyMatrixOpHQRealCameFrom(pos.x, pos.y)
                                If ptemp3(posCameFrom.x, posCameFrom.y) = 0 Then
                                    If GetGameDataTurn() = GetRegime(TempCounterOwner(posCameFrom.x, posCameFrom.y)) Or game.Data.MapObj(0).HexObj(posCameFrom.x, posCameFrom.y).Regime = -1 Then
                                        pos = posCameFrom

                                        CurrentData = 1
                                        MovePoints = MovePoints + 1
                                        ' Reaching the ROLEARMOUR step count ends this unit's walk
                                        ' with no penalty and moves on to the next unit.
                                        If MovePoints >= ROLEARMOUR Then
                                            Continue For
                                        End If

                                    End If
                                End If
                            End If


                            'check if we can use free supply from an enemy unit or allied unit we go through (but only when within 0.5 range of supply unit)
                            If CurrentData = 0 And SupplyMatrixOpHQPrognosis(pos.x, pos.y) <= game.Data.RuleVar(53) Then
                                posCameFrom = SupplyMatrixOpHQPrognosisCameFrom(pos.x, pos.y)
                                If ptemp3(posCameFrom.x, posCameFrom.y) = 0 Then
                                    If GetGameDataTurn() = GetRegime(TempCounterOwner(posCameFrom.x, posCameFrom.y)) Or game.Data.MapObj(0).HexObj(posCameFrom.x, posCameFrom.y).Regime = -1 Then
                                        pos = posCameFrom
                                        CurrentData = 1
                                    End If
                                End If
                            End If

                            If CurrentData = 0 Then
                                posCameFrom.onmap = False
                                For j = 1 To 6
                                    tmpCoord = game.HandyFunctionsObj.HexNeighbour(pos.x, pos.y, 0, j)
                                    If tmpCoord.onmap Then
                                        ' Here neighbour ownership is compared through GetRegime
                                        ' on both sides.
                                        If GetRegime(game.Data.Turn) = GetRegime(TempCounterOwner(tmpCoord.x, tmpCoord.y)) Then
                                            If ptemp3(tmpCoord.x, tmpCoord.y) = 0 Then
                                                If SupplyMatrixOpHQPrognosis(tmpCoord.x, tmpCoord.y) < game.Data.RuleVar(53) Then
                                                    If posCameFrom.onmap = False Then
                                                        posCameFrom = tmpCoord
                                                    Else
                                                        If SupplyMatrixOpHQPrognosis(tmpCoord.x, tmpCoord.y) < SupplyMatrixOpHQPrognosis(posCameFrom.x, posCameFrom.y) Then
                                                            posCameFrom = tmpCoord
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next

                                ' Marks the chosen neighbour so later rounds of this unit's walk
                                ' cannot pick it again.
                                If posCameFrom.onmap Then
                                    pos = posCameFrom
                                    CurrentData = 1
                                    ptemp3(posCameFrom.x, posCameFrom.y) = 1
                                End If

                            End If


                            ' As in the easy OpHQ walk, a missing HQ bonus fails the round even
                            ' after a successful step.
                            If hqbonus = False Then
                                CurrentData = 0
                            End If


                            If CurrentData = 0 Then

                                If game.Data.UnitObj(UnitNr).IsHQ And AbsolutePowerPoints > 0 Then
                                    ditchfactor = CInt(100 * (CDbl(game.HandyFunctionsObj.GetPowerPtsAbsolute(UnitNr, False, True)) / AbsolutePowerPoints) * 0.25)
                                Else
                                    ditchfactor = STRATEGY_MINIMUMEPATURN
                                End If
                                If hqbonus = False Then ditchfactor /= 2
                                If game.Data.UnitObj(UnitNr).SupplyIn < game.Data.UnitObj(UnitNr).SupplyInReq * 0.25 Then ditchfactor *= 2.5
                                If game.Data.UnitObj(UnitNr).Supply < game.Data.UnitObj(UnitNr).SupplyInReq * 0.1 Then ditchfactor *= 3
                                If game.Data.UnitObj(UnitNr).IsHQ Then ditchfactor *= 3


                                If IsTest = False Then
                                    game.Data.UnitObj(UnitNr).TempEncircled = 2
                                End If

                                If makelog Then
                                    AddLog("NO HARD SUPPLY ROUTE TO OPHQ for " & game.Data.UnitObj(UnitNr).Name & ". Penalty pts =" & Str(ditchfactor))
                                End If

                                If game.Data.UnitObj(OpGroupCharHQ).AIFallback > -1 Then
                                    If game.Data.UnitObj(UnitNr).FinalX = Me.AreaCenter(game.Data.UnitObj(OpGroupCharHQ).AIFallback).x AndAlso game.Data.UnitObj(UnitNr).FinalY = Me.AreaCenter(game.Data.UnitObj(OpGroupCharHQ).AIFallback).y Then
                                    End If
                                End If

                                GetOurSelvesEncircledScore += ditchfactor
                            End If

                        Loop

                    End If
                Next

            End If

        Next

        ' Every penalty is scaled by 8 in the returned total; for example, one easy-walk penalty
        ' of 150 and nothing else returns 1200.
        GetOurSelvesEncircledScore = GetOurSelvesEncircledScore * 8

    End Function

    ''' <summary>
    ''' Rebuilds EnemyPowerDispersed so that each hex holds the summed influence of hostile stacks
    ''' within five hexes. Each stack's total TempUnitPower is divided by the square of distance
    ''' plus one.
    ''' </summary>
    Public Sub MakeEnemyPowerDispersed()

        Dim Radius2 As Integer
        Dim HexPowerValue As Integer
        Dim FriendlyPower As Integer
        Dim x, y, x2, y2, k As Integer
        Dim UnitNr As Integer

        ' ReDim without Preserve gives a fresh zeroed grid, so values from an earlier call never
        ' carry over.
        ReDim EnemyPowerDispersed(0 To game.Data.MapObj(0).MapWidth, 0 To game.Data.MapObj(0).MapHeight)

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight

                ' Only hexes that IsHostileNotSelf reports as hostile to the side to move, and
                ' that hold at least one unit, contribute.
                If game.HandyFunctionsObj.IsHostileNotSelf(game.Data.MapObj(0).HexObj(x, y).Regime, game.Data.Turn) Then
                    If game.Data.MapObj(0).HexObj(x, y).UnitCounter > -1 Then
                        FriendlyPower = 0
                        For k = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
                            UnitNr = game.Data.MapObj(0).HexObj(x, y).UnitList(k)
                            ' The power of all units in the hex is pooled before spreading; a
                            ' stack whose total is 0 or less adds nothing.
                            FriendlyPower += game.Data.UnitObj(UnitNr).TempUnitPower
                        Next
                        If FriendlyPower > 0 Then
                            ' Scans a square window of up to 11 by 11 hexes, clipped at the map
                            ' edges; the distance test below then drops hexes more than 5 away.
                            For x2 = Math.Max(0, x - 5) To Math.Min(x + 5, game.Data.MapObj(0).MapWidth)
                                For y2 = Math.Max(0, y - 5) To Math.Min(y + 5, game.Data.MapObj(0).MapHeight)
                                    ' Example: a stack of power 900 adds 900 to its own hex, 225
                                    ' at distance 1, 100 at 2, 56 at 3 (900/16 = 56.25), 36 at 4
                                    ' and 25 at 5. At distance 6 or more, (d+1)² exceeds 36, so it
                                    ' adds 0.
                                    Radius2 = game.HandyFunctionsObj.Distance(x, y, 0, x2, y2, 0, 6) + 1
                                    Radius2 *= Radius2
                                    HexPowerValue = 0
                                    If Radius2 <= 36 Then
                                        HexPowerValue = CInt(FriendlyPower / Radius2)
                                    End If
                                    EnemyPowerDispersed(x2, y2) += HexPowerValue

                                Next
                            Next

                        End If
                    End If

                End If

            Next
        Next


    End Sub

    ''' <summary>
    ''' Same spreading as the enemy grid, but for allied or own hexes, with OpGroup's units placed
    ''' at their planned TempX/TempY instead of their current map hexes.
    ''' </summary>
    Public Sub MakeFriendlyPowerDispersed()

        Dim Radius2 As Integer
        Dim HexPowerValue As Integer
        Dim FriendlyPower As Integer
        Dim x, y, x2, y2, k, h As Integer
        Dim UnitNr As Integer
        ReDim FriendlyPowerDispersed(0 To game.Data.MapObj(0).MapWidth, 0 To game.Data.MapObj(0).MapHeight)

        For x = 0 To game.Data.MapObj(0).MapWidth
            For y = 0 To game.Data.MapObj(0).MapHeight

                If game.HandyFunctionsObj.IsAlliedOrSelf(game.Data.MapObj(0).HexObj(x, y).Regime, game.Data.Turn, False) Then
                    If game.Data.MapObj(0).HexObj(x, y).UnitCounter > -1 Then
                        FriendlyPower = 0
                        For k = 0 To game.Data.MapObj(0).HexObj(x, y).UnitCounter
                            UnitNr = game.Data.MapObj(0).HexObj(x, y).UnitList(k)
                            ' OpGroup units left out here are added once, at their planned hex, in
                            ' the loop further down.
                            If game.Data.UnitObj(UnitNr).AIGroup <> OpGroup Then 'we do not count unit power of units of OpGroup already added earlier
                                FriendlyPower += game.Data.UnitObj(UnitNr).TempUnitPower
                            End If
                        Next
                        If FriendlyPower > 0 Then
                            For x2 = Math.Max(0, x - 5) To Math.Min(x + 5, game.Data.MapObj(0).MapWidth)
                                For y2 = Math.Max(0, y - 5) To Math.Min(y + 5, game.Data.MapObj(0).MapHeight)
                                    Radius2 = game.HandyFunctionsObj.Distance(x, y, 0, x2, y2, 0, 6) + 1
                                    Radius2 *= Radius2
                                    HexPowerValue = 0
                                    If Radius2 <= 36 Then
                                        HexPowerValue = CInt(FriendlyPower / Radius2)
                                    End If
                                    FriendlyPowerDispersed(x2, y2) += HexPowerValue

                                Next
                            Next
                        End If
                    End If

                End If

            Next
        Next

        ' Each listed unit is spread on its own rather than pooled with others in the same hex.
        ' Because CInt rounds each share separately, two units of power 2 in one hex each add 2/4
        ' = 0.5, rounded to 0, at distance 1, where a pooled 4 would add 1.
        For h = 1 To MoveMatrixCounter
            UnitNr = MoveMatrixUnit(h)
            x = game.Data.UnitObj(UnitNr).TempX
            y = game.Data.UnitObj(UnitNr).TempY
            ' Units whose planned hex is -1 add nothing in this loop.
            If x > -1 And y > -1 Then
                FriendlyPower = game.Data.UnitObj(UnitNr).TempUnitPower
                For x2 = Math.Max(0, x - 5) To Math.Min(x + 5, game.Data.MapObj(0).MapWidth)
                    For y2 = Math.Max(0, y - 5) To Math.Min(y + 5, game.Data.MapObj(0).MapHeight)
                        Radius2 = game.HandyFunctionsObj.Distance(x, y, 0, x2, y2, 0, 6) + 1
                        Radius2 *= Radius2
                        HexPowerValue = 0
                        If Radius2 <= 36 Then
                            HexPowerValue = CInt(FriendlyPower / Radius2)
                        End If
                        FriendlyPowerDispersed(x2, y2) += HexPowerValue

                    Next
                Next
            End If
        Next


    End Sub


End Class
