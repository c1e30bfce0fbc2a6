' Runs one turn of a seaborne piracy operation for the regime whose index is game.Data.Turn,
' starting from one of its zones described by hed. It numbers the map's land regions, then uses
' seeded random rolls to pick a trader and a coastal enemy zone. It chooses a landing hex next to
' that trader's zones, declares war, claims the hex and moves up to four of the regime's units
' there per call. Progress is kept in the regime-keys stringlist under mth, mthSource, mthTarget,
' mthMajor, mthState, mthX and mthY. These are read at the start and written back only when the
' method runs to its end, so every early Exit Sub leaves them unchanged.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' hed supplies the zone, culture, location, regime and stringlist slots, and gains militia
    ''' manpower and equipment during transport. datalib names the library searched for the hexname
    ''' variable when a new colony hex is named.
    ''' </summary>
    Public Sub Pirate_Operations(ByRef hed As HelperEconomyData, ByVal datalib As String)
        Dim id, v1, v2 As Integer
        Dim tsunderway As Boolean

        ' Trader keys, trader credits, trader-to-regime relations and the history log are resolved
        ' once to stringlist indexes. mth is used as the trader row id in all three trader lists.
        Dim slotTraderKeys As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim slotTraderCredits As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim slotTraderRelations As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        Dim slotHistory As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 559, 0, 0))

        Dim tempi, tempi2, tempi3, tempi4, tempi5, tempi6, tempi7, tempi8, tempi9, tempj As Integer
        Dim tempmap, tempmap2 As Coordinate
        Dim tempstring1, tempstring2, tempstring3 As String
        Dim aggression As Integer
        Dim traderAggression As Integer
        Dim alien As Integer
        Dim alienaggression As Integer
        Dim nonhuman As Integer
        Dim piracysuppression As Integer
        Dim traderId As Integer

        ' Nothing happens when navy play is off or for turn values below 2. game.Data.Turn is also
        ' compared against unit and hex regimes, so here it serves as the acting regime's index.
        If DrawMod.TGame.EventRelatedObj.Helper_NavyEnabled() = False Then Exit Sub

        If game.Data.Turn < 2 Then Exit Sub

        'extra
        If game.Data.Turn = 10 Then
            id = id
        End If

        Dim culture As Integer = hed.zoneCultureId
        ' A zone without a culture id cannot run the culture checks below.
        If culture < 1 Then Exit Sub
        Dim cultureregime As Integer = Val(game.Data.StringListObj(hed.slotCulture).GetData(0, culture, 2))
        Dim culturepop As Integer = Val(game.Data.StringListObj(hed.slotCulture).GetData(0, culture, 1))
        Dim freefolk As Integer = Val(game.Data.StringListObj(hed.slotCultureKeys).GetData2(0, culture, 1, "ZeroFreeFolk", 2))
        aggression = Val(game.Data.StringListObj(hed.slotCultureKeys).GetData2(0, culture, 1, "agression", 2))
        alien = Val(game.Data.StringListObj(hed.slotCultureKeys).GetData2(0, culture, 1, "alien", 2))
        nonhuman = Val(game.Data.StringListObj(hed.slotCultureKeys).GetData2(0, culture, 1, "nonhuman", 2))
        alienaggression = Val(game.Data.StringListObj(hed.slotCultureKeys).GetData2(0, culture, 1, "alienAggression", 2))
        ' Alien cultures use their alienAggression value instead. aggression later gates target
        ' selection and sets how many units go abroad.
        If alien = 1 Then aggression = alienaggression

        'culture filter
        Dim foot As Boolean = False
        If alien = 1 Then alien = alien
        ' Only cultures that are not nonhuman, or are alien, and that have no ZeroFreeFolk value
        ' above 0 take part. Any other culture returns before the stored operation is touched.
        If (nonhuman < 1 Or alien = 1) And freefolk < 1 Then foot = True
        If foot = False Then Exit Sub

        '===============================
        'get a list of our current ships
        '===============================
        Dim listOfUnits As New SimpleList
        ' Collects the acting regime's placed units that are not predefined and have a Historical
        ' value. The same filter is used again later to split units into those at home and those
        ' abroad.
        For i As Integer = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime <> game.Data.Turn Then Continue For
            If (game.Data.UnitObj(i).PreDef = -1) Then
                If game.Data.UnitObj(i).X > -1 Then
                    If game.Data.UnitObj(i).Historical > -1 Then
                        listOfUnits.Add(i, 1, 0, 0, 0, 0, 0, True, False)
                    End If
                End If
            End If
        Next i

        ' Counter holds the last index, so the call ends when fewer than six such units exist.
        If listOfUnits.Counter <= 4 Then Exit Sub

        '=================================================================================================
        'get the amount of land zones/hexes this group of ships could reach, and get a count of enemy land
        '=================================================================================================
        Dim nmatrix As New AIMatrix(game.DC2AIObj)
        Dim nmatrix2 As New AIMatrix(game.DC2AIObj)
        Dim counter As Integer = 0
        Dim loopagain As Boolean = True

        Dim listOfZones_nationality As New SimpleList
        Dim listOfZones_enemies As New SimpleList

        'array to store pirate raid chance
        Dim pirateraid(game.Data.StringListObj(hed.slotZones).GetHighestValue(0, False) + 100) As Integer
        Dim landzonecount As Integer
        Dim landzonecount_halfnavy As Integer
        Dim landhexcount As Integer
        Dim landlogisticssize As Integer
        Dim landlogisticswidth As Integer
        Dim landlogisticsheight As Integer

        ' tempmatrix caches each hex's Zones library value and tempmatrix_halfnav its FreeFolk
        ' value, so the many scans below read plain arrays instead of hex objects.
        Dim tempmatrix As New AIMatrix(game.DC2AIObj)
        Dim tempmatrix_halfnav As New AIMatrix(game.DC2AIObj)

        '----get base arrays ready for smooth (bss)
        landlogisticswidth = game.Data.MapObj(0).MapWidth
        landlogisticsheight = game.Data.MapObj(0).MapHeight
        ' Both library variables are looked up by name in SE_Data. Their indexes drive every
        ' per-hex read and write of zone and FreeFolk values.
        Dim varid1 As Integer = game.Data.FindLibVar("Zones", "SE_Data")
        Dim varid2 As Integer = game.Data.FindLibVar("FreeFolk", "SE_Data")

        ' idx1 points at the FreeFolk variable and idx2 at the Zones variable. The crossed names
        ' matter when the landing hex is written to and re-read after the landing.
        Dim idx1 As Integer = varid2
        Dim idx2 As Integer = varid1

        For x As Integer = 0 To landlogisticswidth
            For y As Integer = 0 To landlogisticsheight
                tempmatrix.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(varid1)
                tempmatrix_halfnav.Value(x, y) = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(varid2)
            Next
        Next

        '----expand on basearrays to counter operations
        While loopagain = True
            loopagain = False
            For x As Integer = 0 To game.Data.MapObj(0).MapWidth
                For y As Integer = 0 To game.Data.MapObj(0).MapHeight

                    '-count landzonecount
                    landhexcount += 1
                    If game.HandyFunctionsObj.IsHexSea(x, y, 0) = True Then landzonecount_halfnavy += 1
                    '-

                    If nmatrix.Value(x, y) < 1 Then
                        If game.HandyFunctionsObj.IsHexSea(x, y, 0) = False Then

                            ' Labels start at 1 and follow scan order, x outer and y inner. A
                            ' value of 0 stays on sea hexes.
                            counter += 1
                            nmatrix.Value(x, y) = counter
                            ' Spreads the new label out from this hex. The full-map scan below
                            ' then treats every hex carrying that label as part of the region.
                            nmatrix.ExpandUniquesValuesForAnyRegime(9999, False, -1)
                            loopagain = True

                            ' The starting hex is marked coastal here only when it has a zone. The
                            ' scan below marks every coastal hex of the region either way.
                            If tempmatrix.Value(x, y) > 0 AndAlso game.HandyFunctionsObj.IsHexNextToSea(x, y, 0) Then
                                nmatrix2.Value(x, y) = counter
                            End If

                            ' tempi counts region hexes owned by the acting regime and tempi2 all
                            ' the others. Each coastal hex adds one to its zone's pirateraid
                            ' count, and that count later weights target zones.
                            tempi = 0
                            tempi2 = 0
                            For xx As Integer = 0 To game.Data.MapObj(0).MapWidth
                                For yy As Integer = 0 To game.Data.MapObj(0).MapHeight
                                    If nmatrix.Value(xx, yy) = counter Then
                                        If game.Data.MapObj(0).HexObj(xx, yy).Regime = game.Data.Turn Then
                                            tempi += 1
                                        Else
                                            tempi2 += 1
                                        End If
                                        If game.HandyFunctionsObj.IsHexNextToSea(xx, yy, 0) = True Then
                                            pirateraid(tempmatrix.Value(xx, yy)) += 1
                                            nmatrix2.Value(xx, yy) = counter
                                        End If
                                    End If
                                Next
                            Next
                            ' listOfZones_enemies keeps one entry per region label. Below it is
                            ' only queried to check whether a stored source label still exists.
                            listOfZones_nationality.Add(counter, 0, tempi + tempi2, 0, 0, 0, 0, True, False)
                            listOfZones_enemies.Add(counter, 0, tempi, 0, 0, 0, tempi, True, False)

                            If tempmatrix.Value(x, y) > 0 Then
                                landlogisticssize += 1
                                If (tempi + tempi2) > 4 Then landzonecount += 1
                            End If
                        End If
                    End If
                Next
            Next
        End While
        '-------

        '================================================================================
        'get target from MTH bookmark in regime keys, if there is one available
        '================================================================================
        Dim mth As Integer = Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, hed.regid, 1, "mth", 2))
        Dim mthX As Integer = Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, hed.regid, 1, "mthX", 2))
        Dim mthY As Integer = Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, hed.regid, 1, "mthY", 2))
        Dim mthSource As Integer = Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, hed.regid, 1, "mthSource", 2))
        Dim mthTarget As Integer = Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, hed.regid, 1, "mthTarget", 2))
        Dim mthMajor As Integer = Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, hed.regid, 1, "mthMajor", 2))
        Dim mthState As Integer = Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, hed.regid, 1, "mthState", 2))
        ' protector and master are regime ids that never become targets. They are read here but
        ' not written back.
        Dim protector As Integer = Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, hed.regid, 1, "protector", 2))
        Dim master As Integer = Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, hed.regid, 1, "master", 2))
        If mthX > 0 Then id = id

        '-----------------------------------------------
        'get x y from location or else fall back on zone
        '-----------------------------------------------
        Dim sourceX As Integer
        Dim sourceY As Integer
        Dim terrain As Integer
        ' Without a valid location the zone's own row supplies the coordinates. The call ends when
        ' column 8 holds no regime id, when column 1 holds 2, or when the zone has no X
        ' coordinate.
        If hed.locId < 1 Or hed.locNr < 0 Then
            terrain = Val(game.Data.StringListObj(hed.slotZones).GetData(0, hed.zoneId, 1))
            tempi = Val(game.Data.StringListObj(hed.slotZones).GetData(0, hed.zoneId, 8))
            sourceX = Val(game.Data.StringListObj(hed.slotZones).GetData(0, hed.zoneId, 10))
            sourceY = Val(game.Data.StringListObj(hed.slotZones).GetData(0, hed.zoneId, 11))
            If tempi < 1 Then Exit Sub
            If terrain = 2 Then Exit Sub
            If sourceX = -1 Then Exit Sub
        Else
            sourceX = game.Data.LocObj(hed.locNr).X
            sourceY = game.Data.LocObj(hed.locNr).Y
        End If
        '------
        id = nmatrix.Value(sourceX, sourceY)

        '---------------------------------------
        'if no source is stored, or it no longer
        'exists, use ours and reset the operation
        '---------------------------------------
        If mthSource < 1 Then
            ' A stored source label that no longer matches any region drops the whole operation,
            ' so a new one starts from this zone's region. After this, only a zone standing on the
            ' stored source region goes on past the check that follows.
            mthSource = id
        ElseIf listOfZones_enemies.FindNr(mthSource, -1, -1, -1, -1, -1) = -1 Then
            mthSource = id
            mth = 0
            mthTarget = 0
            mthMajor = 0
            mthState = 0
            mthX = 0
            mthY = 0
        End If

        '------------------------------------------------------------
        'if target is not our coast/not in the officially assigned
        'pirate host regime zone, do not try to pirate with AI ships
        '------------------------------------------------------------
        If id <> mthSource Then Exit Sub

        ' Row 42 of the game keys picks one of four presets, and any other value keeps the
        ' defaults set here. A higher oIndex widens the search range, lowers the aggression bar
        ' and raises the roll bar. It also tolerates more operations already aimed at the same
        ' target, and is subtracted in the round checks, allowing earlier raids.
        Dim oIndex As Integer = Val(game.Data.StringListObj(hed.slotGameKeys).GetData(0, 42, 2))
        Dim startPiracyChance As Integer = 19
        Dim targetIndex As Integer = 10
        Dim piracyThreshhold As Integer = 50
        Dim minShipCount As Integer = 2

        If oIndex = 30 Then
            startPiracyChance = 48
            targetIndex = 2
            piracyThreshhold = 80
            minShipCount = 8
        ElseIf oIndex = 20 Then
            startPiracyChance = 36
            targetIndex = 5
            piracyThreshhold = 60
            minShipCount = 4
        ElseIf oIndex = 10 Then
            startPiracyChance = 24
            targetIndex = 10
            piracyThreshhold = 40
            minShipCount = 2
        ElseIf oIndex = 0 Then
            startPiracyChance = 16
            targetIndex = 20
            piracyThreshhold = 20
            minShipCount = 1
        End If

        '================================
        'find a MTH target, if there is no
        '================================
        If mth < 1 Then
            '-------------
            'find normal target
            '-------------
            id = 0
            ' First looks only at neighbouring zones. A neighbour that would block piracy, or that
            ' belongs to our protector or master, sets id to 1, and no new target is searched this
            ' call. Trader neighbours of zone type 2 that allow piracy and lack feat 6 are
            ' collected in tempList2 as possible carriers.
            Dim tempList1 As SimpleList = helper_GetZoneNeighbourSlots(hed.zoneId)
            Dim tempList2 As New SimpleList
            For i As Integer = 0 To tempList1.Counter
                ' Zone rows hold the zone id in column 0 and the zone type in column 1. Column 8
                ' holds the owning regime id and column 6, used further down, a location id.
                tempi = Val(game.Data.StringListObj(hed.slotZones).Data(tempList1.Id(i), 0))
                tempi2 = Val(game.Data.StringListObj(hed.slotZones).Data(tempList1.Id(i), 8))
                tempj = Val(game.Data.StringListObj(hed.slotZones).Data(tempList1.Id(i), 1))

                'get regime
                v1 = game.HandyFunctionsObj.GetRegimeByID(tempi2)

                ' v1 is a regime index. Indexes below 2 are passed over, so their zones neither
                ' block nor become targets.
                If v1 > 1 Then
                    tempi7 = game.Data.RegimeObj(v1).RegimeRel(game.Data.Turn)
                    v2 = Val(game.Data.StringListObj(hed.slotRegReg).GetData3(0, hed.regid, 1, tempi2, 2, "relation", 3))
                    tempi3 = Val(game.Data.StringListObj(hed.slotRegimes).GetData(0, tempi2, 1))
                    'culture is friendly and regime is at peace
                    If tempi3 = 1 Then
                        If tempi7 = 0 And v2 < 50 Then id = 1
                    End If
                    If protector = tempi2 Then id = 1
                    If master = tempi2 Then id = 1
                ElseIf tempj = 2 Then
                    tempi4 = Val(game.Data.StringListObj(hed.slotTraderZones).GetData(0, tempi, 1))
                    If tempi4 > -1 Then
                        tempi5 = Val(game.Data.StringListObj(slotTraderKeys).GetData2(0, tempi4, 1, "noPiracy", 2))
                        tempi6 = Val(game.Data.StringListObj(slotTraderKeys).GetData2(0, tempi4, 1, "feat", 2))
                        If tempi5 < 1 And tempi6 <> 6 Then
                            tempList2.AddWeight(tempi4, 1, 0, 0, 0, 0, 0, True, False, False)
                        End If
                    End If
                End If
            Next

            '---------
            If id = 0 Then
                ' The second pass builds tempList3, the regime ids eligible as targets. These are
                ' regimes marked 1 in the regimes list, with a relation value under 50 and a zone
                ' location within distance 48 of the source. Protector, master and any human
                ' regime whose RegimeRel toward us is 1 are left out.
                Dim tempList3 As New SimpleList
                For i As Integer = 0 To game.Data.StringListObj(hed.slotZones).Length
                    tempi = Val(game.Data.StringListObj(hed.slotZones).Data(i, 0))
                    tempi2 = Val(game.Data.StringListObj(hed.slotZones).Data(i, 8))
                    tempj = Val(game.Data.StringListObj(hed.slotZones).Data(i, 1))
                    'get regime
                    v1 = game.HandyFunctionsObj.GetRegimeByID(tempi2)

                    If v1 > 1 Then
                        ' id is reset for each zone, so inside this loop it means this zone
                        ' qualifies, no longer the neighbour flag.
                        id = 0
                        tempi7 = game.Data.RegimeObj(v1).RegimeRel(game.Data.Turn)
                        v2 = Val(game.Data.StringListObj(hed.slotRegReg).GetData3(0, hed.regid, 1, tempi2, 2, "relation", 3))
                        tempi3 = Val(game.Data.StringListObj(hed.slotRegimes).GetData(0, tempi2, 1))
                        'culture is friendly and regime is at peace
                        If tempi3 = 1 Then
                            If v2 < 50 Then
                                tempi4 = Val(game.Data.StringListObj(hed.slotZones).Data(i, 6))
                                If tempi4 > 0 Then
                                    tempi5 = game.HandyFunctionsObj.GetLocationByID(tempi4)
                                    If tempi5 > -1 Then
                                        tempi6 = game.HandyFunctionsObj.Distance(sourceX, sourceY, 0, game.Data.LocObj(tempi5).X, game.Data.LocObj(tempi5).Y, 0, 48)
                                        If tempi6 <= 48 Then id = 1
                                    End If
                                End If
                            End If
                        End If
                        If protector = tempi2 Then id = 0
                        If master = tempi2 Then id = 0
                        If tempi7 = 1 And game.Data.RegimeObj(v1).AI = False Then id = 0
                        If id = 1 Then tempList3.AddWeight(tempi2, 1, 0, 0, 0, 0, 0, True, False, False)
                    End If
                Next

                'if there is a nearby regime, try to embark on pirating it
                If tempList3.Counter > -1 Then
                    ' tempList4 collects candidate target zones. Each carries the trader who would
                    ' ship the pirates in Data1 and is weighted by its coastal-hex count.
                    Dim tempList4 As New SimpleList
                    For i As Integer = 0 To game.Data.StringListObj(hed.slotZones).Length
                        tempi = Val(game.Data.StringListObj(hed.slotZones).Data(i, 0))
                        tempi2 = Val(game.Data.StringListObj(hed.slotZones).Data(i, 8))
                        tempj = Val(game.Data.StringListObj(hed.slotZones).Data(i, 1))
                        'get regime
                        v1 = game.HandyFunctionsObj.GetRegimeByID(tempi2)
                        If v1 > -1 Then
                            tempi3 = 0
                            ' tempi3 counts regime-key rows whose key is mthmajor and whose value
                            ' is this zone's regime id, that is, operations already aimed at it.
                            ' An AI target is dropped once twice that count reaches minShipCount,
                            ' and a human one once the count itself does. With the default
                            ' minShipCount of 2, one existing operation already blocks an AI
                            ' target.
                            For b As Integer = 0 To game.Data.StringListObj(hed.slotRegimeKeys).Length
                                If game.Data.StringListObj(hed.slotRegimeKeys).Data(b, 1).ToLower = "mthmajor" Then
                                    tempi6 = Val(game.Data.StringListObj(hed.slotRegimeKeys).Data(b, 2))
                                    If tempi6 = tempi2 Then tempi3 += 1
                                End If
                            Next
                            If game.Data.RegimeObj(v1).ai = True Then
                                If minShipCount <= (2 * tempi3) Then
                                    v1 = 0
                                End If
                            Else
                                If minShipCount <= (1 * tempi3) Then
                                    v1 = 0
                                End If
                            End If
                            If v1 > 1 AndAlso tempList3.FindNr(tempi2, -1, -1, -1, -1, -1) > -1 Then
                                tempi4 = Val(game.Data.StringListObj(hed.slotZones).Data(i, 6))
                                If tempi4 > 0 Then
                                    tempi5 = game.HandyFunctionsObj.GetLocationByID(tempi4)
                                    If tempi5 > -1 Then
                                        ' Zones whose location lies on the source region are
                                        ' skipped, so only other land regions become targets.
                                        If nmatrix.Value(game.Data.LocObj(tempi5).X, game.Data.LocObj(tempi5).Y) <> mthSource Then
                                            Dim tempList5 As SimpleList = helper_GetZoneNeighbourSlots(tempi)
                                            id = 0
                                            For ii As Integer = 0 To tempList5.Counter
                                                v2 = Val(game.Data.StringListObj(hed.slotZones).Data(tempList5.Id(ii), 0))
                                                traderId = Val(game.Data.StringListObj(hed.slotTraderZones).GetData(0, v2, 1))
                                                ' Only a trader that borders the target zone and was
                                                ' also found next to our home zone can carry the
                                                ' raid. tempi8 starts at 1 and the checks below
                                                ' switch it on or off. Later checks override earlier
                                                ' ones, and the last three can only switch it off.
                                                If traderId > 0 And tempList2.FindNr(traderId, -1, -1, -1, -1, -1) > -1 Then
                                                    tempi8 = 1

                                                    traderAggression = Val(game.Data.StringListObj(slotTraderKeys).GetData2(0, traderId, 1, "aggression", 2))

                                                    piracysuppression = Val(game.Data.StringListObj(slotTraderRelations).GetData3(0, traderId, 1, tempi2, 2, "piracy", 3))
                                                    tempi6 = Val(game.Data.StringListObj(slotTraderKeys).GetData2(0, traderId, 1, "alliance", 2))
                                                    Dim aggressive As Boolean = False
                                                    ' A trader allied with the target regime never raids
                                                    ' it.
                                                    If tempi6 = tempi2 Then aggressive = True

                                                    ' Both generators are seeded from the game id,
                                                    ' target regime, trader and acting regime. For one
                                                    ' pairing the rolls repeat identically on every
                                                    ' call, and only DrawMod.RandyNumber adds fresh
                                                    ' chance.
                                                    Dim randyraider As New System.Random(CInt(game.Data.GameID / 200) * tempi2 + 440 + traderId * 123 + hed.regid)
                                                    Dim randyraiderB As New System.Random(CInt(game.Data.GameID / 10) * tempi2 + 34340 + traderId * 9332 + hed.regid)
                                                    ' piracysuppression becomes 100 plus the trader's
                                                    ' piracy relation to the target. A relation of 0
                                                    ' reads 100, so the > 70 and 50 >= checks stand for
                                                    ' relations above −30 and at −50 or below.
                                                    piracysuppression = 100 + piracysuppression
                                                    tempi9 = startPiracyChance
                                                    ' Example for oIndex 10, where the range starts at
                                                    ' 24: a relation of 70 gives piracysuppression 170,
                                                    ' so tempi9 = CInt(36) + CInt(10) = 46. Below 150
                                                    ' the range stays at startPiracyChance.
                                                    If piracysuppression >= 150 Then tempi9 = CInt(tempi9 * 1.5) + CInt(((piracysuppression - 150) / 2))
                                                    tempi6 = game.HandyFunctionsObj.Distance(sourceX, sourceY, 0, game.Data.LocObj(tempi5).X, game.Data.LocObj(tempi5).Y, 0, tempi9)
                                                    If tempi6 <= tempi9 And traderId > 0 And piracysuppression > 70 And Not aggressive Then
                                                        ' AI targets face stricter rolls. Next(10, 19)
                                                        ' returns 10 to 18, so the round check near the end
                                                        ' blocks every round below 10 and none from round 18
                                                        ' on. The aggression check with targetIndex 10 and
                                                        ' piracysuppression 170 needs aggression of at least
                                                        ' 30 − 14 = 16.
                                                        If game.Data.RegimeObj(v1).ai = True Then
                                                            If randyraider.Next(0, 100) < 75 Or piracysuppression < (randyraider.Next(0, 200)) Then tempi8 = 0
                                                            If randyraider.Next(75, 300) < traderAggression Then tempi8 = 1
                                                            If (randyraider.Next(15, 60) - oIndex) > game.Data.Round And piracysuppression < (randyraider.Next(0, 200)) Then tempi8 = 0
                                                            If randyraider.Next(70, 110) > piracysuppression Then tempi8 = 0
                                                            If randyraider.Next(70, 110) > piracysuppression Then tempi8 = 0
                                                            If randyraider.Next(0, 200) > piracysuppression Then tempi8 = 0
                                                            ' A very high piracysuppression can switch the flag
                                                            ' back on, but only on a fresh 50% roll.
                                                            If randyraider.Next(150, 200) < piracysuppression Then
                                                                tempi8 = 1
                                                                If DrawMod.RandyNumber.Next(0, 100) < 50 Then tempi8 = 0
                                                            End If
                                                            If 50 >= piracysuppression Then tempi8 = 0
                                                            If aggression < (targetIndex * 3 - Math.Max(0, ((piracysuppression - 100) / 5))) Then tempi8 = 0
                                                            If randyraider.Next(10, 19) > game.Data.Round Then tempi8 = 0
                                                            If randyraiderB.Next(0, 100) > piracyThreshhold Then tempi8 = 0
                                                        Else
                                                            ' Human targets use lower bars. The late round check
                                                            ' uses Next(6, 15), which returns 6 to 14, and the
                                                            ' aggression bar is targetIndex rather than three
                                                            ' times it, compared with <=.
                                                            If (randyraider.Next(3, 40) - oIndex) > game.Data.Round And piracysuppression < (randyraider.Next(0, 200)) Then tempi8 = 0
                                                            If randyraider.Next(50, 300) < traderAggression Then tempi8 = 1
                                                            If randyraider.Next(70, 110) > piracysuppression Then tempi8 = 0
                                                            If randyraider.Next(70, 110) > piracysuppression Then tempi8 = 0
                                                            If randyraider.Next(0, 150) > piracysuppression Then tempi8 = 0
                                                            If 50 >= piracysuppression Then tempi8 = 0
                                                            If (randyraider.Next(50, 100) > piracysuppression) And DrawMod.RandyNumber.Next(0, 100) < 50 Then tempi8 = 0
                                                            If randyraider.Next(150, 200) < piracysuppression Then tempi8 = 1
                                                            If aggression <= (targetIndex - Math.Max(0, ((piracysuppression - 100) / 5))) Then tempi8 = 0
                                                            If randyraider.Next(6, 15) > game.Data.Round Then tempi8 = 0
                                                            If randyraiderB.Next(0, 100) > piracyThreshhold Then tempi8 = 0
                                                        End If
                                                        ' The weight is the target zone's coastal-hex count
                                                        ' from pirateraid, tripled for human targets. A zone
                                                        ' with 4 coastal hexes weighs 12 against a human
                                                        ' regime and 4 against an AI one.
                                                        If tempi8 = 1 Then
                                                            If game.Data.RegimeObj(v1).ai = False Then
                                                                tempList4.AddWeight(tempi, 3 * pirateraid(tempmatrix.Value(game.Data.LocObj(tempi5).X, game.Data.LocObj(tempi5).Y)), traderId, 0, 0, 0, 0, True, False, False)
                                                            Else
                                                                tempList4.AddWeight(tempi, 1 * pirateraid(tempmatrix.Value(game.Data.LocObj(tempi5).X, game.Data.LocObj(tempi5).Y)), traderId, 0, 0, 0, 0, True, False, False)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                    ' A weighted random zone becomes the target. Its location's region label
                    ' becomes mthTarget, its owner mthMajor, and the trader stored with it becomes
                    ' mth. When tempList4 stays empty, mth stays 0 and the end-of-mission check
                    ' clears the operation.
                    If tempList4.Counter > -1 Then
                        id = tempList4.GetRandomIdbasedOnWeight()
                        tempi = Val(game.Data.StringListObj(hed.slotZones).GetData(0, id, 6))
                        If tempi > -1 Then
                            v1 = game.HandyFunctionsObj.GetLocationByID(tempi)
                            mthTarget = nmatrix.Value(game.Data.LocObj(v1).X, game.Data.LocObj(v1).Y)
                            mthMajor = Val(game.Data.StringListObj(hed.slotZones).GetData(0, id, 8))
                            mthState = 0
                            mth = tempList4.FindData(id, 1)
                        End If
                    End If
                Else
                    ' With no eligible regime the call ends before anything is saved, so a source
                    ' reset made above is not stored either.
                    Exit Sub
                End If
            End If
        End If

        '=================================================================
        'if a target is found, and there are already ships sent out to do
        'piracy
        '=================================================================
        Dim tx As Integer = -1
        Dim ty As Integer = -1
        Dim PiracyOptions As New SimpleList
        Dim abort As Boolean = False
        ' Handles a stored or new target up to state 2. A stored landing hex is kept only while it
        ' still has a FreeFolk value above 0, belongs to the acting regime and lies on a coast.
        ' Otherwise it is cleared, and half the time the whole operation is aborted.
        If mthTarget > 0 And mthState <= 2 Then

            '----preparing a piracy mission already, but not sent out yet
            Dim foot2 As Boolean = False
            If mthX > 0 Or mthY > 0 Then
                If tempmatrix_halfnav.Value(mthX, mthY) > 0 And game.Data.MapObj(0).HexObj(mthX, mthY).Regime = game.Data.Turn And nmatrix2.Value(mthX, mthY) > 0 Then
                    tx = mthX
                    ty = mthY
                    foot2 = True
                End If

                If foot2 = False Then
                    mthX = 0
                    mthY = 0
                    'some negative consequences here for the AI, if it builds up many ships before launching and then gets them killed at once 
                    If DrawMod.RandyNumber.Next(0, 100) < 50 Then abort = True     '50% chance AI wants to rebuild an invasion fleet and counter at the same time
                End If
            End If


            ' With a trader set, the operation aborts when the trader forbids piracy, has no ships
            ' or has no row in the trader-zone list. It also aborts when the trader's piracy
            ' relation toward mthMajor is −50 or lower.
            If mth > 0 Then

                'if piracy is forbidden, there are no ships, or the trader is gone, call the operation off
                v1 = Val(game.Data.StringListObj(slotTraderKeys).GetData2(0, mth, 1, "noPiracy", 2))
                tempi3 = Val(game.Data.StringListObj(slotTraderKeys).GetData2(0, mth, 1, "ships", 2))
                tempi2 = game.Data.StringListObj(hed.slotTraderZones).FindRow(1, mth)
                If tempi3 < 1 Or v1 > 0 Or tempi2 = -1 Then
                    mth = 0
                    abort = True
                End If

                'if there is a war declared against us, call the operation off
                tempi5 = Val(game.Data.StringListObj(slotTraderRelations).GetData3(0, mth, 1, mthMajor, 2, "piracy", 3))
                If tempi5 <= -50 Then
                    mth = 0
                    abort = True
                End If
            End If

            '-------------------------------------------------------------------------------
            'if there is no ready operation and we are not expecting to launch it yet, then
            'find the target hex with the best defender(s)
            '-------------------------------------------------------------------------------
            If foot2 = False And abort = False Then

                ' Without a usable stored hex, this collects the type-2 zones run by trader mth.
                ' Landing hexes must border one of them.
                id = 0
                Dim invasionlist As New SimpleList

                For i As Integer = 0 To game.Data.StringListObj(hed.slotZones).Length

                    'get a list of the trader zones of our contract partner
                    tempi = Val(game.Data.StringListObj(hed.slotZones).Data(i, 0))
                    id = Val(game.Data.StringListObj(hed.slotZones).Data(i, 1))
                    If id = 2 Then
                        tempi2 = Val(game.Data.StringListObj(hed.slotTraderZones).GetData(0, tempi, 1))
                        If tempi2 = mth Then invasionlist.AddWeight(tempi, 1, 0, 0, 0, 0, 0, True, False, False)
                    End If
                Next

                'get target hex with the best defense (everyone will attack that one)
                For x As Integer = 0 To landlogisticswidth
                    ' Scans the target region, skipping (0,0). In state 0 the candidates are
                    ' unit-free hexes of mthMajor beside a trader zone, weighted 1 plus their
                    ' FreeFolk value. From state 1 on they are hexes already owned by the acting
                    ' regime beside a trader zone with FreeFolk above 0, weighted by that value.
                    For y As Integer = 0 To landlogisticsheight

                        'found enemy zone by id
                        If nmatrix.Value(x, y) = mthTarget And Not (x = 0 And y = 0) Then

                            'does it belong to the target nation
                            id = game.Data.MapObj(0).HexObj(x, y).Regime
                            ' The hex's regime index is matched against mthMajor through the
                            ' regime's id, since mthMajor holds an id rather than an index.
                            If id > -1 AndAlso game.Data.RegimeObj(id).id = mthMajor Then

                                'found enemy zone of major challenge target nation
                                '---------------------------------------------------

                                'check, if the hex is adjacent to a trader zone of our contract partner
                                tempi2 = 0
                                For a As Integer = 1 To 6
                                    tempmap = game.HandyFunctionsObj.HexNeighbour(x, y, 0, a)
                                    If tempmap.onmap = True Then
                                        ' FindWeight above 0 means the neighbour's zone is in
                                        ' invasionlist, whose entries all carry weight 1.
                                        If invasionlist.FindWeight(tempmatrix.Value(tempmap.x, tempmap.y), -1, -1, -1, -1, -1) > 0 Then tempi2 = 1
                                    End If
                                Next

                                If tempi2 = 1 Then
                                    If game.Data.MapObj(0).HexObj(x, y).UnitCounter = -1 Then
                                        If mthState < 1 Then
                                            If tempmatrix_halfnav.Value(x, y) > 0 Then
                                                ' Keys pack the coordinates as x*1000+y, so hex (12,
                                                ' 34) becomes 12034. x and y are also kept in Data1
                                                ' and Data2, which is where they are read back.
                                                PiracyOptions.AddWeight((x * 1000) + y, 1 + tempmatrix_halfnav.Value(x, y), x, y, 0, 0, 0, True, False, False)
                                            Else
                                                PiracyOptions.AddWeight((x * 1000) + y, 1, x, y, 0, 0, 0, True, False, False)
                                            End If
                                        End If
                                    End If
                                End If
                            ElseIf id = game.Data.Turn Then
                                tempi2 = 0
                                For a As Integer = 1 To 6
                                    tempmap2 = game.HandyFunctionsObj.HexNeighbour(x, y, 0, a)
                                    If tempmap2.onmap = True Then
                                        If invasionlist.FindWeight(tempmatrix.Value(tempmap2.x, tempmap2.y), -1, -1, -1, -1, -1) > 0 Then
                                            tempi2 = 1
                                        End If
                                    End If
                                Next
                                If tempi2 = 1 Then
                                    If mthState >= 1 Then
                                        If tempmatrix_halfnav.Value(x, y) > 0 Then
                                            PiracyOptions.AddWeight((x * 1000) + y, tempmatrix_halfnav.Value(x, y), x, y, 0, 0, 0, True, False, False)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next

                '-----------------------------------------
                'register what a good target looks like!
                '-----------------------------------------
                If PiracyOptions.Counter > -1 Then

                    ' The chosen hex is stored as mthX/mthY, so later calls reuse it through the
                    ' check at the top of this block.
                    id = PiracyOptions.GetRandomIdbasedOnWeight()

                    tempi = PiracyOptions.FindNr(id, -1, -1, -1, -1, -1)
                    tx = PiracyOptions.Data1(tempi)
                    ty = PiracyOptions.Data2(tempi)

                    mthX = tx
                    mthY = ty

                End If
            End If
        End If


        '=================================================
        'set a bad piracy target and send the fleet there
        '=================================================
        If abort = False And mthTarget > 0 And mthState = 0 And tx > -1 Then

            ' The launch runs once, in state 0, right after a landing hex is chosen. The trader's
            ' history gets a contract row, and war is declared when the target's RegimeRel toward
            ' us is 1 or no dipClear value above 0 is set.
            tempstring1 = ("Pirate Incursion")
            Dim warDeclared As Boolean = False

            ' v1 is the target's regime index, and its name goes into the contract row, which is
            ' written under the trader id.
            v1 = game.HandyFunctionsObj.GetRegimeByID(mthMajor)
            tempi5 = Val(game.Data.StringListObj(hed.slotRegReg).GetData3(0, hed.regid, 1, mthMajor, 2, "dipClear", 3))
            tempstring2 = game.Data.RegimeObj(v1).Name
            game.Data.StringListObj(slotHistory).AddRowWithData(mth.ToString, game.Data.Round.ToString, "8", "Signed Pirating Contract with " & game.Data.RegimeObj(game.Data.Turn).Name & " to invade " & tempstring2 & ".", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            If game.Data.RegimeObj(v1).RegimeRel(game.Data.Turn) = 1 Or tempi5 < 1 Then
                Helper_DeclareWar(game.Data.Turn, v1, True, False)
                game.Data.RegimeObj(game.Data.Turn).Sleep = False
            End If

            '----create target hex if nonexistant
            If game.Data.MapObj(0).HexObj(tx, ty).Regime <> game.Data.Turn Then
                ' The landing hex goes to the acting regime before the ownership-change call,
                ' which receives the source coordinates as its origin.
                game.Data.MapObj(0).HexObj(tx, ty).Regime = game.Data.Turn
            End If
            game.HandyFunctionsObj.HistoryAddHex(tx, ty, 0, hed.reg, -1, -1, -1, Nothing, -1, tempstring1, -1, -1, False, "", "", -1)


            '---------move ships---------
            game.HandyFunctionsObj.UnitCausesHexOwnershipChange(hed.reg, tx, ty, sourceX, sourceY, False, True)
            ' Re-reads the hex's Zones value after the ownership change, so the zone check below
            ' sees the current value.
            tempmatrix.Value(tx, ty) = game.Data.MapObj(0).HexObj(tx, ty).GetHexLibVarValue(idx2)

            tempstring3 = game.Data.StringListObj(hed.slotTraders).GetData(0, mth, 3)
            v2 = mthMajor

            ' The report goes only to the target regime and names the trader and the landing
            ' coordinates.
            Helper_AddDetailedCustomReport_ForSpecificRegime(v2, "Pirate Incursion", "", 14, mthMajor, tempstring3 & " MTH has been dropping Pirates on our shorelines at " & tx.ToString & "," & ty.ToString & ".")


            '-------initiate invasion------------------------------------------------------------------------------------------
            '------------------------------------------------------------------------------------------------------------------

            '--------------------------set a pirate colony
            id = tempmatrix_halfnav.Value(tx, ty)
            ' A landing hex with FreeFolk below 20 is raised to 20. One below 1 also gets a new
            ' name row, numbered one above the highest existing id with a minimum of 1, and that
            ' number is stored in its hexname variable.
            If id < 20 Then
                If id < 1 Then
                    tempi = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 382, 0, 0))
                    tempj = game.Data.FindLibVar("hexname", datalib)

                    v2 = game.Data.StringListObj(tempi).GetHighestValue(0, True)
                    If v2 < 0 Then v2 = 0
                    v2 += 1

                    tempstring2 = Helper_GetLinguisticsName("SE_Linguistic", 14, 0, 0, 382, 1, 0)
                    game.Data.StringListObj(tempi).AddRowWithData(v2.ToString, tempstring2, "1", "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                    game.Data.MapObj(0).HexObj(tx, ty).SetHexLibVarValue(tempj, v2)
                End If
                id = 20
                game.Data.MapObj(0).HexObj(tx, ty).SetHexLibVarValue(idx1, id)
            End If

            ' A landing hex outside any zone gets a new zone.
            If tempmatrix.Value(tx, ty) < 1 Then
                Helper_NewZone(tx, ty)
            End If

            ' State 1 lets the transport block below run in this same call.
            mthState = 1
            abort = False
        End If

        '=========================================================================
        'Now invade, transport and set state 2 after that, set state negative
        'if a success/failure, and leave mth master value unchanged if incomplete
        '=========================================================================
        Dim list1 As New SimpleList
        Dim list2 As New SimpleList
        If abort = False Then
            ' list1 holds units still on the source region and list2 units on any other region.
            ' list2's size later decides whether the operation lives on.
            For i As Integer = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).Regime <> game.Data.Turn Then Continue For
                If (game.Data.UnitObj(i).PreDef = -1) Then
                    If game.Data.UnitObj(i).X > -1 Then
                        If game.Data.UnitObj(i).Historical > -1 Then

                            'ships still at the source coast
                            If nmatrix.Value(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y) = mthSource Then
                                list1.Add(i, 1, 0, 0, 0, 0, 0, True, False)
                            End If

                            'ships already away from the source coast
                            If nmatrix.Value(game.Data.UnitObj(i).X, game.Data.UnitObj(i).Y) <> mthSource Then
                                list2.Add(i, 1, 0, 0, 0, 0, 0, True, False)
                            ElseIf tx > -1 Then
                                ' A landing hex on the source region itself clears the operation.
                                ' Because mthState is then 0, the transport block does not run.
                                If (nmatrix.Value(tx, ty) = mthSource) Then
                                    'abort if op does not make sense
                                    mth = 0
                                    mthTarget = 0
                                    mthMajor = 0
                                    mthState = 0
                                    mthX = 0
                                    mthY = 0
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If

        If abort = False And mthState >= 1 And tx > -1 And ty > -1 Then


            ' bestfightsf is the number of units in both lists. bestfightenemy becomes the number
            ' wanted abroad, starting at 50 to 75 percent of that total by aggression, and v1
            ' tracks how many would stay home.
            Dim bestfightsf As Integer = list1.Counter + 1 + (list2.Counter + 1)

            Dim bestfightenemy As Integer = CInt(bestfightsf * Math.Min(75, Math.Max(50, aggression)) / 100)


            tempi5 = Val(game.Data.StringListObj(slotTraderRelations).GetData3(0, mth, 1, mthMajor, 2, "piracy", 3))
            v1 = bestfightsf - bestfightenemy
            ' Each step of the trader's piracy relation toward the target, above 0, 10, 20, 30 and
            ' 40, sends one more unit, up to five more.
            If tempi5 > 0 Then
                bestfightenemy += 1
                v1 -= 1
            End If
            If tempi5 > 10 Then
                bestfightenemy += 1
                v1 -= 1
            End If
            If tempi5 > 20 Then
                bestfightenemy += 1
                v1 -= 1
            End If
            If tempi5 > 30 Then
                bestfightenemy += 1
                v1 -= 1
            End If
            If tempi5 > 40 Then
                bestfightenemy += 1
                v1 -= 1
            End If

            ' Small parties are topped up to 2 and then 3 when enough units would remain home. If
            ' fewer than 2 would stay home, up to two units are pulled back.
            If bestfightenemy < 2 And v1 > 1 Then
                bestfightenemy += 1
                v1 -= 1
            End If

            If bestfightenemy < 3 And v1 > 2 Then
                bestfightenemy += 1
                v1 -= 1
            End If

            If v1 < 1 Then
                bestfightenemy -= 1
                v1 += 1
            End If

            If v1 < 2 Then
                bestfightenemy -= 1
                v1 += 1
            End If

            ' Larger forces keep a growing home reserve. Example: 10 units, aggression 60 and
            ' relation 25 give 6 wanted abroad, then 9 after the relation steps with v1 at 1. The
            ' v1 < 2 step makes it 8, and the size-over-7 and size-over-9 steps cut it to 7 and
            ' then 6, leaving 4 at home.
            If bestfightsf > 5 Then If bestfightsf - bestfightenemy < 2 And bestfightenemy > 1 Then bestfightenemy -= 1
            If bestfightsf > 7 Then If bestfightsf - bestfightenemy < 3 And bestfightenemy > 1 Then bestfightenemy -= 1
            If bestfightsf > 9 Then If bestfightsf - bestfightenemy < 4 And bestfightenemy > 1 Then bestfightenemy -= 1
            If bestfightsf > 12 Then If bestfightsf - bestfightenemy < 5 And bestfightenemy > 1 Then bestfightenemy -= 1
            If bestfightsf > 17 Then If bestfightsf - bestfightenemy < 6 And bestfightenemy > 1 Then bestfightenemy -= 1
            If bestfightsf > 25 Then If bestfightsf - bestfightenemy < 7 And bestfightenemy > 1 Then bestfightenemy -= 1

            'count of players SF must always be > 0 to prevent double counting of units ie enemy winning with pre-existing units
            If mthState = 1 Then
                If bestfightenemy < 1 Then bestfightenemy = 1
            End If

            tempi4 = 0
            If game.Data.Turn = 9 Then id = id
            ' Moves one random home unit per pass. It stops when enough units are abroad, when at
            ' most two remain home after at least one pass, or after four passes. At most four
            ' units move per call, and later calls continue the transport.
            Do Until ((list2.Counter + 1) >= bestfightenemy) Or (list1.Counter <= 1 And tempi4 > 0)
                tempi4 += 1
                tempi5 = list1.GetRandomIdbasedOnWeight()
                If tempi5 > -1 Then

                    'pay the trader 100 credits for the transport, once, and write it to the history
                    If tsunderway = False Then
                        tempstring3 = game.Data.RegimeObj(game.Data.Turn).Name
                        v1 = game.HandyFunctionsObj.GetRegimeByID(mthMajor)
                        If v1 > -1 Then tempstring3 = game.Data.RegimeObj(v1).Name
                        v1 = Val(game.Data.StringListObj(slotTraderCredits).GetData(0, mth, 1))
                        v1 += 100
                        game.Data.StringListObj(slotTraderCredits).SetData(0, mth, 1, v1, False)
                        game.Data.StringListObj(slotHistory).AddRowWithData(mth.ToString, game.Data.Round.ToString, "8", "Transporting " & game.Data.RegimeObj(game.Data.Turn).Name & " Pirates to " & tempstring3 & ". Earnings: 100 Cr.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    End If
                    tsunderway = True

                    tempstring1 = ("Pirates leave to embark")

                    tempi6 = game.Data.UnitObj(tempi5).X
                    tempi7 = game.Data.UnitObj(tempi5).Y
                    ' The unit leaves its old hex list before its coordinates change and then
                    ' joins the landing hex list, keeping hex and unit in step.
                    game.Data.MapObj(0).HexObj(tempi6, tempi7).RemoveUnitFromList(tempi5)

                    'traders with feat 4 add part of the unit's strength to the militia
                    v2 = Val(game.Data.StringListObj(slotTraderKeys).GetData2(0, mth, 1, "feat", 2))
                    If v2 = 4 Then
                        tempj = 0
                        For ii As Integer = 0 To game.Data.UnitObj(tempi5).SFCount
                            tempi8 = game.Data.UnitObj(tempi5).SFList(ii)
                            tempj += game.Data.SFObj(tempi8).Qty
                        Next

                        ' Example: subformations totalling 20 give CInt(11.6) = 12, adding 10
                        ' manpower. Any total adds at least 2 manpower and always 2 equipment.
                        tempj = CInt(tempj * 0.58)
                        hed.militiaManpower += Math.Max(2, tempj - 2)
                        hed.militiaEquipment += 2

                    End If

                    tempstring1 = ("Pirate Troops disembark")

                    game.Data.UnitObj(tempi5).X = tx
                    game.Data.UnitObj(tempi5).Y = ty
                    game.Data.MapObj(0).HexObj(tx, ty).AddUnitToList(tempi5)
                    game.HandyFunctionsObj.HistoryAddHex(tx, ty, 0, hed.reg, -1, -1, -1, Nothing, -1, tempstring1, -1, -1, False, "", "", -1)
                    ' Landed units have no action points left this turn.
                    game.HandyFunctionsObj.SetUnitAPToZero(tempi5)
                    game.Data.UnitObj(tempi5).TempUnitAP = 0
                    list2.Add(tempi5, 1, 0, 0, 0, 0, 0, True, False)
                    list1.Remove(tempi5)

                    mthState = 2
                End If
                If tempi4 > 3 Then Exit Do

            Loop
        End If


        '-----------------------
        '-------end of mission?
        '-----------------------
        If mth < 1 Or tx = -1 Or list2.Counter = -1 Or abort = True Then
            ' Clears the operation when there is no trader, no landing hex, no unit abroad or an
            ' abort. An operation in state 2 therefore lasts as long as some unit stays off the
            ' source region.
            mth = 0
            mthTarget = 0
            mthMajor = 0
            mthState = 0
            mthX = 0
            mthY = 0
        End If
        '----------------------
        'save to stringlist
        '----------------------
        game.Data.StringListObj(hed.slotRegimeKeys).SetData2(0, hed.regid, 1, "mth", 2, mth, True)
        game.Data.StringListObj(hed.slotRegimeKeys).SetData2(0, hed.regid, 1, "mthSource", 2, mthSource, True)
        game.Data.StringListObj(hed.slotRegimeKeys).SetData2(0, hed.regid, 1, "mthTarget", 2, mthTarget, True)
        game.Data.StringListObj(hed.slotRegimeKeys).SetData2(0, hed.regid, 1, "mthMajor", 2, mthMajor, True)
        game.Data.StringListObj(hed.slotRegimeKeys).SetData2(0, hed.regid, 1, "mthState", 2, mthState, True)
        game.Data.StringListObj(hed.slotRegimeKeys).SetData2(0, hed.regid, 1, "mthX", 2, mthX, True)
        game.Data.StringListObj(hed.slotRegimeKeys).SetData2(0, hed.regid, 1, "mthY", 2, mthY, True)

    End Sub

End Class
