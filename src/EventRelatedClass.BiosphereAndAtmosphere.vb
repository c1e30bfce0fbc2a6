Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Builds the whole biosphere and atmosphere from the string lists of library libname. The
    ''' map-level results go to list 156 of datalib. If libname is not a loaded library, nothing
    ''' is touched.
    ''' </summary>
    Public Sub ExecMakeBiosphereAndAtmosphere(libname As String, datalib As String, dat3 As Integer, dat4 As Integer, datastring As String)
        ' FindLibrary returns -1 for a name that is not loaded, and the method then leaves every
        ' list untouched. libnr serves only this guard. Each later lookup passes libname to
        ' CheckStringlistID again instead of reusing libnr.
        Dim libnr As Integer
        libnr = game.Data.FindLibrary(libname)
        If libnr = -1 Then Exit Sub

        ' maxx and maxy come from map 0. The sea count below uses them as inclusive upper hex
        ' indices, so it visits (maxx+1)*(maxy+1) hexes. The multicase estimate multiplies them
        ' directly as width times height.
        Dim maxx, maxy As Integer

        maxx = game.Data.MapObj(0).MapWidth
        maxy = game.Data.MapObj(0).MapHeight

        ' Points the AI helper at map 0 and builds its temporary neighbour data before
        ' generation.
        game.DC2AIObj.map = game.Data.MapObj(0)
        game.DC2AIObj.SetTempHexNeighbours()

        ' VegCallCount is a field of this partial class. It is set back to 0 at the start of each
        ' run, before any generation work.
        VegCallCount = 0

        Dim mapcode, svid, sewid, atmoscode, biocode, lifeformcode As Integer

        ' Each ...code variable holds an index into game.Data.StringListObj. It is found by
        ' passing a library name and list number to CheckStringlistID and handing that result to
        ' GetStringListByID. Every later read and write goes through these indices, so one list
        ' can be reached under several names only if two numbers resolve to the same list.
        mapcode = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 156, 0, 0))

        ' lifeformcode rows are the candidate land forms. Column 3 is a base weight, and columns 4
        ' and 6 name turnsleftcode rows for the temperature test. Column 8 scales spawn chances.
        ' Columns 4 to 7 also name the gases that the winning form moves in the atmosphere phase,
        ' and column 1 is its habitat text.
        lifeformcode = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 109, 0, 0))

        ' atmoscode rows are the candidate water forms. The ranking reads columns 2 to 6. The
        ' winner's column 7 and column 10 scale evolution chances, column 8 names a byproduct gas,
        ' column 9 sets a minimum animal level, and column 1 is its chemistry text in
        ' descriptions.
        atmoscode = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 110, 0, 0))
        ' biocode is read only in the closing description pass. There, column 1 of the row named
        ' by a form's column 6 supplies the second chemistry word.
        biocode = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 112, 0, 0))

        Dim planetcode, numbercode, weightcode, popcode, naturalresourcescode, resultcode, multipliercode As Integer
        Dim pointscode, actionleftcode, turnsleftcode, oldmultcode, tempeffectcode, diseasecode As Integer
        Dim medseffcode, hEffectCode, resEffectCode, psydamagecode As Integer

        planetcode = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 100, 0, 0))
        ' numbercode is emptied below. It then receives the rows copied from resEffectCode,
        ' followed by one tolerance row per living form. weightcode is emptied too, and it ends up
        ' holding the final gas amounts as pairs of gas id and amount.
        numbercode = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 101, 0, 0))
        weightcode = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 102, 0, 0))
        popcode = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 103, 0, 0))
        ' naturalresourcescode is the list that receives every generated form, one row per form
        ' with its id in column 0. Most later reads and writes address a form by that id through
        ' GetData and SetData with key column 0, not by row index.
        naturalresourcescode = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 104, 0, 0))
        ' resultcode and multipliercode are only written, in rows 1 and 2, during the vegetation
        ' step near the end.
        resultcode = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 105, 0, 0))
        multipliercode = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 106, 0, 0))
        pointscode = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 111, 0, 0))
        ' actionleftcode rows describe base forms, keyed by the base id that every form stores in
        ' column 3. Column 1 is the name, column 5 a placement weight, columns 8 to 10 tier
        ' scales, column 11 the value multicelltempgetmulti collects, and column 12 a size.
        actionleftcode = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 113, 0, 0))
        ' turnsleftcode rows describe gases. Column 4 may hold a starting range, column 3 is
        ' compared with the temperature extremes, and column 7 is compared with setatmostype for
        ' decay.
        turnsleftcode = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 114, 0, 0))
        ' oldmultcode rows are conversion rules applied once per pass of the atmosphere loop.
        ' Their highest column 0 value sizes npcfactor.
        oldmultcode = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 117, 0, 0))
        ' tempeffectcode rows are evolution rules. Column 0 is the parent base id, or 0 for seed
        ' rules and for trait rules that fit any base. Column 1 is a required trait, column 2 a
        ' target base form, column 3 a trait to grant, and column 4 a chance in percent.
        tempeffectcode = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 118, 0, 0))
        ' diseasecode links forms to traits, one row per pair: column 0 holds a form id and column
        ' 1 a trait id. It is emptied below and filled as traits are granted, and a child form
        ' gets fresh copies of its parent's rows.
        diseasecode = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 119, 0, 0))
        ' medseffcode rows are traits keyed by trait id. They supply names, ranges, exclusion
        ' lists in column 10, a niche code in column 12, a level in column 13 and attribute
        ' triples in columns 14 to 23.
        medseffcode = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 120, 0, 0))
        ' hEffectCode and resEffectCode rows are copied column by column, after life placement,
        ' into naturalresourcescode and numbercode.
        hEffectCode = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 121, 0, 0))
        resEffectCode = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 122, 0, 0))
        psydamagecode = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 516, 0, 0))
        ' Cleared only when it holds rows, because Length is -1 for an empty list.
        If game.Data.StringListObj(psydamagecode).Length > -1 Then game.Data.StringListObj(psydamagecode).ClearAllRows()

        ' svid is read through column 2 for single settings, and through column worldlifecode for
        ' rows 93, 96, 97, 122 and 124. Results are written back into it as well: rows 21, 64 to
        ' 67 and 88 to 91.
        svid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 86, 0, 0))
        ' sewid supplies temperature values in columns 4 to 6 and is passed to every
        ' Helper_TemperaturePercentage call.
        sewid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 91, 0, 0))

        ' fakeweightlist is the ranking list for the land forms. It is replaced by a fresh list
        ' before the water forms are ranked.
        Dim fakeweightlist As New SimpleList

        Dim worldlifecode As Integer
        ' worldlifecode selects the column read from rows 93, 96, 97, 122 and 124 of svid.
        worldlifecode = CInt(Val(game.Data.StringListObj(svid).GetData(0, 79, 2)))

        Dim tempdescriptcode As String
        Dim tempa, tempb As Integer
        Dim atmosphere_history_deviation As Integer
        ' Row 93 is read from column worldlifecode. Text without "@" leaves the deviation at its
        ' default, so the text itself is then ignored.
        tempdescriptcode = game.Data.StringListObj(svid).GetData(0, 93, worldlifecode)

        atmosphere_history_deviation = 100

        ' "@" marks a range. Next excludes its upper bound, and the default of 100 leaves
        ' later chances unscaled.
        If InStr(tempdescriptcode, "@") > 0 Then
            ' Parts 1 and 2 around the "@" are the bounds: text such as 50@150 gives a deviation
            ' from 50 to 149.
            tempa = CInt(Val(CheckStringPart(tempdescriptcode, 1, 0, 0)))
            tempb = CInt(Val(CheckStringPart(tempdescriptcode, 2, 0, 0)))
            ' The deviation multiplies the seed chance and feeds the type 1 switch below. Whenever
            ' multicellular is 1 it is raised to at least 1000.
            atmosphere_history_deviation = DrawMod.RandyNumber.Next(tempa, tempb)
            ' Copies the range text into column 2 of row 93.
            game.Data.StringListObj(svid).SetData(0, 93, 2, tempdescriptcode, False)
        End If

        Dim worldmapcode As Integer

        ' worldmapcode is only compared with -100 further down, where that value turns on
        ' landbridge forcing.
        worldmapcode = CInt(Val(game.Data.StringListObj(svid).GetData(0, 122, worldlifecode)))

        Dim mintemplong, maxtemplong, averagetemp As Integer
        Dim tempid, tempnr, tempcount1, tempcount2, tempcount3 As Integer
        Dim tempvar, tempvar2, tempvar3, tempvar4, tempvar5, tempvalue As Integer
        Dim tempperc, tempperc2, wertwert As Integer
        Dim i As Integer

        'figure out min and max temp

        mintemplong = 9999
        maxtemplong = -9999

        ' Without sewid rows min stays 9999 and max -9999, so averagetemp becomes 0.
        For i = 0 To game.Data.StringListObj(sewid).Length

            ' All three columns, 4 to 6, of every sewid row count toward both extremes. The
            ' extremes later decide gas removal by temperature, the life output through
            ' maxtemplong, and the temperature terms of the hazard level through averagetemp.
            tempcount3 = CInt(Val(game.Data.StringListObj(sewid).Data(i, 4)))
            tempvar = CInt(Val(game.Data.StringListObj(sewid).Data(i, 5)))
            tempvar2 = CInt(Val(game.Data.StringListObj(sewid).Data(i, 6)))

            If mintemplong > tempcount3 Then mintemplong = tempcount3
            If tempcount3 > maxtemplong Then maxtemplong = tempcount3

            If mintemplong > tempvar Then mintemplong = tempvar
            If tempvar > maxtemplong Then maxtemplong = tempvar

            If mintemplong > tempvar2 Then mintemplong = tempvar2
            If tempvar2 > maxtemplong Then maxtemplong = tempvar2

        Next

        ' Example: min -20 and max 40 give 10. CInt rounds halves to even, so -3 and 4 give 0.
        averagetemp = CInt((mintemplong + maxtemplong) / 2)

        ' Ranks the land forms. Each row's weight is its column 3 scaled by two temperature
        ' percentages. The sort key is a random draw below that weight, so a heavier form only
        ' tends to win. A row whose weight is 0 still enters, with key 0.
        For i = 0 To game.Data.StringListObj(lifeformcode).Length
            tempid = CInt(Val(game.Data.StringListObj(lifeformcode).Data(i, 0)))
            tempcount2 = CInt(Val(game.Data.StringListObj(lifeformcode).Data(i, 3)))
            tempcount3 = CInt(Val(game.Data.StringListObj(lifeformcode).Data(i, 4)))
            tempvar2 = CInt(Val(game.Data.StringListObj(lifeformcode).Data(i, 6)))

            ' Columns 4 and 6 are ids of turnsleftcode rows, and column 3 of each is handed to
            ' Helper_TemperaturePercentage with 999 as the third argument. The water forms pass
            ' their own columns 5 and 6 instead.
            tempvalue = CInt(Val(game.Data.StringListObj(turnsleftcode).GetData(0, tempcount3, 3)))
            tempperc = Helper_TemperaturePercentage(sewid, tempvalue, 999)
            tempvalue = CInt(Val(game.Data.StringListObj(turnsleftcode).GetData(0, tempvar2, 3)))
            tempperc2 = Helper_TemperaturePercentage(sewid, tempvalue, 999)
            ' Base weight times two temperature percentages: 50*80*100/100 = 4000, then a
            ' random draw in 0..3999 decides the rank.
            wertwert = CInt(tempcount2 * tempperc * tempperc2 / 100)
            fakeweightlist.Add(tempid, DrawMod.RandyNumber.Next(0, wertwert), 0, 0, 0, 0, 0, True, False)

        Next

        ' After ReverseSort, entry 0 is taken as the winner.
        fakeweightlist.ReverseSort()

        'see which is best
        Dim bestlandid As Integer

        ' bestlandid is copied into column 4 of every new base form. It selects the gases of both
        ' life flows in the atmosphere phase. When it is above 1, it can also force the vegetation
        ' result near the end.
        bestlandid = fakeweightlist.Id(0)

        'record number of sea hexes and total hexes
        Dim anzhexes, anzseahexes, hexx, hexy As Integer

        ' Both bounds are inclusive, so (maxx+1)*(maxy+1) hexes are counted and anzhexes is
        ' never 0.
        For hexx = 0 To maxx
            For hexy = 0 To maxy
                ' anzhexes counts every hex visited, and anzseahexes only those whose landscape
                ' type has IsSea set.
                anzhexes += 1
                If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(hexx, hexy).LandscapeType).IsSea = True Then
                    anzseahexes += 1

                End If
            Next
        Next

        Dim percentageagreemen As Integer

        ' 300 sea hexes of 1200 give 25.
        percentageagreemen = CInt((anzseahexes * 100) / anzhexes)

        Dim changecode As Integer

        ' changecode comes from row 84. Any positive value pins the score of water form 1 below.
        changecode = CInt(Val(game.Data.StringListObj(svid).GetData(0, 84, 2)))

        fakeweightlist = New SimpleList()

        Dim atmosdescript As String

        ' Ranks the water forms. Rows with column 2 below 1 get a random score weighted by
        ' temperature and sea; the other rows enter at weight 1. Example: a roll of 50 with column
        ' 3 = 40 and a percentage of 100 gives a raw score of 50*40*100/100 = 2000.
        For i = 0 To game.Data.StringListObj(atmoscode).Length

            tempid = CInt(Val(game.Data.StringListObj(atmoscode).Data(i, 0)))
            tempcount1 = CInt(Val(game.Data.StringListObj(atmoscode).Data(i, 2)))
            atmosdescript = game.Data.StringListObj(atmoscode).Data(i, 1)
            tempcount2 = CInt(Val(game.Data.StringListObj(atmoscode).Data(i, 3)))
            tempcount3 = CInt(Val(game.Data.StringListObj(atmoscode).Data(i, 4)))
            tempvar = CInt(Val(game.Data.StringListObj(atmoscode).Data(i, 5)))
            tempvar2 = CInt(Val(game.Data.StringListObj(atmoscode).Data(i, 6)))

            If tempcount1 < 1 Then

                ' Columns 5 and 6 go in as the temperature arguments, and the result is used as a
                ' percentage.
                tempperc = Helper_TemperaturePercentage(sewid, tempvar, tempvar2)

                ' Next(1, 100) yields 1 to 99.
                wertwert = CInt(DrawMod.RandyNumber.Next(1, 100) * tempcount2 * tempperc / 100)

                ' Column 4 percent of the weight scales with the sea share. Weight 200, 25
                ' percent sea and column 4 = 60 give (3000 + 8000)/100 = 110.
                wertwert = CInt(((wertwert * percentageagreemen * tempcount3 / 100) + CInt(wertwert * 100 * (100 - tempcount3) / 100)) / 100)

                ' Forces weight 1, so row 1 wins only if nothing else scores above 0.
                If changecode > 0 And tempid = 1 Then wertwert = 1

                ' A score of 0 or less drops the row. On a map with no sea, a column 4 of 100
                ' always scores 0, because both terms of the blend vanish.
                If wertwert > 0 Then
                    fakeweightlist.Add(tempid, wertwert, 0, 0, 0, 0, 0, True, False)
                End If
            Else
                ' Rows with column 2 of 1 or more always enter at weight 1.
                fakeweightlist.Add(tempid, 1, 0, 0, 0, 0, 0, True, False)

            End If
        Next

        ' Unlike the land ranking, the score itself is the sort key here, with no second random
        ' draw. The water winner is therefore the highest score, or one of the weight-1 rows when
        ' the others score lower.
        fakeweightlist.ReverseSort()

        Dim bestwaterid As Integer

        bestwaterid = fakeweightlist.Id(0)

        'duplicates the list for later use
        Dim secondfakeweightlist As SimpleList

        secondfakeweightlist = fakeweightlist.Clone()

        Dim bestlandtier As Integer

        ' bestlandtier starts at 1 and is copied into column 6 of each new base form. The
        ' description pass uses column 6 to pick the biocode row.
        bestlandtier = 1

        Dim landseedpresent As Boolean
        landseedpresent = False

        If CInt(Val(game.Data.StringListObj(lifeformcode).GetData(0, bestlandid, 2))) = 1 Then
            landseedpresent = True
        End If
        If CInt(Val(game.Data.StringListObj(atmoscode).GetData(0, bestwaterid, 2))) = 1 Then
            landseedpresent = True
        End If

        ' multicasefound does three things. It ranks aquatic forms as land forms during placement,
        ' and it swaps the sea count for a random estimate in life chances. At the end it turns
        ' every aquatic form into a land form.
        Dim multicasefound As Boolean

        multicasefound = False

        ' A winning water form needing no sea (column 4 below 1) puts life on land unless navy
        ' is enabled.
        If CInt(Val(game.Data.StringListObj(atmoscode).GetData(0, bestwaterid, 4))) < 1 Then
            ' Helper_NavyEnabled decides between the two outcomes. Its True answer keeps the
            ' aquatic forms as they are.
            If Helper_NavyEnabled() = True Then
                multicasefound = False
            Else
                multicasefound = True
            End If
        End If

        ' Row 18 (changecodelandscape) is the end of the timeline: it fixes the evolution budget,
        ' the age stored in column 16, and the point where the atmosphere loop stops. Row 19
        ' (changecodelifeform) is the stop window for data9 conversion rules. Row 17
        ' (changecodebiochem) divides dominance and shapes the size factor, and row 54 drives the
        ' intensity code.
        Dim changecodelandscape, changecodelifeform, changecodebiochem, changecodebiodiversity As Integer

        changecodelandscape = CInt(Val(game.Data.StringListObj(svid).GetData(0, 18, 2)))
        changecodelifeform = CInt(Val(game.Data.StringListObj(svid).GetData(0, 19, 2)))
        changecodebiochem = CInt(Val(game.Data.StringListObj(svid).GetData(0, 17, 2)))
        changecodebiodiversity = CInt(Val(game.Data.StringListObj(svid).GetData(0, 54, 2)))

        Dim changeatmostype, changeatmosquality, changeatmosrate As Integer

        ' These three are read from column worldlifecode. The type (row 96) selects the special
        ' paths for values 1 and 2. The quality (row 97) is the ceiling for forced multicellular
        ' steps. The rate (row 124) caps multicellular progress, and 0 means no cap.
        changeatmostype = CInt(Val(game.Data.StringListObj(svid).GetData(0, 96, worldlifecode)))
        changeatmosquality = CInt(Val(game.Data.StringListObj(svid).GetData(0, 97, worldlifecode)))
        changeatmosrate = CInt(Val(game.Data.StringListObj(svid).GetData(0, 124, worldlifecode)))

        'if the atmosphere is not homebrew but a pre set one
        Dim setatmostype, setatmosquality As Integer

        ' setatmostype is the decay threshold applied to gases in the atmosphere loop.
        ' setatmosquality is the key that GetData2 uses for the type 1 and type 2 adjustments, and
        ' the same row is read again as a form id for the second atmosphere rating.
        setatmostype = CInt(Val(game.Data.StringListObj(svid).GetData(0, 62, 2)))
        setatmosquality = CInt(Val(game.Data.StringListObj(svid).GetData(0, 63, 2)))

        'get base life dominance for calculation
        Dim baselifedominance As Integer
        ' baselifedominance enters spawn and trait chances through Helper_MinimalToGoodMod and
        ' sets the life output. A thin final atmosphere can cut it, and the result is written back
        ' to row 21 before the quality and hazard checks read it.
        baselifedominance = CInt(Val(game.Data.StringListObj(svid).GetData(0, 21, 2)))

        Dim randbase, changedlifedominace As Integer
        Dim randfactor As Single

        randfactor = CSng(Val(game.Data.StringListObj(svid).GetData(0, 16, 2)) / 100)

        ' Square root damps the spread: 400 percent gives 2, so randbase falls in 500..1499.
        randfactor = CSng(Math.Sqrt(randfactor))

        ' randbase is the start of the timeline; only changecodelandscape - randbase is spent on
        ' evolution steps. Example: with row 16 = 100, randbase is 250 to 749, so a
        ' changecodelandscape of 2000 leaves a budget of 1251 to 1750, which is 126 to 175 steps.
        ' A changecodelandscape at or below randbase runs no step and creates no life.
        randbase = DrawMod.RandyNumber.Next(CInt(250 * randfactor), CInt(750 * randfactor))

        changedlifedominace = changecodelandscape - randbase

        Dim multicellular, forcemulticell As Integer

        ' Rows 106 and 110 hold plain switches; only the value 1 of each has an effect below.
        multicellular = CInt(Val(game.Data.StringListObj(svid).GetData(0, 106, 2)))
        forcemulticell = CInt(Val(game.Data.StringListObj(svid).GetData(0, 110, 2)))

        Dim forcelife_enables_navy As Boolean
        ' forcelife_enables_navy and force_backalong_islandchain affect only the attribute boosts
        ' near the end and the type 2 level rule. They play no part in evolution chances.
        forcelife_enables_navy = False

        Dim force_backalong_islandchain As Boolean
        force_backalong_islandchain = False

        If changeatmostype < 1 Then
            ' Roughly 40 percent of runs whose deviation exceeds 125 to 199 switch to type 1.
            If DrawMod.RandyNumber.Next(0, 100) < 40 And atmosphere_history_deviation > 125 + DrawMod.RandyNumber.Next(0, 75) Then
                changeatmostype = 1
            End If
        End If

        ' multicellular = 1 overrides the stored settings, and rate 0 lifts the multicellular
        ' cap.
        If multicellular = 1 Then
            ' With multicellular 1, a world of type 2 and quality 2 or more stays type 2. It gets
            ' quality at least 3 and forcelife_enables_navy. Type 1 gets quality 3. Any other
            ' case, including type 2 with quality below 2, becomes type 2 with quality 3 but
            ' leaves forcelife_enables_navy False. All three clear the rate.
            If changeatmostype = 2 And changeatmosquality >= 2 Then
                changeatmostype = Math.Max(changeatmostype, 2)
                changeatmosquality = Math.Max(changeatmosquality, 3)
                changeatmosrate = 0
                atmosphere_history_deviation = Math.Max(atmosphere_history_deviation, 1000)
                forcelife_enables_navy = True
            ElseIf changeatmostype = 1 Then
                changeatmosquality = 3
                changeatmosrate = 0
                atmosphere_history_deviation = 1000
            Else
                changeatmostype = 2
                changeatmosquality = 3
                changeatmosrate = 0
                atmosphere_history_deviation = 1000
            End If

        End If

        ' With forcemulticell 1 the result depends on the block above. If it enabled
        ' forcelife_enables_navy, the island chain boosts are used. Otherwise a coin flip enables
        ' forcelife_enables_navy and sets quality to 1, which can lower a quality of 3 set just
        ' above.
        If forcemulticell = 1 Then
            If forcelife_enables_navy = True Then
                force_backalong_islandchain = True
            ElseIf DrawMod.RandyNumber.Next(0, 100) < 50 Then
                forcelife_enables_navy = True
                atmosphere_history_deviation = Math.Max(atmosphere_history_deviation, 100)
                changeatmosquality = 1
            End If
        End If

        ' Type 1 pins the best land and water forms to id 1 and disables the multicase path.
        If changeatmostype = 1 Then
            multicasefound = False
            bestwaterid = 1
            bestlandid = 1
            bestlandtier = 1
        ElseIf changeatmostype = 2 Then
        End If

        ' Stored in rows 89 to 91, which are read back for the final plant level.
        game.Data.StringListObj(svid).SetData(0, 89, 2, bestwaterid, False)
        game.Data.StringListObj(svid).SetData(0, 90, 2, bestlandid, False)
        game.Data.StringListObj(svid).SetData(0, 91, 2, bestlandtier, False)

        Dim plantpresent, preyattribute, predatorattribute, biointensitycode As Integer

        plantpresent = 0
        preyattribute = 0
        predatorattribute = 0
        biointensitycode = 0

        Dim sepcid As Integer
        ' sepcid is list 156 of the fixed library name SE_data. Row 42 of it gives
        ' evolution_speed, which matters only in the no-biodiversity case below.
        sepcid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_data", 156, 0, 0))
        Dim evolution_speed As Integer

        evolution_speed = CInt(Val(game.Data.StringListObj(sepcid).GetData(0, 42, 2)))

        ' Higher biodiversity gives a lower code. Values of 50 or more give 0, 20 to 49 give 1 or
        ' 0, 5 to 19 give 2 or 1, and 1 to 4 give 3 or 2, each pair with even odds.
        If changecodebiodiversity >= 50 Then
            biointensitycode = 0
        ElseIf changecodebiodiversity >= 20 Then
            biointensitycode = 1
            If DrawMod.RandyNumber.Next(0, 100) < 50 Then biointensitycode = 0
        ElseIf changecodebiodiversity >= 5 Then
            biointensitycode = 2
            If DrawMod.RandyNumber.Next(0, 100) < 50 Then biointensitycode = 1
        ElseIf changecodebiodiversity >= 1 Then
            biointensitycode = 3
            If DrawMod.RandyNumber.Next(0, 100) < 50 Then biointensitycode = 2
        Else
            ' With no biodiversity the result is 3 when evolution_speed is 10 or less.
            ' Otherwise the chance of 3 is 60 - evolution_speed percent.
            If DrawMod.RandyNumber.Next(0, 100) < 60 - evolution_speed Or evolution_speed <= 10 Then biointensitycode = 3 Else biointensitycode = 4
        End If

        ' Stored in row 88, and written to map row 6 at the end as well.
        game.Data.StringListObj(svid).SetData(0, 88, 2, biointensitycode, False)

        ' foundhelper is re-dimensioned to the highest trait id before each use and flags excluded
        ' trait ids. The tier helpers use slots 1 to 3 only. usedhelper and nichehelper are
        ' re-dimensioned in every step.
        Dim foundhelper(0) As Boolean
        Dim waterlifeformhelper(3) As SimpleList
        Dim landlifeformhelper(3) As SimpleList
        Dim nichehelper(0) As SimpleList
        Dim usedhelper() As Boolean
        Dim swaplist As SimpleList
        Dim maxlifetempid As Integer

        ' This is the floor for generated ids, keeping every generated id above the ids of table
        ' rows.
        maxlifetempid = 1000

        'clean out the life file
        While game.Data.StringListObj(naturalresourcescode).Length > -1
            game.Data.StringListObj(naturalresourcescode).RemoveRow(0)
        End While
        While game.Data.StringListObj(diseasecode).Length > -1
            game.Data.StringListObj(diseasecode).RemoveRow(0)
        End While
        While game.Data.StringListObj(numbercode).Length > -1
            game.Data.StringListObj(numbercode).RemoveRow(0)
        End While
        While game.Data.StringListObj(weightcode).Length > -1
            game.Data.StringListObj(weightcode).RemoveRow(0)
        End While

        Dim tempsavevalue As Integer
        ' tempsavevalue keeps the counted sea hexes while the multicase estimate may replace them.
        tempsavevalue = anzseahexes

        ' Estimates 10 to 99 percent of maxx*maxy: 100x80 with a roll of 40 gives 3200.
        If multicasefound = True Then anzseahexes = CInt(DrawMod.RandyNumber.Next(10, 100) * (maxx * maxy / 100))

        Dim force_backalong_landbridge As Boolean
        force_backalong_landbridge = False

        ' Landbridge forcing turns on the certain rolls in the evolution loop. A positive quality
        ' enables it, always for types other than 1 and about half the time for type 1.
        If changeatmosquality > 0 Then
            If changeatmostype = 1 Then
                ' Next(0, 100) > 50 holds 49 percent of the time.
                If DrawMod.RandyNumber.Next(0, 100) > 50 Then
                    force_backalong_landbridge = True
                End If
            Else
                force_backalong_landbridge = True
            End If
        End If

        If worldmapcode = -100 Then
            force_backalong_landbridge = True
        End If

        Dim travelcounter, temptravelrange As Integer

        ' travelcounter records temptravelrange when the seed form is created. That can happen at
        ' most once, because the seed branch needs an empty form list. If no seed ever appears it
        ' stays 0, and evolutionage then stays 0.
        travelcounter = 0

        ' Starts 10 below randbase, so the first increment of each step brings it to randbase.
        temptravelrange = randbase - 10

        Dim lifecount, newrow, newrow2, lifenr, subnr, partnr, nichenr, nichecount, nichecode As Integer
        Dim lifedescript, descript, descriptpart, lifename As String
        Dim data1, data2, data3, data4, data5, data6, data7, data8, data9, data10, data11 As Integer
        Dim data12, data13, data14, data15, data16, data17, data18, data19, data20, data21 As Integer
        Dim multicelltempgetmulti As Integer
        Dim multicellfound, generalidfound As Boolean
        Dim lifeid, lifetype, lifebaseid, lifelandid, lifewaterid, lifetier, lifeaquatic, lifepop, lifetravel As Integer
        Dim lifelevel, lifeage, lifesize, pick10, pick11, pick12 As Integer
        Dim linklifeid, linkid, linkbaseid, partcount, partvalue, dominancemod As Integer
        Dim mediumnumbercode, smallnumbercode, tinynumbercode, lifechempopcode As Integer

        ' Each pass is one evolution step worth 10 points of budget, and it runs while
        ' changedlifedominace stays positive; a budget of 800 gives 80 steps. temptravelrange
        ' rises by the same 10, so changecodelandscape - temptravelrange always equals the
        ' budget left plus 10. That value is the age new rows store in column 16.
        While changedlifedominace > 0

            temptravelrange += 10
            changedlifedominace -= 10

            ' lifecount is taken before the seed branch. If a seed is added in this step,
            ' lifecount stays -1, so the column 11 scan and the evolution branch are skipped. The
            ' seed first evolves in the next step, though placement still runs for it in this one.
            lifecount = game.Data.StringListObj(naturalresourcescode).Length

            If lifecount = -1 Then

                'no life info present at all
                For i = 0 To game.Data.StringListObj(tempeffectcode).Length
                    tempid = CInt(Val(game.Data.StringListObj(tempeffectcode).Data(i, 0)))
                    tempnr = CInt(Val(game.Data.StringListObj(tempeffectcode).Data(i, 1)))
                    tempcount1 = CInt(Val(game.Data.StringListObj(tempeffectcode).Data(i, 2)))
                    tempcount2 = CInt(Val(game.Data.StringListObj(tempeffectcode).Data(i, 3)))
                    tempcount3 = CInt(Val(game.Data.StringListObj(tempeffectcode).Data(i, 4)))

                    If tempid = 0 And tempnr = 0 And tempcount1 > 0 And tempcount2 = 0 Then

                        ' Columns read from the target base form: 1 is the name, 2 and 3 a range
                        ' tested against dominance, 4 the aquatic flag copied into column 15, and
                        ' 6 and 7 a range tested against the sea count.
                        lifedescript = game.Data.StringListObj(actionleftcode).GetData(0, tempcount1, 1)

                        data2 = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, tempcount1, 2)))
                        data3 = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, tempcount1, 3)))
                        data4 = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, tempcount1, 4)))
                        data6 = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, tempcount1, 6)))
                        data7 = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, tempcount1, 7)))
                        data8 = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, tempcount1, 8)))
                        data9 = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, tempcount1, 9)))
                        data10 = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, tempcount1, 10)))

                        tempcount3 *= 100

                        ' Beyond Helper_MinimalToGoodMod, each sea threshold passed adds 12 to 18.
                        ' Example: 500 sea hexes pass 0, 100 and 300, adding 36 to 54.
                        tempvar = Helper_MinimalToGoodMod(data6, data7, anzseahexes)
                        If anzseahexes > 0 Then
                            tempvar += DrawMod.RandyNumber.Next(12, 19)
                        End If
                        If anzseahexes > 100 Then
                            tempvar += DrawMod.RandyNumber.Next(12, 19)
                        End If
                        If anzseahexes > 300 Then
                            tempvar += DrawMod.RandyNumber.Next(12, 19)
                        End If
                        If anzseahexes > 1000 Then
                            tempvar += DrawMod.RandyNumber.Next(12, 19)
                        End If

                        tempvar2 = Helper_MinimalToGoodMod(data2, data3, baselifedominance)
                        ' Column 10 of the winning water form scales every seed chance, spawn
                        ' chance and trait chance.
                        tempvar5 = CInt(Val(game.Data.StringListObj(atmoscode).GetData(0, bestwaterid, 10)))

                        ' Worked chance: table value 50 becomes 5000. Sea modifier 120,
                        ' dominance modifier 80, water modifier 100 and deviation 100 give
                        ' 5000*1.2*0.8 = 4800, which is 4.8 percent per step.
                        tempcount3 = CInt(tempcount3 * (tempvar / 100) * (tempvar2 / 100) * (tempvar5 / 100) * (atmosphere_history_deviation / 100))

                        ' Under landbridge forcing the seed becomes certain once the budget left
                        ' drops below 500 per quality point, for example below 1500 with quality
                        ' 3.
                        If force_backalong_landbridge = True And changedlifedominace < 500 * changeatmosquality Then
                            tempcount3 = 9999999
                        End If

                        ' Next(0, 100000) returns 0..99999, so tempcount3 is a chance in units
                        ' of 0.001 percent. Any forced value of 999999 or more makes the roll
                        ' certain.
                        If DrawMod.RandyNumber.Next(0, 100000) < tempcount3 Then
                            fakeweightlist = New SimpleList

                            ' AddRow at index Length appends a row at the end, and the new Length
                            ' is then that row's index. Every append in this method follows this
                            ' pattern.
                            game.Data.StringListObj(naturalresourcescode).AddRow(game.Data.StringListObj(naturalresourcescode).Length)
                            newrow = game.Data.StringListObj(naturalresourcescode).Length

                            ' New ids are one past the highest id in column 0 and never below
                            ' maxlifetempid. This keeps generated forms clear of table row
                            ' ids.
                            game.Data.StringListObj(naturalresourcescode).Data(newrow, 0) = (Math.Max(maxlifetempid, game.Data.StringListObj(naturalresourcescode).GetHighestValue(0, False)) + 1).ToString
                            ' Columns of a new form: 2 is the type, 3 the base id, and 4 to 6 the
                            ' best land, water and tier values. Column 7 is the population, set by
                            ' placement, and 12 a random value from 0 to 4. Column 13 is the
                            ' level, set after the loop, 15 the aquatic flag, 16 the age and 17
                            ' the retirement value.
                            game.Data.StringListObj(naturalresourcescode).Data(newrow, 1) = lifedescript
                            game.Data.StringListObj(naturalresourcescode).Data(newrow, 2) = "2"
                            game.Data.StringListObj(naturalresourcescode).Data(newrow, 3) = tempcount1.ToString
                            game.Data.StringListObj(naturalresourcescode).Data(newrow, 4) = bestlandid.ToString
                            game.Data.StringListObj(naturalresourcescode).Data(newrow, 5) = bestwaterid.ToString
                            game.Data.StringListObj(naturalresourcescode).Data(newrow, 6) = bestlandtier.ToString
                            game.Data.StringListObj(naturalresourcescode).Data(newrow, 7) = "0"
                            game.Data.StringListObj(naturalresourcescode).Data(newrow, 8) = "10"
                            game.Data.StringListObj(naturalresourcescode).Data(newrow, 9) = "10"
                            game.Data.StringListObj(naturalresourcescode).Data(newrow, 10) = "0"
                            game.Data.StringListObj(naturalresourcescode).Data(newrow, 11) = "0"
                            game.Data.StringListObj(naturalresourcescode).Data(newrow, 12) = DrawMod.RandyNumber.Next(0, 5).ToString
                            game.Data.StringListObj(naturalresourcescode).Data(newrow, 13) = "0"
                            game.Data.StringListObj(naturalresourcescode).Data(newrow, 14) = "Description"
                            game.Data.StringListObj(naturalresourcescode).Data(newrow, 15) = data4.ToString
                            game.Data.StringListObj(naturalresourcescode).Data(newrow, 16) = (changecodelandscape - temptravelrange).ToString
                            game.Data.StringListObj(naturalresourcescode).Data(newrow, 17) = "0"
                            travelcounter = temptravelrange

                            ' At most one seed form is created per step; the next step then
                            ' goes down the evolution branch because lifecount is no longer
                            ' -1.
                            Exit For
                        End If
                    End If
                Next
            End If

            ' multicelltempgetmulti takes column 11 of the last form in row order whose base
            ' has a non-zero value, not the largest value. Reordering rows changes it.
            multicelltempgetmulti = 0
            For lifenr = 0 To lifecount
                lifebaseid = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 3)))
                lifelandid = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, lifebaseid, 11)))
                If lifelandid > 0 Then multicelltempgetmulti = lifelandid
            Next

            ' multicellfound is cleared each step. The first base-form spawn of the step sets it,
            ' which turns off the forced multicellular rolls for all later parents in that step.
            multicellfound = False

            'Lifeform by Lifeform alterations
            If lifecount > -1 Then

                ' A VB For bound is evaluated once, so rows added during this pass are first
                ' visited in the next step. A form spawns at most one new base form per step,
                ' because that spawn leaves its rule loop through Exit For.
                For lifenr = 0 To game.Data.StringListObj(naturalresourcescode).Length

                    ' lifepop (column 7) is the population given by the previous placement. It
                    ' multiplies every chance below, so a form with population 0 cannot spawn or
                    ' gain traits unless a forced value replaces the product. Even a forced value
                    ' can still be zeroed by the rate cap on spawns.
                    lifeid = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 0)))
                    lifename = game.Data.StringListObj(naturalresourcescode).Data(lifenr, 1)
                    lifetype = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 2)))
                    lifebaseid = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 3)))
                    lifelandid = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 4)))
                    lifewaterid = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 5)))
                    lifetier = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 6)))
                    lifeaquatic = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 15)))
                    lifepop = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 7)))
                    lifetravel = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 17)))

                    ' Forms with column 17 of 1 or more are retired and skip every rule.
                    If lifetravel < 1 Then

                        For i = 0 To game.Data.StringListObj(tempeffectcode).Length

                            tempid = CInt(Val(game.Data.StringListObj(tempeffectcode).Data(i, 0)))
                            tempnr = CInt(Val(game.Data.StringListObj(tempeffectcode).Data(i, 1)))
                            tempcount1 = CInt(Val(game.Data.StringListObj(tempeffectcode).Data(i, 2)))
                            tempcount2 = CInt(Val(game.Data.StringListObj(tempeffectcode).Data(i, 3)))
                            tempcount3 = CInt(Val(game.Data.StringListObj(tempeffectcode).Data(i, 4)))

                            ' A rule whose target base form already exists anywhere in the
                            ' list is disabled by setting tempcount1 to -1. This keeps every
                            ' base form from appearing twice as a fresh form.
                            If tempcount1 > 0 AndAlso game.Data.StringListObj(naturalresourcescode).FindValue(3, tempcount1) = True Then
                                tempcount1 = -1
                            End If

                            ' Base-form spawn rules match the parent's base id in column 0, have 0
                            ' in columns 1 and 3, and name the new base form in column 2.
                            If tempid = lifebaseid And tempnr = 0 And tempcount1 > 0 And tempcount2 = 0 Then

                                lifedescript = game.Data.StringListObj(actionleftcode).GetData(0, tempcount1, 1)

                                data2 = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, tempcount1, 2)))
                                data3 = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, tempcount1, 3)))
                                data4 = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, tempcount1, 4)))
                                data6 = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, tempcount1, 6)))
                                data7 = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, tempcount1, 7)))
                                data8 = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, tempcount1, 8)))
                                data9 = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, tempcount1, 9)))
                                data10 = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, tempcount1, 10)))
                                ' data11 is column 11 of the target base form. It is compared with
                                ' multicelltempgetmulti for forcing and with changeatmosrate for
                                ' the cap.
                                data11 = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, tempcount1, 11)))
                                tempcount3 *= 100

                                ' The chance uses the seed factors plus the parent land form's
                                ' column 8, the parent water form's columns 7 and 10, and the
                                ' parent's population, each as a percentage. Example: column 4 =
                                ' 30 with factors 110 and 90, 100 for both form columns,
                                ' population 81 and water factor 100 gives 3000*1.1*0.9*0.81 =
                                ' 2406, about 2.4 percent.
                                tempvar = Helper_MinimalToGoodMod(data6, data7, anzseahexes)
                                tempvar2 = Helper_MinimalToGoodMod(data2, data3, baselifedominance)
                                tempvar3 = CInt(Val(game.Data.StringListObj(lifeformcode).GetData(0, lifelandid, 8)))
                                tempvar4 = CInt(Val(game.Data.StringListObj(atmoscode).GetData(0, lifewaterid, 7)))

                                ' A single bonus of 8 to 15 when any sea exists, unlike the
                                ' stacked bonuses of the seed rule.
                                If anzseahexes > 0 Then
                                    tempvar += DrawMod.RandyNumber.Next(8, 16)
                                End If

                                tempvar5 = CInt(Val(game.Data.StringListObj(atmoscode).GetData(0, lifewaterid, 10)))

                                tempcount3 = CInt(tempcount3 * (tempvar / 100) * (tempvar2 / 100) * (tempvar3 / 100) * (tempvar4 / 100) * (lifepop / 100) * (tempvar5 / 100))

                                ' When landbridge forcing is active, a multicellular step is
                                ' forced. This holds while the allowed quality is above the
                                ' current multicell level. Only one forced step is allowed per
                                ' pass, through multicellfound.
                                If changedlifedominace < 300 And data8 > 0 And multicelltempgetmulti < 2 Then
                                    If Not multicellfound And changeatmosquality > multicelltempgetmulti And (data8 > 0 Or multicelltempgetmulti = data11 - 1) And force_backalong_landbridge Then
                                        tempcount3 = 9999999
                                    End If

                                ElseIf Not multicellfound And DrawMod.RandyNumber.Next(0, 100) > 66 And changeatmosquality > multicelltempgetmulti And (data8 > 0 Or multicelltempgetmulti = data11 - 1) And force_backalong_landbridge And changedlifedominace < 500 * (changeatmosquality - multicelltempgetmulti) Then
                                    ' The second path needs a roll above 66, which holds 33
                                    ' percent of the time. It also needs the budget below 500 per
                                    ' quality level not yet reached: quality 3 at level 1 means
                                    ' below 1000.
                                    tempcount3 = 9999999
                                End If

                                ' Tier enforcement: as the remaining budget shrinks below
                                ' 1500, 1200, 900, 600 and 300, ever higher base ids become
                                ' certain. Base ids 8 and 9 are left to chance.
                                If Not (tempcount1 = 8 Or tempcount1 = 9) And tempcount1 > 0 Then
                                    'enforce higher evol tier
                                    If changedlifedominace < 1500 And force_backalong_landbridge And tempcount1 <= 4 Then
                                        tempcount3 = 999999
                                    End If
                                    If changedlifedominace < 1200 And force_backalong_landbridge And tempcount1 <= 8 Then
                                        tempcount3 = 999999
                                    End If
                                    If changedlifedominace < 900 And force_backalong_landbridge And tempcount1 <= 12 Then
                                        tempcount3 = 999999
                                    End If
                                    If changedlifedominace < 600 And force_backalong_landbridge And tempcount1 <= 14 Then
                                        tempcount3 = 999999
                                    End If
                                    If changedlifedominace < 300 And force_backalong_landbridge And tempcount1 <= 15 Then
                                        tempcount3 = 999999
                                    End If
                                End If

                                ' changeatmosrate caps multicellular progress. At or above the
                                ' cap, bases with column 11 above 1 are blocked. One level
                                ' below it they are blocked 75 percent of the time. The value
                                ' 0 disables the cap.
                                If changeatmosrate > 0 Then
                                    If multicelltempgetmulti >= changeatmosrate And data11 > 1 Then
                                        tempcount3 = 0
                                    ElseIf multicelltempgetmulti = changeatmosrate - 1 And data11 > 1 AndAlso DrawMod.RandyNumber.Next(0, 100) < 75 Then
                                        tempcount3 = 0
                                    End If
                                End If

                                ' On success the new base form takes the global best land, water
                                ' and tier values rather than the parent's. It starts with no
                                ' trait links, because none are copied for it.
                                If DrawMod.RandyNumber.Next(0, 100000) < tempcount3 Then

                                    multicellfound = True

                                    game.Data.StringListObj(naturalresourcescode).AddRow(game.Data.StringListObj(naturalresourcescode).Length)
                                    newrow = game.Data.StringListObj(naturalresourcescode).Length

                                    ' The id is the larger of maxlifetempid and one past the
                                    ' highest id. Once any id of 999 or more exists, that is
                                    ' simply one past the highest.
                                    game.Data.StringListObj(naturalresourcescode).Data(newrow, 0) = Math.Max(maxlifetempid, game.Data.StringListObj(naturalresourcescode).GetHighestValue(0, False) + 1).ToString
                                    game.Data.StringListObj(naturalresourcescode).Data(newrow, 1) = lifedescript
                                    game.Data.StringListObj(naturalresourcescode).Data(newrow, 2) = "2"
                                    game.Data.StringListObj(naturalresourcescode).Data(newrow, 3) = tempcount1.ToString
                                    game.Data.StringListObj(naturalresourcescode).Data(newrow, 4) = bestlandid.ToString
                                    game.Data.StringListObj(naturalresourcescode).Data(newrow, 5) = bestwaterid.ToString
                                    game.Data.StringListObj(naturalresourcescode).Data(newrow, 6) = bestlandtier.ToString
                                    game.Data.StringListObj(naturalresourcescode).Data(newrow, 7) = "0"
                                    game.Data.StringListObj(naturalresourcescode).Data(newrow, 8) = "10"
                                    game.Data.StringListObj(naturalresourcescode).Data(newrow, 9) = "10"
                                    game.Data.StringListObj(naturalresourcescode).Data(newrow, 10) = "0"
                                    game.Data.StringListObj(naturalresourcescode).Data(newrow, 11) = "0"
                                    game.Data.StringListObj(naturalresourcescode).Data(newrow, 12) = DrawMod.RandyNumber.Next(0, 5).ToString
                                    game.Data.StringListObj(naturalresourcescode).Data(newrow, 13) = "0"
                                    game.Data.StringListObj(naturalresourcescode).Data(newrow, 14) = "Description"
                                    game.Data.StringListObj(naturalresourcescode).Data(newrow, 15) = data4.ToString
                                    game.Data.StringListObj(naturalresourcescode).Data(newrow, 16) = (changecodelandscape - temptravelrange).ToString
                                    game.Data.StringListObj(naturalresourcescode).Data(newrow, 17) = "0"

                                    Exit For
                                End If

                            End If

                            ' Trait rules have column 2 = 0 and column 3 = the trait id. A
                            ' positive tempnr makes the parent already carrying trait tempnr a
                            ' prerequisite. tempid 0 applies the rule to every base form.
                            If (tempid = 0 Or tempid = lifebaseid) And tempnr >= 0 And tempcount1 = 0 And tempcount2 > 0 Then
                                ' generalidfound starts True only for rules without a
                                ' prerequisite, where tempnr is 0. Otherwise the parent needs a
                                ' diseasecode row for trait tempnr.
                                generalidfound = False
                                If tempnr > 0 Then
                                    For subnr = 0 To game.Data.StringListObj(diseasecode).Length
                                        linklifeid = CInt(Val(game.Data.StringListObj(diseasecode).Data(subnr, 0)))
                                        linkid = CInt(Val(game.Data.StringListObj(diseasecode).Data(subnr, 1)))

                                        If linklifeid = lifeid And linkid = tempnr Then
                                            generalidfound = True
                                        End If
                                    Next
                                Else
                                    generalidfound = True
                                End If

                                For subnr = 0 To game.Data.StringListObj(diseasecode).Length
                                    linklifeid = CInt(Val(game.Data.StringListObj(diseasecode).Data(subnr, 0)))
                                    ' linkbaseid is the base of the form that owns each link,
                                    ' looked up by that form's id in the form list.
                                    linkbaseid = CInt(Val(game.Data.StringListObj(naturalresourcescode).GetData(0, linklifeid, 3)))
                                    linkid = CInt(Val(game.Data.StringListObj(diseasecode).Data(subnr, 1)))

                                    ' A trait is refused if any form of the same base already
                                    ' carries it. This stops the same variant from being bred
                                    ' twice from different parents.
                                    If linkbaseid = lifebaseid And linkid = tempcount2 Then
                                        generalidfound = False
                                    End If

                                    ' The parent's own traits list exclusions in column 10 of
                                    ' the trait table. A new trait named there is refused.
                                    If linklifeid = lifeid Then
                                        descript = game.Data.StringListObj(medseffcode).GetData(0, linkid, 10)
                                        ' foundhelper is sized to the highest trait id, so every
                                        ' id listed in column 10 must lie within that range to be
                                        ' flagged.
                                        ReDim foundhelper(game.Data.StringListObj(medseffcode).GetHighestValue(0, False))
                                        ' CheckStringPartCounter gives the number of parts. With
                                        ' more than one part each id is flagged; otherwise the
                                        ' whole text is read as a single id.
                                        partcount = CheckStringPartCounter(descript, 0, 0, 0)

                                        If partcount > 1 Then
                                            For partnr = 1 To partcount
                                                partvalue = CInt(Val(CheckStringPart(descript, partnr, 0, 0)))
                                                foundhelper(partvalue) = True
                                            Next
                                        Else
                                            foundhelper(CInt(Val(descript))) = True
                                        End If

                                        If foundhelper(tempcount2) = True Then
                                            generalidfound = False
                                        End If
                                    End If
                                Next

                                If generalidfound = True Then
                                    ' Trait columns used: 1 is the name, 2 and 3 a range tested
                                    ' against dominancemod, 4 and 5 a range tested against
                                    ' baselifedominance, and 11 the aquatic switch. Columns 24 to
                                    ' 30 hold the optional conditions and the water tie.
                                    lifedescript = game.Data.StringListObj(medseffcode).GetData(0, tempcount2, 1)

                                    data2 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempcount2, 2)))
                                    data3 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempcount2, 3)))
                                    data4 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempcount2, 4)))
                                    data5 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempcount2, 5)))
                                    data6 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempcount2, 6)))
                                    data7 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempcount2, 7)))
                                    data8 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempcount2, 8)))
                                    data11 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempcount2, 11)))
                                    data15 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempcount2, 24)))
                                    data16 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempcount2, 25)))
                                    data17 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempcount2, 26)))
                                    data18 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempcount2, 27)))
                                    data19 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempcount2, 28)))
                                    data20 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempcount2, 29)))
                                    data21 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempcount2, 30)))
                                    tempcount3 *= 100

                                    ' changecodebiochem must be non-zero here. The / operator
                                    ' yields a Double, and CInt of an infinite result throws
                                    ' OverflowException.
                                    dominancemod = CInt(baselifedominance * 10 / changecodebiochem)
                                    ' Example: dominance 200 with changecodebiochem 80 gives a
                                    ' dominancemod of 25, which is then rated against columns 2
                                    ' and 3.
                                    tempvar = Helper_MinimalToGoodMod(data2, data3, dominancemod)
                                    tempvar2 = Helper_MinimalToGoodMod(data4, data5, baselifedominance)
                                    tempvar4 = 100
                                    ' Optional extra conditions: data15 and data18 name an
                                    ' svid row whose column 2 is rated against the ranges
                                    ' data16/data17 and data19/data20. A value of 0 leaves the
                                    ' factor at 100.
                                    If data15 > 0 Then
                                        tempvar5 = CInt(Val(game.Data.StringListObj(svid).GetData(0, data15, 2)))
                                        tempvar4 = Helper_MinimalToGoodMod(data16, data17, tempvar5)
                                    End If
                                    tempvar5 = 100
                                    If data18 > 0 Then
                                        partcount = CInt(Val(game.Data.StringListObj(svid).GetData(0, data18, 2)))
                                        tempvar5 = Helper_MinimalToGoodMod(data19, data20, partcount)
                                    End If
                                    ' Column 10 of the parent's water form, the same factor as in
                                    ' the spawn chance.
                                    partvalue = CInt(Val(game.Data.StringListObj(atmoscode).GetData(0, lifewaterid, 10)))

                                    ' Example: column 4 = 20 gives 2000. Factors of 100 and 120,
                                    ' population 55, and 100 for the remaining three give
                                    ' 2000*1.2*0.55 = 1320, or 1.32 percent per step.
                                    tempcount3 = CInt(tempcount3 * (tempvar / 100) * (tempvar2 / 100) * (lifepop / 100) * (tempvar4 / 100) * (tempvar5 / 100) * (partvalue / 100))

                                    ' Under landbridge forcing, trait ids 1 to 5 become certain in
                                    ' turn as the budget left falls below 1200, 1000, 800, 600 and
                                    ' 400.
                                    If changedlifedominace < 1200 And force_backalong_landbridge And tempcount2 = 1 Then
                                        tempcount3 = 999999
                                    End If
                                    If changedlifedominace < 1000 And force_backalong_landbridge And tempcount2 = 2 Then
                                        tempcount3 = 999999
                                    End If
                                    If changedlifedominace < 800 And force_backalong_landbridge And tempcount2 = 3 Then
                                        tempcount3 = 999999
                                    End If
                                    If changedlifedominace < 600 And force_backalong_landbridge And tempcount2 = 4 Then
                                        tempcount3 = 999999
                                    End If
                                    If changedlifedominace < 400 And force_backalong_landbridge And tempcount2 = 5 Then
                                        tempcount3 = 999999
                                    End If
                                    ' A trait with data11 = 2 (makes land dwelling) is forced
                                    ' on aquatic forms under landbridge forcing. This drives
                                    ' life onto land.
                                    If data11 = 2 And lifeaquatic > 0 And force_backalong_landbridge Then
                                        tempcount3 = 999999
                                    End If
                                    ' data21 ties a trait to one water chemistry; any other
                                    ' bestwaterid makes it impossible.
                                    If data21 > 0 And Not (data21 = bestwaterid) Then
                                        tempcount3 = 0
                                    End If

                                    ' The child inherits type, base, land, water and tier from the
                                    ' parent. Its starting name is replaced by the rebuilt name
                                    ' further down.
                                    If DrawMod.RandyNumber.Next(0, 100000) < tempcount3 Then
                                        game.Data.StringListObj(naturalresourcescode).AddRow(game.Data.StringListObj(naturalresourcescode).Length)
                                        newrow = game.Data.StringListObj(naturalresourcescode).Length

                                        game.Data.StringListObj(naturalresourcescode).Data(newrow, 0) = Math.Max(maxlifetempid, game.Data.StringListObj(naturalresourcescode).GetHighestValue(0, False) + 1).ToString
                                        game.Data.StringListObj(naturalresourcescode).Data(newrow, 1) = lifedescript & " " & lifename
                                        game.Data.StringListObj(naturalresourcescode).Data(newrow, 2) = lifetype.ToString
                                        game.Data.StringListObj(naturalresourcescode).Data(newrow, 3) = lifebaseid.ToString
                                        game.Data.StringListObj(naturalresourcescode).Data(newrow, 4) = lifelandid.ToString
                                        game.Data.StringListObj(naturalresourcescode).Data(newrow, 5) = lifewaterid.ToString
                                        game.Data.StringListObj(naturalresourcescode).Data(newrow, 6) = lifetier.ToString
                                        game.Data.StringListObj(naturalresourcescode).Data(newrow, 7) = "0"
                                        game.Data.StringListObj(naturalresourcescode).Data(newrow, 8) = "10"
                                        game.Data.StringListObj(naturalresourcescode).Data(newrow, 9) = "10"
                                        game.Data.StringListObj(naturalresourcescode).Data(newrow, 10) = "0"
                                        game.Data.StringListObj(naturalresourcescode).Data(newrow, 11) = "0"
                                        game.Data.StringListObj(naturalresourcescode).Data(newrow, 12) = DrawMod.RandyNumber.Next(0, 5).ToString
                                        game.Data.StringListObj(naturalresourcescode).Data(newrow, 13) = "0"
                                        game.Data.StringListObj(naturalresourcescode).Data(newrow, 14) = "Description"
                                        game.Data.StringListObj(naturalresourcescode).Data(newrow, 15) = lifeaquatic.ToString
                                        ' data11 = 1 turns the child aquatic and 2 turns it
                                        ' land dwelling. Any other value inherits the parent's
                                        ' flag.
                                        If data11 = 1 Then game.Data.StringListObj(naturalresourcescode).Data(newrow, 15) = "1"
                                        If data11 = 2 Then game.Data.StringListObj(naturalresourcescode).Data(newrow, 15) = "0"
                                        game.Data.StringListObj(naturalresourcescode).Data(newrow, 16) = (changecodelandscape - temptravelrange).ToString
                                        game.Data.StringListObj(naturalresourcescode).Data(newrow, 17) = "0"

                                        ' Column 10 of the new trait lists the trait ids the child
                                        ' must not inherit from its parent.
                                        descript = game.Data.StringListObj(medseffcode).GetData(0, tempcount2, 10)
                                        ReDim foundhelper(game.Data.StringListObj(medseffcode).GetHighestValue(0, False))
                                        partcount = CheckStringPartCounter(descript, 0, 0, 0)

                                        If partcount > 1 Then
                                            For partnr = 1 To partcount
                                                partvalue = CInt(Val(CheckStringPart(descript, partnr, 0, 0)))
                                                foundhelper(partvalue) = True
                                            Next
                                        Else
                                            foundhelper(CInt(Val(descript))) = True
                                        End If

                                        ' The child copies every parent trait except those
                                        ' excluded by the new trait's column 10 list, then
                                        ' receives the new trait itself.
                                        For subnr = 0 To game.Data.StringListObj(diseasecode).Length
                                            linklifeid = CInt(Val(game.Data.StringListObj(diseasecode).Data(subnr, 0)))
                                            linkid = CInt(Val(game.Data.StringListObj(diseasecode).Data(subnr, 1)))

                                            If linklifeid = lifeid And Not foundhelper(linkid) Then
                                                game.Data.StringListObj(diseasecode).AddRow(game.Data.StringListObj(diseasecode).Length)
                                                newrow2 = game.Data.StringListObj(diseasecode).Length
                                                game.Data.StringListObj(diseasecode).Data(newrow2, 0) = game.Data.StringListObj(naturalresourcescode).Data(newrow, 0)
                                                game.Data.StringListObj(diseasecode).Data(newrow2, 1) = linkid.ToString
                                            End If
                                        Next

                                        ' The new trait's link is appended last, so its name comes
                                        ' last among the traits in the rebuilt name.
                                        game.Data.StringListObj(diseasecode).AddRow(game.Data.StringListObj(diseasecode).Length)
                                        newrow2 = game.Data.StringListObj(diseasecode).Length

                                        game.Data.StringListObj(diseasecode).Data(newrow2, 0) = game.Data.StringListObj(naturalresourcescode).Data(newrow, 0)
                                        game.Data.StringListObj(diseasecode).Data(newrow2, 1) = tempcount2.ToString

                                        'correct names
                                        descript = ""
                                        For subnr = 0 To game.Data.StringListObj(diseasecode).Length
                                            linklifeid = CInt(Val(game.Data.StringListObj(diseasecode).Data(subnr, 0)))
                                            linkid = CInt(Val(game.Data.StringListObj(diseasecode).Data(subnr, 1)))

                                            If linklifeid = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(newrow, 0))) Then
                                                descriptpart = game.Data.StringListObj(medseffcode).GetData(0, linkid, 1)
                                                descript += descriptpart
                                                descript += " "
                                            End If
                                        Next

                                        descriptpart = game.Data.StringListObj(actionleftcode).GetData(0, lifebaseid, 1)
                                        descript += descriptpart
                                        game.Data.StringListObj(naturalresourcescode).Data(newrow, 1) = descript
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            End If

            ' The tier helpers are rebuilt every step, so after the loop they hold only the final
            ' step's placements.
            For i = 1 To 3
                waterlifeformhelper(i) = New SimpleList
                landlifeformhelper(i) = New SimpleList
            Next

            ' Population shares per tier always sum to 100. With 12000 hexes small = 5 +
            ' CInt(28*0.5) = 19, tiny = 0 and medium = 81. With 20000, tiny = 1 + CInt(10*1.5)
            ' = 16, small = 33 and medium = 51.
            mediumnumbercode = 55
            ' lifechempopcode is how many forms get population in each tier list. It is 1 up to
            ' 8000 hexes, 2 up to 16000 and 3 above that.
            If anzhexes > 8000 And anzhexes <= 16000 Then
                smallnumbercode = 5 + CInt(28 * ((anzhexes - 8000) / 8000))
                tinynumbercode = 0
                lifechempopcode = 2
            ElseIf anzhexes > 16000 And anzhexes <= 32000 Then
                smallnumbercode = 33
                tinynumbercode = 1 + CInt(10 * ((anzhexes - 8000) / 8000))
                lifechempopcode = 3
            ElseIf anzhexes > 32000 Then
                smallnumbercode = 33
                tinynumbercode = 11
                lifechempopcode = 3
            Else
                smallnumbercode = 0
                tinynumbercode = 0
                lifechempopcode = 1
            End If
            ' Medium takes whatever remains of 100, so with 8000 hexes or fewer it is the full
            ' 100.
            mediumnumbercode += 100 - (mediumnumbercode + smallnumbercode + tinynumbercode)

            swaplist = New SimpleList
            For lifenr = 0 To game.Data.StringListObj(naturalresourcescode).Length
                lifeid = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 0)))
                lifeaquatic = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 15)))
                ' Every population is reset to 0 before ranking, so only this step's winners
                ' end the step with a population.
                game.Data.StringListObj(naturalresourcescode).SetData(0, lifeid, 7, 0, False)
                ' When multicasefound, aquatic forms are ranked as land forms for this step.
                ' swaplist restores their flag at the end of the step.
                If multicasefound AndAlso lifeaquatic = 1 Then
                    swaplist.Add(lifeid, 0, 0, 0, 0, 0, 0, True, False)
                    game.Data.StringListObj(naturalresourcescode).SetData(0, lifeid, 15, 0, False)
                End If
            Next

            ' usedhelper is indexed by form id, so it is sized to the highest id in the form list.
            tempnr = game.Data.StringListObj(naturalresourcescode).GetHighestValue(0, False)
            ReDim usedhelper(Math.Max(tempnr, 1))
            ' Niche codes come from trait column 12. Helper_GetExtraNicheCodeForLifeform must
            ' return 0 or a code no higher than this maximum, because its result indexes
            ' nichehelper.
            nichecount = game.Data.StringListObj(medseffcode).GetHighestValue(12, False)
            ReDim nichehelper(nichecount)
            For i = 1 To nichecount
                nichehelper(i) = New SimpleList
            Next

            ' Pass 4 places forms that have a niche trait. Passes 3 to 1 place the rest by
            ' tier. usedhelper keeps a form in one slot, and losers are released so a lower
            ' tier can still take them.
            For i = 4 To 1 Step -1
                ' Every row is considered here whatever its column 17. Only the level pass after
                ' the loop skips retired forms.
                For lifenr = 0 To game.Data.StringListObj(naturalresourcescode).Length
                    lifeid = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 0)))
                    lifetype = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 2)))
                    lifebaseid = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 3)))
                    pick12 = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 12)))
                    ' Columns 8, 9 and 10 of the base form scale the tier 1, 2 and 3 weights as
                    ' percentages.
                    data8 = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, lifebaseid, 8)))
                    data9 = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, lifebaseid, 9)))
                    data10 = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, lifebaseid, 10)))
                    lifeaquatic = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 15)))
                    nichecode = Helper_GetExtraNicheCodeForLifeform(lifeid, diseasecode, medseffcode)

                    ' And binds tighter than Or: tiers 1 to 3 consider every form, and pass 4
                    ' only those with a niche code.
                    If i < 4 Or i = 4 And nichecode > 0 Then
                        ' Column 5 of the base form is the starting weight before trait
                        ' contributions.
                        tempnr = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, lifebaseid, 5)))
                        tempcount1 = 0
                        For subnr = 0 To game.Data.StringListObj(diseasecode).Length
                            linklifeid = CInt(Val(game.Data.StringListObj(diseasecode).Data(subnr, 0)))
                            linkid = CInt(Val(game.Data.StringListObj(diseasecode).Data(subnr, 1)))
                            If linklifeid = lifeid Then
                                ' Trait column 9 is its strength, scaled below by the tier column.
                                tempcount2 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, linkid, 9)))
                                ' Tier weight comes from trait column 5+i: tiers 1 to 3 read
                                ' columns 6 to 8, and pass 4 reads column 9 again. Trait
                                ' strength 40 with tier value 50 adds 20.
                                tempcount3 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, linkid, 5 + i)))
                                tempcount2 = CInt(tempcount2 * (tempcount3 / 100))
                                tempcount1 += tempcount2
                            End If
                        Next

                        ' Weight = base column 5 plus trait sum. It is scaled by base column
                        ' 8, 9 or 10 for tiers 1 to 3; the niche pass is not scaled.
                        wertwert = tempnr + tempcount1
                        If i = 1 Then wertwert = CInt(wertwert * data8 / 100)
                        If i = 2 Then wertwert = CInt(wertwert * data9 / 100)
                        If i = 3 Then wertwert = CInt(wertwert * data10 / 100)

                        ' A form already placed in this step is not added again, and neither is
                        ' one whose weight is 0 or less. The niche pass runs first, so niche forms
                        ' are claimed before any tier.
                        If wertwert > 0 And Not usedhelper(lifeid) Then
                            usedhelper(lifeid) = True
                            ' The niche code is checked before the aquatic flag, so a form with a
                            ' niche never enters a tier list.
                            If nichecode > 0 Then
                                nichehelper(nichecode).Add(lifeid, wertwert, 0, 0, 0, 0, 0, True, False)
                            ElseIf lifeaquatic > 0 Then
                                waterlifeformhelper(i).Add(lifeid, wertwert, 0, 0, 0, 0, 0, True, False)
                            Else
                                landlifeformhelper(i).Add(lifeid, wertwert, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    End If
                Next

                If i < 4 Then
                    waterlifeformhelper(i).ReverseSort()
                    landlifeformhelper(i).ReverseSort()
                    If waterlifeformhelper(i).Counter > -1 Then

                        ' The top lifechempopcode forms get medium, small and tiny shares in
                        ' that order.
                        For subnr = 1 To Math.Min(lifechempopcode, waterlifeformhelper(i).Counter + 1)
                            If subnr = 1 Then
                                ' Id(0) gets the medium share, Id(1) the small and Id(2) the tiny.
                                ' With lifechempopcode 1 only Id(0) receives any population.
                                game.Data.StringListObj(naturalresourcescode).SetData(0, waterlifeformhelper(i).Id(subnr - 1), 7, mediumnumbercode, False)
                            End If
                            If subnr = 2 Then
                                game.Data.StringListObj(naturalresourcescode).SetData(0, waterlifeformhelper(i).Id(subnr - 1), 7, smallnumbercode, False)
                            End If
                            If subnr = 3 Then
                                game.Data.StringListObj(naturalresourcescode).SetData(0, waterlifeformhelper(i).Id(subnr - 1), 7, tinynumbercode, False)
                            End If
                        Next

                        ' Forms below the winners are released and trimmed off. After the loop
                        ' each helper holds only the last step's winners, which the level pass
                        ' after the loop reads.
                        For subnr = lifechempopcode To waterlifeformhelper(i).Counter
                            usedhelper(waterlifeformhelper(i).Id(subnr)) = False
                        Next
                        While waterlifeformhelper(i).Counter >= lifechempopcode
                            waterlifeformhelper(i).RemoveNr(waterlifeformhelper(i).Counter)
                        End While

                    End If

                    If landlifeformhelper(i).Counter > -1 Then

                        ' Land lists follow the same rules as the water lists above.
                        For subnr = 1 To Math.Min(lifechempopcode, landlifeformhelper(i).Counter + 1)
                            If subnr = 1 Then
                                game.Data.StringListObj(naturalresourcescode).SetData(0, landlifeformhelper(i).Id(subnr - 1), 7, mediumnumbercode, False)
                            End If
                            If subnr = 2 Then
                                game.Data.StringListObj(naturalresourcescode).SetData(0, landlifeformhelper(i).Id(subnr - 1), 7, smallnumbercode, False)
                            End If
                            If subnr = 3 Then
                                game.Data.StringListObj(naturalresourcescode).SetData(0, landlifeformhelper(i).Id(subnr - 1), 7, tinynumbercode, False)
                            End If
                        Next

                        For subnr = lifechempopcode To landlifeformhelper(i).Counter
                            usedhelper(landlifeformhelper(i).Id(subnr)) = False
                        Next
                        While landlifeformhelper(i).Counter >= lifechempopcode
                            landlifeformhelper(i).RemoveNr(landlifeformhelper(i).Counter)
                        End While
                    End If

                ElseIf i = 4 Then

                    For nichenr = 1 To nichecount
                        nichehelper(nichenr).ReverseSort()
                    Next

                    For nichenr = 1 To nichecount
                        If nichehelper(nichenr).Counter > -1 Then
                            ' Each niche winner gets a flat population of 50; all other
                            ' candidates of that niche are released.
                            game.Data.StringListObj(naturalresourcescode).SetData(0, nichehelper(nichenr).Id(0), 7, 50, False)
                            If nichehelper(nichenr).Counter > 0 Then
                                For subnr = 1 To nichehelper(nichenr).Counter
                                    usedhelper(nichehelper(nichenr).Id(subnr)) = False
                                Next
                            End If
                            While nichehelper(nichenr).Counter > 0
                                nichehelper(nichenr).RemoveNr(nichehelper(nichenr).Counter)
                            End While
                        End If
                    Next

                End If
            Next

            'if travel range left update range
            For lifenr = 0 To game.Data.StringListObj(naturalresourcescode).Length

                lifeid = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 0)))
                lifepop = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 7)))
                lifetravel = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 17)))

                ' FindNr returns -1 for an id not in swaplist, so only the forms moved to land for
                ' this step get their aquatic flag back.
                If swaplist.FindNr(lifeid, -1, -1, -1, -1, -1) > -1 Then
                    game.Data.StringListObj(naturalresourcescode).SetData(0, lifeid, 15, 1, False)
                End If

                ' A form left without population is retired. Its column 17 gets the remaining
                ' budget (at least 5), and every later step skips forms with column 17 of 1 or
                ' more.
                If lifepop < 1 And lifetravel < 1 Then
                    game.Data.StringListObj(naturalresourcescode).SetData(0, lifeid, 17, Math.Max(5, changecodelandscape - temptravelrange), False)
                End If
            Next

        End While

        ' When multicasefound, every form still flagged aquatic ends up as a land form.
        If multicasefound Then
            ' At this point swaplisted forms already had their flag restored in the last step, so
            ' this sweep clears the flag on every aquatic row.
            For lifenr = 0 To game.Data.StringListObj(naturalresourcescode).Length
                lifeid = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 0)))
                lifeaquatic = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 15)))
                If lifeaquatic = 1 Then
                    game.Data.StringListObj(naturalresourcescode).SetData(0, lifeid, 15, 0, False)
                End If
            Next

        End If

        ' These take the largest winning weights, not sums. They drive the life output and
        ' consumption of the atmosphere phase and the halvings of popintervalcode.
        Dim basebiomass, landbiomass, higherbiomass As Integer

        basebiomass = 0
        landbiomass = 0
        higherbiomass = 0

        ' Level column 13 is the tier. Biomass values are the largest winning weights: tier 1
        ' for base biomass, land tier 1 for land biomass, higher tiers for higher biomass.
        For i = 1 To 3

            If IsNothing(waterlifeformhelper(i)) = False AndAlso waterlifeformhelper(i).Counter > -1 Then
                For subnr = 0 To waterlifeformhelper(i).Counter
                    tempnr = waterlifeformhelper(i).Id(subnr)

                    ' Retired forms get no level and add no biomass.
                    If CInt(Val(game.Data.StringListObj(naturalresourcescode).GetData(0, tempnr, 17))) < 1 Then
                        game.Data.StringListObj(naturalresourcescode).SetData(0, tempnr, 13, i, False)
                        ' Water tier 1 counts toward base biomass but not toward land biomass;
                        ' only land tier 1 sets landbiomass.
                        If i = 1 And waterlifeformhelper(i).Weight(subnr) > basebiomass Then basebiomass = waterlifeformhelper(i).Weight(subnr)
                        If i > 1 And waterlifeformhelper(i).Weight(subnr) > higherbiomass Then higherbiomass = waterlifeformhelper(i).Weight(subnr)

                        ' The top tier-3 form becomes level 4 only when another tier-3 form
                        ' exists beside it.
                        If i = 3 And subnr = 0 And waterlifeformhelper(i).Counter > subnr Then
                            game.Data.StringListObj(naturalresourcescode).SetData(0, tempnr, 13, 4, False)
                        End If
                    End If
                Next
            End If

            If IsNothing(landlifeformhelper(i)) = False AndAlso landlifeformhelper(i).Counter > -1 Then
                For subnr = 0 To landlifeformhelper(i).Counter
                    tempnr = landlifeformhelper(i).Id(subnr)

                    If CInt(Val(game.Data.StringListObj(naturalresourcescode).GetData(0, tempnr, 17))) < 1 Then
                        game.Data.StringListObj(naturalresourcescode).SetData(0, tempnr, 13, i, False)

                        If i = 1 And landlifeformhelper(i).Weight(subnr) > basebiomass Then basebiomass = landlifeformhelper(i).Weight(subnr)
                        If i = 1 And landlifeformhelper(i).Weight(subnr) > landbiomass Then landbiomass = landlifeformhelper(i).Weight(subnr)
                        If i > 1 And landlifeformhelper(i).Weight(subnr) > higherbiomass Then higherbiomass = landlifeformhelper(i).Weight(subnr)

                        If i = 3 And subnr = 0 And landlifeformhelper(i).Counter > subnr Then
                            game.Data.StringListObj(naturalresourcescode).SetData(0, tempnr, 13, 4, False)
                        End If
                    End If
                Next
            End If
        Next

        ' A niche winner's level comes from column 13 of its trait with the largest column 12,
        ' or 2 when none is set.
        For nichenr = 1 To nichecount
            If IsNothing(nichehelper(nichenr)) = False AndAlso nichehelper(nichenr).Counter > -1 Then
                ' tempvar tracks the largest column 12 value seen and tempvar2 its column 13. Ties
                ' keep the first trait found.
                tempvar = 0
                tempvar2 = 0
                For i = 0 To game.Data.StringListObj(diseasecode).Length
                    If CInt(Val(game.Data.StringListObj(diseasecode).Data(i, 0))) = nichehelper(nichenr).Id(0) Then
                        tempnr = CInt(Val(game.Data.StringListObj(diseasecode).Data(i, 1)))

                        tempcount1 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempnr, 12)))
                        tempcount2 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempnr, 13)))

                        If tempcount1 > tempvar Then
                            tempvar = tempcount1
                            tempvar2 = tempcount2
                        End If
                    End If
                Next
                If tempvar2 = 0 Then tempvar2 = 2
                game.Data.StringListObj(naturalresourcescode).SetData(0, nichehelper(nichenr).Id(0), 13, tempvar2, False)
            End If
        Next

        ' Copies fixed rows across every column up to Width inclusive.
        For i = 0 To game.Data.StringListObj(hEffectCode).Length
            ' These rows are added after placement and level assignment, so they never evolve or
            ' get population here. The attribute, tolerance and description passes below do
            ' include them.
            game.Data.StringListObj(naturalresourcescode).AddRow(game.Data.StringListObj(naturalresourcescode).Length)
            newrow = game.Data.StringListObj(naturalresourcescode).Length
            For subnr = 0 To game.Data.StringListObj(hEffectCode).Width
                game.Data.StringListObj(naturalresourcescode).Data(newrow, subnr) = game.Data.StringListObj(hEffectCode).Data(i, subnr)
            Next
        Next
        For i = 0 To game.Data.StringListObj(resEffectCode).Length
            ' These go into numbercode before the tolerance rows, so the type 1 and type 2
            ' adjustments see only these copied rows through GetData2.
            game.Data.StringListObj(numbercode).AddRow(game.Data.StringListObj(numbercode).Length)
            newrow = game.Data.StringListObj(numbercode).Length
            For subnr = 0 To game.Data.StringListObj(resEffectCode).Width
                game.Data.StringListObj(numbercode).Data(newrow, subnr) = game.Data.StringListObj(resEffectCode).Data(i, subnr)
            Next
        Next

        ' Restores the counted sea hexes, because the estimate from the multicase branch
        ' applies only to life placement.
        anzseahexes = tempsavevalue

        Dim atmoslist As SimpleList
        Dim totalweight, rowid As Integer

        ' atmoslist holds pairs of gas id and amount, and FindNr gives the position of an id or
        ' -1. Gases missing at the start can be added later by the flows and conversions.
        atmoslist = New SimpleList
        totalweight = 0

        ' Starting gas amounts come from "@" ranges in column 4. Gases without a range start
        ' absent.
        For i = 0 To game.Data.StringListObj(turnsleftcode).Length
            ' Each "@" range gives a random start from its lower bound to one below its upper:
            ' text such as 100@500 gives 100 to 499.
            descript = game.Data.StringListObj(turnsleftcode).Data(i, 4)
            rowid = CInt(Val(game.Data.StringListObj(turnsleftcode).Data(i, 0)))
            If InStr(descript, "@") > 0 Then
                tempnr = CInt(Val(CheckStringPart(descript, 1, 0, 0)))
                tempcount1 = CInt(Val(CheckStringPart(descript, 2, 0, 0)))
                tempcount2 = DrawMod.RandyNumber.Next(tempnr, tempcount1)

                totalweight += tempcount2

                atmoslist.Add(rowid, tempcount2, 0, 0, 0, 0, 0, True, False)
            End If
        Next

        'get multiplier
        Dim tempbase, lifeoutput, lifeconsumption, popintervalcode, max_travel As Integer

        ' Worked output: max temperature 20 gives tempbase 36, whose square root is 6.
        ' Dominance 100 and base biomass 50 give 100*10*6*100/100 = 6000, and tripled that is
        ' 18000. Values below 1 are raised to 1, so tempbase is at least 17.
        tempbase = maxtemplong
        If tempbase < 1 Then tempbase = 1

        tempbase += 16

        lifeoutput = 3 * CInt(baselifedominance * 10 * Math.Max(1, Math.Sqrt(tempbase)) * (basebiomass * 2) / 100)
        ' Higher biomass 40 gives sqrt(400)/100 = 0.2, so consumption is 3600. It is never
        ' more than half the output.
        lifeconsumption = CInt(1.0F * lifeoutput * (Math.Sqrt(higherbiomass * 10) / 100))
        lifeconsumption = Math.Min(lifeconsumption, CInt(lifeoutput / 2))

        ' popintervalcode is the reference stock for mpercent. It is 100000 to 239999, or 240000
        ' to 419999 for type 1, before the halvings below.
        popintervalcode = DrawMod.RandyNumber.Next(100000, 240000)

        If changeatmostype = 1 Then
            popintervalcode = DrawMod.RandyNumber.Next(240000, 420000)
        End If

        ' max_travel is the step length of the atmosphere loop, from 10 to 49.
        max_travel = DrawMod.RandyNumber.Next(10, 50)
        ' Halvings add up. Land biomass of 1 or less also meets the 30 test, so the interval
        ' drops to a quarter, or an eighth with low base biomass.
        If basebiomass <= 20 Then popintervalcode = CInt(popintervalcode / 2)
        If landbiomass <= 1 Then popintervalcode = CInt(popintervalcode / 2)
        If landbiomass <= 30 Then popintervalcode = CInt(popintervalcode / 2)

        Dim multifactor As Single

        ' Range 0 to 0.162 (9*9*2/1000). Type 1 uses 0.1 to 0.342.
        multifactor = CSng(DrawMod.RandyNumber.Next(0, 10) * DrawMod.RandyNumber.Next(0, 10) * DrawMod.RandyNumber.Next(1, 3) / 1000)

        If changeatmostype = 1 Then
            multifactor = CSng(DrawMod.RandyNumber.Next(10, 20) * DrawMod.RandyNumber.Next(5, 10) * DrawMod.RandyNumber.Next(2, 3) / 1000)
        End If

        ' One random factor per conversion rule id, from 0.1 to 1.84, fixed for the whole run.
        Dim npcfactor(game.Data.StringListObj(oldmultcode).GetHighestValue(0, False)) As Single

        For i = 0 To npcfactor.GetUpperBound(0)
            npcfactor(i) = 0.1F + CSng((DrawMod.RandyNumber.Next(0, 40) + DrawMod.RandyNumber.Next(0, 50) + DrawMod.RandyNumber.Next(0, 50) + DrawMod.RandyNumber.Next(0, 40)) / 100)
        Next

        Dim nichefactor, evolutionage As Integer

        ' nichefactor scales the water form's byproduct from 25 to 399 percent.
        nichefactor = DrawMod.RandyNumber.Next(25, 400)

        ' Replays the same time span in steps of max_travel (10 to 49) until temptravelrange
        ' reaches changecodelandscape.
        temptravelrange = randbase - 10

        evolutionage = 0
        ' evolutionage counts from the first seed. About 20 percent of runs divide it by 4 to
        ' 9, about 19 percent multiply it by 2 to 4, and the rest rescale it by 100/50..149.
        If travelcounter > 0 Then
            evolutionage = changecodelandscape - travelcounter
            ' Example: a seed at travelcounter 800 with changecodelandscape 2000 gives 1200. A
            ' middle roll with a divisor of 80 then gives 1500.
            tempnr = DrawMod.RandyNumber.Next(0, 100)
            If tempnr < 20 Then
                evolutionage = CInt(evolutionage / DrawMod.RandyNumber.Next(4, 10))
            ElseIf tempnr > 80 Then
                evolutionage *= DrawMod.RandyNumber.Next(2, 5)
            Else
                evolutionage = CInt((evolutionage * 100) / DrawMod.RandyNumber.Next(50, 150))
            End If
        End If

        Dim transferamount, elifec, convertamount As Integer
        Dim mpercent, biodivfactor, normfactor As Single

        ' Example: changecodelandscape 2000, randbase 500 and max_travel 30 start at 490 and take
        ' 51 passes, the last reaching 2020. Only that last pass has temptravelrange at or above
        ' changecodelandscape. With changecodelandscape at or below randbase - 10 no pass runs.
        While temptravelrange < changecodelandscape
            temptravelrange += max_travel

            ' Consumption: the best land form takes its column 6 gas and releases it as its column
            ' 7 gas. The stock loses transferamount times mpercent, while the column 7 gas gains
            ' only transferamount. With basebiomass 0 both output and consumption are 0, and no
            ' life flow runs.
            If bestlandid > 0 And lifeconsumption > 0 Then

                tempnr = CInt(Val(game.Data.StringListObj(lifeformcode).GetData(0, bestlandid, 6)))

                tempcount2 = atmoslist.FindNr(tempnr, -1, -1, -1, -1, -1)
                ' A missing consumed gas shrinks the amount to sqrt*10, so 3600 becomes 600.
                transferamount = lifeconsumption
                If tempcount2 = -1 Then
                    ' A missing consumed gas does not stop production; the amount falls to
                    ' sqrt(amount)*10.
                    transferamount = CInt(Math.Sqrt(transferamount) * 10)
                Else
                    ' Consumption takes at most half the stock. mpercent compares the stock to
                    ' popintervalcode and is damped above 1: stock 300000 at interval 150000
                    ' gives 1 + sqrt(1) = 2, so 3600 removes 7200.
                    If 0.5 * atmoslist.Weight(tempcount2) < transferamount Then transferamount = CInt(0.5 * atmoslist.Weight(tempcount2))
                    mpercent = CSng(atmoslist.Weight(tempcount2) / popintervalcode)
                    If mpercent > 1 Then mpercent = CSng(1 + Math.Sqrt(mpercent - 1))

                    ' An mpercent below 1 removes less than transferamount: a stock of 60000 at
                    ' interval 150000 gives 0.4.
                    atmoslist.Weight(tempcount2) -= CInt(transferamount * mpercent)
                    If atmoslist.Weight(tempcount2) <= 0 Then atmoslist.Weight(tempcount2) = 0
                End If

                tempcount1 = CInt(Val(game.Data.StringListObj(lifeformcode).GetData(0, bestlandid, 7)))

                ' A produced gas not yet present is added with this amount, so atmoslist can grow
                ' during the loop.
                tempcount2 = atmoslist.FindNr(tempcount1, -1, -1, -1, -1, -1)
                If tempcount2 = -1 Then
                    atmoslist.Add(tempcount1, transferamount, 0, 0, 0, 0, 0, True, False)
                Else
                    atmoslist.Weight(tempcount2) += transferamount
                End If

                ' Column 8 of the best water form names a byproduct gas, and 0 means none.
                tempcount1 = CInt(Val(game.Data.StringListObj(atmoscode).GetData(0, bestwaterid, 8)))
                If tempcount1 > 0 Then
                    ' The water form's byproduct gets 10 percent of the transfer times
                    ' nichefactor/100 (25 to 399).
                    transferamount = CInt(transferamount * 0.1 * nichefactor / 100)

                    ' Example: 3600 with a nichefactor of 200 gives 3600*0.1*2 = 720.
                    tempcount2 = atmoslist.FindNr(tempcount1, -1, -1, -1, -1, -1)

                    If tempcount2 = -1 Then
                        atmoslist.Add(tempcount1, transferamount, 0, 0, 0, 0, 0, True, False)
                    Else
                        atmoslist.Weight(tempcount2) += transferamount
                    End If

                End If

                ' Gas 8 gains an amount that grows with evolutionage. The position found here
                ' stays valid, because nothing is added to atmoslist before it is used.
                tempcount2 = atmoslist.FindNr(8, -1, -1, -1, -1, -1)
                transferamount = lifeconsumption + lifeoutput

                ' biodivfactor rises with evolutionage: 0.25 up to 100, then 0.5, 1, 2, 3, 4, 5
                ' and 7, and 9 above 8000. An age of 600 gives 2.
                biodivfactor = 0.25F

                If evolutionage > 100 Then
                    biodivfactor = 0.5F
                End If
                If evolutionage > 200 Then
                    biodivfactor = 1
                End If
                If evolutionage > 500 Then
                    biodivfactor = 2
                End If
                If evolutionage > 1000 Then
                    biodivfactor = 3
                End If
                If evolutionage > 1800 Then
                    biodivfactor = 4
                End If
                If evolutionage > 3200 Then
                    biodivfactor = 5
                End If
                If evolutionage > 5000 Then
                    biodivfactor = 7
                End If
                If evolutionage > 8000 Then
                    biodivfactor = 9
                End If

                ' Cold worlds raise the gas 8 amount: with age factor 2 and average
                ' temperature 3, the factor is 8. With transfer 21600 that gives
                ' CInt(147*8*0.1) = 118.
                If averagetemp > 50 Then
                    ' Average temperature bands: above 50 multiplies by 0.33, above 40 by 0.66,
                    ' above 25 by 0.8, 16 to 25 leaves it, 11 to 15 by 1.5, 6 to 10 by 2.5, 1 to 5
                    ' by 4 and 0 or below by 6.
                    biodivfactor *= 0.33F
                ElseIf averagetemp > 40 Then
                    biodivfactor *= 0.66F
                ElseIf averagetemp > 25 Then
                    biodivfactor *= 0.8F
                ElseIf averagetemp <= 15 Then
                    If averagetemp > 10 Then
                        biodivfactor *= 1.5F
                    ElseIf averagetemp > 5 Then
                        biodivfactor *= 2.5F
                    ElseIf averagetemp > 0 Then
                        biodivfactor *= 4.0F
                    Else
                        biodivfactor *= 6.0F
                    End If
                End If

                transferamount = CInt(Math.Sqrt(transferamount) * biodivfactor * 0.1)
                If tempcount2 = -1 Then
                    atmoslist.Add(8, transferamount, 0, 0, 0, 0, 0, True, False)
                Else
                    atmoslist.Weight(tempcount2) += transferamount
                End If

            End If

            ' Production: the best land form turns its column 4 gas into its column 5 gas, at most
            ' lifeoutput per pass.
            If bestlandid > 0 And lifeoutput > 0 Then

                tempnr = CInt(Val(game.Data.StringListObj(lifeformcode).GetData(0, bestlandid, 4)))

                tempcount2 = atmoslist.FindNr(tempnr, -1, -1, -1, -1, -1)

                elifec = lifeoutput

                If tempcount2 = -1 Then
                    ' A missing input gas leaves production at sqrt(lifeoutput)*10, so 18000 gives
                    ' 1342.
                    elifec = CInt(Math.Sqrt(elifec) * 10)
                Else
                    ' Production draws at most 95 percent of the input gas. If the stock hits
                    ' 0 the credited amount falls to sqrt*10.
                    If 0.95 * atmoslist.Weight(tempcount2) < elifec Then elifec = CInt(0.95 * atmoslist.Weight(tempcount2))
                    atmoslist.Weight(tempcount2) -= elifec
                    If atmoslist.Weight(tempcount2) <= 0 Then
                        atmoslist.Weight(tempcount2) = 0
                        elifec = CInt(Math.Sqrt(elifec) * 10)
                    End If
                End If

                tempcount1 = CInt(Val(game.Data.StringListObj(lifeformcode).GetData(0, bestlandid, 5)))

                tempcount2 = atmoslist.FindNr(tempcount1, -1, -1, -1, -1, -1)
                ' Any shortfall is partly made up by multifactor. The sea share weights one
                ' part, and a quarter-strength part is always added.
                If elifec < lifeoutput Then
                    ' Example: multifactor 0.1, lifeoutput 18000 and elifec 8000 with 25 percent
                    ' sea add 250 + 250 = 500.
                    tempcount3 = CInt(multifactor * (lifeoutput - elifec) * (anzseahexes / anzhexes))
                    tempcount3 += CInt(multifactor / 4 * (lifeoutput - elifec))

                    elifec += tempcount3
                End If

                If tempcount2 = -1 Then
                    atmoslist.Add(tempcount1, elifec, 0, 0, 0, 0, 0, True, False)
                Else
                    atmoslist.Weight(tempcount2) += elifec
                End If
            End If

            ' Gases whose column 7 exceeds setatmostype decay by 0.95*sqrt(setatmostype/col7).
            ' Set 1 against 4 keeps 47.5 percent, and setatmostype 0 clears them.
            For i = 0 To atmoslist.Counter
                ' Column 7 of the gas row is compared with setatmostype, and gases at or below it
                ' keep their amount.
                tempnr = atmoslist.Id(i)
                tempcount1 = CInt(Val(game.Data.StringListObj(turnsleftcode).GetData(0, tempnr, 7)))
                If tempcount1 > setatmostype Then
                    atmoslist.Weight(i) = CInt(atmoslist.Weight(i) * 0.95 * Math.Sqrt(setatmostype / tempcount1))
                End If
            Next

            ' Renormalises to a total of 1,000,000: weights 200 and 300 become 400000 and
            ' 600000.
            totalweight = 0
            For i = 0 To atmoslist.Counter
                totalweight += atmoslist.Weight(i)
            Next
            If totalweight > 0 Then
                normfactor = CSng(1000000 / totalweight)
                For i = 0 To atmoslist.Counter
                    atmoslist.Weight(i) = CInt(atmoslist.Weight(i) * normfactor)
                Next
            End If

            ' Conversion rules: columns 2 to 4 are inputs, 5 and 6 outputs, 7 a percent and 9 a
            ' stop flag. Column 10 is a sea share, 11 a need for land biomass, 12 a reserve, 13 a
            ' chance and 14 a final-pass flag. Column 0 indexes npcfactor and must stay within its
            ' bounds.
            For i = 0 To game.Data.StringListObj(oldmultcode).Length
                rowid = CInt(Val(game.Data.StringListObj(oldmultcode).Data(i, 0)))
                data1 = CInt(Val(game.Data.StringListObj(oldmultcode).Data(i, 2)))
                data2 = CInt(Val(game.Data.StringListObj(oldmultcode).Data(i, 3)))
                data3 = CInt(Val(game.Data.StringListObj(oldmultcode).Data(i, 4)))
                data4 = CInt(Val(game.Data.StringListObj(oldmultcode).Data(i, 5)))
                data5 = CInt(Val(game.Data.StringListObj(oldmultcode).Data(i, 6)))
                data7 = CInt(Val(game.Data.StringListObj(oldmultcode).Data(i, 7)))
                data8 = CInt(Val(game.Data.StringListObj(oldmultcode).Data(i, 8)))
                data9 = CInt(Val(game.Data.StringListObj(oldmultcode).Data(i, 9)))
                data10 = CInt(Val(game.Data.StringListObj(oldmultcode).Data(i, 10)))
                data11 = CInt(Val(game.Data.StringListObj(oldmultcode).Data(i, 11)))
                data12 = CInt(Val(game.Data.StringListObj(oldmultcode).Data(i, 12)))
                data13 = CInt(Val(game.Data.StringListObj(oldmultcode).Data(i, 13)))
                data14 = CInt(Val(game.Data.StringListObj(oldmultcode).Data(i, 14)))

                generalidfound = False
                ' 999999 is a sentinel that the Min calls lower to the smallest input stock. If it
                ' survives, no input contributed and the amount becomes 0.
                convertamount = 999999

                ' The amount converted is the smallest stock among the inputs data1 to data3.
                ' Any input that is absent or empty makes it 0. data12 is a reserve kept back
                ' from input data1 only.
                If data1 > 0 And atmoslist.FindNr(data1, -1, -1, -1, -1, -1) > -1 Then
                    If atmoslist.Weight(atmoslist.FindNr(data1, -1, -1, -1, -1, -1)) > 0 Then
                        generalidfound = True
                        convertamount = Math.Min(atmoslist.Weight(atmoslist.FindNr(data1, -1, -1, -1, -1, -1)), convertamount)
                    Else
                        convertamount = 0
                    End If
                    ' A reserve replaces the amount so far with the data1 stock above it: 5000
                    ' with reserve 2000 gives 3000. The data2 and data3 checks can still lower it.
                    If data12 > 0 Then
                        If atmoslist.Weight(atmoslist.FindNr(data1, -1, -1, -1, -1, -1)) > data12 Then
                            convertamount = atmoslist.Weight(atmoslist.FindNr(data1, -1, -1, -1, -1, -1)) - data12
                        Else
                            convertamount = 0
                        End If
                    End If
                ElseIf data1 > 0 Then
                    convertamount = 0
                End If

                If data2 > 0 And atmoslist.FindNr(data2, -1, -1, -1, -1, -1) > -1 Then
                    If atmoslist.Weight(atmoslist.FindNr(data2, -1, -1, -1, -1, -1)) > 0 Then
                        generalidfound = True
                        convertamount = Math.Min(atmoslist.Weight(atmoslist.FindNr(data2, -1, -1, -1, -1, -1)), convertamount)
                    Else
                        convertamount = 0
                    End If
                ElseIf data2 > 0 Then
                    convertamount = 0
                End If

                If data3 > 0 And atmoslist.FindNr(data3, -1, -1, -1, -1, -1) > -1 Then
                    If atmoslist.Weight(atmoslist.FindNr(data3, -1, -1, -1, -1, -1)) > 0 Then
                        generalidfound = True
                        convertamount = Math.Min(atmoslist.Weight(atmoslist.FindNr(data3, -1, -1, -1, -1, -1)), convertamount)
                    Else
                        convertamount = 0
                    End If
                ElseIf data3 > 0 Then
                    convertamount = 0
                End If

                If convertamount >= 999999 Then convertamount = 0

                ' A rule with no inputs converts a fixed 12500 before scaling.
                If data1 = 0 And data2 = 0 And data3 = 0 Then
                    generalidfound = True
                    convertamount = 12500
                End If

                ' npcfactor applies except to data14 rules on the final pass. Those rules run
                ' only on the final pass, because of the check that zeroes them earlier.
                If data14 = 1 And temptravelrange >= changecodelandscape Then
                Else
                    convertamount = CInt(convertamount * npcfactor(rowid))
                End If

                ' data7 scales the amount as a percentage: 1000 with 40 gives 400.
                convertamount = CInt(convertamount * data7 / 100)

                ' data13 is a chance in percent: with 30, the amount survives about 30 passes in
                ' 100.
                If data13 > 0 AndAlso DrawMod.RandyNumber.Next(0, 100) >= data13 Then
                    convertamount = 0
                End If

                ' data9 rules stop once within changecodelifeform of the end of the span.
                If temptravelrange >= changecodelandscape - changecodelifeform AndAlso data9 = 1 Then
                    generalidfound = False
                End If

                If data10 > 0 Then
                    ' data10 percent of the amount scales with the sea share. With data10 50
                    ' and 25 percent sea, 1000 becomes 500 + 125.
                    convertamount = CInt(convertamount * ((100 - data10) / 100)) + CInt(convertamount * (anzseahexes / anzhexes) * (data10 / 100))
                End If

                ' Rules with data11 set need some land biomass; without it they convert nothing.
                If data11 > 0 AndAlso landbiomass < 1 Then
                    convertamount = 0
                End If

                If data14 = 1 And temptravelrange < changecodelandscape Then
                    convertamount = 0
                End If

                ' An amount below 1 cancels the rule whatever its inputs, so no stock changes.
                If convertamount < 1 Then generalidfound = False

                If generalidfound Then
                    ' Only inputs data1 and data2 are reduced; data3 limits the amount and is
                    ' not consumed.
                    If data1 > 0 Then
                        tempnr = data1
                        tempcount2 = atmoslist.FindNr(tempnr, -1, -1, -1, -1, -1)
                        If tempcount2 > -1 Then
                            ' Each consumed input loses the full converted amount, floored at 0.
                            atmoslist.Weight(tempcount2) -= convertamount
                            If atmoslist.Weight(tempcount2) <= 0 Then atmoslist.Weight(tempcount2) = 0
                        End If
                    End If
                    If data2 > 0 Then
                        tempnr = data2
                        tempcount2 = atmoslist.FindNr(tempnr, -1, -1, -1, -1, -1)
                        If tempcount2 > -1 Then
                            atmoslist.Weight(tempcount2) -= convertamount
                            If atmoslist.Weight(tempcount2) <= 0 Then atmoslist.Weight(tempcount2) = 0
                        End If
                    End If
                    ' Each output gas gains the full converted amount, so a rule with two outputs
                    ' creates twice what it consumes from one input.
                    If data4 > 0 Then
                        tempcount1 = data4
                        tempcount2 = atmoslist.FindNr(tempcount1, -1, -1, -1, -1, -1)
                        If tempcount2 = -1 Then
                            atmoslist.Add(tempcount1, convertamount, 0, 0, 0, 0, 0, True, False)
                        Else
                            atmoslist.Weight(tempcount2) += convertamount
                        End If
                    End If
                    If data5 > 0 Then
                        tempcount1 = data5
                        tempcount2 = atmoslist.FindNr(tempcount1, -1, -1, -1, -1, -1)
                        If tempcount2 = -1 Then
                            atmoslist.Add(tempcount1, convertamount, 0, 0, 0, 0, 0, True, False)
                        Else
                            atmoslist.Weight(tempcount2) += convertamount
                        End If
                    End If
                End If
            Next

            For i = 0 To atmoslist.Counter
                tempnr = atmoslist.Id(i)
                ' Id 0 and gases already at 0 are skipped.
                If tempnr > 0 And atmoslist.Weight(i) > 0 Then
                    tempcount1 = CInt(Val(game.Data.StringListObj(turnsleftcode).GetData(0, tempnr, 3)))
                    ' Gases are removed when column 3 lies above both temperature extremes.
                    ' Between them they scale linearly, so min -20, max 40 and value 10 keep
                    ' 30/60, half. A value at or below the minimum is untouched.
                    If tempcount1 > mintemplong And tempcount1 > maxtemplong Then
                        atmoslist.Weight(i) = 0
                    ElseIf tempcount1 > mintemplong Then
                        tempcount2 = maxtemplong - mintemplong
                        tempcount3 = maxtemplong - tempcount1
                        atmoslist.Weight(i) = CInt(atmoslist.Weight(i) * tempcount3 / tempcount2)
                    End If
                End If
            Next

            ' Renormalised again after removal, so each pass ends with a total near 1,000,000
            ' unless every gas is 0.
            totalweight = 0
            For i = 0 To atmoslist.Counter
                totalweight += atmoslist.Weight(i)
            Next
            If totalweight > 0 Then
                normfactor = CSng(1000000 / totalweight)
                For i = 0 To atmoslist.Counter
                    atmoslist.Weight(i) = CInt(atmoslist.Weight(i) * normfactor)
                Next
            End If

        End While

        Dim changed, atmosset, candidatefound As Boolean
        Dim iterations As Integer

        If changeatmostype = 1 Then
            changed = True
            ' iterations bounds the capping loop, which renormalises before each capping pass.
            iterations = 0
            ' Type 1 caps each gas at its numbercode upper value (column 4), setting it to the
            ' midpoint of columns 3 and 4. Renormalising can push gases over again, so at most
            ' 19 passes run.
            While changed And iterations < 19
                changed = False
                iterations += 1

                totalweight = 0
                For i = 0 To atmoslist.Counter
                    totalweight += atmoslist.Weight(i)
                Next
                If totalweight > 0 Then
                    normfactor = CSng(1000000 / totalweight)
                    For i = 0 To atmoslist.Counter
                        atmoslist.Weight(i) = CInt(atmoslist.Weight(i) * normfactor)
                    Next
                End If

                If changeatmostype = 1 Then
                    For i = 0 To atmoslist.Counter
                        ' GetData2 takes setatmosquality and the gas id as its two keys. Columns 3
                        ' and 4 are the lower and upper values: with 2000 and 10000, a gas at
                        ' 50000 is set to 6000.
                        tempid = CInt(Val(game.Data.StringListObj(numbercode).GetData2(0, setatmosquality, 1, atmoslist.Id(i), 3)))
                        tempnr = CInt(Val(game.Data.StringListObj(numbercode).GetData2(0, setatmosquality, 1, atmoslist.Id(i), 4)))
                        tempcount1 = CInt(Val(game.Data.StringListObj(numbercode).GetData2(0, setatmosquality, 1, atmoslist.Id(i), 5)))
                        If atmoslist.Weight(i) > tempnr And tempnr > 0 Then
                            atmoslist.Weight(i) = CInt((tempnr + tempid) / 2)
                            changed = True
                        End If
                    Next
                End If
            End While
            ' Sorted here so the largest gas comes first; the sort is repeated after the final
            ' renormalisation.
            atmoslist.ReverseSort()
        End If

        If changeatmostype = 2 Then
            atmosset = False
            ' This loop ends after some gas with a column 5 value between 1 and 9999 has been
            ' picked, or when no such gas exists. Each candidate has a 10 percent chance per
            ' pass, and several can be set in one pass.
            While Not atmosset
                candidatefound = False
                For i = 0 To atmoslist.Counter
                    tempnr = CInt(Val(game.Data.StringListObj(numbercode).GetData2(0, setatmosquality, 1, atmoslist.Id(i), 5)))
                    If tempnr > 0 And tempnr < 10000 Then
                        candidatefound = True
                        If DrawMod.RandyNumber.Next(0, 100) < 10 Then
                            ' Example: a column 5 value of 4000 sets the gas to 6000 before the
                            ' final renormalisation.
                            atmoslist.Weight(i) = CInt(tempnr * 1.5)
                            atmosset = True
                        End If
                    End If
                Next
                If Not candidatefound Then
                    For i = 0 To atmoslist.Counter
                        tempnr = CInt(Val(game.Data.StringListObj(numbercode).GetData2(0, setatmosquality, 1, atmoslist.Id(i), 5)))
                        If tempnr > 0 And tempnr < 10000 Then
                            candidatefound = True
                            If DrawMod.RandyNumber.Next(0, 100) < 10 Then
                                atmoslist.Weight(i) = CInt(tempnr * 1.5)
                                atmosset = True
                            End If
                        End If
                    Next
                End If
                If Not candidatefound Then atmosset = True
            End While
        End If

        ' Final renormalisation and sort, so weightcode rows are written largest first.
        totalweight = 0
        For i = 0 To atmoslist.Counter
            totalweight += atmoslist.Weight(i)
        Next
        If totalweight > 0 Then
            normfactor = CSng(1000000 / totalweight)
            For i = 0 To atmoslist.Counter
                atmoslist.Weight(i) = CInt(atmoslist.Weight(i) * normfactor)
            Next
        End If
        atmoslist.ReverseSort()

        Dim totalatmos As Integer
        totalatmos = 0
        For i = 0 To atmoslist.Counter
            ' Each weightcode row holds a gas id in column 0 and its amount in column 1. Later
            ' checks read column 1 by gas id.
            game.Data.StringListObj(weightcode).AddRow(game.Data.StringListObj(weightcode).Length)
            newrow = game.Data.StringListObj(weightcode).Length
            game.Data.StringListObj(weightcode).Data(newrow, 0) = atmoslist.Id(i).ToString
            game.Data.StringListObj(weightcode).Data(newrow, 1) = atmoslist.Weight(i).ToString
            totalatmos += atmoslist.Weight(i)
        Next
        ' After normalisation the total is about 1,000,000. These cuts apply only when nothing
        ' was left to normalise: 10000 halves the dominance, and under 2000 it is zero.
        If totalatmos < 2000 Then
            baselifedominance = 0
        ElseIf totalatmos < 20000 Then
            baselifedominance = CInt(baselifedominance * totalatmos / 20000)
        End If
        ' The possibly reduced dominance is written to row 21, and every check below uses it.
        game.Data.StringListObj(svid).SetData(0, 21, 2, baselifedominance, False)

        Dim sizemod, sizevalue, col10val, col11val, col12val As Integer
        Dim boost1, boost2, boost3, boost4, boost5, boost6 As Integer

        For lifenr = 0 To game.Data.StringListObj(naturalresourcescode).Length
            lifeid = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 0)))
            lifetype = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 2)))
            lifebaseid = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 3)))
            lifelandid = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 4)))
            lifewaterid = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 5)))
            lifetier = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 6)))
            lifelevel = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 13)))
            lifeaquatic = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 15)))
            lifeage = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 16)))
            lifetravel = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 17)))
            lifepop = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 7)))
            ' sizemod starts at 100 percent. col10val to col12val start at 0 and build up from the
            ' form's traits.
            sizemod = 100
            sizevalue = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, lifebaseid, 12)))
            col11val = 0
            col10val = 0
            col12val = 0
            ' Only forms of type above 1, not retired and with a positive age get attributes.
            ' Generated rows always store an age above 0, because the budget is positive before
            ' each step's decrement of 10. The age test therefore mainly filters rows copied from
            ' hEffectCode.
            If lifetype > 1 And lifetravel < 1 And lifeage > 0 Then
                For i = 0 To game.Data.StringListObj(diseasecode).Length
                    If CInt(Val(game.Data.StringListObj(diseasecode).Data(i, 0))) = lifeid Then
                        tempnr = CInt(Val(game.Data.StringListObj(diseasecode).Data(i, 1)))
                        ' Trait column 13 picks one of three triples from columns 14 to 22. A
                        ' value of 1 uses columns 14 to 16, 2 uses 17 to 19, and 3 or more uses 20
                        ' to 22. Column 23 is a size percent.
                        tempcount1 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempnr, 13)))
                        data1 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempnr, 14)))
                        data2 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempnr, 15)))
                        data3 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempnr, 16)))
                        data4 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempnr, 17)))
                        data5 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempnr, 18)))
                        data6 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempnr, 19)))
                        data7 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempnr, 20)))
                        data8 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempnr, 21)))
                        data9 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempnr, 22)))
                        data10 = CInt(Val(game.Data.StringListObj(medseffcode).GetData(0, tempnr, 23)))
                        If tempcount1 = 1 Then
                            pick10 = data2
                            pick11 = data1
                            pick12 = data3
                        End If
                        If tempcount1 = 2 Then
                            pick10 = data5
                            pick11 = data4
                            pick12 = data6
                        End If
                        If tempcount1 >= 3 Then
                            pick10 = data8
                            pick11 = data7
                            pick12 = data9
                        End If
                        ' Trait percentages combine with diminishing returns: 40 then 50 gives
                        ' 40 + 30 = 70, never over 100 before the boosts.
                        col11val += CInt((100 - col11val) * pick11 / 100)
                        col10val += CInt((100 - col10val) * pick10 / 100)
                        col12val += CInt((100 - col12val) * pick12 / 100)
                        ' Sizes compound: traits with column 23 values of 20 and 10 give 100*1.2 =
                        ' 120, then 132.
                        sizemod = CInt(sizemod * ((100 + data10) / 100))
                    End If
                Next

                If force_backalong_islandchain Then
                    ' Island chain boosts add 100 to 797 percent to sizemod, so it grows from
                    ' double to nearly ninefold. The navy boosts below add 100 to 297 percent.
                    boost1 = DrawMod.RandyNumber.Next(100, 400) + DrawMod.RandyNumber.Next(0, 250) + DrawMod.RandyNumber.Next(0, 150)
                    boost2 = DrawMod.RandyNumber.Next(100, 400) + DrawMod.RandyNumber.Next(0, 450) + DrawMod.RandyNumber.Next(0, 150)
                    boost3 = DrawMod.RandyNumber.Next(100, 400) + DrawMod.RandyNumber.Next(0, 250) + DrawMod.RandyNumber.Next(0, 150)
                    sizemod += CInt(sizemod * boost1 / 100)
                    col11val += CInt(col11val * boost2 / 100)
                    col10val += CInt(col10val * boost3 / 100)
                    col12val += CInt(col12val * boost2 / 100)
                ElseIf forcelife_enables_navy Then
                    boost4 = DrawMod.RandyNumber.Next(100, 200) + DrawMod.RandyNumber.Next(0, 50) + DrawMod.RandyNumber.Next(0, 50)
                    boost5 = DrawMod.RandyNumber.Next(100, 200) + DrawMod.RandyNumber.Next(0, 150) + DrawMod.RandyNumber.Next(0, 50)
                    boost6 = DrawMod.RandyNumber.Next(100, 200) + DrawMod.RandyNumber.Next(0, 50) + DrawMod.RandyNumber.Next(0, 150)
                    sizemod += CInt(sizemod * boost4 / 100)
                    col11val += CInt(col11val * boost5 / 100)
                    col10val += CInt(col10val * boost6 / 100)
                    col12val += CInt(col12val * boost5 / 100)
                End If

                ' The level raises column 11: by 2 to 5 at level 1, 6 to 10 at level 2 and 10 to
                ' 13 at level 3.
                If lifelevel = 1 Then
                    col11val += DrawMod.RandyNumber.Next(2, 6)
                End If
                If lifelevel = 2 Then
                    col11val += DrawMod.RandyNumber.Next(6, 11)
                End If
                If lifelevel = 3 Then
                    col11val += DrawMod.RandyNumber.Next(10, 14)
                End If
                If lifelevel > 2 Then
                    ' Population and age add random extras, only to column 11 above level 2.
                    ' Population 81 adds 0 to 7, and age 400 adds 0 to 4.
                    col11val += DrawMod.RandyNumber.Next(0, CInt(lifepop / 10))
                End If
                col10val += DrawMod.RandyNumber.Next(0, CInt(lifepop / 10))
                col12val += DrawMod.RandyNumber.Next(0, CInt(lifepop / 10))
                If lifelevel > 2 Then
                    col11val += DrawMod.RandyNumber.Next(0, CInt(Math.Sqrt(lifeage) / 4))
                End If
                col10val += DrawMod.RandyNumber.Next(0, CInt(Math.Sqrt(lifeage) / 4))
                col12val += DrawMod.RandyNumber.Next(0, CInt(Math.Sqrt(lifeage) / 4))

                ' Columns 10 to 12 of the form receive the attribute values.
                game.Data.StringListObj(naturalresourcescode).SetData(0, lifeid, 10, col10val, False)
                game.Data.StringListObj(naturalresourcescode).SetData(0, lifeid, 11, col11val, False)
                game.Data.StringListObj(naturalresourcescode).SetData(0, lifeid, 12, col12val, False)

                If sizevalue > 2 Then
                    ' Size example: base 10 with sizemod 150 and a roll of 100 gives 15.
                    ' Biochem 80 then multiplies by 1.2 to 1.59, and age adds up to age/10
                    ' percent.
                    sizevalue = CInt(sizevalue * (sizemod / 100) * (DrawMod.RandyNumber.Next(50, 180) / 100))
                    ' A changecodebiochem of 100 or more skips this factor.
                    If changecodebiochem < 100 Then
                        sizevalue = CInt(sizevalue * (DrawMod.RandyNumber.Next(200 - changecodebiochem, 100 + (100 - changecodebiochem) * 3) / 100))
                    End If
                    sizevalue = CInt(sizevalue * DrawMod.RandyNumber.Next(100, 101 + CInt(lifeage / 10)) / 100)
                End If
                ' Column 18 holds the size; a base value of 2 or less is stored unchanged.
                game.Data.StringListObj(naturalresourcescode).SetData(0, lifeid, 18, sizevalue, False)
            End If
        Next

        Dim lowmult(game.Data.StringListObj(actionleftcode).GetHighestValue(0, False)) As Single
        Dim lowmidmult(game.Data.StringListObj(actionleftcode).GetHighestValue(0, False)) As Single
        Dim highmult(game.Data.StringListObj(actionleftcode).GetHighestValue(0, False)) As Single
        Dim highmidmult(game.Data.StringListObj(actionleftcode).GetHighestValue(0, False)) As Single

        ' Tolerance multipliers per base form. Low is 0.4 to 0.79, or 0.15 about a quarter of
        ' the time; high is 1.2 to 1.59, or 5. The mid values lie between 1 and these: low 0.6
        ' gives 0.733 or 0.8.
        For i = 1 To lowmult.GetUpperBound(0)
            lowmult(i) = CSng(DrawMod.RandyNumber.Next(40, 80) / 100)
            highmult(i) = CSng(DrawMod.RandyNumber.Next(120, 160) / 100)
            If DrawMod.RandyNumber.Next(0, 100) > 75 Then
                highmult(i) = 5
            End If
            If DrawMod.RandyNumber.Next(0, 100) > 75 Then
                lowmult(i) = 0.15F
            End If
            lowmidmult(i) = (1 + lowmult(i) + lowmult(i)) / 3
            highmidmult(i) = (1 + highmult(i) + highmult(i)) / 3
            If DrawMod.RandyNumber.Next(0, 100) > 50 Then
                lowmidmult(i) = (1 + lowmult(i)) / 2
                highmidmult(i) = (1 + highmult(i)) / 2
            End If
        Next

        ' giantmod keeps the largest size step among aquatic forms above level 1, and smallflag
        ' marks small aquatic forms. maxmulticell is the highest column 11 value among land forms.
        Dim livingcount, landgiantflag, watergiantflag, giantmod, smallflag, maxmulticell, tempgiant, leveltype, multicelllevel As Integer

        livingcount = 0
        landgiantflag = 0
        watergiantflag = 0
        giantmod = 0
        smallflag = 0
        maxmulticell = 0

        For lifenr = 0 To game.Data.StringListObj(naturalresourcescode).Length
            lifeid = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 0)))
            lifetype = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 2)))
            lifebaseid = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 3)))
            ' Only living forms (type above 1, not retired) are counted and given tolerance
            ' rows.
            lifelandid = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 4)))
            lifewaterid = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 5)))
            lifetier = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 6)))
            lifepop = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 9)))
            lifelevel = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 13)))
            lifeaquatic = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 15)))
            lifetravel = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 17)))
            lifesize = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(lifenr, 18)))
            ' Each living form adds one numbercode row.
            If lifetype > 1 And lifetravel < 1 Then
                livingcount += 1
                ' maxmulticell counts land forms only; it later sets floors on the plant level.
                multicelllevel = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, lifebaseid, 11)))
                If lifeaquatic = 0 Then
                    If multicelllevel > maxmulticell Then maxmulticell = multicelllevel
                    If lifelevel > 1 Then
                        If lifesize > 500 Then
                            landgiantflag = 1
                        End If
                    End If
                Else
                    If lifelevel > 1 Then
                        If lifesize > 100 Then
                            watergiantflag = 1
                            ' Size steps: above 100 gives 100, above 200 gives 110, above 400
                            ' gives 130, above 800 gives 160 and above 1600 gives 200, so a size
                            ' of 900 gives 160.
                            tempgiant = 100
                            If lifesize > 200 Then tempgiant = 110
                            If lifesize > 400 Then tempgiant = 130
                            If lifesize > 800 Then tempgiant = 160
                            If lifesize > 1600 Then tempgiant = 200
                            If tempgiant > giantmod Then giantmod = tempgiant
                        End If
                        ' A small form sets giantmod to 50 only when no larger giant step has been
                        ' recorded.
                        If lifesize <= 5 Then
                            smallflag = 1
                            tempgiant = 50
                            If tempgiant > giantmod Then giantmod = tempgiant
                        End If
                    End If
                    If lifelevel = 1 Then
                        smallflag = 1
                    End If
                End If

                ' Columns 4 and 6 of the form's land form row name the key gases for level 1 and
                ' for higher levels.
                data4 = CInt(Val(game.Data.StringListObj(lifeformcode).GetData(0, lifelandid, 4)))
                data5 = CInt(Val(game.Data.StringListObj(lifeformcode).GetData(0, lifelandid, 5)))
                data6 = CInt(Val(game.Data.StringListObj(lifeformcode).GetData(0, lifelandid, 6)))
                data7 = CInt(Val(game.Data.StringListObj(lifeformcode).GetData(0, lifelandid, 7)))
                leveltype = lifelevel
                ' The key gas is land form column 4 for level 1 and column 6 for higher
                ' levels. The row stores low, low-mid, high-mid and high thresholds around its
                ' current amount, which the quality checks below read.
                If leveltype = 1 Then
                    tempnr = CInt(Val(game.Data.StringListObj(weightcode).GetData(0, data4, 1)))
                    tempvar2 = data4
                ElseIf leveltype > 1 Then
                    tempnr = CInt(Val(game.Data.StringListObj(weightcode).GetData(0, data6, 1)))
                    tempvar2 = data6
                End If
                ' Example: an amount of 200000 with multipliers 0.5, 0.75, 1.25 and 1.5 stores
                ' 100000, 150000, 250000 and 300000 in columns 2 to 5. Forms of one base share
                ' these multipliers.
                tempcount1 = CInt(tempnr * lowmult(lifebaseid))
                tempcount2 = CInt(tempnr * lowmidmult(lifebaseid))
                tempcount3 = CInt(tempnr * highmidmult(lifebaseid))
                tempvar = CInt(tempnr * highmult(lifebaseid))
                game.Data.StringListObj(numbercode).AddRow(game.Data.StringListObj(numbercode).Length)
                newrow = game.Data.StringListObj(numbercode).Length
                game.Data.StringListObj(numbercode).Data(newrow, 0) = lifeid.ToString
                game.Data.StringListObj(numbercode).Data(newrow, 1) = tempvar2.ToString
                game.Data.StringListObj(numbercode).Data(newrow, 2) = tempcount1.ToString
                game.Data.StringListObj(numbercode).Data(newrow, 3) = tempcount2.ToString
                game.Data.StringListObj(numbercode).Data(newrow, 4) = tempcount3.ToString
                game.Data.StringListObj(numbercode).Data(newrow, 5) = tempvar.ToString
            End If
        Next

        Dim animallevel, plantlevel, resultmod1, resultmod2, vegetationscore, multmod1, multmod2 As Integer

        animallevel = 0
        plantlevel = 0
        resultmod1 = 0
        resultmod2 = 0
        vegetationscore = 0
        ' The first roll passes about 74 percent of the time. Of those runs, about half set
        ' resultmod1 to 100, and the rest draw resultmod1 and multmod1 freely.
        If DrawMod.RandyNumber.Next(0, 100) > 25 Then
            If DrawMod.RandyNumber.Next(0, 100) > 50 Then
                resultmod1 = 100
                resultmod2 = 0
                multmod1 = 0
                multmod2 = 0
            Else
                resultmod1 = DrawMod.RandyNumber.Next(0, 100)
                resultmod2 = 0
                multmod1 = DrawMod.RandyNumber.Next(0, 100)
                multmod2 = 0
            End If
        Else
            resultmod1 = 0
            resultmod2 = 0
            multmod1 = DrawMod.RandyNumber.Next(0, 100)
            multmod2 = 0
        End If
        ' A best land id, or a best water id, above 1 can force resultmod1 to 100 with about even
        ' odds each.
        If bestlandid > 1 AndAlso DrawMod.RandyNumber.Next(0, 100) > 50 Then
            resultmod1 = 100
            resultmod2 = 0
            multmod1 = 0
            multmod2 = 0
        End If
        If bestwaterid > 1 AndAlso DrawMod.RandyNumber.Next(0, 100) > 50 Then
            resultmod1 = 100
            resultmod2 = 0
            multmod1 = 0
            multmod2 = 0
        End If

        ' resultmod1 100 gives 0. resultmod1 0 with multmod1 50 gives 60 + 20 = 80, so the
        ' score is 8.
        vegetationscore = CInt((100 - resultmod1) * 0.6F + multmod1 * (Math.Max(0, 100 - 2 * resultmod1) / 100) * 0.4F)
        ' CInt rounds halves to even, so a score of 85 gives 8.
        vegetationscore = CInt(vegetationscore / 10)
        If 0 > vegetationscore Then vegetationscore = 0

        ' A vegetationscore of 6 or more gives animal level 0, 4 to 5 gives 1, 2 to 3 gives 2 and
        ' below 2 gives 3. A level of -1 means no living forms.
        If vegetationscore >= 6 Then
            animallevel = 0
        ElseIf vegetationscore >= 4 Then
            animallevel = 1
        ElseIf vegetationscore >= 2 Then
            animallevel = 2
        Else
            animallevel = 3
        End If
        If livingcount < 1 Then animallevel = -1

        ' Column 9 of the water form sets a minimum animal level.
        tempnr = CInt(Val(game.Data.StringListObj(atmoscode).GetData(0, bestwaterid, 9)))
        If tempnr > animallevel Then animallevel = tempnr

        ' The plant level falls as multmod1 rises: 90 or more gives 0, and below 10 gives 4. The
        ' forced branches set multmod1 to 0 and so give 4.
        If multmod1 >= 90 Then
            plantlevel = 0
        ElseIf multmod1 >= 60 Then
            plantlevel = 1
        ElseIf multmod1 >= 30 Then
            plantlevel = 2
        ElseIf multmod1 >= 10 Then
            plantlevel = 3
        Else
            plantlevel = 4
        End If
        If livingcount < 1 Then plantlevel = -1

        ' Rows 1 and 2 of resultcode and multipliercode receive the chosen values in columns 1 and
        ' 2.
        game.Data.StringListObj(resultcode).SetData(0, 1, 1, 0, False)
        game.Data.StringListObj(resultcode).SetData(0, 1, 2, resultmod1, False)
        game.Data.StringListObj(resultcode).SetData(0, 2, 1, resultmod2, False)
        game.Data.StringListObj(resultcode).SetData(0, 2, 2, 0, False)
        game.Data.StringListObj(multipliercode).SetData(0, 1, 1, 100, False)
        game.Data.StringListObj(multipliercode).SetData(0, 1, 2, multmod1, False)
        game.Data.StringListObj(multipliercode).SetData(0, 2, 1, multmod2, False)
        game.Data.StringListObj(multipliercode).SetData(0, 2, 2, 100, False)

        ' The default is 4; only a gas 15 row in the second rating below changes it.
        predatorattribute = 4

        Dim atmosquality, toxiccount, lowcount, verylowcount, extremelowcount As Integer
        Dim toxiccount2, toxiccount4, toxiccount8, toxiccount16, toxiccount32 As Integer
        Dim dominancefactor As Single

        ' Row 74 names the form whose numbercode tolerance rows are rated here.
        lifeid = CInt(Val(game.Data.StringListObj(svid).GetData(0, 74, 2)))
        atmosquality = 100
        toxiccount = 0
        lowcount = 0
        verylowcount = 0
        extremelowcount = 0

        ' Rates the reference form of svid row 74 against the atmosphere; quality is the worst
        ' of its gases.
        For i = 0 To game.Data.StringListObj(numbercode).Length
            rowid = CInt(Val(game.Data.StringListObj(numbercode).Data(i, 0)))
            If rowid = lifeid Then
                data1 = CInt(Val(game.Data.StringListObj(numbercode).Data(i, 1)))
                data2 = CInt(Val(game.Data.StringListObj(numbercode).Data(i, 2)))
                data3 = CInt(Val(game.Data.StringListObj(numbercode).Data(i, 3)))
                data4 = CInt(Val(game.Data.StringListObj(numbercode).Data(i, 4)))
                data5 = CInt(Val(game.Data.StringListObj(numbercode).Data(i, 5)))
                ' The tolerance row names a gas in column 1, and its amount is read from
                ' weightcode by gas id.
                tempnr = CInt(Val(game.Data.StringListObj(weightcode).GetData(0, data1, 1)))
                tempcount1 = 100
                If tempnr = -1 Then tempnr = 0
                ' Each gas is classed by its amount. At or below column 2 it is low and scores 0,
                ' and up to column 3 it is partly good. At or above column 5 it is toxic, and from
                ' column 4 up it is partly bad. With column 2 = 100, an amount of 21 or less is
                ' very low and 4 or less extremely low.
                If tempnr <= data2 And data2 > 0 Then
                    tempcount1 = 0
                    lowcount += 1
                    If tempnr <= 1 + data2 / 5 Then verylowcount += 1
                    If tempnr <= 1 + data2 / 30 Then extremelowcount += 1
                ElseIf tempnr <= data3 And data3 > 0 Then
                    tempcount1 = Helper_MinimalToGoodMod(data2, data3, tempnr)
                ElseIf tempnr >= data5 And data5 > 0 Then
                    tempcount1 = 0
                    toxiccount += 1
                ElseIf tempnr >= data4 And data4 > 0 Then
                    tempcount1 = 100 - Helper_MinimalToGoodMod(data4, data5, tempnr)
                End If
                If atmosquality > tempcount1 Then atmosquality = tempcount1
            End If
        Next

        ' Quality 100 gives prey 0, above 75 gives 1, above 50 gives 2, above 20 gives 3, and
        ' anything lower gives 4. Any toxic gas forces 4.
        If atmosquality >= 100 Then
            preyattribute = 0
        ElseIf atmosquality > 75 Then
            preyattribute = 1
        ElseIf atmosquality > 50 Then
            preyattribute = 2
        ElseIf atmosquality > 20 Then
            preyattribute = 3
        Else
            preyattribute = 4
        End If
        If toxiccount > 0 Then preyattribute = 4

        ' Type 1 keeps the animal level at 0 or -1.
        If changeatmostype = 1 AndAlso animallevel > 0 Then animallevel = 0

        ' Type 2 raises both levels to 4. The exception is multicellular = 1 without
        ' forcelife_enables_navy.
        If changeatmostype = 2 And Not (Not forcelife_enables_navy And multicellular = 1) Then
            If animallevel > -1 And animallevel < 4 Then animallevel = 4
            If plantlevel > -1 And plantlevel < 4 Then plantlevel = 4
        End If

        ' Type 1 also resets prey above 2 to 0.
        If changeatmostype = 1 AndAlso preyattribute > 2 Then preyattribute = 0

        ' Mild prey and animal levels leave the plant level alone. Otherwise an animal level of 3
        ' or more sets prey to 4, and a plant level below 4 drops by one, not below 0.
        If preyattribute <= 1 And animallevel <= 1 And plantlevel > -1 Then
        ElseIf animallevel >= 0 And plantlevel > -1 Then
            If animallevel >= 3 Then preyattribute = 4
            If plantlevel < 4 Then
                plantlevel -= 1
                If 0 > plantlevel Then plantlevel = 0
            End If
        End If

        If livingcount < 1 Then
            plantlevel = -1
            animallevel = -1
        End If

        ' Row 63 is the same row that gave setatmosquality. The numbercode rows keyed by that
        ' value are rated here.
        lifeid = CInt(Val(game.Data.StringListObj(svid).GetData(0, 63, 2)))
        atmosquality = 100
        toxiccount = 0
        toxiccount2 = 0
        toxiccount4 = 0
        toxiccount8 = 0
        toxiccount16 = 0
        toxiccount32 = 0
        lowcount = 0
        verylowcount = 0
        extremelowcount = 0

        For i = 0 To game.Data.StringListObj(numbercode).Length
            rowid = CInt(Val(game.Data.StringListObj(numbercode).Data(i, 0)))
            If rowid = lifeid Then
                data1 = CInt(Val(game.Data.StringListObj(numbercode).Data(i, 1)))
                data2 = CInt(Val(game.Data.StringListObj(numbercode).Data(i, 2)))
                data3 = CInt(Val(game.Data.StringListObj(numbercode).Data(i, 3)))
                data4 = CInt(Val(game.Data.StringListObj(numbercode).Data(i, 4)))
                data5 = CInt(Val(game.Data.StringListObj(numbercode).Data(i, 5)))
                tempnr = CInt(Val(game.Data.StringListObj(weightcode).GetData(0, data1, 1)))
                ' Low dominance thins gas amounts by 1-(1-d/1000)^2: d 500 keeps 75 percent.
                If baselifedominance < 1000 Then
                    dominancefactor = 1 - CSng(baselifedominance / 1000)
                    dominancefactor *= dominancefactor
                    dominancefactor = 1 - dominancefactor
                    tempnr = CInt(tempnr * dominancefactor)
                End If
                tempcount1 = 100
                If tempnr = -1 Then tempnr = 0
                If tempnr <= data2 And data2 > 0 Then
                    tempcount1 = 0
                    lowcount += 1
                    If tempnr <= 1 + data2 / 5 Then verylowcount += 1
                    If tempnr <= 1 + data2 / 30 Then extremelowcount += 1
                ElseIf tempnr <= data3 And data3 > 0 Then
                    tempcount1 = Helper_MinimalToGoodMod(data2, data3, tempnr)
                ElseIf tempnr >= data5 And data5 > 0 Then
                    tempcount1 = 0
                    toxiccount += 1
                    ' Toxic counts grow by doubling: an amount of 10 times column 5 counts toward
                    ' the 2, 4 and 8 tallies but not 16 or 32.
                    If tempnr >= data5 * 2 Then toxiccount2 += 1
                    If tempnr >= data5 * 4 Then toxiccount4 += 1
                    If tempnr >= data5 * 8 Then toxiccount8 += 1
                    If tempnr >= data5 * 16 Then toxiccount16 += 1
                    If tempnr >= data5 * 32 Then toxiccount32 += 1
                ElseIf tempnr >= data4 And data4 > 0 Then
                    tempcount1 = 100 - Helper_MinimalToGoodMod(data4, data5, tempnr)
                End If
                If atmosquality > tempcount1 Then atmosquality = tempcount1
                If data1 = 15 Then
                    ' Gas 15 sets predatorattribute by its amount against column 2. With 300,
                    ' amounts above 300 give 0, above 60 give 1, above 10 give 2, above 0 give 3,
                    ' and 0 gives 4.
                    If tempnr > data2 Then
                        predatorattribute = 0
                    ElseIf tempnr > data2 / 5 Then
                        predatorattribute = 1
                    ElseIf tempnr > data2 / 30 Then
                        predatorattribute = 2
                    ElseIf tempnr > 0 Then
                        predatorattribute = 3
                    Else
                        predatorattribute = 4
                    End If
                End If
            End If
        Next

        ' Converts to a 0 to 10 scale: 55 becomes 6. Each toxic gas removes a point from a
        ' floor of 4, and with no low gases the result moves halfway to 10.
        atmosquality = CInt(atmosquality / 10)
        If 4 > atmosquality Then atmosquality = 4
        If toxiccount < 0 Then toxiccount = 0
        atmosquality -= toxiccount
        If 0 > atmosquality Then atmosquality = 0
        If lowcount < 1 Then atmosquality += CInt((10 - atmosquality) / 2)

        plantpresent = 0
        ' plantpresent follows the worst shortage: extreme gives 3, very low 2 and low 1. Any
        ' toxic gas sets 4, and low dominance raises it to at least 3 below 90 and to 4 below 30.
        If extremelowcount > 0 Then
            plantpresent = 3
        ElseIf verylowcount > 0 Then
            plantpresent = 2
        ElseIf lowcount > 0 Then
            plantpresent = 1
        End If
        If plantpresent = 0 And toxiccount > 0 Then plantpresent = 1
        If toxiccount > 0 Then plantpresent = 4
        If baselifedominance < 90 And plantpresent < 3 Then plantpresent = 3
        If baselifedominance < 30 And plantpresent < 4 Then plantpresent = 4

        Dim storedwaterid, storedlandtier As Integer

        ' Rows 89 and 91 are read back from svid. A stored water id or tier above 1 adds 2 each,
        ' and animal levels of 3 and 4 add 1 and 2, capped at 4.
        storedwaterid = CInt(Val(game.Data.StringListObj(svid).GetData(0, 89, 2)))
        storedlandtier = CInt(Val(game.Data.StringListObj(svid).GetData(0, 91, 2)))
        If storedwaterid > 1 Then plantlevel += 2
        If storedlandtier > 1 Then plantlevel += 2
        If animallevel >= 3 Then plantlevel += 1
        If animallevel >= 4 Then plantlevel += 1
        If plantlevel > 4 Then plantlevel = 4
        If livingcount < 1 Then plantlevel = -1
        ' On worlds with life, a land multicellular level of 0 forces plant level 4, and level 1
        ' forces at least 3.
        If maxmulticell = 0 And plantlevel > -1 And plantlevel < 4 Then plantlevel = 4
        If maxmulticell = 1 And plantlevel > -1 And plantlevel < 3 Then plantlevel = 3

        Dim heavymetalcode As Integer
        Dim heavymetalmod As Single

        heavymetalcode = CInt(Val(game.Data.StringListObj(mapcode).GetData(0, 68, 2)))
        ' GetHeavyMetalMod scales the plant level, rounded up and capped at 4. Level 3 with a
        ' modifier of 1.2 gives Ceiling(3.6) = 4.
        heavymetalmod = GetHeavyMetalMod(heavymetalcode)
        If plantlevel > -1 Then plantlevel = CInt(Math.Ceiling(plantlevel * (heavymetalmod / 1)))
        If plantlevel > 4 Then plantlevel = 4

        Dim hazardlevel As Integer

        ' Example: dominance 100 and average temperature -40, with no toxic gases and plant and
        ' animal values below 4, give 3 + 1 = 4.
        hazardlevel = 0
        If plantpresent >= 4 Then hazardlevel += 1
        If animallevel >= 4 Then hazardlevel += DrawMod.RandyNumber.Next(1, 4)
        If toxiccount2 >= 1 Then hazardlevel += 1
        If toxiccount4 >= 1 Then hazardlevel += 1
        If toxiccount8 >= 1 Then hazardlevel += 1
        If toxiccount16 >= 1 Then hazardlevel += 1
        If toxiccount32 >= 1 Then hazardlevel += 1
        If baselifedominance <= 300 Then hazardlevel += 1
        If baselifedominance <= 200 Then hazardlevel += 1
        If baselifedominance <= 140 Then hazardlevel += 1
        If baselifedominance <= 90 Then hazardlevel += 1
        If baselifedominance <= 60 Then hazardlevel += 1
        If baselifedominance <= 25 Then hazardlevel += 1
        If averagetemp <= -30 Then hazardlevel += 1
        If averagetemp <= -50 Then hazardlevel += 1
        If averagetemp <= -70 Then hazardlevel += 1
        If averagetemp <= -90 Then hazardlevel += 1
        If averagetemp >= 50 Then hazardlevel += 1
        If averagetemp >= 70 Then hazardlevel += 1
        If averagetemp >= 90 Then hazardlevel += 1
        ' Capped at 10 first. Low dominance then sets floors of 6, 7 and 8, which the cap does
        ' not undo.
        If hazardlevel > 10 Then hazardlevel = 10
        If baselifedominance < 50 And hazardlevel < 6 Then hazardlevel = 6
        If baselifedominance < 25 And hazardlevel < 7 Then hazardlevel = 7
        If baselifedominance < 10 And hazardlevel < 8 Then hazardlevel = 8

        ' Map results go to column 2 of mapcode rows; rows 1, 3 and 4 are written again below with
        ' the same values.
        game.Data.StringListObj(mapcode).SetData(0, 1, 2, plantpresent, False)
        game.Data.StringListObj(mapcode).SetData(0, 3, 2, preyattribute, False)
        game.Data.StringListObj(mapcode).SetData(0, 4, 2, plantlevel, False)
        game.Data.StringListObj(mapcode).SetData(0, 76, 2, hazardlevel, False)
        game.Data.StringListObj(svid).SetData(0, 64, 2, vegetationscore, False)
        game.Data.StringListObj(svid).SetData(0, 65, 2, atmosquality, False)
        ' Row 66 flags whether any living form exists.
        If livingcount > 0 Then
            game.Data.StringListObj(svid).SetData(0, 66, 2, 1, False)
        Else
            game.Data.StringListObj(svid).SetData(0, 66, 2, 0, False)
        End If
        game.Data.StringListObj(svid).SetData(0, 67, 2, maxmulticell, False)
        game.Data.StringListObj(mapcode).SetData(0, 1, 2, plantpresent, False)
        game.Data.StringListObj(mapcode).SetData(0, 2, 2, animallevel, False)
        game.Data.StringListObj(mapcode).SetData(0, 3, 2, preyattribute, False)
        game.Data.StringListObj(mapcode).SetData(0, 4, 2, plantlevel, False)
        game.Data.StringListObj(mapcode).SetData(0, 5, 2, predatorattribute, False)
        game.Data.StringListObj(mapcode).SetData(0, 6, 2, biointensitycode, False)
        ' Row 67 was just set to maxmulticell, so map row 11 receives maxmulticell, not the
        ' biomass computed earlier.
        basebiomass = CInt(Val(game.Data.StringListObj(svid).GetData(0, 67, 2)))
        game.Data.StringListObj(mapcode).SetData(0, 11, 2, basebiomass, False)
        ' The giant and small flags go to map rows 44 to 46.
        game.Data.StringListObj(mapcode).SetData(0, 44, 2, landgiantflag, False)
        game.Data.StringListObj(mapcode).SetData(0, 45, 2, watergiantflag, False)
        game.Data.StringListObj(mapcode).SetData(0, 46, 2, smallflag, False)

        ' Plant level 0 keeps giantmod, and levels 1 to 3 keep 75, 50 or 25 percent; 4 or -1 clear
        ' it. So 160 at level 2 gives 80.
        If plantlevel = 0 Then
        ElseIf plantlevel = 1 Then
            giantmod = CInt(giantmod * 0.75)
        ElseIf plantlevel = 2 Then
            giantmod = CInt(giantmod * 0.5)
        ElseIf plantlevel = 3 Then
            giantmod = CInt(giantmod * 0.25)
        Else
            giantmod = 0
        End If
        ' Only water giants produce a giant modifier, reduced by a quarter for each plant
        ' level.
        If watergiantflag < 1 Then giantmod = 0
        game.Data.StringListObj(mapcode).SetData(0, 62, 2, giantmod, False)

        Dim parentid, parenttype, resemblancesize As Integer
        Dim resembletext, habitattext, chemtext1, chemtext2 As String

        ' Also describes the rows appended from hEffectCode, as every row in the list is
        ' visited.
        For i = 0 To game.Data.StringListObj(naturalresourcescode).Length
            ' Each form is read by its id through GetData: column 13 picks the role word, 18 the
            ' size, 15 the habitat, 3 the base, and 4 to 6 the land, water and tier rows.
            tempnr = CInt(Val(game.Data.StringListObj(naturalresourcescode).Data(i, 0)))
            tempcount2 = CInt(Val(game.Data.StringListObj(naturalresourcescode).GetData(0, tempnr, 13)))
            tempcount3 = CInt(Val(game.Data.StringListObj(naturalresourcescode).GetData(0, tempnr, 18)))
            tempvar = CInt(Val(game.Data.StringListObj(naturalresourcescode).GetData(0, tempnr, 15)))
            tempvar2 = CInt(Val(game.Data.StringListObj(naturalresourcescode).GetData(0, tempnr, 3)))
            tempvar3 = CInt(Val(game.Data.StringListObj(naturalresourcescode).GetData(0, tempnr, 4)))
            tempvar4 = CInt(Val(game.Data.StringListObj(naturalresourcescode).GetData(0, tempnr, 5)))
            tempvar5 = CInt(Val(game.Data.StringListObj(naturalresourcescode).GetData(0, tempnr, 6)))
            parentid = CInt(Val(game.Data.StringListObj(naturalresourcescode).GetData(0, tempnr, 2)))
            parenttype = CInt(Val(game.Data.StringListObj(naturalresourcescode).GetData(0, parentid, 2)))
            descriptpart = game.Data.StringListObj(naturalresourcescode).GetData(0, tempnr, 1)
            resembletext = game.Data.StringListObj(actionleftcode).GetData(0, tempvar2, 1)
            resemblancesize = CInt(Val(game.Data.StringListObj(actionleftcode).GetData(0, tempvar2, 5)))
            habitattext = game.Data.StringListObj(lifeformcode).GetData(0, tempvar3, 1)
            chemtext1 = game.Data.StringListObj(atmoscode).GetData(0, tempvar4, 1)
            chemtext2 = game.Data.StringListObj(biocode).GetData(0, tempvar5, 1)

            descriptpart = CheckCapitalize(descriptpart, 1, 0, 0)
            ' The sentence starts with "A" followed by "n aquatic " or " land dwelling ", giving
            ' "An aquatic" or "A land dwelling".
            descript = "A"
            If tempvar = 1 Then
                descript += "n aquatic "
            Else
                descript += " land dwelling "
            End If
            ' Size words: 0 is microbiological, 1 single celled, below 10 miniscule and below 300
            ' small. Below 1000 is sizeable with the one-metre note, below 2000 plain sizeable,
            ' below 10000 large, and above that very large.
            If tempcount3 = 0 Then
                descript += "microbiological "
            ElseIf tempcount3 = 1 Then
                descript += "single celled "
            ElseIf tempcount3 < 10 Then
                descript += "miniscule "
            ElseIf tempcount3 < 300 Then
                descript += "small "
            ElseIf tempcount3 < 1000 Then
                descript += "sizeable (almost 1 meter long) "
            ElseIf tempcount3 < 2000 Then
                descript += "sizeable "
            ElseIf tempcount3 < 10000 Then
                descript += "large "
            Else
                descript += "very large "
            End If
            ' Shown in whole metres: 2500 gives CInt(2.5) = 2 under banker's rounding.
            If tempcount3 > 1000 Then descript = descript & "(" & CInt(tempcount3 / 1000).ToString & "m) "
            ' Level 1 is a plant, 2 a herbivore, 3 a carnivore and higher a top predator. Level 0
            ' adds no role word.
            If tempcount2 = 1 Then
                descript += "plant. "
            ElseIf tempcount2 = 2 Then
                descript += " herbivore. "
            ElseIf tempcount2 = 3 Then
                descript += " carnivore. "
            ElseIf tempcount2 > 3 Then
                descript += " top predator. "
            End If
            ' Only sizes above 1 name the base form they resemble.
            If tempcount3 > 1 Then descript = descript & "It resembles a " & LCase(resembletext) & ". "

            ' The chemistry pairs the water form's name with the biocode row named by column 6,
            ' and the habitat is the land form's name, all lower-cased.
            descript = descript & "Its chemistry is " & LCase(chemtext1) & "-" & LCase(chemtext2) & " and it is " & LCase(habitattext) & "."
            ' The finished sentence is stored in column 19 of the form's row.
            game.Data.StringListObj(naturalresourcescode).SetData(0, tempnr, 19, descript, False)
        Next

    End Sub

End Class
