' Adjusts the outcome code of one combat hit between two slots of a CombatClass and returns the
' final code, writing a short narrative of what changed into s9. It first climbs both units' HQ
' chains to collect historical HQ IDs, then applies a model-based extra kill roll and the unit
' feats of each side, driven by rows of the behaviour string list. After that, a fixed chain of
' regime, law, people, hazard, morale, sea and fauna rules runs, each testing the result the
' earlier steps left, so their order decides the outcome. Last, it updates type counters, weights
' and per-character kill and loss statistics.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic

Partial Public Class CustomCombatCalls



    ''' <summary>
    ''' Per the messages below, result 1 is KILL, 3 is RETREAT, 4 is PINNED and 0 means the hit has
    ''' no effect. attnr and defnr are IList slots of cc. s9 is cleared and then either overwritten
    ''' or extended by each rule that fires, so it ends up describing the last effects. Several
    ''' rules also change lasting game state (string lists, readiness, experience, morale), and only
    ''' some of them are skipped when cc.previewMode is True.
    ''' </summary>
    Public Function IndividualCombatCall_ResultModifier(ByVal result As Integer, ByRef cc As CombatClass, ByVal game As GameClass, ByVal attnr As Integer, ByVal defnr As Integer, ByVal isCounterAttack As Boolean, ByVal attval As Single, ByVal defval As Single, ByRef s9 As String) As Integer

        ' Starts as the attacker's own historical ID and is later reused as scratch for the
        ' SFTypeVar(81) weight and the kill score.
        Dim cMiscSpy1 As Integer = -1
        Dim tUnit_miscSpy1 As Integer
        Dim cDefAtt As Integer
        Dim cDefDef As Integer
        Dim cFeatUnr As Integer
        Dim cFeatPowerType As Integer
        Dim cFeatData1 As Integer
        Dim cFeatGoodType As Integer
        Dim cFeatChange As Integer
        Dim [cType] As Integer
        Dim cTerm As String
        Dim cFeatName As String
        Dim cMax As Integer
        Dim cMin As Integer
        Dim cobjectType As Integer
        Dim featApplies As Boolean

        Dim cMiscSpy2 As Integer = -1
        Dim tUnit_miscSpy2 As Integer
        Dim tUnitRegime_Att As Integer
        Dim tUnitRegime_Def As Integer


        ' Historical IDs found on the attacker's HQ chain: cMiscHQ for HQs whose historical type
        ' is 5 or more but not 8, and cMiscHQ2 for type 8. cMiscHQ3 and cMiscHQ4 hold the same for
        ' the defender. Each stays -1 when no such HQ exists, and they feed the character lookups
        ' at the end.
        Dim cMiscHQ As Integer = -1
        Dim tUnit_miscHQ As Integer
        Dim cMiscHQ2 As Integer = -1
        Dim cMiscHQ3 As Integer = -1
        Dim tUnit_miscHQ2 As Integer
        Dim cMiscHQ4 As Integer = -1


        Dim cHQunr As Integer

        Dim cSkill As Integer


        Dim tUnitGroup As Integer
        Dim tUnitNr As Integer
        Dim tUnitHistorical As Integer


        Dim cSFType As Integer
        Dim cSFTypeID As Integer
        Dim cModelGroup As Integer
        Dim cModelAdditive As Integer
        Dim cAdditiveKillChance As Integer
        Dim nr As Integer

        Dim i As Integer
        Dim i2 As Integer

        Dim cAmount As Integer
        Dim cAmount2 As Integer
        Dim cVal1 As Integer
        Dim cVal2 As Integer
        Dim cVal3 As Integer
        Dim cSpyList As Integer
        Dim cStealList As Integer
        Dim cStatsList As Integer

        Dim cPeopleTv0 As Integer
        Dim cPeopleTv1 As Integer
        Dim cGameKey37 As Integer
        Dim cGameKey58 As Integer

        Dim i_name As String
        Dim restrictionLaw As Boolean
        Dim pCult As Integer


        tUnitGroup = game.Data.SFTypeObj(cc.IList(attnr).ISFType).UnitGroup
        tUnitNr = cc.IList(attnr).IUnr
        tUnitHistorical = game.Data.UnitObj(tUnitNr).Historical
        ' Regime ids, not indexes, are kept for both sides and are used as keys for plunder and
        ' for the character lookups.
        tUnitRegime_Att = game.Data.RegimeObj(game.Data.UnitObj(cc.IList(attnr).IUnr).Regime).id

        If tUnitHistorical > -1 Then
            cMiscSpy1 = game.Data.HistoricalUnitObj(tUnitHistorical).ID
        End If

        tUnit_miscSpy1 = tUnitNr
        ' Visits the unit itself first, then follows each HQ link until an index of -1 or below.
        ' Because later matches overwrite earlier ones, the topmost qualifying HQ in the chain
        ' wins. An HQ unit's historical index is used without a range check, so HQ units must
        ' carry one. The links must not form a cycle, or this loop never ends.
        Do Until tUnit_miscSpy1 <= -1
            cHQunr = game.Data.UnitObj(tUnit_miscSpy1).HQ
            tUnitHistorical = game.Data.UnitObj(tUnit_miscSpy1).Historical

            If game.Data.UnitObj(tUnit_miscSpy1).IsHQ = True Then
                If game.Data.HistoricalUnitObj(tUnitHistorical).Type = 8 Then
                    cMiscHQ2 = game.Data.HistoricalUnitObj(tUnitHistorical).ID
                Else
                    If game.Data.HistoricalUnitObj(tUnitHistorical).Type >= 5 Then
                        cMiscHQ = game.Data.HistoricalUnitObj(tUnitHistorical).ID
                    End If
                End If
            End If

            tUnit_miscSpy1 = cHQunr
        Loop

        tUnit_miscHQ = -1
        If cMiscHQ > -1 Then
            tUnit_miscHQ = game.HandyFunctionsObj.GetHistoricalUnitByID(cMiscHQ)
        End If

        ' The same lookups and climb are done for the defender, filling cMiscHQ3 and cMiscHQ4.
        tUnitGroup = game.Data.SFTypeObj(cc.IList(defnr).ISFType).UnitGroup
        tUnitNr = cc.IList(defnr).IUnr
        tUnitHistorical = game.Data.UnitObj(tUnitNr).Historical
        tUnitRegime_Def = game.Data.RegimeObj(game.Data.UnitObj(cc.IList(defnr).IUnr).Regime).id

        If tUnitHistorical > -1 Then
            cMiscSpy2 = game.Data.HistoricalUnitObj(tUnitHistorical).ID
        End If

        tUnit_miscSpy2 = tUnitNr
        Do Until tUnit_miscSpy2 <= -1
            cHQunr = game.Data.UnitObj(tUnit_miscSpy2).HQ
            tUnitHistorical = game.Data.UnitObj(tUnit_miscSpy2).Historical

            If game.Data.UnitObj(tUnit_miscSpy2).IsHQ = True Then
                If game.Data.HistoricalUnitObj(tUnitHistorical).Type = 8 Then
                    cMiscHQ4 = game.Data.HistoricalUnitObj(tUnitHistorical).ID
                Else
                    If game.Data.HistoricalUnitObj(tUnitHistorical).Type >= 5 Then
                        cMiscHQ3 = game.Data.HistoricalUnitObj(tUnitHistorical).ID
                    End If
                End If
            End If

            tUnit_miscSpy2 = cHQunr
        Loop

        tUnit_miscHQ2 = -1
        If cMiscHQ3 > -1 Then
            tUnit_miscHQ2 = game.HandyFunctionsObj.GetHistoricalUnitByID(cMiscHQ3)
        End If


        ' s9 is an output only; any text from the caller is dropped here.
        s9 = ""

        cSFType = cc.IList(attnr).ISFType
        cSFTypeID = game.Data.SFTypeObj(cSFType).Id

        ' The attacker type's model group is found by its SFType id. A group of 0 or less means no
        ' model kill bonus.
        cModelGroup = CInt(game.Data.StringListObj(slotModels).GetData(5, cSFTypeID, 0))

        If cModelGroup > 0 Then
            ' cModelAdditive is a percentage of the attacker type's KillPercent, rounded up. For
            ' example, KillPercent 20 with additive 50 gives Ceiling(20*50/100) = 10, a 10% extra
            ' kill roll. The roll is skipped when the result is already 1.
            cModelAdditive = Val(game.Data.StringListObj(slotModelsAdditive).GetData2(0, cModelGroup, 1, 540, 2))
            If cModelAdditive > 0 And result <> 1 Then
                cAdditiveKillChance = CInt(Math.Ceiling(game.Data.SFTypeObj(cSFType).KillPercent * cModelAdditive / 100))
                s9 = cFeatName & " extra chance to KILL the target. " & cAdditiveKillChance.ToString & "% chance. "
                If cc.CombatNext(0, 100) <= cAdditiveKillChance Then
                    result = 1
                    s9 = s9 & "Success!"
                Else
                    s9 = s9 & "Failure. "
                End If
            End If
        End If


        ' Pass 1 runs the attacker's feats with the defender as target; pass 2 runs the defender's
        ' feats against the attacker. Each effect block below also checks which side owns the
        ' feat, so most effect codes act in only one of the two passes.
        For i = 1 To 2

            cFeatPowerType = -1
            cFeatUnr = -1

            If i = 1 Then
                cFeatPowerType = attnr
                cFeatUnr = defnr
            End If
            If i = 2 Then
                cFeatPowerType = defnr
                cFeatUnr = attnr
            End If

            If IsNothing(cc.IList(cFeatPowerType).IunitFeat) = False Then
                ' Counter is inclusive, and entries with an Id of 0 or below are empty. Data1
                ' names the unit that powers the feat; FindISlot maps it to an IList slot, and the
                ' feat is ignored once that slot is killed, retreated or retreating.
                For i2 = 0 To cc.IList(cFeatPowerType).IunitFeat.Counter
                    If cc.IList(cFeatPowerType).IunitFeat.Id(i2) > 0 Then
                        If cc.IList(cc.FindISlot(cc.IList(cFeatPowerType).IunitFeat.Data1(i2))).IKilled = 0 And cc.IList(cc.FindISlot(cc.IList(cFeatPowerType).IunitFeat.Data1(i2))).IRetreated = 0 And cc.IList(cc.FindISlot(cc.IList(cFeatPowerType).IunitFeat.Data1(i2))).IRetreat = 0 Then
                            nr = cc.IList(cFeatPowerType).IunitFeat.Id(i2)
                            cFeatName = game.Data.StringListObj(slotUnitFeats).GetData(0, nr, 2)

                            ' Scans every behaviour row, 0 through Length inclusive. Column 1
                            ' names the feat id and column 0 the effect code. A feat can match
                            ' several rows, and each matching row runs its effect in turn, so a
                            ' later effect sees the result an earlier one left.
                            For cSkill = 0 To game.Data.StringListObj(slotBehaviour).Length
                                cDefAtt = Val(game.Data.StringListObj(slotBehaviour).Data(cSkill, 0))
                                cDefDef = Val(game.Data.StringListObj(slotBehaviour).Data(cSkill, 1))
                                ' A row with effect 4 and feat 3 is read as effect 3 for feat 4.
                                If cDefAtt = 4 And cDefDef = 3 Then
                                    cDefAtt = 3
                                    cDefDef = 4
                                End If
                                If cDefDef = nr Then

                                    ' Columns 3 and 4 gate the row by combat type, and column 5
                                    ' must equal 4. Column 6 limits the target's unit group, with
                                    ' -1 meaning any group. Column 7 serves both as the percent
                                    ' chance and, as text, as the plunder key. Column 8 scales
                                    ' plunder.
                                    [cType] = Val(game.Data.StringListObj(slotBehaviour).Data(cSkill, 3))
                                    cMax = Val(game.Data.StringListObj(slotBehaviour).Data(cSkill, 4))
                                    cMin = Val(game.Data.StringListObj(slotBehaviour).Data(cSkill, 5))
                                    cFeatGoodType = Val(game.Data.StringListObj(slotBehaviour).Data(cSkill, 6))
                                    cFeatChange = Val(game.Data.StringListObj(slotBehaviour).Data(cSkill, 7))
                                    cTerm = game.Data.StringListObj(slotBehaviour).Data(cSkill, 7)
                                    cobjectType = Val(game.Data.StringListObj(slotBehaviour).Data(cSkill, 8))
                                    cFeatData1 = Val(game.Data.StringListObj(slotBehaviour).Data(cSkill, 9))

                                    ' A row applies when any of these holds: combat type 1 with
                                    ' column 3 = 1, combat type 3 with column 4 = 1, or column 4 =
                                    ' 1 with the feat owner's ArtRange above 0. The two vetoes
                                    ' below override all of these. For example, combat type 1 with
                                    ' columns 3 = 1, 5 = 4 and 6 = -1 applies against any target.
                                    featApplies = False
                                    If cc.CombatType = 1 And [cType] = 1 Then featApplies = True
                                    If cc.CombatType = 3 And cMax = 1 Then featApplies = True

                                    If cMax = 1 And cc.game.Data.SFTypeObj(cc.IList(cFeatPowerType).ISFType).ArtRange > 0 Then featApplies = True

                                    If cMin <> 4 Then
                                        featApplies = False
                                    End If

                                    If cFeatGoodType > -1 And Not cFeatGoodType = game.Data.SFTypeObj(cc.IList(cFeatUnr).ISFType).UnitGroup Then
                                        featApplies = False
                                    End If


                                    If featApplies = True Then

                                        ' Effect 14 works for the defender's feats only: a RETREAT
                                        ' result may be cancelled to 0 with the column 7 percent
                                        ' chance.
                                        If cDefAtt = 14 Then
                                            If cFeatPowerType = defnr Then
                                                If result = 3 Then
                                                    s9 = cFeatName & " tried to prevent RETREAT result. " & cFeatChange.ToString & "% chance. "
                                                    If cc.CombatNext(0, 100) < cFeatChange Then
                                                        result = 0
                                                        s9 = s9 & "Success!"
                                                    Else
                                                        s9 = s9 & "Failed."
                                                    End If
                                                End If
                                            End If
                                        End If
                                        ' Effect 24 works for the defender's feats only: a KILL
                                        ' may be reduced to RETREAT on the chance roll.
                                        If cDefAtt = 24 Then
                                            If cFeatPowerType = defnr Then
                                                If result = 1 Then
                                                    s9 = cFeatName & " tried to prevent KILL result. " & cFeatChange.ToString & "% chance. "
                                                    If cc.CombatNext(0, 100) < cFeatChange Then
                                                        result = 3
                                                        s9 = s9 & "Success!"
                                                    Else
                                                        s9 = s9 & "Failed."
                                                    End If
                                                End If
                                            End If
                                        End If


                                        ' Effect 27 acts on any non-zero result. It moves
                                        ' cFeatChange percent of the defender's readiness to the
                                        ' attacker and caps the attacker at 100, so any surplus is
                                        ' lost. For example, IRdn 60 at 25 moves 15. It runs even
                                        ' in preview mode.
                                        If cDefAtt = 27 Then
                                            If cFeatPowerType = attnr Then

                                                If result > 0 Then
                                                    cAmount = CInt(cc.IList(defnr).IRdn * cFeatChange / 100)
                                                    cc.IList(defnr).IRdn -= cAmount
                                                    cc.IList(attnr).IRdn += cAmount
                                                    If cc.IList(attnr).IRdn > 100 Then cc.IList(attnr).IRdn = 100
                                                    s9 = cFeatName & " took " & cAmount.ToString & " readiness from target and added it to own readiness."
                                                End If

                                            End If
                                        End If

                                        ' Effect 48 needs a non-preview combat of type 1, an
                                        ' attacker-owned feat on a slot flagged as the attacker,
                                        ' and a KILL or RETREAT. The target hex's Zones variable
                                        ' from SE_Data must name a zone, and that zone must have a
                                        ' positive entry in the zones list.
                                        If cDefAtt = 48 Then
                                            If cc.previewMode = False Then
                                                If cFeatPowerType = attnr Then
                                                    If cc.IList(attnr).IAttacker = 1 Then
                                                        If cc.CombatType = 1 Then
                                                            If result = 1 Or result = 3 Then

                                                                i_name = "Zones"
                                                                cAmount2 = game.Data.FindLibVar(i_name, "SE_Data")

                                                                cVal1 = game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).GetHexLibVarValue(cAmount2)

                                                                If cVal1 > 0 Then
                                                                    cVal2 = CInt(game.Data.StringListObj(slotZones).GetData(0, cVal1, 0))
                                                                    If cVal2 > 0 Then

                                                                        cSpyList = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 288, 0, 0))

                                                                        ' On success, the spy count stored under the
                                                                        ' attacker regime id, the zone and "spies" in
                                                                        ' SE_Data list 288 rises by one, and the hit becomes
                                                                        ' a KILL.
                                                                        s9 = cFeatName & " tried to INFILTRATE SPY in target Zone. " & cFeatChange.ToString & "% chance. "
                                                                        If cc.CombatNext(0, 100) < cFeatChange Then
                                                                            cVal3 = CInt(Val(game.Data.StringListObj(cSpyList).GetData3(0, game.Data.RegimeObj(cc.AttackerRegime).id, 1, cVal1, 2, "spies", 3)))
                                                                            cVal3 += 1
                                                                            game.Data.StringListObj(cSpyList).SetData3(0, game.Data.RegimeObj(cc.AttackerRegime).id, 1, cVal1, 2, "spies", 3, cVal3, True)
                                                                            result = 1
                                                                            s9 = s9 & "Success! Infiltrated one spy."
                                                                        Else
                                                                            s9 = s9 & "Failed."
                                                                        End If
                                                                    End If
                                                                End If


                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If

                                        ' Effect 31 acts on any non-zero result and removes
                                        ' cFeatChange percent of the defender's experience; for
                                        ' example, IXp 40 at 25 removes 10. It runs even in
                                        ' preview mode.
                                        If cDefAtt = 31 Then
                                            If cFeatPowerType = attnr Then

                                                If result > 0 Then
                                                    cAmount = CInt(cc.IList(defnr).IXp * cFeatChange / 100)
                                                    cc.IList(defnr).IXp -= cAmount
                                                    s9 = cFeatName & " destroyed " & cAmount.ToString & " experience of target."
                                                End If

                                            End If
                                        End If

                                        ' Effect 6 turns a no-effect or PINNED result into RETREAT
                                        ' on the chance roll.
                                        If cDefAtt = 6 Then
                                            If cFeatPowerType = attnr Then
                                                If result = 0 Or result = 4 Then
                                                    s9 = cFeatName & " tried to make enemy RETREAT. " & cFeatChange.ToString & "% chance. "
                                                    If cc.CombatNext(0, 100) < cFeatChange Then
                                                        result = 3
                                                        s9 = s9 & "Success!"
                                                    Else
                                                        s9 = s9 & "Failed."
                                                    End If
                                                End If
                                            End If
                                        End If

                                        ' Effect 3 acts on a non-preview KILL. Plunder is the
                                        ' defender type's HitPoints against the attacker's unit
                                        ' group, scaled by column 8 per thousand, plus one. For
                                        ' example, column 8 = 200 and 50 hit points give
                                        ' CInt(200*50/1000)+1 = 11.
                                        If cDefAtt = 3 Then
                                            If cc.previewMode = False Then
                                                If cFeatPowerType = attnr Then
                                                    If result = 1 Then
                                                        cAmount = game.Data.SFTypeObj(cc.IList(defnr).ISFType).HitPoints(game.Data.SFTypeObj(cc.IList(attnr).ISFType).UnitGroup)

                                                        cAmount2 = CInt(CInt(Val(cobjectType)) * cAmount / 1000)
                                                        cAmount2 += 1

                                                        If cAmount2 > 0 Then
                                                            s9 = cFeatName & " took " & cAmount2.ToString & " " & cTerm & " of plunder from killed target."

                                                            ' The plunder is added to the attacker regime's
                                                            ' entry in the regime key list, using the column 7
                                                            ' text as the key.
                                                            cVal1 = CInt(Val(game.Data.StringListObj(slotRegimeKey).GetData2(0, tUnitRegime_Att, 1, cTerm, 2)))
                                                            cVal1 += cAmount2
                                                            game.Data.StringListObj(slotRegimeKey).SetData2(0, tUnitRegime_Att, 1, cTerm, 2, cVal1, False)
                                                        End If

                                                    End If
                                                End If
                                            End If
                                        End If

                                        ' Effect 28 gives an attacker feat a separate roll to turn
                                        ' any non-KILL result into a KILL.
                                        If cDefAtt = 28 Then
                                            If cFeatPowerType = attnr Then
                                                If result <> 1 Then
                                                    s9 = cFeatName & " tried to KILL the target. " & cFeatChange.ToString & "% chance. "
                                                    If cc.CombatNext(0, 100) < cFeatChange Then
                                                        result = 1
                                                        s9 = s9 & "Success!"
                                                    Else
                                                        s9 = s9 & "Failed."
                                                    End If
                                                End If
                                            End If
                                        End If

                                        ' Effect 42 tries to recruit the target on a RETREAT or
                                        ' PINNED hit. Any of these blocks it: the defender type's
                                        ' SFTypeVar(82) above 0; its people's culture (culture
                                        ' list column 1 looked up by tv0) equal to 105, 108, 109
                                        ' or game key 58; or tv0 equal to game key 37. A blocked
                                        ' attempt leaves s9 untouched.
                                        If cDefAtt = 42 Then
                                            If cFeatPowerType = attnr Then
                                                If result = 4 Or result = 3 Then

                                                    tUnit_miscSpy1 = game.Data.SFObj(cc.IList(defnr).ISFNr).People
                                                    cPeopleTv0 = DrawMod.TGame.Data.PeopleObj(tUnit_miscSpy1).tv0


                                                    cGameKey37 = Val(DrawMod.TGame.Data.StringListObj(slotGameKeys).GetData(0, 37, 2))
                                                    cGameKey58 = Val(DrawMod.TGame.Data.StringListObj(slotGameKeys).GetData(0, 58, 2))
                                                    pCult = Val(DrawMod.TGame.Data.StringListObj(slotCulture).GetData(0, cPeopleTv0, 1))

                                                    restrictionLaw = False
                                                    If cc.game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(82) > 0 Then
                                                        restrictionLaw = True
                                                    End If

                                                    If pCult = 105 Then restrictionLaw = True
                                                    If pCult = 108 Then restrictionLaw = True
                                                    If pCult = 109 Then restrictionLaw = True

                                                    If pCult = cGameKey58 Then restrictionLaw = True
                                                    If cPeopleTv0 = cGameKey37 Then restrictionLaw = True

                                                    If restrictionLaw = False Then

                                                        s9 = cFeatName & " tried to recruit the target. " & cFeatChange.ToString & "% chance. "
                                                        ' There are two rolls: the feat chance, then a fresh
                                                        ' roll that must exceed the defender's morale, so
                                                        ' morale 70 needs a second roll above 70. Success
                                                        ' marks the slot recruited, makes the hit a RETREAT
                                                        ' and stamps both retreat fields with the current
                                                        ' round. If only the first roll passes, nothing
                                                        ' changes and s9 keeps just the attempt text.
                                                        If cc.CombatNext(0, 100) < cFeatChange Then
                                                            If cc.IList(defnr).IMor < cc.CombatNext(0, 100) Then
                                                                s9 = s9 & "Success!"
                                                                cc.IList(defnr).iRecruited = True
                                                                result = 3
                                                                cc.IList(defnr).IRetreat = cc.CombatRound
                                                                cc.IList(defnr).IRetreated = cc.CombatRound

                                                            End If
                                                        Else
                                                            s9 = s9 & "Failed."
                                                        End If
                                                    End If


                                                End If
                                            End If
                                        End If

                                        ' Effect 44 acts on a non-preview KILL. It adds Sqrt(50 +
                                        ' the defender's HitPoints(0)) points, so 50 hit points
                                        ' give Sqrt(100) = 10. The points go to the
                                        ' stealTechPoints entry keyed by the attacker and defender
                                        ' regime ids in SE_Data list 275, adding to the stored
                                        ' value.
                                        If cDefAtt = 44 Then
                                            If cc.previewMode = False Then
                                                If cFeatPowerType = attnr Then
                                                    If result = 1 Then

                                                        s9 = cFeatName & " tried to R&D the killed target. " & cFeatChange.ToString & "% chance. "
                                                        If cc.CombatNext(0, 100) < cFeatChange Then
                                                            cAmount = CInt(Math.Sqrt(50 + game.Data.SFTypeObj(cc.IList(defnr).ISFType).HitPoints(0)))
                                                            s9 = s9 & "Success! Added points to '" & "Research Steal" & "'"
                                                            cStealList = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 275, 0, 0))
                                                            cAmount += CInt(Val(game.Data.StringListObj(cStealList).GetData3(0, game.Data.RegimeObj(cc.AttackerRegime).id, 1, game.Data.RegimeObj(cc.DefenderRegime).id, 2, "stealTechPoints", 3)))
                                                            game.Data.StringListObj(cStealList).SetData3(0, game.Data.RegimeObj(cc.AttackerRegime).id, 1, game.Data.RegimeObj(cc.DefenderRegime).id, 2, "stealTechPoints", 3, cAmount, True)
                                                        Else
                                                            s9 = s9 & "Failed."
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
                Next
            End If
        Next


        ' With politics enabled, a KILL on a unit-group-0 defender becomes a RETREAT when the hit
        ' unit's regime has regime-tech row 453 at 100 or more and its people's tv0 is not game
        ' key 37. The regime is chosen by the defender slot's IAttacker flag, so it is always the
        ' side that took the hit.
        If result = 1 Then
            If game.EventRelatedObj.Helper_PolticsEnabled = True Then

                i = 0
                If cc.IList(defnr).IAttacker = 1 Then
                    i = CInt(Val(game.Data.StringListObj(slotRegimeTech).GetData2(0, 453, 1, game.Data.RegimeObj(cc.AttackerRegime).id, 2)))
                Else
                    i = CInt(Val(game.Data.StringListObj(slotRegimeTech).GetData2(0, 453, 1, game.Data.RegimeObj(cc.DefenderRegime).id, 2)))
                End If

                If i >= 100 Then
                    If game.Data.SFTypeObj(cc.IList(defnr).ISFType).UnitGroup = 0 Then

                        tUnit_miscSpy1 = game.Data.SFObj(cc.IList(defnr).ISFNr).People
                        cPeopleTv0 = DrawMod.TGame.Data.PeopleObj(tUnit_miscSpy1).tv0
                        cGameKey37 = Val(DrawMod.TGame.Data.StringListObj(slotGameKeys).GetData(0, 37, 2))

                        If cPeopleTv0 <> cGameKey37 Then
                            s9 = s9 & "Advanced Medkits manage to save the troops. "
                            result = 3
                        End If

                    End If
                End If


            End If
        End If

        ' A RETREAT, including one just produced by medkits, becomes PINNED when law203att or
        ' law203def is set for the side that took the hit.
        If result = 3 Then
            If game.EventRelatedObj.Helper_PolticsEnabled = True Then

                i = 0
                If cc.IList(defnr).IAttacker = 1 Then
                    If law203att = True Then i = 1
                Else
                    If law203def = True Then i = 1
                End If

                If i > 0 Then
                    s9 = s9 & "Military Discipline Law prevents retreat. "
                    result = 4
                End If

            End If
        End If

        ' For people whose tv0 equals game key 37, a RETREAT becomes a KILL when the roll is at
        ' most twice the attacker's KillPercent, and PINNED otherwise; KillPercent 15 gives a
        ' threshold of 30. Medkits never create a RETREAT for these people, so this step only acts
        ' on retreats from other sources.
        If result = 3 Then
            tUnit_miscSpy1 = game.Data.SFObj(cc.IList(defnr).ISFNr).People
            If tUnit_miscSpy1 > -1 Then
                cPeopleTv0 = DrawMod.TGame.Data.PeopleObj(tUnit_miscSpy1).tv0

                cGameKey37 = Val(DrawMod.TGame.Data.StringListObj(slotGameKeys).GetData(0, 37, 2))
                If cPeopleTv0 = cGameKey37 Then
                    If game.Data.SFTypeObj(cc.IList(attnr).ISFType).KillPercent * 2 >= cc.CombatNext(0, 100) Then
                        result = 1
                    Else
                        result = 4
                    End If
                End If
            End If
        End If

        ' From a Designer value of 186, a RETREAT or PINNED hit can turn deadly when hazardLevel
        ' is above 0. The same blocking checks as for recruitment apply.
        If CInt(Val(game.Data.Designer)) >= 186 Then
            If result <> 0 And result <> 1 Then
                If hazardLevel > 0 Then
                    tUnit_miscSpy1 = game.Data.SFObj(cc.IList(defnr).ISFNr).People
                    If tUnit_miscSpy1 > -1 Then
                        cPeopleTv0 = DrawMod.TGame.Data.PeopleObj(tUnit_miscSpy1).tv0
                        cGameKey37 = Val(DrawMod.TGame.Data.StringListObj(slotGameKeys).GetData(0, 37, 2))
                        cGameKey58 = Val(DrawMod.TGame.Data.StringListObj(slotGameKeys).GetData(0, 58, 2))

                        pCult = Val(DrawMod.TGame.Data.StringListObj(slotCulture).GetData(0, cPeopleTv0, 1))

                        restrictionLaw = False
                        If cc.game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(82) > 0 Then
                            restrictionLaw = True
                        End If

                        If pCult = 105 Then restrictionLaw = True
                        If pCult = 108 Then restrictionLaw = True
                        If pCult = 109 Then restrictionLaw = True

                        If pCult = cGameKey58 Then restrictionLaw = True
                        If cPeopleTv0 = cGameKey37 Then restrictionLaw = True

                        If restrictionLaw = False Then

                            ' The resistance base cDefAtt comes from column 1 of the MM list for
                            ' the defender type's SFTypeVar(42).
                            cVal2 = game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(42)
                            cDefAtt = Val(game.Data.StringListObj(slotMM).GetData(0, cVal2, 1))

                            cPeopleTv1 = DrawMod.TGame.Data.PeopleObj(tUnit_miscSpy1).tv1
                            ' Exposure is a roll up to hazardLevel*10. Resistance is a roll up to
                            ' cDefAtt+60, plus 20, then raised by the entrenchment percent, so
                            ' resistance 50 with IEntrench 40 becomes 70. With hazardLevel 3 and
                            ' cDefAtt 0, an exposure of at most about 30 must beat a resistance of
                            ' at least 20.
                            i2 = cc.CombatNext(0, hazardLevel * 10 + 1)
                            cDefDef = cc.CombatNext(0, cDefAtt + 61) + 20
                            If cc.IList(defnr).IEntrench > 0 Then
                                cDefDef += CInt(cDefDef * cc.IList(defnr).IEntrench / 100)
                            End If
                            ' Once exposed, the unit's save chance depends on its people's tv1: 35
                            ' by default, 65 for 2 or 12, 80 for 3 or 13, and 95 for 4 or 14. s9
                            ' is restarted here, dropping earlier text, and a failed save turns
                            ' the hit into a KILL.
                            If i2 > cDefDef Then
                                i = 35
                                If cPeopleTv1 = 2 Then i = 65
                                If cPeopleTv1 = 3 Then i = 80
                                If cPeopleTv1 = 4 Then i = 95
                                If cPeopleTv1 = 12 Then i = 65
                                If cPeopleTv1 = 13 Then i = 80
                                If cPeopleTv1 = 14 Then i = 95
                                s9 = ""
                                If result = 4 Then s9 = "Result is PINNED. "
                                If result = 3 Then s9 = "Result is RETREAT. "
                                s9 = s9 & "Hazard Exposure Roll (1d" & ((hazardLevel * 10)).ToString & ") > 1d" & (cDefAtt + 60).ToString & "+20 => Suffered pressure loss. " & i.ToString & "% chance to avoid death. "
                                If cc.CombatNext(0, 100) < i Then
                                    s9 = s9 & "Save roll is Success!"
                                Else
                                    result = 1
                                    s9 = s9 & "Save roll Failed."
                                End If

                            End If

                        End If

                    End If
                End If
            End If
        End If

        ' From Designer 222 with Product 7, a RETREAT dealt by an attacker whose type has ArtRange
        ' above 0, or is unit group 1 with BackBench, may become a KILL. VB's And binds tighter
        ' than Or, so ArtRange alone qualifies.
        If CInt(Val(game.Data.Designer)) >= 222 Then
            If game.Data.Product = 7 Then
                If result = 3 Then
                    If game.Data.SFTypeObj(cc.IList(attnr).ISFType).UnitGroup = 1 And game.Data.SFTypeObj(cc.IList(attnr).ISFType).BackBench Or game.Data.SFTypeObj(cc.IList(attnr).ISFType).ArtRange > 0 Then
                        ' The chance is per thousand: 30/((Xp-10)+1)^1.3*100, with Xp-10 floored
                        ' at 0 and the result capped at 300. Xp 10 or less gives 300 (30%), Xp 15
                        ' gives 292 and Xp 49 about 25. At Xp 50 and above it never triggers.
                        cDefAtt = game.Data.SFObj(cc.IList(defnr).ISFNr).Xp
                        cDefAtt -= 10
                        If cDefAtt < 0 Then cDefAtt = 0
                        i2 = CInt(30 / ((cDefAtt + 1) ^ 1.3) * 100)
                        If i2 > 300 Then i2 = 300
                        If cDefAtt < 40 Then
                            If cc.CombatNext(0, 1000) < i2 Then
                                s9 = s9 & "Under heavy strain some rookie mistakes were made and a Retreat Hit turned into a Kill Hit."
                                result = 1
                            End If
                        End If

                    End If
                End If
            End If
        End If

        ' From Designer 228 with Product 7, the defender's SF morale is used. Below 50, a PINNED
        ' hit turns into a RETREAT when a roll starting at 1 exceeds the morale. Above 60, a
        ' RETREAT turns into PINNED when the roll is at most morale minus 60, so morale 80 needs
        ' 20 or less.
        If CInt(Val(game.Data.Designer)) >= 228 Then
            If game.Data.Product = 7 Then
                cDefDef = game.Data.SFObj(cc.IList(defnr).ISFNr).Mor
                If result = 4 And cDefDef < 50 Then
                    If cDefDef < 50 Then
                        If cc.CombatNext(1, 51) > cDefDef Then
                            s9 = s9 & "Morale wavering and PINNED hit turns into a RETREAT. "
                            result = 3
                        End If
                    End If
                ElseIf result = 3 And cDefDef > 60 Then
                    If cDefDef > 60 Then
                        If cc.CombatNext(1, 81) <= cDefDef - 60 Then
                            s9 = s9 & "Strong Morale turns RETREAT into a PIN. "
                            result = 4
                        End If
                    End If
                End If
            End If
        End If


        ' A KILL on a defender in a sea hex whose MoveType is 16 to 18 has a flat 50% chance to
        ' become a RETREAT. This overwrites s9.
        If result = 1 Then
            If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).LandscapeType).IsSea Then
                If game.Data.SFTypeObj(cc.IList(defnr).ISFType).MoveType >= 16 Then
                    If game.Data.SFTypeObj(cc.IList(defnr).ISFType).MoveType <= 18 Then

                        i = 50

                        s9 = "Sea Critter trying to use retreat into the deep sea to avoid the KILL hit. " & i.ToString & "% chance. "
                        If cc.CombatNext(0, 100) < i Then
                            result = 3
                            s9 = s9 & "Success!"
                        Else
                            s9 = s9 & "Failed."
                        End If
                    End If
                End If
            End If
        End If

        ' Each KILL reaching this point triggers a personal combat roll for the defending unit
        ' with the value 50. It runs even in preview mode and before regeneration below can still
        ' cancel the hit.
        If result = 1 Then
            PersonalCombatRoll(cc, game, cc.IList(defnr).IUnr, defnr, 50, "", False, False)
        End If


        ' Any non-zero result adds weight for each unit type that has SFTypeVar(81) set: 1 for the
        ' attacker's type and 5 for the defender's type.
        If result <> 0 Then
            cMiscSpy1 = game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(81)
            cMiscSpy2 = game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(81)
            If cMiscSpy1 > 0 Then MODL.AddWeight(cMiscSpy1, 1, 0, 0, 0, 0, 0, True, False, False)
            If cMiscSpy2 > 0 Then MODL.AddWeight(cMiscSpy2, 5, 0, 0, 0, 0, 0, True, False, False)
        End If

        ' In non-preview combats, hits are counted in type variables. The attacker's type raises
        ' SFTypeVar(4), plus 5 against unit group 3 or 4 targets or 6 against group 8 or 9. The
        ' defender's type raises 1, plus 2 or 3 by the attacker's group in the same way.
        If result <> 0 Then
            If cc.previewMode = False Then
                game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(4) += 1
                If game.Data.SFTypeObj(cc.IList(defnr).ISFType).UnitGroup = 3 Or game.Data.SFTypeObj(cc.IList(defnr).ISFType).UnitGroup = 4 Then
                    game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(5) += 1
                ElseIf game.Data.SFTypeObj(cc.IList(defnr).ISFType).UnitGroup = 8 Or game.Data.SFTypeObj(cc.IList(defnr).ISFType).UnitGroup = 9 Then
                    game.Data.SFTypeObj(cc.IList(attnr).ISFType).SFTypeVar(6) += 1
                End If

                game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(1) += 1
                If game.Data.SFTypeObj(cc.IList(attnr).ISFType).UnitGroup = 3 Or game.Data.SFTypeObj(cc.IList(attnr).ISFType).UnitGroup = 4 Then
                    game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(2) += 1
                ElseIf game.Data.SFTypeObj(cc.IList(attnr).ISFType).UnitGroup = 8 Or game.Data.SFTypeObj(cc.IList(attnr).ISFType).UnitGroup = 9 Then
                    game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(3) += 1
                End If
            End If
        End If

        ' Types with SFTypeVar(82) above 0 carry fauna feats as digits of SFTypeVar(8), which must
        ' exceed 100000 so that digits 5 and 6 exist. On a no-effect hit, digit 5 drains attacker
        ' morale by Ceiling(IMor*d/20), floored at 1. With 123456, d is 5, so morale 40 loses 10.
        If result = 0 Then


            If cc.game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(82) > 0 Then
                If cc.game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(8) > 100000 Then

                    cMiscSpy2 = cc.IList(defnr).ISFType
                    If cc.game.Data.SFTypeObj(cMiscSpy2).SFTypeVar(8) > 0 Then
                        cTerm = cc.game.Data.SFTypeObj(cMiscSpy2).SFTypeVar(8).ToString

                        cVal1 = Val(Mid(cTerm, 5, 1))
                        If cVal1 > 0 Then
                            cMiscSpy1 = cc.IList(attnr).IMor
                            cMiscSpy1 = CInt(Math.Ceiling(cMiscSpy1 * cVal1 / 20))
                            cc.IList(attnr).IMor -= cMiscSpy1
                            If cc.IList(attnr).IMor < 1 Then cc.IList(attnr).IMor = 1
                            s9 = s9 & "Morale loss for attacker due to Bane Fauna Feat. "
                        End If
                    End If

                End If
            End If

        End If

        ' Digit 6 gives a 40+10*d percent chance to cancel any hit; with 123453 that is 70%. This
        ' runs after the weights, counters and personal roll above, so those have already counted
        ' the hit.
        If result <> 0 Then
            If cc.game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(82) > 0 Then
                If cc.game.Data.SFTypeObj(cc.IList(defnr).ISFType).SFTypeVar(8) > 100000 Then

                    cMiscSpy2 = cc.IList(defnr).ISFType
                    If cc.game.Data.SFTypeObj(cMiscSpy2).SFTypeVar(8) > 0 Then
                        cTerm = cc.game.Data.SFTypeObj(cMiscSpy2).SFTypeVar(8).ToString

                        cVal1 = Val(Mid(cTerm, 6, 1))
                        If cVal1 > 0 Then
                            If cc.CombatNext(0, 100) < 40 + (cVal1 * 10) Then
                                s9 = s9 & "Regenerate Fauna Feat cancels effects of hit. "
                                result = 0
                            End If
                        End If
                    End If

                End If
            End If
        End If

        ' For a non-preview KILL with politics enabled, the defender type's combat value score is
        ' added to troopsKilled for the attacker's character and to troopsLost for the defender's
        ' character, both in SE_Data list 340.
        If cc.previewMode = False Then
            If game.EventRelatedObj.Helper_PolticsEnabled = True And result = 1 And cc.IList(defnr).ISFType > -1 Then
                cMiscSpy1 = 0

                cMiscSpy1 = DrawMod.TGame.HandyFunctionsObj.GetSFTypeCombatValueScore(cc.IList(defnr).ISFType)


                cStatsList = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 340, 0, 0))

                ' Each character is looked up by regime id in mode 3 with the type-5-or-higher HQ
                ' id. If that returns -1, the mode 4 lookup with the type-8 HQ id is used instead.
                ' If both return -1, the entry is written under -1.
                cMiscSpy2 = game.EventRelatedObj.Helper_GetCharacterId(tUnitRegime_Att, 3, cMiscHQ, -1, slotChar)
                tUnit_miscSpy2 = game.EventRelatedObj.Helper_GetCharacterId(tUnitRegime_Att, 4, cMiscHQ2, -1, slotChar)

                If cMiscSpy2 = -1 Then
                    cMiscSpy2 = tUnit_miscSpy2
                End If

                cAmount = CInt(Val(game.Data.StringListObj(cStatsList).GetData2(0, cMiscSpy2, 1, "troopsKilled", 2)))
                cAmount += cMiscSpy1

                game.Data.StringListObj(cStatsList).SetData2(0, cMiscSpy2, 1, "troopsKilled", 2, cAmount, True)


                cMiscSpy2 = game.EventRelatedObj.Helper_GetCharacterId(tUnitRegime_Def, 3, cMiscHQ3, -1, slotChar)
                tUnit_miscSpy2 = game.EventRelatedObj.Helper_GetCharacterId(tUnitRegime_Def, 4, cMiscHQ4, -1, slotChar)

                If cMiscSpy2 = -1 Then
                    cMiscSpy2 = tUnit_miscSpy2
                End If

                cAmount = CInt(Val(game.Data.StringListObj(cStatsList).GetData2(0, cMiscSpy2, 1, "troopsLost", 2)))
                cAmount += cMiscSpy1

                game.Data.StringListObj(cStatsList).SetData2(0, cMiscSpy2, 1, "troopsLost", 2, cAmount, True)

            End If
        End If


        ' The caller receives the final code after every rule above, and s9 holds the narrative
        ' for that same code.
        Return result
    End Function

End Class
