' Runs the turn's supply, readiness and Ap update for the regime whose turn it is, plus two
' standalone helpers. ApToSf either hands off to ApToSf_SimplifiedSupplyRules or runs the standard
' rules. Both paths work the same way: first they sum each unit's supply need and draw supply from
' the unit, or from the unit indexed by OnBoard, while adjusting each SF's Rdn. A second loop then
' sets Ap from the Rdn and SupplyConsume just written, and clears SetAPToZero, before
' MaximumHQSuppliesRule trims stored Supply. GainApReserveRules builds or clears apReserve for one
' regime's units, and AutoReinforce_UnitWillGive looks up a matching SF inside a unit.
Imports System.Math
Imports System

Partial Public Class ProcessingClass

    ''' <summary>
    ''' For each unit of regNr, a unit that moved loses its whole apReserve. A unit that stayed adds
    ''' RuleVar(472), capped at RuleVar(473), and the result is then scaled by the unit's
    ''' GetLowestAp: at 0 or below the reserve is wiped, at 50 or below it is multiplied by
    ''' hitNr/50, and above 50 the capped value stands.
    ''' </summary>
    Public Sub GainApReserveRules(ByVal regNr As Integer)
        Dim i As Integer
        Dim hitNr As Integer
        If game.Data.RuleVar(472) < 1 Then Exit Sub
        If game.Data.Product < 6 Then Exit Sub
        For i = 0 To game.Data.UnitCounter
            ' Matches on GetRegime of the unit's Regime rather than on the raw Regime value.
            If game.HandyFunctionsObj.GetRegime(game.Data.UnitObj(i).Regime) = regNr Then
                If game.Data.UnitObj(i).DidMove Then
                    game.Data.UnitObj(i).apReserve = 0
                Else
                    game.Data.UnitObj(i).apReserve += CInt(game.Data.RuleVar(472))
                    If game.Data.UnitObj(i).apReserve > CInt(game.Data.RuleVar(473)) Then
                        game.Data.UnitObj(i).apReserve = game.Data.RuleVar(473)
                    End If
                    hitNr = game.HandyFunctionsObj.GetLowestAp(i, False)
                    If hitNr <= 0 Then
                        game.Data.UnitObj(i).apReserve = 0
                    ElseIf hitNr <= 50 Then
                        ' Example: reserve 20, gain 10 and cap 30 give 30; a lowest Ap of 25 then
                        ' leaves 30*25/50 = 15.
                        game.Data.UnitObj(i).apReserve = game.Data.UnitObj(i).apReserve * hitNr / 50
                    End If
                End If
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Simplified supply rules, reached from ApToSf when RuleVar(434) &gt; 0. Runs in passes over
    ''' the units of game.Data.Turn: an optional defensive-line reset, then a supply/readiness/vigor
    ''' pass that also spends Supply, then an Ap pass that reads the Rdn and SupplyConsume just
    ''' written, then an optional fire-brigade Ap cut, and finally the HQ supply cap. The passes
    ''' must stay in this order, since each reads what the one before wrote.
    ''' </summary>
    Public Sub ApToSf_SimplifiedSupplyRules()
        Dim nr, k As Integer
        Dim nr2 As Integer
        Dim reqR As Single
        Dim reqS As Integer
        Dim typ As Integer
        Dim q As Integer
        Dim add As Integer
        Dim supply As Integer
        ' Becomes the Qty-weighted mean of reqR over the unit's SFs; 1 means every SF got at least
        ' its base need.
        Dim readiness As Single = 0
        Dim unsupp As Single
        Dim readinessBoost As Integer
        Dim supplyLevel As Single
        ' Fraction from 0 to 1 of the wanted draw that the unit's stock can cover; the same
        ' fraction applies to every SF of the unit.
        Dim suppliedSfPercent As Single
        Dim eP As Integer
        Dim totalActionCost As Integer
        Dim readinessCap2 As Integer
        Dim applyExperience As Integer

        ' Runs ahead of the supply pass, for own units with PreDef <= -1 whose defLineModeHisID is
        ' not -2.
        If game.Data.RuleVar(711) > 0 Then  'fire-brigade defensive lines reset
            For nr = game.Data.UnitCounter To 0 Step -1
                If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.UnitObj(nr).PreDef <= -1 Then
                    If game.Data.UnitObj(nr).defLineModeHisID <> -2 Then
                        game.HandyFunctionsObj.DefensiveLinesAssureRules(nr, True)
                    End If
                End If
            Next nr
        End If

        If game.Data.UnitCounter > -1 Then  ' Set max. readiness level and reduce for exhaustion
            For nr = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.UnitObj(nr).PreDef <= -1 Then
                    ' Cleared each turn for every own unit with PreDef <= -1, even when
                    ' RuleVar(333) or UnitIsGiven skips the supply work below.
                    game.Data.UnitObj(nr).breakContactFireDone = False
                    ' When RuleVar(333) is nonzero or the unit is UnitIsGiven, the supply work is
                    ' skipped and the Else branch sets SupplyConsume to 100.
                    If game.Data.RuleVar(333) = 0 And Not game.Data.UnitObj(nr).UnitIsGiven Then
                        game.Data.UnitObj(nr).LastAP = -1
                        totalActionCost = 0
                        supply = 0
                        ' First pass: Rdn and Ap are clamped at 0, supply sums BasicSupplyNeed*Qty
                        ' as the base need, and totalActionCost sums SFSupplyUse as the amount the
                        ' SFs want to draw.
                        If game.Data.UnitObj(nr).SFCount > -1 Then              ' Calculate total supply need
                            For k = 0 To game.Data.UnitObj(nr).SFCount
                                nr2 = game.Data.UnitObj(nr).SFList(k)
                                If 0 > game.Data.SFObj(nr2).Rdn Then game.Data.SFObj(nr2).Rdn = 0
                                If 0 > game.Data.SFObj(nr2).Ap Then game.Data.SFObj(nr2).Ap = 0
                                typ = game.Data.SFObj(nr2).Type
                                q = game.Data.SFObj(nr2).Qty
                                supply += game.Data.SFTypeObj(typ).BasicSupplyNeed * q
                                ' Keeps the need at 1 or more when a type has a positive
                                ' BasicSupplyNeed but the running sum is still 0, e.g. need 3 with
                                ' Qty 0.
                                If game.Data.SFTypeObj(typ).BasicSupplyNeed > 0 And supply = 0 Then supply = 1
                                add = game.HandyFunctionsObj.SFSupplyUse(nr2)
                                totalActionCost += add
                            Next k
                            ' Calculate supplied ratio in unit
                            If game.Data.UnitObj(nr).OnBoard = -1 Then
                                ' Example: totalActionCost 200 against Supply 50 gives 0.25; once
                                ' Supply covers the cost the fraction is 1.
                                If totalActionCost > game.Data.UnitObj(nr).Supply Then
                                    suppliedSfPercent = game.Data.UnitObj(nr).Supply / totalActionCost
                                Else
                                    suppliedSfPercent = 1
                                End If
                                If totalActionCost > supply Then
                                    If supply < game.Data.UnitObj(nr).Supply Then
                                        unsupp = (game.Data.UnitObj(nr).Supply - supply) / (totalActionCost - supply)
                                        If unsupp > 1 Then unsupp = 1
                                    Else
                                        unsupp = 0
                                    End If
                                Else
                                    unsupp = 1
                                End If
                            Else
                                ' Same computation, but the stock read is Supply of the unit
                                ' indexed by OnBoard, so a unit that is on board draws from that
                                ' unit.
                                If totalActionCost > game.Data.UnitObj(game.Data.UnitObj(nr).OnBoard).Supply Then
                                    suppliedSfPercent = game.Data.UnitObj(game.Data.UnitObj(nr).OnBoard).Supply / totalActionCost
                                Else
                                    suppliedSfPercent = 1
                                End If
                                If totalActionCost > supply Then
                                    If supply < game.Data.UnitObj(game.Data.UnitObj(nr).OnBoard).Supply Then
                                        unsupp = (game.Data.UnitObj(game.Data.UnitObj(nr).OnBoard).Supply - supply) / (totalActionCost - supply)
                                        If unsupp > 1 Then unsupp = 1
                                    Else
                                        unsupp = 0
                                    End If
                                Else
                                    unsupp = 1
                                End If
                            End If
                        End If
                        ' Calculate actual readiness level
                        Dim applyExcMod As Integer
                        Dim vigorMod As Integer
                        Dim noOfNonVigorMovingSfs As Integer
                        Dim actualSfSupplyLevel As Integer
                        Dim sfAp As Integer
                        Dim noOfSfs As Integer
                        noOfSfs = 0
                        noOfNonVigorMovingSfs = 0
                        readiness = 0
                        ' Second pass, per SF: the draw is SFSupplyUse scaled by suppliedSfPercent
                        ' and truncated by Int, and reqR is that draw over the SF's base need,
                        ' capped at 1.
                        If game.Data.UnitObj(nr).SFCount > -1 Then
                            For k = 0 To game.Data.UnitObj(nr).SFCount
                                nr2 = game.Data.UnitObj(nr).SFList(k)
                                typ = game.Data.SFObj(nr2).Type
                                q = game.Data.SFObj(nr2).Qty
                                add = game.HandyFunctionsObj.SFSupplyUse(nr2)
                                sfAp = add
                                reqS = game.Data.SFTypeObj(typ).BasicSupplyNeed * q
                                If game.Data.SFTypeObj(typ).BasicSupplyNeed > 0 And reqS = 0 Then reqS = 1
                                supplyLevel = suppliedSfPercent
                                ' Example: SFSupplyUse 40 at suppliedSfPercent 0.25 gives a draw
                                ' of 10; with reqS 20 that makes reqR 0.5.
                                actualSfSupplyLevel = Int(sfAp * supplyLevel)
                                If actualSfSupplyLevel >= reqS Then reqR = 1 Else reqR = actualSfSupplyLevel / reqS
                                noOfSfs += q
                                noOfNonVigorMovingSfs += actualSfSupplyLevel
                                readiness += q * reqR
                                eP = game.Data.SFObj(nr2).Rdn
                                ' Rdn moves linearly with the distance of reqR from 0.5: above 0.5
                                ' it gains up to RuleVar(59), below 0.5 it loses up to
                                ' RuleVar(61), and at exactly 0.5 it is unchanged. Example:
                                ' RuleVar(59)=10 and reqR 1 give Floor(10*2*0.5)=10 gained;
                                ' RuleVar(61)=8 and reqR 0.25 give Floor(8*2*0.25)=4 lost.
                                If reqR > 0.5 Then
                                    readinessBoost = Floor(game.Data.RuleVar(59) * 2 * (reqR - 0.5))
                                    game.Data.SFObj(nr2).Rdn += readinessBoost
                                ElseIf reqR < 0.5 Then
                                    readinessBoost = Floor(game.Data.RuleVar(61) * 2 * (0.5 - reqR))
                                    game.Data.SFObj(nr2).Rdn -= readinessBoost
                                End If
                                ' RuleVar(60) sets the lowest Rdn; any upper limit comes later
                                ' from the vigor cap and MaxReadinessRule.
                                If game.Data.SFObj(nr2).Rdn < game.Data.RuleVar(60) Then game.Data.SFObj(nr2).Rdn = game.Data.RuleVar(60)
                                ' Vigor rules apply only when RuleVar(399) is positive. A unit
                                ' that moved, or attacked with offensiveCombat > 0, loses
                                ' RuleVar(398) Vigor on each SF, with a floor of 1; any other unit
                                ' regains Vigor in the Else branch.
                                If game.Data.RuleVar(399) > 0 Then
                                    If (game.Data.UnitObj(nr).DidAttack And game.Data.UnitObj(nr).offensiveCombat > 0) Or game.Data.UnitObj(nr).DidMove Then
                                        readinessBoost = game.Data.RuleVar(398)
                                        game.Data.SFObj(nr2).Vigor -= readinessBoost
                                        If game.Data.SFObj(nr2).Vigor < 1 Then game.Data.SFObj(nr2).Vigor = 1
                                    Else
                                        Dim hostileZocFound As Integer = 0
                                        Dim x As Integer
                                        Dim maxVigorPoints As Integer = 100
                                        If game.Data.UnitObj(nr).X > -1 Then
                                            For x = 0 To game.Data.RegimeCounter
                                                If x <> game.Data.Turn Then
                                                    ' Any regime other than the current one with ZocPts
                                                    ' on the unit's hex (looked up in map 0) counts as
                                                    ' hostile presence.
                                                    If game.Data.MapObj(0).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).ZocPts(x) > 0 Then
                                                        hostileZocFound = 1
                                                    End If
                                                End If
                                            Next
                                        End If
                                        ' AI regimes ignore hostile ZOC, so they always get the
                                        ' first 1.5 factor below.
                                        If game.Data.RegimeObj(game.Data.Turn).AI Then hostileZocFound = 0
                                        If hostileZocFound = 0 Then
                                            ' maxVigorPoints is an Integer, so each factor rounds:
                                            ' 100 becomes 150, then 225, then 338 (337.5 rounds to
                                            ' even) when all three factors apply.
                                            maxVigorPoints *= 1.5
                                        End If
                                        If CInt(Val(game.Data.RuleVar(393))) = 1 Then
                                            maxVigorPoints *= 1.5
                                        End If
                                        If game.Data.RegimeObj(game.Data.Turn).AI Then
                                            maxVigorPoints *= 1.5
                                        End If
                                        ' For a human regime whose unit saw defensiveCombat, the
                                        ' cap is scaled twice by Rdn. Example: Rdn 60 turns 150
                                        ' into 150*Min(50,30)/100 = 45, then 45*0.6 = 27.
                                        If game.Data.UnitObj(nr).defensiveCombat > 0 And Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                            maxVigorPoints *= Min(50, Min(100, game.Data.SFObj(nr2).Rdn) / 2) / 100
                                            maxVigorPoints *= Min(100, game.Data.SFObj(nr2).Rdn) / 100
                                            If maxVigorPoints < 0 Then maxVigorPoints = 0
                                        End If
                                        ' 1. Default: SfVigorRegGain
                                        vigorMod = maxVigorPoints * game.Data.RuleVar(399) / 100
                                        ' 3. Non-AI only: Vigor move rate MOD depedent on readiness
                                        If Not game.Data.RegimeObj(game.Data.Turn).AI Then
                                            ' vigorMod starts as maxVigorPoints*RuleVar(399)/100,
                                            ' e.g. 150 at 20 gives 30. A human regime's SF then
                                            ' scales it by current Vigor, with Vigor below 20
                                            ' treated as 20, so Vigor 50 gives
                                            ' Ceiling(30*50/100)=15.
                                            vigorMod = Ceiling(vigorMod * Max(20, game.Data.SFObj(nr2).Vigor) / 100)
                                        End If
                                        game.Data.SFObj(nr2).Vigor += vigorMod
                                        If game.Data.SFObj(nr2).Vigor > 100 Then game.Data.SFObj(nr2).Vigor = 100
                                    End If
                                End If
                                ' Readiness cap due to vigor
                                readinessCap2 = 100
                                If game.Data.RuleVar(399) > 0 Then
                                    ' Rdn cap from Vigor as Ceiling(Sqrt(Vigor)*10): Vigor 25 caps
                                    ' Rdn at 50, Vigor 64 at 80, Vigor 100 at 100.
                                    readinessCap2 = Ceiling(Sqrt(game.Data.SFObj(nr2).Vigor) * 10)
                                    If readinessCap2 > 100 Then readinessCap2 = 100
                                End If
                                ' Applied after the supply gain, so low Vigor can pull Rdn down
                                ' even when the SF was fully supplied.
                                If game.Data.SFObj(nr2).Rdn > readinessCap2 Then game.Data.SFObj(nr2).Rdn = readinessCap2
                                ' Unless RuleVar(814) is 1 or more, each SF's truncated draw is
                                ' subtracted from the same stock that suppliedSfPercent was
                                ' computed from.
                                If game.Data.RuleVar(814) < 1 Then
                                    If game.Data.UnitObj(nr).OnBoard = -1 Then
                                        game.Data.UnitObj(nr).Supply -= actualSfSupplyLevel
                                    Else
                                        game.Data.UnitObj(game.Data.UnitObj(nr).OnBoard).Supply -= actualSfSupplyLevel
                                    End If
                                End If
                            Next k
                            ' SupplyConsume carries over between turns here. When the mean reqR is
                            ' below 1 it drops by RuleVar(437) times the shortfall, and at full
                            ' supply it rises by twice RuleVar(437), staying within 0..100.
                            ' Example: RuleVar(437)=10 and a mean of 0.6 lower it by 4.
                            If noOfSfs > 0 Then
                                readiness /= noOfSfs
                                If readiness < 1 Then
                                    applyExcMod = game.Data.RuleVar(437) * (1 - readiness)
                                    game.Data.UnitObj(nr).SupplyConsume -= applyExcMod
                                    If game.Data.UnitObj(nr).SupplyConsume < 0 Then game.Data.UnitObj(nr).SupplyConsume = 0
                                Else
                                    applyExcMod = game.Data.RuleVar(437) * 2
                                    game.Data.UnitObj(nr).SupplyConsume += applyExcMod
                                    If game.Data.UnitObj(nr).SupplyConsume > 100 Then game.Data.UnitObj(nr).SupplyConsume = 100
                                End If
                            Else
                                ' A unit whose SFs total Qty 0 gets SupplyConsume 0, which zeroes
                                ' its SFs' Ap in the next pass.
                                game.Data.UnitObj(nr).SupplyConsume = 0
                            End If
                            ' Limit readiness level due to ReadinessLevel or HistSoldType or Historical
                            MaxReadinessRule(nr)
                        End If
                    Else
                        ' Skipped units keep SupplyConsume 100, so the Ap pass applies no supply
                        ' scaling to them.
                        game.Data.UnitObj(nr).SupplyConsume = 100
                    End If
                End If
            Next nr
        End If
        ' Ap pass over own units that are not UnitIsGiven, with no PreDef check. It must follow
        ' the supply pass because it reads the Rdn and SupplyConsume written there.
        If game.Data.UnitCounter > -1 Then  ' Set Sf readiness level
            For nr = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(nr).Regime = game.Data.Turn And Not game.Data.UnitObj(nr).UnitIsGiven Then
                    If game.Data.UnitObj(nr).SFCount > -1 Then
                        For k = 0 To game.Data.UnitObj(nr).SFCount
                            nr2 = game.Data.UnitObj(nr).SFList(k)
                            game.Data.SFObj(nr2).Ap = 50
                            ' Reduce AP for exhaustion
                            game.Data.SFObj(nr2).Ap += Floor(game.Data.SFObj(nr2).Rdn * 0.5)
                            ' Ap = (50 + Floor(Rdn/2)) scaled by SupplyConsume/100, capped at 100,
                            ' then multiplied by the type's ApMod. Example: Rdn 80 and
                            ' SupplyConsume 50 give (50+40)*0.5 = 45.
                            game.Data.SFObj(nr2).Ap = Floor(game.Data.SFObj(nr2).Ap * game.Data.UnitObj(nr).SupplyConsume / 100)
                            If game.Data.SFObj(nr2).Ap > 100 Then game.Data.SFObj(nr2).Ap = 100
                            game.Data.SFObj(nr2).Ap = game.Data.SFObj(nr2).Ap * game.Data.SFTypeObj(game.Data.SFObj(nr2).Type).ApMod
                            ' getSfEPGrowth accounts for AP level
                            applyExperience = game.HandyFunctionsObj.GetSfEPGrowth(nr2)
                            ' EP grows by GetSfEPGrowth scaled by Ap/100 and is then capped at
                            ' that growth times RuleVar(42). Example: growth 4 at Ap 50 adds 2;
                            ' with RuleVar(42)=10, EP cannot exceed 40.
                            game.Data.SFObj(nr2).EP = game.Data.SFObj(nr2).EP + applyExperience * (game.Data.SFObj(nr2).Ap / 100)
                            If applyExperience * game.Data.RuleVar(42) < game.Data.SFObj(nr2).EP Then game.Data.SFObj(nr2).EP = applyExperience * game.Data.RuleVar(42)
                            If game.Data.UnitObj(nr).X >= 0 Then
                                ' SFs of Theater 1, or any SF on a sea hex, get at least
                                ' RuleVar(44) Ap; this runs after the supply scaling, so it can
                                ' raise Ap.
                                If game.Data.SFTypeObj(game.Data.SFObj(nr2).Type).Theater = 1 Or game.Data.LandscapeTypeObj(game.Data.MapObj(game.Data.UnitObj(nr).Map).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea Then
                                    If game.Data.RuleVar(44) > game.Data.SFObj(nr2).Ap Then game.Data.SFObj(nr2).Ap = game.Data.RuleVar(44)
                                End If
                            End If
                            ' SetAPToZero overrides everything above, including the RuleVar(44)
                            ' minimum.
                            If game.Data.UnitObj(nr).SetAPToZero = 1 Then
                                game.Data.SFObj(nr2).Ap = 0
                            End If
                        Next k
                    End If
                End If
                ' Cleared for every unit whatever its regime, so the flag lasts for one pass only.
                game.Data.UnitObj(nr).SetAPToZero = 0
            Next nr
        End If

        ' Runs after the Ap pass so that the cut applies to the final Ap: each SF of a unit in
        ' FireBrigadeMode keeps about two thirds of it.
        If game.Data.RuleVar(714) > 0 Then  'fire-brigade mode readiness reduction, do always after readiness calculation
            For nr = game.Data.UnitCounter To 0 Step -1
                If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.UnitObj(nr).PreDef <= -1 Then
                    If game.Data.UnitObj(nr).FireBrigadeMode > 0 Then
                        For k = 0 To game.Data.UnitObj(nr).SFCount
                            nr2 = game.Data.UnitObj(nr).SFList(k)
                            game.Data.SFObj(nr2).Ap = game.Data.SFObj(nr2).Ap * 0.66
                        Next
                    End If
                End If
            Next nr
        End If

        ' Trims stored Supply after all of this turn's draws.
        MaximumHQSuppliesRule()
    End Sub

    ''' <summary>
    ''' Entry point. With RuleVar(434) &gt; 0 it runs the simplified rules and returns. Otherwise
    ''' the standard rules apply: reqR measures the shortfall (0 means fully supplied), Rdn is cut
    ''' by a percentage, only fully supplied SFs regain Rdn, and Ap is the average of Rdn and
    ''' SupplyConsume.
    ''' </summary>
    Public Sub ApToSf()
        ' Distribute supplies to units
        Dim nr, k As Integer
        Dim nr2 As Integer
        Dim req As Integer
        Dim ppl As Integer
        Dim used As Single
        Dim unsupp As Single
        Dim typ As Integer
        Dim q As Integer
        Dim add As Integer
        Dim supply As Integer
        Dim shareR As Single
        Dim reqR As Single
        Dim prov As Integer
        Dim readinessBoost As Integer
        Dim infraAgression As Integer
        Dim eP As Integer
        Dim applyExperience As Integer

        If game.Data.RuleVar(434) > 0 Then
            ApToSf_SimplifiedSupplyRules()
            Exit Sub
        End If

        If game.Data.UnitCounter > -1 Then
            For nr = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(nr).Regime = game.Data.Turn And game.Data.UnitObj(nr).PreDef <= -1 Then
                    If game.Data.RuleVar(333) = 0 And Not game.Data.UnitObj(nr).UnitIsGiven Then
                        game.Data.UnitObj(nr).LastAP = -1
                        supply = 0
                        prov = 0
                        If game.Data.UnitObj(nr).SFCount > -1 Then              ' Calculate total supply need
                            For k = 0 To game.Data.UnitObj(nr).SFCount
                                nr2 = game.Data.UnitObj(nr).SFList(k)
                                If 0 > game.Data.SFObj(nr2).Rdn Then game.Data.SFObj(nr2).Rdn = 0
                                If 0 > game.Data.SFObj(nr2).Ap Then game.Data.SFObj(nr2).Ap = 0
                                typ = game.Data.SFObj(nr2).Type
                                q = game.Data.SFObj(nr2).Qty
                                ' prov is half of BasicSupplyNeed*Qty, stored as an Integer so
                                ' that halves round: need 3 with Qty 1 gives 1.5, kept as 2.
                                ' supply sums SFSupplyUse as the wanted draw.
                                prov = prov + game.Data.SFTypeObj(typ).BasicSupplyNeed / 2 * q
                                If game.Data.SFTypeObj(typ).BasicSupplyNeed > 0 And prov = 0 Then prov = 1
                                add = game.HandyFunctionsObj.SFSupplyUse(nr2)
                                supply += add
                            Next k
                            ' Calculate supplied ratio in unit
                            If game.Data.UnitObj(nr).OnBoard = -1 Then
                                ' used is the fraction of the wanted draw the stock can cover,
                                ' e.g. Supply 30 against supply 120 gives 0.25.
                                If supply > game.Data.UnitObj(nr).Supply Then
                                    used = game.Data.UnitObj(nr).Supply / supply
                                Else
                                    used = 1
                                End If
                                ' unsupp is the stock left after base need divided by the demand
                                ' above base need, capped at 1; it later scales the Rdn gain of
                                ' fully supplied SFs. Example: Supply 80, prov 20 and supply 140
                                ' give (80-20)/(140-20) = 0.5. When demand does not exceed base
                                ' need, it is 1.
                                If supply > prov Then
                                    If prov < game.Data.UnitObj(nr).Supply Then
                                        unsupp = (game.Data.UnitObj(nr).Supply - prov) / (supply - prov)
                                        If unsupp > 1 Then unsupp = 1
                                    Else
                                        unsupp = 0
                                    End If
                                Else
                                    unsupp = 1
                                End If
                            Else
                                ' Same as above, reading Supply from the unit indexed by OnBoard.
                                If supply > game.Data.UnitObj(game.Data.UnitObj(nr).OnBoard).Supply Then
                                    used = game.Data.UnitObj(game.Data.UnitObj(nr).OnBoard).Supply / supply
                                Else
                                    used = 1
                                End If
                                If supply > prov Then
                                    If prov < game.Data.UnitObj(game.Data.UnitObj(nr).OnBoard).Supply Then
                                        unsupp = (game.Data.UnitObj(game.Data.UnitObj(nr).OnBoard).Supply - prov) / (supply - prov)
                                        If unsupp > 1 Then unsupp = 1
                                    Else
                                        unsupp = 0
                                    End If
                                Else
                                    unsupp = 1
                                End If
                            End If
                        End If
                        ' Calculate actual readiness level
                        Dim noOfSfs As Integer
                        noOfSfs = 0
                        ppl = 0
                        Dim actualSfSupplyLevel As Integer
                        Dim sfAp As Integer
                        Dim suppliedSfPercent As Single
                        ' Here it accumulates the Qty-weighted shortfall reqR, and after the loop
                        ' it holds the mean shortfall.
                        suppliedSfPercent = 0
                        If game.Data.UnitObj(nr).SFCount > -1 Then
                            For k = 0 To game.Data.UnitObj(nr).SFCount
                                nr2 = game.Data.UnitObj(nr).SFList(k)
                                typ = game.Data.SFObj(nr2).Type
                                q = game.Data.SFObj(nr2).Qty
                                add = game.HandyFunctionsObj.SFSupplyUse(nr2)
                                sfAp = add
                                req = game.Data.SFTypeObj(typ).BasicSupplyNeed / 2 * q
                                If game.Data.SFTypeObj(typ).BasicSupplyNeed > 0 And req = 0 Then req = 1
                                shareR = used
                                actualSfSupplyLevel = Int(sfAp * shareR)
                                ' Example: a draw of 5 against req 20 gives a shortfall of 1 -
                                ' 5/20 = 0.75; meeting req gives 0.
                                If actualSfSupplyLevel >= req Then reqR = 0 Else reqR = 1 - actualSfSupplyLevel / req
                                noOfSfs += q
                                ppl += actualSfSupplyLevel
                                suppliedSfPercent += q * reqR
                                eP = game.Data.SFObj(nr2).Rdn
                                readinessBoost = game.Data.RuleVar(61)
                                readinessBoost *= reqR
                                ' Rdn loses reqR times RuleVar(61) percent. Example:
                                ' RuleVar(61)=40 and reqR 0.5 give a cut of 20 percent, so Rdn 50
                                ' becomes Int(50*0.8) = 40.
                                game.Data.SFObj(nr2).Rdn = Int(game.Data.SFObj(nr2).Rdn * ((100 - readinessBoost) / 100))
                                If game.Data.SFObj(nr2).Rdn < game.Data.RuleVar(60) Then game.Data.SFObj(nr2).Rdn = game.Data.RuleVar(60)
                                ' Only fully supplied SFs regain Rdn: RuleVar(59) times unsupp,
                                ' reduced on land hexes by Int(Sqrt(DammageToInfra)) percent.
                                ' Example: RuleVar(59)=20, unsupp 1 and DammageToInfra 400 give
                                ' 20*(1-0.2) = 16.
                                If reqR = 0 Then
                                    readinessBoost = game.Data.RuleVar(59) * unsupp
                                    If game.Data.UnitObj(nr).X > -1 Then
                                        If Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.Data.UnitObj(nr).Map).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea Then
                                            infraAgression = Int(Sqrt(game.Data.MapObj(game.Data.UnitObj(nr).Map).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).DammageToInfra))
                                        End If
                                    Else
                                        infraAgression = 0
                                    End If
                                    ' Caps the infra reduction so that at most 90 percent of the
                                    ' gain is removed.
                                    If infraAgression > 90 Then infraAgression = 90
                                    If game.Data.UnitObj(nr).X > -1 Then
                                        If Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.Data.UnitObj(nr).Map).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea Then
                                            readinessBoost *= 1 - infraAgression / 100
                                        End If
                                    End If
                                    game.Data.SFObj(nr2).Rdn = game.Data.SFObj(nr2).Rdn + readinessBoost
                                    If game.Data.SFObj(nr2).Rdn > 100 Then game.Data.SFObj(nr2).Rdn = 100
                                End If
                                ' Same stock deduction as in the simplified rules, gated by
                                ' RuleVar(814).
                                If game.Data.RuleVar(814) < 1 Then
                                    If game.Data.UnitObj(nr).OnBoard = -1 Then
                                        game.Data.UnitObj(nr).Supply -= actualSfSupplyLevel
                                    Else
                                        game.Data.UnitObj(game.Data.UnitObj(nr).OnBoard).Supply -= actualSfSupplyLevel
                                    End If
                                End If
                            Next k
                            If noOfSfs > 0 Then
                                suppliedSfPercent /= noOfSfs
                                ' Rebuilt from scratch each turn as 100 times one minus the mean
                                ' shortfall, e.g. a mean of 0.25 gives 75.
                                game.Data.UnitObj(nr).SupplyConsume = 100 * (1 - suppliedSfPercent)
                            Else
                                game.Data.UnitObj(nr).SupplyConsume = 0
                            End If
                            ' Limit readiness level due to ReadinessLevel or HistSoldType or Historical
                            MaxReadinessRule(nr)
                        End If
                    Else
                        ' Skipped units get SupplyConsume 100, so their Ap below becomes Int(Rdn/2
                        ' + 50).
                        game.Data.UnitObj(nr).SupplyConsume = 100
                    End If
                End If
            Next nr
        End If
        If game.Data.UnitCounter > -1 Then  ' Set Sf readiness level
            For nr = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(nr).Regime = game.Data.Turn And Not game.Data.UnitObj(nr).UnitIsGiven Then
                    If game.Data.UnitObj(nr).SFCount > -1 Then
                        For k = 0 To game.Data.UnitObj(nr).SFCount
                            nr2 = game.Data.UnitObj(nr).SFList(k)
                            ' Ap is the average of Rdn and SupplyConsume, e.g. Rdn 60 and
                            ' SupplyConsume 80 give 70, before the cap and ApMod scaling.
                            game.Data.SFObj(nr2).Ap = Int(game.Data.SFObj(nr2).Rdn * 0.5 + game.Data.UnitObj(nr).SupplyConsume * 0.5)
                            If game.Data.SFObj(nr2).Ap > 100 Then game.Data.SFObj(nr2).Ap = 100
                            game.Data.SFObj(nr2).Ap = game.Data.SFObj(nr2).Ap * game.Data.SFTypeObj(game.Data.SFObj(nr2).Type).ApMod
                            ' getSfEPGrowth accounts for AP level
                            applyExperience = game.HandyFunctionsObj.GetSfEPGrowth(nr2)
                            ' EP growth and its RuleVar(42) cap work the same way as in the
                            ' simplified rules.
                            game.Data.SFObj(nr2).EP = game.Data.SFObj(nr2).EP + applyExperience * (game.Data.SFObj(nr2).Ap / 100)
                            If applyExperience * game.Data.RuleVar(42) < game.Data.SFObj(nr2).EP Then game.Data.SFObj(nr2).EP = applyExperience * game.Data.RuleVar(42)
                            If game.Data.UnitObj(nr).X >= 0 Then
                                If game.Data.SFTypeObj(game.Data.SFObj(nr2).Type).Theater = 1 Or game.Data.LandscapeTypeObj(game.Data.MapObj(game.Data.UnitObj(nr).Map).HexObj(game.Data.UnitObj(nr).X, game.Data.UnitObj(nr).Y).LandscapeType).IsSea Then
                                    ' Minimum Ap for Theater 1 SFs or SFs on sea hexes, applied
                                    ' after ApMod.
                                    If game.Data.RuleVar(44) > game.Data.SFObj(nr2).Ap Then game.Data.SFObj(nr2).Ap = game.Data.RuleVar(44)
                                End If
                            End If
                            ' SetAPToZero wins over the sea minimum.
                            If game.Data.UnitObj(nr).SetAPToZero = 1 Then
                                game.Data.SFObj(nr2).Ap = 0
                            End If
                        Next k
                    End If
                End If
                ' Cleared for every unit whatever its regime, so the flag lasts for one pass.
                game.Data.UnitObj(nr).SetAPToZero = 0
            Next nr
        End If
        MaximumHQSuppliesRule()
    End Sub

    ''' <summary>
    ''' Limits own units' Supply to UnitSupplyStore(i, -1). With RuleVar(336) = 1 the limit is hard
    ''' for every unit. Above 100, units with HQ = -1 or a Historical type of 8 may keep up to
    ''' RuleVar(336) over the store, while all other units are cut to it. Any other value leaves
    ''' Supply untouched.
    ''' </summary>
    Public Sub MaximumHQSuppliesRule()
        Dim i As Integer
        Dim supplyReduce As Integer
        Dim histFound As Boolean
        If game.Data.RuleVar(336) = 1 Then
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                    If game.Data.UnitObj(i).Supply > game.HandyFunctionsObj.UnitSupplyStore(i, -1) Then
                        game.Data.UnitObj(i).Supply = game.HandyFunctionsObj.UnitSupplyStore(i, -1)
                    End If
                End If
            Next
        ElseIf game.Data.RuleVar(336) > 100 Then
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                    If game.Data.UnitObj(i).Supply > game.HandyFunctionsObj.UnitSupplyStore(i, -1) Then
                        histFound = False
                        If game.Data.UnitObj(i).Historical > -1 Then
                            If game.Data.HistoricalUnitObj(game.Data.UnitObj(i).Historical).Type = 8 Then
                                histFound = True
                            End If
                        End If
                        If game.Data.UnitObj(i).HQ = -1 Or histFound Then
                            supplyReduce = game.Data.UnitObj(i).Supply - game.HandyFunctionsObj.UnitSupplyStore(i, -1)
                            ' Example: RuleVar(336)=150, store 500 and Supply 800 give an excess
                            ' of 300, so 150 is removed and Supply ends at 650, the store plus
                            ' RuleVar(336). An excess of 150 or less is kept whole.
                            If supplyReduce > game.Data.RuleVar(336) Then
                                supplyReduce -= game.Data.RuleVar(336)
                                game.Data.UnitObj(i).Supply -= supplyReduce
                            End If
                        Else
                            If game.Data.UnitObj(i).Supply > game.HandyFunctionsObj.UnitSupplyStore(i, -1) Then
                                game.Data.UnitObj(i).Supply = game.HandyFunctionsObj.UnitSupplyStore(i, -1)
                            End If
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the SFObj index of the first SF in unit unr whose type's ReinforcementType equals
    ''' typ and whose MoveType and People equal movtyp and ppl. Only when no SF matches does it try
    ''' ReinforcementType2 the same way, so a primary match wins even over an earlier secondary one.
    ''' Returns -1 when nothing matches, including when SFCount is -1 and both loops are empty.
    ''' </summary>
    Public Function AutoReinforce_UnitWillGive(ByVal unr As Integer, ByVal typ As Integer, ByVal movtyp As Integer, ByVal ppl As Integer) As Integer
        Dim k As Integer
        Dim nr2 As Integer
        Dim typ2 As Integer
        Dim actualTyp As Integer
        Dim moveTyp2 As Integer
        Dim ppl2 As Integer
        For k = 0 To game.Data.UnitObj(unr).SFCount
            nr2 = game.Data.UnitObj(unr).SFList(k)
            typ2 = game.Data.SFObj(nr2).Type
            actualTyp = game.Data.SFTypeObj(typ2).ReinforcementType
            moveTyp2 = game.Data.SFObj(nr2).MoveType
            ppl2 = game.Data.SFObj(nr2).People
            If typ = actualTyp And movtyp = moveTyp2 And ppl = ppl2 Then
                Return nr2
            End If
        Next k
        For k = 0 To game.Data.UnitObj(unr).SFCount
            nr2 = game.Data.UnitObj(unr).SFList(k)
            typ2 = game.Data.SFObj(nr2).Type
            actualTyp = game.Data.SFTypeObj(typ2).ReinforcementType2
            moveTyp2 = game.Data.SFObj(nr2).MoveType
            ppl2 = game.Data.SFObj(nr2).People
            If typ = actualTyp And movtyp = moveTyp2 And ppl = ppl2 Then
                Return nr2
            End If
        Next k
        Return -1
    End Function

End Class
