' Builds one of several report pages about a generated planet: the page is cleared with
' IO_AddClear, then text, pictures and map labels are added through the IO_ helpers. pageNr picks
' the page (3010, 3060, 3900, 4900, 5900 or 6000). ExecMakeCustomRandomPage first resolves every
' string list it may need from libname and datalib and reads the planet, star and environment
' scalars once. It then runs the one block whose pageNr matches; any other pageNr leaves the
' cleared page empty. Data moves from string lists and map hexes into local counters and
' percentages, and from there into positioned text. Page 6000 can write 0 back into the
' environment list's sentient cell, and later calls read that cell.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Entry point for the report pages. libname supplies most string lists, including the planet,
    ''' star, lifeform, compound and history lists. datalib supplies the zone, zone population,
    ''' regime, environment and ruler lists, and page 6000 also searches it for the "Zones" hex
    ''' variable. pageNr chooses the block to render. Every block uses locals prepared above it, so
    ''' a new page should read those locals instead of querying again.
    ''' </summary>
    Sub ExecMakeCustomRandomPage(ByVal libname As String, datalib As String, pageNr As Integer, dat4 As Integer, datastring As String)
        ' Map extents act as inclusive upper bounds in every hex loop below. A map therefore
        ' covers (MapWidth + 1) * (MapHeight + 1) hexes: for MapWidth 49 and MapHeight 49 that is
        ' 2500.
        Dim mapWidth As Integer = game.Data.MapObj(0).MapWidth
        Dim mapHeight As Integer
        mapHeight = game.Data.MapObj(0).MapHeight
        Dim hx As Integer
        Dim hy As Integer

        ' Each id goes through CheckStringlistID with a library name and a fixed number, and
        ' GetStringListByID turns the result into the index used with game.Data.StringListObj. All
        ' lookups happen up front, even for lists a page never reads, so each page block can
        ' assume its list index is already set.
        Dim traitListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 109, 0, 0))
        Dim techListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 110, 0, 0))
        Dim ageListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 112, 0, 0))
        Dim list100Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 100, 0, 0))
        Dim list101Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 101, 0, 0))
        Dim compoundListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 102, 0, 0))
        Dim list103Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 103, 0, 0))
        Dim lifeformListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 104, 0, 0))
        Dim list105Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 105, 0, 0))
        Dim list106Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 106, 0, 0))
        Dim indigenousListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 111, 0, 0))
        Dim speciesTypeListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 113, 0, 0))
        Dim compoundNameListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 114, 0, 0))
        Dim list117Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 117, 0, 0))
        Dim list118Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 118, 0, 0))
        Dim list119Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 119, 0, 0))
        Dim list120Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 120, 0, 0))
        Dim list121Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 121, 0, 0))
        Dim list122Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 122, 0, 0))
        Dim planetListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 86, 0, 0))
        Dim seasonListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 91, 0, 0))
        ' From here through rulerListId the lists come from datalib, not libname. Swapping the two
        ' libraries would point the zone, regime, environment and ruler reads at other lists.
        Dim zoneListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 123, 0, 0))
        Dim zonePopListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 160, 0, 0))
        Dim regimeListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 143, 0, 0))
        Dim list148Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 148, 0, 0))
        Dim list144Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 144, 0, 0))
        Dim environmentListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 156, 0, 0))
        Dim rulerListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 306, 0, 0))
        ' Some numbers resolve twice under different names: 103 feeds both list103Id and
        ' mutationListId, 104 feeds lifeformListId and list104Id, and 134 feeds list134Id and
        ' warHistoryListId. The page blocks read mutationListId, lifeformListId and
        ' warHistoryListId, so follow those names when tracing data.
        Dim list133Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 133, 0, 0))
        Dim list134Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 134, 0, 0))
        Dim zoneStatsListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 132, 0, 0))
        Dim mutationListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 103, 0, 0))
        Dim list104Id As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 104, 0, 0))
        Dim starListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 90, 0, 0))
        Dim historyListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 131, 0, 0))
        Dim warHistoryListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libname, 134, 0, 0))

        ' Environment scalars are read with GetData(0, key, 2) using fixed keys, then passed
        ' through Val and CInt, so a blank or non-numeric cell becomes 0. Several pages treat 0 as
        ' a real category, such as the "None" hazard word, so a blank cell and a stored zero
        ' display the same way.
        Dim atmosHazard As Integer = CInt(Val(game.Data.StringListObj(environmentListId).GetData(0, 1, 2)))
        Dim xenoHazard As Integer = CInt(Val(game.Data.StringListObj(environmentListId).GetData(0, 2, 2)))
        Dim farmingHazard As Integer = CInt(Val(game.Data.StringListObj(environmentListId).GetData(0, 3, 2)))
        Dim nutrition As Integer = CInt(Val(game.Data.StringListObj(environmentListId).GetData(0, 4, 2)))
        Dim hazardExposure As Integer = CInt(Val(game.Data.StringListObj(environmentListId).GetData(0, 76, 2)))
        Dim vegetation As Integer = CInt(Val(game.Data.StringListObj(environmentListId).GetData(0, 11, 2)))
        ' Planet scalars come from planetListId the same way. Some keys are read twice under
        ' different names: key 18 feeds planetValue18 and planetAge, key 21 feeds airPressure and
        ' planetValue21, and key 52 feeds irradiance and surfaceTemp. Changing one key means
        ' checking its twin.
        Dim geoDeadYears As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 19, 2)))
        Dim planetValue18 As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 18, 2)))
        Dim airPressure As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 21, 2)))
        Dim rainfall As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 54, 2)))
        Dim temperature As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 14, 2)))
        Dim irradiance As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 52, 2)))
        Dim heavyElements As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 15, 2)))
        Dim planetValue71 As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 71, 2)))
        ' planetName is the one planet value kept as text without Val, because pages 4900 and 5900
        ' splice it into sentences.
        Dim planetName As String = game.Data.StringListObj(planetListId).GetData(0, 72, 2)
        ' The three years feed the history pages. Page 4900 prints warYear - colonizedYear as the
        ' years colonists kept arriving, and page 5900 prints currentYear - warYear as the years
        ' since the war began. With colonizedYear 100 and warYear 220, the first prints 120.
        Dim colonizedYear As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 68, 2)))
        Dim warYear As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 69, 2)))
        Dim currentYear As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 70, 2)))
        Dim planetValue64 As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 64, 2)))
        Dim planetValue66 As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 66, 2)))
        Dim planetValue65 As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 65, 2)))
        Dim evolutionStage As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 26, 2)))
        ' starType comes from the planet list and is used as the key into starListId for class,
        ' adjective, size, habitable bounds and the RGB columns 10 to 12. Every star property
        ' therefore follows from this one planet value.
        Dim starType As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 1, 2)))
        Dim eccentricity As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 11, 2)))
        Dim orbitTime As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 10, 2)))
        Dim starClass As String = game.Data.StringListObj(starListId).GetData(0, starType, 2)
        Dim starAdjective As String = game.Data.StringListObj(starListId).GetData(0, starType, 5)
        Dim starSize As Integer = CInt(Val(game.Data.StringListObj(starListId).GetData(0, starType, 3)))
        ' habitableInner and habitableOuter bracket orbitDistance when the orbit drawing is scaled
        ' on pages 3010 and 6000.
        Dim habitableInner As Integer = CInt(Val(game.Data.StringListObj(starListId).GetData(0, starType, 7)))
        Dim habitableOuter As Integer = CInt(Val(game.Data.StringListObj(starListId).GetData(0, starType, 8)))
        Dim orbitDistance As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 7, 2)))
        Dim surfaceTemp As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 52, 2)))
        Dim tilt As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 13, 2)))
        Dim radius As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 48, 2)))
        Dim spin As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 12, 2)))
        Dim gravity As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 17, 2)))
        Dim popCount As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 62, 2)))
        Dim planetAge As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 18, 2)))
        Dim mountainTypeA As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 44, 2)))
        Dim mountainTypeB As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 45, 2)))
        Dim planetValue21 As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 21, 2)))
        Dim windSpeed As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 53, 2)))
        Dim highestMountain As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 39, 2)))
        Dim deepestSeafloor As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 40, 2)))
        Dim dayLength As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 42, 2)))
        ' A noSurfaceWater value above 0 makes the terrain counts skip sea hexes, and it forces
        ' the displayed ocean percentage to 0 on pages 3060 and 6000.
        Dim noSurfaceWater As Integer = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 84, 2)))
        ' The page is cleared before any block adds content, so each call builds a fresh page.
        IO_AddClear()

        ' All working locals are declared here and shared by the page blocks. Only boxY, boxHeight
        ' and the three zone population totals start at an explicit 0. Page 3900 relies on the
        ' boxY and boxHeight zeros when no compound bar is drawn.
        Dim str As String
        Dim nameText As String = Nothing
        Dim designation As String = Nothing
        Dim change As Single
        Dim picWidth As Integer
        Dim picHeight As Integer
        Dim red As Integer
        Dim green As Integer
        Dim blue As Integer
        Dim starColor As System.Drawing.Color
        Dim starWidth As Integer
        Dim starHeight As Integer
        Dim innerOrbitWidth As Integer
        Dim textX As Integer
        Dim textY As Integer
        Dim offsetX As Integer
        Dim offsetY As Integer
        Dim posX As Integer
        Dim posY As Integer
        Dim tileNr As Integer
        Dim mountainCount As Integer
        Dim plainsCount As Integer
        Dim seaCount As Integer
        Dim hexTotal As Integer
        Dim mountainPct As Integer
        Dim plainsPct As Integer
        Dim oceanPct As Integer
        Dim cloudGap As Integer
        Dim tooltip As String
        Dim seasonIdx As Integer
        Dim seasonName As String
        Dim arcticTemp As Integer
        Dim tropicTemp As Integer
        Dim antarcticTemp As Integer
        Dim compounds As SimpleList
        Dim candidates As SimpleList
        Dim speciesTypes As SimpleList
        Dim idx As Integer
        Dim barIndex As Integer
        Dim compoundId As Integer
        Dim ppm As Integer
        Dim barHeight As Integer
        Dim boxX As Integer
        Dim boxY As Integer = 0
        Dim boxWidth As Integer
        Dim boxHeight As Integer = 0
        Dim salinity As Integer
        Dim featureId As Integer
        Dim waterMetal As Integer
        Dim soilMetal As Integer
        Dim rainPh As Integer
        Dim seaPh As Integer
        Dim compactLayout As Boolean
        Dim maxEvolution As Integer
        Dim lifeformKey As Integer
        Dim speciesTypeId As Integer
        Dim evolutionLevel As Integer
        Dim indigenous As Integer
        Dim mutationCount As Integer
        Dim mutationIdx As Integer
        Dim topId As Integer
        Dim topWeight As Integer
        Dim lifeformType As Integer
        Dim originId As Integer
        Dim mammalCount As Integer
        Dim traitId As Integer
        Dim techId As Integer
        Dim ageId As Integer
        Dim stageValue As Integer
        Dim speciesTypeName As String
        Dim traitName As String
        Dim techName As String
        Dim ageName As String
        Dim sentientSpeciesId As Integer
        Dim sentientLifeformId As Integer
        Dim descHeight As Integer
        Dim servicesShare As Integer
        Dim agricultureShare As Integer
        Dim miningShare As Integer
        Dim populationTotal As Integer
        Dim zonesPopulated As Integer
        Dim zoneServices As Integer
        Dim zoneAgriculture As Integer
        Dim zoneMining As Integer
        Dim colX As Integer
        Dim colY As Integer
        Dim colWidth As Integer
        Dim tableHeight As Integer
        Dim zoneId As Integer
        Dim zoneScavengers As Integer
        Dim zoneHunters As Integer
        Dim zoneRaiders As Integer
        Dim zoneFarmers As Integer
        Dim zoneSurvivors As Integer
        Dim scavengers As Integer
        Dim hunters As Integer
        Dim raiders As Integer
        Dim farmers As Integer
        Dim survivorCount As Integer
        Dim groupTotal As Integer
        Dim warDeaths As Integer
        Dim starvationDeaths As Integer
        Dim breachDeaths As Integer
        Dim radiationDeaths As Integer
        Dim earlyDeathTotal As Integer
        Dim spareCounter As Integer
        Dim lateWarDeaths As Integer
        Dim lateStarvationDeaths As Integer
        Dim lateBreachDeaths As Integer
        Dim lateRadiationDeaths As Integer
        Dim lateDeathTotal As Integer
        Dim warDeathsAbs As Integer
        Dim starvationDeathsAbs As Integer
        Dim breachDeathsAbs As Integer
        Dim radiationDeathsAbs As Integer
        Dim lateWarDeathsAbs As Integer
        Dim lateStarvationDeathsAbs As Integer
        Dim lateBreachDeathsAbs As Integer
        Dim lateRadiationDeathsAbs As Integer
        Dim popValue As Integer
        Dim popCounted As Integer = 0
        Dim workerCounted As Integer = 0
        Dim freefolkCounted As Integer = 0
        Dim mainCause As Integer
        Dim secondCause As Integer
        Dim survivors As Integer
        Dim regimeHexCount As Integer()
        Dim doneRegime As Boolean()
        Dim scope As Integer
        Dim regimeId As Integer
        Dim regimeNr As Integer
        Dim majorRegimes As Integer
        Dim minorRegimes As Integer
        Dim alienRegimes As Integer
        Dim sentientPresent As Integer
        Dim zoneMatrix As AIMatrix
        Dim zoneLibVar As Integer
        Dim locNr As Integer
        Dim locId As Integer

        ' Page 3010: orbit, star, planet size and a basic stats table. The pageNr tests are
        ' separate If blocks, not ElseIf, but the numbers differ, so at most one block runs.
        If pageNr = 3010 Then
            'random planet with star etc.
            str = "A planet in a "
            ' Eccentricity takes the first wording whose bound it is under: 2 gives "perfect", 5
            ' gives "almost perfect", 20 gives "slightly eccentric", and 30 or more gives
            ' "eccentric".
            If eccentricity < 3 Then
                str &= "perfect "
            ElseIf eccentricity < 8 Then
                str &= "almost perfect "
            ElseIf eccentricity < 30 Then
                str &= "slightly eccentric "
            Else
                str &= "eccentric "
            End If
            ' Orbit time uses ranges below 7 but exact matches for 8, 10 and 12. Any other value
            ' from 7 up, such as 7, 9 or 11, falls through to the "extremely slow" wording.
            If orbitTime < 3 Then
                str &= "and fast orbit "
            ElseIf orbitTime < 5 Then
                str &= "and slightly fast orbit "
            ElseIf orbitTime < 7 Then
                str &= "orbit "
            ElseIf orbitTime = 8 Then
                str &= "and quite a slow orbit "
            ElseIf orbitTime = 10 Then
                str &= "and slow orbit "
            ElseIf orbitTime = 12 Then
                str &= "and very slow orbit "
            Else
                str &= "and extremely slow orbit "
            End If
            str = str & "around a " & starAdjective & " " & starClass & " star."
            ' The lead sentence goes at y 10 with width 800, the top slot the other pages also use
            ' for their opening text.
            IO_AddText(str, 0, 10, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            'draw shadow orbit
            picWidth = 966
            picHeight = 78
            ' change places the orbit inside the habitable band as a fraction: 0 at habitableInner
            ' and 1 at habitableOuter. The VB / operator works in floating point, so orbitDistance
            ' 150 with bounds 100 and 200 gives 0.5. The chain below snaps this fraction to a
            ' scale step. The step is reused for the orbit width and to place the small planet.
            change = (orbitDistance - habitableInner) / (habitableOuter - habitableInner)
            ' The steps are 0.2 below -0.5, then 0.3, 0.4, 0.5, 0.6 and 0.7, and 0.8 from 1.5
            ' upward. If the two habitable bounds are equal, the division gives an infinity or NaN
            ' rather than an error. NaN fails every comparison and lands on 0.8.
            If change < -0.5 Then
                change = 0.2
            ElseIf change < 0 Then
                change = 0.3
            ElseIf change < 0.33 Then
                change = 0.4
            ElseIf change < 0.66 Then
                change = 0.5
            ElseIf change < 1 Then
                change = 0.6
            ElseIf change < 1.5 Then
                change = 0.7
            Else
                change = 0.8
            End If
            ' The base width 966 is scaled by the step, so step 0.5 gives 483. The orbit is
            ' centred on x 415 at 415 - CInt(241.5). CInt rounds halves to even, so this is 242,
            ' and the left edge lands at 173.
            picWidth = CInt(picWidth * change)
            ' orbit1 is added before the star and orbit2, with the same rectangle, after it, so
            ' the star is layered between the two orbit images. Keep that order when editing.
            IO_AddTemporaryPic(415 - CInt(picWidth / 2), 160, picWidth, picHeight, "shadow/random/orbit1.png", Color.White, 0)
            'draw star
            red = CInt(Val(game.Data.StringListObj(starListId).GetData(0, starType, 10)))
            green = CInt(Val(game.Data.StringListObj(starListId).GetData(0, starType, 11)))
            blue = CInt(Val(game.Data.StringListObj(starListId).GetData(0, starType, 12)))
            ' The star's tint comes from columns 10, 11 and 12 of its star row, with full alpha. A
            ' component outside 0 to 255 makes Color.FromArgb throw.
            starColor = System.Drawing.Color.FromArgb(255, red, green, blue)
            ' Star diameter grows with the square root of starSize: 100 draws 200 pixels, 25 draws
            ' 100 and 400 draws 400. The star is centred on x 400 and y 200.
            starWidth = CInt(200 * Math.Sqrt(starSize / 100))
            starHeight = CInt(200 * Math.Sqrt(starSize / 100))
            IO_AddTemporaryPic(400 - CInt(starWidth / 2), 300 - CInt(starHeight / 2) - 100, starWidth, starHeight, "shadow/random/star.png", starColor, 0)
            'draw shadow orbit2
            IO_AddTemporaryPic(415 - CInt(picWidth / 2), 160, picWidth, picHeight, "shadow/random/orbit2.png", Color.White, 0)
            'draw_orbit3
            innerOrbitWidth = CInt(picWidth * 0.8)
            ' The third orbit image is 80% of the scaled width and sits higher, at y 60. A width
            ' of 483 gives 386.
            IO_AddTemporaryPic(415 - CInt(innerOrbitWidth / 2), 60, innerOrbitWidth, picHeight, "shadow/random/orbit3.png", Color.White, 0)
            'text module: orbit distance
            str = Math.Round(orbitDistance / 100, 2).ToString & " AU"
            ' orbitDistance is divided by 100 for AU, so 150 prints "1.5 AU". The label sits a
            ' quarter of the inner orbit width right of x 415, less 20.
            IO_AddText(str, 415 + CInt(innerOrbitWidth / 4) - 20, 60, 800, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            'draw planet on its orbit
            starWidth = CInt(radius / 100)
            starHeight = starWidth
            ' x counts back from the orbit's right edge by 128 times the step, so the planet moves
            ' along the orbit as change varies. With picWidth 483, step 0.5 and size 64, x = 403 +
            ' 242 - 64 - 32 = 549.
            IO_AddTemporaryPic(403 + CInt(picWidth / 2) - CInt(128 * change) - CInt(starWidth / 2), 300 - CInt(starHeight / 2) - 100, starWidth, starHeight, "shadow/random/planet2.png", Color.White, 0)
            'draw planet
            picWidth = CInt((radius + 500) / 15)
            If picWidth > 600 Then picWidth = 600
            picHeight = picWidth
            IO_AddTemporaryPic(500 - CInt(picWidth / 2), 600 - CInt(picHeight / 2) - 100, picWidth, picHeight, "shadow/random/planet.png", Color.White, tilt)
            ' The tilt label's y is 120 above the big planet's top edge, but never less than 250,
            ' and both coordinates then shift with tilt. For picHeight 460 and tilt 23: textY =
            ' 250 + CInt(12.27) = 262 and textX = 450 + 69 = 519.
            textX = 450
            textY = Math.Max(370, 600 - CInt(picHeight / 2)) - 120
            textX += (tilt * 3)
            textY += CInt(16 * (tilt / 30))
            'text module: axial tilt
            str = "Tilt: " & tilt.ToString & "°"
            IO_AddText(str, textX, textY, 400, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

            'text module: radius
            str = "Radius:" & vbCrLf & radius.ToString & "km"
            ' The radius label sits right of the planet at 500 + picWidth / 3 + 20, capped at 700.
            ' picWidth 460 gives 673, drawn 40 pixels below the tilt label.
            textX = Math.Min((500 + CInt(picWidth / 3) + 20), 700)
            IO_AddText(str, textX, textY + 40, 400, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            textX = Math.Min(textX + CInt(picWidth / 1.66) + 20, 740)
            textY = 560
            ' The spin label's x is taken from the planet width again, 20 pixels right of the
            ' radius label and capped at 700. Its y is 560 plus the tilt.
            textX = Math.Min((500 + CInt(picWidth / 3) + 40), 700)
            textY += tilt
            'text module: spin speed
            str = "Spin: " & vbCrLf & CInt(24 * (spin / 100)).ToString & " hours"
            IO_AddText(str, textX, textY, 400, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

            'text module: second table
            picWidth = 343
            picHeight = 200
            ' The table background is followed by a 36-pixel strip cut from the same image at
            ' source y 14. The strip is placed 9 pixels above the background's bottom, extending
            ' the table down to cover the sixth row at y 598.
            IO_AddTemporaryPic(-20, 400, picWidth, picHeight, "shadow/random/tabular1b.png", Color.White, 0)
            IO_AddTemporaryPicRect(New Rectangle(0, 14, picWidth, 36), -20, 400 + picHeight - 9, picWidth, 36, "shadow/random/tabular1b.png", Color.White, 0, "", -1, "", -1)
            'header
            IO_AddText("Gravity", 0, 418, 302, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Temperature", 0, 454, 338, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Sol.Irradiance", 0, 490, 338, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Planet age", 0, 526, 338, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Map size", 0, 562, 338, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Heavy elements", 0, 598, 338, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            'text cells
            textX = 162
            ' Values start at y 412 in column x 162 with the same 36-pixel spacing as the labels
            ' from y 418, so each value sits slightly higher, on its label's row.
            textY = 412
            ' Gravity is divided by 100 for g, so 98 prints 0.98g. Planet age is divided by 1000
            ' for billions, so 4500 prints 4.5 bil.
            str = Math.Round(gravity / 100, 2).ToString & "g"
            IO_AddText(str, textX, textY, 200, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            str = temperature.ToString & "°C"
            IO_AddText(str, textX, textY + 36, 200, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            str = irradiance.ToString & " W/m²"
            IO_AddText(str, textX, textY + 72, 200, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            str = Math.Round(planetAge / 1000, 1).ToString & " bil."
            IO_AddText(str, textX, textY + 108, 200, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            ' Map size is read from the map object, so it shows MapWidth and MapHeight themselves,
            ' not the inclusive hex counts used by the loops.
            str = game.Data.MapObj(0).MapWidth.ToString & "x" & game.Data.MapObj(0).MapHeight.ToString
            IO_AddText(str, textX, textY + 144, 200, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            str = heavyElements.ToString & "%"
            IO_AddText(str, textX, textY + 180, 200, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
        End If

        ' Page 3060: terrain split as ten tiles, water and atmosphere summary, rain clouds, wind
        ' bar and the season temperature table.
        If pageNr = 3060 Then
            'random planet with mountains and stuff
            mountainCount = 0
            plainsCount = 0
            seaCount = 0
            ' hexTotal counts every hex under the inclusive loop bounds and is the denominator for
            ' the three terrain percentages.
            hexTotal = (mapWidth + 1) * (mapHeight + 1)
            For hx = 0 To mapWidth
                For hy = 0 To mapHeight
                    ' Each hex goes into the first bucket it matches. The order is: either
                    ' mountain type from the planet list, landscape types 16 to 18, 25, 26 or 29,
                    ' then any sea type, then plains. A sea hex is counted only when
                    ' noSurfaceWater is below 1. Otherwise it lands in no bucket here, and the
                    ' plains remainder below absorbs it.
                    If game.Data.MapObj(0).HexObj(hx, hy).LandscapeType = mountainTypeA Then
                        mountainCount += 1 'mountain
                    ElseIf game.Data.MapObj(0).HexObj(hx, hy).LandscapeType = mountainTypeB Then
                        mountainCount += 1 'mountain
                    ElseIf (game.Data.MapObj(0).HexObj(hx, hy).LandscapeType >= 16) And (game.Data.MapObj(0).HexObj(hx, hy).LandscapeType <= 18) Then
                        mountainCount += 1
                    ElseIf (game.Data.MapObj(0).HexObj(hx, hy).LandscapeType = 25) Or (game.Data.MapObj(0).HexObj(hx, hy).LandscapeType = 26) Then
                        mountainCount += 1 'hills for now
                    ElseIf game.Data.MapObj(0).HexObj(hx, hy).LandscapeType = 29 Then
                        mountainCount += 1
                    ElseIf game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(hx, hy).LandscapeType).IsSea Then
                        If noSurfaceWater < 1 Then seaCount += 1
                    Else
                        plainsCount += 1
                    End If
                Next
            Next
            ' Counts become whole percentages of all hexes. Plains is then recomputed as the
            ' remainder, so the three add to 100. With 2500 hexes, 300 mountain and 1000 sea give
            ' 12%, 40% and 48%.
            mountainCount = CInt((mountainCount * 100) / hexTotal)
            plainsCount = CInt((plainsCount * 100) / hexTotal)
            seaCount = CInt((seaCount * 100) / hexTotal)
            plainsCount = 100 - (mountainCount + seaCount)
            mountainPct = mountainCount
            plainsPct = plainsCount
            oceanPct = seaCount
            ' The ocean percentage used in the text is forced to 0 when there is no surface water,
            ' which also selects the desert sentence below.
            If noSurfaceWater > 0 Then oceanPct = 0
            ' Shares from 2% to 9% are lifted to 10 so they still get one of the ten tiles. For
            ' example, 5% mountain becomes one tile, while 0% or 1% rounds to none.
            If mountainCount > 1 And mountainCount < 10 Then
                mountainCount = 10
            End If
            If seaCount > 1 And seaCount < 10 Then
                seaCount = 10
            End If
            ' Percentages become tile counts out of 10. CInt rounds halves to even, so 25% gives 2
            ' tiles and 35% gives 4. 12% mountain and 40% sea give 1 and 4, leaving 5 plains
            ' tiles.
            mountainCount = CInt(mountainCount / 10)
            seaCount = CInt(seaCount / 10)
            plainsCount = 10 - (mountainCount + seaCount)
            ' If mountains and sea fill all ten tiles, one tile goes back to plains and is taken
            ' from sea. For example, 55% and 45% round to 6 and 4, so plains becomes 1 and sea 3.
            If plainsCount = 0 Then
                plainsCount = 1
                seaCount = 10 - (plainsCount + mountainCount)
            End If
            '10 boxes
            picWidth = 75
            picHeight = 300
            ' Tiles run left to right, 75 pixels each: mountains first, then plains, then sea. The
            ' last mountain tile uses the "mountain2b" picture. The last plains tile uses "flat2b"
            ' only when sea tiles follow.
            For tileNr = 1 To 10
                posX = (tileNr - 1) * 75
                posY = 140
                If mountainCount >= tileNr Then
                    If mountainCount = tileNr Then
                        IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/mountain2b.png", Color.White, 0)
                    Else
                        IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/mountain1b.png", Color.White, 0)
                    End If
                ElseIf mountainCount + plainsCount >= tileNr Then
                    If (mountainCount + plainsCount = tileNr) And (seaCount > 0) Then
                        IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/flat2b.png", Color.White, 0)
                    Else
                        IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/flat1b.png", Color.White, 0)
                    End If
                Else
                    IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/sea1b.png", Color.White, 0)
                End If
            Next

            'texts
            posX = 10
            ' Labels follow the tile bands. The mountain label goes at x 10. The plains label goes
            ' after the mountain tiles, but never left of 300 or right of 450. The oceans label
            ' always goes at x 600. A band with no tiles gets no label.
            posY = 370
            If mountainCount > 0 Then
                str = "Mountainous: " & mountainPct.ToString & "%"
                IO_AddText(str, posX, posY, 320, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                posX = posX + (mountainCount * 75)
                If posX > 450 Then posX = 450
            End If
            If plainsCount > 0 Then
                If posX < 300 Then posX = 300
                str = "Plains: " & plainsPct.ToString & "%"
                IO_AddText(str, posX, posY, 320, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                posX = posX + (plainsCount * 75)
            End If
            If seaCount > 0 Then
                str = "Oceans: " & oceanPct.ToString & "%"
                posX = 600
                IO_AddText(str, posX, posY, 320, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            End If

            ' The water wording uses oceanPct, so the forced 0 for no surface water always gives
            ' the desert sentence. 30% gives "slightly arid", and 80% or more gives "oceanic".
            If oceanPct < 1 Then
                str = "A desert planet, without surface water."
            ElseIf oceanPct < 10 Then
                str = "A very dry planet with minimal surface water."
            ElseIf oceanPct < 25 Then
                str = "An arid planet with minimal surface water."
            ElseIf oceanPct < 45 Then
                str = "A slightly arid planet with relatively modest oceans."
            ElseIf oceanPct < 80 Then
                str = "A wet planet with large oceans."
            Else
                str = "An oceanic planet with huge oceans."
            End If
            str = str & " "
            ' Air pressure bands break at 175, 400, 700, 1300 and 2000, so 1013 reads as
            ' earth-comparable. The raw mbar value is appended in brackets afterwards.
            If airPressure < 175 Then
                str = str & "The planet will barely have an atmosphere, if at all."
            ElseIf airPressure < 400 Then
                str = str & "The planet will have a thin atmosphere."
            ElseIf airPressure < 700 Then
                str = str & "The planet will have a real, but modest, atmosphere."
            ElseIf airPressure < 1300 Then
                str = str & "The planet will have an earth-comparable atmosphere."
            ElseIf airPressure < 2000 Then
                str = str & "The planet will have a heavy atmosphere."
            Else
                str = str & "The planet has have a very heavy atmosphere."
            End If
            str = str & "(" & airPressure.ToString & "mbar)"
            str = str & " "
            ' Seafloor depth is mentioned only when oceanPct is at least 1. Otherwise only the
            ' highest mountain is given.
            If oceanPct < 1 Then
                str = str & "The highest mountain on this waterless planet stands tall at " & highestMountain.ToString & "m. "
            Else
                str = str & "The highest mountain reaches to " & highestMountain.ToString & "m, while the deepest seafloor is at " & deepestSeafloor.ToString & "m. "
            End If
            ' A positive geoDeadYears is reported as millions of years without geological
            ' activity. 0 or less reads as still active.
            If geoDeadYears > 0 Then
                str = str & "The planet has been geologically dead for " & geoDeadYears.ToString & " million years. "
            Else
                str = str & "The planet is still geologically active. "
            End If
            IO_AddText(str, 0, 10, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            'clouds and rainfall
            posX = 250 + RandyNumber.Next(0, 100)
            posY = 180
            picWidth = 100
            picHeight = 75
            ' Cloud placement changes on each render. The centre x is 250 plus RandyNumber.Next(0,
            ' 100), and the spacing is 60 plus RandyNumber.Next(0, 75). Two renders of the same
            ' planet can therefore differ in layout.
            cloudGap = 60 + RandyNumber.Next(0, 75)
            ' Rainfall picks both the number of clouds and their pictures. Under 10 draws none,
            ' under 200 draws one, under 800 draws two, and from 800 up draws three, with the
            ' cloud pictures changing as rainfall rises. For 1000 the pictures are cloud2, cloud2
            ' and cloud3 at centre - gap, centre and centre + gap.
            If rainfall >= 10 Then
                If rainfall < 50 Then 'rain a bit
                    IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/cloud4.png", Color.White, 0)
                ElseIf rainfall < 200 Then
                    IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/cloud3.png", Color.White, 0)
                ElseIf rainfall < 500 Then
                    IO_AddTemporaryPic(posX - cloudGap, posY, picWidth, picHeight, "shadow/random/cloud3.png", Color.White, 0)
                    IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/cloud3.png", Color.White, 0)
                ElseIf rainfall < 800 Then
                    IO_AddTemporaryPic(posX - cloudGap, posY, picWidth, picHeight, "shadow/random/cloud2.png", Color.White, 0)
                    IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/cloud3.png", Color.White, 0)
                ElseIf rainfall < 1200 Then
                    IO_AddTemporaryPic(posX - cloudGap, posY, picWidth, picHeight, "shadow/random/cloud2.png", Color.White, 0)
                    IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/cloud2.png", Color.White, 0)
                    IO_AddTemporaryPic(posX + cloudGap, posY, picWidth, picHeight, "shadow/random/cloud3.png", Color.White, 0)
                ElseIf rainfall < 1700 Then
                    IO_AddTemporaryPic(posX - cloudGap, posY, picWidth, picHeight, "shadow/random/cloud1.png", Color.White, 0)
                    IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/cloud2.png", Color.White, 0)
                    IO_AddTemporaryPic(posX + cloudGap, posY, picWidth, picHeight, "shadow/random/cloud2.png", Color.White, 0)
                ElseIf rainfall < 2500 Then
                    IO_AddTemporaryPic(posX - cloudGap, posY, picWidth, picHeight, "shadow/random/cloud1.png", Color.White, 0)
                    IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/cloud1.png", Color.White, 0)
                    IO_AddTemporaryPic(posX + cloudGap, posY, picWidth, picHeight, "shadow/random/cloud2.png", Color.White, 0)
                Else
                    IO_AddTemporaryPic(posX - cloudGap, posY, picWidth, picHeight, "shadow/random/cloud1.png", Color.White, 0)
                    IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/cloud1.png", Color.White, 0)
                    IO_AddTemporaryPic(posX + cloudGap, posY, picWidth, picHeight, "shadow/random/cloud1.png", Color.White, 0)
                End If
            End If
            str = "Rainfall: " & vbCrLf & rainfall.ToString & " mm/year"
            IO_AddText(str, 600, posY + 6, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

            'draw wind size
            picWidth = windSpeed * 20
            ' The wind bar is 20 pixels per unit of windSpeed, capped at 500, and always ends at x
            ' 600, with the 130-pixel head just left of it. At 10 the bar spans 400 to 600 and the
            ' head 270 to 400. Both pictures receive the same tooltip string.
            If picWidth > 500 Then picWidth = 500
            picHeight = 100
            posY = 80
            tooltip = "Effective Wind speed is Real Wind Speed adjusted for power (atmospheric density). For example Real Wind Speed on Mars might be very high, but you'd hardly feel it."
            IO_AddTemporaryPic(600 - (picWidth + 130), posY, 130, picHeight, "shadow/random/wind1.png", Color.White, 0, tooltip, -1, "", 0)
            IO_AddTemporaryPic(600 - picWidth, posY, picWidth, picHeight, "shadow/random/wind2.png", Color.White, 0, tooltip, -1, "", 0)
            'text
            str = "Wind speed: " & windSpeed.ToString & " m/s"
            IO_AddText(str, 600 - picWidth, posY + 30, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

            'text seasons
            posX = 0
            posY = 480
            ' The season table header is at y 480, with columns at x offsets 0, 300, 450 and 600
            ' that each data row repeats.
            IO_AddText("SEASON", posX, posY, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("ARCTIC", posX + 300, posY, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("TROPIC", posX + 450, posY, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("ANTARCTIC", posX + 600, posY, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            posY = 520
            ' Rows are 36 pixels apart from y 520, one per entry of the season list: the name from
            ' column 1 and three temperatures from columns 4, 5 and 6. More seasons simply extend
            ' the table down the page.
            For seasonIdx = 0 To game.Data.StringListObj(seasonListId).Length
                seasonName = game.Data.StringListObj(seasonListId).Data(seasonIdx, 1)
                arcticTemp = CInt(Val(game.Data.StringListObj(seasonListId).Data(seasonIdx, 4)))
                tropicTemp = CInt(Val(game.Data.StringListObj(seasonListId).Data(seasonIdx, 5)))
                antarcticTemp = CInt(Val(game.Data.StringListObj(seasonListId).Data(seasonIdx, 6)))
                IO_AddText(seasonName, posX, posY, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                IO_AddText(arcticTemp.ToString & "°C", posX + 300, posY, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                IO_AddText(tropicTemp.ToString & "°C", posX + 450, posY, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                IO_AddText(antarcticTemp.ToString & "°C", posX + 600, posY, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                posY = posY + 36
            Next
        End If

        ' Page 3900: atmosphere composition, environment details, hazard table, the leading
        ' lifeform, sentient natives and a life summary.
        If pageNr = 3900 Then
            'atmosphere bars, environment tables and life
            compounds = New SimpleList
            ' Every compound row with a positive column 1 is collected, using column 0 as id and
            ' column 1 as weight in ppm. ReverseSort orders the list before the bar loop reads it
            ' from index 0.
            For idx = 0 To game.Data.StringListObj(compoundListId).Length
                If CInt(Val(game.Data.StringListObj(compoundListId).Data(idx, 1))) > 0 Then
                    compounds.Add(CInt(Val(game.Data.StringListObj(compoundListId).Data(idx, 0))), CInt(Val(game.Data.StringListObj(compoundListId).Data(idx, 1))), 0, 0, 0, 0, 0, True, False)
                End If
            Next
            compounds.ReverseSort()
            barIndex = -1
            ' Counter is the last index, -1 when the list is empty, so Math.Min(Counter, 4) draws
            ' at most five bars. barIndex advances before the 100 ppm test. A compound below 100
            ' ppm therefore leaves an empty 80-pixel slot instead of shifting later bars left.
            For idx = 0 To Math.Min(compounds.Counter, 4)
                barIndex = barIndex + 1
                compoundId = compounds.Id(idx)
                ppm = compounds.Weight(idx)
                If ppm >= 100 Then
                    nameText = game.Data.StringListObj(compoundNameListId).GetData(0, compoundId, 1) 'pick abiotic component name
                    ' Bar height is 300 pixels for the whole atmosphere plus a 5-pixel stub, with
                    ' the bottom at y 400. For 780000 ppm: 234 + 5 = 239, boxY = 161, and the
                    ' label reads ppm / 10000 = 78%.
                    barHeight = CInt(300 * (ppm / 1000000)) 'bar height
                    barHeight = barHeight + 5 'empty bar at 0% so we see white color too
                    boxX = barIndex * 80
                    boxWidth = 40 'bar width
                    boxY = 400 - barHeight
                    boxHeight = barHeight
                    IO_AddTemporaryPic(boxX, boxY, boxWidth, boxHeight, "shadow/random/whiteblock.png", Color.White, 0)
                    IO_AddText(Math.Round(ppm / 10000, 2).ToString & "%", boxX, boxY + boxHeight + 10, 120, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    IO_AddText(nameText, boxX, boxY + boxHeight + 25, 120, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                End If
            Next
            'text rest
            str = ""
            ' With more than five compounds, the rest are listed as text. The start index
            ' Math.Min(Counter + 1, 5) is 5 whenever this branch runs, so the list continues right
            ' after the bars. Index 5 gets no separator, later ones get a comma, and the last gets
            ' " and ". With Counter 7 the text reads "A (..ppm), B (..ppm) and C (..ppm)".
            If compounds.Counter > 4 Then
                str = str & "Trace amounts of: "
                For idx = Math.Min(compounds.Counter + 1, 5) To compounds.Counter
                    compoundId = compounds.Id(idx)
                    ppm = compounds.Weight(idx)
                    nameText = game.Data.StringListObj(compoundNameListId).GetData(0, compoundId, 1) 'pick abiotic component name
                    designation = game.Data.StringListObj(compoundNameListId).GetData(0, compoundId, 2) 'pick abiotic component designation
                    If idx = compounds.Counter And idx > 5 Then
                        str = str & " and "
                    ElseIf idx > 5 Then
                        str = str & ", "
                    End If
                    str = str & designation & " (" & ppm.ToString & "ppm)"
                Next
            End If
            ' A full stop closes the trace list before the pressure sentence. Pressure below 1
            ' mbar replaces the whole text, trace list included.
            If str.Length > 0 Then str = str & ". "
            str = str & "Air pressure is " & airPressure.ToString & " mbar."
            If airPressure < 1 Then str = "This Planet has no atmosphere at all."
            ' boxY and boxHeight still describe the last bar drawn, whose bottom is y 400. The
            ' text therefore lands at y 450, and boxY becomes 450 plus the text height. With no
            ' bar drawn, both are still 0, so the text goes at y 50 instead.
            boxY += IO_AddTextAndReturnHeight(str, 0, boxY + boxHeight + 50, 420, IO_ColNr.Black, IO_FontNr.Regular) + boxHeight + 50
            ' The environment detail table appears only when Val(game.Data.Designer) is at least
            ' 186 and at least one compound exists. It stacks 20 pixels under the text above.
            If CInt(Val(game.Data.Designer)) >= 186 Then
                If compounds.Counter > -1 Then
                    boxY = boxY + 20
                    ' Salinity and featureId come from the planet list; metal and pH values come
                    ' from the environment list. featureId below 1 turns salinity, water metal and
                    ' sea pH into "N/A". Rain pH depends on rainfall instead, and soil metal is
                    ' always shown.
                    salinity = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 130, 2))) 'water salinity
                    featureId = CInt(Val(game.Data.StringListObj(planetListId).GetData(0, 41, 2)))
                    waterMetal = CInt(Val(game.Data.StringListObj(environmentListId).GetData(0, 67, 2)))
                    soilMetal = CInt(Val(game.Data.StringListObj(environmentListId).GetData(0, 68, 2)))
                    rainPh = CInt(Val(game.Data.StringListObj(environmentListId).GetData(0, 69, 2)))
                    seaPh = CInt(Val(game.Data.StringListObj(environmentListId).GetData(0, 71, 2)))
                    boxX = 15
                    boxWidth = 343
                    boxHeight = 200
                    str = "IMPORTANT ENVIRONMENTAL DETAILS"
                    IO_AddText(str, boxX - 15, boxY, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    boxY = boxY + 20
                    IO_AddTemporaryPic(boxX - 20, boxY, boxWidth, boxHeight, "shadow/random/tabular1b.png", Color.White, 0)

                    'header
                    IO_AddText("Water Salinity", boxX, boxY + 18, 302, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    IO_AddText("Water Hvy Metal", boxX, boxY + 18 + 36, 338, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    IO_AddText("Soil Hvy Metal", boxX, boxY + 18 + 72, 338, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    IO_AddText("Rain PH", boxX, boxY + 18 + 108, 338, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    IO_AddText("Sea Water PH", boxX, boxY + 18 + 144, 338, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    'text cells
                    boxX = 162
                    boxY = boxY + 12
                    ' A literal "0" is appended to the stored number, so 35 prints "350 mg/L".
                    str = salinity.ToString & "0 mg/L"
                    If featureId < 1 Then str = "N/A"
                    IO_AddText(str, boxX, boxY, 200, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                    str = waterMetal.ToString & " PPB"
                    If featureId < 1 Then str = "N/A"
                    IO_AddText(str, boxX, boxY + 36, 200, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                    str = soilMetal.ToString & " PPB"
                    IO_AddText(str, boxX, boxY + 72, 200, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                    ' pH values are divided by 10 to one decimal, so 72 prints 7.2. Rainfall below
                    ' 1 shows "N/A" instead.
                    str = Math.Round(rainPh / 10, 1).ToString
                    If rainfall < 1 Then
                        str = "N/A"
                    End If
                    IO_AddText(str, boxX, boxY + 108, 200, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                    str = Math.Round(seaPh / 10, 1).ToString
                    If featureId < 1 Then
                        str = "N/A"
                    End If
                    IO_AddText(str, boxX, boxY + 144, 200, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                End If
            End If

            'text module: monitors
            boxWidth = 550
            ' The hazard table sits right of the bars at (330, 150). With no compounds (Counter =
            ' -1) it moves to the top left and compactLayout is set, which also moves the lifeform
            ' block further down.
            boxHeight = 200
            boxX = 330
            boxY = 150
            compactLayout = False
            If compounds.Counter = -1 Then
                boxX = 14
                boxY = 100
                compactLayout = True
            End If
            ' A 36-pixel strip cut from the top of the same background is placed at its foot,
            ' extending the table to hold the sixth row.
            IO_AddTemporaryPic(boxX - 20, boxY - 18, boxWidth, boxHeight, "shadow/random/tabular2.png", Color.White, 0)
            'footer
            IO_AddTemporaryPicRect(New Rectangle(0, 14, boxWidth, 36), boxX - 20, boxY + 180 - 7, boxWidth, 36, "shadow/random/tabular2.png", Color.White, 0, "", -1, "", -1)

            'header
            IO_AddText("Atmos Human Hazard", boxX, boxY, 302, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Xenobiological Hazard", boxX, boxY + 36, 338, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Atmos Farming Hazard", boxX, boxY + (36 * 2), 374, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Alien Tissue Nutrition.", boxX, boxY + (36 * 3), 398, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Vegetation Level", boxX, boxY + (36 * 4), 434, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Hazard Exposure Level", boxX, boxY + (36 * 5), 434, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            'text cells
            boxX = boxX + 252
            ' Values sit 252 pixels right of the labels and 6 pixels higher, the same offsets the
            ' other tables use.
            boxY = boxY - 6
            ' Each hazard level maps codes 0 to 4 to a word. Any other value, including a negative
            ' one, prints "N/a".
            If atmosHazard = 0 Then
                str = "None"
            ElseIf atmosHazard = 1 Then
                str = "Imperfect"
            ElseIf atmosHazard = 2 Then
                str = "Insufficient"
            ElseIf atmosHazard = 3 Then
                str = "Toxic"
            ElseIf atmosHazard = 4 Then
                str = "Insidious"
            Else
                str = "N/a"
            End If
            IO_AddText(str, boxX, boxY, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            If xenoHazard = 0 Then
                str = "None"
            ElseIf xenoHazard = 1 Then
                str = "Irritant"
            ElseIf xenoHazard = 2 Then
                str = "Hostile"
            ElseIf xenoHazard = 3 Then
                str = "Aggresive"
            ElseIf xenoHazard = 4 Then
                str = "Deadly"
            Else
                str = "N/a"
            End If
            IO_AddText(str, boxX, boxY + 36, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            If farmingHazard = 0 Then
                str = "None"
            ElseIf farmingHazard = 1 Then
                str = "Minor"
            ElseIf farmingHazard = 2 Then
                str = "Medium"
            ElseIf farmingHazard = 3 Then
                str = "Major"
            ElseIf farmingHazard = 4 Then
                str = "Toxic"
            Else
                str = "N/a"
            End If
            IO_AddText(str, boxX, boxY + 72, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

            ' Nutrition 0 reads as "Full value" only when vegetation is above 0. Nutrition 0 with
            ' no vegetation fails every test and prints "N/a".
            If nutrition = 0 And vegetation > 0 Then
                str = "Full value"
            ElseIf nutrition = 1 Then
                str = "Good value"
            ElseIf nutrition = 2 Then
                str = "Reduced value"
            ElseIf nutrition = 3 Then
                str = "Low value"
            ElseIf nutrition = 4 Then
                str = "Zero value"
            Else
                str = "N/a"
            End If
            IO_AddText(str, boxX, boxY + 108, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            If vegetation = 0 Then
                str = "None"
            ElseIf vegetation = 1 Then
                str = "Moss and grass"
            ElseIf vegetation = 2 Then
                str = "Shrubs and bush"
            ElseIf vegetation = 3 Then
                str = "Forests"
            ElseIf vegetation = 4 Then
                str = "Cloud forests"
            Else
                str = "N/a"
            End If
            IO_AddText(str, boxX, boxY + 144, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            ' The exposure row takes its wording from GetHazardLevelName instead of a local chain
            ' like the rows above.
            str = GetHazardLevelName(hazardExposure)
            IO_AddText(str, boxX, boxY + 180, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

            'TOP EVOLUTION LIFEFORM
            maxEvolution = 0
            ' Lifeform scan. Each row's column 2 keys into the indigenous list, and only rows with
            ' a positive value there count. Those rows raise maxEvolution from column 16 and add
            ' their column 3 species type to speciesTypes. Rows with column 17 below 1 and column
            ' 13 above 1 also become candidates for top lifeform.
            evolutionStage = 0
            candidates = New SimpleList()
            speciesTypes = New SimpleList()
            For idx = 0 To game.Data.StringListObj(lifeformListId).Length
                lifeformKey = CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 2))) 'lifeform id
                speciesTypeId = CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 3))) 'species type
                evolutionLevel = CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 16))) 'evolution level
                indigenous = CInt(Val(game.Data.StringListObj(indigenousListId).GetData(0, lifeformKey, 2))) 'pick indigenous type
                If indigenous > 0 Then
                    If evolutionLevel > maxEvolution Then maxEvolution = evolutionLevel
                    speciesTypes.AddWeight(speciesTypeId, 1, 0, 0, 0, 0, 0, True, False, False)
                    If CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 17))) < 1 Then
                        mutationCount = 0
                        ' mutationCount counts rows of the mutationListId list whose column 1
                        ' equals this lifeform's column 0 and whose column 2 is positive. Only
                        ' whether it exceeds 0 is used.
                        For mutationIdx = 0 To game.Data.StringListObj(mutationListId).Length
                            If CInt(Val(game.Data.StringListObj(mutationListId).Data(mutationIdx, 1))) = CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 0))) AndAlso CInt(Val(game.Data.StringListObj(mutationListId).Data(mutationIdx, 2))) > 0 Then
                                mutationCount += 1
                            End If
                        Next
                        ' A candidate's weight is column 18, plus 5,000,000 when it has mutations
                        ' and column 15 is 0, or plus 1,000,000 when it has mutations and column
                        ' 15 is not 0. A row with 300 and the large bonus (5,000,300) outranks one
                        ' with 900 and no mutations, unless column 18 values themselves reach the
                        ' millions.
                        If CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 13))) > 1 Then
                            If mutationCount > 0 Then
                                If CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 15))) = 0 Then
                                    candidates.Add(CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 0))), CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 18))) + 5000000, 0, 0, 0, 0, 0, True, False)
                                Else
                                    candidates.Add(CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 0))), CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 18))) + 1000000, 0, 0, 0, 0, 0, True, False)
                                End If
                            Else
                                candidates.Add(CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 0))), CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 18))), 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    End If
                End If
            Next
            ' After ReverseSort, the entry at index 0 is used as the top lifeform.
            candidates.ReverseSort()
            ' The lifeform block goes in the right column at (490, 380), or at (0, 310) in the
            ' compact layout used when there are no compounds.
            boxX = 490
            boxY = 380
            If compactLayout Then
                boxX = 0
                boxY = 310
            End If

            'here we find the sentient species id if any and the alien culture they have
            sentientSpeciesId = CInt(Val(game.Data.StringListObj(environmentListId).GetData(0, 58, 2)))
            ' Environment keys 58 and 60 hold the sentient species code and the lifeform row used
            ' for its name. Both must be positive to show the sentient section. Page 6000 may
            ' write key 58 back to 0.
            sentientLifeformId = CInt(Val(game.Data.StringListObj(environmentListId).GetData(0, 60, 2)))

            If candidates.Counter > -1 Then 'main species exists
                ' Fields are read with topId as the key into the lifeform list. This page shows
                ' the capitalised name and the column 19 description. The species type's column 5
                ' value raises evolutionStage, which the summary sentence below uses, and
                ' evolutionStage stays 0 when no candidate exists.
                topId = candidates.Id(0) 'this is the selected species:
                topWeight = candidates.Weight(0)
                'base data:
                lifeformType = CInt(Val(game.Data.StringListObj(lifeformListId).GetData(0, topId, 13))) 'lifeform type
                originId = CInt(Val(game.Data.StringListObj(lifeformListId).GetData(0, topId, 18))) 'origin id
                mammalCount = CInt(Val(game.Data.StringListObj(lifeformListId).GetData(0, topId, 15)))
                speciesTypeId = CInt(Val(game.Data.StringListObj(lifeformListId).GetData(0, topId, 3))) 'species type
                traitId = CInt(Val(game.Data.StringListObj(lifeformListId).GetData(0, topId, 4))) 'species traits
                techId = CInt(Val(game.Data.StringListObj(lifeformListId).GetData(0, topId, 5))) 'lifeform tech
                ageId = CInt(Val(game.Data.StringListObj(lifeformListId).GetData(0, topId, 6)))
                lifeformKey = CInt(Val(game.Data.StringListObj(lifeformListId).GetData(0, topId, 2))) 'lifeform id
                indigenous = CInt(Val(game.Data.StringListObj(lifeformListId).GetData(0, lifeformKey, 2)))
                nameText = game.Data.StringListObj(lifeformListId).GetData(0, topId, 1) 'species name
                speciesTypeName = game.Data.StringListObj(speciesTypeListId).GetData(0, speciesTypeId, 1)
                stageValue = CInt(Val(game.Data.StringListObj(speciesTypeListId).GetData(0, speciesTypeId, 5)))
                If stageValue > evolutionStage Then evolutionStage = stageValue
                traitName = game.Data.StringListObj(traitListId).GetData(0, traitId, 1) 'species trait
                techName = game.Data.StringListObj(techListId).GetData(0, techId, 1) 'species tech
                ageName = game.Data.StringListObj(ageListId).GetData(0, ageId, 1) 'species age
                nameText = CheckCapitalize(nameText, 1, 0, 0)
                str = "TOP OF EVOLUTION LIFEFORM"
                IO_AddText(str, boxX, boxY, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                str = nameText
                IO_AddText(str, boxX, boxY + 22, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                str = game.Data.StringListObj(lifeformListId).GetData(0, topId, 19) 'trait desc
                ' The description's measured height pushes the sentient section down so the two do
                ' not overlap.
                descHeight = IO_AddTextAndReturnHeight(str, boxX, boxY + 56, 300, IO_ColNr.Black, IO_FontNr.Regular)
                If sentientSpeciesId > 0 And sentientLifeformId > 0 Then
                    'get sentient lifeform attributes
                    nameText = game.Data.StringListObj(lifeformListId).GetData(0, sentientLifeformId, 1) 'sentient lifeform species
                    nameText = CheckCapitalize(nameText, 1, 0, 0)
                    ' Codes 121 to 125 set the class word. Any other positive code leaves
                    ' designation holding whatever value it last had during this call.
                    If sentientSpeciesId = 121 Then designation = "Cephaloid"
                    If sentientSpeciesId = 122 Then designation = "Vermoid"
                    If sentientSpeciesId = 123 Then designation = "Insectoid"
                    If sentientSpeciesId = 124 Then designation = "Reptiloid"
                    If sentientSpeciesId = 125 Then designation = "Feline"

                    'sentient species header
                    str = "SENTIENT LIFEFORMS"
                    IO_AddText(str, boxX, boxY + 66 + descHeight, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    str = "The evolutionary branch of " & nameText & " has also given rise to a sentient species! Alien Natives Class '" & designation & "' is present on this Planet."
                    ' The sentient title is the lifeform name from environment key 60 with "
                    ' Sapiens" appended.
                    IO_AddText(nameText & " Sapiens", boxX, boxY + 66 + descHeight + 22, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                    IO_AddText(str, boxX, boxY + 66 + descHeight + 56, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                Else 'no sentient
                    str = "SENTIENT LIFEFORMS"
                    IO_AddText(str, boxX, boxY + 66 + descHeight, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    nameText = "N/a"
                    IO_AddText(nameText, boxX, boxY + 66 + descHeight + 22, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                End If
            Else
                str = "TOP OF EVOLUTION LIFEFORM"
                IO_AddText(str, boxX, boxY, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                str = "N/a"
                IO_AddText(str, boxX, boxY + 22, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            End If

            ' Life summary. An empty speciesTypes list means no indigenous lifeform row was found.
            ' Otherwise maxEvolution, the largest column 16 value, is given as millions of years
            ' since abiogenesis. evolutionStage picks one of eight wordings in steps of 10, with
            ' everything above 70 reading "very advanced".
            str = ""
            If speciesTypes.Counter = -1 Then
                'list is empty no organics
                str = str & "There is no alien biology present on this planet. It is completely lifeless. "
            Else
                str = str & maxEvolution.ToString & " million years ago this planet started the process of abiogenesis. Currently the planet has "
                If evolutionStage <= 10 Then
                    str = str & "proto-cellular microbiological activity."
                ElseIf evolutionStage <= 20 Then
                    str = str & "micro-organisms that resemble bacteria."
                ElseIf evolutionStage <= 30 Then
                    str = str & "complex single celled organisms."
                ElseIf evolutionStage <= 40 Then
                    str = str & "simple multi-cellular organisms."
                ElseIf evolutionStage <= 50 Then
                    str = str & "complex lifeforms."
                ElseIf evolutionStage <= 60 Then
                    str = str & "complex lifeforms with skeletons."
                ElseIf evolutionStage <= 70 Then
                    str = str & "advanced lifeforms."
                Else
                    str = str & "very advanced lifeforms."
                End If
                ' Species types are listed only when there are two or more (Counter above 0),
                ' joined with commas and a final " and ". Three types read "A, B and C."
                If speciesTypes.Counter > 0 Then 'more than 1 lifeform
                    str = str & " Types of species include: "
                    For idx = 0 To speciesTypes.Counter
                        nameText = game.Data.StringListObj(speciesTypeListId).GetData(0, speciesTypes.Id(idx), 1)
                        If idx = speciesTypes.Counter Then
                            str = str & " and " & nameText & "."
                        ElseIf idx > 0 Then
                            str = str & ", " & nameText
                        Else
                            str = str & nameText
                        End If
                    Next
                End If
                For idx = 0 To speciesTypes.Counter
                    nameText = nameText & game.Data.StringListObj(indigenousListId).GetData(0, speciesTypes.Id(idx), 1)
                Next
            End If
            ' The summary is added last but drawn at y 10, and its height does not affect where
            ' the tables were placed.
            IO_AddText(str, 0, 10, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        End If

        ' Page 4900: colonial history lead text, a timeline sidebar, an illustration and the
        ' current population table.
        If pageNr = 4900 Then
            'first is historical header section
            str = planetName & " was colonized in the year " & colonizedYear.ToString & ". It received colonists for " & (warYear - colonizedYear).ToString & " years. "
            ' The history row keyed 9999 holds an extra lead paragraph, appended only when it is
            ' longer than 3 characters. Rows keyed below 9999 are timeline entries.
            nameText = game.Data.StringListObj(historyListId).GetData(0, 9999, 1)
            If nameText.Length > 3 Then str = str & nameText & " "
            IO_AddText(str, 0, 10, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            str = ""
            ' Each timeline row whose text contains no "-1" adds a year line ending in AD, the
            ' text, and a blank line. InStr returns 0 when the substring is absent, hence the test
            ' for less than 1.
            For idx = 0 To game.Data.StringListObj(historyListId).Length
                If CInt(Val(game.Data.StringListObj(historyListId).Data(idx, 0))) < 9999 Then
                    If InStr(game.Data.StringListObj(historyListId).Data(idx, 1), "-1") < 1 Then
                        str = str & game.Data.StringListObj(historyListId).Data(idx, 0) & "AD" & vbCrLf
                        str = str & game.Data.StringListObj(historyListId).Data(idx, 1) & vbCrLf & vbCrLf
                    End If
                End If
            Next
            ' The sidebar header uses width 230 and the entries width 270, both at x 540, beside
            ' the 500-wide lead text.
            colX = 540
            colWidth = 230
            colY = 0
            IO_AddText("History sidebar", colX, colY, colWidth, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            colY = colY + 40
            colWidth = 270
            IO_AddText(str, colX, colY, colWidth, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            'master illustration
            IO_AddTemporaryPic(-2, 75, 500, 281, "shadow/random/illu1.png", Color.White, 0)

            'text module bottom left: population
            colWidth = 550
            tableHeight = 200
            colX = 20
            colY = 375
            IO_AddTemporaryPic(colX - 20, colY - 18, colWidth, tableHeight, "shadow/random/tabular2.png", Color.White, 0)
            servicesShare = 0
            agricultureShare = 0
            miningShare = 0
            populationTotal = 0
            zonesPopulated = 0
            ' Population table. Columns 2, 3 and 4 of each zone stats row hold the services,
            ' agriculture and mining counts. A zone counts as populated when the three add to more
            ' than 0, and the total is their sum over those zones.
            For idx = 0 To game.Data.StringListObj(zoneStatsListId).Length
                zoneServices = CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 2)))
                zoneAgriculture = CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 3)))
                zoneMining = CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 4)))
                If zoneServices + zoneAgriculture + zoneMining > 0 Then
                    zonesPopulated = zonesPopulated + 1
                    servicesShare = servicesShare + zoneServices
                    agricultureShare = agricultureShare + zoneAgriculture
                    miningShare = miningShare + zoneMining
                    populationTotal = populationTotal + (zoneServices + zoneAgriculture + zoneMining)
                End If
            Next
            ' Shares become whole percentages of the total, each rounded separately, so they can
            ' add to 99 or 101. With no population, the raw sums, all 0, are shown.
            If populationTotal > 0 Then
                servicesShare = CInt((100 * servicesShare) / populationTotal)
                agricultureShare = CInt((100 * agricultureShare) / populationTotal)
                miningShare = CInt((100 * miningShare) / populationTotal)
            End If
            'text
            IO_AddText("Current population", colX, colY, 302, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Agriculture economy", colX, colY + 36, 338, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Mining economy", colX, colY + 72, 374, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Services economy", colX, colY + 108, 398, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Zones populated", colX, colY + 144, 434, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            colX = colX + 252
            colY = colY - 6
            ' The total is divided by 100 and printed as millions, so 4550 prints 45.5 million.
            str = Math.Round(populationTotal / 100, 1).ToString & " million"
            IO_AddText(str, colX, colY, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            str = agricultureShare.ToString & "%"
            IO_AddText(str, colX, colY + 36, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            str = miningShare.ToString & "%"
            IO_AddText(str, colX, colY + 72, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            str = servicesShare.ToString & "%"
            IO_AddText(str, colX, colY + 108, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            str = zonesPopulated.ToString & " zones"
            IO_AddText(str, colX, colY + 144, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
        End If

        ' Page 5900: war history lead, a random timeline sidebar, a survivor group table and a
        ' narrative about causes of death.
        If pageNr = 5900 Then
            'second is largely past population section
            'HISTORY LEFT
            str = "The Dissolution War reached " & planetName & " in the year " & warYear.ToString & ". War consumed all, technology fell to barbaric levels in over a century of warfare and collapse. " & vbCrLf & vbCrLf
            IO_AddText(str, 0, 10, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            str = ""
            ' Sidebar rows need column 2 equal to 1 and text with neither "-1" nor "<zones>". Rows
            ' with index below 6 always qualify. Later rows are kept when RandyNumber.Next(0, 100)
            ' is below 33, so the sidebar changes between renders.
            For idx = 0 To game.Data.StringListObj(warHistoryListId).Length
                If CInt(Val(game.Data.StringListObj(warHistoryListId).Data(idx, 2))) = 1 Then
                    If InStr(game.Data.StringListObj(warHistoryListId).Data(idx, 1), "-1") < 1 And InStr(game.Data.StringListObj(warHistoryListId).Data(idx, 1), "<zones>") < 1 Then
                        If (RandyNumber.Next(0, 100) < 33) Or idx < 6 Then
                            str = str & game.Data.StringListObj(warHistoryListId).Data(idx, 0) & "AD" & vbCrLf
                            str = str & game.Data.StringListObj(warHistoryListId).Data(idx, 1) & vbCrLf & vbCrLf
                        End If
                    End If
                End If
            Next
            colX = 540
            colWidth = 230
            colY = 0
            IO_AddText("History sidebar", colX, colY, colWidth, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            colY = colY + 40
            colWidth = 270
            IO_AddText(str, colX, colY, colWidth, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddTemporaryPic(-2, 120, 500, 281, "shadow/random/illu2.png", Color.White, 0)
            'text module bottom left: population
            colWidth = 550
            tableHeight = 200
            colX = 20
            colY = 420
            IO_AddTemporaryPic(colX - 20, colY - 18, colWidth, tableHeight, "shadow/random/tabular2.png", Color.White, 0)

            ' Accumulators for the zone loop. Early deaths use stats columns 7, 8, 17 and 18; late
            ' deaths use 9, 10, 19 and 20; the survivor groups use columns 11 to 14.
            scavengers = 0
            hunters = 0
            raiders = 0
            farmers = 0
            survivorCount = 0
            groupTotal = 0
            warDeaths = 0
            starvationDeaths = 0
            breachDeaths = 0
            radiationDeaths = 0
            earlyDeathTotal = 0
            spareCounter = 0
            lateWarDeaths = 0
            lateStarvationDeaths = 0
            lateBreachDeaths = 0
            lateRadiationDeaths = 0
            lateDeathTotal = 0
            ' Every zone stats row adds its early and late deaths. Its group counts are added only
            ' when the zone list, keyed by the row's column 0 zone id, has a positive column 4.
            For idx = 0 To game.Data.StringListObj(zoneStatsListId).Length
                zoneId = CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 0)))
                zoneScavengers = CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 11)))
                zoneHunters = CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 12)))
                zoneRaiders = CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 13)))
                zoneFarmers = CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 14)))
                zoneSurvivors = CInt(Val(game.Data.StringListObj(zoneListId).GetData(0, zoneId, 4)))
                warDeaths += CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 7)))
                starvationDeaths += CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 8)))
                breachDeaths += CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 17)))
                radiationDeaths += CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 18)))

                ' earlyDeathTotal repeats the four sums above so the percentages below share one
                ' base. The late totals follow the same pattern.
                earlyDeathTotal += CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 7)))
                earlyDeathTotal += CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 8)))
                earlyDeathTotal += CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 17)))
                earlyDeathTotal += CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 18)))

                lateWarDeaths += CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 9)))
                lateStarvationDeaths += CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 10)))
                lateBreachDeaths += CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 19)))
                lateRadiationDeaths += CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 20)))

                lateDeathTotal += CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 9)))
                lateDeathTotal += CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 10)))
                lateDeathTotal += CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 19)))
                lateDeathTotal += CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 20)))

                If zoneSurvivors > 0 Then
                    survivorCount = survivorCount + 1
                    scavengers = scavengers + zoneScavengers
                    hunters = hunters + zoneHunters
                    raiders = raiders + zoneRaiders
                    farmers = farmers + zoneFarmers
                    groupTotal = groupTotal + (zoneScavengers + zoneHunters + zoneRaiders + zoneFarmers)
                    survivorCount = survivorCount + zoneSurvivors
                End If
            Next

            'define the survivor split from the zone population table
            For idx = 0 To game.Data.StringListObj(zoneListId).Length
                ' For each zone id above 0, the "pop", "worker" and "freefolk" values keyed by
                ' that id in the zone population list are summed. Their sum becomes survivorCount,
                ' the figure shown as survivors left.
                zoneId = CInt(Val(game.Data.StringListObj(zoneListId).Data(idx, 0)))
                If zoneId > 0 Then
                    popValue = CInt(Val(game.Data.StringListObj(zonePopListId).GetData2(0, zoneId, 1, "pop", 2)))
                    popCounted += popValue
                    popValue = CInt(Val(game.Data.StringListObj(zonePopListId).GetData2(0, zoneId, 1, "worker", 2)))
                    workerCounted += popValue
                    popValue = CInt(Val(game.Data.StringListObj(zonePopListId).GetData2(0, zoneId, 1, "freefolk", 2)))
                    freefolkCounted += popValue
                End If
            Next
            survivorCount = popCounted + workerCounted + freefolkCounted
            ' Absolute counts are saved before the in-place percentage conversion. The narrative
            ' needs the percentages to choose causes and the absolute numbers for the figures it
            ' quotes.
            warDeathsAbs = warDeaths
            starvationDeathsAbs = starvationDeaths
            breachDeathsAbs = breachDeaths
            radiationDeathsAbs = radiationDeaths
            lateWarDeathsAbs = lateWarDeaths
            lateStarvationDeathsAbs = lateStarvationDeaths
            lateBreachDeathsAbs = lateBreachDeaths
            lateRadiationDeathsAbs = lateRadiationDeaths
            ' Group shares are percentages of groupTotal, each 0 when no surviving zone reported
            ' any group. Death shares are percentages of their early or late total and stay as raw
            ' counts when that total is 0.
            If groupTotal > 0 Then
                scavengers = CInt((100 * scavengers) / groupTotal)
                hunters = CInt((100 * hunters) / groupTotal)
                raiders = CInt((100 * raiders) / groupTotal)
                farmers = CInt((100 * farmers) / groupTotal)
            Else
                scavengers = 0
                hunters = 0
                raiders = 0
                farmers = 0
            End If
            If earlyDeathTotal > 0 Then
                warDeaths = CInt((100 * warDeaths) / earlyDeathTotal)
                starvationDeaths = CInt((100 * starvationDeaths) / earlyDeathTotal)
                breachDeaths = CInt((100 * breachDeaths) / earlyDeathTotal)
                radiationDeaths = CInt((100 * radiationDeaths) / earlyDeathTotal)
            End If
            If lateDeathTotal > 0 Then
                lateWarDeaths = CInt((100 * lateWarDeaths) / lateDeathTotal)
                lateStarvationDeaths = CInt((100 * lateStarvationDeaths) / lateDeathTotal)
                lateBreachDeaths = CInt((100 * lateBreachDeaths) / lateDeathTotal)
                lateRadiationDeaths = CInt((100 * lateRadiationDeaths) / lateDeathTotal)
            End If

            IO_AddText("Survivors left", colX, colY, 302, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Scavengers", colX, colY + 36, 338, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Hunters", colX, colY + 72, 374, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Raiders", colX, colY + 108, 398, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Farmers", colX, colY + 144, 434, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            colX = colX + 252
            colY = colY - 6
            'text
            str = Math.Round(survivorCount / 10000, 3).ToString & " million"
            ' survivorCount is divided by 10000 and printed as millions to three decimals, so
            ' 25000 prints 2.5 million.
            IO_AddText(str, colX, colY, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            str = scavengers.ToString & "%"
            IO_AddText(str, colX, colY + 36, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            str = hunters.ToString & "%"
            IO_AddText(str, colX, colY + 72, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            str = raiders.ToString & "%"
            IO_AddText(str, colX, colY + 108, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            str = farmers.ToString & "%"
            IO_AddText(str, colX, colY + 144, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

            str = "In the early phases of the Dissolution War "
            mainCause = 0
            secondCause = 0
            ' And binds tighter than Or in VB, so this reads: every early death share is at most
            ' 29%, or every absolute early count is below 25. Either case gives the peaceful-haven
            ' text. Otherwise the largest share names the main cause, with ties going to the
            ' earlier branch in the order war, starvation, breach, radiation.
            If warDeaths <= 29 And starvationDeaths <= 29 And breachDeaths <= 29 And radiationDeaths <= 29 Or warDeathsAbs < 25 And starvationDeathsAbs < 25 And breachDeathsAbs < 25 And radiationDeathsAbs < 25 Then
                mainCause = 0 'none
                str = str & " the Planet remained a haven of peace for a number of decades. The breakdown in interstellar trade however eventually caused its economy to fail and its government to fracture."
            ElseIf warDeaths >= starvationDeaths And warDeaths >= breachDeaths And warDeaths >= radiationDeaths Then
                ' Absolute counts are divided by 100 and printed as millions, so 4520 prints 45.2.
                str = str & " the battles that raged across the planet took an enormous toll. Over " & Math.Round(warDeathsAbs / 100, 1).ToString & " million soldiers and civilians perished on the merciless battlefields."
                mainCause = 1 'war
            ElseIf starvationDeaths >= warDeaths And starvationDeaths >= breachDeaths And starvationDeaths >= radiationDeaths Then
                str = str & " the collapse of the inter-system trade between the Galactic Republic systems caused huge food shortages. The horrors of the mass starvation decades must have claimed over " & Math.Round(starvationDeathsAbs / 100, 1).ToString & " million lives."
                mainCause = 2 'starvation
            ElseIf breachDeaths >= warDeaths And breachDeaths >= starvationDeaths And breachDeaths >= radiationDeaths Then
                str = str & " it was not so much the weapons that killed, but the breaches they caused in habitation domes. The toxic atmosphere of the planet killed over " & Math.Round(breachDeathsAbs / 100, 1).ToString & " million lives."
                mainCause = 3 'toxic atmosphere
            Else
                str = str & " radiation and fallout claimed the majority of lives. Over " & Math.Round(radiationDeathsAbs / 100, 1).ToString & " million people died by nuclear incineration or radiation related illness."
                mainCause = 4 'any kind of nuclear explosion or disaster
            End If
            If mainCause > 0 Then
                str = str & " "
                ' Each branch needs a share at least as large as every other share. For a cause
                ' other than the main one, that holds only on a tie with the main cause. The last
                ' branch has no share test, so it runs whenever the earlier ones fail, unless
                ' radiation was the main cause.
                If mainCause <> 1 And warDeaths >= starvationDeaths And warDeaths >= breachDeaths And warDeaths >= radiationDeaths Then
                    str = str & "Secondary cause of death was war. Battles raged the surfaced of the planet for decades."
                ElseIf mainCause <> 2 And starvationDeaths >= warDeaths And starvationDeaths >= breachDeaths And starvationDeaths >= radiationDeaths Then
                    str = str & "To make things worse inter-system trade breakdowns caused huge food shortages on " & planetName & " and many died slowly and painfully of starvation."
                ElseIf mainCause <> 3 And breachDeaths >= warDeaths And breachDeaths >= starvationDeaths And breachDeaths >= radiationDeaths Then
                    str = str & "Secondary cause of death was breaches caused by skirmishes and battles. Most habitations had not been designed to keep the toxic atmosphere out while battles raged within them."
                ElseIf mainCause <> 4 Then
                    str = str & "To make things worse nuclear fallout claimed the lives of many. "
                End If
            End If
            ' secondCause is still 0 here, so each test comes down to the cause not being the main
            ' one and its late value being at least 1. The first match wins in the order war,
            ' starvation, breach, radiation; otherwise a general sentence is used.
            str = str & vbCrLf & vbCrLf & "After planetary government had disintegrated "
            If Not (mainCause = 1 Or secondCause = 1) And lateWarDeaths >= 1 Then
                str = str & "the lawlesness and never ending small scale skirmishes and local wars finished what was left of civilisation."
            ElseIf Not (mainCause = 2 Or secondCause = 2) And lateStarvationDeaths >= 1 Then
                str = str & "the anarchy and technology loss did not help at all in making the population food self-sufficient again. What ever remnants were left were destroyed by structural starvation."
            ElseIf Not (mainCause = 3 Or secondCause = 3) And lateBreachDeaths >= 1 Then
                str = str & "the loss of technology and infrastructure left loads of habitats at the mercy of entropy and failing domes and pressure breaches caused mass death for generations."
            ElseIf Not (mainCause = 4 Or secondCause = 4) And lateRadiationDeaths >= 1 Then
                str = str & " continued radiation and nuclear disasters caused mass loss of life."
            Else
                str = str & " things just got worse. Endless little wars, nuclear accidents, failing harvests.. "
            End If
            ' The grand total adds all eight absolute counts, divides by 100 and rounds to a whole
            ' number, on the same scale as the per-cause figures.
            str = str & " It is estimated the total loss of life of the Dissolution War and its long multi-generational aftermath has claimed over " & Math.Round((warDeathsAbs + starvationDeathsAbs + breachDeathsAbs + radiationDeathsAbs + lateWarDeathsAbs + lateStarvationDeathsAbs + lateBreachDeathsAbs + lateRadiationDeathsAbs) / 100).ToString & " million lives. "
            str = str & vbCrLf & vbCrLf
            ' currentYear - warYear gives the number of years since the war began.
            str = str & "Keep in mind that over " & (currentYear - warYear).ToString & " years have passed since the Dissolution war started. Over the long aftermath, or 'dark age' decades, that followed the total collapse the Population levels have been under continued stress. "
            ' The narrative starts below the table. colY had been moved up 6 for the value column,
            ' so it lands at 414 + 144 + 45 = 603.
            colY = colY + 144 + 45
            IO_AddText(str, 0, colY, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        End If

        If pageNr = 6000 Then
            'third is the present population section
            survivors = 1
            ' survivors starts at 1 and adds column 4 of the zone list for each zone id in the
            ' zone stats list, counting only positive values.
            survivorCount = 0
            For idx = 0 To game.Data.StringListObj(zoneStatsListId).Length
                zoneId = CInt(Val(game.Data.StringListObj(zoneStatsListId).Data(idx, 0)))
                zoneSurvivors = CInt(Val(game.Data.StringListObj(zoneListId).GetData(0, zoneId, 4)))
                If zoneSurvivors > 0 Then
                    survivorCount = survivorCount + zoneSurvivors
                End If
            Next
            survivors += survivorCount
            ' Same lifeform scan as page 3900, but without the mutation count. Any candidate with
            ' column 13 above 1 gets 5,000,000 when column 15 is 0 and 1,000,000 otherwise. The
            ' top lifeform can therefore differ from the one page 3900 picks.
            maxEvolution = 0
            evolutionStage = 0
            candidates = New SimpleList()
            speciesTypes = New SimpleList()
            For idx = 0 To game.Data.StringListObj(lifeformListId).Length
                lifeformKey = CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 2))) 'lifeform id
                speciesTypeId = CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 3))) 'species type
                evolutionLevel = CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 16))) 'evolution level
                indigenous = CInt(Val(game.Data.StringListObj(indigenousListId).GetData(0, lifeformKey, 2))) 'pick indigenous type
                If indigenous > 0 Then
                    If evolutionLevel > maxEvolution Then maxEvolution = evolutionLevel
                    speciesTypes.AddWeight(speciesTypeId, 1, 0, 0, 0, 0, 0, True, False, False)
                    If CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 17))) < 1 Then
                        If CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 13))) > 1 Then
                            If CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 15))) = 0 Then
                                candidates.Add(CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 0))), CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 18))) + 5000000, 0, 0, 0, 0, 0, True, False)
                            Else
                                candidates.Add(CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 0))), CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 18))) + 1000000, 0, 0, 0, 0, 0, True, False)
                            End If
                        Else
                            candidates.Add(CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 0))), CInt(Val(game.Data.StringListObj(lifeformListId).Data(idx, 18))), 0, 0, 0, 0, 0, True, False)
                        End If
                    End If
                End If
            Next
            candidates.ReverseSort()
            ' Here the top lifeform only supplies evolutionStage for the sentence below. With no
            ' candidate, evolutionStage stays 0 and the text reports no alien biology, even when
            ' maxEvolution is positive.
            If candidates.Counter > -1 Then 'main species exists
                topId = candidates.Id(0) 'this is the selected species:
                topWeight = candidates.Weight(0)
                'base data:
                lifeformType = CInt(Val(game.Data.StringListObj(lifeformListId).GetData(0, topId, 13))) 'lifeform type
                originId = CInt(Val(game.Data.StringListObj(lifeformListId).GetData(0, topId, 18))) 'origin id
                survivorCount = CInt(Val(game.Data.StringListObj(lifeformListId).GetData(0, topId, 15)))
                speciesTypeId = CInt(Val(game.Data.StringListObj(lifeformListId).GetData(0, topId, 3))) 'species type
                traitId = CInt(Val(game.Data.StringListObj(lifeformListId).GetData(0, topId, 4))) 'species traits
                techId = CInt(Val(game.Data.StringListObj(lifeformListId).GetData(0, topId, 5))) 'lifeform tech
                ageId = CInt(Val(game.Data.StringListObj(lifeformListId).GetData(0, topId, 6)))
                lifeformKey = CInt(Val(game.Data.StringListObj(lifeformListId).GetData(0, topId, 2))) 'lifeform id
                indigenous = CInt(Val(game.Data.StringListObj(lifeformListId).GetData(0, lifeformKey, 2)))
                nameText = game.Data.StringListObj(lifeformListId).GetData(0, topId, 1) 'species name
                speciesTypeName = game.Data.StringListObj(speciesTypeListId).GetData(0, speciesTypeId, 1)
                stageValue = CInt(Val(game.Data.StringListObj(speciesTypeListId).GetData(0, speciesTypeId, 5)))
                If stageValue > evolutionStage Then evolutionStage = stageValue
                traitName = game.Data.StringListObj(traitListId).GetData(0, traitId, 1)
                techName = game.Data.StringListObj(techListId).GetData(0, techId, 1)
                ageName = game.Data.StringListObj(ageListId).GetData(0, ageId, 1)
                nameText = CheckCapitalize(nameText, 1, 0, 0)
            End If
            ' Same orbit wording as page 3010, followed by the tilt in degrees and the radius.
            str = "A planet in a "
            If eccentricity < 3 Then
                str &= "perfect "
            ElseIf eccentricity < 8 Then
                str &= "almost perfect "
            ElseIf eccentricity < 30 Then
                str &= "slightly eccentric "
            Else
                str &= "eccentric "
            End If
            If orbitTime < 3 Then
                str &= "and fast orbit "
            ElseIf orbitTime < 5 Then
                str &= "and slightly fast orbit "
            ElseIf orbitTime < 7 Then
                str &= "orbit "
            ElseIf orbitTime = 8 Then
                str &= "and a quite slow orbit "
            ElseIf orbitTime = 10 Then
                str &= "and slow orbit "
            ElseIf orbitTime = 12 Then
                str &= "and very slow orbit "
            Else
                str &= "and extremely slow orbit "
            End If
            str = str & "around a " & starAdjective & " " & starClass & " star."
            str = str & " With a tilt of " & tilt.ToString & " degrees and a radius of " & radius.ToString & " kms. "
            'lifeform
            If evolutionStage < 1 Or maxEvolution = 0 Then
                ' Life is reported only when evolutionStage is at least 1 and maxEvolution is not
                ' 0. The eight stage bands match page 3900.
                str = str & "There is no alien biology present. "
            Else
                str = str & maxEvolution.ToString & " million years ago evolution started. Currently the planet has "
                If evolutionStage <= 10 Then
                    str = str & "proto-cellular microbiological activity."
                ElseIf evolutionStage <= 20 Then
                    str = str & "micro-organisms that resemble bacteria."
                ElseIf evolutionStage <= 30 Then
                    str = str & "complex single celled organisms."
                ElseIf evolutionStage <= 40 Then
                    str = str & "simple multi-cellular organisms."
                ElseIf evolutionStage <= 50 Then
                    str = str & "complex lifeforms."
                ElseIf evolutionStage <= 60 Then
                    str = str & "complex lifeforms with skeletons."
                ElseIf evolutionStage <= 70 Then
                    str = str & "advanced lifeforms."
                Else
                    str = str & "very advanced lifeforms."
                End If
            End If
            ' The history row 9999 lead text is appended here too, then air pressure. Below 10
            ' mbar counts as no atmosphere here, while page 3900 uses below 1.
            nameText = game.Data.StringListObj(historyListId).GetData(0, 9999, 1)
            If nameText.Length > 3 Then str = str & nameText & " "
            If airPressure < 10 Then
                str = str & " Planet has no atmosphere."
            Else
                str = str & " Air pressure is " & airPressure.ToString & " mbar."
            End If
            'population survivor section
            majorRegimes = 0
            minorRegimes = 0
            alienRegimes = 0
            ' regimeHexCount is indexed by each hex's Regime number and sized RegimeCounter + 100,
            ' so it counts the hexes each regime holds. Hexes with Regime -1 are skipped.
            ReDim regimeHexCount(game.Data.RegimeCounter + 100)
            For hx = 0 To mapWidth
                For hy = 0 To mapHeight
                    If game.Data.MapObj(0).HexObj(hx, hy).Regime > -1 Then
                        regimeHexCount(game.Data.MapObj(0).HexObj(hx, hy).Regime) += 1
                    End If
                Next
            Next
            ' doneRegime is indexed by regime id rather than number and sized from
            ' GetHighestValue(0, False) plus 9999. Each id is therefore counted once even when it
            ' appears in several rows.
            ReDim doneRegime(9999 + game.Data.StringListObj(regimeListId).GetHighestValue(0, False))
            For idx = 0 To game.Data.StringListObj(regimeListId).Length
                scope = CInt(Val(game.Data.StringListObj(regimeListId).Data(idx, 1))) 'scope
                ' Rows whose column 2 is 999 or more are skipped. A regime counts only when its id
                ' and number are both positive and it holds at least one hex. Column 1 scope 1
                ' adds a major regime and scope 2 a minor one.
                If CInt(Val(game.Data.StringListObj(regimeListId).Data(idx, 2))) < 999 Then
                    regimeId = CInt(Val(game.Data.StringListObj(regimeListId).Data(idx, 0))) 'regimeid
                    regimeNr = game.HandyFunctionsObj.GetRegimeByID(regimeId)
                    If (regimeNr > 0) And (regimeId > 0) Then
                        If regimeHexCount(regimeNr) > 0 And Not doneRegime(regimeId) Then
                            doneRegime(regimeId) = True
                            If scope = 1 Then majorRegimes += 1 'major
                            If scope = 2 Then minorRegimes += 1 'minor
                            'check for alien
                            scope = CInt(Val(game.Data.StringListObj(regimeListId).Data(idx, 2))) 'primary
                            ' Alien check: the row's column 2 is the key into the ruler list, and
                            ' a ruler column 1 value from 121 to 129 counts the regime as alien,
                            ' whatever its scope.
                            scope = CInt(Val(game.Data.StringListObj(rulerListId).GetData(0, scope, 1))) 'ruler type
                            If scope >= 121 And scope <= 129 Then alienRegimes += 1
                        End If
                    End If
                End If
            Next
            sentientPresent = CInt(Val(game.Data.StringListObj(environmentListId).GetData(0, 58, 2))) 'sentient!
            ' survivors is divided by 10000 to two decimals: the starting 1 plus 24999 prints 2.5
            ' million.
            str = str & " There are " & Math.Round(survivors / 10000, 2).ToString & " million survivors of the Dissolution War. They are divided over " & majorRegimes.ToString & " Major Regime(s) and " & minorRegimes.ToString & " Minor Regime(s)."
            ' When key 58 marks a sentient species but no counted regime is alien, key 58 is
            ' written back as 0 in the environment list. Later reads, including page 3900's
            ' sentient section, then see no sentient species.
            If sentientPresent > 0 And alienRegimes > 0 Then
                str = str & " Sentient Alien lifeforms make up " & alienRegimes.ToString & " of these Minor Regimes."
            ElseIf sentientPresent > 0 And alienRegimes < 1 Then
                game.Data.StringListObj(environmentListId).SetData(0, 58, 2, 0, False)
            End If
            IO_AddText(str, 0, 10, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            'draw shadow orbit
            offsetY = 80 'add/subtract
            ' Orbit, star and small planet are drawn as on page 3010, with the same habitable-band
            ' step. Everything is shifted by offsetX -340 and offsetY 80, and the "b" orbit
            ' pictures are used.
            offsetX = -340
            picWidth = 966
            picHeight = 78
            change = (orbitDistance - habitableInner) / (habitableOuter - habitableInner)
            If change < -0.5 Then
                change = 0.2
            ElseIf change < 0 Then
                change = 0.3
            ElseIf change < 0.33 Then
                change = 0.4
            ElseIf change < 0.66 Then
                change = 0.5
            ElseIf change < 1 Then
                change = 0.6
            ElseIf change < 1.5 Then
                change = 0.7
            Else
                change = 0.8
            End If
            picWidth = CInt(picWidth * change)
            IO_AddTemporaryPic(offsetX + 415 - CInt(picWidth / 2), 160 + offsetY, picWidth, picHeight, "shadow/random/orbit1b.png", Color.White, 0)
            'draw star
            red = CInt(Val(game.Data.StringListObj(starListId).GetData(0, starType, 10)))
            green = CInt(Val(game.Data.StringListObj(starListId).GetData(0, starType, 11)))
            blue = CInt(Val(game.Data.StringListObj(starListId).GetData(0, starType, 12)))
            starColor = System.Drawing.Color.FromArgb(255, red, green, blue)
            starWidth = CInt(200 * Math.Sqrt(starSize / 100))
            starHeight = CInt(200 * Math.Sqrt(starSize / 100))
            IO_AddTemporaryPic(offsetX + 400 - CInt(starWidth / 2), 300 - CInt(starHeight / 2) - 100 + offsetY, starWidth, starHeight, "shadow/random/star.png", starColor, 0)
            IO_AddTemporaryPic(offsetX + 415 - CInt(picWidth / 2), 160 + offsetY, picWidth, picHeight, "shadow/random/orbit2b.png", Color.White, 0)
            'draw_orbit3
            innerOrbitWidth = CInt(picWidth * 0.8)
            IO_AddTemporaryPic(offsetX + 415 - CInt(innerOrbitWidth / 2), 60 + offsetY, innerOrbitWidth, picHeight, "shadow/random/orbit3.png", Color.White, 0)
            'text module: orbit distance
            str = Math.Round(orbitDistance / 100, 2).ToString & " AU"
            IO_AddText(str, offsetX + 415 + CInt(innerOrbitWidth / 4) - 20, 60 + offsetY, 800, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            'draw planet
            starWidth = CInt(radius / 100)
            starHeight = starWidth
            IO_AddTemporaryPic(offsetX + 403 + CInt(picWidth / 2) - CInt(128 * change) - CInt(starWidth / 2), 300 - CInt(starHeight / 2) - 100 + offsetY, starWidth, starHeight, "shadow/random/planet2.png", Color.White, 0)

            ' offsetY 90 moves the terrain tiles and labels below the orbit drawing. The counting,
            ' rounding and tile rules match page 3060.
            offsetY = 90
            'map progression
            mountainCount = 0
            plainsCount = 0
            seaCount = 0
            hexTotal = (mapWidth + 1) * (mapHeight + 1)
            For hx = 0 To mapWidth
                For hy = 0 To mapHeight
                    If game.Data.MapObj(0).HexObj(hx, hy).LandscapeType = mountainTypeA Then
                        mountainCount = mountainCount + 1 'mountain
                    ElseIf game.Data.MapObj(0).HexObj(hx, hy).LandscapeType = mountainTypeB Then
                        mountainCount = mountainCount + 1 'mountain
                    ElseIf (game.Data.MapObj(0).HexObj(hx, hy).LandscapeType >= 16) And (game.Data.MapObj(0).HexObj(hx, hy).LandscapeType <= 18) Then
                        mountainCount = mountainCount + 1
                    ElseIf (game.Data.MapObj(0).HexObj(hx, hy).LandscapeType = 25) Or (game.Data.MapObj(0).HexObj(hx, hy).LandscapeType = 26) Then
                        mountainCount = mountainCount + 1 'hills for now
                    ElseIf game.Data.MapObj(0).HexObj(hx, hy).LandscapeType = 29 Then
                        mountainCount = mountainCount + 1
                    ElseIf game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(hx, hy).LandscapeType).IsSea Then
                        If noSurfaceWater < 1 Then seaCount = seaCount + 1
                    Else
                        plainsCount = plainsCount + 1
                    End If
                Next
            Next
            mountainCount = CInt((mountainCount * 100) / hexTotal)
            plainsCount = CInt((plainsCount * 100) / hexTotal)
            seaCount = CInt((seaCount * 100) / hexTotal)
            plainsCount = 100 - (mountainCount + seaCount)
            mountainPct = mountainCount
            plainsPct = plainsCount
            oceanPct = seaCount
            If noSurfaceWater > 0 Then oceanPct = 0
            If mountainCount > 1 And mountainCount < 10 Then mountainCount = 10
            If seaCount > 1 And seaCount < 10 Then seaCount = 10
            mountainCount = CInt(mountainCount / 10)
            seaCount = CInt(seaCount / 10)
            plainsCount = 10 - (mountainCount + seaCount)
            If plainsCount = 0 Then
                plainsCount = 1
                seaCount = 10 - (plainsCount + mountainCount)
            End If
            picWidth = 75
            picHeight = 300
            For tileNr = 1 To 10
                posX = ((tileNr - 1) * 75)
                posY = 140 + offsetY
                If mountainCount >= tileNr Then
                    If mountainCount = tileNr Then
                        IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/mountain2b.png", Color.White, 0)
                    Else
                        IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/mountain1b.png", Color.White, 0)
                    End If
                ElseIf mountainCount + plainsCount >= tileNr Then
                    If (mountainCount + plainsCount = tileNr) And (seaCount > 0) Then
                        IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/flat2b.png", Color.White, 0)
                    Else
                        IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/flat1b.png", Color.White, 0)
                    End If
                Else
                    IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/sea1b.png", Color.White, 0)
                End If
            Next
            'texts
            posX = 10
            posY = 370 + offsetY
            If mountainCount > 0 Then
                str = "Mountainous: " & mountainPct.ToString & "%"
                IO_AddText(str, posX, posY, 320, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                posX = posX + (mountainCount * 75)
            End If
            ' The plains label here goes 200 pixels past the end of the mountain tiles, with no
            ' clamping between 300 and 450 as on page 3060.
            If plainsCount > 0 Then
                If mountainCount > 0 Then posX = posX + 200
                str = "Plains: " & plainsPct.ToString & "%"
                IO_AddText(str, posX, posY, 320, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
                posX = posX + (plainsCount * 75)
            End If
            If seaCount > 0 Then
                str = "Oceans: " & oceanPct.ToString & "%"
                posX = 600
                IO_AddText(str, posX, posY, 320, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            End If
            ' Rain clouds here use a fixed centre x of 450 and a spacing of 60, so unlike page
            ' 3060 this part does not vary between renders.
            offsetY = 135
            'clouds and rainfall
            posX = 450
            posY = 180 + offsetY
            picWidth = 100
            picHeight = 75
            cloudGap = 60
            If rainfall >= 10 Then
                If rainfall < 50 Then 'rain a bit
                    IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/cloud4.png", Color.White, 0)
                ElseIf rainfall < 200 Then
                    IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/cloud3.png", Color.White, 0)
                ElseIf rainfall < 500 Then
                    IO_AddTemporaryPic(posX - cloudGap, posY, picWidth, picHeight, "shadow/random/cloud3.png", Color.White, 0)
                    IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/cloud3.png", Color.White, 0)
                ElseIf rainfall < 800 Then
                    IO_AddTemporaryPic(posX - cloudGap, posY, picWidth, picHeight, "shadow/random/cloud2.png", Color.White, 0)
                    IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/cloud3.png", Color.White, 0)
                ElseIf rainfall < 1200 Then
                    IO_AddTemporaryPic(posX - cloudGap, posY, picWidth, picHeight, "shadow/random/cloud2.png", Color.White, 0)
                    IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/cloud2.png", Color.White, 0)
                    IO_AddTemporaryPic(posX + cloudGap, posY, picWidth, picHeight, "shadow/random/cloud3.png", Color.White, 0)
                ElseIf rainfall < 1700 Then
                    IO_AddTemporaryPic(posX - cloudGap, posY, picWidth, picHeight, "shadow/random/cloud1.png", Color.White, 0)
                    IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/cloud2.png", Color.White, 0)
                    IO_AddTemporaryPic(posX + cloudGap, posY, picWidth, picHeight, "shadow/random/cloud2.png", Color.White, 0)
                ElseIf rainfall < 2500 Then
                    IO_AddTemporaryPic(posX - cloudGap, posY, picWidth, picHeight, "shadow/random/cloud1.png", Color.White, 0)
                    IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/cloud1.png", Color.White, 0)
                    IO_AddTemporaryPic(posX + cloudGap, posY, picWidth, picHeight, "shadow/random/cloud2.png", Color.White, 0)
                Else
                    IO_AddTemporaryPic(posX - cloudGap, posY, picWidth, picHeight, "shadow/random/cloud1.png", Color.White, 0)
                    IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/cloud1.png", Color.White, 0)
                    IO_AddTemporaryPic(posX + cloudGap, posY, picWidth, picHeight, "shadow/random/cloud1.png", Color.White, 0)
                End If
            End If
            str = "Rainfall: " & vbCrLf & rainfall.ToString & " mm/year"
            IO_AddText(str, 600, posY + 6, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

            ' Compound bars here admit only rows with at least 100 ppm and draw at most four bars
            ' (Math.Min(Counter, 3)). Bars scale to 120 pixels for the whole atmosphere and have
            ' their bottom at y 240.
            candidates = New SimpleList
            For idx = 0 To game.Data.StringListObj(compoundListId).Length
                If CInt(Val(game.Data.StringListObj(compoundListId).Data(idx, 1))) >= 100 Then
                    candidates.Add(CInt(Val(game.Data.StringListObj(compoundListId).Data(idx, 0))), CInt(Val(game.Data.StringListObj(compoundListId).Data(idx, 1))), 0, 0, 0, 0, 0, True, False)
                End If
            Next
            candidates.ReverseSort()
            barIndex = -1
            For idx = 0 To Math.Min(candidates.Counter, 3)
                barIndex = barIndex + 1
                compoundId = candidates.Id(idx) 'abiotic component id
                ppm = candidates.Weight(idx) 'abiotic component PPM
                If ppm >= 100 Then
                    nameText = game.Data.StringListObj(compoundNameListId).GetData(0, compoundId, 1) 'pick abiotic component name
                    barHeight = CInt(120 * (ppm / 1000000)) 'bar height
                    barHeight = barHeight + 5 'empty bar at 0% so we see white color too
                    posX = barIndex * 80 + 430
                    ' Fewer than four bars are centred on the four-bar span. With two compounds
                    ' (Counter 1) each bar shifts 80, giving x 510 and 590. With one compound the
                    ' shift is 120, giving 550. Every layout stays centred on x 570.
                    If candidates.Counter < 3 Then posX = posX + (3 - candidates.Counter) * 40 'formula to center lower # of bars
                    picWidth = 40 'bar width
                    posY = 240 - barHeight
                    picHeight = barHeight
                    IO_AddTemporaryPic(posX, posY, picWidth, picHeight, "shadow/random/whiteblock.png", Color.White, 0)
                    IO_AddText(Math.Round(ppm / 10000, 2).ToString & "%", posX, posY + picHeight + 10, 120, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    IO_AddText(nameText, posX, posY + picHeight + 25, 120, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                End If
            Next

            'stats table
            picWidth = 343
            ' A four-row stats table. Labels start at y 558, and values start at 412 + 140 = 552,
            ' sitting 6 pixels higher as in the other tables.
            picHeight = 166
            IO_AddTemporaryPic(-20, 540, picWidth, picHeight, "shadow/random/tabular1.png", Color.White, 0)

            posX = 0
            posY = 558
            IO_AddText("Gravity", posX, posY, 302, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Temperature", posX, posY + 36, 338, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Planet age", posX, posY + (36 * 2), 374, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Map size", posX, posY + (36 * 3), 398, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            'text cells
            posX = 162
            posY = 412
            posY += 140
            str = Math.Round(gravity / 100, 2).ToString & "g"
            IO_AddText(str, posX, posY, 200, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            str = temperature.ToString & "°C"
            IO_AddText(str, posX, posY + 36, 200, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            str = Math.Round(planetAge / 1000, 1).ToString & " bil."
            IO_AddText(str, posX, posY + (36 * 2), 200, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            str = game.Data.MapObj(0).MapWidth.ToString & "x" & game.Data.MapObj(0).MapHeight.ToString
            IO_AddText(str, posX, posY + (36 * 3), 200, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

            'text module: monitors
            picWidth = 550
            ' The hazard table goes at x 315 beside the stats table, with the same rows and
            ' wording as page 3900.
            picHeight = 200
            posX = 315
            posY = 558
            IO_AddTemporaryPic(posX - 20, 540, picWidth, picHeight, "shadow/random/tabular2.png", Color.White, 0)
            'footer
            IO_AddTemporaryPicRect(New Rectangle(0, 14, picWidth, 36), posX - 20, posY + 180 - 7, picWidth, 36, "shadow/random/tabular2.png", Color.White, 0, "", -1, "", -1)

            'header
            IO_AddText("Atmos Human Hazard", posX, posY, 302, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Xenobiological Hazard", posX, posY + 36, 338, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Atmos Farming Hazard", posX, posY + (36 * 2), 374, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Alien Tissue Nutrition.", posX, posY + (36 * 3), 398, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Vegetation Level", posX, posY + (36 * 4), 434, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            IO_AddText("Hazard Exposure Level", posX, posY + (36 * 5), 434, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

            'text cells
            posX = posX + 252
            posY = posY - 6
            If atmosHazard = 0 Then
                str = "None"
            ElseIf atmosHazard = 1 Then
                str = "Imperfect"
            ElseIf atmosHazard = 2 Then
                str = "Insufficient"
            ElseIf atmosHazard = 3 Then
                str = "Toxic"
            ElseIf atmosHazard = 4 Then
                str = "Insidious"
            Else
                str = "N/a"
            End If
            IO_AddText(str, posX, posY, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            If xenoHazard = 0 Then
                str = "None"
            ElseIf xenoHazard = 1 Then
                str = "Irritant"
            ElseIf xenoHazard = 2 Then
                str = "Hostile"
            ElseIf xenoHazard = 3 Then
                str = "Aggresive"
            ElseIf xenoHazard = 4 Then
                str = "Deadly"
            Else
                str = "N/a"
            End If
            IO_AddText(str, posX, posY + 36, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            If farmingHazard = 0 Then
                str = "None"
            ElseIf farmingHazard = 1 Then
                str = "Minor"
            ElseIf farmingHazard = 2 Then
                str = "Medium"
            ElseIf farmingHazard = 3 Then
                str = "Major"
            ElseIf farmingHazard = 4 Then
                str = "Toxic"
            Else
                str = "N/a"
            End If
            IO_AddText(str, posX, posY + 72, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

            If nutrition = 0 And vegetation > 0 Then
                str = "Full value"
            ElseIf nutrition = 1 Then
                str = "Good value"
            ElseIf nutrition = 2 Then
                str = "Reduced value"
            ElseIf nutrition = 3 Then
                str = "Low value"
            ElseIf nutrition = 4 Then
                str = "Zero value"
            Else
                str = "N/a"
            End If
            IO_AddText(str, posX, posY + 108, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            If vegetation = 0 Then
                str = "None"
            ElseIf vegetation = 1 Then
                str = "Moss and grass"
            ElseIf vegetation = 2 Then
                str = "Shrubs and bush"
            ElseIf vegetation = 3 Then
                str = "Forests"
            ElseIf vegetation = 4 Then
                str = "Cloud forests"
            Else
                str = "N/a"
            End If
            IO_AddText(str, posX, posY + 144, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

            str = GetHazardLevelName(hazardExposure)
            IO_AddText(str, posX, posY + 180, 300, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

            'zone values on the map
            zoneMatrix = New AIMatrix(game.DC2AIObj)
            ' Fills an AIMatrix with each hex's value of the "Zones" hex variable found in
            ' datalib, using the same inclusive bounds as the other map loops.
            zoneLibVar = game.Data.FindLibVar("Zones", datalib)
            For hx = 0 To mapWidth
                For hy = 0 To mapHeight
                    zoneMatrix.Value(hx, hy) = game.Data.MapObj(0).HexObj(hx, hy).GetHexLibVarValue(zoneLibVar)
                Next
            Next
            ' Existing labels are cleared before the zone labels are set.
            ExecClearAllLabels(-1, -1, 0, 0, "")
            ' For each zone row, a positive location id in column 6 labels that location's hex
            ' with its name. A column 1 value of 2 adds a second label at the hex in columns 10
            ' and 11, using column 7's text. One row can produce both labels.
            For idx = 0 To game.Data.StringListObj(zoneListId).Length
                locId = CInt(Val(game.Data.StringListObj(zoneListId).Data(idx, 6)))
                If locId > 0 Then
                    locNr = game.HandyFunctionsObj.GetLocationByID(locId)
                    hx = game.Data.LocObj(locNr).X
                    hy = game.Data.LocObj(locNr).Y
                    ExecSetLabel(hx, hy, 1, 1, game.Data.LocObj(locNr).Name)
                End If
                If CInt(Val(game.Data.StringListObj(zoneListId).Data(idx, 1))) = 2 Then
                    hx = CInt(Val(game.Data.StringListObj(zoneListId).Data(idx, 10)))
                    hy = CInt(Val(game.Data.StringListObj(zoneListId).Data(idx, 11)))
                    str = game.Data.StringListObj(zoneListId).Data(idx, 7)
                    ExecSetLabel(hx, hy, 2, 1, str)
                End If
            Next
        End If
    End Sub

End Class
