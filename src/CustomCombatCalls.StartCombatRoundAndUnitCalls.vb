' Combat hooks run on a CombatClass: at the start of a round they adjust each live individual's
' morale, entrenchment, readiness, breakthrough state and experience, and in round one they play a
' voice-over for the human side. Per-individual data is read from and written back into cc.IList,
' with cc.UList holding the owning unit entries. Most functions walk from a unit to its HQ, from
' there to the historical unit, and then to a character id in the character string list. Random
' draws go through cc.CombatNext or CachedSkillRoll. Unit feats are matched against rows of the
' behaviour string list, whose column 0 selects the effect. The remaining functions return single
' values to the combat code: the modifier count and names, the startup penalty percentage, panic
' avoidance, the orderly retreat threshold and an air bridge bonus.
Partial Public Class CustomCombatCalls

    ''' <summary>
    ''' Makes three passes. The first pass tallies the side whose turn it is and lets a
    ''' quartermaster-type character restore morale. The second pass applies behaviour-table feat
    ''' effects and writes a report for each one. The third pass runs only in round 1 and picks a
    ''' speaker and a voice-over line. combatRound is stored as the breakthrough round by effect 26.
    ''' </summary>
    Public Sub StartCombatRound(ByRef cc As CombatClass, ByVal game As GameClass, ByVal combatRound As Integer)
        Dim CombatCharStart As Integer
        Dim CombatCharEnd As Integer
        Dim CombatProtectedSides As Integer
        Dim combatCharAggAIStart As Integer
        Dim combatCharAggAIEnd As Integer
        Dim combatCharDefDividePower As Integer
        Dim combatCharDefDivideStr As String
        Dim combatCharDefDivideNumberOfDivisions As Integer
        Dim combatCharProbe As Boolean
        Dim combatCharHitAndRunAttackOnCorrectSide As Boolean
        Dim combatCharHitAndRunAttackOnBothSides As Boolean
        Dim combatCharCanCallForCloseAirSupport As Boolean
        Dim combatChartDivideByZeroFiresArt As Boolean
        Dim combatCharCallForTanks As Boolean
        Dim combatCharConcentricCall As Boolean
        '
        ' Unit feats
        Dim combatCharUnitFeatNrAutoAddedFirst As Integer
        Dim combatCharUnitFeatNrAutoAdded As Integer
        Dim combatCharArtSupportAutoAddedFirst As Integer
        Dim combatCharArtSupportAutoAdded As Integer
        Dim combatCharUnitFeatNrIsParanoidFromTheStart As Integer
        Dim combatCharUnitFeatNrCanRestoreEntrenchment As Integer
        Dim combatCharUnitFeatNrCanRestoreMorale As Integer
        Dim combatCharUnitFeatNrCanRestoreReadiness As Integer
        Dim combatCharUnitFeatNrCanAttackFromTheStart As Integer
        Dim combatCharUnitFeatNrCanAttackFromTheStart2 As Integer
        Dim combatCharUnitFeatNrCanDisableEnemy As Boolean
        Dim combatCharUnitFeatNrCanWealthVictories As Integer
        Dim combatCharUnitFeatNrCanGiveArtillerySupportAfterPanic As Boolean
        Dim combatCharUnitFeatNrIgnorEnemyZOC As Integer
        Dim combatCharUnitFeatNrCanReturnLeader As Integer
        Dim combatCharUnitFeatNrCanMoraleBoost As Integer
        Dim combatCharUnitFeatBushBattle As Integer
        Dim combatCharUnitFeatUdenesancaDevastation As Integer

        Dim combatCharPostureFront As Integer
        Dim combatCharPostureFlank As Integer
        Dim combatCharPostureArtillery As Integer
        Dim combatCharPostureRetreat As Integer
        Dim combatCharPostureConcentric As Integer

        Dim str As String

        '
        Dim UnitIndex As Integer
        '
        Dim iX As Integer
        Dim iX2 As Integer
        Dim iX3 As Integer
        '
        Dim i As Integer
        Dim j As Integer
        Dim r As Integer
        Dim Value1 As Integer
        Dim Value2 As Integer
        Dim RetVal As Integer
        '
        Dim realunr As Integer
        Dim HisID As Integer
        Dim regimeid As Integer
        Dim TypeGroup As Integer
        Dim sx2 As String
        '
        Dim charid As Integer = -1
        Dim hqid As Integer = -1
        Dim charid_QM As Integer = -1
        Dim charid_LG As Integer = -1
        Dim highestAgsPow As Integer = -1
        Dim speakerCharId As Integer = -1

        '

        Dim charList As New SimpleList
        '
        Dim iX_Tank As Integer
        Dim iX_Other As Integer
        Dim areWeOnOffense As Integer
        Dim iX_Plane As Integer
        '

        '
        Dim aiaggAI As Integer
        Dim fuelaggAI As Integer

        iX = 0
        ' The loop runs from 0 to ICounter inclusive, so ICounter is the last valid index and not
        ' a count.
        For UnitIndex = iX To cc.ICounter
            Dim uUnr As Integer = cc.IList(UnitIndex).IUnr
            Dim Eliminated As Boolean = False
            '
            If cc.IList(UnitIndex).IRetreat > 0 Then
                Eliminated = True
            End If
            If cc.IList(UnitIndex).IKilled > 0 Then
                Eliminated = True
            End If
            If cc.IList(UnitIndex).IRetreated > 0 Then
                Eliminated = True
            End If
            '
            If Eliminated = False Then
                '
                realunr = game.Data.UnitObj(uUnr).Historical
                regimeid = game.Data.RegimeObj(game.Data.UnitObj(cc.IList(UnitIndex).IUnr).Regime).id
                '
                If realunr > -1 Then
                    charid = game.Data.HistoricalUnitObj(realunr).ID
                End If
                '
                '
                hqid = -1
                highestAgsPow = -1
                ' Climbs the HQ links until HQ is -1. HQ units of historical type 8 set
                ' highestAgsPow, and other HQs of type 5 or more set hqid. Because the climb goes
                ' on to the top, the highest match wins: unit -> HQ A (type 5) -> HQ B (type 6)
                ' leaves hqid = B's ID.
                Do While uUnr > -1
                    realunr = game.Data.UnitObj(uUnr).Historical
                    If game.Data.UnitObj(uUnr).IsHQ = True Then
                        If game.Data.HistoricalUnitObj(realunr).Type = 8 Then
                            highestAgsPow = game.Data.HistoricalUnitObj(realunr).ID
                        ElseIf game.Data.HistoricalUnitObj(realunr).Type >= 5 Then
                            hqid = game.Data.HistoricalUnitObj(realunr).ID
                        End If
                    End If
                    '
                    uUnr = game.Data.UnitObj(uUnr).HQ
                Loop
                '
                charid_QM = game.EventRelatedObj.Helper_GetCharacterId(regimeid, 3, hqid, -1, slotChar)
                charid_LG = game.EventRelatedObj.Helper_GetCharacterId(regimeid, 4, highestAgsPow, -1, slotChar)

                ' Only the regime whose turn it is contributes here. Fuel and ammo modifiers are
                ' summed as whole percentages, so 0.6 adds 60. iX_Tank counts every own
                ' individual, iX_Other those of unit group 3, and iX_Plane those of unit group 2.
                ' combatCharDefDividePower and areWeOnOffense count the same individuals and later
                ' divide the two sums.
                If regimeid = game.Data.RegimeObj(game.Data.Turn).id Then
                    fuelaggAI += CInt(cc.IList(UnitIndex).ILisFuelMod * 100.0F)
                    areWeOnOffense += 1
                    '
                    aiaggAI += CInt(cc.IList(UnitIndex).ILisAmmoMod * 100.0F)
                    combatCharDefDividePower += 1
                    '
                    iX_Tank += 1
                    If game.Data.SFTypeObj(cc.IList(UnitIndex).ISFType).UnitGroup = 3 Then
                        iX_Other += 1
                    End If
                    If game.Data.SFTypeObj(cc.IList(UnitIndex).ISFType).UnitGroup = 2 Then
                        iX_Plane += 1
                    End If
                    '
                    If charid_QM > -1 And (charList.FindNr(charid_QM, -1, -1, -1, -1, -1) = -1) Then
                        charList.Add(charid_QM, 100, 0, 0, 0, 0, 0, True, False)
                    End If
                    If charid_LG > -1 And (charList.FindNr(charid_LG, -1, -1, -1, -1, -1) = -1) Then
                        charList.Add(charid_LG, 10, 0, 0, 0, 0, 0, True, False)
                    End If
                End If
                '
                If (charid_QM > -1) Then
                    iX2 = CachedSkillRoll(cc, game, charid_QM, 11)
                    '
                    If cc.UList(cc.IList(UnitIndex).IUlistNr).UhqPow > cc.CombatNext(0, 100) Then
                        SL.AddWeight(charid_QM, 1, 11, 0, 0, 0, 0, True, True, False)
                        '                    
                        Value2 = game.Data.SFObj(cc.IList(UnitIndex).ISFNr).Mor
                        If cc.IList(UnitIndex).IMor < Value2 Then
                            ' High morale assigned
                            If iX2 > 200 Then
                                cc.IList(UnitIndex).IMor += 4
                            ElseIf iX2 > 150 Then
                                cc.IList(UnitIndex).IMor += 2
                            ElseIf iX2 > 100 Then
                                cc.IList(UnitIndex).IMor += 1
                            End If
                            If cc.IList(UnitIndex).IMor > Value2 Then
                                cc.IList(UnitIndex).IMor = Value2
                            End If
                        End If
                    End If
                    '
                End If


            End If
        Next UnitIndex

        '
        ' Auto feats
        For UnitIndex = 0 To cc.ICounter
            ' A missing feat list is replaced with an empty SimpleList so that the loop below can
            ' read its Counter. The auto feats pass visits every individual, including dead and
            ' retreated ones; those are filtered out per feat further down.
            If IsNothing(cc.IList(UnitIndex).IunitFeat) Then
                cc.IList(UnitIndex).IunitFeat = New SimpleList
            End If
            iX2 = 0
            iX = -1
            str = ""
            For iX3 = 0 To cc.IList(UnitIndex).IunitFeat.Counter
                ' Only feat ids above zero are processed. str is cleared per feat entry, so each
                ' feat gets at most one report.
                If cc.IList(UnitIndex).IunitFeat.Id(iX3) > 0 Then
                    str = ""

                    ' Data1 holds an id that FindISlot resolves to an individual. The feat is
                    ' ignored unless that individual is not killed, not retreated and not
                    ' retreating.
                    If cc.IList(cc.FindISlot(cc.IList(UnitIndex).IunitFeat.Data1(iX3))).IKilled = 0 And cc.IList(cc.FindISlot(cc.IList(UnitIndex).IunitFeat.Data1(iX3))).IRetreated = 0 And cc.IList(cc.FindISlot(cc.IList(UnitIndex).IunitFeat.Data1(iX3))).IRetreat = 0 Then
                        '
                        sx2 = game.Data.StringListObj(slotUnitFeats).GetData(0, cc.IList(UnitIndex).IunitFeat.Id(iX3), 2)
                        str = ""

                        ' Every behaviour row from 0 to Length inclusive is scanned. Column 0 is
                        ' the effect code and column 1 is the feat id to match, and several rows
                        ' can match one feat. Because str is overwritten, only the last text set
                        ' survives to the report.
                        For iX = 0 To game.Data.StringListObj(slotBehaviour).Length
                            CombatCharStart = Val(game.Data.StringListObj(slotBehaviour).Data(iX, 0))
                            CombatProtectedSides = Val(game.Data.StringListObj(slotBehaviour).Data(iX, 1))
                            '
                            If CombatProtectedSides = cc.IList(UnitIndex).IunitFeat.Id(iX3) Then
                                combatCharPostureFront = Val(game.Data.StringListObj(slotBehaviour).Data(iX, 3))
                                combatCharPostureFlank = Val(game.Data.StringListObj(slotBehaviour).Data(iX, 4))
                                combatCharPostureArtillery = Val(game.Data.StringListObj(slotBehaviour).Data(iX, 5))
                                combatCharPostureRetreat = Val(game.Data.StringListObj(slotBehaviour).Data(iX, 6))
                                combatCharPostureConcentric = Val(game.Data.StringListObj(slotBehaviour).Data(iX, 7))
                                combatCharDefDivideStr = game.Data.StringListObj(slotBehaviour).Data(iX, combatCharUnitFeatNrAutoAdded)
                                ' Column 8 is the amount used by the restore and discipline
                                ' effects, and column 9 is the number of individuals the
                                ' discipline effect (code 29) may boost.
                                combatCharAggAIStart = Val(game.Data.StringListObj(slotBehaviour).Data(iX, 8))
                                combatCharDefDivideNumberOfDivisions = Val(game.Data.StringListObj(slotBehaviour).Data(iX, 9))
                                '
                                Dim isCharFeatActiveInThisCombatRound As Boolean = False
                                ' Posture range
                                If cc.CombatType = 1 And combatCharPostureFront = 1 Then
                                    isCharFeatActiveInThisCombatRound = True
                                End If
                                If cc.CombatType = 3 And combatCharPostureFlank = 1 Then
                                    isCharFeatActiveInThisCombatRound = True
                                End If
                                If combatCharPostureFlank = 1 And cc.game.Data.SFTypeObj(cc.IList(UnitIndex).ISFType).ArtRange > 0 Then
                                    isCharFeatActiveInThisCombatRound = True
                                End If
                                ' Check if char skill is useful
                                If combatCharPostureArtillery <> 11 Then
                                    isCharFeatActiveInThisCombatRound = False
                                End If
                                ' Do we need to disqualify?
                                Dim CharQualifiesForFeat As Boolean = False
                                ' CharQualifiesForFeat is set True when the feat owner itself is
                                ' retreating, killed or retreated, and in that case it turns the
                                ' feat off.
                                If cc.IList(UnitIndex).IRetreat > 0 Then
                                    CharQualifiesForFeat = True
                                End If
                                If cc.IList(UnitIndex).IKilled > 0 Then
                                    CharQualifiesForFeat = True
                                End If
                                If cc.IList(UnitIndex).IRetreated > 0 Then
                                    CharQualifiesForFeat = True
                                End If
                                If CharQualifiesForFeat = True Then
                                    isCharFeatActiveInThisCombatRound = False
                                End If


                                If isCharFeatActiveInThisCombatRound = True Then

                                    ' CanRestoreEntrenchment
                                    If CombatCharStart = 17 AndAlso cc.IList(UnitIndex).IAttacker <> 1 Then
                                        Value1 = game.Data.SFObj(cc.IList(UnitIndex).ISFNr).CurrentEntrench
                                        Value2 = cc.IList(UnitIndex).IEntrench
                                        j = Value1 - Value2
                                        If j > 0 Then
                                            j = Math.Min(j, combatCharAggAIStart)
                                            str = sx2 & " restored " & j.ToString & " entrenchment points."
                                            cc.IList(UnitIndex).IEntrench += j
                                        End If
                                    End If
                                    '
                                    '
                                    If CombatCharStart = 26 Then
                                        ' Can breakthrough
                                        Value2 = cc.IList(UnitIndex).IBreakTrough
                                        ' Column 7 is the percent chance. The roll is made only
                                        ' while no breakthrough round is stored, and storing the
                                        ' current round stops further rolls once that round number
                                        ' is 1 or more.
                                        If Value2 < 1 Then
                                            str = sx2 & " gives " & combatCharPostureConcentric.ToString & "% chance on a breakthrough. "
                                            If cc.CombatNext(0, 100) < combatCharPostureConcentric Then
                                                str &= "Success!"
                                                cc.IList(UnitIndex).IBreakTrough = combatRound
                                            Else
                                                str &= "Failed."
                                            End If
                                        End If
                                    End If

                                    ' Effect 22 follows the same rule as entrenchment: it adds the
                                    ' smaller of the column-8 amount and the gap to the SF's
                                    ' morale, so morale never goes past the SF value.
                                    If CombatCharStart = 22 Then
                                        ' CanRestoreMorale
                                        Value1 = game.Data.SFObj(cc.IList(UnitIndex).ISFNr).Mor
                                        Value2 = cc.IList(UnitIndex).IMor
                                        j = Value1 - Value2
                                        If j > 0 Then
                                            j = Math.Min(j, combatCharAggAIStart)
                                            str = sx2 & " restored " & j.ToString & " morale points."
                                            cc.IList(UnitIndex).IMor += j
                                        End If
                                    End If
                                    ' Effect 5 restores readiness toward the SF's readiness in the
                                    ' same capped way.
                                    If CombatCharStart = 5 Then
                                        ' CanRestoreReadiness
                                        Value1 = game.Data.SFObj(cc.IList(UnitIndex).ISFNr).Rdn
                                        Value2 = cc.IList(UnitIndex).IRdn
                                        j = Value1 - Value2
                                        If j > 0 Then
                                            j = Math.Min(j, combatCharAggAIStart)
                                            str = sx2 & " restored " & j.ToString & " readiness points."
                                            cc.IList(UnitIndex).IRdn += j
                                        End If
                                    End If
                                    ' Effect 29 needs the owning unit entry not to be retreating.
                                    ' It weighs the other individuals of the same unit by combat
                                    ' value: one picked retreating individual loses experience,
                                    ' and up to column 9 fighting individuals gain morale and
                                    ' readiness.
                                    If CombatCharStart = 29 And cc.UList(cc.IList(UnitIndex).IUlistNr).URetreat < 1 Then
                                        Dim sl1 As New SimpleList
                                        Dim cpy As New SimpleList
                                        For iX2 = 0 To cc.ICounter
                                            If cc.IList(iX2).IUnr = cc.IList(UnitIndex).IUnr And UnitIndex <> iX2 Then

                                                ' The weight is built from attack powers 0 and 3,
                                                ' times the larger of 1 and HitPoints/25, times
                                                ' Attacks. A random draw between r/3+1 and r+1 is
                                                ' then divided by 10, with a floor of 1. Example:
                                                ' 20+10=30, HP 50 gives x2=60, 2 attacks give 120,
                                                ' the draw runs from 41 to 121, and a draw of 90
                                                ' yields r=9.
                                                r = game.Data.SFTypeObj(cc.IList(iX2).ISFType).AttackPower(0)
                                                r += game.Data.SFTypeObj(cc.IList(iX2).ISFType).AttackPower(3)
                                                r *= Math.Max(1, CInt(game.Data.SFTypeObj(cc.IList(iX2).ISFType).HitPoints(0) / 25))
                                                r *= game.Data.SFTypeObj(cc.IList(iX2).ISFType).Attacks
                                                r = cc.CombatNext(CInt(r / 3) + 1, r + 1)
                                                r = Math.Max(1, CInt(r / 10))
                                                ' Individuals that are retreating but not yet
                                                ' retreated or killed go to sl1 with weight 2*r.
                                                ' Individuals that are neither retreating nor killed
                                                ' go to cpy with weight (100-morale)*r, so
                                                ' low-morale fighters are more likely to be picked.
                                                If cc.IList(iX2).IRetreated < 1 And cc.IList(iX2).IRetreat > 0 Then
                                                    If cc.IList(iX2).IKilled < 1 Then
                                                        sl1.Add(iX2, 2 * r, 0, 0, 0, 0, 0, True, False)
                                                    End If
                                                Else
                                                    If cc.IList(iX2).IRetreat < 1 And cc.IList(iX2).IKilled < 1 Then
                                                        cpy.Add(iX2, (100 - cc.IList(iX2).IMor) * r, 0, 0, 0, 0, 0, True, False)
                                                    End If
                                                End If
                                            End If

                                        Next iX2

                                        ' Nothing happens unless both lists have entries. After
                                        ' sorting, entry 0 of sl1 is taken, and hqid is reused to
                                        ' hold that individual's index.
                                        If sl1.Counter > -1 And cpy.Counter > -1 Then
                                            sl1.SortHighSpeed()
                                            hqid = sl1.Id(0)
                                            str = sx2 & " killed leadership of our own #" & hqid.ToString & " individual to instill discipline, readiness and morale on troops still fighting: "
                                            ' Experience is halved, then reduced by 10, then
                                            ' floored at 0. Examples: 30 goes to 15 and then 5; 12
                                            ' goes to 6, then -4, then 0.
                                            cc.IList(hqid).IXp /= 2
                                            cc.IList(hqid).IXp -= 10
                                            If 0 > cc.IList(hqid).IXp Then
                                                cc.IList(hqid).IXp = 0
                                            End If
                                            i = 0
                                            ' Each pick is drawn by weight and removed from cpy,
                                            ' so no individual is boosted twice. It gains the
                                            ' column-8 amount in both morale and readiness, each
                                            ' capped at 100. The loop stops adding once cpy is
                                            ' empty.
                                            For j = 1 To combatCharDefDivideNumberOfDivisions
                                                If cpy.Counter > -1 Then
                                                    Value2 = cpy.GetRandomIdbasedOnWeight
                                                    cpy.Remove(Value2)
                                                    If Value2 > -1 Then
                                                        i += 1
                                                        cc.IList(Value2).IMor += combatCharAggAIStart
                                                        cc.IList(Value2).IRdn += combatCharAggAIStart
                                                        If 100 < cc.IList(Value2).IMor Then
                                                            cc.IList(Value2).IMor = 100
                                                        End If
                                                        If 100 < cc.IList(Value2).IRdn Then
                                                            cc.IList(Value2).IRdn = 100
                                                        End If
                                                        If i > 1 Then
                                                            str &= ", "
                                                        End If
                                                        str &= "#" & Value2.ToString
                                                    End If
                                                End If
                                            Next j
                                            ' When no pick succeeded, for example because column 9
                                            ' is 0, the report ends with "none.".
                                            If i > 0 Then
                                                str &= "."
                                            Else
                                                str &= "none."
                                            End If
                                        End If
                                    End If

                                End If
                            End If
                        Next iX

                    End If

                    ' The report key 10000+UnitIndex ties the entry to this individual, and the
                    ' report is filed under the current combat round.
                    If str.Length > 0 Then
                        cc.AddReport(0, sx2 & " effect", str, 10000 + UnitIndex, cc.CombatRound, Nothing)
                    End If
                End If
            Next iX3
        Next UnitIndex

        '
        If cc.CombatRound = 1 AndAlso (game.AIRunning = False And game.Data.RegimeObj(game.Data.Turn).AI = False And cc.dontUseSfx = False) Then
            If charList.Counter > -1 Then
                ' speakerCharId stays -1 when charList is empty, which skips all voice selection.
                speakerCharId = charList.GetRandomIdbasedOnWeight
            End If
            If speakerCharId > -1 Then

                ' Combat type 3 always raises the artillery call.
                If cc.CombatType = 3 Then
                    combatChartDivideByZeroFiresArt = True
                End If

                ' Call ARTYYY
                If cc.CombatNext(1, iX_Tank + 1) <= CInt(iX_Plane / 2) Then
                    combatChartDivideByZeroFiresArt = True
                End If

                ' Call for tank
                If cc.CombatNext(1, iX_Tank + 1) <= CInt(iX_Other / 2) Then
                    combatCharCallForTanks = True
                End If

                ' Both divisors are at least 1 here. A speaker exists only if charList was filled,
                ' and that happens only inside the own-regime branch that increments both
                ' counters.
                aiaggAI = aiaggAI / combatCharDefDividePower
                fuelaggAI = fuelaggAI / areWeOnOffense


                ' An average ammo percentage below a random value from 50 to 85 raises the ammo
                ' call. Example: an average of 60 passes whenever the draw is above 60. Fuel works
                ' the same way.
                If aiaggAI < cc.CombatNext(50, 85) Then
                    combatCharHitAndRunAttackOnCorrectSide = True
                End If

                If fuelaggAI < cc.CombatNext(50, 85) Then
                    combatCharHitAndRunAttackOnBothSides = True
                End If

                ' Half of the time both supply calls are dropped again, so supply lines are not
                ' played every time supplies are low.
                If cc.CombatNext(0, 100) < 50 Then
                    combatCharHitAndRunAttackOnCorrectSide = False
                    combatCharHitAndRunAttackOnBothSides = False
                End If

                ' The concentric call needs the combat's concentric bonus to exceed a random value
                ' from 40 to 120.
                If cc.ConcentricBonus > cc.CombatNext(40, 120) Then
                    combatCharConcentricCall = True
                End If

                If cc.CombatType = 1 Then
                    combatCharProbe = True
                End If

                ' Combat type 11 gets the surprise call and clears both supply calls. Type 3
                ' clears only the fuel call.
                If cc.CombatType = 11 Then
                    combatCharUnitFeatNrCanDisableEnemy = True
                    combatCharHitAndRunAttackOnBothSides = False
                    combatCharHitAndRunAttackOnCorrectSide = False
                End If
                If cc.CombatType = 3 Then
                    combatCharHitAndRunAttackOnBothSides = False
                End If

                ' When both artillery and tank calls are raised, type 3 keeps artillery and every
                ' other type keeps tanks.
                If combatChartDivideByZeroFiresArt And combatCharCallForTanks Then
                    If cc.CombatType = 3 Then
                        combatCharCallForTanks = False
                    Else
                        combatChartDivideByZeroFiresArt = False
                    End If
                End If

                ' Type 13 gives the air recon line unless CombatType2 is 16, and type 5 gives the
                ' airstrike line. These two take priority over every spoken call below.
                If cc.CombatType = 13 And cc.CombatType2 <> 16 Then
                    combatCharUnitFeatNrCanGiveArtillerySupportAfterPanic = True
                End If
                If cc.CombatType = 5 Then
                    combatCharCanCallForCloseAirSupport = True

                End If

                ' Both Random objects are seeded with the speaker's id. The same character
                ' therefore always gets the same voice folder and the same sequence of line
                ' variants.
                Dim SFXspeaker As New Random(speakerCharId)
                Dim sound As String = ""


                '
                Dim Female As Integer = 1
                If speakerCharId > -1 Then
                    ' Column 15 of the character list decides the voice. A value of 2 selects the
                    ' female folders with .ogg files, and anything else selects the default .wav
                    ' folder.
                    Female = Val(game.Data.StringListObj(slotChar).GetData(0, speakerCharId, 15))
                End If
                Dim FemaleVoice As Integer = 1
                Dim FemaleVoiceObj2 As Random
                FemaleVoiceObj2 = New Random(speakerCharId)
                ' Random.Next excludes its upper bound, so the female voice folder is 1 to 4.
                FemaleVoice = FemaleVoiceObj2.Next(1, 5)

                If combatCharUnitFeatNrCanGiveArtillerySupportAfterPanic Then
                    sound = game.AppPath & "sound/air/voiceovers/airrecon.wav"
                ElseIf combatCharCanCallForCloseAirSupport Then
                    sound = game.AppPath & "sound/air/voiceovers/airstrike.wav"
                Else

                    ' Priority order is concentric, ammo, fuel, surprise, fire, tank and then
                    ' general. Variant ranges are 1-2 for concentric and fuel, a fixed 1 for ammo,
                    ' 1-7 for surprise, 1-6 for fire, 1-4 for tank and 1-12 for general.
                    If combatCharConcentricCall Then
                        iX = SFXspeaker.Next(1, 3)
                        If Female = 2 Then
                            sound = game.AppPath & "sound/voiceovers_female" & FemaleVoice.ToString & "/concentric" & iX.ToString & ".ogg"
                        Else
                            sound = game.AppPath & "sound/voiceovers/concentric" & iX.ToString & ".wav"
                        End If
                    ElseIf combatCharHitAndRunAttackOnCorrectSide Then
                        iX = 1
                        If Female = 2 Then
                            sound = game.AppPath & "sound/voiceovers_female" & FemaleVoice.ToString & "/ammo" & iX.ToString & ".ogg"
                        Else
                            sound = game.AppPath & "sound/voiceovers/ammo" & iX.ToString & ".wav"
                        End If
                    ElseIf combatCharHitAndRunAttackOnBothSides Then
                        iX = SFXspeaker.Next(1, 3)
                        If Female = 2 Then
                            sound = game.AppPath & "sound/voiceovers_female" & FemaleVoice.ToString & "/fuel" & iX.ToString & ".ogg"
                        Else
                            sound = game.AppPath & "sound/voiceovers/fuel" & iX.ToString & ".wav"
                        End If
                    ElseIf combatCharUnitFeatNrCanDisableEnemy Then
                        iX = SFXspeaker.Next(1, 8)
                        If Female = 2 Then
                            sound = game.AppPath & "sound/voiceovers_female" & FemaleVoice.ToString & "/surprise" & iX.ToString & ".ogg"
                        Else
                            sound = game.AppPath & "sound/voiceovers/surprise" & iX.ToString & ".wav"
                        End If
                    ElseIf combatChartDivideByZeroFiresArt Then
                        iX = SFXspeaker.Next(1, 7)
                        If Female = 2 Then
                            sound = game.AppPath & "sound/voiceovers_female" & FemaleVoice.ToString & "/fire" & iX.ToString & ".ogg"
                        Else
                            sound = game.AppPath & "sound/voiceovers/fire" & iX.ToString & ".wav"
                        End If
                    ElseIf combatCharCallForTanks Then
                        iX = SFXspeaker.Next(1, 5)
                        If Female = 2 Then
                            sound = game.AppPath & "sound/voiceovers_female" & FemaleVoice.ToString & "/tank" & iX.ToString & ".ogg"
                        Else
                            sound = game.AppPath & "sound/voiceovers/tank" & iX.ToString & ".wav"
                        End If
                    Else
                        iX = SFXspeaker.Next(1, 13)
                        If Female = 2 Then
                            sound = game.AppPath & "sound/voiceovers_female" & FemaleVoice.ToString & "/general" & iX.ToString & ".ogg"
                        Else
                            sound = game.AppPath & "sound/voiceovers/general" & iX.ToString & ".wav"
                        End If
                    End If
                End If


                If sound.Length > 0 Then
                    SoundMod.PlayAWave(sound, game.EditObj, False, 0)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' With air enabled, modifiers 1 to 23 are available, and 17 to 23 are the air entries;
    ''' otherwise only 1 to 16 are available.
    ''' </summary>
    Public Function NumberOfMods() As Integer
        If airEnabled = True Then
            Return 23
        End If

        Return 16
    End Function
    ''' <summary>
    ''' Maps a modifier number to its display name. Numbers outside 1 to 23 reach the end without a
    ''' Return, so the function returns Nothing.
    ''' </summary>
    Public Function GetModName(ByVal nr As Integer) As String
        If nr = 1 Then
            Return "Skill Tank Tactics"
        End If
        If nr = 2 Then
            Return "Skill Gun Tactics"
        End If
        If nr = 3 Then
            Return "Skill Infantry Tactics"
        End If
        If nr = 6 Then
            Return "Skill Offensive Tactics"
        End If
        If nr = 7 Then
            Return "Skill Defensive Tactics"
        End If
        If nr = 8 Then
            Return "Skill Operational Command"
        End If
        If nr = 9 Then
            Return "Skill High Command"
        End If
        If nr = 10 Then
            Return "Posture Combat Bonus"
        End If
        If nr = 11 Then
            Return "Profile Combat Bonus"
        End If
        If nr = 12 Then
            Return "Unit Feat Mod"
        End If
        If nr = 14 Then
            Return "Weapon Matrix Mod"
        End If
        If nr = 15 Then
            Return "Callibre Matrix Mod"
        End If
        If nr = 13 Then
            Return "Skill Deception"
        End If
        If nr = 4 Then
            Return "Skill Escape Artist"
        End If
        If nr = 5 Then
            Return "Skill Demolitions"
        End If


        '
        If nr = 17 Then
            Return "Air Combat Range"
        End If
        If nr = 18 Then
            Return "Dogfight Modifier"
        End If
        If nr = 19 Then
            Return "Skill Air Tactics"
        End If
        If nr = 20 Then
            Return "Skill Air Intercepts"
        End If
        If nr = 21 Then
            Return "Skill Air Offensive"
        End If
        If nr = 22 Then
            Return "Skill Ground Attack"
        End If
        If nr = 23 Then
            Return "Skill Anti-Air Tactics"
        End If
        If nr = 16 Then
            Return "Mines Bonus"
        End If



    End Function
    ''' <summary>
    ''' Returns the percentage of the battle startup penalty that still applies. It starts at 100
    ''' and is reduced by matching feats, and s9 receives the last feat message.
    ''' </summary>
    Public Function IndividualCombatCall_HasNoEarlyCombatRoundPenalties(ByRef cc As CombatClass, ByVal game As GameClass, ByVal attnr As Integer, ByVal defnr As Integer, ByVal isCounterAttack As Boolean, ByRef s9 As String) As Integer
        '
        Dim CombatCharStart As Integer
        Dim CombatCharEnd As Integer
        Dim CombatProtectedSides As Integer
        Dim combatCharAggAIStart As Integer
        Dim combatCharAggAIEnd As Integer
        Dim combatCharDefDividePower As Integer
        Dim combatCharDefDivideStr As String
        Dim combatCharDefDivideNumberOfDivisions As Integer
        Dim combatChartDivideByZeroFiresArt As Integer
        Dim combatCharPostureFront As Integer
        Dim combatCharPostureFlank As Integer
        Dim combatCharPostureArtillery As Integer
        Dim combatCharPostureRetreat As Integer
        Dim combatCharPostureConcentric As Integer

        Dim byrefCombatRound As Integer
        '
        Dim realunr As Integer
        Dim charid As Integer = -1
        Dim hqid As Integer = -1
        Dim regimeid As Integer
        Dim TypeGroup As Integer
        Dim sx2 As String
        Dim [cstr] As String
        '
        Dim combatCharDefensivePosture As Integer
        Dim valueIfModifiedByChar As Integer
        Dim str As String
        '
        Dim iX As Integer
        Dim iX2 As Integer

        TypeGroup = game.Data.SFTypeObj(cc.IList(defnr).ISFType).UnitGroup
        Dim s As String
        Dim testValue As Integer
        Dim Value1 As Integer
        Dim Value2 As Integer
        Dim percentageValue As Integer
        Dim realunr2 As Integer
        '
        '
        realunr = game.Data.UnitObj(cc.IList(attnr).IUnr).Historical
        regimeid = game.Data.RegimeObj(game.Data.UnitObj(cc.IList(attnr).IUnr).Regime).id
        If realunr > -1 Then
            charid = game.Data.HistoricalUnitObj(realunr).ID
        End If

        ' Only the attacker's direct HQ is examined here, not the whole chain.
        Dim hq_HisUnitId As Integer = -1
        If game.Data.UnitObj(cc.IList(attnr).IUnr).HQ > -1 Then
            If game.Data.UnitObj(game.Data.UnitObj(cc.IList(attnr).IUnr).HQ).Historical > -1 Then
                hq_HisUnitId = game.Data.UnitObj(game.Data.UnitObj(cc.IList(attnr).IUnr).HQ).Historical
            End If
        End If

        If hq_HisUnitId > -1 Then
            Dim hq_LeaderName As String = ""
            ' A negative value in historical variable 30 of that HQ makes the function return 0 at
            ' once, before any feat is considered.
            Dim hq_MoraleBonus As Integer = game.Data.HistoricalUnitObj(hq_HisUnitId).GiveHisVarValue(30)

            If hq_MoraleBonus < 0 Then
                Return 0
            End If
        End If



        Dim settings_InitialMorale_PanicSp As Integer = 100
        '
        ' Loop counters
        Dim UnitCounter As Integer
        Dim UnitFeatCounter As Integer

        '
        ' Constatnts
        Dim CombatCharInitialMorale As Integer ' Start range
        Dim CombatCharInitialMoraleEnd As Integer ' End range constant

        Dim featNrToExamine As Integer 'Used for behaviour.txt

        Dim byrefArt As Integer 'ex tanks can fire arty
        Dim CombatCharCanCallForCloseAirSupport As Integer

        Dim CharSettings_GivesRefitToAdjacentUnits As Integer
        Dim CharSettings_InitialMoraleBonus As Integer
        Dim samHQTarget As Integer 'Ex. is the unit the firering unit defending

        ' Pass 1 checks the attacker's feats against the defender, and pass 2 checks the
        ' defender's feats against the attacker. Only pass-1 matches can change the result because
        ' of the AttackingUnit = attnr test below.
        For UnitCounter = 1 To 2

            '
            Dim AttackingUnit As Integer = -1
            Dim animationFx_Target As Integer = -1
            Dim GoalUnit As Integer = -1
            Dim NoOfSufficsiantSharedGoals As Integer = -1
            '
            Dim SomeoneIsTargetingTheSameTile As Integer
            Dim alsoTargetingDefendersLocationCounter As Integer
            Dim AlsoTargetingDefendersLocationFirepower As Integer
            '
            If UnitCounter = 1 Then
                AttackingUnit = attnr
                animationFx_Target = defnr
            End If
            If UnitCounter = 2 Then
                AttackingUnit = defnr
                animationFx_Target = attnr
            End If
            '
            ' Unit feats 
            If IsNothing(cc.IList(AttackingUnit).IunitFeat) = False Then

                For UnitFeatCounter = 0 To cc.IList(AttackingUnit).IunitFeat.Counter

                    If cc.IList(AttackingUnit).IunitFeat.Id(UnitFeatCounter) > 0 Then

                        ' As at round start, the feat counts only while the individual resolved
                        ' from Data1 is not killed, retreated or retreating.
                        If cc.IList(cc.FindISlot(cc.IList(AttackingUnit).IunitFeat.Data1(UnitFeatCounter))).IKilled = 0 And cc.IList(cc.FindISlot(cc.IList(AttackingUnit).IunitFeat.Data1(UnitFeatCounter))).IRetreated = 0 And cc.IList(cc.FindISlot(cc.IList(AttackingUnit).IunitFeat.Data1(UnitFeatCounter))).IRetreat = 0 Then
                            '
                            sx2 = game.Data.StringListObj(slotUnitFeats).GetData(0, cc.IList(AttackingUnit).IunitFeat.Id(UnitFeatCounter), 2)

                            ' In this hook the behaviour row must have column 5 equal to 5. Column
                            ' 6 is -1 for any target, or otherwise the unit group the opponent
                            ' must belong to.
                            For iX = 0 To game.Data.StringListObj(slotBehaviour).Length
                                CombatCharInitialMorale = Val(game.Data.StringListObj(slotBehaviour).Data(iX, 0))
                                featNrToExamine = Val(game.Data.StringListObj(slotBehaviour).Data(iX, 1))
                                '
                                If featNrToExamine = cc.IList(AttackingUnit).IunitFeat.Id(UnitFeatCounter) Then
                                    combatCharPostureFront = Val(game.Data.StringListObj(slotBehaviour).Data(iX, 3))
                                    combatCharPostureFlank = Val(game.Data.StringListObj(slotBehaviour).Data(iX, 4))
                                    combatCharPostureArtillery = Val(game.Data.StringListObj(slotBehaviour).Data(iX, 5))
                                    combatCharPostureRetreat = Val(game.Data.StringListObj(slotBehaviour).Data(iX, 6))
                                    combatCharPostureConcentric = Val(game.Data.StringListObj(slotBehaviour).Data(iX, 7))
                                    combatCharDefDivideStr = game.Data.StringListObj(slotBehaviour).Data(iX, combatChartDivideByZeroFiresArt)
                                    combatCharDefDivideNumberOfDivisions = Val(game.Data.StringListObj(slotBehaviour).Data(iX, 8))
                                    combatCharDefDividePower = Val(game.Data.StringListObj(slotBehaviour).Data(iX, 9))

                                    Dim isCharFeatActiveInThisCombatRound As Boolean = False
                                    ' Posture range
                                    If cc.CombatType = 1 And combatCharPostureFront = 1 Then
                                        isCharFeatActiveInThisCombatRound = True
                                    End If
                                    If cc.CombatType = 3 And combatCharPostureFlank = 1 Then
                                        isCharFeatActiveInThisCombatRound = True
                                    End If
                                    If combatCharPostureFlank = 1 And cc.game.Data.SFTypeObj(cc.IList(AttackingUnit).ISFType).ArtRange > 0 Then
                                        isCharFeatActiveInThisCombatRound = True
                                    End If
                                    ' Check if char skill is useful
                                    If combatCharPostureArtillery <> 5 Then
                                        isCharFeatActiveInThisCombatRound = False
                                    End If
                                    ' is it engageing us?
                                    If combatCharPostureRetreat > -1 And combatCharPostureRetreat <> game.Data.SFTypeObj(cc.IList(animationFx_Target).ISFType).UnitGroup Then
                                        isCharFeatActiveInThisCombatRound = False
                                    End If

                                    If isCharFeatActiveInThisCombatRound = True Then

                                        ' Effect code 1 cuts the remaining penalty by the column-7
                                        ' percentage. Several matches compound: 100 minus 20% is
                                        ' 80, and 80 minus 20% is 64.
                                        If CombatCharInitialMorale = 1 AndAlso AttackingUnit = attnr Then
                                            settings_InitialMorale_PanicSp -= CInt(settings_InitialMorale_PanicSp * combatCharPostureConcentric / 100)

                                            s9 = sx2 & " diminished battle startup penalty with " & combatCharPostureConcentric.ToString & "%."
                                        End If

                                        ' 
                                    End If
                                End If
                            Next iX

                        End If

                    End If
                Next UnitFeatCounter


            End If
        Next UnitCounter

        Return settings_InitialMorale_PanicSp


    End Function
    ''' <summary>
    ''' Returns 1 when the unit's operational commander prevents panic, and 0 otherwise. hisnr keeps
    ''' the original unit number because unr is reused for the HQ.
    ''' </summary>
    Public Function UnitCombatCall_AvoidPanic(ByRef cc As CombatClass, ByVal game As GameClass, ByVal unr As Integer, ByRef s9 As String) As Integer


        Dim realunr As Integer
        Dim charid As Integer = -1
        Dim charid_QM As Integer = -1
        Dim regimeid As Integer
        '
        Dim HQ_RealUnr As Integer
        Dim hqid As Integer = -1

        '
        ' skills used in this combat
        Dim skillnr1 As Integer
        '
        Dim RetVal As Integer
        Dim hisnr As Integer = unr
        '
        realunr = game.Data.UnitObj(unr).Historical
        regimeid = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).id
        '

        '
        If realunr > -1 Then
            charid = game.Data.HistoricalUnitObj(realunr).ID
        End If
        ' Only the direct HQ counts, and it must be an HQ whose historical type is 5 or more.
        unr = game.Data.UnitObj(unr).HQ
        If unr > -1 Then
            HQ_RealUnr = game.Data.UnitObj(unr).Historical
            If game.Data.UnitObj(unr).IsHQ = True AndAlso game.Data.HistoricalUnitObj(HQ_RealUnr).Type >= 5 Then
                hqid = game.Data.HistoricalUnitObj(HQ_RealUnr).ID
            End If
        End If

        ' 
        If hqid > 0 Then
            ' GetData2 looks up a row by matching hqid; the character id found there is parsed
            ' with Val, so a missing entry yields 0.
            charid_QM = Val(game.Data.StringListObj(slotChar).GetData2(6, 3, 7, hqid, 0))
            If charid_QM > 0 Then


                ' The unit's HQ power must beat a random draw from 0 to 100. Skill 16 must then
                ' roll 100 or more for the panic to be avoided.
                If game.HandyFunctionsObj.Gethqpow(hisnr, False) > cc.CombatNext(0, 100) Then
                    skillnr1 = CachedSkillRoll(cc, game, charid_QM, 16)
                    If skillnr1 >= 100 Then
                        s9 = "Operational Commander managed to avoid the unit panicking by succesfull Against the Odds roll."
                        Return 1
                    End If
                End If
            End If
        End If

        Return 0

    End Function
    ''' <summary>
    ''' Returns the loss percentage at which the unit retreats in order. The value can only be
    ''' lowered here; otherwise leaveAt comes back unchanged.
    ''' </summary>
    Public Function UnitOrderlyRetreat_leaveAt(ByRef cc As CombatClass, ByVal game As GameClass, ByVal unr As Integer, ByVal leaveAt As Integer, ByRef s9 As String) As Integer


        Dim realunr As Integer
        Dim charid As Integer = -1
        Dim charid_QM As Integer = -1
        Dim regimeid As Integer
        '
        Dim HQ_RealUnr As Integer
        Dim hqid As Integer = -1
        '

        Dim RetVal As Integer
        Dim hisnr As Integer = unr
        '
        realunr = game.Data.UnitObj(unr).Historical
        regimeid = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).id
        '

        '
        If realunr > -1 Then
            charid = game.Data.HistoricalUnitObj(realunr).ID
        End If
        unr = game.Data.UnitObj(unr).HQ
        If unr > -1 Then
            HQ_RealUnr = game.Data.UnitObj(unr).Historical
            If game.Data.UnitObj(unr).IsHQ = True AndAlso game.Data.HistoricalUnitObj(HQ_RealUnr).Type >= 5 Then
                hqid = game.Data.HistoricalUnitObj(HQ_RealUnr).ID
            End If
        End If

        ' 
        If hqid > 0 Then
            charid_QM = Val(game.Data.StringListObj(slotChar).GetData2(6, 3, 7, hqid, 0))
            If charid_QM > 0 AndAlso game.HandyFunctionsObj.Gethqpow(hisnr, False) > cc.CombatNext(0, 100) Then
                ' Column 13 of the commander's character row gives a faction entry, and column 17
                ' of that faction row is the modifier. It is read only when the faction list is at
                ' least 17 wide.
                Dim CAT As Integer = Val(game.Data.StringListObj(slotChar).GetData(0, charid_QM, 13))
                If CAT > 0 Then
                    Dim admodifier As Integer = 0
                    If game.Data.StringListObj(slotFaction).Width >= 17 Then
                        admodifier = Val(game.Data.StringListObj(slotFaction).GetData(0, CAT, 17))
                    End If
                    If admodifier > 0 Then
                        ' The new threshold is the smaller of leaveAt and 50-10*modifier, and the
                        ' message shows the larger of leaveAt and 50+10*modifier. Example: leaveAt
                        ' 60 and modifier 2 return 30, while the message says 70%.
                        Dim x1 As Integer = Math.Max(leaveAt, 50 + 10 * admodifier)
                        leaveAt = Math.Min(leaveAt, 50 - 10 * admodifier)
                        s9 = "Operational Commander increased orderly retreat% to " & x1.ToString & "% losses."
                        Return leaveAt
                    End If
                End If
            End If
        End If

        Return leaveAt

    End Function
    ''' <summary>
    ''' Returns the extra air bridge bonus from the unit's operational commander. The same HQ,
    ''' character and HQ power checks as in UnitCombatCall_AvoidPanic apply.
    ''' </summary>
    Public Function UnitAirBridgeBonus(ByRef cc As CombatClass, ByVal game As GameClass, ByVal unr As Integer) As Integer


        Dim realunr As Integer
        Dim charid As Integer = -1
        Dim charid_QM As Integer = -1
        Dim regimeid As Integer
        '
        Dim HQ_RealUnr As Integer
        Dim hqid As Integer = -1
        Dim skillnr1 As Integer
        '
        Dim RetVal As Integer
        Dim hisnr As Integer = unr
        '
        realunr = game.Data.UnitObj(unr).Historical
        regimeid = game.Data.RegimeObj(game.Data.UnitObj(unr).Regime).id
        '

        '
        If realunr > -1 Then
            charid = game.Data.HistoricalUnitObj(realunr).ID
        End If
        unr = game.Data.UnitObj(unr).HQ
        If unr > -1 Then
            HQ_RealUnr = game.Data.UnitObj(unr).Historical
            If game.Data.UnitObj(unr).IsHQ = True AndAlso game.Data.HistoricalUnitObj(HQ_RealUnr).Type >= 5 Then
                hqid = game.Data.HistoricalUnitObj(HQ_RealUnr).ID
            End If
        End If

        ' 
        If hqid > 0 Then
            charid_QM = Val(game.Data.StringListObj(slotChar).GetData2(6, 3, 7, hqid, 0))
            If charid_QM > 0 Then
                If game.HandyFunctionsObj.Gethqpow(hisnr, False) > cc.CombatNext(0, 100) Then
                    ' Only the part of the skill 55 roll above 100 counts: a roll of 130 returns
                    ' 30, and a roll of 100 or less returns 0.
                    skillnr1 = CachedSkillRoll(cc, game, charid_QM, 55)
                    If skillnr1 > 100 Then
                        Return skillnr1 - 100
                    End If
                End If
            End If
        End If
        Return 0

    End Function

End Class
