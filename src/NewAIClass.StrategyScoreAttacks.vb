' Runs one round of a strategic combat simulation over every area in the current area group. For
' each area it first totals the friendly corps that have moved far enough toward it and fights the
' area's enemy strength. It then lets corps that have enough progress enter the area and chain
' onward along the path steps stored in straty. For areas the current regime owns, it gathers
' hostile neighbour power built up in StrCounterAttack and fights the own defenders there; if that
' counterattack succeeds, the area goes to a hostile regime, which pulls in strength from the
' attacking neighbours. The corps arrays, AreaEnemy, AreaOwner and the counter arrays are shared
' class state changed in place, so later areas in the loop and later rounds see every change.
Option Strict Off
Option Explicit On
Partial Public Class NewAIClass

 ''' <summary>
 ''' straty is searched with FindNr for each corps' row, whose Data1 to Data5 hold path steps read
 ''' by CorpsMove. round gates strategic speed, bottlenecks, air support and ratio tracking. makelog
 ''' only switches AddLog output.
 ''' </summary>
 Public Sub GetStrategyScore_Attacks(ByRef straty As SimpleList, round As Integer, makelog As Boolean)
Dim strccurside(AreaCount) As Boolean
Dim strdefensives As Integer
Dim sng As Single
Dim strratio As Single
Dim i As Integer
Dim j As Integer
Dim k As Integer
Dim strtotenemystr As Integer
Dim m As Integer
Dim strally As Integer
Dim strtotallies As Integer
Dim mindistdefend As Integer
Dim strdistdefend As Integer
Dim strattacktarget As Integer
Dim strtotfriends As Integer
Dim tempbord As Integer
Dim strneighbours As Integer
Dim strfound As Integer
Dim strfound2 As Integer
Dim strtotenemydef As Integer
Dim strdammage As Integer
Dim NewEnemy As Integer
Dim CorpsCounter As Integer
Dim strenemy As Integer
Dim bordersup As Integer
Dim found As Integer
Dim bordercount As Integer
Dim strtotenemy As Integer
Dim strtotenemy2 As Integer
Dim strdistdefaend As Integer
Dim strcasualties As Integer
Dim strttt As Integer
Dim strnn As Integer
Dim strtemp As Integer
Dim temp2 As Integer
Dim strtot As Integer

' Areas are handled in index order, so an area conquered or counterattacked earlier in this loop
' already shows its new owner and strength when later areas look at it.
For NewEnemy = 1 To AreaCount
If AreaGroup(NewEnemy) <> CurrentAreaGroup Then Continue For
strtotfriends = 0
bordercount = 0
strneighbours = GetAreaNeighbourCount(NewEnemy)
strtotallies = 0
' StrTempCorps and StrTempCorpsMod list the corps that join this area's attack and their arrival
' factors; -1 marks the list as empty for this area.
StrTempCorpsCounter = -1
For CorpsCounter = 0 To GroupCounter
' Only corps that target this area, stand in an allied or own area and still have strength can
' join the attack.
If CorpsTarget(CorpsCounter) = NewEnemy And game.HandyFunctionsObj.IsAlliedOrSelf(AreaOwner(CorpsLoc(CorpsCounter)), GetGameDataTurn, False) And CorpsTempStrength(CorpsCounter) > 0 Then
    tempbord = 0
    ' Move cost falls back from the narrow border to the normal, wide and broad border values
    ' while the current value is 0 or above 99 (above 98 for the last step), so the first usable
    ' short border wins.
    bordersup = AreaNarrowBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
    If bordersup = 0 Or bordersup > 99 Then
        bordersup = AreaBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
    End If
    If bordersup = 0 Or bordersup > 99 Then
        bordersup = AreaWideBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
    End If
    If bordersup = 0 Or bordersup > 98 Then
        bordersup = AreaBroadBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
    End If
    If bordersup = 0 Then
        bordersup = bordersup
        tempbord = 1
    End If

' On the first leg of a path (CorpsMove 1), a per-corps distance replaces the border cost, divided
' by 20: a distance of 140 gives a cost of 7. Whoever holds the target's center hex decides
' whether the friendly or the hostile distance table is used.
If CorpsMove(CorpsCounter) = 1 Then
    If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(CorpsTarget(CorpsCounter)).X, AreaCenter(CorpsTarget(CorpsCounter)).Y).Regime), GetGameDataTurn, False) Then
        ' The table is used only if it has a row for this corps. A value of 9999 or more gives
        ' cost 99, unless the corps stands in an extra area, where the border cascade applies
        ' instead.
        If HisAreaDistanceFriendly.GetUpperBound(0) >= CorpsCounter Then
            If HisAreaDistanceFriendly(CorpsCounter, CorpsTarget(CorpsCounter)) < 9999 Then
                bordersup = HisAreaDistanceFriendly(CorpsCounter, CorpsTarget(CorpsCounter)) / 20
            Else
                If AreaIsExtra(CorpsLoc(CorpsCounter)) = False Then
                    bordersup = 99
                Else
                    bordersup = AreaNarrowBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
                    If bordersup = 0 Or bordersup > 99 Then
                        bordersup = AreaBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
                    End If
                    If bordersup = 0 Or bordersup > 99 Then
                        bordersup = AreaWideBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
                    End If
                    If bordersup = 0 Or bordersup > 98 Then
                        bordersup = AreaBroadBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
                    End If
                End If
            End If
        Else
            bordersup = AreaNarrowBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
            If bordersup = 0 Or bordersup > 99 Then
                bordersup = AreaBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
            End If
            If bordersup = 0 Or bordersup > 99 Then
                bordersup = AreaWideBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
            End If
            If bordersup = 0 Or bordersup > 98 Then
                bordersup = AreaBroadBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
            End If
        End If
    Else
        ' The hostile distance table follows the same rules as the friendly one above.
        If HisAreaDistance.GetUpperBound(0) >= CorpsCounter Then
            If HisAreaDistance(CorpsCounter, CorpsTarget(CorpsCounter)) < 9999 Then
                bordersup = HisAreaDistance(CorpsCounter, CorpsTarget(CorpsCounter)) / 20
            Else
                If AreaIsExtra(CorpsLoc(CorpsCounter)) = False Then
                    bordersup = 99
                Else
                    bordersup = AreaNarrowBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
                    If bordersup = 0 Or bordersup > 99 Then
                        bordersup = AreaBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
                    End If
                    If bordersup = 0 Or bordersup > 99 Then
                        bordersup = AreaWideBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
                    End If
                    If bordersup = 0 Or bordersup > 98 Then
                        bordersup = AreaBroadBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
                    End If
                End If
            End If
        Else
            bordersup = AreaNarrowBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
            If bordersup = 0 Or bordersup > 99 Then
                bordersup = AreaBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
            End If
            If bordersup = 0 Or bordersup > 99 Then
                bordersup = AreaWideBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
            End If
            If bordersup = 0 Or bordersup > 98 Then
                bordersup = AreaBroadBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
            End If
        End If
    End If
End If

If CorpsCounter = 7 Then CorpsCounter = CorpsCounter
' From round 2 on, a strategic corps heading into an area with friendly supply needs only one
' point of progress.
If round > 1 And CorpsStrategic(CorpsCounter) = True And FriendlySupply(NewEnemy) = 1 Then
    If makelog = True Then AddLog(GroupName(CorpsCounter) & " " & "HAS STRATEGIC SPEED")
    bordersup = 1
ElseIf CorpsStrategic(CorpsCounter) = True And FriendlySupply(NewEnemy) = 0 Then
End If

If makelog = True Then AddLog(GroupName(CorpsCounter) & ". FROM: " & GetAreaName(CorpsLoc(CorpsCounter), True) & ". TOO: " & GetAreaName(NewEnemy, True) & ". Move progress is " & Str(CorpsMoveProgress(CorpsCounter)) & " of " & Str(bordersup))
' A corps joins once it has 66% of the cost or is fewer than 5 points short. With cost 10,
' progress 7 joins (7 ≥ 6.6). With cost 6, progress 2 joins because 6 − 2 = 4.
If CorpsMoveProgress(CorpsCounter) >= bordersup * 0.66 Or (bordersup - CorpsMoveProgress(CorpsCounter)) < 5 Then
' The corps must also stand in an area with friendly supply to attack.
If FriendlySupply(CorpsLoc(CorpsCounter)) > 0 Then
If tempbord = 1 Then tempbord = tempbord
 strdefensives = CorpsTempStrength(CorpsCounter)

        ' Air support is tallied apart from ground strength; it later raises the odds but adds no
        ' damage.
        strtotallies += CInt((CorpsAirEffect(CorpsCounter) / 100) * CorpsTempAirStrength(CorpsCounter))
    
    ' Stances 1 and 2 both halve attack strength.
    If CorpsStance(CorpsCounter) = 1 Then
        strdefensives = strdefensives * 0.5
    ElseIf CorpsStance(CorpsCounter) = 2 Then
        strdefensives = strdefensives * 0.5
    End If
    
    ' Before round 4, a corps still at its old defend area attacks with only its bottleneck
    ' percentage: a value of 60 leaves 60% of its strength.
    If CorpsBottleneck(CorpsCounter) > 0 And (CorpsOldDefend(CorpsCounter) = CorpsLoc(CorpsCounter) And round < 4) Then
        strdefensives = strdefensives * (CorpsBottleneck(CorpsCounter) / 100)
        If makelog = True Then AddLog("CORPS BOTTLENECK .. PERCENTAGE LEFT = " & CorpsBottleneck(CorpsCounter).ToString)
    End If

    ' Both arrays grow by one for each joining corps; Preserve keeps earlier entries for the loss
    ' loop below.
    StrTempCorpsCounter += 1
    ReDim Preserve StrTempCorps(StrTempCorpsCounter)
    ReDim Preserve StrTempCorpsMod(StrTempCorpsCounter)
    
    ' The arrival factor rises with progress past the cost. With cost 10, progress 14 gives 1, 10
    ' gives 0.75, 9 gives 0.5 and 7 gives 0.25. The same factor later weights the corps' share of
    ' losses.
    If CorpsMoveProgress(CorpsCounter) >= bordersup * 1.33 Then
        strdefensives = strdefensives * 1
        StrTempCorpsMod(StrTempCorpsCounter) = 1
    ElseIf CorpsMoveProgress(CorpsCounter) >= bordersup * 1 Then
        strdefensives = strdefensives * 0.75
        StrTempCorpsMod(StrTempCorpsCounter) = 0.75
    ElseIf CorpsMoveProgress(CorpsCounter) >= bordersup * 0.82 Then
        strdefensives = strdefensives * 0.5
        StrTempCorpsMod(StrTempCorpsCounter) = 0.5
    ElseIf CorpsMoveProgress(CorpsCounter) >= bordersup * 0.66 Or (bordersup - CorpsMoveProgress(CorpsCounter)) < 5 Then
        strdefensives = strdefensives * 0.25
        StrTempCorpsMod(StrTempCorpsCounter) = 0.25
    End If

    strtotfriends += strdefensives
    StrTempCorps(StrTempCorpsCounter) = CorpsCounter
    ' StrCurSides collects the distinct areas the attack comes from; bordercount counts them and
    ' drives the concentric bonus.
    found = 0
    For i = 1 To bordercount
    If StrCurSides(i) = CorpsLoc(CorpsCounter) Then found = 1
    Next i
    If found = 0 Then
        bordercount += 1
        StrCurSides(bordercount) = CorpsLoc(CorpsCounter)
    End If

End If
End If
End If
Next CorpsCounter

' A battle and any move-in happen only if some corps arrived in time. An area the current regime
' already owns skips the battle.
If strtotfriends > 0 Then


If GetRegime(AreaOwner(NewEnemy)) = GetGameDataTurn Then
    strattacktarget = AreaOwner(NewEnemy)
    
Else

If makelog = True Then AddLog("GOT " & Str(strtotfriends) & " : " & Str(AreaEnemy(NewEnemy)) & " ON " & GetAreaName(NewEnemy, True))
If makelog = True Then AddLog("Enemy strength before battle: " & Str(AreaEnemy(NewEnemy)))
' strdammage keeps the unscaled friendly strength. Damage dealt and friendly losses are based on
' it, while the bonus-scaled total only sets the odds.
strdammage = strtotfriends
' Concentric bonus: attacking from more distinct areas raises the odds. With 5 sources among 5
' neighbours the total doubles. With 2 sources among 4 neighbours it is multiplied by 1 + 0.5 ×
' 0.25 = 1.125.
If strneighbours > 4 And bordercount > 4 Then
    strtotfriends = strtotfriends * (1 + (bordercount / strneighbours) * 1)
ElseIf strneighbours > 3 And bordercount > 3 Then
    strtotfriends = strtotfriends * (1 + (bordercount / strneighbours) * 0.75)
ElseIf strneighbours > 2 And bordercount > 2 Then
    strtotfriends = strtotfriends * (1 + (bordercount / strneighbours) * 0.5)
ElseIf strneighbours > 1 And bordercount > 1 Then
    strtotfriends = strtotfriends * (1 + (bordercount / strneighbours) * 0.25)
End If
strtotenemydef = AreaEnemy(NewEnemy)

' Zero enemy strength counts as odds of 10.
If AreaEnemy(NewEnemy) = 0 Then
strratio = 10
Else
strratio = strtotfriends / strtotenemydef
End If

' This raw ratio, taken before terrain and supply, becomes a joining corps' best ratio only in
' round 1 or earlier for an Attacker regime, or round 2 or earlier otherwise.
For i = 0 To StrTempCorpsCounter
If strratio > CorpsTopRatio(StrTempCorps(i)) And (round <= 1 And Attacker = True Or round <= 2 And Attacker = False) Then
    CorpsTopRatio(StrTempCorps(i)) = strratio
End If
Next i

' AreaDefensive is a percentage bonus: a value of 50 turns 100 defenders into 150.
If AreaDefensive(NewEnemy) > 0 Then
strtotenemydef = strtotenemydef * ((100 + AreaDefensive(NewEnemy)) / 100)
If makelog = True Then AddLog("Enemy after AreaDefensive = " & Str(strtotenemydef))
End If

If StrAreaEntrench(NewEnemy) > 0 Then
' Entrenchment applies to half the defenders, and CInt first rounds the percentage to a whole
' multiple of 100. With 150, 100 defenders become 50 + 150 = 200; with 40, the multiple rounds to
' 0 and nothing changes.
strtotenemydef = CInt(strtotenemydef / 2) + CInt((strtotenemydef + (strtotenemydef * CInt(StrAreaEntrench(NewEnemy) / 100))) / 2)
If makelog = True Then AddLog("Enemy after Entrench = " & Str(strtotenemydef))
End If

' Defenders without supply fight at 20%.
If EnemySupply(NewEnemy) < 1 Then
strtotenemydef = strtotenemydef * 0.2
If makelog = True Then AddLog("Enemy after No-supply = " & Str(strtotenemydef))
End If

mindistdefend = 0
If AreaEnemy(NewEnemy) = 0 Then
strratio = 10
Else
strratio = strtotfriends / strtotenemydef
End If
' The odds are capped at 10 before air support is added.
If strratio > 10 Then strratio = 10

' In the first two rounds air adds up to 2 to the odds: 50 air against 200 ground gives 100 / 200
' = 0.5, and air at least equal to ground gives the full 2.
If strtotallies > 0 And round <= 2 Then
strratio = strratio + ((strtotallies * 2) / Math.Max(strtotallies, strtotfriends))
If makelog = True Then AddLog("Ratio after Air = " & Str(strratio))
End If

' Above even odds, the damage divisor falls with the square root of the odds, capped at 9: ratio 4
' gives 6 / 2 = 3, and ratio 9 or more gives 2. Entrenchment and area defence each raise it by
' 22%, 44% or 66% by tier. Rule variable 394 scales it when positive, and the factor 0.66 lowers
' it.
If strratio > 1 Then
    sng = 6 / Math.Sqrt(Math.Min(9, strratio))
    If makelog = True Then AddLog("TSng For defender casualties = " & Str(sng))

    If StrAreaEntrench(NewEnemy) > 150 Then
        sng = sng * 1.66
        If makelog = True Then AddLog("TSng For defender casualties after entrench= " & Str(sng))
    ElseIf StrAreaEntrench(NewEnemy) > 100 Then
        sng = sng * 1.44
        If makelog = True Then AddLog("TSng For defender casualties after entrench= " & Str(sng))
    ElseIf StrAreaEntrench(NewEnemy) > STRATEGY_MINIMUMEPATURN Then
        sng = sng * 1.22
        If makelog = True Then AddLog("TSng For defender casualties after entrench= " & Str(sng))
    End If

    If AreaDefensive(NewEnemy) > 150 Then
        sng = sng * 1.66
        If makelog = True Then AddLog("TSng For defender casualties after areadef= " & Str(sng))
    ElseIf AreaDefensive(NewEnemy) > 100 Then
        sng = sng * 1.44
        If makelog = True Then AddLog("TSng For defender casualties after areadef= " & Str(sng))
    ElseIf AreaDefensive(NewEnemy) > STRATEGY_MINIMUMEPATURN Then
        sng = sng * 1.22
        If makelog = True Then AddLog("TSng For defender casualties after areadef= " & Str(sng))
    End If

    If game.Data.RuleVar(394) > 0 Then
    sng = sng * game.Data.RuleVar(394)
    If makelog = True Then AddLog("TSng For defender casualties after rulevar394= " & Str(sng))
    End If
sng = sng * 0.66
    If makelog = True Then AddLog("TSng For defender casualties after *0.66 = " & Str(sng))
    ' Damage to the defender is the unscaled friendly strength over the divisor: with no terrain,
    ' 200 / (3 × 0.66) ≈ 101.
    strdistdefend = strdammage / sng

' The divisor is rebuilt with the same steps for friendly losses, so both losses are equal before
' the caps below.
sng = 6 / Math.Sqrt(Math.Min(9, strratio))

        If StrAreaEntrench(NewEnemy) > 150 Then
            sng = sng * 1.66
        ElseIf StrAreaEntrench(NewEnemy) > 100 Then
            sng = sng * 1.44
        ElseIf StrAreaEntrench(NewEnemy) > STRATEGY_MINIMUMEPATURN Then
            sng = sng * 1.22
        End If

        If AreaDefensive(NewEnemy) > 150 Then
            sng = sng * 1.66
        ElseIf AreaDefensive(NewEnemy) > 100 Then
            sng = sng * 1.44
        ElseIf AreaDefensive(NewEnemy) > STRATEGY_MINIMUMEPATURN Then
            sng = sng * 1.22
        End If

        If game.Data.RuleVar(394) > 0 Then sng = sng * game.Data.RuleVar(394)
sng = sng * 0.66
        If makelog = True Then AddLog("TSng For defender casualties after *0.66 = " & Str(sng))
        mindistdefend = strdammage / sng

Else
    ' At even or worse odds, neither side loses anything here.
    strdistdefend = 0
    mindistdefend = 0
End If

' If the defender would lose more than it has, friendly losses shrink in the same proportion: with
' 50 enemy left and 101 computed, both become 50.
If strdistdefend > AreaEnemy(NewEnemy) Then
    mindistdefend = mindistdefend * (AreaEnemy(NewEnemy) / strdistdefend)
    strdistdefend = AreaEnemy(NewEnemy)
End If

AreaEnemy(NewEnemy) -= strdistdefend
' Friendly losses never exceed the unscaled strength that attacked.
If mindistdefend > strdammage Then mindistdefend = strdammage

If makelog = True Then AddLog("ratio: " & Str(strratio) & " totdam = " & Str(mindistdefend) & ", totdam2 = " & Str(strdistdefend))

If makelog = True Then AddLog("Enemy strength after: " & Str(AreaEnemy(NewEnemy)))
If makelog = True Then AddLog("Friendly strength after: " & Str(strdammage - mindistdefend))

    ' Losses are spread by each corps' strength times its arrival factor, over the bonus-scaled
    ' total. With a concentric bonus, the shares therefore add up to less than the full loss.
    For CorpsCounter = 0 To StrTempCorpsCounter
    k = StrTempCorps(CorpsCounter)
    If makelog = True Then AddLog(GroupName(k) & " LOSES " & Str(CInt((mindistdefend * (CorpsTempStrength(k) * StrTempCorpsMod(CorpsCounter) / strtotfriends)))))
    strcasualties = 0
        If strtotfriends > 0 Then strcasualties = CInt(mindistdefend * (CorpsTempStrength(k) * StrTempCorpsMod(CorpsCounter) / strtotfriends))
        ' The capped amount is added to CorpsPowerLeft, while strength drops by the uncapped share
        ' and is then clamped at zero.
        If strcasualties > CorpsTempStrength(k) Then strcasualties = CorpsTempStrength(k)
        If strtotfriends > 0 Then CorpsTempStrength(k) = CorpsTempStrength(k) - CInt(mindistdefend * (CorpsTempStrength(k) * StrTempCorpsMod(CorpsCounter) / strtotfriends))
        If strtotfriends > 0 Then CorpsPowerLeft(k) = CorpsPowerLeft(k) + strcasualties

        ' CorpsFirstAreaBattle keeps the first area a corps fought over; 0 means it has none yet.
        If CorpsFirstAreaBattle(k) = 0 Then CorpsFirstAreaBattle(k) = NewEnemy
        If 0 > CorpsTempStrength(k) Then CorpsTempStrength(k) = 0
    
    Next CorpsCounter
    
    ' Enemy strength is clamped at zero so that the move-in check below sees an emptied area.
    If 0 >= AreaEnemy(NewEnemy) Then
        AreaEnemy(NewEnemy) = 0
    End If

End If

' Once the area holds no enemy strength, every corps targeting it, including corps too slow to
' join the battle, recomputes its move cost and may move in.
For CorpsCounter = 0 To GroupCounter
If CorpsTarget(CorpsCounter) = NewEnemy And AreaEnemy(NewEnemy) <= 0 Then
                
                bordersup = AreaNarrowBorder(CorpsLoc(CorpsCounter), NewEnemy)
                If bordersup = 0 Or bordersup > 99 Then
                    bordersup = AreaBorder(CorpsLoc(CorpsCounter), NewEnemy)
                End If
                If bordersup = 0 Or bordersup > 99 Then
                    bordersup = AreaWideBorder(CorpsLoc(CorpsCounter), NewEnemy)
                End If
                If bordersup = 0 Or bordersup > 98 Then
                    bordersup = AreaBroadBorder(CorpsLoc(CorpsCounter), NewEnemy)
                End If

                    If bordersup = 0 Then
                    bordersup = bordersup
                End If

If CorpsMove(CorpsCounter) = 1 Then
    If game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(game.Data.MapObj(0).HexObj(AreaCenter(NewEnemy).X, AreaCenter(NewEnemy).Y).Regime), GetGameDataTurn, False) Then
        If HisAreaDistanceFriendly.GetUpperBound(0) >= CorpsCounter Then
            If HisAreaDistanceFriendly(CorpsCounter, NewEnemy) < 9999 Then
                bordersup = HisAreaDistanceFriendly(CorpsCounter, NewEnemy) / 20
            Else
                If AreaIsExtra(CorpsLoc(CorpsCounter)) = False Then
                    bordersup = 99
                Else
                    bordersup = AreaNarrowBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
                    If bordersup = 0 Or bordersup > 99 Then
                        bordersup = AreaBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
                    End If
                    If bordersup = 0 Or bordersup > 99 Then
                        bordersup = AreaWideBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
                    End If
                    If bordersup = 0 Or bordersup > 98 Then
                        bordersup = AreaBroadBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
                    End If
                End If
            End If
        Else
            ' In this fallback the normal border comes first, and the wide border is taken only
            ' when it is 0.
            bordersup = AreaBorder(CorpsLoc(CorpsCounter), NewEnemy)
            If bordersup = 0 Then
                bordersup = AreaWideBorder(CorpsLoc(CorpsCounter), NewEnemy)
            End If
            If bordersup = 0 Or bordersup > 98 Then
                bordersup = AreaBroadBorder(CorpsLoc(CorpsCounter), NewEnemy)
            End If
        End If
    Else
        If HisAreaDistance.GetUpperBound(0) >= CorpsCounter Then
            If HisAreaDistance(CorpsCounter, NewEnemy) < 9999 Then
                bordersup = HisAreaDistance(CorpsCounter, NewEnemy) / 20
            Else
                If AreaIsExtra(CorpsLoc(CorpsCounter)) = False Then
                    bordersup = 99
                Else
                    bordersup = AreaNarrowBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
                    If bordersup = 0 Or bordersup > 99 Then
                        bordersup = AreaBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
                    End If
                    If bordersup = 0 Or bordersup > 99 Then
                        bordersup = AreaWideBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
                    End If
                    If bordersup = 0 Or bordersup > 98 Then
                        bordersup = AreaBroadBorder(CorpsLoc(CorpsCounter), CorpsTarget(CorpsCounter))
                    End If
                End If
            End If
        Else
            bordersup = AreaBorder(CorpsLoc(CorpsCounter), NewEnemy)
            If bordersup = 0 Then
                bordersup = AreaWideBorder(CorpsLoc(CorpsCounter), NewEnemy)
            End If
            If bordersup = 0 Or bordersup > 98 Then
                bordersup = AreaBroadBorder(CorpsLoc(CorpsCounter), NewEnemy)
            End If
        End If
    End If
End If

If round > 1 And CorpsStrategic(CorpsCounter) Then
    If FriendlySupply(NewEnemy) = 1 Then
        If makelog = True Then AddLog(GroupName(CorpsCounter) & " " & "HAS STRATEGIC SPEED")
        bordersup = 1
    ElseIf FriendlySupply(NewEnemy) = 0 Then
    End If
End If

' A corps with enough progress enters the area and keeps its leftover progress.
If CorpsMoveProgress(CorpsCounter) >= bordersup Then
    
    CorpsLoc(CorpsCounter) = NewEnemy
    CorpsMoveProgress(CorpsCounter) -= bordersup
    strfound = AreaOwner(NewEnemy)
    ' An area not held by an ally or the current regime passes to the current regime.
    If Not game.HandyFunctionsObj.IsAlliedOrSelf(GetRegime(AreaOwner(NewEnemy)), GetGameDataTurn, False) Then
        AreaOwner(NewEnemy) = GetRegime(game.Data.Turn)
        If makelog = True Then AddLog("CONQUERED AREA!!")
    End If
    ' Entering a formerly enemy-held area ends movement: the corps advances one path step, and its
    ' spare progress is capped at 4.
    If GetRegime(strfound) <> GetGameDataTurn Then
        CorpsMove(CorpsCounter) += 1
        If CorpsMoveProgress(CorpsCounter) > 4 Then CorpsMoveProgress(CorpsCounter) = 4
    Else
        ' Entering an area the regime already owned lets the corps keep going. Each pass reads the
        ' next path step by CorpsMove (1 to 5) and moves on while that step is an own area whose
        ' border cost the progress covers.
        Do
        strdefensives = -1
        CorpsMove(CorpsCounter) += 1
        m = straty.FindNr(CorpsCounter, -1, -1, -1, -1, -1)
            If CorpsMove(CorpsCounter) = 1 Then
                    strdefensives = straty.Data1(m)
            End If
            If CorpsMove(CorpsCounter) = 2 Then
                    strdefensives = straty.Data2(m)
            End If

                    If CorpsMove(CorpsCounter) = 3 Then
                    strdefensives = straty.Data3(m)
            End If

            If CorpsMove(CorpsCounter) = 4 Then
                    strdefensives = straty.Data4(m)
            End If

            If CorpsMove(CorpsCounter) = 5 Then
                    strdefensives = straty.Data5(m)
            End If
        
        ' A missing step, a step equal to the current area, or CorpsMove past 5 ends the chain and
        ' clears progress. A non-own step or an uncovered cost ends it and leaves progress as it
        ' is.
        If strdefensives > 0 And strdefensives <> CorpsLoc(CorpsCounter) Then
            If GetRegime(AreaOwner(strdefensives)) = GetGameDataTurn Then
                    bordersup = AreaBorder(CorpsLoc(CorpsCounter), strdefensives)
                    If bordersup = 0 Then
                        bordersup = AreaWideBorder(CorpsLoc(CorpsCounter), strdefensives)
                    End If
                    If bordersup = 0 Then
                        bordersup = AreaBroadBorder(CorpsLoc(CorpsCounter), strdefensives)
                    End If
                ' From round 2 on, strategic corps cross own areas with friendly supply at no
                ' cost.
                If round > 1 And CorpsStrategic(CorpsCounter) Then
                    If FriendlySupply(strdefensives) = 1 Then
                        bordersup = 0
                    ElseIf FriendlySupply(strdefensives) = 0 Then
                    End If
                End If
            
                If CorpsMoveProgress(CorpsCounter) >= bordersup Then
                    CorpsLoc(CorpsCounter) = strdefensives
                    ' Progress resets to 0 on each chained step, so a further step happens only
                    ' when its cost is 0.
                    CorpsMoveProgress(CorpsCounter) = 0
                    If 0 > CorpsMoveProgress(CorpsCounter) Then
                        CorpsMoveProgress(CorpsCounter) = 0
                    End If
                Else
                    strdefensives = -1
                End If
            Else
                strdefensives = -1
            End If
        Else
            strdefensives = -1
            CorpsMoveProgress(CorpsCounter) = 0
        End If
    Loop Until strdefensives <= 0
    End If
    
End If
End If
Next CorpsCounter
End If


' The counterattack phase covers areas the current regime owns. It runs before round 5, in even
' rounds, or whenever Meeting, not Attacker, or rule variable 386 equal to 1 holds.
If (round < 5 Or Meeting = True Or Attacker = False Or game.Data.RuleVar(386) = 1 Or round = 1 Or (round Mod 2) = 0) And GetGameDataTurn = GetRegime(AreaOwner(NewEnemy)) Then
'GOT ENEMY BUT DEFENDING
strtotenemystr = 0
strtotenemydef = 0
strtotenemy2 = 0
strtotenemy = 0
strally = 0
strratio = 0
bordercount = 0
' mindistdefend now holds the smallest bottleneck percentage among the defenders; 9999 means there
' is none.
mindistdefend = 9999
' Each other-regime hostile area in the group that narrow-borders this one, has enemy strength and
' has EnemySupplyGone below 2 raises its StrCounterAttack against this area by 4 per call; that
' build-up decides how much of its strength joins.
For strenemy = 1 To AreaCount
If AreaGroup(strenemy) = CurrentAreaGroup Then
If strenemy <> NewEnemy And AreaNarrowBorder(NewEnemy, strenemy) > 0 Then
        If GetRegime(AreaOwner(strenemy)) <> GetGameDataTurn Then

            If EnemySupplyGone(strenemy) < 2 Then
            If game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn, GetRegime(AreaOwner(strenemy))) = True Then


                If AreaEnemy(strenemy) > 0 Then
                    StrCounterAttack(strenemy, NewEnemy) += 4
                    ' Sources with a positive fuzzy-VP neighbour count are recorded as directions,
                    ' up to 8 slots. They are not recorded when a counter step is already set but
                    ' the first direction slot is still 0.
                    If GetAreaEnemyNeighbourCountFuzzyVP(strenemy) > 0 Then
                        bordercount += 1
                        If Not (AreaCounterStep(NewEnemy) > 0 And AreaCounterDirections(NewEnemy, 1) = 0) Then
                            If bordercount < 9 Then AreaCounterDirections(NewEnemy, bordercount) = strenemy
                            If bordercount < 9 Then AreaCounterRegime(NewEnemy, bordercount) = AreaOwner(strenemy)
                        End If
                    ' Each source commits the share AreaEnemy × AreaFuzzyVP over its own fuzzy-VP
                    ' neighbour count. Over an unbridged narrow border, the full share needs the
                    ' counter minus rule variable 831 to reach the border plus 10. Reaching the
                    ' border gives 20%, and reaching half of it gives 10% when rule variable 826
                    ' is 0. Example: counter 12, rule 0, border 5 gives 12 < 15 but 12 ≥ 5, so
                    ' 20%.
                    If AreaNarrowBorder(NewEnemy, strenemy) > 0 And AreaBorderNoBridge(NewEnemy, strenemy) < 1 Then
                        If StrCounterAttack(strenemy, NewEnemy) - game.Data.RuleVar(831) >= 10 + AreaBorder(NewEnemy, strenemy) Then
                            strtotenemystr += CInt((AreaEnemy(strenemy) * AreaFuzzyVP(NewEnemy)) / GetAreaEnemyNeighbourCountFuzzyVP(strenemy))
                        ElseIf StrCounterAttack(strenemy, NewEnemy) - game.Data.RuleVar(831) >= 0 + AreaBorder(NewEnemy, strenemy) Then
                                strtotenemystr += CInt(0.2 * CInt((AreaEnemy(strenemy) * AreaFuzzyVP(NewEnemy)) / GetAreaEnemyNeighbourCountFuzzyVP(strenemy)))
                            ElseIf game.Data.RuleVar(826) = 0 And StrCounterAttack(strenemy, NewEnemy) - game.Data.RuleVar(831) >= AreaBorder(NewEnemy, strenemy) / 2 Then
                                strtotenemystr += CInt(0.1 * CInt((AreaEnemy(strenemy) * AreaFuzzyVP(NewEnemy)) / GetAreaEnemyNeighbourCountFuzzyVP(strenemy)))
                            End If

                        Else
                        ' Over other borders, reaching the border gives the full share. Reaching
                        ' half of it gives 10%, but only when rule variable 826 is 0 and the
                        ' regime is not Attacker.
                        If StrCounterAttack(strenemy, NewEnemy) - game.Data.RuleVar(831) >= AreaBorder(NewEnemy, strenemy) Then
                            strtotenemystr += CInt((AreaEnemy(strenemy) * AreaFuzzyVP(NewEnemy)) / GetAreaEnemyNeighbourCountFuzzyVP(strenemy))
                        ElseIf game.Data.RuleVar(826) = 0 And Attacker = False Then
                            If StrCounterAttack(strenemy, NewEnemy) - game.Data.RuleVar(831) >= AreaBorder(NewEnemy, strenemy) / 2 Then
                                strtotenemystr += CInt(0.1 * CInt((AreaEnemy(strenemy) * AreaFuzzyVP(NewEnemy)) / GetAreaEnemyNeighbourCountFuzzyVP(strenemy)))
                            End If
                        End If
                    End If
                    End If
                End If
            End If
            End If
        End If
End If
End If
    Next strenemy


' A non-attacking regime faces counterattacks 40% stronger.
If Attacker = False Then strtotenemystr = strtotenemystr * 1.4

' StrAreaNegPow adds its absolute value as extra power and makes sure at least one direction is
' counted.
If StrAreaNegPow(NewEnemy) <> 0 Then
strtotenemystr = strtotenemystr + Math.Abs(StrAreaNegPow(NewEnemy))
If bordercount = 0 Then bordercount = 1
End If

' AreaCounterPower keeps the largest power seen, updated only while AreaCounterStep is at most
' round. The step records the first round with power while it is still 0.
If strtotenemystr > AreaCounterPower(NewEnemy) And (round + 1) > AreaCounterStep(NewEnemy) Then
    AreaCounterPower(NewEnemy) = strtotenemystr
    If AreaCounterStep(NewEnemy) = 0 Then
        AreaCounterStep(NewEnemy) = round
    End If
End If

' Defenders are the corps standing in this area.
For CorpsCounter = 0 To GroupCounter
If CorpsLoc(CorpsCounter) = NewEnemy Then
            strdistdefend = CorpsTempStrength(CorpsCounter)
        ' A corps only passing through toward another own area adds nothing unless it is in stance
        ' 2. A stance 2 corps on its first step counts four times its strength when no non-own
        ' area narrow-borders its target, twice otherwise, and normal strength on later steps.
        If CorpsLoc(CorpsCounter) > -1 And CorpsTarget(CorpsCounter) > -1 Then
        If CorpsTarget(CorpsCounter) <> CorpsLoc(CorpsCounter) Then
        If GetRegime(AreaOwner(CorpsTarget(CorpsCounter))) = GetGameDataTurn Then
            
            If GroupType(CorpsCounter) = 5 And strtotenemystr > 0 Then strdistdefend = strdistdefend

            strfound2 = 0
            ' strfound2 counts the non-own areas that narrow-border the corps' target.
            For j = 1 To AreaCount
            If AreaNarrowBorder(j, CorpsTarget(CorpsCounter)) > 0 Then
            If GetRegime(AreaOwner(j)) <> GetGameDataTurn Then strfound2 += 1
            End If
            Next j
                If CorpsStance(CorpsCounter) <> 2 Then
                    If makelog = True Then AddLog("NO POWER FOR GROUP MOVING THROUGH AREA..: " & GroupName(CorpsCounter))
                    strdistdefend = 0
                ElseIf CorpsMove(CorpsCounter) = 1 And strfound2 = 0 Then
                    If makelog = True Then AddLog("3 * POWER FOR RETREAT MODE DEFENDER IF TARGET OF RETREAT IS NOT BORDERING ENEMY..: " & GroupName(CorpsCounter))
                    strdistdefend = strdistdefend * 4
                ElseIf CorpsMove(CorpsCounter) = 1 Then
                    If makelog = True Then AddLog("3 * POWER FOR RETREAT MODE DEFENDER IF TARGET OF RETREAT IS NOT BORDERING ENEMY..: " & GroupName(CorpsCounter))
                    strdistdefend = strdistdefend * 2
                ElseIf CorpsMove(CorpsCounter) <= 2 Then
                    If makelog = True Then AddLog("SECOND RETREAT OR RETREAT TO COMBATED AREA IS JUST NORMAL SCORE.: " & GroupName(CorpsCounter))
                    strdistdefend = strdistdefend * 1
                Else
                    If makelog = True Then AddLog("OTHER.: " & GroupName(CorpsCounter))
                    strdistdefend = strdistdefend * 1
                End If
            End If
            End If
            End If
        strtemp = 0
        ' strtotenemy2 sums defender strength after the pass-through rules but before
        ' entrenchment; damage is later shared out by it.
        strtotenemy2 += strdistdefend

        ' This tracks the lowest bottleneck percentage among defenders still at their old defend
        ' area.
        If CorpsBottleneck(CorpsCounter) > 0 And (CorpsOldDefend(CorpsCounter) = CorpsLoc(CorpsCounter)) Then
            If CorpsBottleneck(CorpsCounter) < mindistdefend Then mindistdefend = CorpsBottleneck(CorpsCounter)
        End If

        ' A defender held at its old defend area by a bottleneck gets no entrenchment from round 1
        ' on. All others gain CorpsEntrench as a percentage, so 30 turns 100 into 130.
        If CorpsBottleneck(CorpsCounter) > 0 And (CorpsOldDefend(CorpsCounter) = CorpsLoc(CorpsCounter) And round >= 3) Then
            If makelog = True Then AddLog("CORPS BOTTLENECK FOR OUR DEFENDERS.." & CorpsBottleneck(CorpsCounter).ToString)
            strtemp = 1
        ElseIf CorpsBottleneck(CorpsCounter) > 0 And (CorpsOldDefend(CorpsCounter) = CorpsLoc(CorpsCounter) And round >= 2) Then
            If makelog = True Then AddLog("CORPS BOTTLENECK FOR OUR DEFENDERS.." & CorpsBottleneck(CorpsCounter).ToString)
            strtemp = 1
        ElseIf CorpsBottleneck(CorpsCounter) > 0 And (CorpsOldDefend(CorpsCounter) = CorpsLoc(CorpsCounter) And round >= 1) Then
            If makelog = True Then AddLog("CORPS BOTTLENECK FOR OUR DEFENDERS.." & CorpsBottleneck(CorpsCounter).ToString)
            strtemp = 1
        Else
            strdistdefend = strdistdefend * ((100 + CorpsEntrench(CorpsCounter)) / 100)
        End If

        ' Stance 3 defends at 66%, and defenders without friendly supply at 20%.
        If CorpsStance(CorpsCounter) = 3 Then

            strdistdefend = strdistdefend * 0.66
        End If
        If FriendlySupply(NewEnemy) < 1 Then strdistdefend = strdistdefend * 0.2
        
        strtotenemydef += strdistdefend
ElseIf AreaBorder(NewEnemy, CorpsLoc(CorpsCounter)) > 0 Then
End If
Next CorpsCounter


' The area's defensive percentage applies once to the summed defence.
If AreaDefensive(NewEnemy) > 0 Then strtotenemydef = strtotenemydef * ((100 + AreaDefensive(NewEnemy)) / 100)

If strtotenemystr > 0 And makelog = True Then
AddLog("ENEMY POWER on " & GetAreaName(NewEnemy, True) & ". " & "powon= " & Str(strtotenemystr) & ", powdef=" & Str(strtotenemydef) & " (core=" & Str(strtotenemy2) & ", neighbours=" & Str(strtotenemy))
End If

    ' The odds are attack over defence: 10 when there is attack but no defence, 0 when there is no
    ' attack, and capped at 9 below.
    If strtotenemydef = 0 And strtotenemystr > 0 Then
        strratio = 10
    ElseIf strtotenemystr > 0 And strtotenemydef * 1 > 0 Then
        strratio = strtotenemystr / strtotenemydef
    Else
        strratio = 0
    End If

 strdistdefend = 0
 strdistdefaend = 0

If strratio > 9 Then strratio = 9
If strratio > 5 And strratio < 8 Then strratio = strratio
' For an Attacker regime, damage to defenders uses the divisor 6 / √min(9, r) and damage back to
' attackers uses 6 / √min(2, r); at r = 4 that is power / 3 and power / 4.24. Otherwise the
' divisors are 13 / min(·, r)^0.9, so at r = 4 defenders take power / 3.73 and attackers power /
' 6.97.
If strratio > 1 Then
    If Attacker = True Then
        sng = 6 / Math.Sqrt(Math.Min(9, strratio))
        If game.Data.RuleVar(395) > 0 Then sng = sng * game.Data.RuleVar(395)
        strdistdefend = strtotenemystr / sng
        
        sng = 6 / Math.Sqrt(Math.Min(2, strratio))
        If game.Data.RuleVar(395) > 0 Then sng = sng * game.Data.RuleVar(395)
        strdistdefaend = strtotenemystr / sng
    Else
        sng = 13 / Math.Sqrt(Math.Pow(Math.Min(9, strratio), 1.8))
        If game.Data.RuleVar(395) > 0 Then sng = sng * game.Data.RuleVar(395)
        strdistdefend = strtotenemystr / sng
        
        sng = 13 / Math.Sqrt(Math.Pow(Math.Min(2, strratio), 1.8))
        If game.Data.RuleVar(395) > 0 Then sng = sng * game.Data.RuleVar(395)
        strdistdefaend = strtotenemystr / sng
    
    End If
Else
    ' At odds of 1 or below, damage happens only if the odds exceed 0.5 or negative power is set.
    ' Defenders then take power / 6 and attackers power / (6r); r = 0.8 gives power / 6 and power
    ' / 4.8.
    If strratio > 0.5 Or StrAreaNegPow(NewEnemy) > 0 Then
        sng = 6
        If game.Data.RuleVar(395) > 0 Then sng = sng * game.Data.RuleVar(395)
        strdistdefend = strtotenemystr / sng
        sng = 6 * strratio
        If game.Data.RuleVar(395) > 0 Then sng = sng * game.Data.RuleVar(395)
        strdistdefaend = strtotenemystr / sng
    Else
    strdistdefend = 0
    strdistdefaend = 0
    End If
End If

' When rule variable 829 is positive, it divides both damages.
If game.Data.RuleVar(829) > 0 Then
    strdistdefend = strdistdefend / game.Data.RuleVar(829)
    strdistdefaend = strdistdefaend / game.Data.RuleVar(829)
End If
    ' A bottleneck below 100% scales the damage attackers take by that percentage; 9999 means no
    ' bottleneck, so the damage is unchanged.
    If mindistdefend > 0 And mindistdefend < 100 Then
        strdistdefaend = strdistdefaend * (mindistdefend / 100)
    End If
' Without any defence, attackers take no damage.
If strtotenemydef = 0 Then strdistdefaend = 0

    If strdistdefend > 0 And makelog = True Then
    AddLog("COUNTERATTACK on " & GetAreaName(NewEnemy, True) & ". " & "powon= " & Str(strtotenemystr) & ", powdef=" & Str(strtotenemydef) & " (core=" & Str(strtotenemy2) & ", neighbours=" & Str(strtotenemy) & ". CAUSES " & Str(strdistdefend) & " dammage on defender.  And " & Str(strdistdefaend) & " dammage on attacker. (ratio is " & Str(strratio) & ")")
    End If

If NewEnemy = 31 And AreaGroupCount = 1 And strtotenemystr > 0 And strtotenemydef = 0 Then NewEnemy = NewEnemy

        ' A counterattack is resolved only if it hurts the defenders.
        If strdistdefend > 0 Then
            strtotfriends = 0
            strdefensives = -1
            strnn = 0
            strally = 0
            strttt = 0
            i = 0
            ' strdammage keeps the total power, used to split attacker losses by source.
            ' strtotenemy restarts at 0 and later sums the surviving attacking shares.
            strdammage = strtotenemystr
            strtotenemy = 0
            For CorpsCounter = 0 To GroupCounter
                ' Each defender, except corps passing through toward another own area, loses
                ' damage in proportion to its strength over strtotenemy2 (strtotenemy is still 0
                ' here). CorpsPowerLeft gains the loss capped at strength, and strtotfriends sums
                ' the survivors.
                If CorpsLoc(CorpsCounter) = NewEnemy And strtotenemy2 > 0 Then
                        strally = 1
                            If CorpsLoc(CorpsCounter) > -1 And CorpsTarget(CorpsCounter) > -1 Then
                            If CorpsTarget(CorpsCounter) <> CorpsLoc(CorpsCounter) Then
                            If GetRegime(AreaOwner(CorpsTarget(CorpsCounter))) = GetGameDataTurn Then
                                strally = 0
                            End If
                            End If
                            End If
                        If strally = 1 Then
                            strcasualties = CInt(strdistdefend * (CorpsTempStrength(CorpsCounter) / (strtotenemy2 + strtotenemy)))
                            strttt += strcasualties
                            
                                    temp2 = strcasualties
                                    If temp2 > CorpsTempStrength(CorpsCounter) Then temp2 = CorpsTempStrength(CorpsCounter)
                                    CorpsTempStrength(CorpsCounter) = CorpsTempStrength(CorpsCounter) - strcasualties
                                    CorpsPowerLeft(CorpsCounter) = CorpsPowerLeft(CorpsCounter) + temp2
                             
                                    If CorpsFirstAreaBattle(CorpsCounter) = 0 Then CorpsFirstAreaBattle(CorpsCounter) = NewEnemy
                                    ' strttt ends as the damage actually absorbed, because any
                                    ' overkill is subtracted back.
                                    If CorpsTempStrength(CorpsCounter) < 0 Then
                                        strttt += CorpsTempStrength(CorpsCounter)
                                    End If
                                    If 0 > CorpsTempStrength(CorpsCounter) Then CorpsTempStrength(CorpsCounter) = 0
                                    strtotfriends += CorpsTempStrength(CorpsCounter)
                            End If
                    ElseIf AreaBorder(NewEnemy, CorpsLoc(CorpsCounter)) > 0 And strtotenemy2 + strtotenemy > 0 Then
                    End If

            Next CorpsCounter
            
            If strdistdefaend > 0 And bordercount = 1 Then strdistdefaend = strdistdefaend

strfound2 = 0
            ' Each hostile non-own neighbour pays for the attacker damage in proportion to its
            ' committed share, using the same counter tiers used to gather power. strdefensives
            ' ends as the owner of the last hostile neighbour seen.
            For strenemy = 1 To AreaCount
            If strenemy <> NewEnemy And AreaBorder(NewEnemy, strenemy) > 0 Then
                If strdammage > 0 Then
                    If GetRegime(AreaOwner(strenemy)) <> GetGameDataTurn Then
                    If game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn, GetRegime(AreaOwner(strenemy))) = True Then
                        If AreaOwner(strenemy) > -1 Then strdefensives = AreaOwner(strenemy)
                        strtot = 0
                        If AreaNarrowBorder(NewEnemy, strenemy) > 0 And AreaBorderNoBridge(NewEnemy, strenemy) < 1 Then

                        If StrCounterAttack(strenemy, NewEnemy) - game.Data.RuleVar(831) >= AreaBorder(NewEnemy, strenemy) + 10 Then
                                ' Example: a source with share 120 out of power 300, facing
                                ' attacker damage 60, loses 60 × 120 / 300 = 24.
                                strtot = strdistdefaend * ((AreaEnemy(strenemy) * AreaFuzzyVP(NewEnemy)) / Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(strenemy)) / strdammage)
                                                    ElseIf StrCounterAttack(strenemy, NewEnemy) - game.Data.RuleVar(831) >= AreaBorder(NewEnemy, strenemy) Then
                            strtot = strdistdefaend * (AreaEnemy(strenemy) * 0.2 * AreaFuzzyVP(NewEnemy) / Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(strenemy)) / strdammage)
                                                    Else
                        If game.Data.RuleVar(826) = 0 And StrCounterAttack(strenemy, NewEnemy) - game.Data.RuleVar(831) >= AreaBorder(NewEnemy, strenemy) / 2 Then
                        strtot = strdistdefaend * (AreaEnemy(strenemy) * 0.1 * AreaFuzzyVP(NewEnemy) / Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(strenemy)) / strdammage)
                        End If
                                                    End If


                        Else
                        If StrCounterAttack(strenemy, NewEnemy) - game.Data.RuleVar(831) >= AreaBorder(NewEnemy, strenemy) Then
                                strtot = strdistdefaend * ((AreaEnemy(strenemy) * AreaFuzzyVP(NewEnemy)) / Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(strenemy)) / strdammage)
                                                    ElseIf game.Data.RuleVar(826) = 0 And StrCounterAttack(strenemy, NewEnemy) - game.Data.RuleVar(831) >= AreaBorder(NewEnemy, strenemy) / 2 Then
                        strtot = strdistdefaend * (AreaEnemy(strenemy) * 0.1 * AreaFuzzyVP(NewEnemy) / Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(strenemy)) / strdammage)
                        End If
                        End If
                        
                        ' Losses apply only if the counter minus rule variable 831 reaches half
                        ' the border, or the counter plus it reaches the full border. Such sources
                        ' then add their remaining share to strtotenemy and count in strfound2.
                        If StrCounterAttack(strenemy, NewEnemy) - game.Data.RuleVar(831) >= AreaBorder(NewEnemy, strenemy) / 2 Or StrCounterAttack(strenemy, NewEnemy) + game.Data.RuleVar(831) >= AreaBorder(NewEnemy, strenemy) Then
                        
                            AreaEnemy(strenemy) -= strtot
                            If makelog = True Then AddLog(GetAreaName(strenemy, True) & " LOSES " & Str(strtot))
                            If 0 > AreaEnemy(strenemy) Then AreaEnemy(strenemy) = 0
                            
                            strtotenemy += CInt((AreaEnemy(strenemy) * AreaFuzzyVP(NewEnemy)) / Math.Max(1, GetAreaEnemyNeighbourCountFuzzyVP(strenemy)))
                            strfound2 += 1
                        End If
                    End If
                    End If
                End If
                End If
            Next strenemy
            
            ' When no hostile neighbour was found, as when power came only from StrAreaNegPow, the
            ' last awake non-allied regime becomes the new owner, and the whole power becomes the
            ' incoming strength.
            If strdefensives = -1 Then
                For strenemy = 0 To game.Data.RegimeCounter
                    If game.Data.RegimeObj(strenemy).Sleep = False Then
                    If game.HandyFunctionsObj.IsAlliedOrSelf(strenemy, GetGameDataTurn, False) = False Then
                        strdefensives = strenemy
                        strnn = strdammage
                        strtotenemy = strdammage
                        If strnn > 0 Then strfound2 = 1
                    End If
                    End If
                Next strenemy
            End If
            ' The counterattack succeeds only if no defender strength survived, an owner is known
            ' and some attacking strength remains.
            If strtotfriends = 0 And strdefensives > -1 And strtotenemy > 0 And strfound2 > 0 Then
                    If makelog = True Then AddLog("COUNTERATTACK ON " & GetAreaName(NewEnemy, True) & " SUCCEEDS!!! ENEMY TROOPS MOVE IN. " & Str(strtotenemy / strfound2) & " points move in.")
                ' Friendly corps that were passing through are placed at their target, advance a
                ' path step and take the next straty step as their new target, with progress
                ' cleared.
                For CorpsCounter = 0 To GroupCounter
                    If CorpsLoc(CorpsCounter) = NewEnemy And strtotenemy2 > 0 Then
                        strally = 1
                            If CorpsLoc(CorpsCounter) > -1 And CorpsTarget(CorpsCounter) > -1 Then
                            If CorpsTarget(CorpsCounter) <> CorpsLoc(CorpsCounter) Then
                            If GetRegime(AreaOwner(CorpsTarget(CorpsCounter))) = GetGameDataTurn Then
                                strally = 0
                            End If
                            End If
                            End If
                        If strally = 0 Then
If CorpsCounter = 7 Then CorpsCounter = CorpsCounter
                            m = straty.FindNr(CorpsCounter, -1, -1, -1, -1, -1)

                            CorpsLoc(CorpsCounter) = CorpsTarget(CorpsCounter)
                            CorpsMove(CorpsCounter) += 1
                            If CorpsMove(CorpsCounter) = 1 Then
                                    strtemp = straty.Data1(m)
                            End If
                            If CorpsMove(CorpsCounter) = 2 Then
                                    strtemp = straty.Data2(m)
                            End If

                            If CorpsMove(CorpsCounter) = 3 Then
                                    strtemp = straty.Data3(m)
                            End If

                            If CorpsMove(CorpsCounter) = 4 Then
                                    strtemp = straty.Data4(m)
                            End If

                            If CorpsMove(CorpsCounter) = 5 Then
                                    strtemp = straty.Data5(m)
                            End If

                            CorpsTarget(CorpsCounter) = strtemp
                            CorpsMoveProgress(CorpsCounter) = 0
                            If makelog = True Then AddLog("MOVED FRIENDLY " & GroupName(CorpsCounter) & " TO " & GetAreaName(CorpsLoc(CorpsCounter), True) & ", NEW TARGET: " & GetAreaName(CorpsTarget(CorpsCounter), True))
                        End If
                    End If
                Next CorpsCounter
                For strenemy = 1 To AreaCount
                If strenemy <> NewEnemy And AreaBorder(NewEnemy, strenemy) > 0 Then
                    If GetRegime(AreaOwner(strenemy)) <> GetGameDataTurn Then
                    If game.HandyFunctionsObj.IsHostileNotSelf2(GetGameDataTurn, GetRegime(AreaOwner(strenemy))) = True Then
                        ' Each hostile neighbour sends in half its remaining share divided by the
                        ' number of sources: share 120, total 300 and 2 sources give 300 / 2 / 2 ×
                        ' 120 / 300 = 30, capped at what the area holds.
                        strtot = (AreaEnemy(strenemy) * AreaFuzzyVP(NewEnemy)) / Math.Max(GetAreaEnemyNeighbourCountFuzzyVP(strenemy), 1)
                        strtot = strtotenemy / 2 / strfound2 * (strtot / strtotenemy)
                        If strtot > AreaEnemy(strenemy) Then strtot = AreaEnemy(strenemy)
                        AreaEnemy(strenemy) -= strtot
                        If makelog = True And strtot > 0 Then AddLog("FROM " & GetAreaName(strenemy, True) & " : " & Str(strtot))
                        strnn += strtot
                        If 0 > AreaEnemy(strenemy) Then AreaEnemy(strenemy) = 0
                        
                        ' A source whose GetAreaEnemyNeighbourCount is 0 is emptied. Non-Attacker
                        ' regimes add all of its remainder to the incoming strength and Attacker
                        ' regimes add half, but the area is set to 0 either way.
                        If GetAreaEnemyNeighbourCount(strenemy) = 0 Then
                        
                        If Attacker = False Then
                            strnn += AreaEnemy(strenemy)
                            AreaEnemy(strenemy) = 0
                        End If

                        If Attacker = True Then
                            strnn += CInt(AreaEnemy(strenemy) / 2)
                            AreaEnemy(strenemy) = AreaEnemy(strenemy) / 2
                        End If

                    If makelog = True And strtot > 0 Then AddLog("ALL FROM " & GetAreaName(strenemy, True) & " : " & Str(AreaEnemy(strenemy)))
                            AreaEnemy(strenemy) = 0
                        End If
                        
                    End If
                    End If
                End If
                Next strenemy
                ' The area passes to the chosen hostile owner and holds the strength that moved
                ' in.
                AreaOwner(NewEnemy) = strdefensives
                AreaEnemy(NewEnemy) = strnn
                ' Counters from the lost area against own neighbouring areas restart at -8, so a
                ' counterattack from it needs several calls of build-up before any of it joins.
                For strenemy = 1 To AreaCount
                    If strenemy <> NewEnemy And AreaBorder(NewEnemy, strenemy) > 0 Then
                    If GetRegime(AreaOwner(strenemy)) = GetGameDataTurn Then
                        StrCounterAttack(NewEnemy, strenemy) = -8
                    End If
                    End If
                Next strenemy
                ' Non-own neighbours whose GetAreaEnemyNeighbourCount is 0 fold all their strength
                ' into the captured area.
                strdefensives = 0
                For strenemy = 1 To AreaCount
                    If strenemy <> NewEnemy And AreaBorder(NewEnemy, strenemy) > 0 Then
                    If GetRegime(AreaOwner(strenemy)) <> GetGameDataTurn Then
                    If GetAreaEnemyNeighbourCount(strenemy) = 0 Then
                        strdefensives += AreaEnemy(strenemy)
                        AreaEnemy(strenemy) = 0
                    End If
                    End If
                    End If
                    
                Next strenemy
                If strdefensives > 0 Then AreaEnemy(NewEnemy) = AreaEnemy(NewEnemy) + strdefensives
            End If
        End If
End If
Next NewEnemy

End Sub

End Class
