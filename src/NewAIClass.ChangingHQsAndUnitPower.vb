' Reassigns headquarters for the units of the side whose turn it is, and rates unit combat power
' and role categories for the AI. ChangingHQs makes three passes over all units. First it re-links
' supply-starved HQs of group types 7, 6 and 5 to a better-placed HQ one type higher. Then it
' re-links supply-short ordinary units. Last, it gives units without an HQ one and pulls units
' back to an HQ inside their own AI group. Each pass reads per-hex values from
' game.EditObj.TempValue(0), where lower counts as better, and those values come from the most
' recent MakeMovePrediction2 call, so every read must follow the matching prediction. GetUnitPower
' folds many per-subformation factors into one integer, and MakeTempCategories stores a role-based
' category in each unit's TempCategory.
Imports System.Runtime.InteropServices


Partial Public Class NewAIClass

    ''' <summary>
    ''' Changes only the HQ field of units of the side whose turn it is. alllog only switches the
    ''' AddLog trace on or off and never affects which HQ is chosen.
    ''' </summary>
    Public Sub ChangingHQs(ByVal alllog As Boolean)
        ' Used as a vote tally indexed by unit number, one slot per possible HQ. It is re-created
        ' before each unit's vote in the last pass, so counts never carry over from one unit to
        ' the next.
        Dim StackGroupID(game.Data.UnitCounter) As Integer
        Dim tempvar As Integer
        Dim tempvar2 As Integer
        Dim h As Integer
        Dim a As Integer
        Dim gtype As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim woowhq As Integer
        Dim beststack As Integer
        Dim highest As Integer
        Dim lowestscore(,) As Object
        Dim m As Integer
        Dim n As Integer
        Dim regedi As Integer
        Dim bestunit As Integer
        ' VB upper bounds are inclusive, so indexes MapWidth and MapHeight are valid and match the
        ' 0-to-MapWidth loops below.
        ReDim lowestscore(game.Data.MapObj(0).MapWidth, game.Data.MapObj(0).MapHeight)

        If alllog = True Then AddLog("CHANGING HQS")
        If alllog = True Then AddLog("")

        For k = 0 To game.Data.MapObj(0).MapWidth
            For l = 0 To game.Data.MapObj(0).MapHeight
                ' 9999 is the starting value for the per-hex minimum kept below.
                lowestscore(k, l) = 9999
            Next
        Next

        ' RuleVar(335) marks the start of four blocks of four regime slots. In each block, slot +3
        ' greater than 0 enables the block, and slots +0 and +1 give the X and Y that the
        ' prediction starts from.
        If game.Data.RuleVar(335) > 0 Then
            For regedi = 0 To 3
                If game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 3 + regedi * 4) > 0 Then
                    If game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 0 + regedi * 4) > -1 Then
                        tempvar = AreaMatrixWide(game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 0 + regedi * 4), _
                                                 game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 1 + regedi * 4))

                        tempvar = game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 0 + regedi * 4)
                        tempvar2 = game.Data.RegimeObj(GetGameDataTurn()).RegimeSlot(game.Data.RuleVar(335) + 1 + regedi * 4)

                        ' Fills TempValue(0) from the slot's hex on map 0. RuleVar(3) is passed
                        ' here and is the same value later used as the outer acceptance bound.
                        game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), _
                                                                   tempvar, tempvar2, 0, True, True, True, True, False, True, False, False, _
                                                                   False, False, False, 0, False, False, False, False, -1, -1, -1, -1, _
                                                                   0, 9999, -1, 0, False, False, False, False, False, 0, 1.0!, 0, 0, False, 0, -1)

                    End If
                    For k = 0 To game.Data.MapObj(0).MapWidth
                        For l = 0 To game.Data.MapObj(0).MapHeight
                            ' Keeps the lowest value each hex reached over all enabled blocks.
                            If game.EditObj.TempValue(0).Value(k, l) < lowestscore(k, l) Then
                                lowestscore(k, l) = game.EditObj.TempValue(0).Value(k, l)
                            End If
                        Next
                    Next
                End If
            Next
        End If

        ' Group types are handled from 7 down to 5. An HQ of type j only looks for a superior of
        ' type j+1, so the higher tiers are re-linked first.
        For j = 7 To 5 Step -1

            For k = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(k).PreDef = -1 And game.Data.UnitObj(k).IsHQ = True Then

                    If game.Data.UnitObj(k).Regime = game.Data.Turn And game.Data.UnitObj(k).X > -1 And _
                        game.Data.UnitObj(k).PreDef = -1 Then

                        If GroupType(game.Data.UnitObj(k).AIGroup) = j Then
                            ' A requirement of 0 also triggers the check, alongside the plain case
                            ' of receiving less supply than required.
                            If game.Data.UnitObj(k).SupplyInReq > game.Data.UnitObj(k).SupplyIn Or game.Data.UnitObj(k).SupplyInReq = 0 Then

                                game.EditObj.AIProgressNow += 1
                                ' AIProgressNow is a wrapping progress counter that runs 0 to 100
                                ' and starts again.
                                If game.EditObj.AIProgressNow > 100 Then game.EditObj.AIProgressNow = 0

                                woowhq = game.Data.UnitObj(k).HQ
                                ' The reads of TempValue(0) below use the values this call leaves
                                ' there for the unit's own hex. With RuleVar(887) set, only an HQ
                                ' without a superior needs them.
                                If game.Data.RuleVar(887) <= 0 Or woowhq = -1 Then
                                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), _
                                                                               game.Data.UnitObj(k).X, game.Data.UnitObj(k).Y, game.Data.UnitObj(k).Map, True, True, True, _
                                                                               True, False, True, False, False, False, False, False, 0, False, False, False, _
                                                                               False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, _
                                                                               False, False, 0, 1.0!, 0, 0, False, 0, -1)
                                End If
                                ' Afterwards woowhq keeps the superior's index if its hex value is
                                ' within RuleVar(52). It becomes -1 if beyond RuleVar(52) but
                                ' within RuleVar(3), and -2 if beyond RuleVar(3). For example,
                                ' with RuleVar(52)=10 and RuleVar(3)=30, a value of 20 gives -1
                                ' and 40 gives -2. With RuleVar(887) set, 0 means only "keep the
                                ' current superior", not unit 0.
                                If woowhq > -1 Then
                                    If game.Data.RuleVar(887) > 0 Then
                                        woowhq = 0
                                    Else
                                        If game.EditObj.TempValue(0).Value(game.Data.UnitObj(woowhq).X, game.Data.UnitObj(woowhq).Y) > game.Data.RuleVar(3) Then
                                            woowhq = -2
                                        ElseIf game.EditObj.TempValue(0).Value(game.Data.UnitObj(woowhq).X, game.Data.UnitObj(woowhq).Y) > game.Data.RuleVar(52) Then
                                            woowhq = -1
                                        End If
                                    End If
                                End If


                                ' Negative means the HQ has no superior or its superior is too far
                                ' away, so a replacement is searched for.
                                If woowhq < 0 Then

                                    If alllog = True Then
                                        AddLog("HQ " & game.Data.UnitObj(k).Name & " has trouble receiving supply.")
                                    End If

                                    bestunit = -1
                                    beststack = -1
                                    ' highest starts at 9999 as the "nothing found" marker.
                                    ' Despite its name it tracks the lowest hex value seen, and
                                    ' the smallest value wins.
                                    highest = 9999
                                    For i = 0 To game.Data.UnitCounter
                                        If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).IsHQ = True Then


                                            If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).X > -1 And _
                                                    game.Data.UnitObj(i).PreDef = -1 Then

                                                ' A candidate must receive more than half its own
                                                ' requirement (for example, more than 50 of a
                                                ' SupplyInReq of 100) and be of type exactly j+1.
                                                ' Its hex value must be within RuleVar(51), or
                                                ' within the wider RuleVar(3) when the current
                                                ' superior was beyond RuleVar(3). Because the type
                                                ' is j+1, the HQ being fixed can never pick itself.
                                                If (game.Data.UnitObj(i).SupplyIn > (game.Data.UnitObj(i).SupplyInReq / 2)) And _
                                                   (GroupType(game.Data.UnitObj(i).AIGroup) = j + 1) And _
                                                   ((game.EditObj.TempValue(0).Value(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y) <= game.Data.RuleVar(51)) Or _
                                                    ((woowhq = -2) And (game.EditObj.TempValue(0).Value(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y) <= game.Data.RuleVar(3)))) Then
                                                    If game.EditObj.TempValue(0).Value(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y) < highest Then
                                                        beststack = i
                                                        highest = game.EditObj.TempValue(0).Value(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y)
                                                    End If
                                                End If
                                            End If

                                        End If
                                    Next

                                    ' The best candidate is accepted only if its value is below
                                    ' RuleVar(3). Otherwise the old HQ link stays unchanged.
                                    If highest < game.Data.RuleVar(3) Then
                                        If alllog = True And game.Data.UnitObj(k).HQ > -1 Then
                                            AddLog("old HQ was = " & game.Data.UnitObj(game.Data.UnitObj(k).HQ).Name)
                                        End If
                                        game.Data.UnitObj(k).HQ = beststack
                                        If alllog = True And beststack > -1 Then
                                            AddLog("new HQ assigned is = " & game.Data.UnitObj(beststack).Name)
                                        End If
                                    Else
                                        If alllog = True Then
                                            AddLog("no better hq found.")
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next


        ' This second pass handles ordinary units only from round 2 on. The unit must belong to an
        ' AI group of type 5 or lower and be strictly short of supply; a zero requirement does not
        ' trigger it here.
        For k = 0 To game.Data.UnitCounter

            If game.Data.Round > 1 And game.Data.UnitObj(k).PreDef = -1 And game.Data.UnitObj(k).IsHQ = False Then
                If game.Data.UnitObj(k).Regime = game.Data.Turn And game.Data.UnitObj(k).X > -1 And game.Data.UnitObj(k).PreDef = -1 And game.Data.UnitObj(k).AIGroup > -1 Then
                    If game.Data.UnitObj(k).SupplyInReq > game.Data.UnitObj(k).SupplyIn Then
                        If GroupType(game.Data.UnitObj(k).AIGroup) <= 5 Then

                            'HQ
                            woowhq = game.Data.UnitObj(k).HQ

                            game.EditObj.AIProgressNow += 1
                            If game.EditObj.AIProgressNow > 100 Then game.EditObj.AIProgressNow = 0

                            ' Same order as the HQ pass: the prediction must refresh TempValue(0)
                            ' before the superior's and candidates' hexes are read.
                            If game.Data.RuleVar(887) <= 0 Or woowhq = -1 Then
                                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), _
                                                                           game.Data.UnitObj(k).X, game.Data.UnitObj(k).Y, game.Data.UnitObj(k).Map, True, True, True, _
                                                                           True, False, True, False, False, False, False, False, 0, False, False, False, _
                                                                           False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, _
                                                                           False, False, 0, 1.0!, 0, 0, False, 0, -1)
                            End If
                            ' Same classification as for HQs: index kept within RuleVar(52), -1
                            ' beyond it, -2 beyond RuleVar(3), and 0 meaning "keep" when
                            ' RuleVar(887) is set.
                            If woowhq > -1 Then
                                If game.Data.RuleVar(887) > 0 Then
                                    woowhq = 0
                                Else
                                    If game.EditObj.TempValue(0).Value(game.Data.UnitObj(woowhq).X, game.Data.UnitObj(woowhq).Y) > game.Data.RuleVar(3) Then
                                        woowhq = -2
                                    ElseIf game.EditObj.TempValue(0).Value(game.Data.UnitObj(woowhq).X, game.Data.UnitObj(woowhq).Y) > game.Data.RuleVar(52) Then
                                        woowhq = -1
                                    End If
                                End If
                            End If


                            If woowhq < 0 Then

                                If alllog = True Then
                                    AddLog("Unit " & game.Data.UnitObj(k).Name & " has trouble receiving supply.")
                                End If

                                bestunit = -1
                                beststack = -1
                                highest = 9999
                                For i = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).IsHQ = True Then
                                        If game.Data.UnitObj(i).Regime = game.Data.Turn And game.Data.UnitObj(i).X > -1 And _
                                            game.Data.UnitObj(i).PreDef = -1 Then

                                            ' Unlike the HQ pass, there is no supply or group-type
                                            ' filter. Any own HQ on the map within the distance
                                            ' bound qualifies, and the lowest hex value wins.
                                            If ((game.EditObj.TempValue(0).Value(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y) <= game.Data.RuleVar(51)) _
                                                Or ((woowhq = -2) And (game.EditObj.TempValue(0).Value(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y) <= game.Data.RuleVar(3)))) Then
                                                If game.EditObj.TempValue(0).Value(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y) < highest Then
                                                    beststack = i
                                                    highest = game.EditObj.TempValue(0).Value(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y)
                                                End If
                                            End If
                                        End If
                                    End If
                                Next

                                ' The same RuleVar(3) acceptance bound as in the HQ pass applies
                                ' before the unit's HQ is overwritten.
                                If highest < game.Data.RuleVar(3) Then
                                    If alllog = True And game.Data.UnitObj(k).HQ > -1 Then
                                        AddLog("old HQ was = " & game.Data.UnitObj(game.Data.UnitObj(k).HQ).Name)
                                    End If
                                    game.Data.UnitObj(k).HQ = beststack
                                    If alllog = True And beststack > -1 Then
                                        AddLog("new HQ assigned is = " & game.Data.UnitObj(beststack).Name)
                                    End If
                                Else
                                    If alllog = True Then
                                        AddLog("no better hq found.")
                                    End If
                                End If

                            End If
                        End If


                    End If
                End If
            End If
        Next

        ' The final pass runs every round and covers both HQs and ordinary units. It first fills
        ' in missing HQ links, then fixes ordinary units whose HQ sits in a different AI group.
        For k = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(k).PreDef = -1 Then
                If game.Data.UnitObj(k).Regime = game.Data.Turn And game.Data.UnitObj(k).X > -1 And _
                        game.Data.UnitObj(k).PreDef = -1 Then

                    If game.Data.UnitObj(k).HQ = -1 Then

                        game.EditObj.AIProgressNow += 1
                        If game.EditObj.AIProgressNow > 100 Then game.EditObj.AIProgressNow = 0

                        If game.Data.UnitObj(k).IsHQ = True Then
                            'Setting HQ for another HQ
                            woowhq = GetBestCapHQ(GetGameDataTurn)
                            ' Skipping the case where GetBestCapHQ returns the unit itself keeps
                            ' an HQ from becoming its own superior.
                            If woowhq <> k Then
                                game.Data.UnitObj(k).HQ = woowhq
                            End If
                        Else

                            'hq for not a HQ
                            'Find a HQ in Group
                            woowhq = -1

                            ' Takes the first own HQ, by index, that shares the unit's AIGroup.
                            ' Unlike the other searches, it does not require that HQ to be on the
                            ' map.
                            For j = 0 To game.Data.UnitCounter
                                If (game.Data.UnitObj(j).AIGroup = game.Data.UnitObj(k).AIGroup) And _
                                   game.Data.UnitObj(j).Regime = game.Data.Turn And game.Data.UnitObj(j).PreDef = -1 Then
                                    If game.Data.UnitObj(j).IsHQ = True Then
                                        woowhq = j
                                        Exit For
                                    End If
                                End If
                            Next

                            ' ReDim re-creates the array zero-filled, so the vote starts empty for
                            ' this unit.
                            ReDim StackGroupID(game.Data.UnitCounter)
                            gtype = 0
                            beststack = -1


                            If woowhq = -1 Then
                                'Find HQ of other Units

                                For j = 0 To game.Data.UnitCounter
                                    ' Each same-group unit votes for its HQ, and the first HQ to
                                    ' reach a new highest count wins, so ties keep the earlier
                                    ' leader. Example: votes for HQs 4, 9, 9 give HQ 9 with 2
                                    ' votes.
                                    If game.Data.UnitObj(j).PreDef = -1 Then
                                        If (game.Data.UnitObj(j).AIGroup = game.Data.UnitObj(k).AIGroup) And _
                                           game.Data.UnitObj(j).Regime = game.Data.Turn Then
                                            If game.Data.UnitObj(j).HQ > -1 Then
                                                StackGroupID(game.Data.UnitObj(j).HQ) += 1
                                                If StackGroupID(game.Data.UnitObj(j).HQ) > gtype Then
                                                    gtype = StackGroupID(game.Data.UnitObj(j).HQ)
                                                    beststack = game.Data.UnitObj(j).HQ
                                                End If
                                            End If
                                        End If
                                    End If
                                Next

                                If beststack > -1 Then
                                    woowhq = beststack
                                End If
                            End If

                            ' When this branch is reached, the group vote cast no votes, so
                            ' StackGroupID is still all zero and gtype is 0 for the nearby vote.
                            If woowhq = -1 Then
                                'Find HQ of other units close by
                                If game.Data.RuleVar(887) < 1 Then
                                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), _
                                                                               game.Data.UnitObj(k).X, game.Data.UnitObj(k).Y, game.Data.UnitObj(k).Map, True, True, True, True, _
                                                                               False, True, False, False, False, False, _
                                                                               False, 0, False, False, False, False, -1, -1, -1, -1, _
                                                                               0, 9999, -1, 0, False, False, False, False, False, 0, _
                                                                               1.0!, 0, 0, False, 0, -1)
                                End If

                                For j = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(j).PreDef = -1 Then
                                        If game.Data.UnitObj(j).X > -1 Then
                                            ' Own units count as nearby when their hex value is
                                            ' strictly below RuleVar(51). With RuleVar(887) set,
                                            ' every own unit on the map votes regardless of
                                            ' distance.
                                            If (game.Data.RuleVar(887) > 0) Or (game.EditObj.TempValue(0).Value(game.Data.UnitObj(j).X, _
                                               game.Data.UnitObj(j).Y) < game.Data.RuleVar(51)) Then
                                                If game.Data.UnitObj(j).Regime = game.Data.Turn Then
                                                    If game.Data.UnitObj(j).HQ > -1 Then
                                                        StackGroupID(game.Data.UnitObj(j).HQ) += 1
                                                        If StackGroupID(game.Data.UnitObj(j).HQ) > gtype Then
                                                            gtype = StackGroupID(game.Data.UnitObj(j).HQ)
                                                            beststack = game.Data.UnitObj(j).HQ
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                                If beststack > -1 Then
                                    woowhq = beststack
                                End If

                            End If

                            ' If neither search found an HQ, the unit keeps HQ = -1 and is tried
                            ' again on the next call.
                            If woowhq > -1 Then
                                game.Data.UnitObj(k).HQ = woowhq
                                If alllog = True Then
                                    AddLog("Unit without HQ " & game.Data.UnitObj(k).Name & " set to HQ: " & game.Data.UnitObj(woowhq).Name)
                                End If
                            Else
                                If alllog = True Then
                                    AddLog("Unit without HQ " & game.Data.UnitObj(k).Name & " not set to any HQ.")
                                End If
                            End If

                        End If
                    ElseIf game.Data.UnitObj(k).IsHQ = False Then

                        ' Reached only for ordinary units that already have an HQ. The check
                        ' compares that HQ's AI group with the unit's own.
                        If game.Data.UnitObj(game.Data.UnitObj(k).HQ).AIGroup <> game.Data.UnitObj(k).AIGroup Then

                            ' Only units whose TempGroup is -1 are moved.
                            If game.Data.UnitObj(k).TempGroup = -1 Then

                                If game.Data.RuleVar(887) < 1 Then
                                    game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, game.Data.RuleVar(99), 99, game.Data.RuleVar(3), _
                                                                               game.Data.UnitObj(k).X, game.Data.UnitObj(k).Y, game.Data.UnitObj(k).Map, True, True, True, True, _
                                                                               False, True, False, False, False, False, False, 0, False, False, False, False, _
                                                                               -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, _
                                                                               False, 0, 1.0!, 0, 0, False, 0, -1)
                                End If

                                woowhq = -1

                                For j = 0 To game.Data.UnitCounter
                                    If game.Data.UnitObj(j).PreDef = -1 Then
                                        ' AIGroup must be above 0, so units in group 0 or -1 are
                                        ' never matched by this search.
                                        If ((game.Data.UnitObj(j).AIGroup > 0) And (game.Data.UnitObj(j).AIGroup = game.Data.UnitObj(k).AIGroup)) Then
                                            If game.Data.UnitObj(j).Regime = game.Data.Turn Then
                                                If game.Data.UnitObj(j).IsHQ = True Then
                                                    ' With RuleVar(887) below 1, the first HQ in index
                                                    ' order within RuleVar(51) is taken and the loop
                                                    ' exits. With it set there is no distance check and
                                                    ' no Exit For, so the last matching HQ in index
                                                    ' order wins.
                                                    If game.Data.RuleVar(887) < 1 Then
                                                        If (game.EditObj.TempValue(0).Value(game.Data.UnitObj(j).X, game.Data.UnitObj(j).Y) < game.Data.RuleVar(51)) Then
                                                            woowhq = j
                                                            Exit For
                                                        End If
                                                    Else
                                                        woowhq = j
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next


                                ' The assignment is skipped when the found HQ is the unit itself
                                ' or is already its HQ, which keeps the log to real changes.
                                If (woowhq > -1) And (k <> woowhq) And (game.Data.UnitObj(k).HQ <> woowhq) Then
                                    game.Data.UnitObj(k).HQ = woowhq
                                    If alllog = True Then
                                        AddLog("Unit with a HQ outside its own group " & game.Data.UnitObj(k).Name & " found a HQ inside its own group: " & game.Data.UnitObj(woowhq).Name)
                                    End If
                                End If

                            End If

                        End If

                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the summed combat power of unit unr. Attack picks attack or defence modifiers, and
    ''' AttackX/AttackY name the target hex on map 0 (-1 means no target). Theater -1 accepts all
    ''' subformations, LimitCombatmod bounds the per-subformation combat score, and UseTempCoords
    ''' rates defence at the unit's TempX/TempY.
    ''' </summary>
    Public Function GetUnitPower(ByVal unr As Integer, ByVal Attack As Boolean, Optional ByVal AttackX As Integer = -1, _
                               Optional ByVal AttackY As Integer = -1, Optional ByVal FromDirection As Integer = -1, _
                               Optional ByVal Theater As Integer = -1, Optional ByVal IsArtilleryAttack As Boolean = False, _
                               Optional ByVal LimitCombatmod As Single = 5.0!, Optional ByVal WithoutEntrench As Boolean = False, _
                               Optional ByVal EnemyAttack As Boolean = False, Optional ByVal UseTempCoords As Boolean = False) As Integer

        Dim power0 As Integer = 0
        Dim combatmodfactor As Single
        Dim j As Integer
        Dim i As Integer
        Dim sftype As Integer
        Dim sfpowerbase As Integer
        Dim sfpower As Integer
        Dim powsum As Integer
        Dim combatmod As Single
        Dim combatmodpower As Integer
        Dim unitregime As Integer
        Dim hqnr As Integer

        ' SFCount is the last index in SFList, so -1 means no subformations and the power is 0.
        If game.Data.UnitObj(unr).SFCount > -1 Then

            For j = 0 To game.Data.UnitObj(unr).SFCount

                i = game.Data.UnitObj(unr).SFList(j)

                sftype = game.Data.SFObj(i).Type
                ' With Theater set, only subformations of that theater count. An artillery attack
                ' further keeps only types with ArtRange above 0 or theater 2.
                If (game.Data.SFTypeObj(sftype).Theater = Theater Or Theater = -1) And _
                        (IsArtilleryAttack = False Or (game.Data.SFTypeObj(game.Data.SFObj(i).Type).ArtRange > 0) Or (game.Data.SFTypeObj(game.Data.SFObj(i).Type).Theater = 2)) Then

                    sfpowerbase = game.Data.SFTypeObj(game.Data.SFObj(i).Type).PowerPts
                    ' sfpower is an Integer, so each scaled assignment below is rounded to a whole
                    ' number before the next factor is applied. Small values can therefore fall to
                    ' 0 along the way.
                    sfpower = game.Data.SFObj(i).Qty * sfpowerbase

                    ' powsum sums the unmodified Qty times PowerPts and is only used for the
                    ' minimum-power floor at the end.
                    powsum = powsum + sfpower

                    ' The artillery and air multipliers apply only in an artillery attack.
                    If (game.Data.SFTypeObj(game.Data.SFObj(i).Type).ArtRange > 0 And IsArtilleryAttack = True And Attack = True) Then
                        sfpower = sfpower * CONST_ARTMULTI
                    End If
                    If (game.Data.SFTypeObj(game.Data.SFObj(i).Type).Theater = 2 And IsArtilleryAttack = True And Attack = True) Then
                        sfpower = sfpower * CONST_AIRMULTI
                    End If


                    unitregime = game.Data.UnitObj(unr).Regime
                    ' The subformation's people gets a modifier indexed by the people group of its
                    ' unit's regime.
                    sfpower = sfpower * game.Data.PeopleObj(game.Data.SFObj(i).People).BattleForMod( _
                              game.Data.PeopleObj(game.Data.RegimeObj(unitregime).People).PeopleGroup)

                    If game.Data.Round > 1 Then
                        ' From round 2 on, 20% of power is fixed and 80% scales with
                        ' SupplyConsume. Example: SupplyConsume 50 gives 0.2 + 0.8 × 0.5 = 0.6 of
                        ' the power.
                        sfpower = sfpower * 0.2 + sfpower * 0.8 * (game.Data.UnitObj(unr).SupplyConsume / 100)
                    End If
                    ' Morale 50 leaves power unchanged, 25 halves it, and 100 doubles it.
                    sfpower = sfpower * (game.Data.SFObj(i).Mor / 50)
                    If game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpCombat > 0 Then
                        ' AIHelpCombat is a percentage bonus. For example, 20 adds CInt(0.2 ×
                        ' sfpower).
                        sfpower = sfpower + CInt(sfpower * (game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).AIHelpCombat / 100))
                    End If

                    ' In attack, readiness counts squared, so Rdn 50 gives 0.25. In defence, 30%
                    ' is fixed and Rdn 50 gives 0.3 + 0.7 × 0.5 = 0.65.
                    If Attack = True Then
                        sfpower = sfpower * (game.Data.SFObj(i).Rdn / 100)
                        sfpower = sfpower * (game.Data.SFObj(i).Rdn / 100)
                    Else
                        sfpower = sfpower * 0.3 + sfpower * 0.7 * (game.Data.SFObj(i).Rdn / 100)
                    End If

                    If Attack = True And AttackX > -1 Then

                        ' The attack landscape modifier of the target hex is applied twice, so 1.5
                        ' becomes 2.25 and 0.8 becomes 0.64.
                        sfpower = sfpower * game.Data.SFTypeObj(sftype).CombatModAtt(game.Data.MapObj(0).HexObj(AttackX, AttackY).LandscapeType)
                        sfpower = sfpower * game.Data.SFTypeObj(sftype).CombatModAtt(game.Data.MapObj(0).HexObj(AttackX, AttackY).LandscapeType)

                    ElseIf (WithoutEntrench = False) And (Attack = False) Then

                        ' Uses the planned TempX/TempY hex only when it is set and differs from
                        ' the current position. There only the landscape DefBonus counts, not
                        ' CurrentEntrench; a DefBonus of 50 gives a 1.5 factor.
                        If (UseTempCoords = True) And _
                            (game.Data.UnitObj(unr).TempX > -1) And _
                            (game.Data.UnitObj(unr).TempX <> game.Data.UnitObj(unr).X Or game.Data.UnitObj(unr).TempY <> game.Data.UnitObj(unr).Y) Then

                            sfpower = sfpower * (1 + (1 * game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY).LandscapeType). _
                                      DefBonus(game.Data.SFTypeObj(game.Data.SFObj(i).Type).UnitGroup) / 100))
                            sfpower = sfpower * game.Data.SFTypeObj(sftype).CombatModDef(game.Data.MapObj(0).HexObj(game.Data.UnitObj(unr).TempX, game.Data.UnitObj(unr).TempY).LandscapeType)

                        Else

                            ' At the current hex, entrenchment and landscape bonus add as
                            ' percentages. Example: entrench 20 plus DefBonus 30 gives a factor of
                            ' 1.5.
                            sfpower = sfpower * (1 + ((game.Data.SFObj(i).CurrentEntrench + (game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).LandscapeType). _
                                  DefBonus(game.Data.SFTypeObj(game.Data.SFObj(i).Type).UnitGroup))) / 100))
                            sfpower = sfpower * game.Data.SFTypeObj(sftype).CombatModDef(game.Data.MapObj(0).HexObj(game.Data.UnitObj(unr).X, game.Data.UnitObj(unr).Y).LandscapeType)

                        End If

                    End If

                    ' By operator precedence this works out to sfpower × (1 + Xp/50). Xp 25 gives
                    ' 1.5 times the power and Xp 50 doubles it.
                    sfpower = sfpower * 1 + ((game.Data.SFObj(i).Xp / 50) * sfpower)

                    hqnr = game.Data.UnitObj(unr).HQ
                    ' The HQ factor from Gethqpow and TempCombatImprovePercent applies only to
                    ' theater 0 subformations of a unit that has an HQ.
                    If (hqnr > -1) And (game.Data.SFTypeObj(sftype).Theater = 0) Then
                        sfpower = sfpower * (game.HandyFunctionsObj.Gethqpow(unr, True) * game.Data.UnitObj(unr).TempCombatImprovePercent / 100)
                    End If

                    If Attack = True And AttackX > -1 And IsArtilleryAttack = False Then

                        ' The combat score is clamped to the range 1/LimitCombatmod to
                        ' LimitCombatmod. With the default of 5 that is 0.2 to 5.
                        combatmod = GetAverageCombatScore(sftype, AttackX, AttackY, IsArtilleryAttack, EnemyAttack)
                        If combatmod > LimitCombatmod Then combatmod = LimitCombatmod
                        If combatmod < (1 / LimitCombatmod) Then combatmod = (1 / LimitCombatmod)
                        ' combatmodfactor and combatmodpower start at 0 by default. They
                        ' accumulate the score weighted by raw power, and raw power alone, for a
                        ' weighted average after the loop.
                        combatmodfactor = combatmodfactor + CInt(combatmod * (game.Data.SFObj(i).Qty * sfpowerbase))

                        combatmodpower = combatmodpower + (game.Data.SFObj(i).Qty * sfpowerbase)

                    End If

                    power0 = power0 + Int(sfpower)

                End If

            Next


            ' The river modifier applies only to a direct, non-artillery attack made from a given
            ' side of a target hex that has a river on that side.
            If (Attack = True) And (AttackX > -1) And (IsArtilleryAttack = False) And (FromDirection > -1) Then
                If (game.Data.MapObj(0).HexObj(AttackX, AttackY).RiverType(FromDirection) > -1) Then
                    power0 = power0 * GetRiverMod(unr, game.Data.MapObj(0).HexObj(AttackX, AttackY).RiverType(FromDirection))
                End If
            Else
                power0 = power0
            End If

            ' Turns the sums into the raw-power-weighted average score. Example: raw powers 100
            ' and 300 with scores 2 and 0.5 give (200 + 150) / 400 = 0.875 times power0.
            If (combatmodpower > 0) Then
                combatmodfactor = combatmodfactor / combatmodpower
                power0 = power0 * combatmodfactor
            End If

            ' A unit with any raw power never rates below 1. For example, powsum 35 gives 3.5,
            ' which becomes 4 once stored in the Integer.
            If power0 < 1 And powsum > 0 Then power0 = Math.Max(1, powsum / 10)

            Return power0

        Else

            Return 0

        End If

    End Function

    ''' <summary>
    ''' Sets TempCategory for every non-PreDef unit by checking roles in a fixed order, where the
    ''' first role whose GetAIRolePercent exceeds STRATEGY_MOVEDIVIDER wins. A unit strong in both
    ''' role 8 and AA therefore ends up in category 2.
    ''' </summary>
    Public Sub MakeTempCategories(ByVal tlog As Boolean)

        Dim i As Integer

        If tlog = True Then AddLog("MAKETEMPCATEGORIES")
        If tlog = True Then AddLog("")

        For i = 0 To game.Data.UnitCounter
            ' PreDef units are skipped and keep whatever TempCategory they had.
            If game.Data.UnitObj(i).PreDef = -1 Then
                If GetAIRolePercent(i, 8) > STRATEGY_MOVEDIVIDER Then
                    game.Data.UnitObj(i).TempCategory = 2
                    If tlog = True Then AddLog(Trim(Str(i)) & ", " & game.Data.UnitObj(i).Name & ", category = ARTILLERY")
                ElseIf GetAIRolePercent(i, ROLEAA) > STRATEGY_MOVEDIVIDER Then
                    game.Data.UnitObj(i).TempCategory = 5
                    If tlog = True Then AddLog(Trim(Str(i)) & ", " & game.Data.UnitObj(i).Name & ", category = FLAK")
                ElseIf (GetAIRolePercent(i, ROLEFIGHTER) + GetAIRolePercent(i, ROLETACTICALBOMBER) + GetAIRolePercent(i, ROLESTRATEGICBOMBER)) > STRATEGY_MOVEDIVIDER Then
                    game.Data.UnitObj(i).TempCategory = 3
                    If tlog = True Then AddLog(Trim(Str(i)) & ", " & game.Data.UnitObj(i).Name & ", category = AIR")
                ElseIf GetAIRolePercent(i, 5) > STRATEGY_MOVEDIVIDER Then
                    game.Data.UnitObj(i).TempCategory = 4
                    If tlog = True Then AddLog(Trim(Str(i)) & ", " & game.Data.UnitObj(i).Name & ", category = ENGINEER")
                ElseIf game.HandyFunctionsObj.HasUnitNavySF(i) = True Then
                    If game.HandyFunctionsObj.GetUnitCarryCap(i, 1, False) > 0 Then
                        game.Data.UnitObj(i).TempCategory = 6
                        If tlog = True Then AddLog(Trim(Str(i)) & ", " & game.Data.UnitObj(i).Name & ", category = NAVAL CARGO")
                    Else
                        game.Data.UnitObj(i).TempCategory = 7
                        If tlog = True Then AddLog(Trim(Str(i)) & ", " & game.Data.UnitObj(i).Name & ", category = NAVAL ATTACK")
                    End If
                Else
                    ' Units matching none of the checks fall back to category 1.
                    game.Data.UnitObj(i).TempCategory = 1
                    If tlog = True Then AddLog(Trim(Str(i)) & ", " & game.Data.UnitObj(i).Name & ", category = NORMAL")
                End If
            End If
        Next i

        '3 = air
        '2 = artillery
    End Sub

End Class
