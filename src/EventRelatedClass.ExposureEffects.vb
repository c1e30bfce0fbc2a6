Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Applies one turn of environmental exposure to a zone. It gathers every hex holding the
    ''' zone's population, workers, colonists or free folk, and works out each hex's sheltered
    ''' hazard levels. It spends radiation treatment points from the zone pool and from each hex,
    ''' then rolls random losses. It writes the totals back into hed and the location's item stocks,
    ''' and finally feeds items 9 and 12 from item 7. hed is ByRef, so its counts, happiness values
    ''' and loss fields change in place. The overrule arguments narrow the work to one hex, force a
    ''' radiation value, or add a flat percentage kill.
    ''' </summary>
    Public Sub ZoneEconomy_ExposureEffects(ByRef hed As HelperEconomyData, ByVal datalib As String, Optional ByVal overruleX As Integer = -1, Optional ByVal overruleY As Integer = -1, Optional ByVal overruleRAD As Integer = -1, Optional ByVal overrulePercKill As Integer = 0)
        ' Working variables are shared by every loop below and reused freely. x, y, a, b, value
        ' and k in particular are overwritten in several sections, so none keeps its meaning from
        ' one section to the next.
        Dim s As Integer
        Dim m As Integer
        Dim catid As Integer
        Dim gid As Integer
        Dim value As Integer
        Dim x As Integer
        Dim y As Integer
        Dim x2 As Integer
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        Dim wrecked As Integer
        Dim buildPerc As Integer
        Dim costPerc As Integer
        Dim assetDamage As Integer
        Dim protPerc As Integer
        Dim protAtmos As Integer
        Dim protBio As Integer
        Dim protTemp As Integer
        Dim protRad As Integer
        Dim workerSlots As Integer
        Dim presList1 As SimpleList
        Dim presList2 As SimpleList
        Dim z2 As Integer
        Dim entryNr As Integer
        Dim hexX As Integer
        Dim hexY As Integer
        Dim popAtHex As Integer
        Dim popAtHexBefore As Integer
        Dim popHapiness As Integer
        Dim popHapinessBefore As Integer
        Dim workerAtHex As Integer
        Dim workerAtHexBefore As Integer
        Dim workerHapiness As Integer
        Dim workerHapinessBefore As Integer
        Dim colonistsAtHex As Integer
        Dim colonistsAtHexBefore As Integer
        Dim atmosProtection As Integer
        Dim bioProtection As Integer
        Dim tempProtection As Integer
        Dim radProtection As Integer
        Dim tempAtmosphere As Integer
        Dim tempBio As Integer
        Dim tempRad As Integer
        Dim tempRadBefore As Integer
        Dim originalRad As Integer
        Dim tempTemp As Integer
        Dim resourceServes As Single
        Dim radProtPoints As Integer
        Dim minimumIntensity As Integer
        Dim k As Integer
        Dim radReduction As Integer
        Dim radProtUsed As Integer
        Dim radProtAction As Integer
        Dim radProtPointsIndex As Integer
        Dim diminishExposureBefore As Integer
        Dim diminishExposure As Integer
        Dim countBefore As Integer
        Dim ffeindex As Integer
        Dim hv As Integer
        Dim diminCount As Integer
        Dim ResAvaRes As Integer
        Dim ResAvaRec As Integer
        Dim ResAvaFood As Integer
        Dim resDiff As Integer
        Dim resPerc As Single
        Dim sngValue As Single
        Dim supHex As Boolean = False
        Dim maxPerc As Integer = 100

        ' Each slot turns an ID from CheckStringlistID for this datalib into an index into
        ' game.Data.StringListObj, which is the form every StringListObj lookup below expects.
        Dim popSlot As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 298, 0, 0))
        Dim slotAssets As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datalib, 287, 0, 0))
        Dim slotMilActout As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 361, 0, 0))
        ' Rows of this list are scanned right after each ExecMakeAssetPresentation call. Column 1
        ' names the kind of points and column 3 holds the amount.
        Dim slotMilAllocations As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datalib, 166, 0, 0))
        ' Read once, with key 301 and hed.regid, to decide the volunteers flag below.
        Dim slotEventFlags As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 187, 0, 0))
        ' Defaults to False, so shelter uses the lower radiation figures unless the flag check
        ' below sets it.
        Dim volunteers As Boolean = False
        ' When the event flag for this region is 100 or more, every shelter tier gives more
        ' radiation protection.
        If game.Data.Turn > -1 Then
            ' The flag is only read when the turn number is 0 or more, so volunteers stays False
            ' otherwise.
            If CInt(Val(game.Data.StringListObj(slotEventFlags).GetData2(0, 301, 1, hed.regid, 2))) >= 100 Then
                ' With volunteers set, radiation protection rises from 500 to 600 for value 0 and
                ' above, from 400 to 600 for value -1, and from 200 to 400 for value -2, all
                ' before protPerc scaling.
                volunteers = True
            End If
        End If
        ' Reset first so callers read zero loss when the block below is skipped or nothing dies.
        hed.tempExposurePopLoss = 0
        hed.tempExposureFreeFolkLoss = 0
        hed.tempExposureWorkerLoss = 0
        ' The main exposure block runs only when the zone has a location, or when the designer
        ' value is 186 or more.
        If hed.locNr > -1 Or CInt(Val(game.Data.Designer)) >= 186 Then
            ' These lists live only for this call. Every hex that can suffer losses must be
            ' entered here, because the two passes below visit no other hex.
            Dim logQuitters As New SimpleList
            Dim logQuittersSub As New SimpleList
            Dim logConvAss As New SimpleList

            ' Pop and worker total what the allocations placed on asset hexes. Their difference
            ' from hed.pop and hed.worker is later put on the location hex.
            Dim Pop As Integer = 0
            Dim worker As Integer = 0
            workerSlots = 0
            Dim totalResourcesForWorkerSlots As Integer = 0

            ' This first scan of the asset rows only builds the hex lists. The same rows are
            ' scanned again per hex in the main loop to find shelter.
            For s = 0 To game.Data.StringListObj(hed.slotAssets).Length
                catid = Val(game.Data.StringListObj(hed.slotAssets).Data(s, 0))
                ' Columns 3 and 4 give the asset's hex. These x and y become the key and
                ' coordinates for every allocation found for this asset.
                x = Val(game.Data.StringListObj(hed.slotAssets).Data(s, 3))
                y = Val(game.Data.StringListObj(hed.slotAssets).Data(s, 4))
                ' Reset per asset, so one asset's value cannot carry over to the next.
                maxPerc = 100
                ' Only rows whose column 0 matches this zone are used, so assets of other zones
                ' neither place people nor shelter them.
                If catid = hed.zoneId Then
                    gid = Val(game.Data.StringListObj(hed.slotAssets).Data(s, 1))
                    ' Column 8 marks a wrecked asset. A value of 1 or more excludes the row here
                    ' and again when shelter is summed.
                    wrecked = Val(game.Data.StringListObj(hed.slotAssets).Data(s, 8))
                    buildPerc = Val(game.Data.StringListObj(hed.slotAssets).Data(s, 9))
                    If wrecked < 1 Then
                        ' Column 5 is the tier value that also picks shelter strength later.
                        ' Column 11 is the cost percentage.
                        value = Val(game.Data.StringListObj(hed.slotAssets).Data(s, 5))
                        costPerc = Val(game.Data.StringListObj(hed.slotAssets).Data(s, 11))
                        ' Only assets with value -1 or more contribute allocations here. Tier -2
                        ' still gives shelter in the main loop.
                        If value >= -1 Then
                            presList1 = Nothing
                            presList2 = Nothing
                            ' Called for asset row s before the allocation list is read. Every
                            ' workerPoints and popPoints row found in the loop that follows is
                            ' credited to this asset's hex x,y.
                            Call game.EventRelatedObj.ExecMakeAssetPresentation("SE_Data", s, 0, hed.zoneId, "", False, False, False, False, False, False, False, presList1, presList2, False, False, False)

                            For m = 0 To game.Data.StringListObj(slotMilAllocations).Length
                                ' Column 1 holds the kind of points. Only workerPoints and
                                ' popPoints are recognised, and any other row is ignored.
                                If game.Data.StringListObj(slotMilAllocations).Data(m, 1) = "workerPoints" Then
                                    x2 = Val(game.Data.StringListObj(slotMilAllocations).Data(m, 3))
                                    ' The running worker total lets WorkerDifference work out how
                                    ' many workers no asset accounted for.
                                    worker += x2
                                    ' Every hex gets the same key (x * 1000 + y, e.g. hex 12,7
                                    ' gives 12007) in all three lists. A weighted add to one list
                                    ' is always paired with a zero-weight add to the others. The
                                    ' main loop reads logQuittersSub at the index it took from
                                    ' logQuitters, so this pairing keeps the lists aligned.
                                    logQuittersSub.AddWeight(x * 1000 + y, x2, x, y, 0, 0, 0, True, False, False)
                                    logQuitters.AddWeight(x * 1000 + y, 0, x, y, 0, 0, 0, True, False, False)
                                    logConvAss.AddWeight(x * 1000 + y, 0, x, y, 0, 0, 0, True, False, False)
                                End If
                                If game.Data.StringListObj(slotMilAllocations).Data(m, 1) = "popPoints" Then
                                    x2 = Val(game.Data.StringListObj(slotMilAllocations).Data(m, 3))
                                    ' Example: allocations of 12 and 8 popPoints give Pop 20. With
                                    ' hed.pop 30, the remaining 10 go to the location hex.
                                    Pop += x2
                                    ' Population rows weight logQuitters, which the main loop
                                    ' walks entry by entry.
                                    logQuitters.AddWeight(x * 1000 + y, x2, x, y, 0, 0, 0, True, False, False)
                                    logQuittersSub.AddWeight(x * 1000 + y, 0, x, y, 0, 0, 0, True, False, False)
                                    logConvAss.AddWeight(x * 1000 + y, 0, x, y, 0, 0, 0, True, False, False)
                                End If
                            Next
                        End If
                    End If
                End If
            Next
            ' Hexes with free folk are added with zero pop and zero workers, so that the main loop
            ' visits them and radiation can reach the free folk.
            For x = 0 To game.Data.MapObj(0).MapWidth
                For y = 0 To game.Data.MapObj(0).MapHeight
                    ' Both conditions must hold: the hex belongs to this zone and holds at least
                    ' one free folk.
                    If hed.zones.Value(x, y) = hed.zoneId AndAlso hed.hexFreeFolk.Value(x, y) > 0 Then
                        ' The free folk count weights logConvAss only. The main loop reads and
                        ' changes hed.hexFreeFolk directly.
                        x2 = hed.hexFreeFolk.Value(x, y)
                        logQuitters.AddWeight(x * 1000 + y, 0, x, y, 0, 0, 0, True, False, False)
                        logQuittersSub.AddWeight(x * 1000 + y, 0, x, y, 0, 0, 0, True, False, False)
                        logConvAss.AddWeight(x * 1000 + y, x2, x, y, 0, 0, 0, True, False, False)
                    End If
                Next
            Next
            ' Population and workers not covered by allocations are placed on the location hex.
            Dim PopDifference As Integer = hed.pop - Pop
            Dim WorkerDifference As Integer

            ' A zone without a location places no remainder. Only allocated people and free folk
            ' hexes are then visited.
            If hed.locNr > -1 Then
                If PopDifference > 0 Then
                    ' With overruleX set, only the location hex can receive the unallocated
                    ' remainder.
                    If overruleX = -1 Or (game.Data.LocObj(hed.locNr).X = overruleX And game.Data.LocObj(hed.locNr).Y = overruleY) Then
                        logQuitters.AddWeight(game.Data.LocObj(hed.locNr).X * 1000 + game.Data.LocObj(hed.locNr).Y, PopDifference, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 0, 0, 0, True, False, False)
                        logQuittersSub.AddWeight(game.Data.LocObj(hed.locNr).X * 1000 + game.Data.LocObj(hed.locNr).Y, 0, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 0, 0, 0, True, False, False)
                    End If
                End If

                ' Example: hed.worker 25 with 18 allocated gives 7 workers added to the location
                ' hex.
                WorkerDifference = hed.worker - worker
                If WorkerDifference > 0 Then
                    If overruleX = -1 Or (game.Data.LocObj(hed.locNr).X = overruleX And game.Data.LocObj(hed.locNr).Y = overruleY) Then
                        logQuittersSub.AddWeight(game.Data.LocObj(hed.locNr).X * 1000 + game.Data.LocObj(hed.locNr).Y, WorkerDifference, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 0, 0, 0, True, False, False)
                        logQuitters.AddWeight(game.Data.LocObj(hed.locNr).X * 1000 + game.Data.LocObj(hed.locNr).Y, 0, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 0, 0, 0, True, False, False)
                    End If
                End If

                If (overruleX = -1 Or (game.Data.LocObj(hed.locNr).X = overruleX And game.Data.LocObj(hed.locNr).Y = overruleY)) Then
                    totalResourcesForWorkerSlots += game.Data.LocObj(hed.locNr).items.list.FindWeight(12, -1, -1, -1, -1, -1)
                    totalResourcesForWorkerSlots += game.Data.LocObj(hed.locNr).items.list.FindWeight(9, -1, -1, -1, -1, -1)
                End If
            End If

            ' These accumulators persist across both passes. Pass 1 changes only the two demand
            ' totals, and every loss total grows in pass 2 only.
            Dim tempExposurePopLoss As Integer = 0
            Dim tempExposurePopHapinessLoss As Integer = 0
            Dim tempExposurePopHapinessCount As Integer = 0
            Dim tempExposureWorkerLoss As Integer = 0
            Dim tempExposureWorkerHapinessLoss As Integer = 0
            Dim tempExposureWorkerHapinessCount As Integer = 0
            Dim exposureFFL As Integer = 0
            Dim tempExposureColonistLoss As Integer = 0
            ' tempTotalResourceNeed is the radiation-times-heads demand of workers and colonists,
            ' and tempTotalTreatment is the same product for population. Both shrink in pass 2 as
            ' treatment is spent.
            Dim tempTotalResourceNeed As Integer = 0
            Dim tempTotalTreatment As Integer = 0
            ' Two passes over the same hexes. Pass 1 only totals how much radiation treatment is
            ' needed across the zone. Pass 2 spends treatment and applies the losses. Pass 2 needs
            ' the zone-wide totals from pass 1 before it can split treatment between groups, so
            ' the two passes cannot be merged.
            For z2 = 1 To 2
                ' Counter is the last valid index, so the loop includes it. Each entry stands for
                ' one hex.
                For entryNr = 0 To logQuitters.Counter
                    ' The entry's population weight and its hex come from logQuitters. The hex
                    ' coordinates then select radiation, temperature and shelter.
                    popAtHex = logQuitters.Weight(entryNr)
                    hexX = logQuitters.Data1(entryNr)
                    hexY = logQuitters.Data2(entryNr)
                    ' With overruleX at -1 every entry is processed. Otherwise only the entry at
                    ' overruleX,overruleY is processed, and every other hex keeps its values.
                    If overruleX = -1 Or (overruleX = hexX And overruleY = hexY) Then
                        ' Each hex starts from the zone's happiness in hed, which stays unchanged
                        ' until after both passes. A happiness drop on one hex therefore never
                        ' lowers the next hex's starting value.
                        popHapiness = hed.popHapiness
                        popAtHexBefore = popAtHex
                        popHapinessBefore = hed.popHapiness
                        ' The worker count is read at the same index as the population count,
                        ' which depends on the lists staying aligned.
                        workerAtHex = logQuittersSub.Weight(entryNr)
                        workerHapiness = hed.workerHapiness
                        workerAtHexBefore = workerAtHex
                        workerHapinessBefore = hed.workerHapiness
                        colonistsAtHex = 0
                        ' Colonists and recruits exist only on the location hex. Every other hex
                        ' starts them at 0.
                        If hed.locNr > -1 AndAlso (game.Data.LocObj(hed.locNr).X = hexX And game.Data.LocObj(hed.locNr).Y = hexY) Then
                            ' Colonist heads are the stocks of items 12 and 9 at the location,
                            ' summed.
                            colonistsAtHex += game.Data.LocObj(hed.locNr).items.list.FindWeight(12, -1, -1, -1, -1, -1)
                            colonistsAtHex += game.Data.LocObj(hed.locNr).items.list.FindWeight(9, -1, -1, -1, -1, -1)
                        End If
                        ' Kept so that this hex's colonist loss can be measured after the hazards
                        ' are rolled.
                        colonistsAtHexBefore = colonistsAtHex
                        ' Protection values are reset for each hex, then raised to the best asset
                        ' found on it.
                        radProtection = 0
                        atmosProtection = 0
                        bioProtection = 0
                        tempProtection = 0
                        ' Inner scan of all asset rows for the current hex. It runs once per hex
                        ' in each pass.
                        For s = 0 To game.Data.StringListObj(hed.slotAssets).Length
                            catid = Val(game.Data.StringListObj(hed.slotAssets).Data(s, 0))
                            x = Val(game.Data.StringListObj(hed.slotAssets).Data(s, 3))
                            y = Val(game.Data.StringListObj(hed.slotAssets).Data(s, 4))
                            ' Every asset starts from full strength before its cost and damage
                            ' scaling.
                            protPerc = 100
                            ' Only this zone's assets standing exactly on the current hex shelter
                            ' it. Neighbouring hexes give nothing.
                            If catid = hed.zoneId And x = hexX And y = hexY Then
                                gid = Val(game.Data.StringListObj(hed.slotAssets).Data(s, 1))
                                wrecked = Val(game.Data.StringListObj(hed.slotAssets).Data(s, 8))
                                ' A wrecked asset adds no shelter, so protection is whatever the
                                ' other assets on the hex provide.
                                If wrecked < 1 Then
                                    value = Val(game.Data.StringListObj(hed.slotAssets).Data(s, 5))
                                    costPerc = Val(game.Data.StringListObj(hed.slotAssets).Data(s, 11))
                                    ' Negative cost percentages are raised to 0, which still
                                    ' leaves the 50 percent base.
                                    If costPerc < 0 Then costPerc = 0
                                    ' Protection starts at half strength and the other half scales
                                    ' with costPerc. Example: costPerc 60 gives 50 + 30 = 80.
                                    ' costPerc is floored at 0 but has no upper cap.
                                    protPerc = CInt(protPerc * 0.5 + protPerc * 0.5 * costPerc / 100)
                                    ' Column 6 holds damage. It is applied after the cost scaling,
                                    ' to the already reduced figure.
                                    assetDamage = Val(game.Data.StringListObj(hed.slotAssets).Data(s, 6))
                                    ' Asset damage is read per mille, capped at 1000. Example:
                                    ' damage 250 cuts 80 to 60, and damage of 1000 or more removes
                                    ' all protection.
                                    protPerc -= CInt(protPerc * Math.Min(1000, assetDamage) / 1000)
                                    ' Reset per asset, so an asset with a value below -2
                                    ' contributes zeros and cannot lift the hex maximum.
                                    protAtmos = 0
                                    protBio = 0
                                    protTemp = 0
                                    protRad = 0
                                    ' Value tiers: 0 and above is the strongest shelter, then -1,
                                    ' then -2. Values below -2 give no protection. Example at
                                    ' protPerc 60 with value 0: atmosphere CInt(1.8) = 2,
                                    ' temperature 164, radiation 300, or 360 with volunteers.
                                    If value >= 0 Then
                                        ' At full strength, protPerc 100, tier 0 and above gives
                                        ' atmosphere 3, biohazard 3, temperature 273 and radiation
                                        ' 500.
                                        protAtmos = CInt(3 * protPerc / 100)
                                        protBio = CInt(3 * protPerc / 100)
                                        protTemp = CInt(273 * protPerc / 100)
                                        If volunteers Then
                                            protRad = CInt(600 * protPerc / 100)
                                        Else
                                            protRad = CInt(500 * protPerc / 100)
                                        End If
                                    ElseIf value = -1 Then
                                        ' At protPerc 100, tier -1 gives 2, 2, 50 and 400, far
                                        ' weaker on temperature than tier 0.
                                        protAtmos = CInt(2 * protPerc / 100)
                                        protBio = CInt(2 * protPerc / 100)
                                        protTemp = CInt(50 * protPerc / 100)
                                        If volunteers Then
                                            protRad = CInt(600 * protPerc / 100)
                                        Else
                                            protRad = CInt(400 * protPerc / 100)
                                        End If
                                    ElseIf value = -2 Then
                                        ' At protPerc 100, tier -2 gives 1, 1, 20 and 200.
                                        protAtmos = CInt(1 * protPerc / 100)
                                        protBio = CInt(1 * protPerc / 100)
                                        protTemp = CInt(20 * protPerc / 100)
                                        If volunteers Then
                                            protRad = CInt(400 * protPerc / 100)
                                        Else
                                            protRad = CInt(200 * protPerc / 100)
                                        End If
                                    End If
                                    ' Protection on a hex is the best single asset for each
                                    ' hazard, not the sum of all assets.
                                    If protAtmos > atmosProtection Then atmosProtection = protAtmos
                                    If protBio > bioProtection Then bioProtection = protBio
                                    If protTemp > tempProtection Then tempProtection = protTemp
                                    If protRad > radProtection Then radProtection = protRad
                                End If
                            End If
                        Next
                        ' Atmosphere and biohazard are zone-wide, while radiation and temperature
                        ' are read per hex.
                        tempAtmosphere = hed.atmosHazard
                        tempBio = hed.bioHazard
                        ' overruleRAD, when 0 or more, replaces the hex's own radiation for every
                        ' hex in the loop.
                        tempRad = hed.rad.Value(hexX, hexY)
                        If overruleRAD > -1 Then
                            tempRad = overruleRAD
                        End If
                        ' Three radiation values are kept from here on. tempRad is the sheltered
                        ' value for population and is later cut by the population's share of
                        ' treatment. originalRad is the sheltered value for workers and colonists
                        ' and is cut by their treatment. tempRadBefore is the raw value that free
                        ' folk are judged by.
                        tempRadBefore = tempRad
                        originalRad = tempRad
                        ' Temperature is read per hex from hed.temperatures, and overruleRAD has
                        ' no effect on it.
                        tempTemp = hed.temperatures.Value(hexX, hexY)
                        ' Subtraction can leave the atmosphere or biohazard level at zero or
                        ' below. Such values cause nothing later, since only positive levels are
                        ' acted on.
                        tempAtmosphere -= atmosProtection
                        tempBio -= bioProtection
                        ' tempRad and originalRad are equal after these two lines. They only
                        ' differ once treatment is applied in pass 2.
                        tempRad -= radProtection
                        originalRad -= radProtection
                        ' Temperature protection is added, not subtracted, because cold is
                        ' expressed as negative degrees.
                        tempTemp += tempProtection
                        ' In pass 1 the need for workers and colonists is radiation times head
                        ' count, and population demand is tracked separately. Example: tempRad 300
                        ' with 4 workers, 2 colonists and 10 pop adds 1800 to the need and 3000 to
                        ' the treatment total.
                        If z2 = 1 AndAlso tempRad > 0 Then
                            ' Workers are charged by tempRad here, which still equals originalRad
                            ' at this point.
                            tempTotalResourceNeed += tempRad * workerAtHex
                            tempTotalResourceNeed += tempRad * colonistsAtHex
                            tempTotalTreatment += tempRad * popAtHex
                        End If
                        ' Clamp only after the pass 1 totals. A hex whose shelter more than covers
                        ' its radiation must not lower the zone totals.
                        If tempRad < 0 Then tempRad = 0
                        If tempRadBefore < 0 Then tempRadBefore = 0
                        If originalRad < 0 Then originalRad = 0
                        ' Treatment runs in pass 2 only, once the pass 1 totals cover every hex.
                        If z2 = 2 Then
                            ' Starts at 1 for each hex. It is recomputed only when zone treatment
                            ' points or hex points are present.
                            resourceServes = 1.0F
                            ' Zone treatment points are worth 400 intensity each. Workers and
                            ' colonists are served first and in full. Population gets only the
                            ' leftover intensity, spread over the total population demand.
                            ' Example: 5 points give 2000. Minus a need of 1800 that leaves 200,
                            ' and over 3000 demand resourceServes is about 0.067.
                            radProtPoints = CInt(Val(game.Data.StringListObj(hed.slotZoneKeys).GetData2(0, hed.zoneId, 1, "radTreatmentPoints", 2)))
                            ' The zone's treatment pool is not used when overruleRAD is 1 or more.
                            ' An overruleRAD of 0 still allows treatment.
                            If radProtPoints > 0 And (tempRad > 0 Or originalRad > 0) And overruleRAD < 1 Then
                                minimumIntensity = radProtPoints * 400
                                ' When the pool cannot cover the workers and colonists,
                                ' resourceServes is 0 and population gets nothing. A zero
                                ' population demand also gives 0, which avoids a division by zero.
                                If minimumIntensity > tempTotalResourceNeed AndAlso tempTotalTreatment > 0 Then
                                    resourceServes = (minimumIntensity - tempTotalResourceNeed) / tempTotalTreatment
                                Else
                                    resourceServes = 0
                                End If
                                ' Workers and colonists are treated before population, in the same
                                ' order in which the pool was split.
                                If originalRad > 0 Then
                                    ' If the points cover every worker and colonist, the full 400
                                    ' is removed. Otherwise the reduction is scaled by the share
                                    ' covered. Example: 3 points for 6 heads gives 200.
                                    k = Math.Min(workerAtHex + colonistsAtHex, radProtPoints)
                                    ' With zero workers and colonists, k is 0 and this branch is
                                    ' taken. The full 400 then comes off originalRad while no
                                    ' points are spent.
                                    If k >= workerAtHex + colonistsAtHex Then
                                        radReduction = 400
                                        ' Points spent scale with how much of the 400 was actually
                                        ' needed. Example: 6 heads at originalRad 300 gives 6 *
                                        ' 300 / 400 = 4.5. CInt rounds half to even, so 4 points
                                        ' are spent.
                                        radProtUsed = CInt(k * Math.Min(400, originalRad) / 400)
                                        ' Remove what this hex was served from the running need.
                                        ' Later hexes then see only the remaining demand when
                                        ' their population share is worked out.
                                        tempTotalResourceNeed -= Math.Min(radProtUsed, originalRad) * (workerAtHex + colonistsAtHex)
                                        ' radProtUsed never exceeds radProtPoints here. It is k
                                        ' times a ratio of at most 1, rounded, and k is at most
                                        ' the pool.
                                        radProtPoints -= radProtUsed
                                        ' originalRad may go negative. The banding below puts any
                                        ' value of 50 or less, negatives included, at level 0.
                                        originalRad -= radReduction
                                    ElseIf workerAtHex + colonistsAtHex > 0 Then
                                        radReduction = CInt(400 * k / (workerAtHex + colonistsAtHex))
                                        ' Spending follows the same rule as the full case.
                                        ' Example: 3 points at originalRad 300 gives 3 * 300 / 400
                                        ' = 2.25, so 2 points are spent.
                                        radProtUsed = CInt(k * Math.Min(400, originalRad) / 400)
                                        tempTotalResourceNeed -= Math.Min(radProtUsed, originalRad) * (workerAtHex + colonistsAtHex)
                                        radProtPoints -= radProtUsed
                                        originalRad -= radReduction
                                    End If
                                End If
                                ' Population is treated only if radiation remains after shelter
                                ' and the split left it a positive share.
                                If tempRad > 0 And resourceServes > 0 Then
                                    ' k is limited by the points remaining after workers and
                                    ' colonists were served.
                                    k = Math.Min(popAtHex, radProtPoints)
                                    If k >= popAtHex Then
                                        ' Population reduction is the pool share floored to a
                                        ' whole number. Example: resourceServes 0.067 gives
                                        ' floor(26.7) = 26.
                                        radReduction = CInt(Math.Floor(400 * resourceServes))
                                        ' Example: 10 pop with a reduction of 26 and tempRad 300
                                        ' spends CInt(10 * 26 / 400) = CInt(0.65) = 1 point.
                                        radProtUsed = CInt(k * Math.Min(radReduction, tempRad) / 400)
                                        ' Removing the demand this hex was served keeps later
                                        ' hexes' share based on what is still untreated.
                                        tempTotalTreatment -= Math.Min(radProtUsed, tempRad) * popAtHex
                                        radProtPoints -= radProtUsed
                                        ' A resourceServes above 1 gives a reduction above 400.
                                        ' Example: 20 points give 8000, and 8000 minus a need of
                                        ' 1800 over a demand of 3000 is about 2.07, so the
                                        ' reduction is floor(826.7) = 826.
                                        tempRad -= radReduction
                                    ElseIf popAtHex > 0 Then
                                        ' With fewer points than population, the share is scaled
                                        ' again by points over people. Example: 5 points for 10
                                        ' pop turns 26 into 13.
                                        radReduction = CInt(CInt(Math.Floor(400 * resourceServes)) * k / popAtHex)
                                        radProtUsed = CInt(k * Math.Min(radReduction, tempRad) / 400)
                                        tempTotalTreatment -= Math.Min(radProtUsed, tempRad) * popAtHex
                                        radProtPoints -= radProtUsed
                                        tempRad -= radReduction
                                    End If
                                End If
                                ' Leftover zone points are written back after each hex. Hexes
                                ' later in the loop, and later calls, draw from what remains.
                                game.Data.StringListObj(hed.slotZoneKeys).SetData2(0, hed.zoneId, 1, "radTreatmentPoints", 2, radProtPoints, False)
                            End If
                            ' Per-hex radProtectPoints use the same scheme but are worth 800 each.
                            ' They are spent only on this hex and written back to the hex
                            ' afterwards.
                            radProtPointsIndex = DrawMod.TGame.Data.FindLibVar("radProtectPoints", datalib)
                            ' These points are stored on this hex only. They are separate from the
                            ' zone pool and can still apply when the zone pool was empty.
                            radProtAction = game.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(radProtPointsIndex)
                            ' Unlike the zone pool check, this check does not look at overruleRAD.
                            If radProtAction > 0 And (tempRad > 0 Or originalRad > 0) Then
                                ' Example: 2 hex points give an intensity of 1600.
                                minimumIntensity = radProtAction * 800
                                ' Subtractions for earlier hexes can push the running totals below
                                ' zero. Clamp them before they are used in the ratio.
                                If tempTotalResourceNeed < 0 Then tempTotalResourceNeed = 0
                                If tempTotalTreatment < 0 Then tempTotalTreatment = 0
                                ' resourceServes is recomputed here against the zone-wide totals.
                                ' This replaces any value from the zone pool step for the
                                ' population share below.
                                If minimumIntensity > tempTotalResourceNeed AndAlso tempTotalTreatment > 0 Then
                                    resourceServes = (minimumIntensity - tempTotalResourceNeed) / tempTotalTreatment
                                Else
                                    resourceServes = 0
                                End If
                                If originalRad > 0 Then
                                    k = Math.Min(workerAtHex + colonistsAtHex, radProtAction)
                                    ' Same structure as the zone pool step, with 400 replaced by
                                    ' 800. Zero heads again take this branch at no cost.
                                    If k >= workerAtHex + colonistsAtHex Then
                                        radReduction = 800
                                        ' Example: 3 heads at originalRad 500 spend CInt(3 * 500 /
                                        ' 800) = CInt(1.875) = 2 points and take 800 off
                                        ' originalRad.
                                        radProtUsed = CInt(k * Math.Min(800, originalRad) / 800)
                                        tempTotalResourceNeed -= Math.Min(radProtUsed, originalRad) * (workerAtHex + colonistsAtHex)
                                        radProtAction -= radProtUsed
                                        originalRad -= radReduction
                                    ElseIf workerAtHex + colonistsAtHex > 0 Then
                                        ' Example: 2 points for 5 heads gives CInt(800 * 2 / 5) =
                                        ' 320.
                                        radReduction = CInt(800 * k / (workerAtHex + colonistsAtHex))
                                        radProtUsed = CInt(k * Math.Min(800, originalRad) / 800)
                                        tempTotalResourceNeed -= Math.Min(radProtUsed, originalRad) * (workerAtHex + colonistsAtHex)
                                        radProtAction -= radProtUsed
                                        originalRad -= radReduction
                                    End If
                                End If
                                If tempRad > 0 And resourceServes > 0 Then
                                    k = Math.Min(popAtHex, radProtAction)
                                    If k >= popAtHex Then
                                        ' Example: resourceServes 0.1 gives floor(80) = 80 off
                                        ' tempRad.
                                        radReduction = CInt(Math.Floor(800 * resourceServes))
                                        radProtUsed = CInt(k * Math.Min(radReduction, tempRad) / 800)
                                        tempTotalTreatment -= Math.Min(radProtUsed, tempRad) * popAtHex
                                        radProtAction -= radProtUsed
                                        tempRad -= radReduction
                                    ElseIf popAtHex > 0 Then
                                        ' Example: a share of 80 with 3 points for 6 pop becomes
                                        ' 40.
                                        radReduction = CInt(CInt(Math.Floor(800 * resourceServes)) * k / popAtHex)
                                        radProtUsed = CInt(k * Math.Min(radReduction, tempRad) / 800)
                                        tempTotalTreatment -= Math.Min(radProtUsed, tempRad) * popAtHex
                                        radProtAction -= radProtUsed
                                        tempRad -= radReduction
                                    End If
                                End If
                                ' Remaining hex points are written back whenever this branch runs,
                                ' whether or not any were spent.
                                game.Data.MapObj(0).HexObj(hexX, hexY).SetHexLibVarValue(radProtPointsIndex, radProtAction)
                            End If
                        End If
                        ' Intensity maps to a hazard level 0 to 9, with each band doubling from
                        ' 50. Example: 700 lies above 400 and at or below 800, so it is level 4.
                        ' Anything at 50 or below is level 0.
                        If tempRad > 12800 Then
                            tempRad = 9
                        ElseIf tempRad > 6400 Then
                            tempRad = 8
                        ElseIf tempRad > 3200 Then
                            tempRad = 7
                        ElseIf tempRad > 1600 Then
                            tempRad = 6
                        ElseIf tempRad > 800 Then
                            tempRad = 5
                        ElseIf tempRad > 400 Then
                            tempRad = 4
                        ElseIf tempRad > 200 Then
                            tempRad = 3
                        ElseIf tempRad > 100 Then
                            tempRad = 2
                        ElseIf tempRad > 50 Then
                            tempRad = 1
                        Else
                            tempRad = 0
                        End If
                        ' Workers and colonists use the same bands on their own treated value.
                        ' Treatment aimed at them can give a lower level than population on the
                        ' same hex.
                        If originalRad > 12800 Then
                            originalRad = 9
                        ElseIf originalRad > 6400 Then
                            originalRad = 8
                        ElseIf originalRad > 3200 Then
                            originalRad = 7
                        ElseIf originalRad > 1600 Then
                            originalRad = 6
                        ElseIf originalRad > 800 Then
                            originalRad = 5
                        ElseIf originalRad > 400 Then
                            originalRad = 4
                        ElseIf originalRad > 200 Then
                            originalRad = 3
                        ElseIf originalRad > 100 Then
                            originalRad = 2
                        ElseIf originalRad > 50 Then
                            originalRad = 1
                        Else
                            originalRad = 0
                        End If
                        ' Free folk get no shelter or treatment. Their level comes from raw
                        ' radiation minus a flat 500. Example: raw 1000 becomes 500, which is
                        ' level 4.
                        tempRadBefore -= 500
                        If tempRadBefore > 12800 Then
                            tempRadBefore = 9
                        ElseIf tempRadBefore > 6400 Then
                            tempRadBefore = 8
                        ElseIf tempRadBefore > 3200 Then
                            tempRadBefore = 7
                        ElseIf tempRadBefore > 1600 Then
                            tempRadBefore = 6
                        ElseIf tempRadBefore > 800 Then
                            tempRadBefore = 5
                        ElseIf tempRadBefore > 400 Then
                            tempRadBefore = 4
                        ElseIf tempRadBefore > 200 Then
                            tempRadBefore = 3
                        ElseIf tempRadBefore > 100 Then
                            tempRadBefore = 2
                        ElseIf tempRadBefore > 50 Then
                            tempRadBefore = 1
                        Else
                            tempRadBefore = 0
                        End If

                        ' All changes to head count and happiness happen in pass 2 only. In pass 1
                        ' the levels computed above are discarded.
                        If z2 = 2 Then
                            ' Atmosphere costs 2 happiness per level. Pop loss is random: level 2
                            ' takes 0-4%, level 3 5-24%, level 4 25-49%. The upper bound of Next
                            ' is exclusive. Other levels cost happiness only.
                            If tempAtmosphere > 0 Then
                                ' The level is kept in a for the log text.
                                a = tempAtmosphere
                                diminishExposureBefore = popHapiness
                                countBefore = popAtHex
                                ' Example: atmosphere level 3 costs 6 happiness before the clamp
                                ' at 0.
                                popHapiness -= tempAtmosphere * 2
                                If popHapiness < 0 Then popHapiness = 0
                                ' VB's / operator gives a floating result, so Next(0, 5) / 100 is
                                ' a fraction from 0.00 to 0.04, not an integer 0.
                                If tempAtmosphere = 2 Then popAtHex = Helper_DiminishValueByModifier(popAtHex, (DrawMod.RandyNumber.Next(0, 5) / 100))
                                If tempAtmosphere = 3 Then popAtHex = Helper_DiminishValueByModifier(popAtHex, (DrawMod.RandyNumber.Next(5, 25) / 100))
                                If tempAtmosphere = 4 Then popAtHex = Helper_DiminishValueByModifier(popAtHex, (DrawMod.RandyNumber.Next(25, 50) / 100))
                                ' diminishExposureBefore now holds the happiness actually lost. It
                                ' is smaller than the raw cost when the clamp at 0 was reached.
                                diminishExposureBefore -= popHapiness
                                ' No message is written when the hex has no one left, even if
                                ' happiness dropped.
                                If diminishExposureBefore > 0 And popAtHex > 0 Then
                                    ' Counts are held in hundreds. The log appends "00" or
                                    ' multiplies by 100 to show people. Example: popAtHex 7 is
                                    ' shown as 700.
                                    Call Helper_ZoneLog(hed.zoneId, "Hapiness for " & popAtHex.ToString & "00 Pop in " & hexX.ToString & "," & hexY.ToString & " decreased with " & diminishExposureBefore.ToString & " points due to exposure to Atmospheric Hazard Level " & a.ToString & ".", LogType.PrivateEconomy, LogType.PopHapinessChange, -1, 0)
                                End If
                                ' The same variable is reused for the head count lost on this hex.
                                diminishExposureBefore = countBefore - popAtHex
                                If diminishExposureBefore > 0 And popAtHex > 0 Then
                                    Call Helper_ZoneLog(hed.zoneId, "Population in " & hexX.ToString & "," & hexY.ToString & " decreased with " & (diminishExposureBefore * 100).ToString & " due to to exposure to Atmospheric Hazard Level " & a.ToString & ".", LogType.PrivateEconomy, LogType.PopChange, -1, 0)
                                End If
                            End If
                            ' Biohazard follows the atmosphere rules exactly: 2 happiness per
                            ' level and the same random bands for levels 2 to 4.
                            If tempBio > 0 Then
                                a = tempBio
                                diminishExposureBefore = popHapiness
                                countBefore = popAtHex
                                popHapiness -= tempBio * 2
                                If popHapiness < 0 Then popHapiness = 0
                                If tempBio = 2 Then popAtHex = Helper_DiminishValueByModifier(popAtHex, (DrawMod.RandyNumber.Next(0, 5) / 100))
                                If tempBio = 3 Then popAtHex = Helper_DiminishValueByModifier(popAtHex, (DrawMod.RandyNumber.Next(5, 25) / 100))
                                If tempBio = 4 Then popAtHex = Helper_DiminishValueByModifier(popAtHex, (DrawMod.RandyNumber.Next(25, 50) / 100))
                                diminishExposureBefore -= popHapiness
                                If diminishExposureBefore > 0 And popAtHex > 0 Then
                                    Call Helper_ZoneLog(hed.zoneId, "Hapiness for " & popAtHex.ToString & "00 Pop in " & hexX.ToString & "," & hexY.ToString & " decreased with " & diminishExposureBefore.ToString & " points due to exposure to Biohazard Level " & a.ToString & ".", LogType.PrivateEconomy, LogType.PopHapinessChange, -1, 0)
                                End If
                                diminishExposureBefore = countBefore - popAtHex
                                If diminishExposureBefore > 0 And popAtHex > 0 Then
                                    Call Helper_ZoneLog(hed.zoneId, "Population in " & hexX.ToString & "," & hexY.ToString & "decreased with " & (diminishExposureBefore * 100).ToString & " due to to exposure to Biohazard Level " & a.ToString & ".", LogType.PrivateEconomy, LogType.PopChange, -1, 0)
                                End If
                            End If
                            ' Only temperatures below zero after shelter count. A tempTemp of 0 or
                            ' above has no effect.
                            If tempTemp < 0 Then
                                a = tempTemp
                                diminishExposureBefore = popHapiness
                                countBefore = popAtHex
                                ' Cold costs one happiness point per 5 degrees below zero.
                                ' Example: -35 costs 7.
                                popHapiness -= CInt(Math.Abs(tempTemp / 5))
                                If popHapiness < 0 Then popHapiness = 0
                                ' Head count is untouched from -1 to -19. The bands start at -20
                                ' and each covers ten degrees.
                                If tempTemp <= -20 And tempTemp > -30 Then popAtHex = Helper_DiminishValueByModifier(popAtHex, (DrawMod.RandyNumber.Next(0, 10) / 100))
                                If tempTemp <= -30 And tempTemp > -40 Then popAtHex = Helper_DiminishValueByModifier(popAtHex, (DrawMod.RandyNumber.Next(5, 15) / 100))
                                If tempTemp <= -40 And tempTemp > -50 Then popAtHex = Helper_DiminishValueByModifier(popAtHex, (DrawMod.RandyNumber.Next(20, 30) / 100))
                                If tempTemp <= -50 And tempTemp > -60 Then popAtHex = Helper_DiminishValueByModifier(popAtHex, (DrawMod.RandyNumber.Next(40, 60) / 100))
                                If tempTemp <= -60 And tempTemp > -70 Then popAtHex = Helper_DiminishValueByModifier(popAtHex, (DrawMod.RandyNumber.Next(65, 85) / 100))
                                ' At -70 or colder, everyone on the hex is lost.
                                If tempTemp <= -70 Then popAtHex = 0
                                diminishExposureBefore -= popHapiness
                                If diminishExposureBefore > 0 And popAtHex > 0 Then
                                    Call Helper_ZoneLog(hed.zoneId, "Hapiness for " & popAtHex.ToString & "00 Pop in " & hexX.ToString & "," & hexY.ToString & " decreased with " & diminishExposureBefore.ToString & " points due to effective temperature below " & a.ToString & "c.", LogType.PrivateEconomy, LogType.PopHapinessChange, -1, 0)
                                End If
                                diminishExposureBefore = countBefore - popAtHex
                                If diminishExposureBefore > 0 And popAtHex > 0 Then
                                    Call Helper_ZoneLog(hed.zoneId, "Population in " & hexX.ToString & "," & hexY.ToString & " decreased with " & (diminishExposureBefore * 100).ToString & " due to effective temperature below " & a.ToString & "c.", LogType.PrivateEconomy, LogType.PopChange, -1, 0)
                                End If
                            End If
                            ' Radiation costs happiness equal to its level. Head count falls only
                            ' from level 4 up, with a random band per level.
                            If tempRad > 0 Then
                                ' The radiation happiness cost is the level itself, not doubled.
                                ' Example: level 3 costs 3 points.
                                a = tempRad
                                diminishExposureBefore = popHapiness
                                countBefore = popAtHex
                                popHapiness -= tempRad
                                If popHapiness < 0 Then popHapiness = 0
                                ' Levels 1 to 3 cost happiness only. From level 4 up, each level
                                ' has a higher random band.
                                If tempRad = 4 Then popAtHex = Helper_DiminishValueByModifier(popAtHex, (DrawMod.RandyNumber.Next(0, 10) / 100))
                                If tempRad = 5 Then popAtHex = Helper_DiminishValueByModifier(popAtHex, (DrawMod.RandyNumber.Next(5, 15) / 100))
                                If tempRad = 6 Then popAtHex = Helper_DiminishValueByModifier(popAtHex, (DrawMod.RandyNumber.Next(15, 25) / 100))
                                If tempRad = 7 Then popAtHex = Helper_DiminishValueByModifier(popAtHex, (DrawMod.RandyNumber.Next(30, 40) / 100))
                                If tempRad = 8 Then popAtHex = Helper_DiminishValueByModifier(popAtHex, (DrawMod.RandyNumber.Next(50, 60) / 100))
                                If tempRad = 9 Then popAtHex = Helper_DiminishValueByModifier(popAtHex, (DrawMod.RandyNumber.Next(70, 90) / 100))
                                diminishExposureBefore -= popHapiness
                                If diminishExposureBefore > 0 And popAtHex > 0 Then
                                    Call Helper_ZoneLog(hed.zoneId, "Hapiness for " & popAtHex.ToString & "00 Pop in " & hexX.ToString & "," & hexY.ToString & " decreased with " & diminishExposureBefore.ToString & " points due to exposure to Radiation Hazard Level " & a.ToString & ".", LogType.PrivateEconomy, LogType.PopHapinessChange, -1, 0)
                                End If
                                diminishExposureBefore = countBefore - popAtHex
                                If diminishExposureBefore > 0 And popAtHex > 0 Then
                                    Call Helper_ZoneLog(hed.zoneId, "Population in " & hexX.ToString & "," & hexY.ToString & " decreased with " & (diminishExposureBefore * 100).ToString & " due to to exposure to Radiation Hazard Level " & a.ToString & ".", LogType.PrivateEconomy, LogType.PopChange, -1, 0)
                                End If
                            End If
                            ' The kill percentage is floored, so small groups can lose nobody.
                            ' Example: 37 at 25% loses floor(9.25) = 9, leaving 28.
                            If overrulePercKill > 0 And popAtHex > 0 Then
                                countBefore = popAtHex
                                ' overrulePercKill applies after all hazard losses, so it takes
                                ' its percentage of the survivors.
                                popAtHex -= CInt(Math.Floor(popAtHex * overrulePercKill / 100))
                                diminishExposureBefore = countBefore - popAtHex
                                If diminishExposureBefore > 0 Then
                                    Call Helper_ZoneLog(hed.zoneId, "Population in " & hexX.ToString & "," & hexY.ToString & " decreased with " & (diminishExposureBefore * 100).ToString & " due to combat.", LogType.PrivateEconomy, LogType.PopChange, -1, 0)
                                End If
                            End If
                            ' Workers take the same hazard rules as population, but radiation uses
                            ' originalRad, which reflects the treatment served to workers and
                            ' colonists.
                            If tempAtmosphere > 0 Then
                                ' Worker happiness starts from hed.workerHapiness, separate from
                                ' the population's value.
                                a = tempAtmosphere
                                diminishExposureBefore = workerHapiness
                                countBefore = workerAtHex
                                workerHapiness -= tempAtmosphere * 2
                                If workerHapiness < 0 Then workerHapiness = 0
                                If tempAtmosphere = 2 Then workerAtHex = Helper_DiminishValueByModifier(workerAtHex, (DrawMod.RandyNumber.Next(0, 5) / 100))
                                If tempAtmosphere = 3 Then workerAtHex = Helper_DiminishValueByModifier(workerAtHex, (DrawMod.RandyNumber.Next(5, 25) / 100))
                                If tempAtmosphere = 4 Then workerAtHex = Helper_DiminishValueByModifier(workerAtHex, (DrawMod.RandyNumber.Next(25, 50) / 100))
                                diminishExposureBefore -= workerHapiness
                                If diminishExposureBefore > 0 And workerAtHex > 0 Then
                                    ' Worker messages go to LogType.PublicEconomy, while
                                    ' population messages use PrivateEconomy.
                                    Call Helper_ZoneLog(hed.zoneId, "Hapiness for " & workerAtHex.ToString & "00 worker in " & hexX.ToString & "," & hexY.ToString & " decreased with " & diminishExposureBefore.ToString & " points due to exposure to Atmospheric Hazard Level " & a.ToString & ".", LogType.PublicEconomy, LogType.WorkerHapinessChange, -1, 0)
                                End If
                                diminishExposureBefore = countBefore - workerAtHex
                                If diminishExposureBefore > 0 And workerAtHex > 0 Then
                                    Call Helper_ZoneLog(hed.zoneId, "Workers in " & hexX.ToString & "," & hexY.ToString & " decreased with " & (diminishExposureBefore * 100).ToString & " due to to exposure to Atmospheric Hazard Level " & a.ToString & ".", LogType.PublicEconomy, LogType.WorkerChange, -1, 0)
                                End If
                            End If
                            If tempBio > 0 Then
                                a = tempBio
                                diminishExposureBefore = workerHapiness
                                countBefore = workerAtHex
                                workerHapiness -= tempBio * 2
                                If workerHapiness < 0 Then workerHapiness = 0
                                If tempBio = 2 Then workerAtHex = Helper_DiminishValueByModifier(workerAtHex, (DrawMod.RandyNumber.Next(0, 5) / 100))
                                If tempBio = 3 Then workerAtHex = Helper_DiminishValueByModifier(workerAtHex, (DrawMod.RandyNumber.Next(5, 25) / 100))
                                If tempBio = 4 Then workerAtHex = Helper_DiminishValueByModifier(workerAtHex, (DrawMod.RandyNumber.Next(25, 50) / 100))
                                diminishExposureBefore -= workerHapiness
                                If diminishExposureBefore > 0 And workerAtHex > 0 Then
                                    Call Helper_ZoneLog(hed.zoneId, "Hapiness for " & workerAtHex.ToString & "00 worker in " & hexX.ToString & "," & hexY.ToString & " decreased with " & diminishExposureBefore.ToString & " points due to exposure to Biohazard Level " & a.ToString & ".", LogType.PublicEconomy, LogType.WorkerHapinessChange, -1, 0)
                                End If
                                diminishExposureBefore = countBefore - workerAtHex
                                If diminishExposureBefore > 0 And workerAtHex > 0 Then
                                    Call Helper_ZoneLog(hed.zoneId, "Workers in " & hexX.ToString & "," & hexY.ToString & "decreased with " & (diminishExposureBefore * 100).ToString & " due to to exposure to Biohazard Level " & a.ToString & ".", LogType.PublicEconomy, LogType.WorkerChange, -1, 0)
                                End If
                            End If
                            If tempTemp < 0 Then
                                a = tempTemp
                                diminishExposureBefore = workerHapiness
                                countBefore = workerAtHex
                                workerHapiness -= CInt(Math.Abs(tempTemp / 5))
                                If workerHapiness < 0 Then workerHapiness = 0
                                If tempTemp <= -20 And tempTemp > -30 Then workerAtHex = Helper_DiminishValueByModifier(workerAtHex, (DrawMod.RandyNumber.Next(0, 10) / 100))
                                If tempTemp <= -30 And tempTemp > -40 Then workerAtHex = Helper_DiminishValueByModifier(workerAtHex, (DrawMod.RandyNumber.Next(5, 15) / 100))
                                If tempTemp <= -40 And tempTemp > -50 Then workerAtHex = Helper_DiminishValueByModifier(workerAtHex, (DrawMod.RandyNumber.Next(20, 30) / 100))
                                If tempTemp <= -50 And tempTemp > -60 Then workerAtHex = Helper_DiminishValueByModifier(workerAtHex, (DrawMod.RandyNumber.Next(40, 60) / 100))
                                If tempTemp <= -60 And tempTemp > -70 Then workerAtHex = Helper_DiminishValueByModifier(workerAtHex, (DrawMod.RandyNumber.Next(65, 85) / 100))
                                If tempTemp <= -70 Then workerAtHex = 0
                                diminishExposureBefore -= workerHapiness
                                If diminishExposureBefore > 0 And workerAtHex > 0 Then
                                    Call Helper_ZoneLog(hed.zoneId, "Hapiness for " & workerAtHex.ToString & "00 worker in " & hexX.ToString & "," & hexY.ToString & " decreased with " & diminishExposureBefore.ToString & " points due to effective temperature below " & a.ToString & "c.", LogType.PublicEconomy, LogType.WorkerHapinessChange, -1, 0)
                                End If
                                diminishExposureBefore = countBefore - workerAtHex
                                If diminishExposureBefore > 0 And workerAtHex > 0 Then
                                    Call Helper_ZoneLog(hed.zoneId, "Workers in " & hexX.ToString & "," & hexY.ToString & " decreased with " & (diminishExposureBefore * 100).ToString & " due to effective temperature below " & a.ToString & "c.", LogType.PublicEconomy, LogType.WorkerChange, -1, 0)
                                End If
                            End If
                            ' originalRad is already a level from 0 to 9 here, after the banding
                            ' above.
                            If originalRad > 0 Then
                                a = originalRad
                                diminishExposureBefore = workerHapiness
                                countBefore = workerAtHex
                                workerHapiness -= originalRad
                                If workerHapiness < 0 Then workerHapiness = 0
                                If originalRad = 4 Then workerAtHex = Helper_DiminishValueByModifier(workerAtHex, (DrawMod.RandyNumber.Next(0, 10) / 100))
                                If originalRad = 5 Then workerAtHex = Helper_DiminishValueByModifier(workerAtHex, (DrawMod.RandyNumber.Next(5, 15) / 100))
                                If originalRad = 6 Then workerAtHex = Helper_DiminishValueByModifier(workerAtHex, (DrawMod.RandyNumber.Next(15, 25) / 100))
                                If originalRad = 7 Then workerAtHex = Helper_DiminishValueByModifier(workerAtHex, (DrawMod.RandyNumber.Next(30, 40) / 100))
                                If originalRad = 8 Then workerAtHex = Helper_DiminishValueByModifier(workerAtHex, (DrawMod.RandyNumber.Next(50, 60) / 100))
                                If originalRad = 9 Then workerAtHex = Helper_DiminishValueByModifier(workerAtHex, (DrawMod.RandyNumber.Next(70, 90) / 100))
                                diminishExposureBefore -= workerHapiness
                                If diminishExposureBefore > 0 And workerAtHex > 0 Then
                                    Call Helper_ZoneLog(hed.zoneId, "Hapiness for " & workerAtHex.ToString & "00 worker in " & hexX.ToString & "," & hexY.ToString & " decreased with " & diminishExposureBefore.ToString & " points due to exposure to Radiation Hazard Level " & a.ToString & ".", LogType.PublicEconomy, LogType.WorkerHapinessChange, -1, 0)
                                End If
                                diminishExposureBefore = countBefore - workerAtHex
                                If diminishExposureBefore > 0 And workerAtHex > 0 Then
                                    Call Helper_ZoneLog(hed.zoneId, "Workers in " & hexX.ToString & "," & hexY.ToString & " decreased with " & (diminishExposureBefore * 100).ToString & " due to to exposure to Radiation Hazard Level " & a.ToString & ".", LogType.PublicEconomy, LogType.WorkerChange, -1, 0)
                                End If
                            End If
                            ' Worker combat losses are logged under the PrivateEconomy and
                            ' PopChange types, the same as population combat.
                            If overrulePercKill > 0 And workerAtHex > 0 Then
                                countBefore = workerAtHex
                                workerAtHex -= CInt(Math.Floor(workerAtHex * overrulePercKill / 100))
                                diminishExposureBefore = countBefore - workerAtHex
                                If diminishExposureBefore > 0 Then
                                    Call Helper_ZoneLog(hed.zoneId, "Workers in " & hexX.ToString & "," & hexY.ToString & " decreased with " & (diminishExposureBefore * 100).ToString & " due to combat.", LogType.PrivateEconomy, LogType.PopChange, -1, 0)
                                End If
                            End If
                            ' Colonists and recruits lose only head count, not happiness.
                            If tempAtmosphere > 0 Then
                                a = tempAtmosphere
                                ' Colonist counts come from the location stock only on the
                                ' location hex. On every other hex these rules see a count of 0.
                                countBefore = colonistsAtHex
                                If tempAtmosphere = 2 Then colonistsAtHex = Helper_DiminishValueByModifier(colonistsAtHex, (DrawMod.RandyNumber.Next(0, 5) / 100))
                                If tempAtmosphere = 3 Then colonistsAtHex = Helper_DiminishValueByModifier(colonistsAtHex, (DrawMod.RandyNumber.Next(5, 25) / 100))
                                If tempAtmosphere = 4 Then colonistsAtHex = Helper_DiminishValueByModifier(colonistsAtHex, (DrawMod.RandyNumber.Next(25, 50) / 100))
                                diminishExposureBefore = countBefore - colonistsAtHex
                                If diminishExposureBefore > 0 Then
                                    Call Helper_ZoneLog(hed.zoneId, "Colonists/Recruits in " & hexX.ToString & "," & hexY.ToString & " decreased with " & (diminishExposureBefore * 100).ToString & " due to to exposure to Atmospheric Hazard Level " & a.ToString & ".", LogType.PublicEconomy, LogType.WorkerChange, -1, 0)
                                End If
                            End If
                            If tempBio > 0 Then
                                a = tempBio
                                countBefore = colonistsAtHex
                                If tempBio = 2 Then colonistsAtHex = Helper_DiminishValueByModifier(colonistsAtHex, (DrawMod.RandyNumber.Next(0, 5) / 100))
                                If tempBio = 3 Then colonistsAtHex = Helper_DiminishValueByModifier(colonistsAtHex, (DrawMod.RandyNumber.Next(5, 25) / 100))
                                If tempBio = 4 Then colonistsAtHex = Helper_DiminishValueByModifier(colonistsAtHex, (DrawMod.RandyNumber.Next(25, 50) / 100))
                                diminishExposureBefore = countBefore - colonistsAtHex
                                If diminishExposureBefore > 0 Then
                                    Call Helper_ZoneLog(hed.zoneId, "Colonists/Recruits in " & hexX.ToString & "," & hexY.ToString & "decreased with " & (diminishExposureBefore * 100).ToString & " due to to exposure to Biohazard Level " & a.ToString & ".", LogType.PublicEconomy, LogType.WorkerChange, -1, 0)
                                End If
                            End If
                            If tempTemp < 0 Then
                                a = tempTemp
                                countBefore = colonistsAtHex
                                If tempTemp <= -20 And tempTemp > -30 Then colonistsAtHex = Helper_DiminishValueByModifier(colonistsAtHex, (DrawMod.RandyNumber.Next(0, 10) / 100))
                                If tempTemp <= -30 And tempTemp > -40 Then colonistsAtHex = Helper_DiminishValueByModifier(colonistsAtHex, (DrawMod.RandyNumber.Next(5, 15) / 100))
                                If tempTemp <= -40 And tempTemp > -50 Then colonistsAtHex = Helper_DiminishValueByModifier(colonistsAtHex, (DrawMod.RandyNumber.Next(20, 30) / 100))
                                If tempTemp <= -50 And tempTemp > -60 Then colonistsAtHex = Helper_DiminishValueByModifier(colonistsAtHex, (DrawMod.RandyNumber.Next(40, 60) / 100))
                                If tempTemp <= -60 And tempTemp > -70 Then colonistsAtHex = Helper_DiminishValueByModifier(colonistsAtHex, (DrawMod.RandyNumber.Next(65, 85) / 100))
                                If tempTemp <= -70 Then colonistsAtHex = 0
                                diminishExposureBefore = countBefore - colonistsAtHex
                                If diminishExposureBefore > 0 Then
                                    Call Helper_ZoneLog(hed.zoneId, "Colonists/Recruits in " & hexX.ToString & "," & hexY.ToString & " decreased with " & (diminishExposureBefore * 100).ToString & " due to effective temperature below " & a.ToString & "c.", LogType.PublicEconomy, LogType.WorkerChange, -1, 0)
                                End If
                            End If
                            ' Colonists use originalRad, the same treated level as workers.
                            If originalRad > 0 Then
                                a = originalRad
                                countBefore = colonistsAtHex
                                If originalRad = 4 Then colonistsAtHex = Helper_DiminishValueByModifier(colonistsAtHex, (DrawMod.RandyNumber.Next(0, 10) / 100))
                                If originalRad = 5 Then colonistsAtHex = Helper_DiminishValueByModifier(colonistsAtHex, (DrawMod.RandyNumber.Next(5, 15) / 100))
                                If originalRad = 6 Then colonistsAtHex = Helper_DiminishValueByModifier(colonistsAtHex, (DrawMod.RandyNumber.Next(15, 25) / 100))
                                If originalRad = 7 Then colonistsAtHex = Helper_DiminishValueByModifier(colonistsAtHex, (DrawMod.RandyNumber.Next(30, 40) / 100))
                                If originalRad = 8 Then colonistsAtHex = Helper_DiminishValueByModifier(colonistsAtHex, (DrawMod.RandyNumber.Next(50, 60) / 100))
                                If originalRad = 9 Then colonistsAtHex = Helper_DiminishValueByModifier(colonistsAtHex, (DrawMod.RandyNumber.Next(70, 90) / 100))
                                diminishExposureBefore = countBefore - colonistsAtHex
                                If diminishExposureBefore > 0 Then
                                    Call Helper_ZoneLog(hed.zoneId, "Colonists/Recruits in " & hexX.ToString & "," & hexY.ToString & " decreased with " & (diminishExposureBefore * 100).ToString & " due to to exposure to Radiation Hazard Level " & a.ToString & ".", LogType.PublicEconomy, LogType.WorkerChange, -1, 0)
                                End If
                            End If
                            ' The combat kill is floored, as for population and workers.
                            If overrulePercKill > 0 And colonistsAtHex > 0 Then
                                countBefore = colonistsAtHex
                                colonistsAtHex -= CInt(Math.Floor(colonistsAtHex * overrulePercKill / 100))
                                diminishExposureBefore = countBefore - colonistsAtHex
                                If diminishExposureBefore > 0 Then
                                    Call Helper_ZoneLog(hed.zoneId, "Colonists/Recruits in " & hexX.ToString & "," & hexY.ToString & " decreased with " & (diminishExposureBefore * 100).ToString & " due to combat.", LogType.PrivateEconomy, LogType.PopChange, -1, 0)
                                End If
                            End If
                            'diminish free folk
                            If tempRad > 0 Then
                                ' Whether free folk are hit at all depends on the population's
                                ' treated level. How much they lose depends on their own raw-based
                                ' level. Levels 1 to 3 bring no loss here.
                                a = tempRadBefore
                                ' Free folk are changed directly in hed.hexFreeFolk, not in a
                                ' local copy. The new value is already in hed when the loop moves
                                ' on.
                                countBefore = hed.hexFreeFolk.Value(hexX, hexY)
                                ' The bands match those for population and workers, but the level
                                ' here comes from raw radiation less 500.
                                If tempRadBefore = 4 Then hed.hexFreeFolk.Value(hexX, hexY) = Helper_DiminishValueByModifier(hed.hexFreeFolk.Value(hexX, hexY), (DrawMod.RandyNumber.Next(0, 10) / 100))
                                If tempRadBefore = 5 Then hed.hexFreeFolk.Value(hexX, hexY) = Helper_DiminishValueByModifier(hed.hexFreeFolk.Value(hexX, hexY), (DrawMod.RandyNumber.Next(5, 15) / 100))
                                If tempRadBefore = 6 Then hed.hexFreeFolk.Value(hexX, hexY) = Helper_DiminishValueByModifier(hed.hexFreeFolk.Value(hexX, hexY), (DrawMod.RandyNumber.Next(15, 25) / 100))
                                If tempRadBefore = 7 Then hed.hexFreeFolk.Value(hexX, hexY) = Helper_DiminishValueByModifier(hed.hexFreeFolk.Value(hexX, hexY), (DrawMod.RandyNumber.Next(30, 40) / 100))
                                If tempRadBefore = 8 Then hed.hexFreeFolk.Value(hexX, hexY) = Helper_DiminishValueByModifier(hed.hexFreeFolk.Value(hexX, hexY), (DrawMod.RandyNumber.Next(50, 60) / 100))
                                If tempRadBefore = 9 Then hed.hexFreeFolk.Value(hexX, hexY) = Helper_DiminishValueByModifier(hed.hexFreeFolk.Value(hexX, hexY), (DrawMod.RandyNumber.Next(70, 90) / 100))
                                diminishExposureBefore = countBefore - hed.hexFreeFolk.Value(hexX, hexY)
                                If diminishExposureBefore > 0 Then
                                    Call Helper_ZoneLog(hed.zoneId, "Free Folk in " & hexX.ToString & "," & hexY.ToString & " decreased with " & (diminishExposureBefore * 100).ToString & " due to to exposure to Radiation Hazard Level " & a.ToString & ".", LogType.PrivateEconomy, LogType.PopChange, -1, 0)
                                End If

                                ' Free folk losses also come off the hex's freefolk library value,
                                ' floored at 0, and count toward the zone's free folk loss.
                                If diminishExposureBefore > 0 Then
                                    ' exposureFFL collects free folk lost across all hexes for the
                                    ' zone total after the loop.
                                    exposureFFL += diminishExposureBefore
                                    ' The freefolk library value on the hex is kept in step with
                                    ' hed.hexFreeFolk by subtracting the same loss.
                                    ffeindex = DrawMod.TGame.Data.FindLibVar("freefolk", datalib)
                                    hv = DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(ffeindex)
                                    hv -= diminishExposureBefore
                                    If hv < 0 Then hv = 0
                                    DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).SetHexLibVarValue(ffeindex, hv)
                                End If
                            End If
                            ' Combat applies to free folk on every processed hex, even where
                            ' radiation did not reach them.
                            If overrulePercKill > 0 Then
                                countBefore = hed.hexFreeFolk.Value(hexX, hexY)
                                ' Example: 15 free folk at 20% lose floor(3) = 3, leaving 12.
                                hed.hexFreeFolk.Value(hexX, hexY) -= CInt(Math.Floor(hed.hexFreeFolk.Value(hexX, hexY) * overrulePercKill / 100))
                                diminishExposureBefore = countBefore - hed.hexFreeFolk.Value(hexX, hexY)
                                If diminishExposureBefore > 0 Then
                                    Call Helper_ZoneLog(hed.zoneId, "Free Folk in " & hexX.ToString & "," & hexY.ToString & " decreased with " & (diminishExposureBefore * 100).ToString & " due to combat.", LogType.PrivateEconomy, LogType.PopChange, -1, 0)
                                End If
                                ' The countBefore test leaves out hexes that had no free folk.
                                If diminishExposureBefore > 0 And countBefore > 0 Then
                                    exposureFFL += diminishExposureBefore
                                    ffeindex = DrawMod.TGame.Data.FindLibVar("freefolk", datalib)
                                    hv = DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).GetHexLibVarValue(ffeindex)
                                    hv -= diminishExposureBefore
                                    If hv < 0 Then hv = 0
                                    DrawMod.TGame.Data.MapObj(0).HexObj(hexX, hexY).SetHexLibVarValue(ffeindex, hv)
                                End If
                            End If
                        End If
                        ' Totals are built in pass 2 only, so pass 1 never counts a loss.
                        If z2 = 2 Then
                            ' Each loss total compares a group with its count at the start of this
                            ' hex.
                            If popAtHex < popAtHexBefore Then
                                diminishExposure = popAtHexBefore - popAtHex
                                tempExposurePopLoss += diminishExposure
                            End If
                            If popHapiness < popHapinessBefore Then
                                diminishExposure = popHapinessBefore - popHapiness
                                ' Happiness loss is weighted by the head count still alive on the
                                ' hex, so a hex that lost everyone adds nothing.
                                tempExposurePopHapinessCount += popAtHex
                                tempExposurePopHapinessLoss += popAtHex * diminishExposure
                            End If
                            If workerAtHex < workerAtHexBefore Then
                                diminishExposure = workerAtHexBefore - workerAtHex
                                tempExposureWorkerLoss += diminishExposure
                            End If
                            If workerHapiness < workerHapinessBefore Then
                                diminishExposure = workerHapinessBefore - workerHapiness
                                ' Worker happiness loss is weighted by surviving workers in the
                                ' same way, then divided by hed.worker after the loop.
                                tempExposureWorkerHapinessCount += workerAtHex
                                tempExposureWorkerHapinessLoss += workerAtHex * diminishExposure
                            End If
                            If colonistsAtHex < colonistsAtHexBefore Then
                                diminishExposure = colonistsAtHexBefore - colonistsAtHex
                                ' Colonist losses are only totalled here. They are taken from the
                                ' location stock after the loop.
                                tempExposureColonistLoss += diminishExposure
                            End If
                        End If
                    End If
                Next
            Next
            ' The zone happiness drop is the loss weighted by head count, divided by the zone
            ' total before this turn's deaths are subtracted below. Example: 20 pop losing 6
            ' points plus 10 pop losing 3 gives 150, and over hed.pop 50 that is a drop of 3.
            If hed.pop > 0 Then
                If tempExposurePopHapinessCount > 0 Then
                    ' CInt rounds half to even. Example: a weighted loss of 90 over hed.pop 36 is
                    ' 2.5, which gives 2.
                    diminCount = CInt(tempExposurePopHapinessLoss / hed.pop)
                    hed.popHapiness -= diminCount
                    If hed.popHapiness < 0 Then hed.popHapiness = 0
                End If
                If tempExposurePopLoss > 0 Then
                    ' The loss is stored in hed before it is subtracted, so callers can read how
                    ' many were lost this turn.
                    hed.tempExposurePopLoss = tempExposurePopLoss
                    ' Never let zone population go below zero.
                    hed.pop -= tempExposurePopLoss
                    If 0 > hed.pop Then hed.pop = 0
                End If
            End If
            If hed.worker > 0 Then
                If tempExposureWorkerHapinessCount > 0 Then
                    ' Example: 8 workers each losing 5 give 40, and over hed.worker 10 that is a
                    ' drop of 4.
                    diminCount = CInt(tempExposureWorkerHapinessLoss / hed.worker)
                    hed.workerHapiness -= diminCount
                    If hed.workerHapiness < 0 Then hed.workerHapiness = 0
                End If
                If tempExposureWorkerLoss > 0 Then
                    ' Like population, the worker loss is stored on hed for callers and the total
                    ' is floored at 0.
                    hed.tempExposureWorkerLoss = tempExposureWorkerLoss
                    hed.worker -= tempExposureWorkerLoss
                    If 0 > hed.worker Then hed.worker = 0
                End If
            End If
            ' Free folk totals are reduced only when the zone already had free folk. The loss is
            ' also stored in hed for callers.
            If hed.freeFolk > 0 Then
                If exposureFFL > 0 Then
                    hed.freeFolk -= exposureFFL
                    hed.tempExposureFreeFolkLoss = exposureFFL
                End If
            End If
            If hed.locNr > -1 Then
                ' Stocks are read again after the loop, so the colonist losses are charged against
                ' the location's current amounts.
                ResAvaRes = game.Data.LocObj(hed.locNr).items.list.FindWeight(12, -1, -1, -1, -1, -1)
                ResAvaRec = game.Data.LocObj(hed.locNr).items.list.FindWeight(9, -1, -1, -1, -1, -1)
                If (ResAvaRes > 0 Or ResAvaRec > 0) And tempExposureColonistLoss > 0 Then

                    ' Colonist losses are taken from the item 9 and item 12 stocks in proportion
                    ' to their size. Example: stocks 30 and 10 with a loss of 8. resPerc is 0.8,
                    ' so item 9 loses 30 - 24 = 6. The remaining 2 come off item 12.
                    resDiff = ResAvaRes + ResAvaRec
                    a = resDiff - tempExposureColonistLoss
                    resPerc = a / resDiff
                    ' b equals tempExposureColonistLoss, the amount to remove across both stocks.
                    b = resDiff - a
                    ' When only one stock is above zero, the whole loss comes off that one.
                    If ResAvaRec > 0 AndAlso ResAvaRes = 0 Then
                        ResAvaRec -= b
                    ElseIf ResAvaRes > 0 AndAlso ResAvaRec = 0 Then
                        ResAvaRes -= b
                    ElseIf ResAvaRec > 0 AndAlso ResAvaRes > 0 Then
                        c = ResAvaRec - CInt(ResAvaRec * resPerc)
                        ' Never take more from item 9 than the total loss. Whatever is left of b
                        ' is charged to item 12.
                        If c > b Then c = b
                        ResAvaRec -= c : b -= c
                        ResAvaRes -= b
                    End If
                    ' Losses larger than the stocks leave both at 0. Example: item 9 at 3 and item
                    ' 12 at 1 with a loss of 8 end at 0 and 0.
                    If ResAvaRec < 0 Then ResAvaRec = 0
                    If ResAvaRes < 0 Then ResAvaRes = 0
                    ' Only stock entries that already exist are updated. A FindNr result of -1
                    ' leaves that item untouched.
                    value = game.Data.LocObj(hed.locNr).items.list.FindNr(9, -1, -1, -1, -1, -1)
                    If value > -1 Then game.Data.LocObj(hed.locNr).items.list.Weight(value) = ResAvaRec
                    value = game.Data.LocObj(hed.locNr).items.list.FindNr(12, -1, -1, -1, -1, -1)
                    If value > -1 Then game.Data.LocObj(hed.locNr).items.list.Weight(value) = ResAvaRes
                End If
            End If
        End If
        ' Feeding runs only for regtype 1 with a location. Each unit of items 9 and 12 eats one
        ' unit of item 7.
        If hed.regtype = 1 And hed.locNr > -1 Then
            ' Stocks are read again here, after any colonist losses were written to them above.
            ResAvaRec = game.Data.LocObj(hed.locNr).items.list.FindWeight(9, -1, -1, -1, -1, -1)
            ResAvaRes = game.Data.LocObj(hed.locNr).items.list.FindWeight(12, -1, -1, -1, -1, -1)
            If ResAvaRec < 0 Then ResAvaRec = 0
            If ResAvaRes < 0 Then ResAvaRes = 0

            ' Item 7 is the food stock, and a negative reading counts as none.
            ResAvaFood = game.Data.LocObj(hed.locNr).items.list.FindWeight(7, -1, -1, -1, -1, -1)
            If ResAvaFood < 0 Then ResAvaFood = 0

            ' With no colonists or recruits there is nothing to feed, and no log is written.
            If ResAvaRec > 0 Or ResAvaRes > 0 Then
                ' Each head eats exactly one unit, so full feeding needs food at least equal to
                ' items 9 plus 12.
                If ResAvaFood >= ResAvaRec + ResAvaRes Then
                    If hed.locNr > -1 Then
                        ' Log 302 records the food eaten and log 303 the food required. They are
                        ' equal only when supply covers the need.
                        game.Data.LocObj(hed.locNr).AddLog(302, 7, 0, ResAvaRec + ResAvaRes)
                        game.Data.LocObj(hed.locNr).AddLog(303, 7, 0, ResAvaRec + ResAvaRes)
                    End If
                    ' The remaining stock is passed to Add for item 7 with the True flag. Example:
                    ' food 50 with 30 and 10 heads leaves 10.
                    ResAvaFood -= ResAvaRec + ResAvaRes
                    game.Data.LocObj(hed.locNr).items.list.Add(7, ResAvaFood, 0, 0, 0, 0, 0, True, False)
                    ' The message reports the amount eaten, items 9 plus 12, not the food left.
                    Call Helper_ZoneLog(hed.zoneId, "Recruits and Colonists consumed " & (ResAvaRec + ResAvaRes).ToString & " food. ", LogType.PublicEconomy, -1, 0)
                Else
                    If hed.locNr > -1 Then
                        ' In a shortage, everything stored is recorded as eaten against the full
                        ' need.
                        game.Data.LocObj(hed.locNr).AddLog(302, 7, 0, ResAvaFood)
                        game.Data.LocObj(hed.locNr).AddLog(303, 7, 0, ResAvaRec + ResAvaRes)
                    End If
                    ' This message reads the stored food before any change is written.
                    Call Helper_ZoneLog(hed.zoneId, "Recruits and Colonists had a lack of food and only consumed " & game.Data.LocObj(hed.locNr).items.list.FindWeight(7, -1, -1, -1, -1, -1).ToString & " of " & (ResAvaRec + ResAvaRes).ToString & " of food needed. ", LogType.PublicEconomy, -1, 0)
                    ' The shortage fraction is the unfed share of the need, quartered. Example: a
                    ' need of 40 with food 10 gives (40 - 10) / 40 = 0.75, then 0.1875.
                    sngValue = (ResAvaRec + ResAvaRes - ResAvaFood) / (ResAvaRec + ResAvaRes)
                    sngValue = sngValue / 4
                    ' Ceiling means any shortage costs at least one head from a non-empty stock.
                    ' Example: 30 of item 9 at 0.1875 loses ceiling(5.625) = 6, leaving 24.
                    value = Math.Ceiling(ResAvaRec * sngValue)
                    ResAvaRec -= value
                    If 0 > ResAvaRec Then ResAvaRec = 0
                    game.Data.LocObj(hed.locNr).items.list.Add(9, ResAvaRec, 0, 0, 0, 0, 0, True, False)
                    ' Continuing the example, 10 of item 12 loses ceiling(1.875) = 2, leaving 8.
                    value = Math.Ceiling(ResAvaRes * sngValue)
                    ResAvaRes -= value
                    If 0 > ResAvaRes Then ResAvaRes = 0
                    game.Data.LocObj(hed.locNr).items.list.Add(12, ResAvaRes, 0, 0, 0, 0, 0, True, False)
                    ' All food is eaten in a shortage, so 0 is passed for item 7.
                    game.Data.LocObj(hed.locNr).items.list.Add(7, 0, 0, 0, 0, 0, 0, True, False)
                End If
            End If
        End If
    End Sub
End Class
