' Adjusts one attack value for an attacker slot and a defender slot in a combat, choosing its
' rules by the code modNr and returning the changed value while adding explanation text to s9. It
' first reads the attacker's regime and historical unit, and walks up its HQ chain to find leader
' IDs. It then applies creature, mine, trap and absorption rules, and scans both sides' unit feats
' against the behaviour table. After that come leader skill rolls, a seeded fallback roll for
' veteran units without a leader, historical leader multipliers, regime and culture bonuses, and
' air and type-matchup scaling. Besides attval it changes slot fields in cc (entrenchment, morale,
' readiness, feat ids), caches leader IDs in cc.UList and tech values in tech134def and
' tech135def, and adds percent changes to logLeaderBonus and otherBonus.
Partial Public Class CustomCombatCalls

    ''' <summary>
    ''' attnr and defnr index cc.IList, and each block below runs only when modNr equals its code.
    ''' Most branches append to s9. The feat branches for m = 25, 47, 34, 15 and 43 assign s9
    ''' outright, so earlier text is replaced when they fire.
    ''' </summary>
    Public Function IndividualCombatCall_AttValModder(ByVal modNr As Integer, ByRef cc As CombatClass, ByVal game As GameClass, ByVal attnr As Integer, ByVal defnr As Integer, ByVal isCounterAttack As Boolean, ByVal attval As Single, ByRef s9 As String) As Single
        Dim n, s, t, tech, i, c, j, k, l, m, o, p, r As Integer
        Dim histori, leaderid, sldrHQid, element, sfnr, udnr As Integer
        Dim hisId, featValue, limitVal, d1 As Integer
        Dim featName, descr As String
        ' -1 marks "not found" for the historical index and the leader IDs, and later tests such
        ' as leaderid > -1 depend on it.
        hisId = -1
        histori = -1
        sldrHQid = -1
        leaderid = -1
        ' ugrp is the attacker type's unit group, which the melee, artillery and cavalry skill
        ' branches test later.
        Dim ugrp As Integer = game.Data.SFTypeObj(cc.IList(attnr).ISFType).UnitGroup
        udnr = cc.IList(attnr).IUnr
        histori = game.Data.UnitObj(udnr).Historical
        ' r is the ID of the attacker unit's regime, not its index. It keys the regime string
        ' lists and the character lookups.
        r = game.Data.RegimeObj(game.Data.UnitObj(cc.IList(attnr).IUnr).Regime).id
        If histori > -1 Then hisId = game.Data.HistoricalUnitObj(histori).ID
        ' tCs is column 1 of the attacker regime's row in slotRegimes. The strategic block (modNr
        ' 11) reads it again.
        Dim tCs As Integer = Val(game.Data.StringListObj(slotRegimes).GetData(0, r, 1))
        Dim veteran As Boolean = False
        ' A unit counts as veteran if its historical variable 11 is positive or its regime's
        ' column 1 value is above 1. Veteran status allows the fallback leader roll further down.
        If histori > -1 AndAlso game.Data.HistoricalUnitObj(histori).GiveHisVarValue(11) > 0 Then veteran = True
        If CInt(Val(game.Data.StringListObj(slotRegimes).GetData(0, r, 1))) > 1 Then veteran = True
        ' Walks from the attacker's unit up through each HQ and stops at an HQ index of -1. The
        ' chain is climbed upward and later matches overwrite earlier ones, so sldrHQid and
        ' leaderid end up holding the highest HQ in the chain that has the right historical type.
        While udnr > -1
            sfnr = game.Data.UnitObj(udnr).Historical
            If game.Data.UnitObj(udnr).IsHQ = True Then
                ' A historical type of 8 marks the HQ found for the junior leader. Any other type
                ' of 5 or more sets the senior leader ID.
                If game.Data.HistoricalUnitObj(sfnr).Type = 8 Then
                    sldrHQid = game.Data.HistoricalUnitObj(sfnr).ID
                ElseIf game.Data.HistoricalUnitObj(sfnr).Type >= 5 Then
                    leaderid = game.Data.HistoricalUnitObj(sfnr).ID
                End If
            End If
            udnr = game.Data.UnitObj(udnr).HQ
        End While
        'combat
        If modNr = 12 AndAlso cc.game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(82) > 0 Then
            ' The regime is read through DrawMod.TGame, not the game parameter. An AI-controlled
            ' attacker doubles its value against a defender whose type has a positive
            ' SFTypeVar(82).
            If cc.IList(attnr).IUnr > -1 AndAlso DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.Data.UnitObj(cc.IList(attnr).IUnr).Regime).AI = True Then attval *= 2
        End If

        'mines
        If modNr = 16 AndAlso CInt(Val(game.Data.Designer)) >= 188 Then
            If cc.IList(attnr).IAttacker = 0 And cc.DefenderRegime > 1 And isCounterAttack = True Then
                ' Only a slot's first counterattack gets the bonus.
                If cc.IList(attnr).TotalCounterAttackCount = 0 Then
                    ' tech134def holds -2 until it is first read. The value is then cached in this
                    ' outside field, so later calls skip the string list lookup until it is reset.
                    If tech134def = -2 Then tech134def = Val(game.Data.StringListObj(slotRegimeTech).GetData2(0, 134, 1, game.Data.RegimeObj(cc.DefenderRegime).id, 2))
                    Dim k1 = tech134def
                    ' Tech 134 must be at least 100. Both units must have no artillery range,
                    ' theater 0 and BackBench off.
                    If k1 >= 100 AndAlso game.Data.SFTypeObj(cc.IList(defnr).ISFType).ArtRange < 1 And game.Data.SFTypeObj(cc.IList(defnr).ISFType).Theater = 0 And game.Data.SFTypeObj(cc.IList(defnr).ISFType).BackBench = False Then
                        If game.Data.SFTypeObj(cc.IList(attnr).ISFType).ArtRange < 1 And game.Data.SFTypeObj(cc.IList(attnr).ISFType).Theater = 0 And game.Data.SFTypeObj(cc.IList(attnr).ISFType).BackBench = False Then
                            If tech135def = -2 Then tech135def = Val(game.Data.StringListObj(slotRegimeTech).GetData2(0, 135, 1, game.Data.RegimeObj(cc.DefenderRegime).id, 2))
                            Dim k2 = tech135def
                            ' og is the defender type's hit points against the attacker's unit
                            ' group. With tech 135 at least 100, the base is 20% of that with a
                            ' floor of 150; otherwise it is a flat 100. Example: 1000 hit points
                            ' gives 200, so max(150, 200) = 200.
                            Dim og As Integer = game.Data.SFTypeObj(cc.IList(defnr).ISFType).HitPoints(game.Data.SFTypeObj(cc.IList(attnr).ISFType).UnitGroup)
                            d1 = 0
                            If k2 >= 100 Then
                                og = CInt(og * 0.2)
                                d1 = Math.Max(150, og)
                            Else
                                d1 = 100
                            End If
                            ' The base is then scaled by the slot's ammo modifier and by the
                            ' attacker's average entrenchment as a percent, rounded up. Example:
                            ' 200 at 50% entrenchment gives Ceiling(200 * 50 / 100) = 100 points.
                            d1 *= cc.IList(attnr).ILisAmmoMod
                            sfnr = game.HandyFunctionsObj.GetAverageEntrenchAboveAuto(cc.IList(attnr).IUnr, cc.IList(attnr).ISFNr)
                            d1 = Math.Ceiling(d1 * sfnr / 100)
                            If d1 > 0 Then
                                attval += d1
                                s9 &= "Mines help counter attack. +" & d1.ToString & " attack points."
                            End If
                        End If
                    End If
                End If
            End If
        End If

        If modNr = 12 Then
            'trapping
            If cc.game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(82) > 0 AndAlso cc.game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(8) > 100000 Then
                sfnr = cc.IList(attnr).ISFType
                If cc.game.Data.SFTypeObj(sfnr).SFTypeVar(8) > 0 Then
                    Dim truu = cc.game.Data.SFTypeObj(sfnr).SFTypeVar(8).ToString
                    ' The third digit is a multiplier for the bonus, not a percent. A digit of 2
                    ' adds attval * 2, so the value triples. It applies only in combat round 1 and
                    ' only to an attacker slot with IAttacker 0.
                    Dim trap As Integer = Val(Mid(truu, 3, 1))
                    If trap > 0 AndAlso cc.CombatRound = 1 And cc.IList(attnr).IAttacker = 0 Then
                        d1 = attval * trap
                        s9 &= "Traps set by critter adds " & d1.ToString & " attack points."
                        attval += d1
                    End If
                End If
            End If
            'absorption
            If cc.game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(82) > 0 AndAlso cc.game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(8) > 100000 Then
                sfnr = cc.IList(defnr).ISFType
                If cc.game.Data.SFTypeObj(sfnr).SFTypeVar(8) > 0 Then
                    Dim truu = cc.game.Data.SFTypeObj(sfnr).SFTypeVar(8).ToString
                    ' The fourth digit of the defender type's SFTypeVar(8) sets the absorption
                    ' strength.
                    Dim trap As Integer = Val(Mid(truu, 4, 1))
                    If trap > 0 Then
                        'need to determine if any attaker produced damage
                        Dim atpw As Integer = cc.IList(attnr).ISFType
                        Dim atpw2 As Integer = cc.game.Data.SFTypeObj(atpw).AttackPower(cc.game.Data.SFTypeObj(sfnr).UnitGroup)
                        Dim hp2 As Integer = cc.game.Data.SFTypeObj(sfnr).HitPoints(cc.game.Data.SFTypeObj(atpw).UnitGroup)
                        ' Absorption needs the creature's hit points against the attacker's group
                        ' to exceed the attacker's attack power against the creature's group. It
                        ' then succeeds on a roll below 50 + 10 per digit, capped at 90. A digit
                        ' of 3 gives an 80 in 100 chance, and success zeroes attval.
                        If hp2 > atpw2 And cc.CombatNext(0, 100) < Math.Min(90, 50 + (trap * 10)) Then
                            s9 &= "Absorption feat of critter negates the attack."
                            attval = 0
                        End If
                    End If
                End If
            End If
        End If

        'unit feats counted here
        Dim counterE As Integer = 0
        ' A leader feat (m = 12) fills SecondAttFeat and counterE. The leader skill checks below
        ' read them, adding counterE when the skill id equals SecondAttFeat. With no such feat,
        ' SecondAttFeat stays -1 and counterE stays 0, so the addition changes nothing.
        Dim SecondAttFeat As Integer = -1
        ' Each pass sets tGr, the side whose feats are read, and tGe, the opposite side whose unit
        ' group the feat's group filter is checked against. A feat only acts when its side test
        ' (tGr = attnr or tGr = defnr) fits the pass.
        For c = 1 To 2
            'c1: looking in attacker, modifications for attacker
            'c2: looking in defender, modifications for attacker
            Dim tGr = -1
            Dim tGe = -1
            If c = 1 Then
                tGr = attnr
                tGe = defnr
            End If
            If c = 2 Then
                tGr = defnr
                tGe = attnr
            End If
            If Not IsNothing(cc.IList(tGr).IunitFeat) Then
                For i = 0 To cc.IList(tGr).IunitFeat.Counter
                    ' A feat counts only while its id is positive and the slot named by Data1(i)
                    ' has not been killed, is not retreating and has not retreated. Setting an id
                    ' to 0, as the sneak attack branch does, removes the feat from all later
                    ' calls.
                    If cc.IList(tGr).IunitFeat.Id(i) > 0 AndAlso cc.IList(cc.FindISlot(cc.IList(tGr).IunitFeat.Data1(i))).IKilled = 0 And cc.IList(cc.FindISlot(cc.IList(tGr).IunitFeat.Data1(i))).IRetreated = 0 And cc.IList(cc.FindISlot(cc.IList(tGr).IunitFeat.Data1(i))).IRetreat = 0 Then
                        l = cc.IList(tGr).IunitFeat.Id(i)
                        featName = game.Data.StringListObj(slotUnitFeats).GetData(0, l, 2)
                        ' Every behaviour row whose column 1 equals the feat id applies, so one
                        ' feat can carry several effects. Column 0 picks the effect type m, and
                        ' columns 7 to 9 hold featValue, element and limitVal, whose meaning
                        ' depends on m.
                        For k = 0 To game.Data.StringListObj(slotBehaviour).Length
                            m = Val(game.Data.StringListObj(slotBehaviour).Data(k, 0))
                            o = Val(game.Data.StringListObj(slotBehaviour).Data(k, 1))
                            If o = l Then
                                t = Val(game.Data.StringListObj(slotBehaviour).Data(k, 3))
                                tech = Val(game.Data.StringListObj(slotBehaviour).Data(k, 4))
                                p = Val(game.Data.StringListObj(slotBehaviour).Data(k, 5))
                                j = Val(game.Data.StringListObj(slotBehaviour).Data(k, 6))
                                featValue = Val(game.Data.StringListObj(slotBehaviour).Data(k, 7))
                                descr = game.Data.StringListObj(slotBehaviour).Data(k, n)
                                element = Val(game.Data.StringListObj(slotBehaviour).Data(k, 8))
                                limitVal = Val(game.Data.StringListObj(slotBehaviour).Data(k, 9))
                                'apply general rules
                                Dim rulesOk As Boolean = False
                                ' Column 3 enables the feat for combat type 1. Column 4 enables it
                                ' for combat type 3 and for any tGr slot whose type has artillery
                                ' range. Column 5 must then be 1 or 3, and column 6, when not -1,
                                ' must equal the other side's unit group; otherwise the rules set
                                ' from the first checks are cancelled.
                                If cc.CombatType = 1 And t = 1 Then rulesOk = True 'valid for attack
                                If cc.CombatType = 3 And tech = 1 Then rulesOk = True 'valid for bombardment
                                If tech = 1 And cc.game.Data.SFTypeObj(cc.IList(tGr).ISFType).ArtRange > 0 Then rulesOk = True 'valid for artillery
                                If p <> 1 And p <> 3 Then rulesOk = False
                                If j > -1 And j <> game.Data.SFTypeObj(cc.IList(tGe).ISFType).UnitGroup Then rulesOk = False 'is this feat valid for this unit group
                                If rulesOk Then 'ok, apply modification
                                    If modNr = 12 Then
                                        If m = 2 AndAlso tGr = defnr Then 'foil attack
                                            s9 &= "Defenders " & featName & " gives " & featValue.ToString & "% chance to foil our attack. "
                                            ' CombatNext(0, 100) is compared with featValue as a
                                            ' percent chance. A featValue of 30 foils the attack
                                            ' on rolls below 30.
                                            If cc.CombatNext(0, 100) < featValue Then
                                                s9 &= "Success!"
                                                attval = 0
                                            Else
                                                s9 &= "Failed."
                                            End If
                                        End If
                                        If m = 16 AndAlso tGr = attnr Then 'feat diminish entrenchment of target.
                                            ' Entrenchment is cut by featValue percent of its
                                            ' current value. Example: 80 entrenchment with
                                            ' featValue 25 loses 20, leaving 60.
                                            d1 = cc.IList(defnr).IEntrench * featValue / 100
                                            cc.IList(defnr).IEntrench -= d1
                                            s9 &= featName & " diminished targets entrenchment with " & d1.ToString & "."
                                        End If
                                        ' The flat bonus applies only to slots with IAttacker
                                        ' below 1, and only while the combat round is at most both
                                        ' element and limitVal.
                                        If m = 33 AndAlso tGr = attnr And cc.IList(attnr).IAttacker < 1 And element >= cc.CombatRound And cc.CombatRound <= limitVal Then 'counter attack Adds attack
                                            d1 = featValue
                                            attval += d1
                                            s9 &= featName & " adds " & d1.ToString & " attack points."
                                        End If
                                        If m = 7 AndAlso tGr = defnr Then 'diminish against
                                            d1 = attval * featValue / 100
                                            attval -= d1
                                            s9 &= "Defenders " & featName & " diminished attackers attack with " & featValue.ToString & "%."
                                        End If
                                        If m = 23 AndAlso tGr = attnr Then 'feat sneak attack
                                            s9 &= featName & " has " & featValue.ToString & "% chance to make a succesfull attack. "
                                            If cc.CombatNext(0, 100) < featValue Then
                                                s9 &= "Succes. "
                                                ' A successful sneak attack adds a random amount
                                                ' between 0 and element. A separate roll below
                                                ' limitVal then may destroy the feat: its id becomes
                                                ' 0 and the round is recorded in IunitFeatDeadRound.
                                                d1 = cc.CombatNext(0, element)
                                                s9 &= " Did " & d1.ToString & " points of attack dammage."
                                                attval += d1
                                            Else
                                                s9 &= "Failure. "
                                            End If
                                            If limitVal > 0 AndAlso cc.CombatNext(0, 100) < limitVal Then
                                                s9 &= " The " & featName & " was destroyed in the process."
                                                cc.IList(attnr).IunitFeat.Id(i) = 0
                                                cc.IList(attnr).IunitFeatDeadRound = cc.CombatRound
                                            End If
                                        End If
                                        ' Experience is given only on the slot's first main
                                        ' attack, meaning AttackCount below 1 and not a
                                        ' counterattack.
                                        If m = 13 AndAlso tGr = attnr And cc.IList(attnr).AttackCount < 1 And isCounterAttack = False Then
                                            cc.AddXp(attnr, featValue)
                                            s9 &= " The " & featName & " provided 10 experience gain chances."
                                        End If
                                        ' The feat needs limitVal below 1, which means no morale
                                        ' threshold, or attacker morale of at least limitVal. The
                                        ' percent bonus comes first and the flat element bonus
                                        ' second, so the flat points are not scaled.
                                        If m = 25 AndAlso tGr = attnr AndAlso (limitVal < 1 Or limitVal <= cc.IList(attnr).IMor) Then
                                            If featValue > 0 Then
                                                d1 = attval * featValue / 100
                                                attval += d1
                                                s9 = featName & " increased our attack with " & featValue.ToString & "%. "
                                            End If
                                            If element > 0 Then
                                                d1 = element
                                                attval += d1
                                                s9 &= featName & " increased our attack with +" & element.ToString & " points."
                                            End If
                                        End If
                                        If m = 47 AndAlso tGr = attnr AndAlso game.Data.SFTypeObj(cc.IList(attnr).ISFType).UnitGroup = 3 AndAlso featValue > 0 Then
                                            d1 = attval * featValue / 100
                                            attval += d1
                                            s9 = featName & " increased our attack with " & featValue.ToString & "%. "
                                        End If
                                        ' Applies while the combat round is at most element and
                                        ' the defender type's SFTypeVar(42) is below limitVal.
                                        ' That is the same defender value that modNr 15 uses for
                                        ' armor.
                                        If m = 34 AndAlso tGr = attnr AndAlso element >= cc.CombatRound AndAlso game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(42) < limitVal AndAlso featValue > 0 Then
                                            d1 = featValue
                                            attval += d1
                                            s9 = featName & " increased our attack with +" & featValue.ToString & " points."
                                        End If
                                        If m = 15 AndAlso tGr = attnr Then 'feat increase readyness
                                            ' Readiness is raised to featValue percent of the SF's
                                            ' stored readiness, never lowered. Example: stored 80
                                            ' with featValue 50 gives 40, so a slot at 30 rises by
                                            ' 10.
                                            d1 = game.Data.SFObj(cc.IList(attnr).ISFNr).Rdn * featValue / 100
                                            sfnr = d1 - cc.IList(attnr).IRdn
                                            If cc.IList(attnr).IRdn < d1 Then cc.IList(attnr).IRdn = d1
                                            If sfnr > 0 Then
                                                s9 = featName & " increased our readiness with " & sfnr.ToString & "points back to " & featValue.ToString & "% of original readiness."
                                            End If
                                        End If
                                        If m = 43 Then
                                            If tGr = attnr AndAlso cc.IList(attnr).AttackCount < 1 AndAlso isCounterAttack = False Then 'only first main attack
                                                ' The attacker gains 5% of its missing morale, at
                                                ' least 1, and the defender loses 20% of its morale,
                                                ' at least 1. Example: attacker 60 gains CInt(40 *
                                                ' 0.05) = 2, and featValue 150 raises that to
                                                ' Ceiling(2 * 1.5) = 3; defender 50 loses 10. Both
                                                ' results are clamped to 0 to 100.
                                                d1 = CInt((100 - cc.IList(attnr).IMor) * 0.05)
                                                If d1 < 1 Then d1 = 1
                                                sfnr = CInt(cc.IList(defnr).IMor * 0.2)
                                                If sfnr < 1 Then sfnr = 1
                                                If featValue > 100 Then
                                                    d1 = Math.Ceiling(d1 * featValue / 100)
                                                End If
                                                cc.IList(attnr).IMor += d1
                                                If cc.IList(attnr).IMor > 100 Then cc.IList(attnr).IMor = 100
                                                cc.IList(defnr).IMor -= sfnr
                                                If 0 > cc.IList(defnr).IMor Then cc.IList(defnr).IMor = 0
                                                If cc.IList(attnr).IRdn < d1 Then cc.IList(attnr).IRdn = d1
                                                If sfnr > 0 Then
                                                    s9 = featName & " increased our morale with +" & d1.ToString & " and reduced enemy morale with -" & sfnr.ToString & "."
                                                End If
                                            End If
                                        End If
                                    Else 'modnr<>12, these are for attacker value
                                        ' A leader feat only records its skill id and point bonus
                                        ' for the skill checks below. Its message is added only
                                        ' for modNr 1.
                                        If m = 12 And tGr = attnr Then 'feat Leader: gives attacker bonuses to one or all skills
                                            Dim s4 As String
                                            If featValue > 0 Then
                                                s4 = "on skill '" & game.Data.StringListObj(slotSkillTypes).GetData(0, featValue, 1) & "'"
                                            Else
                                                s4 = "on all skills."
                                            End If
                                            If modNr = 1 Then s9 &= featName & " gives a skill modification of " & element.ToString & " points " & s4
                                            SecondAttFeat = featValue
                                            counterE = element
                                        End If
                                    End If
                                End If
                            End If
                        Next k
                    End If
                Next i
            End If
        Next c
        Dim id As Integer = -1
        ' id is the historical unit index of the senior leader. Only the modNr 10 block uses it.
        If leaderid > -1 Then id = game.HandyFunctionsObj.GetHistoricalUnitByID(leaderid)
        Dim leaderid2 As Integer
        Dim leaderid4 As Integer
        ' Utemp1 marks whether this unit-list entry already has its character IDs. The first call
        ' looks them up and stores them in Utemp2 and Utemp3, and later calls for any slot of the
        ' same entry reuse them.
        If cc.UList(cc.IList(attnr).IUlistNr).Utemp1 = 0 Then
            leaderid2 = game.EventRelatedObj.Helper_GetCharacterId(r, 3, leaderid, -1, slotChar)
            leaderid4 = game.EventRelatedObj.Helper_GetCharacterId(r, 4, sldrHQid, -1, slotChar)
            cc.UList(cc.IList(attnr).IUlistNr).Utemp2 = leaderid2
            cc.UList(cc.IList(attnr).IUlistNr).Utemp3 = leaderid4
            cc.UList(cc.IList(attnr).IUlistNr).Utemp1 = 1
        Else
            leaderid2 = cc.UList(cc.IList(attnr).IUlistNr).Utemp2
            leaderid4 = cc.UList(cc.IList(attnr).IUlistNr).Utemp3
        End If

        'senior/major leader
        If leaderid2 > 0 And cc.UList(cc.IList(attnr).IUlistNr).UhqPow > cc.CombatNext(0, 100) Then
            Dim sLB As Single = attval
            Dim skId = 0
            If airEnabled Then
                If modNr = 19 AndAlso game.Data.SFTypeObj(cc.IList(attnr).ISFType).Theater = 2 AndAlso game.Data.SFTypeObj(cc.IList(defnr).ISFType).Theater = 2 Then  'air superiority
                    s = CachedSkillRoll(cc, game, leaderid2, 51)
                    If 51 = SecondAttFeat Or SecondAttFeat = -1 Then s += counterE
                    SL.AddWeight(leaderid2, 1, 51, 0, 0, 0, 0, True, True, False)
                    ' Only the part of the skill above 100 counts, scaled by SKILLEFFECT. Example:
                    ' skill 130 on attval 200 adds 200 * 30 / 100 * SKILLEFFECT, which is 60 *
                    ' SKILLEFFECT.
                    If s > 100 Then attval += attval * (s - 100) / 100 * SKILLEFFECT
                    skId = 51
                End If
                If cc.IList(attnr).IAttacker = 0 AndAlso modNr = 20 AndAlso game.Data.SFTypeObj(cc.IList(attnr).ISFType).Theater = 2 AndAlso game.Data.SFTypeObj(cc.IList(defnr).ISFType).Theater = 2 Then  'air defense
                    s = CachedSkillRoll(cc, game, leaderid2, 52)
                    If 52 = SecondAttFeat Or SecondAttFeat = -1 Then s += counterE
                    SL.AddWeight(leaderid2, 1, 52, 0, 0, 0, 0, True, True, False)
                    If s > 100 Then attval += attval * (s - 100) / 100 * SKILLEFFECT
                    skId = 52
                End If
                If cc.IList(attnr).IAttacker = 1 And cc.CombatType2 <> 16 AndAlso modNr = 21 AndAlso game.Data.SFTypeObj(cc.IList(attnr).ISFType).Theater = 2 AndAlso game.Data.SFTypeObj(cc.IList(defnr).ISFType).Theater = 2 Then  'air attack
                    s = CachedSkillRoll(cc, game, leaderid2, 53)
                    If 53 = SecondAttFeat Or SecondAttFeat = -1 Then s += counterE
                    SL.AddWeight(leaderid2, 1, 53, 0, 0, 0, 0, True, True, False)
                    If s > 100 Then attval += attval * (s - 100) / 100 * SKILLEFFECT
                    skId = 53
                End If
                If modNr = 22 AndAlso game.Data.SFTypeObj(cc.IList(attnr).ISFType).Theater = 2 AndAlso game.Data.SFTypeObj(cc.IList(defnr).ISFType).Theater < 2 Then  'ground attack support
                    s = CachedSkillRoll(cc, game, leaderid2, 54)
                    If 54 = SecondAttFeat Or SecondAttFeat = -1 Then s += counterE
                    SL.AddWeight(leaderid2, 1, 54, 0, 0, 0, 0, True, True, False)
                    If s > 100 Then attval += attval * (s - 100) / 100 * SKILLEFFECT
                    skId = 54
                End If
                If modNr = 23 AndAlso game.Data.SFTypeObj(cc.IList(attnr).ISFType).Theater < 2 AndAlso game.Data.SFTypeObj(cc.IList(defnr).ISFType).Theater = 2 Then  'ground defense vs air support
                    s = CachedSkillRoll(cc, game, leaderid2, 56)
                    If 56 = SecondAttFeat Or SecondAttFeat = -1 Then s += counterE
                    SL.AddWeight(leaderid2, 1, 56, 0, 0, 0, 0, True, True, False)
                    If s > 100 Then attval += attval * (s - 100) / 100 * SKILLEFFECT
                    skId = 56
                End If
            End If

            ' The land skills apply only when the attacker's theater is below 2. Each branch rolls
            ' a different skill id for its modNr and also adds a weight to SL for that leader and
            ' skill.
            If game.Data.SFTypeObj(cc.IList(attnr).ISFType).Theater < 2 Then
                If modNr = 8 Then 'land garrison defence
                    s = CachedSkillRoll(cc, game, leaderid2, 24)
                    If 24 = SecondAttFeat Or SecondAttFeat = -1 Then s += counterE
                    SL.AddWeight(leaderid2, 1, 24, 0, 0, 0, 0, True, True, False)
                    If s > 100 Then attval += attval * (s - 100) / 100 * SKILLEFFECT
                    skId = 24
                End If
                If modNr = 1 And ugrp = 3 AndAlso game.Data.SFTypeObj(cc.IList(attnr).ISFType).ArtRange < 1 Then 'main battle: melee land
                    s = CachedSkillRoll(cc, game, leaderid2, 31) '      bonus to damage
                    If 31 = SecondAttFeat Or SecondAttFeat = -1 Then s += counterE
                    SL.AddWeight(leaderid2, 1, 31, 0, 0, 0, 0, True, True, False)
                    If s > 100 Then attval += attval * (s - 100) / 100 * SKILLEFFECT
                    skId = 31
                End If
                ' And binds tighter than Or, so this branch fires for unit group 1, or for group 3
                ' with artillery range.
                If modNr = 2 And (ugrp = 1 Or ugrp = 3 And game.Data.SFTypeObj(cc.IList(attnr).ISFType).ArtRange > 0) Then 'main battle artillery
                    s = CachedSkillRoll(cc, game, leaderid2, 32) '      bonus to damage
                    If 32 = SecondAttFeat Or SecondAttFeat = -1 Then s += counterE
                    SL.AddWeight(leaderid2, 1, 32, 0, 0, 0, 0, True, True, False)
                    If s > 100 Then attval += attval * (s - 100) / 100 * SKILLEFFECT
                    skId = 32
                End If
                If modNr = 13 AndAlso cc.IList(attnr).IAttacker = 0 Then  'entrenchment
                    s = CachedSkillRoll(cc, game, leaderid2, 4)
                    If 4 = SecondAttFeat Or SecondAttFeat = -1 Then s += counterE
                    SL.AddWeight(leaderid2, 1, 4, 0, 0, 0, 0, True, True, False)
                    ' The entrenchment skill scales the attacker's own entrenchment instead of
                    ' using SKILLEFFECT. Example: attval 200, entrenchment 50 and skill 130 add
                    ' CInt(200 * 0.5 * 0.3) = 30.
                    s -= 100
                    If s > 0 Then attval += CInt(attval * (cc.IList(attnr).IEntrench / 100) * (s / 100))
                    skId = 4
                End If
                If modNr = 3 AndAlso ugrp = 0 Then  'main battle: cav melee
                    s = CachedSkillRoll(cc, game, leaderid2, 33)
                    If 33 = SecondAttFeat Or SecondAttFeat = -1 Then s += counterE
                    SL.AddWeight(leaderid2, 1, 33, 0, 0, 0, 0, True, True, False)
                    If s > 100 Then attval += attval * (s - 100) / 100 * SKILLEFFECT
                    skId = 33
                End If
                If modNr = 6 AndAlso cc.IList(attnr).IAttacker = 1 Then  'siege
                    s = CachedSkillRoll(cc, game, leaderid2, 36)
                    If 36 = SecondAttFeat Or SecondAttFeat = -1 Then s += counterE
                    SL.AddWeight(leaderid2, 1, 36, 0, 0, 0, 0, True, True, False)
                    If s > 100 Then attval += attval * (s - 100) / 100 * SKILLEFFECT
                    skId = 36
                End If
                If modNr = 5 AndAlso cc.IList(attnr).IAttacker = 1 Then  'war of mvt and sneak attack
                    s = CachedSkillRoll(cc, game, leaderid2, 23)
                    If 23 = SecondAttFeat Or SecondAttFeat = -1 Then s += counterE
                    ' This skill does not change attval. Its excess cuts the defender's
                    ' entrenchment by half that percent. Example: skill 140 and entrenchment 60
                    ' remove 60 * 40 / 200 = 12. The SL weight here is added only when the skill
                    ' beats 100.
                    If s > 100 Then
                        s -= 100
                        SL.AddWeight(leaderid2, 1, 23, 0, 0, 0, 0, True, True, False)
                        If cc.IList(defnr).IEntrench > 0 Then
                            sfnr = cc.IList(defnr).IEntrench * s / 200
                            cc.IList(defnr).IEntrench -= sfnr
                            If 0 > cc.IList(defnr).IEntrench Then cc.IList(defnr).IEntrench = 0
                        End If
                    End If
                    skId = 23
                End If
            End If
            'applymod
            If sLB > 0 AndAlso skId > 0 Then
                ' The percent change is added to the log row for this leader and skill, or a new
                ' row is created. Weight sums the percents and Data1 counts the uses. Example: 200
                ' raised to 230 logs 15.
                d1 = (attval - sLB) * 100 / sLB
                sfnr = logLeaderBonus.FindNr(leaderid2, -1, skId, -1, -1, -1)
                If sfnr <= -1 Then
                    logLeaderBonus.AddWeight(leaderid2, d1, 1, skId, 0, 0, 0, False, False, False)
                Else
                    logLeaderBonus.Weight(sfnr) += d1
                    logLeaderBonus.Data1(sfnr) += 1
                End If
            End If
        End If
        ' A veteran unit without a senior character gets a made-up leader skill when law404att is
        ' set. The Random seed comes from the game ID, modNr and the historical ID, so repeat
        ' calls with the same inputs give the same skill.
        If leaderid2 < 1 AndAlso veteran = True AndAlso law404att = True Then
            'we need to create the leaders skill for units without designated leaders
            Dim myrandom As New Random(CInt(game.Data.GameID / (1 + modNr)) + hisId)
            d1 = 0
            ' A tier roll of 96 to 99 starts the skill at 70, 90 to 95 at 50, 80 to 89 at 30, 70
            ' to 79 at 10, and anything else at 0. It then adds 0 to 99 and 0 to the slot's
            ' experience. Example: 30 + 60 + 25 = 115, an excess of 15.
            sfnr = myrandom.Next(0, 100)
            If sfnr >= 96 Then
                d1 = 70
            ElseIf sfnr >= 90 Then
                d1 = 50
            ElseIf sfnr >= 80 Then
                d1 = 30
            ElseIf sfnr >= 70 Then
                d1 = 10
            End If
            d1 += myrandom.Next(0, 100)
            d1 += myrandom.Next(0, cc.IList(attnr).IXp + 1)
            If modNr = 8 AndAlso d1 > 100 Then attval += attval * (d1 - 100) / 100 * SKILLEFFECT 'land garrison defence
            If modNr = 1 And ugrp = 3 AndAlso game.Data.SFTypeObj(cc.IList(attnr).ISFType).ArtRange < 1 AndAlso d1 > 100 Then attval += attval * (d1 - 100) / 100 * SKILLEFFECT 'main battle: melee land
            If modNr = 2 And (ugrp = 1 Or ugrp = 3 And game.Data.SFTypeObj(cc.IList(attnr).ISFType).ArtRange > 0) AndAlso d1 > 100 Then attval += attval * (d1 - 100) / 100 * SKILLEFFECT 'main battle artillery
            ' The formulas match the senior leader branches but nothing is logged. Both the
            ' entrenchment branch and the war-of-movement branch subtract 100 from d1 before using
            ' it.
            If modNr = 13 AndAlso cc.IList(attnr).IAttacker = 0 Then  'entrenchment
                d1 -= 100
                If d1 > 0 Then attval += CInt(attval * (cc.IList(attnr).IEntrench / 100) * (d1 / 100))
            End If
            If modNr = 3 AndAlso ugrp = 0 AndAlso d1 > 100 Then attval += attval * (d1 - 100) / 100 * SKILLEFFECT 'main battle: cav melee
            If modNr = 6 AndAlso cc.IList(attnr).IAttacker = 1 AndAlso d1 > 100 Then attval += attval * (d1 - 100) / 100 * SKILLEFFECT 'siege
            If modNr = 5 AndAlso cc.IList(attnr).IAttacker = 1 AndAlso d1 > 100 Then
                d1 -= 100  'war of mvt and sneak attack
                If cc.IList(defnr).IEntrench > 0 Then
                    sfnr = CInt(cc.IList(defnr).IEntrench * d1 / 200)
                    cc.IList(defnr).IEntrench -= sfnr
                    If 0 > cc.IList(defnr).IEntrench Then cc.IList(defnr).IEntrench = 0
                End If
            End If
        End If
        'junior leader
        If leaderid4 > 0 Then
            Dim sLB As Single = attval
            Dim skId = 0
            If modNr = 9 Then
                s = CachedSkillRoll(cc, game, leaderid4, 18)
                If 18 = SecondAttFeat Or SecondAttFeat = -1 Then s += counterE
                SL.AddWeight(leaderid4, 1, 18, 0, 0, 0, 0, True, True, False)
                If s > 100 Then attval += attval * (s - 100) / 100 * SKILLEFFECT
                skId = 18
            End If
            'applymod
            If sLB > 0 Then
                d1 = (attval - sLB) * 100 / sLB
                If skId > 0 Then
                    sfnr = logLeaderBonus.FindNr(leaderid4, -1, skId, -1, -1, -1)
                    If sfnr <= -1 Then
                        logLeaderBonus.AddWeight(leaderid4, d1, 1, skId, 0, 0, 0, False, False, False)
                    Else
                        logLeaderBonus.Weight(sfnr) += d1
                        logLeaderBonus.Data1(sfnr) += 1
                    End If
                End If
            End If
        End If

        'hist leader bonuses here
        If modNr = 10 Then
            Dim lastVal As Single = attval
            udnr = cc.IList(attnr).IUnr
            If id > -1 Then 'this is hq leader
                ' The leader's historical variables scale the value by percent according to the
                ' attacker's unit group: 22 to 24 when the attacker's regime is the combat's
                ' attacker regime, and 25 to 27 when it is the defender regime. A value of 20
                ' multiplies attval by 1.2.
                If cc.AttackerRegime = game.Data.UnitObj(udnr).Regime Then
                    ugrp = game.Data.SFTypeObj(cc.IList(attnr).ISFType).UnitGroup
                    If ugrp = 0 Or ugrp = 4 Then  'cav
                        sfnr = game.Data.HistoricalUnitObj(id).GiveHisVarValue(22)
                        attval *= ((100 + sfnr) / 100)
                    ElseIf ugrp = 1 Or ugrp = 6 Then 'art
                        sfnr = game.Data.HistoricalUnitObj(id).GiveHisVarValue(23)
                        attval *= ((100 + sfnr) / 100)
                    ElseIf ugrp = 2 Or ugrp = 3 Then  'inf
                        sfnr = game.Data.HistoricalUnitObj(id).GiveHisVarValue(24)
                        attval *= ((100 + sfnr) / 100)
                    End If
                End If
                If cc.DefenderRegime = game.Data.UnitObj(udnr).Regime Then
                    ugrp = game.Data.SFTypeObj(cc.IList(attnr).ISFType).UnitGroup
                    If ugrp = 0 Or ugrp = 4 Then  'cav
                        sfnr = game.Data.HistoricalUnitObj(id).GiveHisVarValue(25)
                        attval *= ((100 + sfnr) / 100)
                    ElseIf ugrp = 1 Or ugrp = 6 Then 'art
                        sfnr = game.Data.HistoricalUnitObj(id).GiveHisVarValue(26)
                        attval *= ((100 + sfnr) / 100)
                    ElseIf ugrp = 2 Or ugrp = 3 Then  'inf
                        sfnr = game.Data.HistoricalUnitObj(id).GiveHisVarValue(27)
                        attval *= ((100 + sfnr) / 100)
                    End If
                End If
                'concentric attack
                sfnr = game.Data.HistoricalUnitObj(id).GiveHisVarValue(40)
                If sfnr = 1 And cc.IList(attnr).IAttacker = 1 Then attval *= cc.ConcentricBonus
                If sfnr = 2 Then
                    Dim mortdf = cc.IList(attnr).IMor - cc.IList(defnr).IMor
                    If mortdf > 0 Then
                        attval *= ((100 + mortdf) / 100)
                    End If
                End If
                If lastVal > 0 Then
                    d1 = (attval - lastVal) * 100 / lastVal
                    ' otherBonus rows are keyed by the slot's IAttacker side and a category
                    ' number: 1 for historical leaders, 2 for strategic and air values, 4 for the
                    ' modNr 14 table and 5 for the ammo-versus-armor rule.
                    sfnr = otherBonus.FindNr(cc.IList(attnr).IAttacker, -1, 1, -1, -1, -1)
                    If sfnr <= -1 Then
                        otherBonus.AddWeight(cc.IList(attnr).IAttacker, d1, 1, 1, 0, 0, 0, False, False, False)
                    Else
                        otherBonus.Weight(sfnr) += d1
                        otherBonus.Data1(sfnr) += 1
                    End If
                End If
            End If
        End If

        'strategic decisions here.
        If modNr = 11 Then
            Dim bonus As Integer
            Dim lastAttValue As Single = attval
            Dim rid = game.Data.UnitObj(cc.IList(attnr).IUnr).Regime
            Dim raid As Integer = game.Data.RegimeObj(rid).id
            ' rbon is the attacker regime's "combatBonus" key as a percent. With politics enabled
            ' and tCs equal to 1, a "fist" value below 30 adds a penalty.
            Dim rbon As Integer = Val(game.Data.StringListObj(slotRegimeKey).GetData2(0, raid, 1, "combatBonus", 2))
            If game.EventRelatedObj.Helper_PolticsEnabled Then
                If tCs = 1 And raid = r Then
                    Dim fst As Integer = Val(game.Data.StringListObj(slotRegimeKey).GetData2(0, raid, 1, "fist", 2))
                    If fst < 30 Then
                        ' The fist value is moved halfway toward 20 and the penalty is the square
                        ' of its distance from 30, divided by 5 and capped at 50. Example: fist 10
                        ' becomes 15, giving 15^2 / 5 = 45. The total bonus is floored at -80.
                        fst = Math.Floor((20 + fst) / 2)
                        Dim kortmod As Integer
                        kortmod = Math.Pow(30 - fst, 2) / 5
                        If kortmod > 50 Then kortmod = 50
                        rbon -= kortmod
                        If rbon < -80 Then rbon = -80
                    End If
                End If
            End If
            attval += (attval * rbon) / 100
            ' The culture ID comes from column 2 of the regime's row. Only a positive culture
            ' "combat" value is added, and it is applied after the regime bonus, so the two
            ' compound.
            Dim cid As Integer = Val(game.Data.StringListObj(slotRegimes).GetData(0, game.Data.RegimeObj(rid).id, 2))
            bonus = Val(game.Data.StringListObj(slotCultureKeys).GetData2(0, cid, 1, "combat", 2))
            If bonus > 0 Then attval += (attval * bonus) / 100
            If lastAttValue > 0 Then
                d1 = (attval - lastAttValue) * 100 / lastAttValue
                sfnr = otherBonus.FindNr(cc.IList(attnr).IAttacker, -1, 2, -1, -1, -1)
                If sfnr <= -1 Then
                    otherBonus.AddWeight(cc.IList(attnr).IAttacker, d1, 1, 2, 0, 0, 0, False, False, False)
                Else
                    otherBonus.Weight(sfnr) += d1
                    otherBonus.Data1(sfnr) += 1
                End If
            End If
        End If


        'air values
        If modNr = 17 AndAlso game.Data.SFTypeObj(cc.IList(attnr).ISFType).Theater = 2 AndAlso game.Data.SFTypeObj(cc.IList(defnr).ISFType).Theater = 2 Then
            Dim laa As Single = attval
            Dim rid = game.Data.UnitObj(cc.IList(attnr).IUnr).Regime
            Dim raid As Integer = game.Data.RegimeObj(rid).id
            ' Both values are read from the attacker's type. Round 1 uses SFTypeVar(15) and round
            ' 2 uses SFTypeVar(16) as a percent, other rounds keep 100%, and a negative value
            ' becomes 0, which zeroes attval and skips the log.
            Dim mva As Integer = game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(15)
            Dim mvd As Integer = game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(16)
            Dim modA = 100
            If cc.CombatRound = 1 Then modA = mva
            If cc.CombatRound = 2 Then modA = mvd
            If modA < 0 Then modA = 0
            attval = (attval * modA) / 100
            If laa > 0 And modA <> 0 Then
                d1 = (attval - laa) * 100 / laa
                sfnr = otherBonus.FindNr(cc.IList(attnr).IAttacker, -1, 2, -1, -1, -1)
                If sfnr <= -1 Then
                    otherBonus.AddWeight(cc.IList(attnr).IAttacker, d1, 1, 2, 0, 0, 0, False, False, False)
                Else
                    otherBonus.Weight(sfnr) += d1
                    otherBonus.Data1(sfnr) += 1
                End If
            End If
        End If

        If modNr = 18 AndAlso game.Data.SFTypeObj(cc.IList(attnr).ISFType).Theater = 2 AndAlso game.Data.SFTypeObj(cc.IList(defnr).ISFType).Theater = 2 Then
            Dim laa As Single = attval
            Dim rid = game.Data.UnitObj(cc.IList(attnr).IUnr).Regime
            Dim raid As Integer = game.Data.RegimeObj(rid).id
            Dim mva As Integer = game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(13)
            Dim mvd As Integer = game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(13)
            Dim modA As Single = 1
            ' The ratio of the attacker type's SFTypeVar(13) to the defender's is taken with
            ' floating division. An advantage above 1 is square-rooted, then rooted twice more in
            ' round 1 or once more in round 2. Example: 400 against 100 gives 4, then 2, then
            ' about 1.19 in round 1 or 1.41 in round 2.
            d1 = mva : sfnr = mvd : modA = d1 / sfnr
            If modA > 1 Then modA = Math.Sqrt(modA)
            If cc.CombatRound = 1 Then modA = Math.Sqrt(modA) : modA = Math.Sqrt(modA)
            If cc.CombatRound = 2 Then modA = Math.Sqrt(modA)
            attval *= modA
            If laa > 0 And modA <> 0 Then
                d1 = (attval - laa) * 100 / laa
                sfnr = otherBonus.FindNr(cc.IList(attnr).IAttacker, -1, 2, -1, -1, -1)
                If sfnr <= -1 Then
                    otherBonus.AddWeight(cc.IList(attnr).IAttacker, d1, 1, 2, 0, 0, 0, False, False, False)
                Else
                    otherBonus.Weight(sfnr) += d1
                    otherBonus.Data1(sfnr) += 1
                End If
            End If
        End If

        If modNr = 14 Then
            Dim laa As Single = attval
            ' The attacker type's SFTypeVar(37) and the defender type's SFTypeVar(38) select a
            ' percent from this table, and pairs not listed keep 100. Example: 1 against 3 gives
            ' 150%, and 3 against 3 gives 25%.
            d1 = game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(37) : sfnr = game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(38) : tech = 100
            If d1 = 0 Then
                If sfnr = 1 Then tech = 66
                If sfnr = 2 Then tech = 33
                If sfnr = 3 Then tech = 66
            End If
            If d1 = 1 Then
                If sfnr = 3 Then tech = 150
                If sfnr = 4 Then tech = 50
            End If
            If d1 = 2 Then
                If sfnr = 3 Then tech = 50
                If sfnr = 4 Then tech = 33
            End If
            If d1 = 3 Then
                If sfnr = 3 Then tech = 25
                If sfnr = 4 Then tech = 50
            End If
            If d1 = 4 Then
                If sfnr = 3 Then tech = 66
                If sfnr = 4 Then tech = 75
            End If
            If d1 = 5 Then
                If sfnr = 1 Then tech = 50
                If sfnr = 2 Then tech = 75
            End If
            attval = (attval * tech) / 100
            If laa > 0 Then
                d1 = (attval - laa) * 100 / laa
                sfnr = otherBonus.FindNr(cc.IList(attnr).IAttacker, -1, 4, -1, -1, -1)
                If sfnr <= -1 Then
                    otherBonus.AddWeight(cc.IList(attnr).IAttacker, d1, 1, 4, 0, 0, 0, False, False, False)
                Else
                    otherBonus.Weight(sfnr) += d1
                    otherBonus.Data1(sfnr) += 1
                End If
            End If
        End If

        If modNr = 15 Then
            Dim laa = attval
            d1 = game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(37)
            sfnr = game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(38)
            tech = game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(41) 'ammo
            ' Because And binds tighter than Or, with air enabled the ammo index switches to
            ' SFTypeVar(20) if the usual ammo is below 1, or if the defender is in theater 2 and
            ' that value is positive.
            If airEnabled AndAlso (tech < 1 Or game.Data.SFTypeObj(cc.IList(defnr).ISFType).Theater = 2 And game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(20) > 0) Then tech = game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(20)
            Dim dammg As Integer = game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(42) 'armor
            Dim mmdmg As Integer = Val(game.Data.StringListObj(slotMM).GetData(0, tech, 1)) 'damage of ammo
            If mmdmg < 1 Then mmdmg = 1
            ' The ammo damage is at least 1, and for artillery it is divided by 3 and stored back
            ' as an Integer.
            If game.Data.SFTypeObj(cc.IList(attnr).ISFType).ArtRange > 0 Then mmdmg = mmdmg / 3
            Dim mmarm As Integer = Val(game.Data.StringListObj(slotMM).GetData(0, dammg, 1)) 'armor facing
            Dim modA = 100
            ' The armor factor is skipped when the attacker value is 0 or 6 or the defender value
            ' is 4. Otherwise the damage-to-armor ratio is capped at 1; a ratio below 1 is moved
            ' 10% of the way toward 1. Example: 20 against 80 gives 0.25 + 0.075 = 0.325, so about
            ' 32%.
            If d1 <> 6 And d1 <> 0 Then
                If sfnr <> 4 Then
                    Dim modfac As Single = 1
                    If mmarm > 0 Then modfac = mmdmg / mmarm
                    If modfac > 10 Then modfac = 10
                    If modfac < 1 Then
                        modfac += (1 - modfac) * 0.1
                    End If
                    If modfac > 1 Then modfac = 1
                    modA = 100 * modfac
                End If
            End If
            attval = (attval * modA) / 100
            If laa > 0 Then
                d1 = (attval - laa) * 100 / laa
                sfnr = otherBonus.FindNr(cc.IList(attnr).IAttacker, -1, 5, -1, -1, -1)
                If sfnr <= -1 Then
                    otherBonus.AddWeight(cc.IList(attnr).IAttacker, d1, 1, 5, 0, 0, 0, False, False, False)
                Else
                    otherBonus.Weight(sfnr) += d1
                    otherBonus.Data1(sfnr) += 1
                End If
            End If
        End If

        ' The value can be 0 after foil or absorption, and it is raised or lowered by every block
        ' above that matched modNr.
        Return attval
    End Function


End Class
