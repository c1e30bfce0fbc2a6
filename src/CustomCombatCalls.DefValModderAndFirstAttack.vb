' Adjusts combat values for individual units and applies side effects at the start of a round. The
' defence-value modifier starts from a defval and applies its layers in a fixed order: unit-feat
' rows from the behaviour string list, a regime-leader skill roll, a seeded fallback roll when
' there is no regime leader, a unit-leader skill roll, a coating bonus, and HQ historical-variable
' bonuses. modNr decides which of these layers can change the value. Leader ids are looked up once
' per UList entry and cached in its Utemp fields, and percentage changes are added to
' logLeaderBonusDef or otherBonusDef. The first-attack hook adds recon points, may set a
' breakthrough round, and spreads radiation with falloff and diminishing returns over hexes within
' distance 4 of the target.
Partial Public Class CustomCombatCalls

    ''' <summary>
    ''' Reads column 2 through GetData(0, id, 2) on the unit-feat list and substitutes a fixed
    ''' placeholder when the result is an empty string, so the caller gets readable text for
    ''' messages.
    ''' </summary>
    Public Function GetUnitFeatName(ByVal game As GameClass, ByVal id As Integer) As String
        Dim unitFeatName$
        unitFeatName = game.Data.StringListObj(slotUnitFeats).GetData(0, id, 2)
        If unitFeatName.Length < 1 Then
            unitFeatName = "Unknown Unit Feat"
        End If

        Return unitFeatName$
    End Function
    ''' <summary>
    ''' Returns defval after the effects chosen by modNr: 12 applies feat defence and readiness
    ''' rows, 1/2/3/4/7/8 apply regime-leader skills, 9 applies the unit-leader skill, 14 applies
    ''' the coating and 10 applies HQ bonuses. Any modNr other than 12 also records a feat skill
    ''' change for the leader rolls. s9 is overwritten by most branches, but the coating branch
    ''' appends to it.
    ''' </summary>
    Public Function IndividualCombatCall_DefValModder(modNr As Integer, ByRef cc As CombatClass, game As GameClass, attnr2 As Integer, defnr As Integer, isCounterAttack As Boolean, defval As Single, ByRef s9 As String) As Single
        Dim transferID As Integer = -1
        Dim topHqHistoricalId As Integer = -1
        Dim UnitFeatId As Integer
        Dim UType As Integer
        Dim UBGType As Integer
        Dim AttackerId As Integer = -1
        ' The defender's unit group is cached here because it picks which leader skill applies to
        ' modNr 1, 2 and 3, both in the leader rolls and in the fallback roll.
        Dim unitGroupStore As Integer = game.Data.SFTypeObj(cc.IList(defnr).ISFType).UnitGroup
        Dim dummy As Integer
        Dim test As Integer
        Dim test2 As Integer
        Dim unitFeatName As String
        Dim skillScopeText As String
        Dim snr As Single
        Dim entrenchDefBonus As Integer
        Dim sv As Integer

        Dim curunr As Integer = cc.IList(defnr).IUnr
        ' sv is the defender's historical index, or -1 when it has none. The modNr 14 branch later
        ' reuses this variable for a different value.
        sv = game.Data.UnitObj(curunr).Historical

        ' hq is the regime's id rather than its index. It is the key for the regimes string list
        ' and for both character lookups.
        Dim hq As Integer = game.Data.RegimeObj(game.Data.UnitObj(cc.IList(defnr).IUnr).Regime).id
        Dim hv As Integer
        ' transferID stays -1 when the unit has no historical. It offsets the fallback roll's
        ' seed, and the modNr 14 branch later reuses it.
        If sv > -1 Then transferID = game.Data.HistoricalUnitObj(sv).ID

        Dim hq_affected As Boolean = False
        ' Either a positive historical var 11 or a regime list value above 1 makes the unit
        ' eligible for the fallback roll when no regime leader exists.
        If sv > -1 AndAlso game.Data.HistoricalUnitObj(sv).GiveHisVarValue(11) > 0 Then
            hq_affected = True
        End If
        If CInt(Val(game.Data.StringListObj(slotRegimes).GetData(0, hq, 1))) > 1 Then
            hq_affected = True
        End If

        hv = Val(game.Data.StringListObj(slotRegimes).GetData(0, hq, 1))

        'get the highest HQ for leader scenarios and log directly at unit
        If game.Data.UnitObj(curunr).HQ = curunr Then game.Data.UnitObj(curunr).HQ = -1
        ' Walks up the HQ chain until HQ is -1, and the chain must not loop. Clearing a
        ' self-referencing HQ just above this stops a unit that is its own HQ from looping. Later
        ' hits overwrite earlier ones, so AttackerId and topHqHistoricalId end up as the topmost
        ' matching HQs.
        Do While curunr > -1

            Dim sv2 As Integer = game.Data.UnitObj(curunr).Historical
            If game.Data.UnitObj(curunr).IsHQ Then
                ' Type 8 is tested first, so a type-8 HQ only ever sets AttackerId, and only other
                ' types of 5 or more set topHqHistoricalId.
                If game.Data.HistoricalUnitObj(sv2).Type = 8 Then
                    AttackerId = game.Data.HistoricalUnitObj(sv2).ID
                ElseIf game.Data.HistoricalUnitObj(sv2).Type >= 5 Then
                    topHqHistoricalId = game.Data.HistoricalUnitObj(sv2).ID
                End If
            End If

            curunr = game.Data.UnitObj(curunr).HQ
        Loop


        Dim hqLevel = -1
        ' Converts the historical ID back to an index. hqLevel stays -1 when the chain has no
        ' qualifying HQ, and that turns off the modNr 10 branch.
        If topHqHistoricalId > -1 Then hqLevel = game.HandyFunctionsObj.GetHistoricalUnitByID(topHqHistoricalId)

        Dim regimeLeaderID As Integer
        Dim unitLeaderID As Integer
        ' Utemp1 marks that this UList entry already holds its leaders. Only the first call
        ' performs both Helper_GetCharacterId lookups, with role arguments 3 and 4. Every later
        ' call, whatever its modNr, reads the ids back from Utemp2 and Utemp3, so a change to the
        ' HQ chain after the first call is not picked up.
        If cc.UList(cc.IList(defnr).IUlistNr).Utemp1 = 0 Then
            regimeLeaderID = game.EventRelatedObj.Helper_GetCharacterId(hq, 3, topHqHistoricalId, -1, slotChar)
            unitLeaderID = game.EventRelatedObj.Helper_GetCharacterId(hq, 4, AttackerId, -1, slotChar)
            cc.UList(cc.IList(defnr).IUlistNr).Utemp2 = regimeLeaderID
            cc.UList(cc.IList(defnr).IUlistNr).Utemp3 = unitLeaderID
            cc.UList(cc.IList(defnr).IUlistNr).Utemp1 = 1
        Else
            regimeLeaderID = cc.UList(cc.IList(defnr).IUlistNr).Utemp2
            unitLeaderID = cc.UList(cc.IList(defnr).IUlistNr).Utemp3
        End If

        ' When no type-12 feat row matches, Nr stays -1 and Pct stays 0, so the "= -1" tests in
        ' the skill blocks add nothing. Each later matching row overwrites these values, so only
        ' the last one survives.
        Dim RememberSkillChangePct = 0
        Dim RememberSkillChangeNr = -1

        Dim i As Integer = attnr2
        ' Pass 1 reads the attacker's feats and checks their group2 against the defender. Pass 2
        ' reads the defender's feats and checks them against the attacker. Every effect branch
        ' below requires ourunit = defnr, so only pass 2 changes defval, s9, readiness or the
        ' remembered skill.
        For ii = 1 To 2
            Dim ourunit As Integer = -1
            Dim unfeat As Integer = -1
            If ii = 1 Then
                ourunit = i
                unfeat = defnr
            End If
            If ii = 2 Then
                ourunit = defnr
                unfeat = i
            End If
            ' IunitFeat can be Nothing when a unit has no feats. Otherwise the loop runs from 0
            ' through Counter inclusive.
            If IsNothing(cc.IList(ourunit).IunitFeat) = False Then
                For ui = 0 To cc.IList(ourunit).IunitFeat.Counter
                    ' Id 0 or less marks an empty feat slot.
                    If cc.IList(ourunit).IunitFeat.Id(ui) > 0 Then
                        ' A feat counts only while the IList slot that FindISlot returns for its
                        ' Data1 is not killed, not retreated and not retreating.
                        If (cc.IList(cc.FindISlot(cc.IList(ourunit).IunitFeat.Data1(ui))).IKilled = 0 And cc.IList(cc.FindISlot(cc.IList(ourunit).IunitFeat.Data1(ui))).IRetreated = 0 And cc.IList(cc.FindISlot(cc.IList(ourunit).IunitFeat.Data1(ui))).IRetreat = 0) = True Then
                            UnitFeatId = cc.IList(ourunit).IunitFeat.Id(ui)
                            'Find IT
                            unitFeatName = game.Data.StringListObj(slotUnitFeats).GetData(0, UnitFeatId, 2)
                            ' Scans every row of the behaviour list, including index Length, and
                            ' acts on each row whose column 1 equals the feat id, so a single feat
                            ' can apply several rows.
                            For ie = 0 To game.Data.StringListObj(slotBehaviour).Length
                                Dim val_type As Integer = Val(game.Data.StringListObj(slotBehaviour).Data(ie, 0))
                                test = Val(game.Data.StringListObj(slotBehaviour).Data(ie, 1))
                                If test = UnitFeatId Then
                                    Dim for_attack As Integer = Val(game.Data.StringListObj(slotBehaviour).Data(ie, 3))
                                    Dim for_defend As Integer = Val(game.Data.StringListObj(slotBehaviour).Data(ie, 4))
                                    Dim group1 As Integer = Val(game.Data.StringListObj(slotBehaviour).Data(ie, 5))
                                    Dim group2 As Integer = Val(game.Data.StringListObj(slotBehaviour).Data(ie, 6))
                                    Dim val_pct As Integer = Val(game.Data.StringListObj(slotBehaviour).Data(ie, 7))
                                    Dim text_var As String = game.Data.StringListObj(slotBehaviour).Data(ie, 0)
                                    Dim val_val As Integer = Val(game.Data.StringListObj(slotBehaviour).Data(ie, 8))
                                    Dim val_xp As Integer = Val(game.Data.StringListObj(slotBehaviour).Data(ie, 9))
                                    'check val_types & see if it applies for the specific unit

                                    Dim SL2_activate As Boolean = False
                                    ' for_attack rows apply only in CombatType 1, and for_defend
                                    ' rows apply in CombatType 3 or whenever the feat owner has
                                    ' ArtRange > 0. For example, a row with for_defend=1, group1=2
                                    ' and group2=-1 activates in CombatType 3.
                                    If cc.CombatType = 1 And for_attack = 1 Then
                                        SL2_activate = True
                                    End If
                                    If cc.CombatType = 3 And for_defend = 1 Then
                                        SL2_activate = True
                                    End If
                                    If for_defend = 1 And cc.game.Data.SFTypeObj(cc.IList(ourunit).ISFType).ArtRange > 0 Then
                                        SL2_activate = True
                                    End If

                                    ' Whatever the rules above decided, group1 must be 2 or 3 for
                                    ' the row to take effect.
                                    If group1 = 3 Or group1 = 2 Then
                                    Else
                                        SL2_activate = False
                                    End If
                                    ' A group2 of -1 matches any opponent. Any other value must
                                    ' equal the opponent's unit group.
                                    If group2 > -1 And group2 <> game.Data.SFTypeObj(cc.IList(unfeat).ISFType).UnitGroup Then
                                        SL2_activate = False
                                    End If

                                    If SL2_activate = True Then


                                        ' Only modNr 12 changes defence and readiness from feats.
                                        ' The other modNr values only record the skill change
                                        ' further down.
                                        If modNr = 12 Then
                                            'MODIFY DEF-VAL
                                            If val_type = 11 AndAlso ourunit = defnr Then

                                                ' The text is reset for each matching row, so a
                                                ' later row replaces an earlier row's message, while
                                                ' defval keeps adding up across rows.
                                                s9 = ""

                                                If val_pct > 0 Then
                                                    ' The percentage and the flat amount can both apply.
                                                    ' For example, defval 200 with val_pct 25 gains 50,
                                                    ' and val_val 10 then brings it to 260.
                                                    test = CInt(defval * val_pct / 100)
                                                    defval += test
                                                    s9 = unitFeatName & " provided " & val_pct.ToString & "% extra defensive points. "
                                                End If
                                                If val_val > 0 Then
                                                    test = val_val
                                                    defval += test
                                                    s9 &= unitFeatName & " provided " & val_val.ToString & " extra defensive points."
                                                End If
                                            End If

                                            ' Unlike type 11, this percentage depends on the
                                            ' current IEntrench, so the bonus is 0 when the unit
                                            ' is not entrenched.
                                            If val_type = 37 AndAlso ourunit = defnr Then
                                                s9 = ""
                                                If val_pct > 0 Then
                                                    test = cc.IList(defnr).IEntrench
                                                    test2 = CInt(test * val_pct / 100)
                                                    ' The added amount scales with the entrenchment
                                                    ' level times the feat's percentage. Example:
                                                    ' defval 200 at IEntrench 40 and 50% adds 40.
                                                    entrenchDefBonus = CInt(defval * test2 / 100)
                                                    defval += entrenchDefBonus

                                                    s9 = unitFeatName & " provided " & entrenchDefBonus.ToString & "% extra defensive points. "

                                                End If
                                            End If

                                            ' Type 15 leaves defval unchanged and raises the
                                            ' defender's IRdn up to val_pct percent of its SF's
                                            ' base Rdn, never lowering it. For example, base 80
                                            ' and 50% give a target of 40. An IRdn of 25 becomes
                                            ' 40 and the message reports 15, while an IRdn of 60
                                            ' stays as it is and no message is written.
                                            If val_type = 15 Then
                                                If ourunit = defnr Then

                                                    'LOL entirespecial effect to restore readiness stuff

                                                    test = CInt(game.Data.SFObj(cc.IList(defnr).ISFNr).Rdn * val_pct / 100)
                                                    test2 = test - cc.IList(defnr).IRdn
                                                    If cc.IList(defnr).IRdn < test Then cc.IList(defnr).IRdn = test
                                                    If test2 > 0 Then
                                                        s9 = unitFeatName & " increased our readiness with " & test2.ToString & "points back to " & val_pct.ToString & "% of original readiness."
                                                    End If

                                                End If
                                            End If
                                        End If


                                        If modNr <> 12 Then
                                            'skill mod..

                                            If val_type = 12 And ourunit = defnr Then

                                                ' A positive val_pct is read as an index into the
                                                ' skill-types list. Zero or less means the change
                                                ' targets all skills.
                                                If val_pct > 0 Then
                                                    skillScopeText = "on skill '" & game.Data.StringListObj(slotSkillTypes).GetData(0, val_pct, 1) & "'"
                                                Else
                                                    skillScopeText = "on all skills."
                                                End If

                                                ' The text is only written for modNr 1, but the
                                                ' skill number and point change below are remembered
                                                ' for every modNr other than 12.
                                                If modNr = 1 Then
                                                    'modify skill values
                                                    s9 = unitFeatName & " gives a skill modification of " & val_val.ToString & " points " & skillScopeText
                                                End If


                                                ' Nr holds the targeted skill and Pct holds val_val,
                                                ' a point amount that is added straight to a skill
                                                ' roll.
                                                RememberSkillChangeNr = val_pct
                                                RememberSkillChangePct = val_val

                                            End If
                                        End If

                                    End If

                                End If
                            Next
                        End If
                    End If
                Next
            End If
        Next

        ' Regime-leader effects need a leader id and a UhqPow greater than the value from
        ' cc.CombatNext(0, 100).
        If regimeLeaderID > 0 And cc.UList(cc.IList(defnr).IUlistNr).UhqPow > cc.CombatNext(0, 100) Then
            ' snr keeps defval from before the leader effect so the percentage change can be
            ' logged below.
            snr = defval
            Dim prefix As Integer = 0
            If game.Data.SFTypeObj(cc.IList(defnr).ISFType).Theater < 2 Then

                If modNr = 8 Then 'Entrench Effect 
                    ' Each skill block follows the same pattern. It rolls the skill through
                    ' CachedSkillRoll, adds the remembered feat points when the feat targeted this
                    ' skill, records a weight in SL, and then boosts defval only by the part of
                    ' the roll above 100. For example, a roll of 130 adds defval × 0.30 ×
                    ' SKILLEFFECT.
                    test = CachedSkillRoll(cc, game, regimeLeaderID, 24)

                    'additional modifiers of the leader...
                    If RememberSkillChangeNr = 24 Or RememberSkillChangeNr = -1 Then
                        test += RememberSkillChangePct
                    End If
                    SL.AddWeight(regimeLeaderID, 1, 24, 0, 0, 0, 0, True, True, False)
                    If test > 100 Then
                        defval += defval * (test - 100) / 100 * SKILLEFFECT 'only applies if effect > 100 (you roll 100 to get basic values)
                    End If
                    prefix = 24
                End If

                ' Each modNr maps to one skill: 8→24, 1→31 (group 3 without ArtRange), 2→32 (group
                ' 1, or group 3 with ArtRange), 3→33 (group 0), 7→37 (non-attacker) and 4→13
                ' (retreating). Because modNr has a single value, at most one of these blocks runs
                ' per call.
                If modNr = 1 And unitGroupStore = 3 And game.Data.SFTypeObj(cc.IList(defnr).ISFType).ArtRange < 1 Then 'Land Defense Bombardement 
                    test = CachedSkillRoll(cc, game, regimeLeaderID, 31)

                    'additional modifiers of the leader...
                    If RememberSkillChangeNr = 31 Or RememberSkillChangeNr = -1 Then
                        test += RememberSkillChangePct
                    End If
                    SL.AddWeight(regimeLeaderID, 1, 31, 0, 0, 0, 0, True, True, False)
                    If test > 100 Then
                        defval += defval * (test - 100) / 100 * SKILLEFFECT 'only applies if effect > 100 (you roll 100 to get basic values)
                    End If
                    prefix = 31
                End If

                If modNr = 2 And (unitGroupStore = 1 Or (unitGroupStore = 3 And game.Data.SFTypeObj(cc.IList(defnr).ISFType).ArtRange > 0)) Then 'air defense 
                    test = CachedSkillRoll(cc, game, regimeLeaderID, 32)

                    'additional modifiers of the leader...
                    If RememberSkillChangeNr = 32 Or RememberSkillChangeNr = -1 Then
                        test += RememberSkillChangePct
                    End If
                    SL.AddWeight(regimeLeaderID, 1, 32, 0, 0, 0, 0, True, True, False)
                    If test > 100 Then
                        defval += defval * (test - 100) / 100 * SKILLEFFECT 'only applies if effect > 100 (you roll 100 to get basic values)
                    End If
                    prefix = 32
                End If

                If modNr = 3 And unitGroupStore = 0 Then 'Sea Defense 
                    test = CachedSkillRoll(cc, game, regimeLeaderID, 33)

                    'additional modifiers of the leader...
                    If RememberSkillChangeNr = 33 Or RememberSkillChangeNr = -1 Then
                        test += RememberSkillChangePct
                    End If
                    SL.AddWeight(regimeLeaderID, 1, 33, 0, 0, 0, 0, True, True, False)
                    If test > 100 Then
                        defval += defval * (test - 100) / 100 * SKILLEFFECT 'only applies if effect > 100 (you roll 100 to get basic values)
                    End If
                    prefix = 33
                End If

                If modNr = 7 And cc.IList(defnr).IAttacker = 0 Then 'Siege Defense 
                    test = CachedSkillRoll(cc, game, regimeLeaderID, 37)

                    'additional modifiers of the leader...
                    If RememberSkillChangeNr = 37 Or RememberSkillChangeNr = -1 Then
                        test += RememberSkillChangePct
                    End If
                    SL.AddWeight(regimeLeaderID, 1, 37, 0, 0, 0, 0, True, True, False)
                    If test > 100 Then
                        defval += defval * (test - 100) / 100 * SKILLEFFECT 'only applies if effect > 100 (you roll 100 to get basic values)
                    End If
                    prefix = 37
                End If

                ' For the retreat skill, the weight is only recorded on success, and success
                ' quadruples defval (defval += defval × 3) instead of scaling with the roll.
                If modNr = 4 And cc.IList(defnr).IRetreat > 0 Then 'retreat 
                    test = CachedSkillRoll(cc, game, regimeLeaderID, 13)

                    'additional modifiers of the leader...
                    If RememberSkillChangeNr = 13 Or RememberSkillChangeNr = -1 Then
                        test += RememberSkillChangePct
                    End If
                    If test > 100 Then
                        SL.AddWeight(regimeLeaderID, 1, 13, 0, 0, 0, 0, True, True, False)
                        defval += defval * 3 'negative values require serious bonus to even get up. so effect is much stronger then positive.. 
                    End If
                    prefix = 13
                End If

            End If

            ' prefix stays 0 when no skill block ran, so nothing is logged. The percentage is
            ' stored as an Integer. For example, snr 100 and defval 115 log 15. The first entry
            ' for a leader and skill is created with a count of 1, and later entries add to Weight
            ' and increment Data1.
            If snr > 0 And prefix > 0 Then
                dummy = (defval - snr) * 100 / snr
                test2 = logLeaderBonusDef.FindNr(regimeLeaderID, -1, prefix, -1, -1, -1)
                If test2 <= -1 Then
                    logLeaderBonusDef.AddWeight(regimeLeaderID, dummy, 1, prefix, 0, 0, 0, False, False, False)
                Else
                    logLeaderBonusDef.Weight(test2) += dummy
                    logLeaderBonusDef.Data1(test2) += 1
                End If
            End If
        End If

        If regimeLeaderID < 1 And hq_affected = True And law404def = True Then
            'No GL can be rolled..so the effect never goes off.. bring in headquarter skill per unit level2
            Dim rnd As New Random(CInt(game.Data.GameID / (12 + (modNr * 3))) + transferID)
            dummy = 0
            ' The first draw gives a tiered bonus: 96–99 gives 70, 90–95 gives 50, 80–89 gives 30,
            ' 70–79 gives 10, and lower draws give 0.
            test2 = rnd.Next(0, 100)
            If test2 >= 96 Then
                dummy = 70
            ElseIf test2 >= 90 Then
                dummy = 50
            ElseIf test2 >= 80 Then
                dummy = 30
            ElseIf test2 >= 70 Then
                dummy = 10
            End If
            ' Random.Next's upper bound is exclusive, so the experience term ranges from 0 to IXp.
            ' For example, a tier of 50, a second draw of 40 and an experience draw of 15 total
            ' 105, which adds 5% × SKILLEFFECT.
            dummy += (rnd.Next(0, 100)) + (rnd.Next(0, 1 + cc.IList(defnr).IXp))

            'additional modifiers of the leader...
            If modNr = 8 Then 'entrenchment effect
                ' These cases use the same modNr and unit-group conditions as the regime-leader
                ' blocks, but there is no theater check and nothing is logged. The retreat case
                ' also quadruples defval.
                If dummy > 100 Then
                    defval += defval * (dummy - 100) / 100 * SKILLEFFECT 'only applies if effect > 100
                End If
            End If

            If modNr = 1 And unitGroupStore = 3 And game.Data.SFTypeObj(cc.IList(defnr).ISFType).ArtRange < 1 Then 'special ops defense 
                If dummy > 100 Then
                    defval += defval * (dummy - 100) / 100 * SKILLEFFECT 'only applies if effect > 100
                End If
            End If

            If modNr = 2 And (unitGroupStore = 1 Or (unitGroupStore = 3 And game.Data.SFTypeObj(cc.IList(defnr).ISFType).ArtRange > 0)) Then 'air defense 
                If dummy > 100 Then
                    defval += defval * (dummy - 100) / 100 * SKILLEFFECT 'only applies if effect > 100
                End If
            End If

            If modNr = 3 And unitGroupStore = 0 Then 'Sea Defense 
                If dummy > 100 Then
                    defval += defval * (dummy - 100) / 100 * SKILLEFFECT 'only applies if effect > 100
                End If
            End If

            If modNr = 7 And cc.IList(defnr).IAttacker = 0 Then 'Siege Defense 
                If dummy > 100 Then
                    defval += defval * (dummy - 100) / 100 * SKILLEFFECT 'only applies if effect > 100
                End If
            End If

            If modNr = 4 And cc.IList(defnr).IRetreat > 0 Then 'retreat 
                If dummy > 100 Then
                    defval += defval * 3
                End If
            End If


        End If

        ' The unit leader comes from the type-8 HQ found while walking up the chain. Unlike the
        ' regime leader, it needs no HQ-power draw, and only modNr 9 has an effect here (skill
        ' 18).
        If unitLeaderID > 0 Then
            'CommanderSkills

            snr = defval
            Dim prefix As Integer = 0
            If modNr = 9 Then 'Attack Effect 

                test = CachedSkillRoll(cc, game, unitLeaderID, 18)

                'additional modifiers of the leader...
                If RememberSkillChangeNr = 18 Or RememberSkillChangeNr = -1 Then
                    test += RememberSkillChangePct
                End If
                SL.AddWeight(unitLeaderID, 1, 18, 0, 0, 0, 0, True, True, False)
                If test > 100 Then
                    defval += defval * (test - 100) / 100 * SKILLEFFECT 'only applies if effect > 100 (you roll 100 to get basic values)
                End If
                prefix = 18
            End If
            ' Logged in the same way as the regime-leader bonus, keyed by the unit leader's id and
            ' skill 18.
            If snr > 0 And prefix > 0 Then
                dummy = (defval - snr) * 100 / snr
                test2 = logLeaderBonusDef.FindNr(unitLeaderID, -1, prefix, -1, -1, -1)
                If test2 <= -1 Then
                    logLeaderBonusDef.AddWeight(unitLeaderID, dummy, 1, prefix, 0, 0, 0, False, False, False)
                Else
                    logLeaderBonusDef.Weight(test2) += dummy
                    logLeaderBonusDef.Data1(test2) += 1
                End If
            End If
        End If

        ' This branch needs a Designer value of at least 188, a positive SF var 29 on the defender
        ' and an attacker SF var 37 of 3 or 4. Type 4 gets half of var 29. The slotMM value sv
        ' then scales the bonus: below 50 it shrinks in proportion, and at 50 or more the bonus is
        ' capped at its full size. For example, var 29 = 40, type 4 and sv 25 give min(20, 10) =
        ' 10, so defval 300 becomes 330.
        If modNr = 14 Then 'Ablat Coating NCA Effect of Lasershielding +XX% agains Beam weapons and nuclear munitions pairs with Nuka.  but presently eeffect wizzard does not support that sort of stuff..so just modded in.  
            'beam protection  3 =beams radiation 4 = nuclear attacks
            If Val(game.Data.Designer) >= 188 Then

                If game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(29) > 0 Then

                    snr = defval
                    UType = game.Data.SFTypeObj(cc.IList(attnr2).ISFType).SFTypeVar(37)
                    UBGType = game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(38)
                    test2 = 100

                    If UType = 3 Or UType = 4 Then
                        transferID = game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(42)
                        sv = Val(game.Data.StringListObj(slotMM).GetData(0, transferID, 1))
                        If sv > 0 And transferID > 0 Then
                            dummy = 0
                            If UType = 3 Then
                                dummy = game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(29)
                            End If
                            If UType = 4 Then
                                dummy = CInt(game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(29) / 2)
                            End If
                            dummy = Math.Min(dummy, CInt(dummy * sv / 50))
                            If dummy > 0 Then
                                s9 &= dummy.ToString & " hitpoints bonus due to Ablat Coating."
                                defval += CInt(defval * dummy / 100)

                                If snr > 0 Then
                                    test = CInt((defval - snr) * 100 / snr)
                                    ' otherBonusDef is keyed by the defender's IAttacker value
                                    ' with code 1, so the coating and HQ bonuses are added
                                    ' together under one entry per side.
                                    test2 = otherBonusDef.FindNr(cc.IList(defnr).IAttacker, -1, 1, -1, -1, -1)
                                    If test2 <= -1 Then
                                        otherBonusDef.AddWeight(cc.IList(defnr).IAttacker, test, 1, 1, 0, 0, 0, False, False, False)
                                    Else
                                        otherBonusDef.Weight(test2) += test
                                        otherBonusDef.Data1(test2) += 1
                                    End If
                                End If

                            End If
                        End If
                    End If

                End If
            End If

        End If

        If modNr = 10 Then

            snr = defval

            curunr = cc.IList(defnr).IUnr
            ' Without a qualifying HQ historical, hqLevel is -1 and modNr 10 leaves defval
            ' unchanged.
            If hqLevel > -1 Then
                test2 = 0
                ' The attacking side uses hisvars 22–24 and the defending side uses 25–27, chosen
                ' by unit group as 0/4, 1/6 and 2/3. Other groups get 0. If the unit's regime
                ' matches both sides, the defending value wins. For example, group 1 defending
                ' with hisvar 26 = 20 turns 250 into 300.
                If cc.AttackerRegime = game.Data.UnitObj(curunr).Regime Then 'attcking 
                    'get +1 def vs attack bonus from ubgtype=1 ubtype=3.. a pure 'defend bonus.. standardly set at +xx% but can be changed in hisvar 22-27
                    UBGType = game.Data.SFTypeObj(cc.IList(defnr).ISFType).UnitGroup
                    If UBGType = 0 Or UBGType = 4 Then
                        test2 = game.Data.HistoricalUnitObj(hqLevel).GiveHisVarValue(22)
                    ElseIf UBGType = 1 Or UBGType = 6 Then
                        test2 = game.Data.HistoricalUnitObj(hqLevel).GiveHisVarValue(23)
                    ElseIf UBGType = 2 Or UBGType = 3 Then
                        test2 = game.Data.HistoricalUnitObj(hqLevel).GiveHisVarValue(24)
                    End If
                End If
                If cc.DefenderRegime = game.Data.UnitObj(curunr).Regime Then 'defending
                    UBGType = game.Data.SFTypeObj(cc.IList(defnr).ISFType).UnitGroup
                    If UBGType = 0 Or UBGType = 4 Then
                        test2 = game.Data.HistoricalUnitObj(hqLevel).GiveHisVarValue(25)
                    ElseIf UBGType = 1 Or UBGType = 6 Then
                        test2 = game.Data.HistoricalUnitObj(hqLevel).GiveHisVarValue(26)
                    ElseIf UBGType = 2 Or UBGType = 3 Then
                        test2 = game.Data.HistoricalUnitObj(hqLevel).GiveHisVarValue(27)
                    End If
                End If
                defval += defval * test2 / 100
                'Pbwesen einfügen
                test2 = game.Data.HistoricalUnitObj(hqLevel).GiveHisVarValue(40) ' pbwesen
                ' Hisvar 40 can zero defval. Value 4 does so on a draw under 200 of 1000. Values
                ' 3, 5 and 6 only apply when the unit retreated in the previous round, and then
                ' need a draw under 50, 750 or 500. The AndAlso makes the CombatNext draw happen
                ' only after the other tests pass, so it consumes a draw only in those cases.
                If test2 = 4 AndAlso cc.CombatNext(0, 1000) < 200 Then 'immune to bp
                    defval = 0
                End If

                If test2 = 3 And cc.IList(defnr).IRetreat = cc.CombatRound - 1 And cc.IList(defnr).IRetreat > 0 AndAlso cc.CombatNext(0, 1000) < 50 Then 'leichte anfälligkeit
                    defval = 0
                End If

                If test2 = 5 And cc.IList(defnr).IRetreat = cc.CombatRound - 1 And cc.IList(defnr).IRetreat > 0 AndAlso cc.CombatNext(0, 1000) < 750 Then 'große anfälligkeit
                    defval = 0
                End If

                If test2 = 6 And cc.IList(defnr).IRetreat = cc.CombatRound - 1 And cc.IList(defnr).IRetreat > 0 AndAlso cc.CombatNext(0, 1000) < 500 Then '50% bcp allgemein
                    defval = 0
                End If


                ' The logged change is a whole percentage, and it is -100 when defval was zeroed.
                If snr > 0 Then
                test = (defval - snr) * 100 / snr

                test2 = otherBonusDef.FindNr(cc.IList(defnr).IAttacker, -1, 1, -1, -1, -1)
                If test2 <= -1 Then
                    otherBonusDef.AddWeight(cc.IList(defnr).IAttacker, test, 1, 1, 0, 0, 0, False, False, False)
                Else
                    otherBonusDef.Weight(test2) += test
                    otherBonusDef.Data1(test2) += 1
                End If
                End If

            End If

        End If


        Return defval
    End Function

    ''' <summary>
    ''' Forwards the unit number to PersonalCombatRoll with the fixed arguments -1, 75, an empty
    ''' text, True and False.
    ''' </summary>
    Public Sub UnitLost(ByRef cc As CombatClass, game As GameClass, unr As Integer)
        PersonalCombatRoll(cc, game, unr, -1, 75, "", True, False)
    End Sub
    ''' <summary>
    ''' In preview mode this returns 0 and changes nothing. Otherwise it returns the radiation
    ''' damage it applied, or 0 when there was none.
    ''' </summary>
    Public Function IndividualCombatCall_FirstAttackOfRound(ByRef cc As CombatClass, game As GameClass, attnr As Integer, defnr As Integer, ByRef s9 As String) As Integer
        If cc.previewMode = True Then Exit Function

        Dim x2, y As Integer, RadPts As Integer
        Dim AttackerId = -1

        ' SF var 27 adds recon points at the target hex for the attacker regime and raises
        ' MaxRecon by the same amount, but only for an attacking individual with a target set.
        ' CombatValue is later reused for distances.
        Dim CombatValue = game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(27)
        If CombatValue > 0 And cc.TargetX > -1 Then
            If cc.IList(attnr).IAttacker = 1 Then
                game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).ReconPts(cc.AttackerRegime) = game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).ReconPts(cc.AttackerRegime) + CombatValue
                game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).MaxRecon += CombatValue
            End If
        End If


        Dim LogicalBombardementChance As Integer = 0
        If cc.IList(attnr).IAttacker = 1 Then
            ' The tech lookup uses the regime of the individual's own side. Any positive value
            ' gives a draw under 5 of 100 that sets IBreakTrough to the current round.
            LogicalBombardementChance = Val(game.Data.StringListObj(slotRegimeTech).GetData2(0, 405, 1, game.Data.RegimeObj(cc.AttackerRegime).id, 2))
        Else
            LogicalBombardementChance = Val(game.Data.StringListObj(slotRegimeTech).GetData2(0, 405, 1, game.Data.RegimeObj(cc.DefenderRegime).id, 2))
        End If
        If LogicalBombardementChance > 0 Then
            If cc.CombatNext(0, 100) < 5 Then
                cc.IList(attnr).IBreakTrough = cc.CombatRound
            End If
        End If

        Dim SFTypeNr = cc.IList(attnr).ISFType
        Dim RadDmg = game.Data.SFTypeObj(SFTypeNr).SFTypeVar(95)

        ' An ILisAmmoMod below 1 scales the damage down, so 200 × 0.5 becomes 100. Values of 1 or
        ' more leave it as it is.
        If cc.IList(attnr).ILisAmmoMod < 1 Then
            RadDmg = CInt(RadDmg * cc.IList(attnr).ILisAmmoMod)
        End If


        ' With no damage left, the hook returns 0 and leaves the hexes and s9 untouched.
        If RadDmg < 1 Then Exit Function

        Dim hv As Integer
        Dim snr As Integer
        Dim test As Integer
        ' hv is the index of the "rad" library variable, used to read and write each hex's
        ' radiation.
        hv = game.Data.FindLibVar("rad", "SE_Data")
        ' Scans a 9×9 box around the target. X wraps around because MapWidth is the last column
        ' index: with MapWidth 99, x -2 becomes 98 and x 101 becomes 1. Rows outside the map are
        ' skipped.
        For x2 = cc.TargetX - 4 To cc.TargetX + 4
            For y = cc.TargetY - 4 To cc.TargetY + 4
                Dim nearX = x2
                Dim nearY = y
                If nearX > game.Data.MapObj(0).MapWidth Then nearX -= game.Data.MapObj(0).MapWidth + 1
                If nearX < 0 Then nearX = game.Data.MapObj(0).MapWidth + 1 + nearX
                If nearY >= 0 And nearY <= game.Data.MapObj(0).MapHeight Then
                    CombatValue = game.HandyFunctionsObj.Distance(cc.TargetX, cc.TargetY, 0, nearX, nearY, 0, 5)
                    Dim radinhex As Integer = 0
                    ' Each step of distance divides the damage by 4, and hexes at distance 5 or
                    ' more, such as the box corners, get nothing. For RadDmg 1000 this gives 1000,
                    ' 250, 62, 16 and 4, with CInt rounding.
                    If CombatValue < 5 Then
                        If CombatValue = 0 Then radinhex = RadDmg
                        If CombatValue = 1 Then radinhex = CInt(RadDmg / 4)
                        If CombatValue = 2 Then radinhex = CInt(RadDmg / 16)
                        If CombatValue = 3 Then radinhex = CInt(RadDmg / 64)
                        If CombatValue = 4 Then radinhex = CInt(RadDmg / 256)
                    End If

                    If radinhex > 0 Then
                        snr = game.Data.MapObj(0).HexObj(nearX, nearY).GetHexLibVarValue(hv)
                        test = snr + radinhex
                        Dim radremainder = 0
                        ' The part that fills the hex up to 1000 is kept in radremainder and is
                        ' never halved. The rest is halved once for each threshold from 1000 to
                        ' 9000 that the running total passes. The first test uses the full
                        ' incoming amount. For example, with snr 900 and an incoming 400: 100 is
                        ' reserved, the 1300 total halves the remaining 300 to 150, and the hex
                        ' ends at 1150.
                        If snr <= 1000 Then
                            radremainder = 1000 - snr
                            If radinhex < radremainder Then radremainder = radinhex
                            radinhex -= radremainder
                        End If
                        If test > 1000 Then
                            radinhex = CInt(radinhex / 2)
                        End If
                        test = snr + radinhex
                        ' Each later test only counts snr plus the already reduced excess. For
                        ' example, with snr 2500 and an incoming 4000, the excess halves to 2000,
                        ' then 1000, then 500, and the hex ends at 3000.
                        If test > 2000 Then
                            radinhex = CInt(radinhex / 2)
                        End If
                        test = snr + radinhex
                        If test > 3000 Then
                            radinhex = CInt(radinhex / 2)
                        End If
                        test = snr + radinhex
                        If test > 4000 Then
                            radinhex = CInt(radinhex / 2)
                        End If
                        test = snr + radinhex
                        If test > 5000 Then
                            radinhex = CInt(radinhex / 2)
                        End If
                        test = snr + radinhex
                        If test > 6000 Then
                            radinhex = CInt(radinhex / 2)
                        End If
                        test = snr + radinhex
                        If test > 7000 Then
                            radinhex = CInt(radinhex / 2)
                        End If
                        test = snr + radinhex
                        If test > 8000 Then
                            radinhex = CInt(radinhex / 2)
                        End If
                        test = snr + radinhex
                        If test > 9000 Then
                            radinhex = CInt(radinhex / 2)
                        End If
                        radinhex += radremainder
                        snr += radinhex
                        game.Data.MapObj(0).HexObj(nearX, nearY).SetHexLibVarValue(hv, snr)
                    End If
                End If
            Next
        Next
        ' The message replaces s9 and reports the full RadDmg, not the smaller amounts added to
        ' each hex.
        s9 = "Hex irradiated with " & RadDmg.ToString & " RAD."

        ' rememberRadPts keeps the largest radiation damage seen. Nothing here resets it.
        If RadDmg > rememberRadPts Then
            rememberRadPts = RadDmg
        End If

        Return RadDmg
    End Function
    ''' <summary>
    ''' CombatType 13 is capped at 3 rounds. Every other type gets -1.
    ''' </summary>
    Public Function AlterCombatLastRound(ByRef cc As CombatClass) As Integer
        If cc.CombatType = 13 Then
            Return 3 'rocket combat = max 3 rounds..
        End If

        Return -1
    End Function


End Class
