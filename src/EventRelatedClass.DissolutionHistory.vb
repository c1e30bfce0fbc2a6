' Simulates a long collapse history for the map's zones and writes the results back into the game
' data. Starting populations come from the statistics list. A loop then advances in steps of 10
' from the start cycle to the max year; each step applies at most one unused scripted event, then
' starvation, war, radiation, unrest and overpopulation losses, and, once tech and trade bases are
' both zero, lets each zone pick one of five weighted options. Populations, casualty tallies and
' option counts sit in arrays indexed directly by zone id, and a text history is appended as the
' loop runs. Afterwards, zones with losses are topped up, the final figures are stored in the zone
' and statistics lists, and zone radiation is spread onto every hex.
Option Strict Off
Option Explicit On

Partial Public Class EventRelatedClass
    Public Sub ExecMakeDissolutionHistory(ByVal libname As String, ByVal dataLib As String, ByVal linguisticLib As String, ByVal dat4 As Integer, ByVal datastring As String)

        ' Ends up holding the largest starting zone population. The kill events later use it to
        ' widen the random ranking of zones.
        Dim oldzoneteams As Integer = 0
        Dim loopAgain As Boolean
        Dim diplolist, warmodel, unrestevent, civicmodel, breaches, factor As Integer
        Dim noa, aux, maxyear, areasincities, amul2, startcycle, weaponToTech, SimLibVar As Integer
        Dim startyear, upx, livestockMap, combatmodlist, CorumDraft, ai, webtoolslist, foodsources As Integer
        Dim mapw, maph, nr, nrb, i, ii1, ii2 As Integer
        Dim eventid As Integer
        Dim eventname, eventtext As String
        Dim techloss, killpercent, tradeloss, warfaregain As Integer
        Dim flagid1, flagadd1, flagmod1, flagid2, flagadd2, flagmod2, baseweight, zonepercent, radiationadd As Integer
        Dim mincycle, maxcycle, mintech, maxtech, mintrade, maxtrade, reqflag, reqflagmin, reqflagmax, navyreq As Integer
        Dim rownr, rulershare, aiintensity, zonefoodshare, totalpop As Integer
        Dim cst As String
        Dim techbase, tradebase, warfare, radiationdeaths, vegetationmap As Integer
        Dim zonename As String
        Dim aiclass, maplist, zonemap, zonescostlist, eventlist, historylist, statistics, statmultiplier, aistats, settingslist As Integer
        Dim starvation, bz, tx, ty, amount, amount2, gnrsn, scoutrange As Integer
        Dim radmatrix As AIMatrix
        Dim neighbour As Coordinate
        Dim tempmapstats As Integer
        Dim kia, maxomult As Integer
        Dim flags() As Integer
        Dim difficulty, cycle, elapsed, cyclecount As Integer
        Dim neighbours(), foreignneighbours() As SimpleList
        Dim kiaTech(), breachesTech(), radiationTech(), starvedTech(), choice2count(), zonebonus(), choice1count(), seahexes() As Integer
        Dim activezone() As Boolean
        Dim kiaLow(), breachesLow(), radiationLow(), starvedLow() As Integer
        Dim zonepop(), radiation(), colonypoints(), choice3count(), fertilehexes(), hexcount(), choice5count(), choice4count() As Integer
        Dim navalsetting As Integer
        Dim candidates As SimpleList
        Dim zonestext As String
        Dim starvepct, killpct, otherpct As Integer
        Dim choices As SimpleList
        Dim overcap As Boolean
        Dim weight1, weight2, weight3, weight4, weight5, migratechance, value1, value2, value3, randompct As Integer
        Dim usedEvents As SimpleList
        Dim vegetationvar, zonesvar, heightvar, miningvar, colonyvar, radvar As Integer
        Dim dat7, gameovermode As Integer

        ' While GameSlot(6) is below 1, every run starts from one saved copy of the game data, so
        ' repeated runs do not build on each other's results. Any other value drops the saved
        ' copy.
        If game.Data.GameSlot(6) < 1 Then
            If IsNothing(tempDissolutionData) Then
                ' The first run only takes the snapshot. The current data is then simulated in
                ' place.
                tempDissolutionData = game.Data.Clone
            Else
                ' Later runs replace the live data with a fresh clone of the snapshot, so the
                ' snapshot itself is never modified. Graphics and the AI object are rebuilt
                ' because they are tied to the replaced data object.
                game.Data = tempDissolutionData.Clone
                game.Data.LoadGraphics(game.FormRef)
                game.DC2AIObj = New DC2AIClass(game)
            End If
        Else
            tempDissolutionData = Nothing
        End If

        ' If the named library is not loaded, the method quits before anything is cleared or
        ' written.
        If game.Data.FindLibrary(libname) = -1 Then Exit Sub

        Dim navy As Integer = 0
        ' The navy flag only feeds the ruler-share override further down. Event naval requirements
        ' use navalsetting instead.
        If Helper_NavyEnabled() = True Then navy = 1

        mapw = game.Data.MapObj(0).MapWidth
        maph = game.Data.MapObj(0).MapHeight

        ' The AI helper works on map 0, the same map that every hex loop below reads and writes.
        game.DC2AIObj.map = game.Data.MapObj(0)
        game.DC2AIObj.SetTempHexNeighbours()

        ' Each call turns a library-relative string list id into the index used with
        ' StringListObj. All lookups below go through these indices.
        aiclass = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 86, 0, 0))
        maplist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 91, 0, 0))
        zonemap = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 123, 0, 0))
        zonescostlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 156, 0, 0))
        eventlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 133, 0, 0))
        historylist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 134, 0, 0))
        statistics = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 132, 0, 0))
        statmultiplier = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 103, 0, 0))
        aistats = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 104, 0, 0))
        settingslist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 156, 0, 0))

        ' Every setting is read from column 2 of the row whose column 0 matches the given key. Val
        ' turns a missing or non-numeric entry into 0.
        gameovermode = Val(game.Data.StringListObj(aiclass).GetData(0, 38, 2))
        areasincities = Val(game.Data.StringListObj(aiclass).GetData(0, 19, 2))
        aiintensity = Val(game.Data.StringListObj(aiclass).GetData(0, 18, 2))
        diplolist = Val(game.Data.StringListObj(aiclass).GetData(0, 21, 2))
        vegetationmap = Val(game.Data.StringListObj(aiclass).GetData(0, 54, 2))
        scoutrange = Val(game.Data.StringListObj(aiclass).GetData(0, 14, 2))
        zonefoodshare = Val(game.Data.StringListObj(aiclass).GetData(0, 67, 2))
        upx = Val(game.Data.StringListObj(aiclass).GetData(0, 15, 2))
        factor = Val(game.Data.StringListObj(aiclass).GetData(0, 71, 2))
        cst = game.Data.StringListObj(aiclass).GetData(0, 72, 2)

        startyear = Val(game.Data.StringListObj(aiclass).GetData(0, 68, 2)) 'startyear
        startcycle = Val(game.Data.StringListObj(aiclass).GetData(0, 69, 2))
        maxyear = Val(game.Data.StringListObj(aiclass).GetData(0, 70, 2)) 'maxyear

        difficulty = Val(game.Data.StringListObj(aiclass).GetData(0, 64, 2))

        webtoolslist = Val(game.Data.StringListObj(settingslist).GetData(0, 44, 2))

        foodsources = Val(game.Data.StringListObj(aiclass).GetData(0, 66, 2))
        unrestevent = Val(game.Data.StringListObj(aiclass).GetData(0, 65, 2))
        civicmodel = Val(game.Data.StringListObj(settingslist).GetData(0, 2, 2))
        maxomult = Val(game.Data.StringListObj(settingslist).GetData(0, 6, 2))

        gnrsn = Val(game.Data.StringListObj(settingslist).GetData(0, 3, 2))
        warmodel = Val(game.Data.StringListObj(settingslist).GetData(0, 4, 2))

        ' This default is overwritten in every branch below. Only dat7, the population cap used in
        ' the collapse phase, is derived from it.
        weaponToTech = 100

        livestockMap = Val(game.Data.StringListObj(aiclass).GetData(0, 101, 2)) 'combatmod
        combatmodlist = Val(game.Data.StringListObj(aiclass).GetData(0, 102, 2)) 'combatstats
        CorumDraft = Val(game.Data.StringListObj(aiclass).GetData(0, 103, 2))
        ai = Val(game.Data.StringListObj(aiclass).GetData(0, 110, 2)) 'modular ai

        ' Picks one of three models from the settings. Example: gnrsn=1, warmodel=1, civicmodel=0
        ' takes the first branch, giving weaponToTech=100/2=50 and dat7=30*0.5=15. If CorumDraft
        ' is above 0, dat7 then becomes 25.
        If gnrsn <= 3 And warmodel <= 3 Then
            If civicmodel <= 1 Then
                SimLibVar = 1
                weaponToTech = 100 / (1 + Math.Max(0, warmodel))
                dat7 = 30 * (weaponToTech / 100)
            Else
                SimLibVar = 3
                ' Example: gnrsn=2, warmodel=2 gives 200/6, about 33, and dat7=20*0.33, about 7
                ' after conversion to Integer.
                weaponToTech = 200 / (2 + Math.Max(0, gnrsn) + Math.Max(0, warmodel))
                dat7 = 20 * (weaponToTech / 100)
            End If
        Else
            SimLibVar = 2
            ' Example: maxomult=1, civicmodel=2, gnrsn=4 gives 100/(1+1+2+2), about 17, and
            ' dat7=10*0.17, about 2.
            weaponToTech = 100 / (1 + maxomult + Math.Max(civicmodel, 0) + Math.Max(0, gnrsn / 2))
            dat7 = 10 * (weaponToTech / 100)
        End If
        If CorumDraft > 0 Then dat7 = dat7 + 10

        ' Removes rows from the front until Length drops to -1, the value this list reports once
        ' it is empty. Each run therefore writes a history of its own.
        While game.Data.StringListObj(historylist).Length > -1
            game.Data.StringListObj(historylist).RemoveRow(0)
        End While

        ' Clears the per-zone result columns of the zone map. Columns 4 and 5 are rewritten with
        ' population and radiation at the end.
        For i = 0 To (game.Data.StringListObj(zonemap).Length)
            game.Data.StringListObj(zonemap).Data(i, 4) = "0"
            game.Data.StringListObj(zonemap).Data(i, 5) = "0"
            game.Data.StringListObj(zonemap).Data(i, 6) = "0"
            game.Data.StringListObj(zonemap).Data(i, 8) = "0"
            game.Data.StringListObj(zonemap).Data(i, 9) = "0"
        Next
        ' Columns 7 to 20 of the statistics list hold the casualty and option tallies that the
        ' final loop writes.
        For i = 1 To (game.Data.StringListObj(statistics).Length)
            For ii2 = 7 To 20
                game.Data.StringListObj(statistics).Data(i, ii2) = "0" 'reset all
            Next
        Next

        ' Every zone in the zone map needs a statistics row keyed by its id in column 0. Otherwise
        ' the later GetData and SetData lookups by zone id would find no row.
        For i = 1 To (game.Data.StringListObj(zonemap).Length)
            bz = Val(game.Data.StringListObj(zonemap).Data(i, 0))
            If game.Data.StringListObj(statistics).FindValue(0, bz) = False Then
                game.Data.StringListObj(statistics).AddRow(game.Data.StringListObj(statistics).Length)
                rownr = game.Data.StringListObj(statistics).Length
                game.Data.StringListObj(statistics).Data(rownr, 0) = CStr(CInt(Val(game.Data.StringListObj(zonemap).Data(i, 0))))
            End If
        Next


        Dim aimap As New AIMatrix(game.DC2AIObj)
        Dim animalsnew As New AIMatrix(game.DC2AIObj)
        Dim mapawarmap As New AIMatrix(game.DC2AIObj)
        Dim heightmap As New AIMatrix(game.DC2AIObj)
        Dim colonymap As New AIMatrix(game.DC2AIObj)

        vegetationvar = game.Data.FindLibVar("VegetationMap", libname)
        zonesvar = game.Data.FindLibVar("Zones", dataLib)
        heightvar = game.Data.FindLibVar("HeightMap", libname)
        miningvar = game.Data.FindLibVar("MiningMap", libname)
        colonyvar = game.Data.FindLibVar("ColonyMap", libname)
        ' This lookup uses a fixed library name, unlike the others, which use the method's library
        ' parameters.
        tempmapstats = game.Data.FindLibVar("originalLandscape", "SE_Data")

        ' Copies five per-hex library variables into matrices indexed like the map. The rest of
        ' the method reads these copies, not the hexes.
        For nr = 0 To mapw
            For nrb = 0 To maph
                aimap.Value(nr, nrb) = game.Data.MapObj(0).HexObj(nr, nrb).GetHexLibVarValue(vegetationvar)
                animalsnew.Value(nr, nrb) = game.Data.MapObj(0).HexObj(nr, nrb).GetHexLibVarValue(zonesvar)
                heightmap.Value(nr, nrb) = game.Data.MapObj(0).HexObj(nr, nrb).GetHexLibVarValue(heightvar)
                mapawarmap.Value(nr, nrb) = game.Data.MapObj(0).HexObj(nr, nrb).GetHexLibVarValue(miningvar)
                colonymap.Value(nr, nrb) = game.Data.MapObj(0).HexObj(nr, nrb).GetHexLibVarValue(colonyvar)
                ' Hexes whose colony value lies in the range from 1 to 3000 get a fixed marker
                ' written to the originalLandscape variable.
                If colonymap.Value(nr, nrb) > 0 And colonymap.Value(nr, nrb) <= 3000 Then
                    game.Data.MapObj(0).HexObj(nr, nrb).SetHexLibVarValue(tempmapstats, 33)
                End If
            Next
        Next


        ' Both bases start at 100 and only fall from here on. Events subtract from them, and every
        ' cycle that either is still positive takes 10 off trade and 5 off tech.
        techbase = 100
        tradebase = 100
        warfare = 0

        ' All per-zone arrays are sized by the highest zone id, not by the row count, so that a
        ' zone id can index them directly. Ids with no zone row simply stay 0.
        ReDim zonepop(game.Data.StringListObj(zonemap).GetHighestValue(0, False))
        ReDim radiation(game.Data.StringListObj(zonemap).GetHighestValue(0, False))
        ReDim kiaTech(game.Data.StringListObj(zonemap).GetHighestValue(0, False))
        ReDim starvedTech(game.Data.StringListObj(zonemap).GetHighestValue(0, False))
        ReDim radiationTech(game.Data.StringListObj(zonemap).GetHighestValue(0, False))
        ReDim breachesTech(game.Data.StringListObj(zonemap).GetHighestValue(0, False))
        ReDim breachesLow(game.Data.StringListObj(zonemap).GetHighestValue(0, False))
        ReDim radiationLow(game.Data.StringListObj(zonemap).GetHighestValue(0, False))
        ReDim starvedLow(game.Data.StringListObj(zonemap).GetHighestValue(0, False))
        ReDim kiaLow(game.Data.StringListObj(zonemap).GetHighestValue(0, False))
        ReDim choice3count(game.Data.StringListObj(zonemap).GetHighestValue(0, False))
        ReDim choice1count(game.Data.StringListObj(zonemap).GetHighestValue(0, False))
        ReDim choice2count(game.Data.StringListObj(zonemap).GetHighestValue(0, False))
        ReDim choice4count(game.Data.StringListObj(zonemap).GetHighestValue(0, False))
        ReDim choice5count(game.Data.StringListObj(zonemap).GetHighestValue(0, False))
        ReDim activezone(game.Data.StringListObj(zonemap).GetHighestValue(0, False))
        ReDim fertilehexes(game.Data.StringListObj(zonemap).GetHighestValue(0, False))
        ReDim colonypoints(game.Data.StringListObj(zonemap).GetHighestValue(0, False))
        ReDim zonebonus(game.Data.StringListObj(zonemap).GetHighestValue(0, False))
        ReDim seahexes(game.Data.StringListObj(zonemap).GetHighestValue(0, False))
        ReDim hexcount(game.Data.StringListObj(zonemap).GetHighestValue(0, False))


        For i = 1 To (game.Data.StringListObj(zonemap).Length)
            bz = Val(game.Data.StringListObj(zonemap).Data(i, 0))
            ' A zone is active only when column 1 of its zone row is exactly 1. Inactive zones
            ' keep a population of 0, so every later loop skips them.
            activezone(bz) = CInt(Val(game.Data.StringListObj(zonemap).Data(i, 1))) = 1
            If CInt(Val(game.Data.StringListObj(zonemap).Data(i, 1))) = 1 Then
                ' Starting population is the sum of statistics columns 2, 3 and 4. The cycle loop
                ' sums the same three columns separately to compute the ruler share.
                zonepop(bz) = Val(game.Data.StringListObj(statistics).GetData(0, bz, 2))
                zonepop(bz) += CInt(Val(game.Data.StringListObj(statistics).GetData(0, bz, 3)))
                zonepop(bz) += CInt(Val(game.Data.StringListObj(statistics).GetData(0, bz, 4)))
                If zonepop(bz) > oldzoneteams Then oldzoneteams = zonepop(bz)

                ' The bonus is only built when the food-share setting is on. It adds column 2 of
                ' every statmultiplier row for this zone whose column 1 entry qualifies in
                ' aistats.
                If zonefoodshare > 0 Then
                    For ii1 = 0 To (game.Data.StringListObj(statmultiplier).Length)
                        If CInt(Val(game.Data.StringListObj(statmultiplier).Data(ii1, 0))) = bz Then
                            tx = Val(game.Data.StringListObj(statmultiplier).Data(ii1, 1))
                            ty = Val(game.Data.StringListObj(statmultiplier).Data(ii1, 2))

                            amount = Val(game.Data.StringListObj(aistats).GetData(0, tx, 13))
                            amount2 = Val(game.Data.StringListObj(aistats).GetData(0, tx, 18))

                            ' Both thresholds must hold. For example, 2 and 150 qualify, while 2
                            ' and 100 do not.
                            If amount >= 2 And amount2 > 100 Then
                                zonebonus(bz) += ty
                            End If
                        End If
                    Next
                End If
            End If
        Next

        ' Neighbour lists are filled lazily. A zone that owns no hexes keeps Nothing here, which
        ' is why later code checks IsNothing before using an entry.
        ReDim neighbours(game.Data.StringListObj(zonemap).GetHighestValue(0, False))
        ReDim foreignneighbours(game.Data.StringListObj(zonemap).GetHighestValue(0, False))

        ' One pass over all hexes does several jobs. It counts hexes, sea hexes, fertile hexes and
        ' colony points per zone, and collects the bordering zones through the six hex neighbours
        ' of each hex.
        For nr = 0 To mapw
            For nrb = 0 To maph
                bz = animalsnew.Value(nr, nrb)
                If bz > 0 Then
                    hexcount(bz) += 1
                    ' Sea hexes are those with landscape type 44. Their share of a zone later
                    ' lowers the chance of migration and regrowth.
                    If game.Data.MapObj(0).HexObj(nr, nrb).LandscapeType = 44 Then
                        seahexes(bz) += 1
                    End If
                    ' Vegetation values from 5 to 9 count as fertile. These counts drive weight2
                    ' in the collapse options.
                    If aimap.Value(nr, nrb) > 4 And aimap.Value(nr, nrb) < 10 Then
                        fertilehexes(bz) += 1
                    End If
                    ' Colony values of 1000 or 2000 are worth 10 points, and values of 3000 or
                    ' 4000 are worth 3. Other values add nothing.
                    If colonymap.Value(nr, nrb) = 1000 Or colonymap.Value(nr, nrb) = 2000 Then
                        colonypoints(bz) += 10
                    End If
                    If colonymap.Value(nr, nrb) = 3000 Or colonymap.Value(nr, nrb) = 4000 Then
                        colonypoints(bz) += 3
                    End If
                    If IsNothing(neighbours(bz)) Then neighbours(bz) = New SimpleList
                    If IsNothing(foreignneighbours(bz)) Then foreignneighbours(bz) = New SimpleList
                    For ii1 = 1 To 6
                        neighbour = game.HandyFunctionsObj.HexNeighbour(nr, nrb, 0, ii1)
                        If neighbour.onmap Then
                            tx = animalsnew.Value(neighbour.x, neighbour.y)
                            ' Only borders between two different zones count. Active zones go into
                            ' neighbours and inactive ones into foreignneighbours, and FindNr
                            ' keeps each list free of duplicates.
                            If tx > 0 AndAlso bz <> tx Then
                                If activezone(tx) Then
                                    If neighbours(bz).FindNr(tx, -1, -1, -1, -1, -1) = -1 Then
                                        neighbours(bz).Add(tx, 0, 0, 0, 0, 0, 0, False, False)
                                    End If
                                ElseIf foreignneighbours(bz).FindNr(tx, -1, -1, -1, -1, -1) = -1 Then
                                    foreignneighbours(bz).Add(tx, 0, 0, 0, 0, 0, 0, False, False)
                                End If
                            End If
                        End If
                    Next
                End If
            Next
        Next

        ' Each event id can fire only once per run, because every fired event is added to this
        ' list.
        usedEvents = New SimpleList
        cycle = startcycle
        ' The flag counters have indices 0 to 99. Events raise them when they fire and read them
        ' to weight and gate later events.
        ReDim flags(99)
        cyclecount = 0
        ' elapsed is taken before the increment, so the first pass sees elapsed=0 and
        ' cycle=startcycle+10. The last pass is the one that starts below maxyear.
        While cycle < maxyear
            elapsed = cycle - startcycle
            cycle += 10
            cyclecount += 10
            totalpop = 0
            rulershare = 0
            tx = 0
            ty = 0
            amount = 0
            amount2 = 0
            ' Only zones that still have people contribute. tx, ty and amount sum statistics
            ' columns 2 to 4, and amount2 sums the current populations.
            For i = 1 To (game.Data.StringListObj(zonemap).Length)
                bz = Val(game.Data.StringListObj(zonemap).Data(i, 0))
                If zonepop(bz) > 0 Then
                    tx += CInt(Val(game.Data.StringListObj(statistics).GetData(0, bz, 2)))
                    ty += CInt(Val(game.Data.StringListObj(statistics).GetData(0, bz, 3)))
                    amount += CInt(Val(game.Data.StringListObj(statistics).GetData(0, bz, 4)))
                    amount2 += zonepop(bz)
                End If
            Next
            ' The ruler share is column 2's share of the three-column total, scaled by 2000.
            ' Example: sums of 200, 300 and 500 give 200*2000/1000=400.
            rulershare = CInt(tx * 20 * 100 / (tx + ty + amount))
            totalpop = amount2
            If navy > 0 AndAlso hexcount(bz) < 4 Then rulershare = 0

            ' Each cycle appends a type 2 row before the event and a type 3 row after the losses.
            ' Fired events add type 1 rows in between.
            game.Data.StringListObj(historylist).AddRow(game.Data.StringListObj(historylist).Length)
            rownr = game.Data.StringListObj(historylist).Length
            game.Data.StringListObj(historylist).Data(rownr, 0) = cycle.ToString()
            ' bz is reused here only as a display value, ten times the total population, followed
            ' by the letter K.
            bz = totalpop * 10
            game.Data.StringListObj(historylist).Data(rownr, 1) = ".............Pop=" & bz.ToString() & "K. TechBase=" & techbase.ToString() & "%, TradeBase=" & tradebase.ToString() & "%, Warfare=" & warfare.ToString() & "%"
            game.Data.StringListObj(historylist).Data(rownr, 2) = "2"

            kia = 0
            breaches = 0
            radiationdeaths = 0
            starvation = 0
            ' Events can depend on this naval setting. navyreq 1 needs it to be at least 1, and
            ' navyreq 2 needs it to be 0 or below.
            navalsetting = Val(game.Data.StringListObj(settingslist).GetData(0, 58, 2))
            candidates = New SimpleList
            ' No event is drawn in the final cycle, or in any cycle where the next step would
            ' reach maxyear.
            If cycle + 10 < maxyear Then
                For i = 0 To (game.Data.StringListObj(eventlist).Length)
                    eventid = Val(game.Data.StringListObj(eventlist).Data(i, 0))
                    If usedEvents.FindNr(eventid, -1, -1, -1, -1, -1) = -1 Then
                        eventname = game.Data.StringListObj(eventlist).Data(i, 1)
                        eventtext = game.Data.StringListObj(eventlist).Data(i, 2)
                        techloss = Val(game.Data.StringListObj(eventlist).Data(i, 3))
                        killpercent = Val(game.Data.StringListObj(eventlist).Data(i, 4))
                        tradeloss = Val(game.Data.StringListObj(eventlist).Data(i, 5))
                        warfaregain = Val(game.Data.StringListObj(eventlist).Data(i, 6))
                        flagid1 = Val(game.Data.StringListObj(eventlist).Data(i, 7))
                        flagadd1 = Val(game.Data.StringListObj(eventlist).Data(i, 8))
                        flagmod1 = Val(game.Data.StringListObj(eventlist).Data(i, 9))
                        flagid2 = Val(game.Data.StringListObj(eventlist).Data(i, 10))
                        flagadd2 = Val(game.Data.StringListObj(eventlist).Data(i, 11))
                        flagmod2 = Val(game.Data.StringListObj(eventlist).Data(i, 12))
                        baseweight = Val(game.Data.StringListObj(eventlist).Data(i, 13))
                        zonepercent = Val(game.Data.StringListObj(eventlist).Data(i, 14))
                        radiationadd = Val(game.Data.StringListObj(eventlist).Data(i, 15))
                        mincycle = Val(game.Data.StringListObj(eventlist).Data(i, 16))
                        maxcycle = Val(game.Data.StringListObj(eventlist).Data(i, 17))
                        mintech = Val(game.Data.StringListObj(eventlist).Data(i, 18))
                        maxtech = Val(game.Data.StringListObj(eventlist).Data(i, 19))
                        mintrade = Val(game.Data.StringListObj(eventlist).Data(i, 20))
                        maxtrade = Val(game.Data.StringListObj(eventlist).Data(i, 21))
                        reqflag = Val(game.Data.StringListObj(eventlist).Data(i, 22))
                        reqflagmin = Val(game.Data.StringListObj(eventlist).Data(i, 23))
                        reqflagmax = Val(game.Data.StringListObj(eventlist).Data(i, 24))
                        navyreq = Val(game.Data.StringListObj(eventlist).Data(i, 25))
                        bz = 0
                        ' An event is eligible only while elapsed, the tech base and the trade
                        ' base all lie within its inclusive min and max columns.
                        If (elapsed >= mincycle And elapsed <= maxcycle) AndAlso (techbase >= mintech And techbase <= maxtech) AndAlso (tradebase >= mintrade And tradebase <= maxtrade) Then
                            ' reqflag 0 means no flag condition. Otherwise the flag's counter is
                            ' checked against the event's reqflagmin and reqflagmax columns.
                            If reqflag = 0 Or flags(reqflag) >= reqflagmin And flags(reqflag) <= reqflagmax Then
                                If flagid1 > 0 Then bz += CInt(flags(flagid1) * flagmod1 / 100)
                                If flagid2 > 0 Then bz += CInt(flags(flagid2) * flagmod2 / 100)
                                bz += baseweight
                                ' The draw is uniform from 0 up to one less than the weight, so a
                                ' total weight of 0 or 1 always yields 0 and leaves the event out.
                                ' Example: base 20 plus flag 3 at modifier 200 gives a weight of
                                ' 26 and a draw from 0 to 25.
                                bz = DrawMod.RandyNumber.Next(0, bz)
                                If navyreq = 1 And navalsetting < 1 Then bz = 0
                                If navyreq = 2 And navalsetting > 0 Then bz = 0
                                If bz > 0 Then candidates.Add(eventid, bz, i, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    End If
                Next
            End If
            ' Only the candidate that ReverseSort places first fires. Its row index, kept in
            ' Data1, is used to reread all of that event's columns.
            candidates.ReverseSort()
            If candidates.Counter > -1 Then
                i = candidates.Data1(0)
                eventid = candidates.Id(0)
                eventname = game.Data.StringListObj(eventlist).Data(i, 1)
                eventtext = game.Data.StringListObj(eventlist).Data(i, 2)
                techloss = Val(game.Data.StringListObj(eventlist).Data(i, 3))
                killpercent = Val(game.Data.StringListObj(eventlist).Data(i, 4))
                tradeloss = Val(game.Data.StringListObj(eventlist).Data(i, 5))
                warfaregain = Val(game.Data.StringListObj(eventlist).Data(i, 6))
                flagid1 = Val(game.Data.StringListObj(eventlist).Data(i, 7))
                flagadd1 = Val(game.Data.StringListObj(eventlist).Data(i, 8))
                flagmod1 = Val(game.Data.StringListObj(eventlist).Data(i, 9))
                flagid2 = Val(game.Data.StringListObj(eventlist).Data(i, 10))
                flagadd2 = Val(game.Data.StringListObj(eventlist).Data(i, 11))
                flagmod2 = Val(game.Data.StringListObj(eventlist).Data(i, 12))
                baseweight = Val(game.Data.StringListObj(eventlist).Data(i, 13))
                zonepercent = Val(game.Data.StringListObj(eventlist).Data(i, 14))
                radiationadd = Val(game.Data.StringListObj(eventlist).Data(i, 15))
                mincycle = Val(game.Data.StringListObj(eventlist).Data(i, 16))
                maxcycle = Val(game.Data.StringListObj(eventlist).Data(i, 17))
                mintech = Val(game.Data.StringListObj(eventlist).Data(i, 18))
                maxtech = Val(game.Data.StringListObj(eventlist).Data(i, 19))
                mintrade = Val(game.Data.StringListObj(eventlist).Data(i, 20))
                maxtrade = Val(game.Data.StringListObj(eventlist).Data(i, 21))
                reqflag = Val(game.Data.StringListObj(eventlist).Data(i, 22))
                reqflagmin = Val(game.Data.StringListObj(eventlist).Data(i, 23))
                reqflagmax = Val(game.Data.StringListObj(eventlist).Data(i, 24))
                ' Flags change only when an event fires. They then shape the weights of every
                ' later event.
                usedEvents.Add(eventid, 1, 0, 0, 0, 0, 0, True, False)
                If flagid1 > 0 Then flags(flagid1) += flagadd1
                If flagid2 > 0 Then flags(flagid2) += flagadd2
                ' Tech and trade losses are clamped at 0. Reaching 0 on both switches zones into
                ' the collapse options later in the cycle.
                techbase -= techloss
                If 0 > techbase Then techbase = 0
                ' The kill list is rebuilt from every zone with people. Each zone gets a random
                ' score: up to a tenth of the largest starting population, plus a draw from 0 to
                ' one below its own population.
                If killpercent > 0 Then
                    candidates = New SimpleList
                    bz = game.Data.StringListObj(zonemap).GetHighestValue(0, False)
                    For i = 0 To bz
                        If zonepop(i) > 0 Then
                            candidates.Add(i, DrawMod.RandyNumber.Next(0, CInt(oldzoneteams / 10)) + DrawMod.RandyNumber.Next(0, zonepop(i)), 0, 0, 0, 0, 0, True, False)
                        End If
                    Next
                    candidates.ReverseSort()
                    bz = -1
                    zonestext = ""
                    ' zonepercent chooses how many ranked zones are hit. 0 means all of them, 1
                    ' means only the top one, and any other value means that percentage of the
                    ' last index. Example: 20 zones give Counter=19, and 25 gives CInt(4.75)=5, so
                    ' 6 zones are hit.
                    If zonepercent = 0 Then
                        bz = candidates.Counter
                        zonestext = "all zones"
                    ElseIf zonepercent = 1 Then
                        bz = 0
                    Else
                        bz = CInt(candidates.Counter * zonepercent / 100)
                    End If
                    If zonepercent > 0 Then
                        ' With more than five zones hit, the text gives only the count. Otherwise
                        ' the names are joined as "A, B and C".
                        If bz > 4 Then
                            zonestext = CStr(bz + 1) & " zones"
                        Else
                            For i = 0 To bz
                                tx = candidates.Id(i)
                                zonename = game.Data.StringListObj(statistics).GetData(0, tx, 1)
                                zonestext += zonename
                                If i < bz - 1 Then zonestext += ", "
                                If i = bz - 1 Then zonestext += " and "
                            Next
                        End If
                    End If
                    ' This clamp keeps the loop within the candidate list, for example if the
                    ' percentage is above 100.
                    If bz > candidates.Counter Then bz = candidates.Counter
                    For i = 0 To bz
                        ty = candidates.Id(i)
                        tx = CInt(zonepop(ty) * killpercent / 100)
                        If tx > zonepop(ty) Then tx = zonepop(ty)
                        ' Zones with 5 or fewer people are spared. The loss is only recorded when
                        ' it is actually removed.
                        If zonepop(ty) > 5 Then
                            zonepop(ty) -= tx
                        Else
                            tx = 0
                        End If
                        ' Losses go to the Tech tallies while the tech base is still positive, and
                        ' to the Low tallies once it has hit 0. The same split is used for the
                        ' other causes further down.
                        If techbase > 0 Then
                            kiaTech(ty) += tx
                        Else
                            kiaLow(ty) += tx
                        End If
                        kia += tx
                        If radiationadd > 0 Then radiation(ty) += radiationadd
                    Next
                    ' The event text may contain a <zones> placeholder, which is filled with the
                    ' names or the count built above.
                    If zonestext.Length > 0 Then eventtext = eventtext.Replace("<zones>", zonestext)
                End If
                tradebase -= tradeloss
                If 0 > tradebase Then tradebase = 0
                warfare += warfaregain
                If warfare > 100 Then warfare = 100
                ' An event with empty text changes the state but leaves no history line. Its row
                ' is dated at the cycle plus a random 0 to 8.
                If eventtext.Length > 0 Then
                    game.Data.StringListObj(historylist).AddRow(game.Data.StringListObj(historylist).Length)
                    rownr = game.Data.StringListObj(historylist).Length
                    game.Data.StringListObj(historylist).Data(rownr, 0) = CStr(cycle + DrawMod.RandyNumber.Next(0, 9))
                    game.Data.StringListObj(historylist).Data(rownr, 1) = eventtext
                    game.Data.StringListObj(historylist).Data(rownr, 2) = "1"
                End If
            End If

            ' This block runs only while some tech or trade base is left. Once both are 0, losses
            ' come from the per-zone options below.
            If techbase > 0 Or tradebase > 0 Then
                starvepct = 0
                killpct = 0
                otherpct = 0
                ' Example: ruler share 100, tech 45 and trade 20 give 50+20=70, so the starvation
                ' rate is CInt(30/3)=10%. A value of 100 or more means no starvation, and the rate
                ' never exceeds 66%.
                bz = CInt(rulershare * techbase / 90) + tradebase
                If bz < 100 Then starvepct += CInt((100 - bz) / 3)
                If starvepct > 66 Then starvepct = 66
                If livestockMap = 1 Then starvepct = 0
                If ai = 1 Then starvepct = 0
                ' War losses are a third of the warfare value, capped at 50%, and cut to a third
                ' again when ai is 1.
                tx = CInt(warfare / 3)
                If tx > 0 Then killpct += tx
                If killpct > 50 Then killpct = 50
                If ai = 1 Then killpct = CInt(killpct / 3)
                ' This decline happens every cycle in which the block runs, whatever events occur.
                ' With no events, trade reaches 0 after 10 cycles and tech after 20.
                tradebase -= 10
                If tradebase < 0 Then tradebase = 0
                techbase -= 5
                If techbase < 0 Then techbase = 0
                For i = 1 To (game.Data.StringListObj(zonemap).Length)
                    bz = Val(game.Data.StringListObj(zonemap).Data(i, 0))
                    If zonepop(bz) > 0 Then
                        tx = CInt(zonepop(bz) * starvepct / 100)
                        ' Small zones are spared, with the limit raised by CorumDraft.
                        If zonepop(bz) <= 5 + CorumDraft * 10 Then tx = 0
                        zonepop(bz) -= tx
                        starvation += tx
                        ' The starvation total keeps the full loss, but the per-zone Tech tally is
                        ' capped at 10 per cycle.
                        If tx > 10 Then tx = 10
                        starvedTech(bz) += tx
                        tx = CInt(zonepop(bz) * killpct / 100)
                        If zonepop(bz) > 5 Then
                            zonepop(bz) -= tx
                        Else
                            tx = 0
                        End If
                        kia += tx
                        kiaTech(bz) += tx
                    End If
                Next
            End If

            ' The war level keeps a random 20 to 79% of itself and then loses 2 more. Example: 50
            ' at a draw of 40 becomes 20, then 18.
            warfare = CInt(warfare * DrawMod.RandyNumber.Next(20, 80) / 100)
            warfare -= 2
            If 0 > warfare Then warfare = 0

            ' Per-zone losses from radiation, unrest and overpopulation, followed by the collapse
            ' options. They are applied in this order, each working on the population left by the
            ' step before.
            For i = 1 To (game.Data.StringListObj(zonemap).Length)
                bz = Val(game.Data.StringListObj(zonemap).Data(i, 0))
                If zonepop(bz) > 0 Then
                    tx = radiation(bz)
                    ' Radiation up to 100 does no harm. Above that, the death rate is the square
                    ' root of the excess, capped at 75%. Example: radiation 500 gives
                    ' sqrt(400)=20%, and the value then decays to 450.
                    tx = Math.Max(0, tx - 100)
                    ty = CInt(Math.Sqrt(tx))
                    If ty > 75 Then ty = 75
                    amount = CInt(zonepop(bz) * ty / 100)
                    If zonepop(bz) > 5 + CorumDraft * 4 Then zonepop(bz) -= amount Else amount = 0
                    radiationdeaths += amount
                    If techbase > 0 And tradebase > 0 Then
                        radiationTech(bz) += amount
                    Else
                        radiationLow(bz) += amount
                    End If
                    radiation(bz) = CInt(radiation(bz) * 0.9F)

                    ' Unrest pressure is 8 and falls by one at elapsed values above 50, 100 and
                    ' 150.
                    ty = 8
                    If elapsed > 50 Then ty = 7
                    If elapsed > 100 Then ty = 6
                    If elapsed > 150 Then ty = 5
                    ' Breaches occur when a tenth of the tech base is below the pressure minus
                    ' unrestevent. Example: tech 40, pressure 8 and unrestevent 2 give 4-6=-2, so
                    ' tx becomes 20 and the loss is 8% of the population divided by 3.
                    tx = CInt(techbase / 10 - (ty - unrestevent))
                    If tx < 0 Then
                        tx = Math.Abs(tx) * 10
                        amount = CInt(zonepop(bz) * ty / 100)
                        If tx = 10 Then amount = CInt(amount / 4)
                        If tx = 20 Then amount = CInt(amount / 3)
                        If tx = 30 Then amount = CInt(amount / 2)
                        If zonepop(bz) > 5 + CorumDraft * 10 Then
                            zonepop(bz) -= amount
                        Else
                            amount = 0
                        End If
                        breaches += amount
                        If techbase > 0 And tradebase > 0 Then
                            breachesTech(bz) += amount
                        Else
                            breachesLow(bz) += amount
                        End If
                    End If

                    ' Overpopulation applies when the zone has more than 20 people per point of
                    ' tech base, and only for zones above 100. Example: tech 0 and population 600
                    ' remove 50%, that is 300, of which 150 each are booked as killed and as
                    ' starved.
                    If techbase * 20 < zonepop(bz) Then
                        If zonepop(bz) > 1000 Then
                            amount = CInt(zonepop(bz) * 70 / 100)
                        ElseIf zonepop(bz) > 500 Then
                            amount = CInt(zonepop(bz) * 50 / 100)
                        ElseIf zonepop(bz) > 100 Then
                            amount = CInt(zonepop(bz) * 30 / 100)
                        Else
                            amount = 0
                        End If
                        If ai = 1 Then amount = CInt(amount / 2)
                        zonepop(bz) -= amount
                        amount = CInt(amount / 2)
                        kia += amount
                        starvation += amount
                        If techbase > 0 And tradebase > 0 Then
                            kiaTech(bz) += amount
                            starvedTech(bz) += amount
                        Else
                            kiaLow(bz) += amount
                            starvedLow(bz) += amount
                        End If
                    End If

                    ' The collapse options apply only once both bases are 0. Each of five options
                    ' gets a weight, the largest random roll picks one, and that option's weight
                    ' caps the zone's population for this cycle.
                    If techbase <= 0 And tradebase <= 0 And zonepop(bz) > 0 Then
                        weight1 = 0
                        weight2 = 0
                        weight3 = 0
                        weight4 = 0
                        weight5 = 0
                        ' Option 1 comes from the zone bonus and exists only at difficulty above 2
                        ' with the setting at column 44 on. Example: bonus 4000 at difficulty 4
                        ' gives 10*0.6=6, and higher radiation scales it down.
                        weight1 = CInt(zonebonus(bz) / 400)
                        If difficulty > 2 And webtoolslist > 0 Then
                            weight1 = CInt(weight1 * ((difficulty - 2) * 3 / 10))
                        Else
                            weight1 = 0
                        End If
                        If radiation(bz) > 1000 Then
                            weight1 = CInt(weight1 * 0.1F)
                        ElseIf radiation(bz) > 500 Then
                            weight1 = CInt(weight1 * 0.3F)
                        ElseIf radiation(bz) > 100 Then
                            weight1 = CInt(weight1 * 0.6F)
                        ElseIf radiation(bz) > 30 Then
                            weight1 = CInt(weight1 * 0.8F)
                        End If
                        ' Option 2 comes from fertile hexes, grows with how often the zone has
                        ' chosen it, and is scaled by difficulty and unrestevent. Example: 10
                        ' fertile hexes, no past picks, difficulty 3 and unrestevent 2 give 14,
                        ' then 7, then about 3.
                        If livestockMap = 0 And ai = 0 Then
                            weight2 = CInt(fertilehexes(bz) * 2 * ((7 + Math.Sqrt(choice2count(bz))) / 10))
                            If difficulty >= 0 Then
                                weight2 = CInt(weight2 * ((difficulty + 2) * 1 / 10))
                            Else
                                weight2 = 2
                            End If
                            If unrestevent >= 0 Then
                                weight2 = CInt(weight2 * ((unrestevent + 2) * 1 / 10))
                            Else
                                weight2 = 1
                            End If
                        End If
                        If radiation(bz) > 2000 Then
                            weight2 = CInt(weight2 * 0.1F)
                        ElseIf radiation(bz) > 1000 Then
                            weight2 = CInt(weight2 * 0.3F)
                        ElseIf radiation(bz) > 300 Then
                            weight2 = CInt(weight2 * 0.6F)
                        ElseIf radiation(bz) > 100 Then
                            weight2 = CInt(weight2 * 0.8F)
                        End If
                        ' Option 3 comes from colony points and shrinks linearly to 0 at elapsed
                        ' 400. Option 4 averages the populations of the active neighbours, scaled
                        ' up by past picks of option 4.
                        weight3 = CInt(colonypoints(bz) * ((400 - elapsed) / 400))
                        If Not IsNothing(neighbours(bz)) AndAlso neighbours(bz).Counter > -1 Then
                            For tx = 0 To neighbours(bz).Counter
                                weight4 += CInt(zonepop(neighbours(bz).Id(tx)) * (1 + Math.Sqrt(choice4count(bz)) / 10))
                            Next
                            weight4 = CInt(weight4 / (neighbours(bz).Counter + 1))
                        End If
                        ' Option 5 is the zone's own population.
                        weight5 = CInt(zonepop(bz) * 1.0F)
                        choices = New SimpleList
                        ' The combatmodlist and livestockMap settings move parts of the weights
                        ' between options before the rolls.
                        If combatmodlist = 1 And livestockMap = 1 Then
                            If weight4 > 0 Then
                                tx = CInt(weight4 * 0.33)
                                weight4 -= tx
                                weight5 += tx
                            End If
                            If weight3 > 0 Then
                                tx = CInt(weight3 * 0.33)
                                weight3 -= tx
                                weight2 += tx
                            End If
                        ElseIf combatmodlist = 1 Then
                            If weight2 > 0 Then
                                tx = CInt(weight2 * 0.25)
                                weight2 -= tx
                                weight3 += tx
                            End If
                            If weight3 > 0 Then
                                tx = CInt(weight3 * 0.03)
                                weight3 -= tx
                                weight4 += tx
                            End If
                            If weight4 > 0 Then
                                tx = CInt(weight4 * 0.05)
                                weight4 -= tx
                                weight5 += tx
                            End If
                        ElseIf livestockMap = 1 Then
                            If weight4 > 0 Then
                                tx = CInt(weight4 * 0.33)
                                weight4 -= tx
                                weight2 += tx
                            End If
                            If weight5 > 0 Then
                                tx = CInt(weight5 * 0.5)
                                weight5 -= tx
                                weight2 += tx
                            End If
                            If weight3 > 0 Then
                                tx = CInt(weight3 * 0.33)
                                weight3 -= tx
                                weight2 += tx
                            End If
                        End If
                        ' Options 1 to 3 roll between three and ten times their weight, option 4
                        ' between 0 and twice its weight, and option 5 between 0 and its weight.
                        ' Data1 keeps the unrolled weight, which becomes the cap.
                        If weight1 > 0 Then choices.Add(1, DrawMod.RandyNumber.Next(weight1 * 3, weight1 * 10), weight1, 0, 0, 0, 0, True, False)
                        If weight2 > 0 Then choices.Add(2, DrawMod.RandyNumber.Next(weight2 * 3, weight2 * 10), weight2, 0, 0, 0, 0, True, False)
                        If weight3 > 0 Then choices.Add(3, DrawMod.RandyNumber.Next(weight3 * 3, weight3 * 10), weight3, 0, 0, 0, 0, True, False)
                        If weight4 > 0 Then choices.Add(4, DrawMod.RandyNumber.Next(weight4 * 0, weight4 * 2), weight4, 0, 0, 0, 0, True, False)
                        If weight5 > 0 Then choices.Add(5, DrawMod.RandyNumber.Next(weight5 * 0, weight5 * 1), weight5, 0, 0, 0, 0, True, False)
                        choices.ReverseSort()
                        tx = 0
                        ty = 0
                        If choices.Counter > -1 Then
                            tx = choices.Id(0)
                            ty = choices.Data1(0)
                        End If
                        overcap = False
                        ' The cap is the chosen weight, limited by dat7. With no options it is 0,
                        ' and any population above the cap counts as excess.
                        If ty > dat7 Then ty = dat7
                        ' 90% of the excess starves. Example: population 50 with a cap of 25 loses
                        ' CInt(22.5)=22, leaving 28, unless the zone is at or below 10 plus ten
                        ' times CorumDraft.
                        If ty < zonepop(bz) Then
                            amount = zonepop(bz) - ty
                            amount = CInt(amount * 0.9F)
                            If zonepop(bz) = 1 Then amount = 1
                            If zonepop(bz) > 10 + CorumDraft * 10 Then
                                zonepop(bz) -= amount
                            Else
                                amount = 0
                            End If
                            starvation += amount
                            starvedLow(bz) += amount
                            overcap = True
                        End If
                        ' A zone below the cap grows by 5% plus 1. Example: 40 becomes 43.
                        If (Not overcap And zonepop(bz) > 0) AndAlso zonepop(bz) < Math.Min(dat7, ty) Then
                            amount = CInt(zonepop(bz) * 0.05F) + 1
                            zonepop(bz) += amount
                        End If
                        ' Each option leaves its own effect, and every pick raises that option's
                        ' counter. Option 1 lowers the zone bonus by ten times the cap, and option
                        ' 3 uses up colony points.
                        If tx = 1 Then
                            zonebonus(bz) -= ty * 10
                            If 0 > zonebonus(bz) Then zonebonus(bz) = 0
                            choice1count(bz) += 1
                        ElseIf tx = 2 Then
                            choice2count(bz) += 1
                        ElseIf tx = 3 Then
                            choice3count(bz) += 1
                            colonypoints(bz) -= CInt(zonepop(bz) / 20)
                            colonypoints(bz) -= 1
                            If 0 > colonypoints(bz) Then colonypoints(bz) = 0
                        ElseIf tx = 4 Then
                            ' Option 4 takes people from the active neighbours. Each one loses
                            ' half its population divided by the number of neighbours. tx is
                            ' reused as the loop index, since the choice has already been acted
                            ' on.
                            If neighbours(bz).Counter > -1 Then
                                For tx = 0 To neighbours(bz).Counter
                                    amount = CInt(zonepop(neighbours(bz).Id(tx)) * 0.5F)
                                    amount = CInt(amount / (neighbours(bz).Counter + 1))
                                    kia += amount
                                    kiaLow(neighbours(bz).Id(tx)) += amount
                                    zonepop(neighbours(bz).Id(tx)) -= amount
                                Next
                            End If
                            choice4count(bz) += 1
                        ElseIf tx = 5 Then
                            ' Option 5 costs the zone 20% of its own population, unless it is at
                            ' or below 3 plus five times CorumDraft.
                            amount = CInt(zonepop(bz) * 0.2F)
                            If zonepop(bz) > 3 + CorumDraft * 5 Then
                                zonepop(bz) -= amount
                            Else
                                amount = 0
                            End If
                            kiaLow(bz) += amount
                            choice5count(bz) += 1
                        End If
                        ' Migration happens only from a zone that was over its cap and more than
                        ' 20 before maxyear. The roll must beat migratechance, which leaves about
                        ' 9 in 100 passes at the default of 90, and a larger sea share makes it
                        ' less likely.
                        If overcap And cycle < maxyear - 20 Then
                            migratechance = 90
                            If ai = 1 Then migratechance = 30
                            If Not IsNothing(neighbours(bz)) AndAlso (neighbours(bz).Counter > -1 And DrawMod.RandyNumber.Next(0, 100) > migratechance) AndAlso 100 * seahexes(bz) / hexcount(bz) < DrawMod.RandyNumber.Next(0, 67) Then
                                For tx = 0 To neighbours(bz).Counter
                                    ' Each share is computed from the already reduced population.
                                    ' Example: 100 people and two neighbours give 25 to the first
                                    ' and CInt(18.75)=19 to the second, leaving 56.
                                    amount = CInt(zonepop(bz) / (neighbours(bz).Counter + 3))
                                    zonepop(neighbours(bz).Id(tx)) += amount
                                    zonepop(bz) -= amount
                                    If zonepop(bz) < 0 Then zonepop(bz) = 0
                                Next
                            End If
                        End If
                    End If
                End If
            Next

            ' Casualty totals for the cycle are shown ten times larger with a K suffix, like the
            ' population line.
            game.Data.StringListObj(historylist).AddRow(game.Data.StringListObj(historylist).Length)
            rownr = game.Data.StringListObj(historylist).Length
            game.Data.StringListObj(historylist).Data(rownr, 0) = cycle.ToString()
            game.Data.StringListObj(historylist).Data(rownr, 1) = ".................... KIA=" & (kia * 10).ToString() & "K, Starvation=" & (starvation * 10).ToString() & "K, Breaches=" & (breaches * 10).ToString() & "K, Radiation=" & (radiationdeaths * 10).ToString() & "K."
            game.Data.StringListObj(historylist).Data(rownr, 2) = "3"
        End While


        ' Repopulation pass. It is repeated while the zones that had any Low losses average under
        ' one person, or fewer than about 80% of them still have people. It stops after 100 rounds
        ' in which people were added.
        loopAgain = True
        noa = 0
        aux = 0
        While loopAgain = True
            noa = noa + 1
            loopAgain = False
            value1 = 0
            value2 = 0
            value3 = 0
            For i = 1 To (game.Data.StringListObj(zonemap).Length)
                bz = Val(game.Data.StringListObj(zonemap).Data(i, 0))
                If kiaLow(bz) > 0 Or starvedLow(bz) > 0 Or radiationLow(bz) > 0 Or breachesLow(bz) > 0 Then
                    value2 = value2 + 1
                    value1 = value1 + zonepop(bz) * 100
                    If zonepop(bz) > 0 Then value3 = value3 + 1
                End If
            Next
            If value2 < 1 Then value2 = 1
            tx = CInt(value1 / value2)
            If (value2 > 0 And tx < 100 Or value3 + 1 < value2 * 0.8) And aux < 100 Then
                loopAgain = True
                For i = 1 To (game.Data.StringListObj(zonemap).Length)
                    bz = Val(game.Data.StringListObj(zonemap).Data(i, 0))
                    ' Each qualifying zone gains one person with a chance of about 1 in 3, lowered
                    ' further by its share of sea hexes.
                    If (kiaLow(bz) > 0 Or starvedLow(bz) > 0 Or radiationLow(bz) > 0 Or breachesLow(bz) > 0) AndAlso DrawMod.RandyNumber.Next(0, 100) > 66 AndAlso 100 * seahexes(bz) / hexcount(bz) < DrawMod.RandyNumber.Next(0, 67) Then
                        zonepop(bz) += 1
                    End If
                Next
                aux = aux + 1
            End If
            ' With super-admin rights, every zone also gains 100 people in each pass.
            If game.SuperAdminRights Then
                For i = 1 To (game.Data.StringListObj(zonemap).Length)
                    bz = Val(game.Data.StringListObj(zonemap).Data(i, 0))
                    zonepop(bz) += 100
                Next
            End If
        End While


        ' The value in zonescostlist column 42 sets the random spread of stored radiation. Below
        ' 10 it stores 0, below 20 it stores 50 to 99%, below 30 it stores 75 to 124%, and
        ' otherwise 100 to 149%.
        amul2 = Val(game.Data.StringListObj(zonescostlist).GetData(0, 42, 2))
        For i = 1 To (game.Data.StringListObj(zonemap).Length)
            bz = Val(game.Data.StringListObj(zonemap).Data(i, 0))
            randompct = 100
            If amul2 < 10 Then
                randompct = 0
            ElseIf amul2 < 20 Then
                randompct = DrawMod.RandyNumber.Next(50, 100)
            ElseIf amul2 < 30 Then
                randompct = DrawMod.RandyNumber.Next(75, 125)
            Else
                randompct = DrawMod.RandyNumber.Next(100, 150)
            End If
            If randompct < 0 Then randompct = 0

            ' The zone map stores the population times 100, together with the scaled radiation.
            ' The hex pass below reads this radiation back from column 5.
            game.Data.StringListObj(zonemap).SetData(0, bz, 4, zonepop(bz) * 100, False)
            game.Data.StringListObj(zonemap).SetData(0, bz, 5, CInt(radiation(bz) * randompct / 100), False)

            ' The Tech and Low tallies and the option counters go to fixed statistics columns.
            ' These are the columns cleared at the start.
            game.Data.StringListObj(statistics).SetData(0, bz, 7, kiaTech(bz), False)
            game.Data.StringListObj(statistics).SetData(0, bz, 8, starvedTech(bz), False)
            game.Data.StringListObj(statistics).SetData(0, bz, 18, radiationTech(bz), False)
            game.Data.StringListObj(statistics).SetData(0, bz, 17, breachesTech(bz), False)

            game.Data.StringListObj(statistics).SetData(0, bz, 9, kiaLow(bz), False)
            game.Data.StringListObj(statistics).SetData(0, bz, 10, starvedLow(bz), False)

            game.Data.StringListObj(statistics).SetData(0, bz, 20, radiationLow(bz), False)

            game.Data.StringListObj(statistics).SetData(0, bz, 19, breachesLow(bz), False)
            game.Data.StringListObj(statistics).SetData(0, bz, 11, choice3count(bz), False)
            game.Data.StringListObj(statistics).SetData(0, bz, 12, choice1count(bz), False)
            game.Data.StringListObj(statistics).SetData(0, bz, 13, choice4count(bz), False)
            game.Data.StringListObj(statistics).SetData(0, bz, 14, choice2count(bz), False)
            game.Data.StringListObj(statistics).SetData(0, bz, 15, choice5count(bz), False)
        Next

        ' Settings 13 and 14 both receive maxyear once the simulation is finished.
        game.Data.StringListObj(settingslist).SetData(0, 13, 2, maxyear, False)
        game.Data.StringListObj(settingslist).SetData(0, 14, 2, maxyear, False)


        zonesvar = game.Data.FindLibVar("Zones", dataLib)
        radvar = game.Data.FindLibVar("rad", dataLib)

        ' Each hex takes its zone's stored radiation. Above a threshold the value is compressed,
        ' the threshold depending on the same setting. Example: at 15, a value of 900 becomes
        ' 500+400/5=580.
        radmatrix = New AIMatrix(game.DC2AIObj)
        For nr = 0 To mapw
            For nrb = 0 To maph
                ty = game.Data.MapObj(0).HexObj(nr, nrb).GetHexLibVarValue(zonesvar)
                amount = Val(game.Data.StringListObj(zonemap).GetData(0, ty, 5))
                ' When the setting is 0 or less, the stored value is first divided by 8 and
                ' reduced by 10, then compressed above 100.
                If amul2 <= 0 Then
                    amount = CInt(amount / 8) - 10
                End If
                If amul2 <= 0 Then
                    If amount > 100 Then amount = 100 + CInt((amount - 100) / 10)
                ElseIf amul2 <= 10 Then
                    If amount > 300 Then amount = 300 + CInt((amount - 300) / 7)
                ElseIf amul2 <= 20 Then
                    If amount > 500 Then amount = 500 + CInt((amount - 500) / 5)
                ElseIf amul2 <= 30 Then
                    If amount > 800 Then amount = 800 + CInt((amount - 800) / 4)
                End If

                radmatrix.Value(nr, nrb) = amount
            Next
        Next
        ' The matrix returned by AverageValuesForAnyRegime replaces the raw per-zone values before
        ' they are written to each hex's rad variable.
        radmatrix = radmatrix.AverageValuesForAnyRegime(4, False, False)
        For nr = 0 To mapw
            For nrb = 0 To maph
                game.Data.MapObj(0).HexObj(nr, nrb).SetHexLibVarValue(radvar, radmatrix.Value(nr, nrb))
            Next
        Next

    End Sub

End Class
