' Shifts simulated enemy strength between the areas of CurrentAreaGroup, changing AreaEnemy and
' StrAreaEntrench in place. A first pass caches three values for each enemy-supplied area: a
' transfer pool and two neighbour counts. A second pass runs only when not attacking or after
' round 2. It moves strength toward same-owner areas that have a higher
' GetAreaEnemyNeighbourCountFuzzyVP count. A final pass empties areas whose
' GetAreaFriendlyNeighbourCount2 count is zero into reachable areas, weighted by AreaFuzzyVP. The
' cached counts are not recomputed after transfers, so later passes use the first-pass values.
Imports System.Math
Partial Public Class NewAIClass

    ''' <summary>
    ''' round picks the transfer fraction in the last pass and gates the middle pass. makelog only
    ''' adds log lines for the middle pass.
    ''' </summary>
    Public Sub GetStrategyScore_MoveEnemy(ByVal round As Integer, ByVal makelog As Boolean)
        Dim j, i, TotValue, Value, NumNeighbour(), NumNeighbour2(), Transfer As Integer
        Dim RaiderAreaTransfer() As Integer
        Dim ratio As Single
        ' The arrays are indexed 1 to AreaCount. Entries for areas outside the group, or without
        ' EnemySupply = 1, stay 0.
        ReDim RaiderAreaTransfer(AreaCount), NumNeighbour(AreaCount), NumNeighbour2(AreaCount)

        For j = 1 To AreaCount
            If AreaGroup(j) = CurrentAreaGroup Then
                If EnemySupply(j) = 1 Then
                    ' This pool is one third of the area's starting strength, rounded by CInt.
                    ' Each middle-pass transfer takes a fifth of what remains, so repeated
                    ' transfers shrink. For example, 300 points give a pool of 99, then transfers
                    ' of 20 and 16.
                    RaiderAreaTransfer(j) = CInt(AreaEnemy(j) * 0.33)
                    NumNeighbour(j) = GetAreaEnemyNeighbourCountFuzzyVP(j)
                    NumNeighbour2(j) = GetAreaFriendlyNeighbourCount2(j)
                End If
            End If
        Next
        '===========================================================================
        ' coordination for attack with AI's attacks
        '===========================================================================
        If Attacker = False Or round > 2 Then
            ' An area with no enemy strength or an enemy-neighbour count of 0 is skipped, since
            ' Value is the divisor for ratio below.
            For i = 1 To AreaCount
                If AreaGroup(i) = CurrentAreaGroup Then
                    If GetRegime(AreaOwner(i)) <> GetGameDataTurn() And EnemySupply(i) = 1 And AreaEnemy(i) > 0 Then
                        Value = NumNeighbour(i)
                        If Value > 0 Then
                            For j = 1 To AreaCount
                                If AreaGroup(j) = CurrentAreaGroup Then
                                    ' When attacking without Meeting, only areas with an
                                    ' AreaBroadBorder value from 1 to 98 can receive. Otherwise
                                    ' any area in the group qualifies.
                                    If Attacker = False Or Meeting = True Or (AreaBroadBorder(i, j) > 0 And AreaBroadBorder(i, j) < 99) Then
                                        If GetRegime(AreaOwner(j)) <> GetGameDataTurn() Then
                                            If AreaOwner(j) = AreaOwner(i) And EnemySupply(j) = 1 Then
                                                If StrLandEnemySupply(j) = StrLandEnemySupply(i) Then
                                                    ' Strength flows only toward an area with a strictly
                                                    ' higher neighbour count, so two areas never
                                                    ' exchange strength with each other.
                                                    If NumNeighbour(j) > NumNeighbour(i) Then
                                                        ratio = NumNeighbour(j) / Value
                                                        ' The receiver must hold less than the source scaled
                                                        ' by ratio, minus a margin that grows with
                                                        ' RuleVar(828). For example, counts 2 and 4 give
                                                        ' ratio 2. With AreaEnemy(i) = 500 and RuleVar(828)
                                                        ' = 0, j must hold under 700.
                                                        If AreaEnemy(j) + 300 * (1 + game.Data.RuleVar(828)) < CInt(AreaEnemy(i) * ratio) Then
                                                            Transfer = CInt(RaiderAreaTransfer(i) * 0.2)
                                                            If game.Data.RuleVar(828) > 0 Then Transfer = CInt(Transfer / game.Data.RuleVar(828))
                                                            ' This weighted average counts the incoming points
                                                            ' at entrenchment 1. For example, 100 points at 50
                                                            ' plus a transfer of 20 gives CInt(5020 / 120) = 42.
                                                            StrAreaEntrench(j) = CInt((AreaEnemy(j) * StrAreaEntrench(j) + Transfer) / Max(1, AreaEnemy(j) + Transfer))
                                                            AreaEnemy(j) += Transfer
                                                            ' Both the pool and the area are reduced, so
                                                            ' AreaEnemy(i) loses at most the original third
                                                            ' across all receivers.
                                                            RaiderAreaTransfer(i) -= Transfer
                                                            AreaEnemy(i) -= Transfer
                                                            If makelog = True Then
                                                                AddLog("ENEMY AREA " & GetAreaName(i, True) & " TRANSFER TO " & GetAreaName(j, True) & " " & Str(Transfer) & " pts")
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Next
        End If
        For i = 1 To AreaCount
            If AreaGroup(i) = CurrentAreaGroup And EnemySupply(i) = 1 Then
                ' Only supplied areas held by a regime that is neither the turn's regime nor
                ' allied to it are drained here.
                If GetRegime(AreaOwner(i)) <> GetGameDataTurn() AndAlso game.HandyFunctionsObj.IsAlliedOrSelf(AreaOwner(i), GetGameDataTurn(), False) = False Then
                    Value = NumNeighbour2(i)
                    If Value = 0 And AreaEnemy(i) > 0 Then
                        ' Value = 0 means GetAreaFriendlyNeighbourCount2 found nothing for this
                        ' area. Only such areas with strength are emptied.
                        If i = ROLERAIDER Then i = i
                        TotValue = 0
                        ' TotValue sums the VP of eligible receivers: areas 1 to 98 steps away,
                        ' same supply, and with a nonzero count. When attacking without Meeting or
                        ' RuleVar(830) = 1, the receiver's VP must exceed the source's.
                        For j = 1 To AreaCount
                            If AreaGroup(j) = CurrentAreaGroup And i <> j Then
                                If AreaSteps(i, j) > 0 And AreaSteps(i, j) < 99 Then
                                    If Attacker = False Or (Meeting = True Or game.Data.RuleVar(830) = 1) Or AreaFuzzyVP(j) > AreaFuzzyVP(i) Then
                                        If EnemySupply(j) = 1 Then
                                            If StrLandEnemySupply(j) = StrLandEnemySupply(i) Then
                                                If NumNeighbour2(j) > 0 Then
                                                    TotValue += AreaFuzzyVP(j)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        If TotValue > 0 Then
                            For j = 1 To AreaCount
                                If AreaGroup(j) = CurrentAreaGroup And i <> j And EnemySupply(j) = 1 Then
                                    If AreaSteps(i, j) > 0 And AreaSteps(i, j) < 99 Then
                                        If Attacker = False Or (Meeting = True Or game.Data.RuleVar(830) = 1) Or AreaFuzzyVP(j) > AreaFuzzyVP(i) Then
                                            ' Unlike the TotValue sum, this also requires the
                                            ' owners to be allied or the same. Receivers left out
                                            ' by this test still count in TotValue, so the shares
                                            ' paid out can total less than the full fraction.
                                            If game.HandyFunctionsObj.IsAlliedOrSelf(AreaOwner(j), AreaOwner(i), False) = True And StrLandEnemySupply(j) = StrLandEnemySupply(i) Then
                                                If NumNeighbour2(j) > 0 Then
                                                    ' An attacker moves 20% only after round 2 and
                                                    ' nothing in rounds 1 to 2. A non-attacker moves 66%
                                                    ' in rounds 1 to 2 and everything afterwards.
                                                    If Attacker = True Then
                                                        If round > 2 Then
                                                            ' The fraction is taken from the current
                                                            ' AreaEnemy(i), which earlier receivers in this loop
                                                            ' have already reduced. For example, 1000 points in
                                                            ' round 1 for a non-attacker, with VP 60 and 40,
                                                            ' give 396 and then CInt(398 * 0.4) = 159.
                                                            Transfer = CInt((Int(AreaEnemy(i) * 0.2)) * (AreaFuzzyVP(j) / TotValue))
                                                            If game.Data.RuleVar(828) > 0 Then Transfer = CInt(Transfer / game.Data.RuleVar(828))
                                                            If Transfer > 0 And Transfer <= AreaEnemy(i) Then
                                                                StrAreaEntrench(j) = CInt((AreaEnemy(j) * StrAreaEntrench(j) + Transfer) / (AreaEnemy(j) + Transfer))
                                                                AreaEnemy(j) += Transfer
                                                                AreaEnemy(i) -= Transfer
                                                            End If
                                                        End If
                                                    ElseIf round <= 2 Then
                                                        Transfer = CInt((Int(AreaEnemy(i) * 0.66)) * (AreaFuzzyVP(j) / TotValue))
                                                        If game.Data.RuleVar(828) > 0 Then Transfer = CInt(Transfer / game.Data.RuleVar(828))
                                                        If Transfer > 0 Then
                                                            StrAreaEntrench(j) = CInt((AreaEnemy(j) * StrAreaEntrench(j) + Transfer) / (AreaEnemy(j) + Transfer))
                                                            AreaEnemy(j) += Transfer
                                                            AreaEnemy(i) -= Transfer
                                                        End If
                                                    Else
                                                        Transfer = CInt((Int(AreaEnemy(i) * 1)) * (AreaFuzzyVP(j) / TotValue))
                                                        If game.Data.RuleVar(828) > 0 Then Transfer = CInt(Transfer / game.Data.RuleVar(828))
                                                        If Transfer > 0 Then
                                                            StrAreaEntrench(j) = CInt((AreaEnemy(j) * StrAreaEntrench(j) + Transfer) / (AreaEnemy(j) + Transfer))
                                                            AreaEnemy(j) += Transfer
                                                            AreaEnemy(i) -= Transfer
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            ' Rounding and the RuleVar(828) division can leave the
                                            ' source slightly overdrawn. Here it is clamped to 0
                                            ' after each receiver.
                                            If 0 > AreaEnemy(i) Then AreaEnemy(i) = 0
                                        End If
                                    End If
                                End If
                            Next j
                            j = j
                        End If
                    End If
                End If
            End If
        Next
    End Sub
End Class
