' Prepares a combat and applies the structural side of an attack on a hex. PreCombatCall makes
' three separate passes over the combat's units and individuals. The first blocks retreat for some
' defending units. The second raises the readiness of individuals whose regime has a positive tech
' value. The third hands out unit feats drawn from each unit's historical variables.
' DoStructuralDamageCall lets bunker points absorb damage, spreads the rest over the hex's asset
' rows, may destroy assets, applies radiation to the hex's zone economy, and writes one combined
' message into the combat log and the detailed reports.
Option Strict Off
Option Explicit On
Partial Public Class CustomCombatCalls

    ''' <summary>
    ''' Runs retreat blocking, then the readiness top-up for each side, then feat distribution; each
    ''' pass changes cc's unit and individual lists directly.
    ''' </summary>
    Public Sub PreCombatCall(ByRef cc As CombatClass, ByVal game As GameClass)

        Dim i As Integer
        Dim m As Integer
        Dim counter As Integer
        Dim unitid As Integer
        Dim typeid As Integer

        For counter = 0 To cc.UCounter
            unitid = cc.UList(counter).UNr
            ' Only defenders are checked. A historical unit Type of 8 or higher clears the stored
            ' retreat hex to -1,-1 and marks it off map.
            If cc.UList(counter).Uattacker = 0 Then
                typeid = game.Data.UnitObj(unitid).Historical
                If game.Data.HistoricalUnitObj(typeid).Type >= 8 Then
                    cc.UList(counter).UCanRetreat.x = -1
                    cc.UList(counter).UCanRetreat.y = -1
                    cc.UList(counter).UCanRetreat.onmap = False
                End If
            End If
        Next counter

        Dim c As Integer
        Dim n As Integer
        Dim z As Integer
        c = 0
        ' Pass c = 1 handles the attacker's individuals and c = 2 the defender's. z is reset each
        ' pass, so a regime index outside 0..RegimeCounter leaves z at 0 and skips that side.
        For c = 1 To 2
            z = 0
            If c = 1 And cc.AttackerRegime > -1 And cc.AttackerRegime <= game.Data.RegimeCounter Then
                z = Val(game.Data.StringListObj(Me.slotRegimeTech).GetData2(0, 407, 1, game.Data.RegimeObj(cc.AttackerRegime).id, 2))
            ElseIf c = 2 And cc.DefenderRegime > -1 And cc.DefenderRegime <= game.Data.RegimeCounter Then
                z = Val(game.Data.StringListObj(Me.slotRegimeTech).GetData2(0, 407, 1, game.Data.RegimeObj(cc.DefenderRegime).id, 2))
            Else
                n = 0
            End If
            ' Only a lookup value above 0 enables the top-up for that side.
            If z > 0 Then
                For counter = 0 To cc.ICounter
                    If (cc.IList(counter).IAttacker = 1 And c = 1) Or (cc.IList(counter).IAttacker = 0 And c = 2) Then
                        ' Readiness below 50 is raised by half the gap to SupplyConsume, capped at
                        ' 50. IRdn 20 with SupplyConsume 80 gives (50 - 20) / 2 = 15, so IRdn
                        ' becomes 35. A negative gap changes nothing, so readiness is never
                        ' lowered here.
                        If cc.IList(counter).IRdn < 50 Then
                            n = Math.Min(game.Data.UnitObj(cc.IList(counter).IUnr).SupplyConsume, 50) - cc.IList(counter).IRdn
                            ' n is an Integer and Option Strict is Off, so the Double quotient is
                            ' rounded to even on assignment: a gap of 31 gives 15.5, which is
                            ' stored as 16.
                            n = n / 2
                            If n > 0 Then
                                cc.IList(counter).IRdn += n
                                If cc.IList(counter).IRdn > 50 Then
                                    cc.IList(counter).IRdn = 50
                                End If
                            End If
                        ElseIf cc.IList(counter).IRdn < 100 And CInt(Val(game.Data.Designer)) >= 231 Then
                            n = Math.Min(game.Data.UnitObj(cc.IList(counter).IUnr).SupplyConsume, 100) - cc.IList(counter).IRdn
                            n = n / 4
                            If n > 0 Then
                                cc.IList(counter).IRdn += n
                                If cc.IList(counter).IRdn > 100 Then
                                    cc.IList(counter).IRdn = 100
                                End If
                            End If
                        End If
                    End If
                Next counter
            End If
        Next c

        ' For each unit, the feats its historical unit owns are assigned in two passes. The first
        ' pass gives each copy of a feat to one lead individual, and the second adds companions
        ' linked to that lead.
        If Me.slotUnitFeats > -1 Then

            Dim Unr As Integer
            Dim ufcap As Integer
            Dim his As Integer
            Dim thisWeight As Integer
            Dim x1 As Integer
            Dim x2 As Integer
            Dim j As Integer
            Dim sl As SimpleList
            Dim weMax As Integer
            Dim row As Integer
            Dim tempIndex As Integer
            Dim sl2 As SimpleList
            ' rememberId(i, j, 1) records the IList index of the lead chosen for copy j of feat i,
            ' or -1 when none could be chosen; only index 1 of the last dimension is used.
            Dim rememberId(-1, -1, -1) As Integer
            Dim rememberW As Integer

            ' ufcap bounds the feat numbers probed; feat k is read from historical variable 100 +
            ' k.
            ufcap = game.Data.StringListObj(Me.slotUnitFeats).GetHighestValue(0, False)

            For counter = 0 To cc.UCounter

                Unr = cc.UList(counter).UNr
                his = game.Data.UnitObj(Unr).Historical
                sl = New SimpleList
                ' x1 is how many copies of feat i - 100 the historical unit has, and it becomes
                ' the entry's weight. Column 11 (Data1) limits eligible individuals to one unit
                ' group, with -1 meaning any. Column 13 (Data2) is the group size used in the
                ' second pass.
                For i = 101 To 100 + ufcap
                    x1 = game.Data.HistoricalUnitObj(his).GiveHisVarValue(i)
                    If x1 > 0 Then
                        x2 = Val(game.Data.StringListObj(Me.slotUnitFeats).GetData(0, i - 100, 11))
                        m = Val(game.Data.StringListObj(Me.slotUnitFeats).GetData(0, i - 100, 13))
                        sl.Add(i - 100, x1, x2, m, 0, 0, 0, True, False)
                        ' weMax is not reset between units, so it is the largest copy count seen
                        ' so far in this combat; it only sizes rememberId so that every j fits.
                        If x1 > weMax Then
                            weMax = x1
                        End If
                    End If
                Next i

                If sl.Counter > -1 Then

                    ' ReDim without Preserve drops the previous unit's lead records.
                    ReDim rememberId(sl.Counter, weMax, 99)

                    sl2 = New SimpleList

                    For i = 0 To sl.Counter
                        sl2 = New SimpleList
                        For j = 0 To cc.ICounter
                            ' Every individual in the combat gets an empty feat list here, not
                            ' just this unit's, so the later Counter and FindNr calls never meet
                            ' Nothing.
                            If IsNothing(cc.IList(j).IunitFeat) Then
                                cc.IList(j).IunitFeat = New SimpleList
                            End If
                            If cc.IList(j).IUnr = Unr Then
                                If sl.Data1(i) = -1 Or sl.Data1(i) = game.Data.SFTypeObj(cc.IList(j).ISFType).UnitGroup Then
                                    ' Weight is the subtype's attack power against its own unit
                                    ' group, times 10 below. Back-bench subtypes without artillery
                                    ' range count a tenth, so attack power 40 gives weight 40
                                    ' instead of 400.
                                    x1 = game.Data.SFTypeObj(cc.IList(j).ISFType).AttackPower(game.Data.SFTypeObj(cc.IList(j).ISFType).UnitGroup)
                                    If game.Data.SFTypeObj(cc.IList(j).ISFType).ArtRange < 1 And game.Data.SFTypeObj(cc.IList(j).ISFType).BackBench = True Then
                                        x1 = x1 / 10
                                    End If
                                    row = 0
                                    ' row = 1 excludes the individual when an entry in its feat
                                    ' list has Data1 equal to its list index j, or when it already
                                    ' holds five or more entries.
                                    For g = 0 To cc.IList(j).IunitFeat.Counter
                                        If cc.IList(j).IunitFeat.Data1(g) = j Then
                                            row = 1
                                        End If
                                    Next g
                                    If cc.IList(j).IunitFeat.Counter >= 4 Then
                                        row = 1
                                    End If
                                    If row = 0 Then
                                        sl2.Add(j, x1 * 10, 0, 0, 0, 0, 0, True, False)
                                    End If
                                End If
                            End If
                        Next j
                        rememberW = sl.Weight(i)
                        ' Each copy draws one lead by weight and removes it from the pool, so one
                        ' individual takes at most one copy of the same feat. When the pool is
                        ' empty, the copy records -1 and gets no companions later.
                        For j = 1 To rememberW
                            thisWeight = sl2.GetRandomIdbasedOnWeight()
                            If thisWeight > -1 Then
                                If IsNothing(cc.IList(thisWeight).IunitFeat) Then
                                    cc.IList(thisWeight).IunitFeat = New SimpleList
                                End If
                                ' A lead's entry stores the feat number as Id, weight 1 and its
                                ' own IID as Data1. IunitFeatStart ends up holding the last feat
                                ' given to that individual.
                                cc.IList(thisWeight).IunitFeat.Add(sl.Id(i), 1, cc.IList(thisWeight).IID, 0, 0, 0, 0, True, False)
                                cc.IList(thisWeight).IunitFeatStart = sl.Id(i)
                                rememberId(i, j, 1) = thisWeight
                                sl2.Remove(thisWeight)
                            Else
                                rememberId(i, j, 1) = -1
                            End If
                        Next j

                    Next i

                    sl2 = New SimpleList

                    ' The second pass rebuilds the pool for each feat from this unit's individuals
                    ' that match the group filter, do not already hold the feat and hold at most
                    ' four entries. The entry count is read when the pool is built, not while
                    ' companions are added.
                    For i = 0 To sl.Counter
                        sl2 = New SimpleList
                        For j = 0 To cc.ICounter
                            If IsNothing(cc.IList(j).IunitFeat) Then
                                cc.IList(j).IunitFeat = New SimpleList
                            End If
                            If cc.IList(j).IUnr = Unr Then
                                If (sl.Data1(i) = -1 Or sl.Data1(i) = game.Data.SFTypeObj(cc.IList(j).ISFType).UnitGroup) AndAlso cc.IList(j).IunitFeat.FindNr(sl.Id(i), -1, -1, -1, -1, -1) = -1 Then
                                    x1 = game.Data.SFTypeObj(cc.IList(j).ISFType).AttackPower(game.Data.SFTypeObj(cc.IList(j).ISFType).UnitGroup)
                                    If game.Data.SFTypeObj(cc.IList(j).ISFType).ArtRange < 1 And game.Data.SFTypeObj(cc.IList(j).ISFType).BackBench = True Then
                                        x1 = x1 / 10
                                    End If
                                    If cc.IList(j).IunitFeat.Counter <= 3 Then
                                        sl2.Add(j, x1 * 10, 0, 0, 0, 0, 0, True, False)
                                    End If
                                End If
                            End If
                        Next j

                        rememberW = sl.Weight(i)

                        For j = 1 To rememberW

                            ' A group size of n adds n - 1 companions per copy, so with two copies
                            ' and Data2 of 3, up to two leads and four companions carry the feat.
                            ' Companions are removed from the pool, so none serves two copies of
                            ' one feat.
                            If sl.Data2(i) >= 2 Then

                                For l = 2 To sl.Data2(i)

                                    thisWeight = sl2.GetRandomIdbasedOnWeight()
                                    If thisWeight > -1 And rememberId(i, j, 1) > -1 Then
                                        tempIndex = rememberId(i, j, 1)
                                        If IsNothing(cc.IList(thisWeight).IunitFeat) Then
                                            cc.IList(thisWeight).IunitFeat = New SimpleList
                                        End If
                                        ' A companion's entry uses the lead's IID as Data1, which
                                        ' ties it to the lead chosen for the same copy j.
                                        cc.IList(thisWeight).IunitFeat.Add(sl.Id(i), 1, cc.IList(tempIndex).IID, 0, 0, 0, 0, True, False)
                                        sl2.Remove(thisWeight)
                                    End If

                                Next l

                            End If

                        Next j

                    Next i

                End If

            Next counter

        End If

    End Sub

    ''' <summary>
    ''' The order matters: bunkers reduce damPts, the reduced value drives asset damage and the
    ''' radiation dose, and each step adds its text to tempstring for the final reports.
    ''' </summary>
    Public Sub DoStructuralDamageCall(ByRef cc As CombatClass, ByVal game As GameClass, ByVal damPts As Integer)

        ' Preview combats change no map, asset or economy data and write no report.
        If cc.previewMode = True Then Exit Sub

        Dim index As Integer
        Dim vid As Integer
        Dim j1 As Integer
        Dim count As Integer
        Dim j2 As Integer
        Dim rp As Integer
        Dim tempstring As String = ""
        Dim r As Single
        Dim ratio As Single
        Dim blocked As Integer
        Dim delRow As Integer

        Dim z As Integer
        Dim damTaken As Integer

        Dim hq As HelperEconomyData

        Dim reqBunkerPts As Integer = CInt(cc.CombatRound / 3) + 1
        Dim f1 As Object
        Dim s1 As String
        Dim tempList As SimpleList
        Dim health As Integer
        Dim radPts As Integer
        Dim l1 As Integer
        Dim path As Integer
        Dim pocupari As Integer
        Dim reqDiff As Integer
        Dim helo As Integer
        Dim radDose As Integer
        Dim radChance As Integer
        Dim popRad As Integer
        Dim workerRad As Integer
        Dim freeFolkRad As Integer
        Dim popStrike As Integer
        Dim workerStrike As Integer
        Dim freeFolkStrike As Integer
        Dim popAfter As Integer
        Dim workerAfter As Integer
        Dim freeFolkAfter As Integer
        Dim popBeforeRad As Integer
        Dim workerBeforeRad As Integer
        Dim freeFolkBeforeRad As Integer

        Dim rememberRadZone As Integer = -1
        vid = -1

        ' The target hex's zone id is saved before any exit. A value above 0 is needed for
        ' radiation and strike losses, and the value is passed with the combat report.
        vid = game.Data.FindLibVar("Zones", "SE_Data")
        l1 = game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).GetHexLibVarValue(vid)
        rememberRadZone = l1

        'check for bunker points:
        If damPts < 1 Then Exit Sub

        ' This point is reached only when damPts is at least 1, so an atomic strike is applied and
        ' reported only in that case.
        path = DrawMod.TGame.Data.FindLibVar("bunkerPoints", "SE_Data")
        pocupari = game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).GetHexLibVarValue(path)
        r = 0
        reqDiff = damPts
        ' Each loop round spends reqDiff (the incoming damage) in bunker points. It blocks half
        ' the remaining damage, scaled by how much of reqDiff the leftover bunkers cover, plus one
        ' more point. Damage 40 against 100 bunkers: round one leaves damage 19 and bunkers 60,
        ' round two leaves 8 and 20, and round three (ratio 0.5) blocks 2 and leaves 5 and 0. r
        ' sums the ratios, here 2.5.
        If pocupari > 0 And path > -1 Then
            popBeforeRad = pocupari
            Do While popBeforeRad > 0 And damPts > 0
                helo = Math.Min(popBeforeRad, reqDiff)
                ratio = helo / reqDiff
                If ratio > 1 Then
                    ratio = 1
                End If
                blocked = CInt(Math.Ceiling(damPts * 0.5 * ratio))
                r += ratio
                popBeforeRad = popBeforeRad - reqDiff
                If 0 > popBeforeRad Then
                    popBeforeRad = 0
                End If
                damPts -= blocked + 1
                If 0 > damPts Then
                    damPts = 0
                End If
            Loop
            tempstring += pocupari.ToString + " Bunker Points halved the structural damage " + Math.Round(r, 1).ToString + "x times letting: " + damPts.ToString + " structural damage through."
        End If

        If damPts > 0 Then

            ' Combat type 5 adds the damage that got through to the hex's aiStrucDam value, when
            ' that variable exists.
            If cc.CombatType = 5 Then
                vid = game.Data.FindLibVar("aiStrucDam", "SE_Data")
                If vid > -1 Then
                    popBeforeRad = game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).GetHexLibVarValue(vid)
                    popBeforeRad += damPts
                    game.Data.MapObj(0).HexObj(cc.TargetX, cc.TargetY).SetHexLibVarValue(vid, popBeforeRad)
                End If
            End If

            tempList = New SimpleList

            Dim total As Integer = 0
            ' Assets on the target hex are matched by columns 3 and 4. Column 9 is the asset id
            ' used to find the row again, column 1 the asset type, column 2 the count and column 6
            ' the accumulated damage. total sums the counts for the radiation formula.
            For index = 0 To game.Data.StringListObj(slotAssets).Length
                j1 = Val(game.Data.StringListObj(slotAssets).Data(index, 3))
                j2 = Val(game.Data.StringListObj(slotAssets).Data(index, 4))
                If j1 = cc.TargetX And j2 = cc.TargetY Then
                    count = Val(game.Data.StringListObj(slotAssets).Data(index, 2))
                    damTaken = Val(game.Data.StringListObj(slotAssets).Data(index, 6))
                    health = Val(game.Data.StringListObj(slotAssets).Data(index, 2))
                    total += count
                    vid = Val(game.Data.StringListObj(slotAssets).Data(index, 9))
                    rp = Val(game.Data.StringListObj(slotAssets).Data(index, 1))

                    ' Column 29 of the asset type is a percentage that cuts damage to that asset;
                    ' a narrower types table gives 0.
                    If game.Data.StringListObj(slotAssetTypes).Width >= 29 Then

                        z = Val(game.Data.StringListObj(slotAssetTypes).GetData(0, rp, 29))

                    Else

                        z = 0

                    End If

                    ' Each entry keeps the asset id as Id and Data1, the damage before this attack
                    ' as Data2 and the percentage cut as Data3.
                    tempList.Add(vid, (count * 10) + 10, vid, damTaken, z, 0, 0, True, False)
                End If
            Next index

            If tempList.Counter > -1 Then

                ' Every asset takes the same base damage: damPts divided by tempList.Counter (the
                ' last index, floored at 1), plus a third of damPts. Damage 60 on three assets
                ' gives 60 / 2 + 20 = 50 each; on one asset it gives 60 + 20 = 80.
                z = CInt(damPts / Math.Max(1, tempList.Counter))
                z = z + CInt(damPts / 3)
                If z < 1 Then
                    z = 1
                End If

                health = damPts

                j1 = 0

                For index = 0 To tempList.Counter

                    ' The stored damage is re-read by asset id so the write below adds to the
                    ' current value.
                    damTaken = Val(game.Data.StringListObj(slotAssets).GetData(9, tempList.Data1(index), 6))
                    health = z

                    ' The tiers cascade to flatten large hits. 250 becomes 100 + 75 = 175. 1000
                    ' becomes 550, then 200 + 117 = 317, then 300 + 4 = 304.
                    If health > 100 Then
                        health = 100 + CInt((health - 100) / 2)
                    End If

                    If health > 200 Then
                        health = 200 + CInt((health - 200) / 3)
                    End If

                    If health > 300 Then
                        health = 300 + CInt((health - 300) / 4)
                    End If

                    If health > 400 Then
                        health = 400 + CInt((health - 400) / 5)
                    End If

                    If health > 500 Then
                        health = 500 + CInt((health - 500) / 6)
                    End If

                    If health > 600 Then
                        health = 600 + CInt((health - 600) / 7)
                    End If

                    If health > 700 Then
                        health = 700
                    End If

                    ' The percentage cut then trims the result: 175 with 20 percent leaves 140,
                    ' and a cut of 100 or more brings it to 0.
                    If tempList.Data3(index) > 0 Then

                        health = CInt(health - ((health * tempList.Data3(index)) / 100))

                        If health < 0 Then
                            health = 0
                        End If

                    End If

                    damTaken += health
                    j1 += health

                    game.Data.StringListObj(slotAssets).SetData(9, tempList.Data1(index), 6, damTaken, False)

                Next index

                ' j1 holds the damage summed over all assets for this message before it is reused
                ' as a coordinate.
                tempstring += "Attack did " + j1.ToString + " of damage to the Assets in the hex. "

                For index = 0 To tempList.Counter

                    ' Rows are found again by id because destroyed rows are removed inside this
                    ' loop, which shifts row positions.
                    vid = game.Data.StringListObj(slotAssets).FindRow(9, tempList.Data1(index))

                    If vid > -1 Then

                        rp = Val(game.Data.StringListObj(slotAssets).Data(vid, 1))
                        ' count here is column 2 of the asset type, not the asset row's count. It
                        ' sets the damage threshold and the numeral in the name, while radPts
                        ' holds the asset id used for deletion.
                        count = Val(game.Data.StringListObj(slotAssetTypes).GetData(0, rp, 2))
                        damTaken = Val(game.Data.StringListObj(slotAssets).Data(vid, 6))
                        j1 = Val(game.Data.StringListObj(slotAssets).Data(vid, 3))
                        j2 = Val(game.Data.StringListObj(slotAssets).Data(vid, 4))
                        health = Val(game.Data.StringListObj(slotAssets).Data(vid, 2))
                        radPts = Val(game.Data.StringListObj(slotAssets).Data(vid, 9))
                        l1 = CInt(game.Data.StringListObj(slotAssetTypes).GetData(0, rp, 14))
                        s1 = game.Data.StringListObj(slotAssetTypes).GetData(0, rp, 1)

                        If count > 0 Then
                            s1 = s1 & " " & game.HandyFunctionsObj.GetRomanNumerical(count)
                        End If

                        z = 0

                        ' The roll from CombatNext(0, 100) must fall below the excess over 200 per
                        ' count, divided by 10 and rounded up. Count 2 with 550 damage leaves 150
                        ' excess and needs a roll below 15. With count 0, any damage above 0 makes
                        ' the asset eligible.
                        If damTaken > (200 * count) Then
                            rp = damTaken - (200 * count)
                            rp = CInt(Math.Ceiling(rp / 10))

                            If cc.CombatNext(0, 100) < rp Then
                                z = 1
                                tempstring += s1 + " was completely obliterated. "
                                delRow = game.Data.StringListObj(slotAssets).FindRow(9, radPts)
                                game.Data.StringListObj(slotAssets).RemoveRow(delRow)

                                ' A destroyed leveled asset also takes with it the asset of the
                                ' next count in the same column 14 chain, if one stands on the
                                ' same hex and has column 8 at 1 or more.
                                If count >= 1 Then

                                    count += 1
                                    f1 = game.Data.StringListObj(slotAssetTypes).GetData2(14, l1, 2, count, 0)
                                    l1 = Val(f1)

                                    If l1 > 0 Then

                                        f1 = game.Data.StringListObj(slotAssets).GetData3(3, j1, 4, j2, 1, l1, 9)
                                        l1 = Val(f1)

                                        If l1 > 0 Then

                                            delRow = Val(game.Data.StringListObj(slotAssets).GetData(9, l1, 8))

                                            If delRow >= 1 Then
                                                delRow = game.Data.StringListObj(slotAssets).FindRow(9, l1)
                                                game.Data.StringListObj(slotAssets).RemoveRow(delRow)
                                            End If

                                        End If

                                    End If

                                End If

                            End If

                        End If

                        If z = 0 Then
                            ' Data2 holds the damage stored before this attack, so the message
                            ' reports only what this attack added.
                            l1 = damTaken - tempList.Data2(index)
                            tempstring += s1 + " survived the attack but suffered " + l1.ToString + " damage points. "
                        End If

                    End If

                Next index

            End If

            ' Radiation needs a zone, damage left after bunkers, and a Designer value of at least
            ' 186.
            If rememberRadZone > 0 And damPts > 0 And CInt(Val(game.Data.Designer)) >= 186 Then
                ' The dose grows with damage relative to 200 per asset count in the hex, capped at
                ' a ratio of 1. It scales with hazardLevel + 0.5 when that exceeds 1. damPts 100
                ' against total 1 gives 5 × 0.5 = 2.5 at factor 1; with no assets, total counts as
                ' 1.
                r = 5 * Math.Min(1.0!, damPts / (Math.Max(1, total) * 200)) * Math.Max(1.0!, hazardLevel + 0.5!)

                If r > 50 Then
                    r = 50
                End If

                radDose = CInt(Math.Floor(r))
                ' The fractional part becomes a percent chance of one extra dose point: r = 2.5
                ' gives dose 2, raised to 3 when 50 beats the roll.
                radChance = CInt(r * 100) - (radDose * 100)
                If radChance > cc.CombatNext(0, 100) Then
                    radDose += 1
                End If
                If radDose > 0 Then

                    ' The zone economy is set up from zone row columns 7 (name), 6 (location id)
                    ' and 8 (regime id) before Input is called with that regime.
                    hq = New HelperEconomyData(game, "SE_Data")

                    hq.zoneId = rememberRadZone
                    hq.zoneName = game.Data.StringListObj(hq.slotZones).GetData(0, rememberRadZone, 7)
                    hq.locId = Val(game.Data.StringListObj(hq.slotZones).GetData(0, rememberRadZone, 6))
                    hq.locNr = -1
                    If hq.locId > 0 Then
                        hq.locNr = game.HandyFunctionsObj.GetLocationByID(hq.locId)
                    End If
                    hq.origRegimeId = Val(game.Data.StringListObj(hq.slotZones).GetData(0, rememberRadZone, 8))
                    hq.regid = hq.origRegimeId
                    hq.origRegimeNr = -1
                    ' Population, workers and free folk are read after Input and before the
                    ' exposure call, so each difference is what the exposure removed.
                    hq.Input(hq.origRegimeId)

                    popBeforeRad = hq.pop
                    workerBeforeRad = hq.worker
                    freeFolkBeforeRad = hq.freeFolk

                    game.EventRelatedObj.ZoneEconomy_ExposureEffects(hq, "SE_Data", cc.TargetX, cc.TargetY, 0, radDose)

                    popAfter = hq.pop
                    workerAfter = hq.worker
                    freeFolkAfter = hq.freeFolk

                    ' Only decreases count as losses; an increase leaves the figure at 0.
                    If popBeforeRad > popAfter Then
                        popRad = popBeforeRad - popAfter
                    End If

                    If workerBeforeRad > workerAfter Then
                        workerRad = workerBeforeRad - workerAfter
                    End If

                    If freeFolkBeforeRad > freeFolkAfter Then
                        freeFolkRad = freeFolkBeforeRad - freeFolkAfter
                    End If

                    hq.Output(hq.origRegimeId)

                    ' Losses are multiplied by 100 for the message only.
                    popRad = popRad * 100
                    workerRad = workerRad * 100
                    freeFolkRad = freeFolkRad * 100

                End If

            End If

            ' Later sections prepend their text, so the final message reads: atomic notice, strike
            ' losses, combat losses, bunker result, then asset damage.
            If popRad > 0 Or workerRad > 0 Or freeFolkRad > 0 Then
                tempstring = popRad.ToString + " Population and " + workerRad.ToString + " Workers and " + freeFolkRad.ToString + " Free Folk lost in combat. " + tempstring
            End If

        End If

        ' This block sits outside the damPts > 0 test, so it still runs when bunkers absorbed all
        ' the damage. With no zone on the hex, the losses stay 0 and only the notice is written.
        If rememberRadPts > 0 Then 'atomic weapon

            If rememberRadZone > 0 Then

                hq = New HelperEconomyData(game, "SE_Data")

                hq.zoneId = rememberRadZone
                hq.zoneName = game.Data.StringListObj(hq.slotZones).GetData(0, rememberRadZone, 7)
                hq.locId = Val(game.Data.StringListObj(hq.slotZones).GetData(0, rememberRadZone, 6))
                hq.locNr = -1
                If hq.locId > 0 Then
                    hq.locNr = game.HandyFunctionsObj.GetLocationByID(hq.locId)
                End If
                hq.origRegimeId = Val(game.Data.StringListObj(hq.slotZones).GetData(0, rememberRadZone, 8))
                hq.regid = hq.origRegimeId
                hq.origRegimeNr = -1
                hq.Input(hq.origRegimeId)

                popBeforeRad = hq.pop
                workerBeforeRad = hq.worker
                freeFolkBeforeRad = hq.freeFolk

                ' Here rememberRadPts × 3 goes in the argument that was 0 above, and the dose
                ' argument is 0; 200 RAD points pass 600.
                game.EventRelatedObj.ZoneEconomy_ExposureEffects(hq, "SE_Data", cc.TargetX, cc.TargetY, (rememberRadPts * 3), 0)

                popAfter = hq.pop
                workerAfter = hq.worker
                freeFolkAfter = hq.freeFolk

                If popBeforeRad > popAfter Then
                    popStrike = popBeforeRad - popAfter
                End If

                If workerBeforeRad > workerAfter Then
                    workerStrike = workerBeforeRad - workerAfter
                End If

                If freeFolkBeforeRad > freeFolkAfter Then
                    freeFolkStrike = freeFolkBeforeRad - freeFolkAfter
                End If

                hq.Output(hq.origRegimeId)

                popStrike = popStrike * 100
                workerStrike = workerStrike * 100
                freeFolkStrike = freeFolkStrike * 100

            End If

            If popStrike > 0 Or workerStrike > 0 Or freeFolkStrike > 0 Then
                tempstring = popStrike.ToString + " Population and " + workerStrike.ToString + " Workers and " + freeFolkStrike.ToString + " Free Folk lost in strike. " + tempstring
            End If

            tempstring = "Attack by " + game.Data.RegimeObj(cc.AttackerRegime).Name + " made use of Atomic weapons. " + rememberRadPts.ToString + " of RAD points has been added to Hex. " + tempstring

        End If

        If Not tempstring.Length = 0 Then

            ' The same combined text goes to the one-sentence combat summary and to cc's log
            ' before it is reformatted.
            game.EditObj.CombatOneSentenceCustom += tempstring
            cc.AddBiggy(tempstring)

            ' Each sentence break becomes a line break, and a header with the hex name and
            ' coordinates is put in front. The report is filed under the zone and the defender
            ' regime's id.
            tempstring = tempstring.Replace(". ", "." + vbCrLf)
            tempstring = game.EventRelatedObj.CheckHexName(cc.TargetX, cc.TargetY, 0, 0) + "(" + cc.TargetX.ToString + "," + cc.TargetY.ToString + ") was attacked." + vbCrLf + tempstring

            DrawMod.TGame.EventRelatedObj.Helper_AddDetailedReport(DetailType.Combat, rememberRadZone, tempstring, game.Data.RegimeObj(cc.DefenderRegime).id)

            ' A separate nuke report, built fresh without the combat and asset lines, is sent only
            ' for 200 or more RAD points on a zone hex whose defender regime is not AI.
            If rememberRadPts >= 200 And Not game.Data.RegimeObj(cc.DefenderRegime).AI And rememberRadZone > 0 Then

                tempstring = game.EventRelatedObj.CheckHexName(cc.TargetX, cc.TargetY, 0, 0) + "(" + cc.TargetX.ToString + "," + cc.TargetY.ToString + ") was attacked." + vbCrLf + _
                "Attack by " + game.Data.RegimeObj(cc.AttackerRegime).Name + " made use of Atomic weapons. " + rememberRadPts.ToString + " of RAD points has been added to Hex. "
                If popStrike > 0 Or workerStrike > 0 Or freeFolkStrike > 0 Then
                    tempstring = tempstring + popStrike.ToString + " Population and " + workerStrike.ToString + " Workers and " + freeFolkStrike.ToString + " Free Folk lost in strike. "
                End If
                game.EventRelatedObj.Helper_AddDetailedReportPlusData(DetailType.Nuke, rememberRadZone, tempstring, game.Data.RegimeObj(cc.DefenderRegime).id, -1)

            End If

        End If

    End Sub

End Class
