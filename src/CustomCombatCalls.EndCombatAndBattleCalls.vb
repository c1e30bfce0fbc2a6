' Handles the bookkeeping after a combat and after a battle. Leaders gain XP and skill points, a
' voice clip may play, unit items are capped, unit feats are counted, and model counters move up.
' Recruited troops can also be handed to the other side's HQ. The three Subs share the combat
' object `cc`, the `game` data and class-level lists such as SL and MODL. Most rolls come from
' `cc.CombatNext`, so they follow the combat's own random sequence. Voice clips instead use a
' `Random` seeded with the chosen leader id. EndCombatCall and EndBattleCall return at once in
' preview mode, so a preview never changes saved data.
Imports System.IO.Directory
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.Math
Imports System.Drawing.Drawing2D

Imports SharpDX
Imports SharpDX.Direct2D1
Imports SharpDX.DXGI
Imports D2D = SharpDX.Direct2D1
Partial Public Class CustomCombatCalls

    ''' <summary>
    ''' Runs four stages in order: it frees cached bitmaps, turns SL weights into skill draws, gives
    ''' XP to every leader in the list, and then picks one attacker-side leader whose voice plays.
    ''' </summary>
    Public Sub EndCombatCall(ByRef cc As CombatClass, game As GameClass)
        ' In preview mode nothing is written, logged or played.
        If cc.previewMode = True Then Exit Sub
        'combat done
        Dim luck As Integer = -1
        Dim regime As Integer = -1
        Dim helpme As Integer = -1
        Dim trv As Integer
        Dim sl2 As SimpleList
        Dim c As Integer = -1
        Dim unr As Integer
        ' Number of skill draws. For example, 7 rounds gives 7/3 = 2.33, which rounds to 2, plus 1
        ' makes 3 draws. A combat of 0 rounds still gets 1 draw. CombatRound/3 never ends in .5,
        ' so rounding is plain.
        Dim rounds As Integer = Math.Round(cc.CombatRound / 3) + 1

        sl2 = New SimpleList
        ' Dispose releases each unit's temporary bitmap, and clearing the field leaves no disposed
        ' object attached to the unit.
        For t As Integer = 0 To cc.UCounter
            unr = cc.UList(t).UNr
            If IsNothing(game.Data.UnitObj(unr).tempSFTypeBitmap) = False Then
                game.Data.UnitObj(unr).tempSFTypeBitmap.Dispose()
                game.Data.UnitObj(unr).tempSFTypeBitmap = Nothing
            End If
        Next
        Dim u As Integer = 0

        For t As Integer = 0 To SL.Counter
            ' Each positive weight becomes its rounded fourth root: 81 becomes 3 and 10000 becomes
            ' 10. This flattens large contributions, so a heavy entry no longer swamps the
            ' weighted draw below.
            If SL.Weight(t) > 0 Then
                SL.Weight(t) = Math.Round(Math.Sqrt(Math.Sqrt(SL.Weight(t))))
            End If
            ' Every SL id is copied into sl2 with a random weight from CombatNext. This random
            ' weight is what orders the XP loop.
            sl2.AddWeight(SL.Id(t), cc.CombatNext(1, 100), 0, 0, 0, 0, 0, True, False, False)
            u += 1
        Next
        ' Sorting by those random weights gives the leader loop a shuffled order, which is seeded
        ' from the combat.
        sl2.ReverseSortHighSpeed(False)
        If SL.Counter > -1 Then
            For t As Integer = 1 To rounds
                ' Each draw picks an id weighted by the flattened SL weights, so the same leader
                ' can be drawn more than once and gain several points. Data1 of the found entry
                ' supplies the key that is matched in column 1 of slotCharSkill.
                c = SL.GetRandomIdbasedOnWeight
                trv = SL.FindNr(c, -1, -1, -1, -1, -1)
                c = SL.Id(trv)
                unr = SL.Data1(trv)

                ' Reads column 4 of the slotCharSkill row keyed by (leader, Data1), adds one and
                ' writes it back.
                trv = Val(game.Data.StringListObj(slotCharSkill).GetData2(0, c, 1, unr, 4))
                trv += 1
                game.Data.StringListObj(slotCharSkill).SetData2(0, c, 1, unr, 4, trv, True)
            Next
        End If
        Dim luckSL As SimpleList
        Dim luckTotal As Integer
        Dim xp As Integer
        Dim restedTurns As Integer
        Dim game2 As Integer
        Dim regime2 As Integer
        Dim FindXPLeader As Integer
        Dim factor As Integer
        Dim regVal As Integer


        FindXPLeader = -1
        luckSL = New SimpleList
        For t As Integer = 0 To sl2.Counter
            c = sl2.Id(t)
            luckTotal = sl2.Weight(t)
            ' Column 5 of the leader row holds a regime id. GetRegimeByID turns it into the regime
            ' number that cc.AttackerRegime uses.
            regime2 = Val(game.Data.StringListObj(slotChar).GetData(0, c, 5))
            game2 = game.HandyFunctionsObj.GetRegimeByID(regime2)

            xp = 0
            If cc.AttackerRegime = game2 Then
                ' Only leaders on the attacker side enter the pool for the voice leader. A leader
                ' whose column 6 equals 3 gets weight 100 against 10, a tenfold chance. FindNr
                ' keeps any id from being added twice.
                If luckSL.FindNr(c, -1, -1, -1, -1, -1) = -1 Then
                    If Val(game.Data.StringListObj(slotChar).GetData(0, c, 6)) = 3 Then
                        luckSL.Add(c, 100, 0, 0, 0, 0, 0, True, False)
                    Else
                        luckSL.Add(c, 10, 0, 0, 0, 0, 0, True, False)
                    End If
                End If
                ' BattleEnded 1 pays attacker-side leaders 20 and value 2 pays the other side 20.
                ' Any other outcome gives everyone 10.
                If cc.BattleEnded = 1 Then
                    xp += 20
                Else
                    xp += 10
                End If
            Else
                If cc.BattleEnded = 2 Then
                    xp += 20
                Else
                    xp += 10
                End If
            End If
            ' Adds ceiling(q2/3) for rounds 1 to 10 only. Rounds 1–3 give 1 each, 4–6 give 2, 7–9
            ' give 3 and round 10 gives 4, so the cap is 22. For example, 5 rounds gives 1+1+1+2+2
            ' = 7.
            factor = 0
            For q2 As Integer = 1 To cc.CombatRound
                If q2 <= 10 Then
                    factor += Math.Ceiling(q2 / 3)
                End If
            Next
            xp += factor

            ' The divisors stack. A leader with column 6 equal to 4 in combat type 13 with 30 XP
            ' gets 30/3 = 10, then 10/6 = 1.67, which rounds to 2.
            If Val(game.Data.StringListObj(slotChar).GetData(0, c, 6)) = 4 Then
                xp = Math.Round(xp / 3)
            End If
            If cc.CombatType = 13 Then
                xp = Math.Round(xp / 6)
            ElseIf cc.CombatType = 3 Then
                xp = Math.Round(xp / 2)
            End If
            ' The event helper gets the last word on the gain for this leader id, after all the
            ' fixed divisors.
            xp = game.EventRelatedObj.Helper_ModifyXPGain(xp, c)


            ' Column 17 accumulates the XP. The log is written before the store and reports only
            ' this combat's gain, not the new total.
            restedTurns = Val(game.Data.StringListObj(slotChar).GetData(0, c, 17))
            restedTurns += xp
            'report, then set
            game.EventRelatedObj.AddLeaderTempLog(c, "Gained " + xp.ToString + " XP during combat in " + game.HandyFunctionsObj.GetHexName(cc.TargetX, cc.TargetY, 0, False))
            game.Data.StringListObj(slotChar).SetData(0, c, 17, restedTurns, False)

        Next

        If cc.BattleEnded = 1 Then
            ' The personal combat roll runs only for BattleEnded 1, with all the numeric selectors
            ' set to -1 and an empty text.
            PersonalCombatRoll(cc, game, -1, -1, 0, "", False, True)
        End If
        If luckSL.Counter > -1 Then
            ' If no attacker leader was collected, luck stays -1. In that case no voice plays and
            ' regVal keeps its default of 1.
            luck = luckSL.GetRandomIdbasedOnWeight
        End If

        regVal = 1
        If luck > -1 Then
            'set variables
            regVal = Val(game.Data.StringListObj(slotChar).GetData(0, luck, 15))
        End If

        'sound
        Dim dc As Integer = 1
        Dim rnd As Random
        Dim fi As String
        ' Seeding with the leader id makes dc (1 to 4, since Next excludes the upper bound) the
        ' same every time for that leader. Each branch below seeds again with the same id, so the
        ' clip number is the first draw of that same sequence.
        rnd = New Random(luck)
        dc = rnd.Next(1, 5)
        If cc.dontUseSfx = False Then



            ' A battlefield combat plays one of 20 acknowledgement clips.
            If cc.CombatType = 3 Then 'battlefield, acknowledge
                If luck > -1 Then
                    rnd = New Random(luck)
                    trv = rnd.Next(1, 21)
                    If regVal = 2 Then
                        fi = game.AppPath + ("sound/voiceovers_female" + dc.ToString + "/acknowledged") + trv.ToString & ".ogg"
                    Else
                        fi = game.AppPath + ("sound/voiceovers/acknowledged") + trv.ToString & ".wav"
                    End If


                    ' Sound plays only when the AI is not running and the regime whose turn it is
                    ' is not AI controlled.
                    If game.AIRunning = False And game.Data.RegimeObj(game.Data.Turn).AI = False Then SoundMod.PlayAWave(fi, game.EditObj, False, 0)
                End If

            ElseIf cc.CombatType = 13 Or cc.CombatType = 5 Then 'air,sea
                ' Counts the attacker's elements whose SF type has Theater 2. Killed ones go into
                ' u2 and survivors into trv.
                If luck > -1 Then
                    trv = 0

                    Dim u2 As Integer = 0
                    For t As Integer = 0 To cc.ICounter
                        If cc.IList(t).IAttacker = 1 Then
                            If game.Data.SFTypeObj(cc.IList(t).ISFType).Theater = 2 Then
                                If cc.IList(t).IKilled > 0 Then
                                    u2 += 1
                                Else
                                    trv += 1
                                End If
                            End If
                        End If
                    Next

                    ' If losses are at least as many as survivors, one of two mayday clips plays;
                    ' otherwise one of two end-of-mission clips plays. For example, 2 killed and 1
                    ' alive gives mayday. With no such elements at all, 0 >= 0 also gives mayday.
                    If u2 >= trv Then
                        rnd = New Random(luck)
                        trv = rnd.Next(1, 3)
                        fi = game.AppPath + ("sound/air/voiceovers/mayday") + trv.ToString & ".wav"
                    Else
                        rnd = New Random(luck)
                        trv = rnd.Next(1, 3)
                        fi = game.AppPath + ("sound/air/voiceovers/endofmission") + trv.ToString & ".wav"
                    End If
                    If game.AIRunning = False And game.Data.RegimeObj(game.Data.Turn).AI = False Then SoundMod.PlayAWave(fi, game.EditObj, False, 0)
                End If
            Else
                ' In the remaining combat types, BattleEnded 1 draws from 10 win clips. Every
                ' other outcome draws from 6 loss clips.
                If cc.BattleEnded = 1 Then
                    If luck > -1 Then
                        rnd = New Random(luck)
                        trv = rnd.Next(1, 11)
                        If regVal = 2 Then
                            fi = game.AppPath + ("sound/voiceovers_female" + dc.ToString + "/battlewon") + trv.ToString & ".ogg"
                        Else
                            fi = game.AppPath + ("sound/voiceovers/battlewon") + trv.ToString & ".wav"
                        End If


                        If game.AIRunning = False And game.Data.RegimeObj(game.Data.Turn).AI = False Then SoundMod.PlayAWave(fi, game.EditObj, False, 0)
                    End If

                Else

                    If luck > -1 Then
                        rnd = New Random(luck)
                        trv = rnd.Next(1, 7)
                        If regVal = 2 Then
                            fi = game.AppPath + ("sound/voiceovers_female" + dc.ToString + "/battlelost") + trv.ToString & ".ogg"
                        Else
                            fi = game.AppPath + ("sound/voiceovers/battlelost") + trv.ToString & ".wav"
                        End If

                        If game.AIRunning = False And game.Data.RegimeObj(game.Data.Turn).AI = False Then SoundMod.PlayAWave(fi, game.EditObj, False, 0)
                    End If
                End If

            End If

        End If


    End Sub
    ''' <summary>
    ''' Caps unit items by what their subformations supply, runs three unit-feat passes over the
    ''' combat elements, and then raises model counters from MODL. Every stage reads cc and writes
    ''' straight into game data.
    ''' </summary>
    Public Sub EndBattleCall(ByRef cc As CombatClass, game As GameClass)
        If cc.previewMode = True Then Exit Sub
        Dim z As Integer
        Dim u As Integer
        Dim i As Integer
        Dim sfSL As SimpleList
        Dim value As Integer
        Dim type As Integer
        Dim item As Integer
        Dim trv As Integer
        Dim sf As Integer

        ' All six variable indices are fixed offsets from the itemClassSetup rule value. They form
        ' three pairs: military with job, leadership with maintenance, and upkeep with supply. In
        ' each pair the first gives an id and the second gives a per-troop amount.
        Dim military As Integer = 5 + Math.Round(game.Data.RuleVar(EventRelatedClass.eRuleVar.itemClassSetup))
        Dim job As Integer = 9 + Math.Round(game.Data.RuleVar(EventRelatedClass.eRuleVar.itemClassSetup))
        Dim leadership As Integer = 0 + Math.Round(game.Data.RuleVar(EventRelatedClass.eRuleVar.itemClassSetup))
        Dim maintenance As Integer = 7 + Math.Round(game.Data.RuleVar(EventRelatedClass.eRuleVar.itemClassSetup))
        Dim upkeep As Integer = 2 + Math.Round(game.Data.RuleVar(EventRelatedClass.eRuleVar.itemClassSetup))

        Dim supply As Integer = 8 + Math.Round(game.Data.RuleVar(EventRelatedClass.eRuleVar.itemClassSetup))

        Dim unitfeat As Integer = 0
        Dim unitfeatUnits As Integer = 0
        Dim highestValue As Integer
        Dim unitfeatHighestValue As Integer

        Dim foundSomeone As Boolean
        Dim foundMorale As Boolean
        Dim historical As Integer
        Dim skill As Integer
        highestValue = 0
        For t As Integer = 0 To cc.UCounter
            ' Only units that survived the combat are capped.
            If cc.UList(t).UDead = 0 Then
                u = cc.UList(t).UNr
                sfSL = New SimpleList
                For i = 0 To game.Data.UnitObj(u).SFCount
                    sf = game.Data.UnitObj(u).SFList(i)
                    type = game.Data.SFObj(sf).Type
                    If game.Data.SFTypeObj(type).SFTypeVar(job) > 0 Then
                        ' Adds an entry keyed by the id in the first variable of the pair,
                        ' weighted by the second variable times the subformation quantity.
                        sfSL.AddWeight(game.Data.SFTypeObj(type).SFTypeVar(military), game.Data.SFTypeObj(type).SFTypeVar(job) * game.Data.SFObj(sf).Qty, 0, 0, 0, 0, 0, True, False, False)
                    End If
                    If game.Data.SFTypeObj(type).SFTypeVar(maintenance) > 0 Then
                        sfSL.AddWeight(game.Data.SFTypeObj(type).SFTypeVar(leadership), game.Data.SFTypeObj(type).SFTypeVar(maintenance) * game.Data.SFObj(sf).Qty, 0, 0, 0, 0, 0, True, False, False)
                    End If
                    If game.Data.SFTypeObj(type).SFTypeVar(supply) > 0 Then
                        sfSL.AddWeight(game.Data.SFTypeObj(type).SFTypeVar(upkeep), game.Data.SFTypeObj(type).SFTypeVar(supply) * game.Data.SFObj(sf).Qty, 0, 0, 0, 0, 0, True, False, False)
                    End If
                Next

                If game.Data.UnitObj(u).Historical > -1 Then
                    ' This applies only to units with a historical entry of type below 8. Each
                    ' carried item weight is lowered to the figure found in sfSL for that item id
                    ' and is never raised. For example, 12 carried against 8 supplied becomes 8.
                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(u).Historical).Type < 8 Then
                        For h As Integer = 0 To game.Data.UnitObj(u).items.list.Counter
                            value = sfSL.FindWeight(game.Data.UnitObj(u).items.list.Id(h), -1, -1, -1, -1, -1)
                            If game.Data.UnitObj(u).items.list.Weight(h) > value Then
                                game.Data.UnitObj(u).items.list.Weight(h) = value
                            End If
                        Next
                    End If
                End If
            End If
        Next
        'Unit Feat
        If slotUnitFeats > -1 And cc.previewMode = False Then
            ' First feat pass. It looks at elements on the winning side: attacker elements when
            ' BattleEnded is 1, defender elements when it is 2. VB binds And before Or, so the
            ' test reads exactly that way. Elements qualify if they are alive, have not
            ' capitulated and have a feat list.
            unitfeatHighestValue = game.Data.StringListObj(slotUnitFeats).GetHighestValue(0, False)
            unitfeatUnits = 0

            For t As Integer = 0 To cc.UCounter
                u = cc.UList(t).UNr
                historical = game.Data.UnitObj(u).Historical
                For t2 As Integer = 0 To cc.ICounter
                    If cc.IList(t2).IAttacker = 1 And cc.BattleEnded = 1 Or cc.IList(t2).IAttacker = 2 And cc.BattleEnded = 2 Then
                        If Not IsNothing(cc.IList(t2).IunitFeat) Then
                            If cc.IList(t2).IunitFeatStart > 0 And cc.IList(t2).IunitFeat.Counter > -1 Then
                                For z = 0 To cc.IList(t2).IunitFeat.Counter
                                    item = cc.IList(t2).IunitFeat.Id(z)
                                    If cc.IList(t2).IunitFeatDeadRound <= 0 And cc.IList(t2).ICapitulate = False And cc.IList(t2).IKilled <= 0 Then
                                        'get methode
                                        For h As Integer = 0 To game.Data.StringListObj(slotBehaviour).Length
                                            ' The behaviour list is scanned from 0 up to and
                                            ' including Length. A row whose column 0 is 49 and
                                            ' whose column 1 equals the feat id counts as a match.
                                            type = Val(game.Data.StringListObj(slotBehaviour).Data(h, 0))
                                            value = Val(game.Data.StringListObj(slotBehaviour).Data(h, 1))
                                            'methode
                                            If value = item And type = 49 Then
                                                foundSomeone = True
                                                unitfeatUnits += 1
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
            Next
            ' Only a decided battle with at least one match raises the counter.
            If foundSomeone = True AndAlso (cc.BattleEnded = 2 Or cc.BattleEnded = 1) Then
                value = 0
                If cc.BattleEnded = 2 Then value = cc.DefenderRegime
                If cc.BattleEnded = 1 Then value = cc.AttackerRegime
                If value > 0 Then
                    ' Converts the winning regime number to its id. Column 2 of that id's "word"
                    ' row in slotRegimeKey then goes up by one, capped at 100. Regime 0 is skipped
                    ' by the value > 0 test.
                    value = game.Data.RegimeObj(value).id
                    trv = Val(game.Data.StringListObj(slotRegimeKey).GetData2(0, value, 1, "word", 2))
                    trv += 1
                    If trv > 100 Then trv = 100
                    game.Data.StringListObj(slotRegimeKey).SetData2(0, value, 1, "word", 2, trv, False)
                End If
            End If
        End If

        'Unit Feat
        If slotUnitFeats > -1 And cc.previewMode = False Then
            ' Second pass, built like the first but matching behaviour type 41. The element loop
            ' runs once for every unit in cc.UList, so each matching element adds to unitfeatUnits
            ' once per listed unit.
            unitfeatHighestValue = game.Data.StringListObj(slotUnitFeats).GetHighestValue(0, False)
            unitfeatUnits = 0

            For t As Integer = 0 To cc.UCounter
                u = cc.UList(t).UNr
                historical = game.Data.UnitObj(u).Historical
                For t2 As Integer = 0 To cc.ICounter
                    If cc.IList(t2).IAttacker = 1 And cc.BattleEnded = 1 Or cc.IList(t2).IAttacker = 2 And cc.BattleEnded = 2 Then
                        If Not IsNothing(cc.IList(t2).IunitFeat) Then
                            If cc.IList(t2).IunitFeatStart > 0 And cc.IList(t2).IunitFeat.Counter > -1 Then
                                For z = 0 To cc.IList(t2).IunitFeat.Counter
                                    item = cc.IList(t2).IunitFeat.Id(z)
                                    If cc.IList(t2).IunitFeatDeadRound <= 0 And cc.IList(t2).ICapitulate = False And cc.IList(t2).IKilled <= 0 Then
                                        'get methode
                                        For h As Integer = 0 To game.Data.StringListObj(slotBehaviour).Length
                                            type = Val(game.Data.StringListObj(slotBehaviour).Data(h, 0))
                                            value = Val(game.Data.StringListObj(slotBehaviour).Data(h, 1))
                                            'methode
                                            If value = item And type = 41 Then
                                                foundMorale = True
                                                unitfeatUnits += 1
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
            Next
            If foundMorale = True Then
                For t As Integer = 0 To game.Data.UnitCounter
                    ' Applies to every unit of the winning regime that has PreDef -1 and a
                    ' historical entry, whether or not it took part in the combat.
                    If (game.Data.UnitObj(t).Regime = cc.DefenderRegime And cc.BattleEnded = 2) Or (game.Data.UnitObj(t).Regime = cc.AttackerRegime And cc.BattleEnded = 1) Then
                        If game.Data.UnitObj(t).PreDef = -1 AndAlso game.Data.UnitObj(t).Historical > -1 Then
                            For t2 As Integer = 0 To game.Data.UnitObj(t).SFCount
                                ' Each subformation gets its own roll, succeeding when
                                ' unitfeatUnits × 10 beats CombatNext(0, 100). So 3 matches
                                ' succeed when the roll is below 30.
                                If unitfeatUnits * 10 > cc.CombatNext(0, 100) Then
                                    sf = game.Data.UnitObj(t).SFList(t2)
                                    If game.Data.SFObj(sf).Mor > 100 Then game.Data.SFObj(sf).Mor = 100
                                    ' Recovers 5% of the missing morale. Morale 60 gains 2 and 70
                                    ' gains 1.5, which rounds to 2. Morale 90 gains 0.5, which
                                    ' rounds to 0 because Math.Round rounds halves to even. Morale
                                    ' above 100 is clipped first.
                                    trv = Math.Round((100 - game.Data.SFObj(sf).Mor) * 0.05)
                                    If trv < 0 Then trv = 0
                                    game.Data.SFObj(sf).Mor += trv
                                    If game.Data.SFObj(sf).Mor > 100 Then game.Data.SFObj(sf).Mor = 100
                                End If
                            Next
                        End If
                    End If
                Next
            End If

        End If

        'atm maybe only when defeated
        If slotUnitFeats > -1 Then
            ' Third pass, on every side. An element with feats lowers its historical variable 100
            ' + IunitFeatStart by one in any of these cases: its first feat id is below 1, it has
            ' a death round, it capitulated, or it was killed.
            unitfeatHighestValue = game.Data.StringListObj(slotUnitFeats).GetHighestValue(0, False)

            For t As Integer = 0 To cc.UCounter
                u = cc.UList(t).UNr
                historical = game.Data.UnitObj(u).Historical
                For t2 As Integer = 0 To cc.ICounter
                    ' Only elements belonging to the current unit count, so each one is charged to
                    ' its own historical entry.
                    If cc.IList(t2).IUnr = u Then
                        If Not IsNothing(cc.IList(t2).IunitFeat) Then
                            If cc.IList(t2).IunitFeatStart > 0 And cc.IList(t2).IunitFeat.Counter > -1 Then
                                If cc.IList(t2).IunitFeat.Id(0) < 1 Or cc.IList(t2).IunitFeatDeadRound > 0 Or (cc.IList(t2).ICapitulate = True Or cc.IList(t2).IKilled > 0) Then
                                    trv = game.Data.HistoricalUnitObj(historical).GiveHisVarValue(100 + cc.IList(t2).IunitFeatStart)
                                    trv -= 1
                                    game.Data.HistoricalUnitObj(historical).SetHisVarValue(100 + cc.IList(t2).IunitFeatStart, trv)
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        End If

        For t As Integer = 0 To cc.UCounter
            ' Runs after the counters have changed, so that excess feats are removed from every
            ' unit in the combat.
            game.EventRelatedObj.Helper_RemoveExcessUnitFeats(cc.UList(t).UNr)
        Next

        For t As Integer = 0 To MODL.Counter
            trv = MODL.Id(t)
            If trv > 0 Then
                ' The step count is the rounded square root of the weight, capped at 10. For
                ' example, 50 gives 7 and 150 gives 12, which is capped to 10.
                value = Math.Round(Math.Sqrt(MODL.Weight(t)))
                If value > 10 Then value = 10
                If value > 0 Then
                    ' Here u, z and i are reused for model values. u is the clean counter and z
                    ' the additive counter, both from the row (id, 7) in column 2. i is column 4
                    ' of slotModels, which sets the cap sf = 120 + 10i.
                    u = Val(game.Data.StringListObj(slotModelsClean).GetData2(0, trv, 1, 7, 2))
                    z = Val(game.Data.StringListObj(slotModelsAdditive).GetData2(0, trv, 1, 7, 2))
                    i = Val(game.Data.StringListObj(slotModels).GetData(0, trv, 4))
                    sf = 120 + (i * 10)
                    For t2 As Integer = 1 To value
                        ' The gap is recomputed after every step. A gap above 40 always raises the
                        ' counter. A gap from 1 to 40 needs two CombatNext(0, 40) rolls both below
                        ' the gap, and a gap of 0 or less gives nothing. For example, with i = 2
                        ' and u = 110 the gap is 30, so both rolls must land below 30.
                        item = sf - u
                        If item > 40 Then
                            u += 1
                            z += 1
                        ElseIf item > 0 Then
                            If cc.CombatNext(0, 40) < item Then
                                If cc.CombatNext(0, 40) < item Then
                                    u += 1
                                    z += 1
                                End If
                            End If
                        End If
                    Next
                    ' Both counters move by the same steps and are written back together.
                    game.Data.StringListObj(slotModelsClean).SetData2(0, trv, 1, 7, 2, u, False)
                    game.Data.StringListObj(slotModelsAdditive).SetData2(0, trv, 1, 7, 2, z, False)
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' For recruited elements of the given unit, marks them killed this round and, when allowed,
    ''' gives their troops to the opposing side's HQ of historical type 8.
    ''' </summary>
    Public Sub ReformUnitCall(ByRef cc As CombatClass, game As GameClass, unr As Integer)
        Dim newHQa As Integer = -1
        Dim newHQd As Integer = -1
        Dim trv As Integer
        Dim trv2 As Integer
        Dim trv3 As Integer
        Dim item As Integer
        Dim regime As Integer
        Dim battle As Integer
        For t As Integer = 0 To cc.UCounter
            trv = cc.UList(t).UNr
            trv2 = 0
            ' Walks up to 9 links of the HQ chain above each unit. Every HQ of type 8 found there
            ' is kept for the unit's side. Later finds overwrite earlier ones, so the last one
            ' found across all units is used.
            Do
                trv = game.Data.UnitObj(trv).HQ
                If trv > -1 Then
                    If game.Data.UnitObj(trv).IsHQ = True AndAlso game.Data.HistoricalUnitObj(game.Data.UnitObj(trv).Historical).Type = 8 Then
                        If cc.UList(t).Uattacker = 1 Then
                            newHQa = trv
                        Else
                            newHQd = trv
                        End If
                    End If
                End If
                trv2 += 1
            Loop Until trv = -1 OrElse game.Data.UnitObj(trv).HQ <= -1 Or trv2 >= 9
        Next

        'get Unit
        For t As Integer = 0 To cc.UCounter
            If cc.UList(t).UNr = unr Then
                For t2 As Integer = 0 To cc.ICounter
                    If cc.IList(t2).IUnr = unr Then
                        If cc.IList(t2).iRecruited = True Then
                            ' Setting IKilled to the current round takes the recruit off its
                            ' present side before the troops move.
                            cc.IList(t2).IKilled = cc.CombatRound
                            trv = cc.IList(t2).ISFNr
                            trv2 = -1
                            regime = -1
                            ' An attacker element goes to the defender's HQ and a defender element
                            ' goes to the attacker's, each together with that HQ's regime.
                            If cc.IList(t2).IAttacker = 1 Then
                                trv2 = newHQd
                                regime = cc.DefenderRegime
                            Else
                                trv2 = newHQa
                                regime = cc.AttackerRegime
                            End If
                            ' The transfer needs a found HQ, a regime number of at least 2, and a
                            ' positive value in column 2 of that regime's slotRegimes row.
                            If trv2 > -1 And regime >= 2 Then
                                battle = Val(game.Data.StringListObj(slotRegimes).GetData(0, game.Data.RegimeObj(regime).id, 2))
                                If battle > 0 Then
                                    ' Adds troops of the element's SF type to that HQ, copying
                                    ' people, Xp, Rdn and morale from the element's subformation
                                    ' with a count of 1.
                                    game.HandyFunctionsObj.AddTroops3(trv2, cc.IList(t2).ISFType, game.Data.SFObj(trv).People, 1, game.Data.SFObj(trv).Xp, game.Data.SFObj(trv).Rdn, 0, game.Data.SFObj(trv).Mor, -1, 0, 0, 0, -1, 0, 100)
                                End If
                            End If
                        End If
                    End If
                Next

            End If
        Next

    End Sub

End Class
