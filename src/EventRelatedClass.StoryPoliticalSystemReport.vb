Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Systems 1–9 form three families of three: 1–3, 4–6 and 7–9. The orderly-change checks tie
    ''' these to the Democracy, Meritocracy and Autocracy profiles. The current system sits in the
    ''' middle row. The blocks above and below lead to the other two families, and the side blocks
    ''' lead to moves within the family. Each path's colour rates how close its conditions are:
    ''' Colour0 met, Colour1 close, Colour2 further, Colour3 far.
    ''' </summary>
    Public Sub ExecHardcodedStory_PoliticalSystemReport(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        ' Creates a Political System Report to inform the player as to what paths are open
        Dim i As Integer
        Dim temp As Integer
        Dim temp2 As Integer
        Dim EventText As String
        Dim LibID As Integer
        ' zzXOffset and zzYOffset form the drawing cursor. Both start at 0. zzYOffset grows by the
        ' heights of the title and intro text. From the grid onward, both are recomputed from
        ' fixed anchors before each block is drawn rather than carried forward.
        Dim zzXOffset As Integer
        Dim zzYOffset As Integer

        Dim factionid As Integer
        Dim playerfactionidtemp As Integer
        ' secsData and secsPolitical are the library names handed to CheckStringlistID along with
        ' a number. GetStringListByID then turns the result into the index that every read below
        ' passes to game.Data.StringListObj.
        Dim secsData As String = "SE_Data"
        Dim secsPolitical As String = "SE_Politics"
        Dim ssid As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim sssystem As Integer
        Dim sssysRounds As Integer
        Dim sssystemType As Integer
        Dim ssStatus As Integer

        Dim compuLevel As Integer
        Dim currentSystem As Integer
        Dim currentSystemRounds As Integer

        Dim cooldownPDL As Integer
        Dim cooldownPCS As Integer
        Dim cooldownOPL As Integer
        Dim cooldownMCP As Integer
        Dim cooldownBDL As Integer

        Dim cooldownSyndicLevel As Integer
        Dim cooldownUnplug As Integer
        Dim cooldownFanaticLevel As Integer
        Dim cooldownFeudalLevel As Integer

        Dim fanaticLevel As Integer
        Dim feudalLevel As Integer
        Dim virtus As Integer

        Dim scoreTyranny As Integer
        Dim scoreOligarchy As Integer

        Dim lastSystemChange As Integer

        Dim confirmD As String
        Dim confirmP As String
        Dim confirmA As String
        Dim confirmU As String

        Dim ParliamentExists As Boolean
        Dim SenateExists As Boolean
        Dim PolitburoExists As Boolean
        Dim politicalSystem As String

        Dim Colour0 As Color
        Dim Colour1 As Color
        Dim Colour2 As Color
        Dim Colour3 As Color

        Dim systemMaxLevel As Integer
        Dim systemMaxLevel2 As Integer

        Dim demographicsInfrastructuretemp As Integer

        Dim helperValue As Integer
        Dim helperValue2 As Integer
        Dim politburoRow As Integer

        ' All per-faction values below are keyed by the regime whose turn it is.
        playerfactionidtemp = game.Data.RegimeObj(game.Data.Turn).id
        ' factionid and playerfactionidtemp hold the same id from here on, so reads keyed by
        ' either one land on the same regime's entries in RegimeCharactersList.
        factionid = playerfactionidtemp

        Dim factionStatusList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(secsData, 372, 0, 0))
        Dim leaderlist As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(secsData, 191, 0, 0))
        Dim popsupportlist As Integer
        Dim temporarygraphicslist As Integer
        popsupportlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(secsData, 196, 0, 0))
        temporarygraphicslist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(secsData, 204, 0, 0))
        leaderlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(secsData, 191, 0, 0))
        Dim dataList123 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(secsData, 123, 0, 0))
        Dim dataList148 As Integer
        Dim dataList144 As Integer
        Dim dataList184 As Integer
        Dim dataList185 As Integer
        Dim dataList189 As Integer
        Dim dataList188 As Integer
        Dim dataList186 As Integer
        Dim dataList190 As Integer
        Dim dataList187 As Integer
        Dim dataList200 As Integer
        Dim dataList143 As Integer
        Dim RegimeCharactersList As Integer
        Dim compuList As Integer
        Dim secsPoliticalStringlist As Integer
        Dim secsPoliticalStringlist2 As Integer
        Dim syndicVoteList As Integer
        dataList148 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(secsData, 148, 0, 0))
        dataList144 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(secsData, 144, 0, 0))
        dataList184 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(secsData, 184, 0, 0))
        dataList185 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(secsData, 185, 0, 0))
        dataList189 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(secsData, 189, 0, 0))
        dataList188 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(secsData, 188, 0, 0))
        dataList186 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(secsData, 186, 0, 0))
        dataList190 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(secsData, 190, 0, 0))
        dataList187 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(secsData, 187, 0, 0))
        dataList200 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(secsData, 200, 0, 0))
        ' From here the lookups go through DrawMod.TGame and its EventRelatedObj rather than game
        ' and this class's own CheckStringlistID. The library and number pairs are passed the same
        ' way.
        dataList143 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(secsData, 143, 0, 0))
        RegimeCharactersList = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(secsData, 210, 0, 0))
        compuList = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(secsData, 306, 0, 0))
        secsPoliticalStringlist = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(secsPolitical, 572, 0, 0))
        secsPoliticalStringlist2 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(secsPolitical, 573, 0, 0))
        ' syndicVoteList is looked up with the same library and number as dataList200, so the two
        ' hold the same list index. Only syndicVoteList is read below, for the Syndic vote.
        syndicVoteList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(secsData, 200, 0, 0))

        ' Val takes the leading number of the stored text, so an entry that does not start with a
        ' number reads as 0. The checks below treat that like a zero score or no cooldown.
        compuLevel = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "compuLevel", 2))
        cooldownPDL = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "uprisingPDL", 2))
        cooldownPCS = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "uprisingPCS", 2))
        cooldownOPL = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "coupOPL", 2))
        cooldownMCP = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "coupMCP", 2))
        cooldownBDL = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "palaceBDL", 2))
        feudalLevel = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "feudalLevel", 2))
        fanaticLevel = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "fanaticLevel", 2))
        virtus = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "virtus", 2))
        scoreTyranny = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "tyrannyScore", 2))
        scoreOligarchy = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "oligarchyScore", 2))
        ' sssystem and currentSystem read the same key, but currentSystem is the one that drives
        ' the layout and every branch below.
        sssystem = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "currentSystem", 2))
        currentSystemRounds = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "currentSystemRounds", 2))


        ' Despite its name, sssysRounds reads the currentSystemLevel key.
        sssysRounds = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, playerfactionidtemp, 1, "currentSystemLevel", 2))
        ' The upper and lower path sections compare currentSystem with >= and <=, so any integer
        ' takes some branch there; a value of 0 is treated like the 1–3 family. The High Virtus,
        ' Low Virtus and level sections react only to exact values from 1 to 9. The Ideology
        ' section runs for every value other than 3, 6 and 9.
        currentSystem = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, playerfactionidtemp, 1, "currentSystem", 2))
        ' demographicsInfrastructuretemp holds the heart value. It only feeds the cube-law chance
        ' CInt(100 × ((heart − 1) / 80)³), so heart 1 gives 0 before any later scaling.
        demographicsInfrastructuretemp = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, playerfactionidtemp, 1, "heart", 2))
        ' Despite their names, sssystemType, systemMaxLevel and systemMaxLevel2 hold the
        ' Democracy, Meritocracy and Autocracy profiles.
        sssystemType = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, playerfactionidtemp, 1, "democracy", 2))
        systemMaxLevel = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, playerfactionidtemp, 1, "meritocracy", 2))
        systemMaxLevel2 = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, playerfactionidtemp, 1, "autocracy", 2))

        Dim LeaderData As New SimpleList

        Dim plCharId As Integer = Helper_GetCharacterId(playerfactionidtemp, 8, 0, 0, -1)

        ' compuTechLevel is the regime's techLevel entry. The install paths compare it with a flat
        ' 5, and the Computer level path asks for 5 plus the current compuLevel.
        Dim compuTechLevel As Integer = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "techLevel", 2))
        Dim syndicId As Integer = republicaObj.Helper_GetSyndicFactionID(factionid)
        Dim syndicSupport As Integer = 0
        ' With no Syndic faction the vote stays 0. That fails the vote checks and leaves the
        ' Virtus margins unreduced.
        If (syndicId > 0) Then
            ' The vote is read with the Syndic id and field 11. The checks below compare it as a
            ' whole percentage: 5 for the Low Virtus install path and 25 for the Ideology path.
            syndicSupport = Val(game.Data.StringListObj(syndicVoteList).GetData(0, syndicId, 11))
        End If

        ' These four decision cooldowns hold a round number. A path treats its cooldown as active
        ' while that number is above game.Data.Round, so 0 or any past round means none. Example:
        ' cooldownUnplug 120 in round 110 adds a wait line that names round 120.
        cooldownSyndicLevel = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "cooldownSyndicLevel", 2))
        cooldownUnplug = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "cooldownUnplug", 2))
        cooldownFanaticLevel = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "cooldownFanaticLevel", 2))
        cooldownFeudalLevel = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "cooldownFeudalLevel", 2))

        ' The merge and downgrade steps compare these colours with =, so the four must stay
        ' distinct. If two were equal, a step meant for one rank would also hit the other.
        Colour0 = Color.Green
        Colour1 = Color.Yellow
        Colour2 = Color.LightBlue
        Colour3 = Color.Red
        Dim recentSystemitemCheck As Boolean

        recentSystemitemCheck = False

        ' ssStatus holds a list index, not a status value. The three FindRow2 calls search that
        ' list for the player's regime with different column arguments, one per chamber.
        ssStatus = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(secsData, 388, 0, 0))
        ' A row index above -1 means the player has that chamber.
        helperValue = Val(game.Data.StringListObj(ssStatus).FindRow2(1, 11, 0, playerfactionidtemp))
        helperValue2 = Val(game.Data.StringListObj(ssStatus).FindRow2(1, 28, 0, playerfactionidtemp))
        politburoRow = Val(game.Data.StringListObj(ssStatus).FindRow2(1, 29, 0, playerfactionidtemp))

        If helperValue > -1 Then
            ParliamentExists = True
        End If
        If helperValue2 > -1 Then
            SenateExists = True
        End If
        If politburoRow > -1 Then
            PolitburoExists = True
        End If

        EventText = ""
        politicalSystem = ""

        ' When more than one chamber exists, the last line wins for politicalSystem. Every path
        ' section below instead tests ParliamentExists first, then SenateExists. It sends all
        ' other cases, including no chamber at all, to its Politburo-style Else branch.
        If ParliamentExists Then politicalSystem = "Parliament"
        If SenateExists Then politicalSystem = "Senate"
        If PolitburoExists Then politicalSystem = "Politburo"

        ' The story id goes in as a hidden field named STORYID before any visible content is
        ' added.
        IO_AddHidden("STORYID", storyId)
        LibID = CheckGetEventByLib("SE_Present", 517, 0, 0)

        confirmP = game.EventRelatedObj.republicaObj.Helper_GetSystemName2(currentSystem)

        EventText = "Political System Report"
        ' Helper_TextIntro returns the height it used, so the cursor moves down past the title.
        ' The intro text, wrapped at 560 px, then adds its own returned height, and a 10 px gap
        ' follows.
        zzYOffset += Helper_TextIntro(EventText, 1, 0, 0)


        EventText = "You are currently in the Political System '" + confirmP + "'. Below you are presented with all the possible paths towards other Political Systems. Mouse over them for more info."
        zzYOffset += IO_AddTextAndReturnHeight(EventText, 0, zzYOffset, 560, IO_ColNr.Black, IO_FontNr.Regular)
        zzYOffset = zzYOffset + 10


        ' Background art exists for systems 1–9 only; other values draw no background.
        If currentSystem >= 1 And currentSystem <= 9 Then
            ' The background covers 820 × 458 and is tinted white at alpha 80, so it shows faintly
            ' behind the blocks. It is drawn before the grid offset is applied, so it starts at x
            ' 0.
            IO_AddTemporaryPic(zzXOffset, zzYOffset, 820, 458, "shadow/politics/back" & currentSystem.ToString & ".png", Color.FromArgb(80, 255, 255, 255), 0)
        End If

        Dim picWidth As Integer
        Dim picHeight As Integer
        Dim spacing As Integer
        Dim columnCount As Integer

        ' The grid uses 264 × 132 cells with 8 px gaps. The top row starts at temp2, the middle
        ' row at temp2 + 140 and the bottom row at temp2 + 280. System blocks are 155 × 46 and
        ' path blocks are 99 × 39.
        picWidth = 264
        picHeight = 132
        spacing = 8
        columnCount = 0


        ' Systems 2, 5 and 8 get paths on both sides, so the current block starts a full cell (264
        ' + 8 = 272) in. The others start half a cell (132 + 8 = 140) in.
        If currentSystem = 2 Or currentSystem = 5 Or currentSystem = 8 Then
            columnCount = 3
            zzXOffset += picWidth + spacing
        Else
            columnCount = 2
            zzXOffset += CInt(picWidth / 2) + spacing
        End If


        ' temp and temp2 are the grid origin. Every row position below comes from temp2, and the
        ' current block's x comes from temp. Later sections then work from the block1 and
        ' block1Box anchors.
        temp = zzXOffset
        temp2 = zzYOffset


        confirmA = confirmP
        ' Spaces become line breaks, so a name of several words is drawn one word per line inside
        ' the block.
        confirmA = confirmA.Replace(" ", vbNewLine)

        ' CInt((264 − 155) / 2) = CInt(54.5) = 54 with banker's rounding. This centres the
        ' 155-wide block in a 264-wide cell.
        zzXOffset = temp + CInt((picWidth - 155) / 2)

        If currentSystem = 3 Or currentSystem = 6 Or currentSystem = 9 Then
            zzXOffset += CInt(picWidth / 2) + spacing
        End If
        ' With the cursor starting at x 0, system 1 lands at 140 + 54 − 100 = 94, system 2 at 272
        ' + 54 = 326, and system 3 at 140 + 54 + 140 = 334. Systems 4–9 follow the same pattern by
        ' their position in the family.
        If currentSystem = 1 Or currentSystem = 4 Or currentSystem = 7 Then
            zzXOffset -= 100
        End If

        ' This centres the 46-high block in the middle row: temp2 + 132 + 8 + 66 − 23 = temp2 +
        ' 183.
        zzYOffset = temp2 + picHeight + spacing + CInt(picHeight / 2) - 23

        ' confirmD is the hover text for the current block only. confirmP keeps the same name with
        ' its spaces, for the intro sentence.
        confirmD = "Your current Political System Is " + game.EventRelatedObj.republicaObj.Helper_GetSystemName2(currentSystem) + "."

        ' The tinted layer carries the hover text. The plain layer is added second at the same
        ' rectangle; keep the pair together and in this order.
        IO_AddTemporaryPic(zzXOffset, zzYOffset, 155, 46, "shadow/politics/polblock1col.png", Color.Green, 0, confirmD, -1, "", 0)
        IO_AddTemporaryPic(zzXOffset, zzYOffset, 155, 46, "shadow/politics/polblock1.png", Color.White, 0)

        ' Names that wrapped onto two lines start 10 px higher so both lines stay inside the 46 px
        ' block.
        If InStr(confirmA, vbNewLine) > 0 Then
            IO_AddTextCenter(confirmA, zzXOffset, zzYOffset - 1, 155, IO_ColNr.Black, IO_FontNr.RegularBold)
        Else
            IO_AddTextCenter(confirmA, zzXOffset, zzYOffset + 9, 155, IO_ColNr.Black, IO_FontNr.RegularBold)
        End If

        ' block1StartX, block1EndX, block1StartY and block1EndY are the anchors that the side
        ' paths, arrows and midpoints below measure from. They capture the cursor before any later
        ' zzXOffset change.
        Dim block1StartX As Integer = zzXOffset
        Dim block1EndX As Integer = block1StartX + 155
        Dim block1StartY As Integer = zzYOffset
        Dim block1EndY As Integer = block1StartY + 46

        Dim block2Name As String = ""
        Dim block2Center As String = ""
        confirmU = ""

        ' The block1Box values repeat the same rectangle. The upper, lower and Ideology sections
        ' mostly read these, while the side sections mostly read the block1 ones.
        Dim block1BoxStartX As Integer = zzXOffset
        Dim block1BoxStartY As Integer = zzYOffset
        Dim block1BoxEndX As Integer = zzXOffset + 155
        Dim block1BoxEndY As Integer = zzYOffset + 46

        Dim block2StartX As Integer
        Dim Block2EndX As Integer
        Dim block2StartY As Integer
        Dim block2EndY As Integer

        Dim block1Colour As Color
        Dim block2Colour As Color
        Dim savedBlockColour As Color

        Dim nameblock As String = ""
        ' cooldown, despite its name, marks a path that has no Orderly Change option. When it is
        ' True, no Orderly Change block is drawn, the revolution block is drawn roughly centred
        ' with straight arrows, and the revolution colour stands in for the missing orderly colour
        ' when the target block is coloured.
        Dim cooldown As Boolean
        ' block2Target holds the system the path being built leads to, and it stays 0 until a
        ' branch picks one. The Ideology section later reads its value as a flag.
        Dim block2Target As Integer = 0
        cooldown = False
        confirmU = ""

        Dim cooldownHelper1 As Integer
        Dim cooldownHelper2 As Integer

        ' This is the upper path. The families cycle: 7–9 lead up to 4, 4–6 up to 1, and 1–3 up to
        ' 7 by revolution only.
        If currentSystem >= 7 Then

            block2Target = 4
            ' This is the distance from the orderly-change target: the Meritocracy shortfall below
            ' 50 plus the Autocracy excess over 30. Example: Meritocracy 40 and Autocracy 35 give
            ' 10 + 5 = 15, which is Colour2. A surplus on one profile offsets the other, so the
            ' value can fall under 15 while the condition still fails.
            cooldownHelper1 = (50 - systemMaxLevel) + (systemMaxLevel2 - 30)

            ' The Meritocracy limit includes its bound and the Autocracy limit excludes it, so
            ' Meritocracy 50 passes and Autocracy 30 fails. Example: Meritocracy 50 and Autocracy
            ' 29 give a green Orderly Change block.
            If systemMaxLevel >= 50 And systemMaxLevel2 < 30 Then
                block2Name = "✓ You need Meritocracy Profile >= 50 And Autocracy Profile < 30. Currently Meritocracy Profile Is " + systemMaxLevel.ToString + " And Autocracy Profile Is " + systemMaxLevel2.ToString + "."
                block1Colour = Colour0
            Else
                block2Name = "✖ You need Meritocracy Profile >= 50 And Autocracy Profile < 30. Currently Meritocracy Profile Is " + systemMaxLevel.ToString + " And Autocracy Profile Is " + systemMaxLevel2.ToString + "."
                ' The near-miss colours come from the summed distance: under 15 gives Colour1 and
                ' under 30 gives Colour2. Example: Meritocracy 45 and Autocracy 30 give 5 + 0 = 5,
                ' so the block is Colour1 even though the condition fails.
                If cooldownHelper1 < 15 Then
                    block1Colour = Colour1
                ElseIf cooldownHelper1 < 30 Then
                    block1Colour = Colour2
                Else
                    block1Colour = Colour3
                End If
            End If

            nameblock = "Palace Revolution"
            ' At the 1000 BDL bar the chance is 100 × 1000 / 5000 = 20%, so a met Palace
            ' Revolution never shows less than 20%.
            If cooldownBDL >= 1000 Then

                ' The chance grows linearly with BDL and caps at 100% from 5000 points. Example:
                ' 2000 BDL gives 100 × 2000 / 5000 = 40%.
                cooldownHelper2 = Math.Min(100, CInt(100 * cooldownBDL / 5000))
                confirmU = "✓ You need a BDL (Bureaucratic Decline Level) Of at least 1000 points. You currently have " + cooldownBDL.ToString + " BDL points."
                confirmU = confirmU + vbNewLine + vbNewLine + "Chance For the Palace Revolution triggering Is " + cooldownHelper2.ToString + "% chance per round."
                block2Colour = Colour0
            Else
                confirmU = "✖ You need a BDL (Bureaucratic Decline Level) Of at least 1000 points. You currently have " & cooldownBDL.ToString & " BDL points."
                ' The near-miss steps sit at two thirds and one third of the 1000 BDL bar.
                If cooldownBDL > 666 Then
                    block2Colour = Colour1
                ElseIf cooldownBDL > 333 Then
                    block2Colour = Colour2
                Else
                    block2Colour = Colour3
                End If
            End If

        ElseIf currentSystem >= 4 Then

            block2Target = 1
            ' This uses the same distance measure, with Democracy as the profile to raise to 50
            ' and Meritocracy as the one to keep under 30.
            cooldownHelper1 = (50 - sssystemType) + (systemMaxLevel - 30)
            ' Example: Democracy 55 and Meritocracy 20 meet this condition. Democracy 45 and
            ' Meritocracy 35 fail it, with a distance of 5 + 5 = 10, which gives Colour1.
            If sssystemType >= 50 And systemMaxLevel < 30 Then
                block2Name = "✓ You need Democracy Profile >= 50 And Meritocracy Profile < 30. Currently Democracy Profile Is " + sssystemType.ToString + " And Meritocracy Profile Is " + systemMaxLevel.ToString + "."
                block1Colour = Colour0
            Else
                block2Name = "✖ You need Democracy Profile >= 50 And Meritocracy Profile < 30. Currently Democracy Profile Is " + sssystemType.ToString + " And Meritocracy Profile Is " + systemMaxLevel.ToString + "."
                If cooldownHelper1 < 15 Then
                    block1Colour = Colour1
                ElseIf cooldownHelper1 < 30 Then
                    block1Colour = Colour2
                Else
                    block1Colour = Colour3
                End If
            End If

            nameblock = "Popular Uprising"
            ' The PCS bar drops one point for every 100 PDL above 1000. The division is
            ' floating-point, so PDL 1550 gives a bar of 14.5. Example: PDL 1500 lowers the bar to
            ' 15%.
            If cooldownPDL >= 1000 And cooldownPCS >= 20 - (cooldownPDL - 1000) / 100 Then

                ' The chance is (5 + PCS/10) scaled by PDL/1000, and each step is rounded with
                ' CInt, which uses banker's rounding. Example: PCS 20 and PDL 1500 give 5 + 2 = 7,
                ' then 7 × 1.5 = 10.5, which CInt rounds to 10%.
                helperValue = 5 + CInt(cooldownPCS / 10)
                ' The branch requires PDL of at least 1000, so the PDL factor only scales the
                ' chance upward. At exactly 1000 the chance equals 5 + CInt(PCS / 10).
                helperValue = CInt(helperValue * cooldownPDL / 1000)
                cooldownHelper2 = Math.Min(100, helperValue)
                confirmU = "✓ You need a PDL (Private Decline Level) Of at least 1000 points a PDS (Popular Complicity Score) percentage Of 20%. You currently have " + cooldownPDL.ToString + " PDL And " + cooldownPCS.ToString + "% PCS."
                confirmU += vbNewLine + vbNewLine + "Note that the 20% bar For PDS Is diminished With -1% For every 100 pts Of PDL above 1000."
                confirmU = confirmU + vbNewLine + vbNewLine + "Chance For the Popular Uprising triggering Is " + cooldownHelper2.ToString + "% chance per round."
                block2Colour = Colour0
            Else
                ' The near-miss colours measure how far PCS is below the sliding bar. Within 5
                ' points with PDL above 666 gives Colour1; within 10 points with PDL above 333
                ' gives Colour2.
                If cooldownPDL > 666 And cooldownPCS - (20 - (cooldownPDL - 1000) / 100) >= -5 Then
                    block2Colour = Colour1
                ElseIf cooldownPDL > 333 And cooldownPCS - (20 - (cooldownPDL - 1000) / 100) >= -10 Then
                    block2Colour = Colour2
                Else
                    block2Colour = Colour3
                End If
                confirmU = "✖ You need a PDL (Private Decline Level) Of at least 1000 points a PDS (Popular Complicity Score) percentage Of 20%. You currently have " + cooldownPDL.ToString + " PDL And " + cooldownPCS.ToString + "% PCS."
                confirmU += vbNewLine + vbNewLine + "Note that the 20% bar For PDS Is diminished With -1% For every 100 pts Of PDL above 1000."
            End If
        ElseIf currentSystem <= 3 Then

            block2Target = 7
            ' From this family the upper path is revolution only, so no Orderly Change block is
            ' drawn and the revolution block is centred instead.
            cooldown = True
            nameblock = "Military Coup"
            ' Both bars include their bound. At the minimum, MCP 50 and OPL 1000, the chance is 5
            ' + 5 = 10, scaled by 1.0, so 10%.
            If cooldownOPL >= 1000 And cooldownMCP >= 50 Then
                ' This has the same shape as the uprising chance, driven by MCP and OPL. Example:
                ' MCP 60 and OPL 1200 give 5 + 6 = 11, then 11 × 1.2 = 13.2, shown as 13%.
                helperValue = 5 + CInt(cooldownMCP / 10)
                helperValue = CInt(helperValue * cooldownOPL / 1000)
                cooldownHelper2 = Math.Min(100, helperValue)
                confirmU = "✓ You need an OPL (Outside Pressure Level) Of at least 1000 points an MCP (Military Coup Potential) percentage Of 50%. You currently have " + cooldownOPL.ToString + " OPL And " + cooldownMCP.ToString + "% MCP."
                confirmU = confirmU + vbNewLine + vbNewLine + "Chance For the Military Coup triggering Is " + cooldownHelper2.ToString + "% chance per round."
                block2Colour = Colour0
            Else
                ' The near-miss steps sit at roughly two thirds and one third of both bars (OPL
                ' 1000, MCP 50).
                If cooldownOPL > 666 And cooldownMCP > 33 Then
                    block2Colour = Colour1
                ElseIf cooldownOPL > 333 And cooldownMCP > 16 Then
                    block2Colour = Colour2
                Else
                    block2Colour = Colour3
                End If
                confirmU = "✖ You need an OPL (Outside Pressure Level) Of at least 1000 points an MCP (Military Coup Potential) percentage Of 50%. You currently have " + cooldownOPL.ToString + " OPL And " + cooldownMCP.ToString + "% MCP."

            End If
        End If

        ' Each of the three branches above writes confirmU, so this check runs whenever a
        ' revolution tooltip has been built. The guard only skips an empty or one-character text.
        If confirmU.Length > 1 Then

            lastSystemChange = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "lastSystemChange", 2))
            ' A revolution cannot follow within 20 rounds of the last system change, and a value
            ' of 0 means no change is recorded. Example: Round 100 with lastSystemChange 90 gives
            ' 90 − 80 = 10 rounds left.
            If lastSystemChange > 0 And lastSystemChange > game.Data.Round - 20 Then
                ' helperValue is reused as scratch here. Its earlier value, the Parliament row,
                ' was already turned into ParliamentExists, so nothing later reads the old row.
                helperValue = lastSystemChange - (game.Data.Round - 20)
                ' The wait only downgrades a met path to Colour1; colours that are already worse
                ' stay as they are.
                If block2Colour = Colour0 Then block2Colour = Colour1
                confirmU = confirmU + vbNewLine + vbNewLine + "✖ Revolution cooldown timer needs to get to 0 first. " & helperValue.ToString & " Rounds left. "
            End If
        End If

        If cooldown = False Then

            confirmA = "Orderly Change"
            ' 78 − 119 = −41, so the Orderly Change block sits 41 px left of the current block,
            ' leaving the right side for the revolution block.
            zzXOffset = block1BoxStartX + (78 - 119)
            ' The 39-high path block spans temp2 + 113 to temp2 + 152. That places it between the
            ' top target block (temp2 + 43 to temp2 + 89) and the current block at temp2 + 183,
            ' and the two arrows fill the gaps above and below it.
            zzYOffset = block1BoxStartY - 70
            zzYOffset = zzYOffset + 0

            ' The Orderly Change block uses block1Colour and block2Name from the profile check,
            ' and the revolution block uses block2Colour and confirmU. Keep these pairs matched
            ' when editing either branch.
            IO_AddTemporaryPic(zzXOffset, zzYOffset, 99, 39, "shadow/politics/polblock2col.png", block1Colour, 0, block2Name, -1, "", 0)
            IO_AddTemporaryPic(zzXOffset, zzYOffset, 99, 39, "shadow/politics/polblock2.png", Color.White, 0)
            ' The label sits 4 px below the block's top edge, in the Small font.
            IO_AddTextCenter(confirmA, zzXOffset, (zzYOffset + 12) - 8, 99, IO_ColNr.Black, IO_FontNr.Small)
            ' Both arrows sit 50 px into the block. The lower one rises from the current block's
            ' top edge to the path block, and the upper one rises from the path block's top edge
            ' to the target block.
            IO_AddTemporaryPic(zzXOffset + 50, block1BoxStartY - 30, 40, 30, "shadow/politics/polarrow4u.png", Color.Black, 0)
            IO_AddTemporaryPic(zzXOffset + 50, zzYOffset - 27, 40, 30, "shadow/politics/polarrow3u.png", Color.Black, 0)
        End If

        confirmA = nameblock
        If cooldown Then
            ' With no Orderly Change block, the 99-wide revolution block starts 155 − 128 = 27 px
            ' in, roughly centred over the current block. Otherwise it starts 97 px in.
            zzXOffset = block1BoxEndX - 78 - 50
        Else
            ' The Orderly Change block ends at start + 58, so the revolution block at start + 97
            ' leaves a 39 px gap between the two.
            zzXOffset = block1BoxEndX - 78 + 20
        End If

        ' The revolution block shares the Orderly Change block's row, 70 px above the current
        ' block.
        zzYOffset = block1BoxStartY - 70


        zzYOffset = zzYOffset + 0
        IO_AddTemporaryPic(zzXOffset, zzYOffset, 99, 39, "shadow/politics/polblock2col.png", block2Colour, 0, confirmU, -1, "", 0)
        IO_AddTemporaryPic(zzXOffset, zzYOffset, 99, 39, "shadow/politics/polblock2.png", Color.White, 0)

        ' Spaces become line breaks, so "Palace Revolution" is drawn on two lines inside the
        ' 99-wide block.
        confirmA = confirmA.Replace(" ", vbNewLine)
        IO_AddTextCenter(confirmA, zzXOffset, (zzYOffset + 12) - 8, 99, IO_ColNr.Black, IO_FontNr.Small)

        If cooldown Then
            ' The centred block's arrows are moved 30 px in, so they sit near its middle rather
            ' than its left edge, and both use the straight arrow image.
            IO_AddTemporaryPic(zzXOffset + 20 + 10, block1BoxStartY - 30, 40, 30, "shadow/politics/polarrow5u.png", Color.Black, 0)
            IO_AddTemporaryPic(zzXOffset + 20 + 10, zzYOffset - 27, 40, 30, "shadow/politics/polarrow5u.png", Color.Black, 0)
        Else
            ' Here the arrows sit at the block's left edge. The two images are swapped relative to
            ' the Orderly Change pair, so the two paths' arrows mirror each other.
            IO_AddTemporaryPic(zzXOffset, block1BoxStartY - 30, 40, 30, "shadow/politics/polarrow3u.png", Color.Black, 0)
            IO_AddTemporaryPic(zzXOffset, zzYOffset - 27, 40, 30, "shadow/politics/polarrow4u.png", Color.Black, 0)
        End If

        Dim block1ColourTemp As Color
        ' block1ColourTemp is the target block's colour. It starts at Colour3 and only improves in
        ' the checks below.
        block1ColourTemp = Colour3
        ' The revolution-only branches never assign block1Colour, so the revolution colour is
        ' copied in before merging.
        If cooldown = True Then block1Colour = block2Colour
        ' The target block starts at Colour3 and takes a path colour from these checks. They run
        ' in sequence and the last match wins, so the Colour0 check has the final say whenever
        ' either path is Colour0.
        If block1Colour = Colour2 Or block2Colour = Colour2 Then block1ColourTemp = Colour2
        If block1Colour = Colour1 Or block2Colour = Colour1 Then block1ColourTemp = Colour1
        If block1Colour = Colour0 Or block2Colour = Colour0 Then block1ColourTemp = Colour0

        zzXOffset = block1BoxStartX
        ' This places the block in the top row, centred vertically: temp2 + CInt(86 / 2) = temp2 +
        ' 43.
        zzYOffset = temp2 + CInt((picHeight - 46) / 2)
        ' confirmA now holds the target's name. The top target block draws it unwrapped, at a
        ' fixed 9 px offset.
        confirmA = game.EventRelatedObj.republicaObj.Helper_GetSystemName2(block2Target)

        If cooldown Then
            block2Center = confirmA & " can only be reached through a Revolution."
        Else
            block2Center = confirmA & " can be reached through Orderly 'Political' Change or through a Revolution."
        End If

        ' The target block gets block2Center as its hover text and the merged colour, so it shows
        ' the better of its two paths.
        IO_AddTemporaryPic(zzXOffset, zzYOffset, 155, 46, "shadow/politics/polblock1col.png", block1ColourTemp, 0, block2Center, -1, "", 0)
        IO_AddTemporaryPic(zzXOffset, zzYOffset, 155, 46, "shadow/politics/polblock1.png", Color.White, 0)
        IO_AddTextCenter(confirmA, zzXOffset, zzYOffset + 9, 155, IO_ColNr.Black, IO_FontNr.RegularBold)

        ' These values are reset so the lower path starts clean. cooldown in particular decides
        ' whether the Orderly Change block is drawn.
        nameblock = ""
        block2Target = 0
        cooldown = False
        ' This is the lower path: 1–3 lead down to 4, 4–6 down to 7, and 7–9 down to 1 by
        ' revolution only.
        If currentSystem <= 3 Then

            block2Target = 4
            ' The distance here is the Meritocracy shortfall below 50 plus the Democracy excess
            ' over 30. Example: Meritocracy 30 and Democracy 40 give 20 + 10 = 30, which is
            ' Colour3.
            cooldownHelper1 = (50 - systemMaxLevel) + (sssystemType - 30)

            If systemMaxLevel >= 50 And sssystemType < 30 Then
                block2Name = "✓ You need Meritocracy Profile >= 50 and Democracy Profile < 30. Currently Meritocracy Profile is " + systemMaxLevel.ToString + " and Democracy Profile is " + sssystemType.ToString + "."
                block1Colour = Colour0
            Else
                block2Name = "✖ You need Meritocracy Profile >= 50 and Democracy Profile < 30. Currently Meritocracy Profile is " + systemMaxLevel.ToString + " and Democracy Profile is " + sssystemType.ToString + "."
                If cooldownHelper1 < 15 Then
                    block1Colour = Colour1
                ElseIf cooldownHelper1 < 30 Then
                    block1Colour = Colour2
                Else
                    block1Colour = Colour3
                End If
            End If

            nameblock = "Palace Revolution"
            ' This Palace Revolution test and its texts repeat the upper path's version for
            ' systems 7–9. A change to the BDL bar, the chance or the near-miss steps has to be
            ' made in both places.
            If cooldownBDL >= 1000 Then

                cooldownHelper2 = Math.Min(100, CInt(100 * cooldownBDL / 5000))
                confirmU = "✓ You need a BDL (Bureaucratic Decline Level) of at least 1000 points. You currently have " + cooldownBDL.ToString + " BDL points."
                confirmU = confirmU + vbNewLine + vbNewLine + "Chance for the Palace Revolution triggering is " + cooldownHelper2.ToString + "% chance per round."
                block2Colour = Colour0
            Else
                confirmU = "✖ You need a BDL (Bureaucratic Decline Level) of at least 1000 points. You currently have " & cooldownBDL.ToString & " BDL points."
                If cooldownBDL > 666 Then
                    block2Colour = Colour1
                ElseIf cooldownBDL > 333 Then
                    block2Colour = Colour2
                Else
                    block2Colour = Colour3
                End If
            End If

        ElseIf currentSystem <= 6 Then

            block2Target = 7
            ' Example: Autocracy 40 and Meritocracy 35 give 10 + 5 = 15. That is Colour2, because
            ' the Colour1 step needs a value under 15.
            cooldownHelper1 = (50 - systemMaxLevel2) + (systemMaxLevel - 30)

            If systemMaxLevel2 >= 50 And systemMaxLevel < 30 Then
                block2Name = "✓ You need Autocracy Profile >= 50 and Meritocracy Profile < 30. Currently Autocracy Profile is " + systemMaxLevel2.ToString + " and Meritocracy Profile is " + systemMaxLevel.ToString + "."
                block1Colour = Colour0
            Else
                block2Name = "✖ You need Autocracy Profile >= 50 and Meritocracy Profile < 30. Currently Autocracy Profile is " + systemMaxLevel2.ToString + " and Meritocracy Profile is " + systemMaxLevel.ToString + "."
                If cooldownHelper1 < 15 Then
                    block1Colour = Colour1
                ElseIf cooldownHelper1 < 30 Then
                    block1Colour = Colour2
                Else
                    block1Colour = Colour3
                End If
            End If

            nameblock = "Military Coup"
            ' This Military Coup block repeats the upper path's version for systems 1–3, so the
            ' two must change together.
            If cooldownOPL >= 1000 And cooldownMCP >= 50 Then
                helperValue = 5 + CInt(cooldownMCP / 10)
                helperValue = CInt(helperValue * cooldownOPL / 1000)
                cooldownHelper2 = Math.Min(100, helperValue)
                confirmU = "✓ You need an OPL (Outside Pressure Level) of at least 1000 points an MCP (Military Coup Potential) percentage of 50%. You currently have " + cooldownOPL.ToString + " OPL and " + cooldownMCP.ToString + "% MCP."
                confirmU = confirmU + vbNewLine + vbNewLine + "Chance for the Military Coup triggering is " + cooldownHelper2.ToString + "% chance per round."
                block2Colour = Colour0

            Else
                If cooldownOPL > 666 And cooldownMCP > 33 Then
                    block2Colour = Colour1
                ElseIf cooldownOPL > 333 And cooldownMCP > 16 Then
                    block2Colour = Colour2
                Else
                    block2Colour = Colour3
                End If

                confirmU = "✖ You need an OPL (Outside Pressure Level) of at least 1000 points an MCP (Military Coup Potential) percentage of 50%. You currently have " + cooldownOPL.ToString + " OPL and " + cooldownMCP.ToString + "% MCP."

            End If

        ElseIf currentSystem >= 7 Then

            ' From this family the lower path is revolution only, so the Orderly Change block and
            ' its arrows are skipped.
            block2Target = 1
            cooldown = True

            nameblock = "Popular Uprising"

            ' This Popular Uprising block repeats the upper path's version for systems 4–6,
            ' including the sliding PCS bar.
            If cooldownPDL >= 1000 And cooldownPCS >= 20 - (cooldownPDL - 1000) / 100 Then

                helperValue = 5 + CInt(cooldownPCS / 10)
                helperValue = CInt(helperValue * cooldownPDL / 1000)
                cooldownHelper2 = Math.Min(100, helperValue)
                confirmU = "✓ You need a PDL (Private Decline Level) of at least 1000 points a PDS (Popular Complicity Score) percentage of 20%. You currently have " + cooldownPDL.ToString + " PDL and " + cooldownPCS.ToString + "% PCS."
                confirmU += vbNewLine + vbNewLine + "Note that the 20% bar for PDS is diminished with -1% for every 100 pts of PDL above 1000."
                confirmU = confirmU + vbNewLine + vbNewLine + "Chance for the Popular Uprising triggering is " + cooldownHelper2.ToString + "% chance per round."
                block2Colour = Colour0

            Else

                If cooldownPDL > 666 And cooldownPCS - (20 - (cooldownPDL - 1000) / 100) >= -5 Then
                    block2Colour = Colour1
                ElseIf cooldownPDL > 333 And cooldownPCS - (20 - (cooldownPDL - 1000) / 100) >= -10 Then
                    block2Colour = Colour2
                Else
                    block2Colour = Colour3
                End If

                confirmU = "✖ You need a PDL (Private Decline Level) of at least 1000 points a PDS (Popular Complicity Score) percentage of 20%. You currently have " + cooldownPDL.ToString + " PDL and " + cooldownPCS.ToString + "% PCS."
                confirmU += vbNewLine + vbNewLine + "Note that the 20% bar for PDS is diminished with -1% for every 100 pts of PDL above 1000."

            End If

        End If

        ' The lower revolution uses the same lastSystemChange timer, so one recent change marks
        ' both revolution blocks with the same rounds-left line.
        If confirmU.Length > 1 Then

            lastSystemChange = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "lastSystemChange", 2))
            If lastSystemChange > 0 And lastSystemChange > game.Data.Round - 20 Then
                helperValue = lastSystemChange - (game.Data.Round - 20)
                If block2Colour = Colour0 Then block2Colour = Colour1
                confirmU = confirmU + vbNewLine + vbNewLine + "✖ Revolution cooldown timer needs to get to 0 first. " & helperValue.ToString & " Rounds left. "
            End If
        End If

        If cooldown = False Then

            confirmA = "Orderly Change"
            zzXOffset = block1BoxStartX + (78 - 119)
            ' Mirroring the top, the path block spans temp2 + 259 to temp2 + 298. That is 30 px
            ' below the current block's bottom edge at temp2 + 229, and above the bottom target
            ' block at temp2 + 323.
            zzYOffset = block1BoxEndY + 30
            zzYOffset = zzYOffset + 0

            IO_AddTemporaryPic(zzXOffset, zzYOffset, 99, 39, "shadow/politics/polblock2col.png", block1Colour, 0, block2Name, -1, "", 0)
            IO_AddTemporaryPic(zzXOffset, zzYOffset, 99, 39, "shadow/politics/polblock2.png", Color.White, 0)
            IO_AddTextCenter(confirmA, zzXOffset, (zzYOffset + 12) - 8, 99, IO_ColNr.Black, IO_FontNr.Small)
            ' The downward arrows run from the current block's bottom edge to the path block, and
            ' from the path block's bottom (its top + 36) to the target block.
            IO_AddTemporaryPic(zzXOffset + 50, block1BoxEndY + 0, 40, 30, "shadow/politics/polarrow4.png", Color.Black, 0)
            IO_AddTemporaryPic(zzXOffset + 50, zzYOffset + 36, 40, 30, "shadow/politics/polarrow3.png", Color.Black, 0)
        End If

        confirmA = nameblock
        If cooldown Then
            zzXOffset = block1BoxEndX - 78 - 50
        Else
            zzXOffset = block1BoxEndX - 78 + 20
        End If

        zzYOffset = block1BoxEndY + 30

        zzYOffset = zzYOffset + 0
        IO_AddTemporaryPic(zzXOffset, zzYOffset, 99, 39, "shadow/politics/polblock2col.png", block2Colour, 0, confirmU, -1, "", 0)
        IO_AddTemporaryPic(zzXOffset, zzYOffset, 99, 39, "shadow/politics/polblock2.png", Color.White, 0)

        confirmA = confirmA.Replace(" ", vbNewLine)
        IO_AddTextCenter(confirmA, zzXOffset, (zzYOffset + 12) - 8, 99, IO_ColNr.Black, IO_FontNr.Small)

        If cooldown Then
            IO_AddTemporaryPic(zzXOffset + 20 + 10, block1BoxEndY + 0, 40, 30, "shadow/politics/polarrow5.png", Color.Black, 0)
            IO_AddTemporaryPic(zzXOffset + 20 + 10, zzYOffset + 36, 40, 30, "shadow/politics/polarrow5.png", Color.Black, 0)
        Else
            IO_AddTemporaryPic(zzXOffset + 20 + 10, block1BoxEndY + 0, 40, 30, "shadow/politics/polarrow3.png", Color.Black, 0)
            ' Unlike the upper non-centred pair, these arrows are shifted 30 px into the
            ' revolution block.
            IO_AddTemporaryPic(zzXOffset + 20 + 10, zzYOffset + 36, 40, 30, "shadow/politics/polarrow4.png", Color.Black, 0)
        End If

        ' The same merge as for the top target runs here on the lower path's colours, starting
        ' again from Colour3.
        block1ColourTemp = Colour3
        If cooldown = True Then block1Colour = block2Colour
        If block1Colour = Colour2 Or block2Colour = Colour2 Then block1ColourTemp = Colour2
        If block1Colour = Colour1 Or block2Colour = Colour1 Then block1ColourTemp = Colour1
        If block1Colour = Colour0 Or block2Colour = Colour0 Then block1ColourTemp = Colour0

        zzXOffset = block1BoxStartX
        ' For the bottom row, go down two cells and two gaps below temp2, then apply the same 43
        ' px centring.
        zzYOffset = temp2 + (picHeight + picHeight + spacing + spacing) + CInt((picHeight - 46) / 2)
        ' The bottom target block sits at temp2 + 323, in the same column as the current block.
        confirmA = game.EventRelatedObj.republicaObj.Helper_GetSystemName2(block2Target)

        If cooldown Then
            block2Center = confirmA & " can be reached only through a Revolution."
        Else
            block2Center = confirmA & " can be reached through Orderly 'Political' Change or through a Revolution."
        End If

        IO_AddTemporaryPic(zzXOffset, zzYOffset, 155, 46, "shadow/politics/polblock1col.png", block1ColourTemp, 0, block2Center, -1, "", 0)
        IO_AddTemporaryPic(zzXOffset, zzYOffset, 155, 46, "shadow/politics/polblock1.png", Color.White, 0)

        IO_AddTextCenter(confirmA, zzXOffset, zzYOffset + 9, 155, IO_ColNr.Black, IO_FontNr.RegularBold)

        Dim targetSystem As Integer
        Dim leftBlockStartX As Integer
        Dim leftBlockEndX As Integer
        Dim leftBlockStartY As Integer
        Dim leftBlockEndY As Integer
        Dim rightBlockStartX As Integer
        Dim rightBlockEndX As Integer
        Dim rightBlockStartY As Integer
        Dim rightBlockEndY As Integer

        ' The left (High Virtus) path exists for the middle column and for system 3. For system 3,
        ' the path is the Syndic Computer unplug.
        If currentSystem = 2 Or currentSystem = 5 Or currentSystem = 8 Or currentSystem = 3 Then

            ' For systems 2, 5 and 8, the left target is current − 1, which is 1, 4 or 7. System 3
            ' also enters here, and its hover text and target are replaced further down.
            block2Center = game.EventRelatedObj.republicaObj.Helper_GetSystemName2(currentSystem - 1) + " can be reached through High Virtus."

            If ParliamentExists Then

                ' Virtus is held at ten times its shown value, so 750 is displayed as 75.0.
                If virtus >= 750 Then
                    block1Colour = Colour0
                    ' Math.Round(virtus / 10, 1) shows one decimal, so 755 reads as 75.5 and 650
                    ' as 65.
                    block2Name = "✓ Need Virtus above 75. Your current Virtus Is " + Math.Round(virtus / 10, 1).ToString + "."
                Else
                    block2Name = "✖ Need Virtus above 75. Your current Virtus Is " + Math.Round(virtus / 10, 1).ToString + "."
                    ' The near-miss steps sit 10 and 20 display points under the bar. 650 to 749
                    ' gives Colour1, 550 to 649 gives Colour2, and anything lower gives Colour3.
                    If virtus >= 650 Then
                        block1Colour = Colour1
                    ElseIf virtus >= 550 Then
                        block1Colour = Colour2
                    Else
                        block1Colour = Colour3
                    End If
                End If

                ' For system 3, this tooltip replaces the High Virtus one. block1Colour from the
                ' virtus check above is kept as the starting colour and then adjusted by the seat
                ' share.
                If currentSystem = 3 Then

                    block2Center = game.EventRelatedObj.republicaObj.Helper_GetSystemName2(1) + " can be reached through unplugging the Syndic Computer."
                    Dim conditionsMet As Integer
                    Dim conditionsNeeded As Integer
                    conditionsMet = 0
                    conditionsNeeded = 0
                    block2Name = ""

                    conditionsNeeded = conditionsNeeded + 1

                    ' Helper_FactionsSyndicSupportPerc gives a whole percentage. It is compared
                    ' with 40 here and with 50 in the Low Virtus install path.
                    helperValue2 = republicaObj.Helper_FactionsSyndicSupportPerc(factionid)
                    If helperValue2 < 40 Then
                        block2Name = block2Name + "✓ Pro-Democracy, pro-Government politicians in Parliament hold less than 40% of the seats. Currently is " & helperValue2.ToString & "%."
                        conditionsMet = conditionsMet + 1
                        ' A met seat condition lifts the colour one step (Colour3 to Colour2,
                        ' Colour2 to Colour1); Colour1 and Colour0 stay.
                        If block1Colour = Colour1 Then
                            'do nothing
                        ElseIf block1Colour = Colour2 Then
                            block1Colour = Colour1
                        ElseIf block1Colour = Colour3 Then
                            block1Colour = Colour2
                        End If
                    Else
                        block2Name = block2Name + "✖ Pro-Democracy, pro-Government politicians in Parliament hold less than 40% of the seats. Currently is " & helperValue2.ToString & "%."
                        ' A failed seat condition only downgrades green: to Colour1 at 25% or
                        ' less, otherwise to Colour2.
                        If block1Colour = Colour0 Then
                            If helperValue2 <= 25 Then
                                block1Colour = Colour1
                            Else
                                block1Colour = Colour2
                            End If
                        End If
                    End If
                    block2Name = block2Name + " (note that a neutral stance on those Profiles in these circumstances counts as pro, but any pro-Autocracy or pro-Meritocracy is a negative.)"

                    ' An active decision cooldown adds a condition that cannot be met this round,
                    ' so the summary below reads as not met.
                    If cooldownUnplug > game.Data.Round Then
                        block2Name = block2Name & vbNewLine
                        conditionsNeeded = conditionsNeeded + 1
                        If block1Colour = Colour0 Then block1Colour = Colour1
                        block2Name = block2Name & "✖ You need To wait till Round " + cooldownUnplug.ToString + " due to cooldown period of a previous Decision."
                    End If

                    block2Name = block2Name & vbNewLine
                    block2Name = block2Name & vbNewLine

                    ' For system 3 the summary counts only the seat condition and the optional
                    ' cooldown. The Virtus check above shapes the colour but never adds to
                    ' conditionsMet. Example: seats at 30% with no cooldown read as all conditions
                    ' met, even with low Virtus.
                    If conditionsMet < conditionsNeeded Then
                        block2Name = block2Name + "✖ You have Not met all conditions yet."
                    Else
                        helperValue2 = CInt(100 * ((demographicsInfrastructuretemp - 1) / 80) ^ 3)
                        block2Name = block2Name + "✓ You HAVE met all conditions. Chance for Decision to Unplug the Computer is 100% per round. Note however that the Computer itself might object (strongly)."
                    End If

                End If

            ElseIf SenateExists Then

                ' The Senate path needs both limits. The colour steps loosen both together: at
                ' most 12 and at least 650 for Colour1, at most 16 and at least 550 for Colour2.
                If scoreOligarchy <= 8 And virtus >= 750 Then
                    block1Colour = Colour0
                    block2Name = "✓ Need Virtus above 75. Your current Virtus is " + Math.Round(virtus / 10, 1).ToString + "." + vbNewLine + "AND... Need Oligarchy Score below 8. Your current Oligarchy Score is " + scoreOligarchy.ToString + "."
                Else
                    block2Name = "✖ Need Virtus above 75. Your current Virtus is " + Math.Round(virtus / 10, 1).ToString + "." + vbNewLine + "AND... Need Oligarchy Score below 8. Your current Oligarchy Score is " + scoreOligarchy.ToString + "."
                    If scoreOligarchy <= 12 And virtus >= 650 Then
                        block1Colour = Colour1
                    ElseIf scoreOligarchy <= 16 And virtus >= 550 Then
                        block1Colour = Colour2
                    Else
                        block1Colour = Colour3
                    End If
                End If

            Else
                ' Without a Parliament or Senate, this branch runs. It uses the Tyranny Score in
                ' place of the Oligarchy Score, with the same limits and colour steps as the
                ' Senate branch.
                If scoreTyranny <= 8 And virtus >= 750 Then
                    block1Colour = Colour0
                    block2Name = "✓ Need Virtus above 75. Your current Virtus is " + Math.Round(virtus / 10, 1).ToString + "." + vbNewLine + "AND... Need Tyranny Score below 8. Your current Tyranny Score is " + scoreTyranny.ToString + "."
                Else
                    block2Name = "✖ Need Virtus above 75. Your current Virtus is " + Math.Round(virtus / 10, 1).ToString + "." + vbNewLine + "AND... Need Tyranny Score below 8. Your current Tyranny Score is " + scoreTyranny.ToString + "."
                    If scoreTyranny <= 12 And virtus >= 650 Then
                        block1Colour = Colour1
                    ElseIf scoreTyranny <= 16 And virtus >= 550 Then
                        block1Colour = Colour2
                    Else
                        block1Colour = Colour3
                    End If
                End If

            End If

            ' block1ColourTemp copies the path colour, so the left target block and its path block
            ' show the same colour.
            block1ColourTemp = block1Colour

            ' The left target sits 264 + 8 + 54 = 326 px left of the current block. For system 2
            ' at x 326 this is x 0, the grid's left edge; for system 3 at x 334 it is x 8.
            zzXOffset = block1BoxStartX - (picWidth + spacing + CInt((picWidth - 155) / 2))
            zzYOffset = block1BoxStartY

            targetSystem = currentSystem - 1
            ' System 3's left path leads to system 1, not system 2.
            If currentSystem = 3 Then targetSystem = 1

            confirmA = game.EventRelatedObj.republicaObj.Helper_GetSystemName2(targetSystem)

            IO_AddTemporaryPic(zzXOffset, zzYOffset, 155, 46, "shadow/politics/polblock1col.png", block1ColourTemp, 0, block2Center, -1, "", 0)
            IO_AddTemporaryPic(zzXOffset, zzYOffset, 155, 46, "shadow/politics/polblock1.png", Color.White, 0)
            IO_AddTextCenter(confirmA, zzXOffset, zzYOffset + 9, 155, IO_ColNr.Black, IO_FontNr.RegularBold)

            ' The left block's edges are kept for the arrow that starts at its right edge.
            leftBlockStartX = zzXOffset
            leftBlockEndX = leftBlockStartX + 155
            leftBlockStartY = zzYOffset
            leftBlockEndY = leftBlockStartY + 46

            If currentSystem = 3 Then
                confirmA = "Unplug Computer"
                targetSystem = 1
            Else
                confirmA = "High Virtus"
            End If

            ' This places the 99-wide path block about midway between the target block and the
            ' current block: the halfway point minus 50.
            zzXOffset = zzXOffset - CInt((zzXOffset - block1EndX) / 2) - 50
            ' The path block sits 3 px lower than the target block, so its 39 px height is roughly
            ' centred against the 46 px blocks.
            zzYOffset = zzYOffset + 3
            ' Example for system 2: 0 − CInt(−240.5) − 50 = 240 − 50 = 190, because CInt rounds
            ' −240.5 to the even −240. The path block then spans 190 to 289, between the left
            ' block ending at 155 and the current block starting at 326.
            IO_AddTemporaryPic(zzXOffset, zzYOffset, 99, 39, "shadow/politics/polblock2col.png", block1Colour, 0, block2Name, -1, "", 0)
            IO_AddTemporaryPic(zzXOffset, zzYOffset, 99, 39, "shadow/politics/polblock2.png", Color.White, 0)

            If currentSystem = 3 Then
                ' The Unplug Computer label is drawn 8 px higher than the High Virtus label.
                IO_AddTextCenter(confirmA, zzXOffset, zzYOffset + 4, 99, IO_ColNr.Black, IO_FontNr.Small)
            Else
                IO_AddTextCenter(confirmA, zzXOffset, zzYOffset + 12, 99, IO_ColNr.Black, IO_FontNr.Small)
            End If

            ' These two arrows have a fixed 40 px width and start 3 px inside the right edges of
            ' the left target block and the path block. Both sit at the current block's top.
            IO_AddTemporaryPic(leftBlockEndX - 3, block1StartY, 40, 40, "shadow/politics/polarrow1sl.png", Color.Black, 0)
            IO_AddTemporaryPic(zzXOffset + 99 - 3, block1StartY, 40, 40, "shadow/politics/polarrow1sl.png", Color.Black, 0)
        End If

        If currentSystem = 1 Or currentSystem = 4 Or currentSystem = 7 Then

            ' For systems 1, 4 and 7, the right target is current + 1, which is 2, 5 or 8. It is
            ' drawn here with its own colour. The middle column's right target is different: the
            ' Ideology section draws it later.
            block2Center = game.EventRelatedObj.republicaObj.Helper_GetSystemName2(currentSystem + 1) + " can be reached through Low Virtus."

            If ParliamentExists Then

                ' With a Parliament, Low Virtus is met at 650 (65.0) or less; up to 700 is Colour1
                ' and up to 800 is Colour2.
                If virtus <= 650 Then
                    block1Colour = Colour0
                    block2Name = "✓ Need Virtus below 65. Your current Virtus Is " + Math.Round(virtus / 10, 1).ToString + "."
                Else
                    block2Name = "✖ Need Virtus below 65. Your current Virtus Is " + Math.Round(virtus / 10, 1).ToString + "."
                    If virtus <= 700 Then
                        ' The Parliament near-miss steps widen above the bar: 651 to 700 gives
                        ' Colour1, and 701 to 800 gives Colour2.
                        block1Colour = Colour1
                    ElseIf virtus <= 800 Then
                        block1Colour = Colour2
                    Else
                        block1Colour = Colour3
                    End If
                End If

            ElseIf SenateExists Then

                ' Either condition is enough here, unlike the High Virtus path, where both are
                ' needed.
                If scoreOligarchy > 12 Or virtus <= 650 Then
                    block1Colour = Colour0
                    block2Name = "✓ Need Virtus below 65. Your current Virtus is " + Math.Round(virtus / 10, 1).ToString + "." + vbNewLine + "Or... Need Oligarchy Score above 12. Your current Oligarchy Score is " + scoreOligarchy.ToString + "."
                Else
                    block2Name = "✖ Need Virtus below 65. Your current Virtus is " + Math.Round(virtus / 10, 1).ToString + "." + vbNewLine + "Or... Need Oligarchy Score above 12. Your current Oligarchy Score is " + scoreOligarchy.ToString + "."
                    ' Either measure can lift the colour. Oligarchy above 8 or Virtus at 700 or
                    ' less gives Colour1, and Oligarchy above 4 or Virtus at 800 or less gives
                    ' Colour2. Example: Oligarchy 10 with Virtus 900 gives Colour1.
                    If scoreOligarchy > 8 Or virtus <= 700 Then
                        block1Colour = Colour1
                    ElseIf scoreOligarchy > 4 Or virtus <= 800 Then
                        block1Colour = Colour2
                    Else
                        block1Colour = Colour3
                    End If

                End If

            Else

                ' The case with neither Parliament nor Senate mirrors the Senate rules, using the
                ' Tyranny Score.
                If scoreTyranny > 12 Or virtus <= 650 Then
                    block1Colour = Colour0
                    block2Name = "✓ Need Virtus below 65. Your current Virtus is " + Math.Round(virtus / 10, 1).ToString + "." + vbNewLine + "Or... Need Tyranny Score above 12. Your current Tyranny Score is " + scoreTyranny.ToString + "."
                Else
                    block2Name = "✖ Need Virtus below 65. Your current Virtus is " + Math.Round(virtus / 10, 1).ToString + "." + vbNewLine + "Or... Need Tyranny Score above 12. Your current Tyranny Score is " + scoreTyranny.ToString + "."
                    If scoreTyranny > 8 Or virtus <= 700 Then
                        block1Colour = Colour1
                    ElseIf scoreTyranny > 4 Or virtus <= 800 Then
                        block1Colour = Colour2
                    Else
                        block1Colour = Colour3
                    End If
                End If
            End If

            block1ColourTemp = block1Colour

            zzXOffset = block1BoxStartX
            zzYOffset = block1BoxStartY
            ' The right target block sits 264 + 165 = 429 px right of the current block.
            zzXOffset = zzXOffset + picWidth + (picWidth - 99)

            ' Example: system 1 at x 94 puts this target at 94 + 429 = 523.
            targetSystem = currentSystem + 1
            confirmA = game.EventRelatedObj.republicaObj.Helper_GetSystemName2(targetSystem)

            IO_AddTemporaryPic(zzXOffset, zzYOffset, 155, 46, "shadow/politics/polblock1col.png", block1ColourTemp, 0, block2Center, -1, "", 0)
            IO_AddTemporaryPic(zzXOffset, zzYOffset, 155, 46, "shadow/politics/polblock1.png", Color.White, 0)

            IO_AddTextCenter(confirmA, zzXOffset, zzYOffset + 9, 155, IO_ColNr.Black, IO_FontNr.RegularBold)

            rightBlockStartX = zzXOffset
            ' rightBlockEndX equals block1EndX, so the first arrow spans from the current block's
            ' right edge to the path block.
            rightBlockEndX = block1StartX + 155
            rightBlockStartY = zzYOffset
            rightBlockEndY = block1StartY + 46

            confirmA = "Low Virtus"
            ' Example for system 1: block1EndX is 249, so 523 − CInt(274 / 2) − 50 = 336, and the
            ' path block spans 336 to 435.
            zzXOffset = zzXOffset - CInt((zzXOffset - block1EndX) / 2) - 50
            zzYOffset = zzYOffset + 3
            IO_AddTemporaryPic(zzXOffset, zzYOffset, 99, 39, "shadow/politics/polblock2col.png", block1Colour, 0, block2Name, -1, "", 0)
            IO_AddTemporaryPic(zzXOffset, zzYOffset, 99, 39, "shadow/politics/polblock2.png", Color.White, 0)

            IO_AddTextCenter(confirmA, zzXOffset, zzYOffset + 12, 99, IO_ColNr.Black, IO_FontNr.Small)

            ' Arrow widths come from the gaps between blocks, so the arrows stretch with the
            ' layout.
            IO_AddTemporaryPic(rightBlockEndX, block1StartY, zzXOffset - block1EndX, 46, "shadow/politics/polarrow1.png", Color.Black, 0)
            ' Example for system 1: the first arrow runs from 249 with width 336 − 249 = 87, and
            ' the second from 435 with width 523 − 435 = 88.
            IO_AddTemporaryPic(zzXOffset + 99, block1StartY, rightBlockStartX - (zzXOffset + 99), 46, "shadow/politics/polarrow1.png", Color.Black, 0)

        End If

        ' The middle-column and right-column sections below set block2Target again. The Ideology
        ' section runs only outside the right column, and it reads block2Target to tell whether
        ' the middle column's Low Virtus target is waiting to be drawn.
        block2Target = 0

        ' In the middle column, Low Virtus leads to the right-column system of the same family.
        ' Only the path block and its arrows are drawn here. The target block is drawn later by
        ' the Ideology section, using a merged colour.
        If currentSystem = 2 Or currentSystem = 5 Or currentSystem = 8 Then

            block2Center = game.EventRelatedObj.republicaObj.Helper_GetSystemName2(currentSystem + 1) + " can be reached through Low Virtus."

            If ParliamentExists Then

                Dim conditionsMet As Integer
                Dim conditionsNeeded As Integer
                conditionsMet = 0
                conditionsNeeded = 0
                block2Name = ""

                conditionsNeeded = conditionsNeeded + 1
                ' The install path needs a flat Tech Level 5, whatever the Computer level is.
                If compuTechLevel >= 5 Then
                    conditionsMet = conditionsMet + 1
                    block2Name = block2Name + "✓ You need Tech Level 5."
                Else
                    block2Name = block2Name + "✖ You need Tech Level 5."
                End If

                block2Name = block2Name + vbNewLine + vbNewLine

                conditionsNeeded = conditionsNeeded + 1
                If syndicSupport >= 5 Then
                    conditionsMet = conditionsMet + 1
                    block2Name = block2Name + "✓ Syndic Faction needs minimal 5% of the Vote."
                    ' The vote check sets a colour, but the Virtus check below overwrites
                    ' block1Colour in every case. Only the later steps shape the final colour.
                    block1Colour = Colour0
                Else
                    block2Name = block2Name + "✖ Syndic Faction needs minimal 5% of the Vote."
                    block1Colour = Colour3
                End If

                block2Name = block2Name + vbNewLine + vbNewLine

                conditionsNeeded = conditionsNeeded + 1
                Dim virtusMargin As Integer
                Dim virtusMet As Boolean
                ' CInt(virtus / 10) rounds to whole points, and the bar is 30 plus the Syndic
                ' vote. Example: Virtus 600 with a 35% vote gives 60 − 35 = 25, which is under 30
                ' and so met.
                virtusMargin = CInt(virtus / 10)
                virtusMet = False
                virtusMargin = virtusMargin - syndicSupport
                ' Example: Virtus 700 with a 10% vote gives 70 − 10 = 60. That fails, and it lands
                ' in Colour3 because the Colour2 step needs a margin under 55.
                If virtusMargin < 30 Then
                    virtusMet = True
                End If
                If virtusMet Then block2Name = block2Name + "✓ "
                If Not virtusMet Then block2Name = block2Name + "✖ "
                block2Name = block2Name + "Need Virtus to be below (30 + Syndic Faction Vote%). Your current Virtus is " + Math.Round(virtus / 10, 1).ToString + ". Your current Syndic Faction Vote is " + syndicSupport.ToString + "%."
                If virtusMet Then
                    conditionsMet = conditionsMet + 1
                    block1Colour = Colour0
                ElseIf virtusMargin < 45 Then
                    block1Colour = Colour1
                ElseIf virtusMargin < 55 Then
                    block1Colour = Colour2
                Else
                    block1Colour = Colour3
                End If

                block2Name = block2Name + vbNewLine + vbNewLine

                conditionsNeeded = conditionsNeeded + 1
                helperValue2 = republicaObj.Helper_FactionsSyndicSupportPerc(factionid)
                ' The seat check adjusts the Virtus colour rather than replacing it. It uses the
                ' same one-step lift on success and green-only downgrade on failure as the system
                ' 3 unplug path, but here the bar is at least 50%.
                If helperValue2 >= 50 Then
                    block2Name = block2Name + "✓ Pro-Democracy, pro-Government politicians in Parliament must hold at least 50% of seats. Currently is " & helperValue2.ToString & "%."
                    conditionsMet = conditionsMet + 1
                    If block1Colour = Colour1 Then
                        'do nothing
                    ElseIf block1Colour = Colour2 Then
                        block1Colour = Colour1
                    ElseIf block1Colour = Colour3 Then
                        block1Colour = Colour2
                    End If
                Else
                    block2Name = block2Name + "✖ Pro-Democracy, pro-Government politicians in Parliament must hold at least 50% of seats. Currently is " & helperValue2.ToString & "%."
                    If block1Colour = Colour0 Then
                        If helperValue2 <= 25 Then
                            block1Colour = Colour1
                        Else
                            block1Colour = Colour2
                        End If
                    End If
                End If
                block2Name = block2Name + " (note that a neutral stance on those Profiles in these circumstances counts as pro, but any pro-Autocracy or pro-Meritocracy is a negative.)"

                ' The cooldown adds an unmeetable condition and lowers a green colour to Colour1.
                If cooldownSyndicLevel > game.Data.Round Then
                    block2Name = block2Name & vbNewLine
                    conditionsNeeded = conditionsNeeded + 1
                    If block1Colour = Colour0 Then block1Colour = Colour1
                    block2Name = block2Name & "✖ You need To wait till Round " + cooldownSyndicLevel.ToString + " due to cooldown period of a previous Decision."
                End If

                block2Name = block2Name & vbNewLine
                block2Name = block2Name & vbNewLine

                ' Four conditions are counted here: tech, vote, Virtus and seats. An active
                ' cooldown makes it five, and because the cooldown never counts as met, the
                ' summary then reads not met.
                If conditionsMet < conditionsNeeded Then
                    block2Name = block2Name + "✖ You have Not met all conditions yet."
                Else
                    ' The install chance is a fixed 5%, independent of the inputs above.
                    helperValue2 = 5
                    block2Name = block2Name + "✓ You HAVE met all conditions. Chance for Installing the Syndic Computer is " + helperValue2.ToString + "% chance per round."
                End If

            ElseIf SenateExists Then

                Dim conditionsMet As Integer
                Dim conditionsNeeded As Integer
                conditionsMet = 0
                conditionsNeeded = 0

                conditionsNeeded = conditionsNeeded + 1
                Dim virtusMargin As Integer
                Dim virtusMet As Boolean
                virtusMargin = CInt(virtus / 10)
                virtusMet = False
                ' The Oligarchy Score is subtracted here, so a higher score makes the bar of 35
                ' easier to pass. Example: Virtus 500 with a score of 20 gives 50 − 20 = 30, which
                ' is under 35.
                virtusMargin = virtusMargin - scoreOligarchy
                ' Virtus is only tested when the Feudal cooldown is 0 or already passed. During
                ' the cooldown the check fails whatever the margin, while the colour still follows
                ' the margin.
                If cooldownFeudalLevel = 0 Or cooldownFeudalLevel <= game.Data.Round Then
                    If virtusMargin < 35 Then
                        virtusMet = True
                    End If
                End If
                ' The Senate and Politburo branches start block2Name fresh here instead of
                ' clearing it first, so no text from earlier sections carries over.
                If virtusMet Then block2Name = "✓ "
                If Not virtusMet Then block2Name = "✖ "
                block2Name = block2Name + "Need Virtus to be below (35 + Oligarch Score). Your current Virtus is " + Math.Round(virtus / 10, 1).ToString + ". Your current Oligarchy Score is " + scoreOligarchy.ToString + "."

                If virtusMet Then
                    conditionsMet = conditionsMet + 1
                    block1Colour = Colour0
                ElseIf virtusMargin < 45 Then
                    block1Colour = Colour1
                ElseIf virtusMargin < 55 Then
                    block1Colour = Colour2
                Else
                    block1Colour = Colour3
                End If

                ' The cooldown also adds its own failed condition, so the summary reads not met
                ' while the cooldown lasts.
                If cooldownFeudalLevel > game.Data.Round Then
                    block2Name = block2Name & vbNewLine
                    conditionsNeeded = conditionsNeeded + 1
                    If block1Colour = Colour0 Then block1Colour = Colour1
                    block2Name = block2Name & "✖ You need To wait till Round " + cooldownFeudalLevel.ToString + " due to cooldown period of a previous Decision."
                End If

                block2Name = block2Name & vbNewLine
                block2Name = block2Name & vbNewLine

                If conditionsMet < conditionsNeeded Then
                    block2Name = block2Name + "✖ You have Not met all conditions yet."
                Else
                    ' The chance rises with the cube of the heart value. Heart 41 gives (40/80)³ =
                    ' 0.125 and 12.5, which CInt rounds to 12; then Ceiling(1.2) = 2%. Heart 81
                    ' gives 100, then 10%.
                    helperValue2 = CInt(100 * ((demographicsInfrastructuretemp - 1) / 80) ^ 3)
                    helperValue2 = CInt(Math.Ceiling(helperValue2 * 0.1))
                    block2Name = block2Name + "✓ You HAVE met all conditions. Chance for Installing Feudal Code Decision is " + helperValue2.ToString + "% chance per round."
                End If

            Else
                Dim conditionsMet As Integer
                Dim conditionsNeeded As Integer
                conditionsMet = 0
                conditionsNeeded = 0

                conditionsNeeded = conditionsNeeded + 1
                Dim virtusMargin As Integer
                Dim virtusMet As Boolean
                virtusMargin = CInt(virtus / 10)
                virtusMet = False
                ' The Tyranny Score is subtracted the same way. Example: Virtus 450 with a score
                ' of 15 gives 30, which is under 35.
                virtusMargin = virtusMargin - scoreTyranny
                ' Unlike the Senate branch, this Virtus check is not gated by the cooldown. The
                ' cooldown only adds its failed condition below.
                If virtusMargin < 35 Then virtusMet = True
                If virtusMet Then block2Name = "✓ "
                If Not virtusMet Then block2Name = "✖ "
                block2Name = block2Name + "Need Virtus to be below (35 + Tyranny Score). Your current Virtus is " + Math.Round(virtus / 10, 1).ToString + ". Your current Tyranny Score is " + scoreTyranny.ToString + "."
                If virtusMet Then
                    conditionsMet = conditionsMet + 1
                    block1Colour = Colour0
                ElseIf virtusMargin < 45 Then
                    block1Colour = Colour1
                ElseIf virtusMargin < 55 Then
                    block1Colour = Colour2
                Else
                    block1Colour = Colour3
                End If
                If cooldownFanaticLevel > game.Data.Round Then
                    block2Name = block2Name & vbNewLine
                    block2Name = block2Name & vbNewLine
                    conditionsNeeded = conditionsNeeded + 1
                    If block1Colour = Colour0 Then block1Colour = Colour1
                    block2Name = block2Name & "✖ You need To wait till Round " + cooldownFanaticLevel.ToString + " due to cooldown period of a previous Decision."
                End If

                block2Name = block2Name & vbNewLine
                block2Name = block2Name & vbNewLine

                If conditionsMet < conditionsNeeded Then
                    block2Name = block2Name + "✖ You have Not met all conditions yet."
                Else
                    helperValue2 = 5
                    block2Name = block2Name + "✓ You HAVE met all conditions. Chance for Glorification Decision is " + helperValue2.ToString + "% chance per round."
                End If

            End If

            block1ColourTemp = block1Colour

            zzXOffset = block1BoxStartX
            zzYOffset = block1BoxStartY
            ' This is 264 + 54 + 30 = 348 px right of the current block's left edge.
            zzXOffset = zzXOffset + picWidth + CInt((picWidth - 155) / 2) + 30
            targetSystem = currentSystem + 1
            ' block2Target is set to the target, so the Ideology section knows a Low Virtus target
            ' is pending.
            block2Target = targetSystem
            confirmA = game.EventRelatedObj.republicaObj.Helper_GetSystemName2(targetSystem)

            ' The target block's rectangle is saved instead of drawn, because systems 2, 5 and 8
            ' share this target with the Ideology path.
            block2StartX = zzXOffset
            block2StartY = zzYOffset
            Block2EndX = zzXOffset + 155
            block2EndY = block2StartY + 46
            ' This colour is kept for the Ideology section, which draws this target block with the
            ' better of the two path colours.
            savedBlockColour = block1ColourTemp

            rightBlockStartX = zzXOffset
            rightBlockEndX = block1StartX + 155
            rightBlockStartY = zzYOffset
            rightBlockEndY = block1StartY + 46

            confirmA = "Low Virtus"
            ' Example for system 2: the target x is 326 + 264 + 54 + 30 = 674 and block1EndX is
            ' 481. That gives 674 − CInt(96.5) − 50 = 674 − 96 − 50 = 528, with 96.5 rounding to
            ' the even 96. The path block spans 528 to 627.
            zzXOffset = zzXOffset - CInt((zzXOffset - block1EndX) / 2) - 50
            zzYOffset = zzYOffset + 3
            IO_AddTemporaryPic(zzXOffset, zzYOffset, 99, 39, "shadow/politics/polblock2col.png", block1Colour, 0, block2Name, -1, "", 0)
            IO_AddTemporaryPic(zzXOffset, zzYOffset, 99, 39, "shadow/politics/polblock2.png", Color.White, 0)

            IO_AddTextCenter(confirmA, zzXOffset, zzYOffset + 12, 99, IO_ColNr.Black, IO_FontNr.Small)

            ' Each arrow stretches over its gap. For system 2, one runs from 481 with width 528 −
            ' 481 = 47, and the other from 627 with width 674 − 627 = 47.
            IO_AddTemporaryPic(rightBlockEndX, block1StartY, zzXOffset - block1EndX, 46, "shadow/politics/polarrow1s.png", Color.Black, 0)
            IO_AddTemporaryPic(zzXOffset + 99, block1StartY, rightBlockStartX - (zzXOffset + 99), 46, "shadow/politics/polarrow1s.png", Color.Black, 0)

        End If

        ' In the right column, no target block is added. Only the level-increase path block and
        ' one arrow are drawn.
        If currentSystem = 3 Or currentSystem = 6 Or currentSystem = 9 Then
            block2Center = "---"
            If ParliamentExists Then

                Dim conditionsMet As Integer
                Dim conditionsNeeded As Integer
                conditionsMet = 0
                conditionsNeeded = 0

                ' The tooltip starts with the current Computer level, taken from the regime's
                ' compuLevel entry.
                block2Name = "Current Computer Level: " & compuLevel.ToString
                block2Name = block2Name + vbNewLine + vbNewLine

                conditionsNeeded = conditionsNeeded + 1
                ' Each Computer level raises the tech bar by one, so level 2 needs Tech Level 7.
                If compuTechLevel >= 5 + compuLevel Then
                    conditionsMet = conditionsMet + 1
                    block2Name = block2Name + "✓ You need Tech Level " + (5 + compuLevel).ToString + "."
                Else
                    block2Name = block2Name + "✖ You need Tech Level " + (5 + compuLevel).ToString + "."
                End If

                block2Name = block2Name + vbNewLine + vbNewLine
                Dim negativeModifier As Boolean
                negativeModifier = False
                ' The colour starts at Colour0 and is only lowered by the checks that follow.
                block1Colour = Colour0

                block2Name = block2Name + vbNewLine + vbNewLine

                conditionsNeeded = conditionsNeeded + 1

                Dim templist As SimpleList
                ' The attitude list is requested with 200 plus the current Computer level. The
                ' Senate and Politburo level paths pass 300 or 400 plus their own level, and the
                ' Ideology section passes 201, 301 or 401.
                templist = republicaObj.Helper_GetFactionsPolticalSystemChangeAttitude(200 + compuLevel, 1, True)
                Dim attitudeSum As Integer
                Dim weightSum As Integer
                attitudeSum = 0
                weightSum = 0
                Dim currentRounds As Integer
                Dim comment As String

                ' Each entry adds Data2 × Data3 to the sum and Data3 to the weight, for indices 0
                ' through templist.Counter.
                For i = 0 To templist.Counter
                    attitudeSum = attitudeSum + templist.Data2(i) * templist.Data3(i)
                    weightSum = weightSum + templist.Data3(i)
                Next i
                ' This is a weighted average, the sum of Data2 × Data3 over the sum of Data3,
                ' rounded up. Example: entries (10, weight 2) and (−5, weight 1) give 15 / 3 = 5.
                ' A negative result such as −1.5 rounds up to −1.
                attitudeSum = CInt(Math.Ceiling(attitudeSum / weightSum))

                ' The Parliament rounds come from currentDemocracyRounds. The Senate and Politburo
                ' paths read currentMeritocracyRounds and currentAutocracyRounds instead.
                currentRounds = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "currentDemocracyRounds", 2))
                comment = ""
                If attitudeSum >= 0 Then
                    ' The rounds bar shrinks with support and grows by 40 per Computer level.
                    ' Example: level 1 with a leaning of 10 needs more than 40 + 140 − 10 = 170
                    ' rounds. Here negativeModifier being True marks the condition as met.
                    If currentRounds > 40 * compuLevel + 140 - attitudeSum Then
                        negativeModifier = True
                    Else
                        comment = "Currently spent " + currentRounds.ToString + " Rounds with a Parliament, you need to spend " + (40 * compuLevel + 140 - attitudeSum).ToString + " Rounds. "
                        ' Failing on rounds or on leaning lowers Colour0 or Colour1 to Colour2,
                        ' and Colour3 stays as it is.
                        If block1Colour = Colour0 Or block1Colour = Colour1 Then block1Colour = Colour2
                    End If
                Else
                    comment = "Majority of the Parliament is not in favor of levelling up the Syndic Computer. (leaning: " + attitudeSum.ToString + ")"
                    If block1Colour = Colour0 Or block1Colour = Colour1 Then block1Colour = Colour2
                End If

                ' negativeModifier being True means the support-and-rounds condition is met, and
                ' only then is it counted.
                If negativeModifier = False Then
                    If negativeModifier = False Then block2Name = block2Name + "✖ "
                    block2Name = block2Name + comment
                Else
                    If negativeModifier = True Then block2Name = block2Name + "✓ "
                    conditionsMet = conditionsMet + 1
                    block2Name = block2Name + "You got majority support and have spent enough Rounds with a Parliament."
                End If


                block2Name = block2Name + vbNewLine
                ' Above level 3, an extra condition that can never be met is added, so no further
                ' level is offered, and the colour is forced to Colour3.
                If compuLevel > 3 Then
                    block2Name = block2Name + vbNewLine
                    conditionsNeeded = conditionsNeeded + 1
                    block1Colour = Colour3
                    block2Name = block2Name + "✖ You are at maximum Computer Level already."
                End If

                If cooldownSyndicLevel > game.Data.Round Then
                    block2Name = block2Name & vbNewLine
                    conditionsNeeded = conditionsNeeded + 1
                    If block1Colour = Colour0 Then block1Colour = Colour1
                    ' Order matters here. Green is lowered to Colour1 first, so the next line only
                    ' catches a colour that was already Colour2.
                    If block1Colour = Colour2 Then block1Colour = Colour3
                    block2Name = block2Name & "✖ You need To wait till Round " + cooldownSyndicLevel.ToString + " due to cooldown period of a previous Decision."
                End If

                block2Name = block2Name & vbNewLine
                block2Name = block2Name & vbNewLine

                ' Two conditions are counted at base, tech and support. The level cap and the
                ' cooldown each add one that cannot be met.
                If conditionsMet < conditionsNeeded Then
                    block2Name = block2Name + "✖ You have Not met all conditions yet."
                Else
                    helperValue2 = 5
                    block2Name = block2Name + "✓ You HAVE met all conditions. Chance for Installing the Syndic Computer is " + helperValue2.ToString + "% chance per round."
                End If

            ElseIf SenateExists Then

                Dim conditionsMet As Integer
                Dim conditionsNeeded As Integer
                conditionsMet = 0
                conditionsNeeded = 0

                conditionsNeeded = conditionsNeeded + 1

                ' This branch counts one base condition, Virtus with its alternative. The cooldown
                ' and the level cap each add another when they apply.
                block2Name = "Current Feudal Code Level: " + feudalLevel.ToString
                block2Name = block2Name + vbNewLine + vbNewLine

                Dim virtusMargin As Integer
                Dim virtusMet As Boolean
                virtusMargin = CInt(virtus / 10)
                virtusMet = False
                ' Here the Oligarchy Score is added to Virtus, and the bar rises by 10 per Feudal
                ' level. Example: Virtus 400 plus a score of 10 gives 50, which is under 35 + 2 ×
                ' 10 = 55 at level 2.
                virtusMargin = virtusMargin + scoreOligarchy
                ' The virtus check runs only when the cooldown is 0 or has already passed. During
                ' the cooldown Virtus counts as not met whatever its value, and the cooldown check
                ' further down adds its own failed condition.
                If cooldownFeudalLevel = 0 Or cooldownFeudalLevel <= game.Data.Round Then
                    If virtusMargin < 35 + feudalLevel * 10 Then
                        virtusMet = True
                    End If
                End If

                ' When Virtus fails, the path can still be met through candidate zones, a
                ' non-negative Senate leaning and enough Senate rounds. From here on, virtusMet
                ' stands for the condition as a whole.
                If Not virtusMet Then
                    Dim feudalCandidates As SimpleList
                    Dim reason As String
                    ' CheckBestFactionsOrZonesForFeudal is asked for candidates at the next level,
                    ' feudalLevel + 1, with the boolean flags passed as they stand.
                    feudalCandidates = republicaObj.CheckBestFactionsOrZonesForFeudal(factionid, feudalLevel + 1, True, False, False, True, False)
                    reason = ""
                    ' At least one candidate for the next Feudal level is required before support
                    ' and rounds are checked.
                    If feudalCandidates.Counter >= 1 Then
                        Dim templist As SimpleList
                        Dim attitudeSum As Integer
                        Dim weightSum As Integer
                        Dim currentRounds As Integer
                        ' The attitude list is asked for with 300 plus the Feudal level.
                        templist = republicaObj.Helper_GetFactionsPolticalSystemChangeAttitude(300 + feudalLevel, 1, True)
                        attitudeSum = 0
                        weightSum = 0
                        For i = 0 To templist.Counter
                            attitudeSum = attitudeSum + templist.Data2(i) * templist.Data3(i)
                            weightSum = weightSum + templist.Data3(i)
                        Next i
                        attitudeSum = CInt(Math.Ceiling(attitudeSum / weightSum))
                        currentRounds = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "currentMeritocracyRounds", 2))
                        If attitudeSum >= 0 Then
                            ' Example: a leaning of 20 needs more than 120 Meritocracy rounds.
                            If currentRounds > 140 - attitudeSum Then
                                virtusMet = True
                            Else
                                attitudeSum = Math.Max(attitudeSum, 0)
                                reason = "Currently spent " + currentRounds.ToString + " Rounds with a Senate, you need to spend " + (140 - attitudeSum).ToString + " Rounds. Alternatively you'll need Virtus to drop below (35 + (10 * Feudal Level) - Oligarch Score). "
                            End If
                        Else
                            reason = "Majority of the Senate is not in favor of expanding the Feudal Code."
                        End If
                    Else
                        ' With no candidate, the support and rounds check is skipped, and the
                        ' reason shown names the missing zones.
                        reason = "Need more Zones that are not yet Feudal to expand the Feudal Code."
                    End If

                    ' From here virtusMet reflects the alternative, so the tick or cross matches
                    ' its result. The reason text is shown only when the alternative failed.
                    If Not virtusMet Then
                        If virtusMet Then block2Name = block2Name + "✓ "
                        If Not virtusMet Then block2Name = block2Name + "✖ "
                        block2Name = block2Name + reason
                    Else
                        If virtusMet Then block2Name = block2Name + "✓ "
                        If Not virtusMet Then block2Name = block2Name + "✖ "
                        block2Name = block2Name + "You got enough Zones not yet Feudal and you spent enough Rounds with a Senate."
                    End If
                Else
                    If virtusMet Then block2Name = block2Name + "✓ "
                    If Not virtusMet Then block2Name = block2Name + "✖ "
                    block2Name = block2Name + "Need Virtus to be below (35 + (10 * Feudal Level) + Oligarch Score). Your current Virtus is " + Math.Round(virtus / 10, 1).ToString + ". Your current Oligarchy Score is " + scoreOligarchy.ToString + ". Your current Feudal Level is " + feudalLevel.ToString + "."
                End If

                ' A condition met through the alternative still sets Colour0. Otherwise the colour
                ' follows virtusMargin with the fixed 45 and 55 steps, which do not rise with the
                ' Feudal level. Example: level 2, Virtus 450 and a score of 10 give 55, which
                ' misses the bar of 55 and shows Colour3.
                If virtusMet Then
                    conditionsMet = conditionsMet + 1
                    block1Colour = Colour0
                ElseIf virtusMargin < 45 Then
                    block1Colour = Colour1
                ElseIf virtusMargin < 55 Then
                    block1Colour = Colour2
                Else
                    block1Colour = Colour3
                End If

                If cooldownFeudalLevel > game.Data.Round Then
                    block2Name = block2Name & vbNewLine
                    conditionsNeeded = conditionsNeeded + 1
                    If block1Colour = Colour0 Then block1Colour = Colour1
                    block2Name = block2Name & "✖ You need To wait till Round " + cooldownFeudalLevel.ToString + " due to cooldown period of a previous Decision."
                End If

                ' Above level 3, an unmeetable condition is added and the colour is forced to
                ' Colour3.
                If feudalLevel > 3 Then
                    block2Name = block2Name & vbNewLine
                    conditionsNeeded = conditionsNeeded + 1
                    block1Colour = Colour3
                    block2Name = block2Name & "✖ Your current Feudal Level needs to be 3 or lower. It is at Level " + feudalLevel.ToString + "."
                End If

                block2Name = block2Name & vbNewLine
                block2Name = block2Name & vbNewLine

                ' An active cooldown or a level above 3 adds a condition that cannot be met, so
                ' either one keeps this summary at not met.
                If conditionsMet < conditionsNeeded Then
                    block2Name = block2Name & "✖ You have Not met all conditions yet."
                Else
                    helperValue2 = CInt(100 * ((demographicsInfrastructuretemp - 1) / 80) ^ 3)
                    helperValue2 = CInt(Math.Ceiling(helperValue2 * 0.1))
                    block2Name = block2Name & "✓ You HAVE met all conditions. Chance for Increasing Feudal Code Level Decision is 20% chance per round."
                End If

            Else

                Dim conditionsMet As Integer
                Dim conditionsNeeded As Integer
                conditionsMet = 0
                conditionsNeeded = 0

                conditionsNeeded = conditionsNeeded + 1

                block2Name = "Current Fanatical Level: " + fanaticLevel.ToString
                block2Name = block2Name + vbNewLine + vbNewLine

                Dim virtusMargin As Integer
                Dim virtusMet As Boolean
                virtusMargin = CInt(virtus / 10)
                virtusMet = False
                ' As in the Senate branch, Virtus is only tested when the Fanatic cooldown is 0 or
                ' already passed. No score is added to Virtus here.
                If cooldownFanaticLevel = 0 Or cooldownFanaticLevel <= game.Data.Round Then
                    ' The bar rises by 10 per Fanatic level, so level 1 needs Virtus under 45.
                    If virtusMargin < 35 + fanaticLevel * 10 Then
                        virtusMet = True
                    End If
                End If

                ' When Virtus fails, the Politburo alternative needs only a non-negative leaning
                ' and enough Autocracy rounds. Unlike the Senate path, no candidate check runs
                ' first.
                If Not virtusMet Then
                    Dim reason As String
                    Dim templist As SimpleList
                    Dim attitudeSum As Integer
                    Dim weightSum As Integer
                    Dim currentRounds As Integer
                    reason = ""
                    ' The attitude list uses 400 plus the Fanatic level.
                    templist = republicaObj.Helper_GetFactionsPolticalSystemChangeAttitude(400 + fanaticLevel, 1, True)
                    attitudeSum = 0
                    weightSum = 0
                    For i = 0 To templist.Counter
                        attitudeSum = attitudeSum + templist.Data2(i) * templist.Data3(i)
                        weightSum = weightSum + templist.Data3(i)
                    Next i
                    attitudeSum = CInt(Math.Ceiling(attitudeSum / weightSum))
                    currentRounds = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "currentAutocracyRounds", 2))
                    If attitudeSum >= 0 Then
                        ' Example: Fanatic level 1 with a leaning of 10 needs more than 40 + 140 −
                        ' 10 = 170 Autocracy rounds.
                        If currentRounds > fanaticLevel * 40 + 140 - attitudeSum Then
                            virtusMet = True
                        Else
                            attitudeSum = Math.Max(attitudeSum, 0)
                            reason = "Currently spent " + currentRounds.ToString + " Rounds with a Politburo, you need to spend " + (fanaticLevel * 40 + 140 - attitudeSum).ToString + " Rounds."
                        End If
                    Else
                        reason = "Majority of the Politburo is not in favor of Glorifying you more."
                    End If

                    If Not virtusMet Then
                        If virtusMet Then block2Name = block2Name + "✓ "
                        If Not virtusMet Then block2Name = block2Name + "✖ "
                        block2Name = block2Name + reason
                    Else
                        If virtusMet Then block2Name = block2Name + "✓ "
                        If Not virtusMet Then block2Name = block2Name + "✖ "
                        block2Name = block2Name + "You got enough Politburo support and you spent enough Rounds with a Politburo."
                    End If
                Else
                    If virtusMet Then block2Name = block2Name + "✓ "
                    If Not virtusMet Then block2Name = block2Name + "✖ "
                    block2Name = block2Name + "Need Virtus to be below 35 + (10 * Fanatic Level). Your current Virtus is " + Math.Round(virtus / 10, 1).ToString + ". Your current Fanatic Level is " + fanaticLevel.ToString + "."
                End If

                block2Name = block2Name + vbNewLine

                ' As in the Senate branch, a condition met through the alternative gives Colour0.
                ' Otherwise the plain Virtus margin decides, with the fixed 45 and 55 steps.
                If virtusMet Then
                    conditionsMet = conditionsMet + 1
                    block1Colour = Colour0
                ElseIf virtusMargin < 45 Then
                    block1Colour = Colour1
                ElseIf virtusMargin < 55 Then
                    block1Colour = Colour2
                Else
                    block1Colour = Colour3
                End If

                If cooldownFanaticLevel > game.Data.Round Then
                    block2Name = block2Name & vbNewLine
                    conditionsNeeded = conditionsNeeded + 1
                    If block1Colour = Colour0 Then block1Colour = Colour1
                    block2Name = block2Name & "✖ You need To wait till Round " + cooldownFanaticLevel.ToString + " due to cooldown period of a previous Decision."
                End If

                ' Above level 3, an unmeetable condition is added and the colour is forced to
                ' Colour3.
                If fanaticLevel > 3 Then
                    block2Name = block2Name & vbNewLine
                    conditionsNeeded = conditionsNeeded + 1
                    block1Colour = Colour3
                    block2Name = block2Name & "✖ Your current Fanatic Level needs to be 3 or lower. It is at Level " + fanaticLevel.ToString + "."
                End If

                block2Name = block2Name & vbNewLine
                block2Name = block2Name & vbNewLine

                If conditionsMet < conditionsNeeded Then
                    block2Name = block2Name & "✖ You have Not met all conditions yet."
                Else
                    helperValue2 = CInt(100 * ((demographicsInfrastructuretemp - 1) / 80) ^ 3)
                    helperValue2 = CInt(Math.Ceiling(helperValue2 * 0.1))
                    block2Name = block2Name & "✓ You HAVE met all conditions. Chance for Increasing Fanatic Level Decision through further Glorification is 20% chance per round."
                End If

            End If

            block1ColourTemp = block1Colour

            zzXOffset = block1BoxStartX
            zzYOffset = block1BoxStartY
            ' This is the same 348 px offset used in the middle column; example: system 3 at x 334
            ' gives 682. No target block is drawn here. Only the path block and one arrow are
            ' placed from this position.
            zzXOffset = zzXOffset + picWidth + CInt((picWidth - 155) / 2) + 30
            targetSystem = currentSystem + 1
            block2Target = targetSystem
            confirmA = game.EventRelatedObj.republicaObj.Helper_GetSystemName2(targetSystem)

            block2StartX = zzXOffset
            block2StartY = zzYOffset
            Block2EndX = zzXOffset + 155
            block2EndY = block2StartY + 46
            savedBlockColour = block1ColourTemp

            rightBlockStartX = zzXOffset
            rightBlockEndX = block1StartX + 155
            rightBlockStartY = zzYOffset
            rightBlockEndY = block1StartY + 46

            ' Later lines win, so the label ranks Politburo over Parliament over Senate, while the
            ' conditions above test Parliament first. With no chamber, the generic label is shown
            ' next to Fanatic conditions.
            confirmA = "Level Increase"
            If SenateExists Then confirmA = "Feudal Code Increase"
            If ParliamentExists Then confirmA = "Compu Level Increase"
            If PolitburoExists Then confirmA = "Fanatical Lvl Increase"

            zzXOffset = zzXOffset - CInt((zzXOffset - block1EndX) / 2) - 50
            zzYOffset = zzYOffset + 4
            IO_AddTemporaryPic(zzXOffset, zzYOffset, 99, 39, "shadow/politics/polblock2col.png", block1Colour, 0, block2Name, -1, "", 0)
            IO_AddTemporaryPic(zzXOffset, zzYOffset, 99, 39, "shadow/politics/polblock2.png", Color.White, 0)

            IO_AddTextCenter(confirmA, zzXOffset, zzYOffset + 3, 99, IO_ColNr.Black, IO_FontNr.Small)

            ' Only the arrow from the current block to the path block is drawn, because no target
            ' block follows.
            IO_AddTemporaryPic(rightBlockEndX, block1StartY, zzXOffset - block1EndX, 46, "shadow/politics/polarrow1s.png", Color.Black, 0)

        End If

        ' The Ideology path exists for every system outside the right column. It leads to the
        ' right-column system of the same family (3, 6 or 9).
        If Not (currentSystem = 3 Or currentSystem = 6 Or currentSystem = 9) Then
            block2Name = ""
            block2Center = ""
            If ParliamentExists Then

                Dim conditionsMet As Integer
                Dim conditionsNeeded As Integer
                conditionsMet = 0
                conditionsNeeded = 0

                conditionsNeeded = conditionsNeeded + 1
                ' As in the middle column, the Ideology path needs Tech Level 5.
                If compuTechLevel >= 5 Then
                    conditionsMet = conditionsMet + 1
                    block2Name = block2Name + "✓ You need Tech Level 5."
                Else
                    block2Name = block2Name + "✖ You need Tech Level 5."
                End If

                block2Name = block2Name + vbNewLine + vbNewLine

                conditionsNeeded = conditionsNeeded + 1
                If syndicSupport >= 25 Then
                    conditionsMet = conditionsMet + 1
                    block2Name = block2Name + "✓ Syndic Faction needs minimal 25% of the Vote."
                    block1Colour = Colour0
                Else
                    block2Name = block2Name + "✖ Syndic Faction needs minimal 25% of the Vote."
                    block1Colour = Colour3
                    ' The near-miss vote steps: 14 to 24% gives Colour1, 1 to 13% gives Colour2,
                    ' and 0% stays Colour3, as does a missing Syndic faction.
                    If syndicSupport >= 14 Then
                        block1Colour = Colour1
                    ElseIf syndicSupport >= 1 Then
                        block1Colour = Colour2
                    End If
                End If

                block2Name = block2Name + vbNewLine + vbNewLine

                conditionsNeeded = conditionsNeeded + 1
                Dim templist As SimpleList
                Dim attitudeSum As Integer
                Dim weightSum As Integer
                Dim currentRounds As Integer
                ' The Parliament Ideology path always asks with 201, whatever the Computer level.
                templist = republicaObj.Helper_GetFactionsPolticalSystemChangeAttitude(201, 1, True)
                attitudeSum = 0
                weightSum = 0
                For i = 0 To templist.Counter
                    attitudeSum = attitudeSum + templist.Data2(i) * templist.Data3(i)
                    weightSum = weightSum + templist.Data3(i)
                Next i
                currentRounds = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "currentDemocracyRounds", 2))
                attitudeSum = CInt(Math.Ceiling(attitudeSum / weightSum))
                Dim negativeModifier As Boolean
                negativeModifier = False
                ' With a negative leaning, helperValue stays at 999 and the colour falls to
                ' Colour3.
                helperValue = 999
                If attitudeSum >= 0 Then
                    ' This is the number of rounds still missing. Example: a leaning of 10 with
                    ' 100 rounds gives 140 − 110 = 30, which is under 35, so Colour1.
                    helperValue = 140 - (attitudeSum + currentRounds)
                    ' A met condition needs rounds strictly above 140 minus the leaning. At
                    ' exactly 140 − leaning, helperValue is 0 and the colour is Colour1.
                    If currentRounds > 140 - attitudeSum Then negativeModifier = True
                End If

                If negativeModifier = True Then block2Name = block2Name + "✓ "
                If negativeModifier = False Then block2Name = block2Name + "✖ "
                block2Name = block2Name + "You need To have passed more Rounds (" + currentRounds.ToString + ") In the Democracy System Family than (140 - Factions attititudes (" + attitudeSum.ToString + ") towards Syndic Democracy). "
                ' On success this branch keeps the colour from the vote check; otherwise the
                ' rounds gap decides the colour.
                If negativeModifier = True Then
                    conditionsMet = conditionsMet + 1
                ElseIf helperValue < 35 Then
                    block1Colour = Colour1
                ElseIf helperValue < 70 Then
                    block1Colour = Colour2
                Else
                    block1Colour = Colour3
                End If

                If cooldownSyndicLevel > game.Data.Round Then
                    block2Name = block2Name & vbNewLine
                    conditionsNeeded = conditionsNeeded + 1
                    If block1Colour = Colour0 Then block1Colour = Colour1
                    block2Name = block2Name & "✖ You need To wait till Round " + cooldownSyndicLevel.ToString + " due To cooldown period Of a previous Decision."
                End If

                block2Name = block2Name & vbNewLine
                block2Name = block2Name & vbNewLine


                ' Three conditions are counted at base: tech, vote and rounds. The cooldown adds a
                ' fourth that cannot be met.
                If conditionsMet < conditionsNeeded Then
                    block2Name = block2Name + "✖ You have Not met all conditions yet."
                Else
                    helperValue2 = 5
                    block2Name = block2Name + "✓ You HAVE met all conditions. Chance For Installing Syndic Computer Decision Is " + helperValue2.ToString + "% chance per round."
                End If

            ElseIf SenateExists Then

                Dim conditionsMet As Integer
                Dim conditionsNeeded As Integer
                conditionsMet = 0
                conditionsNeeded = 0

                conditionsNeeded = conditionsNeeded + 1

                Dim templist As SimpleList
                Dim attitudeSum As Integer
                Dim weightSum As Integer
                Dim ascend As Integer
                templist = republicaObj.Helper_GetFactionsPolticalSystemChangeAttitude(301, 1, True)
                attitudeSum = 0
                weightSum = 0
                For i = 0 To templist.Counter
                    attitudeSum = attitudeSum + templist.Data2(i) * templist.Data3(i)
                    weightSum = weightSum + templist.Data3(i)
                Next i
                ascend = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "currentMeritocracyRounds", 2))

                attitudeSum = CInt(Math.Ceiling(attitudeSum / weightSum))
                Dim negativeModifier As Boolean
                negativeModifier = False
                helperValue = 999
                If attitudeSum >= 0 Then
                    ' The Senate bar is 180 rounds, against 140 for Parliament and Politburo.
                    helperValue = 180 - (attitudeSum + ascend)
                    ' Example: a leaning of 20 with 150 rounds leaves 180 − 170 = 10 missing,
                    ' which is Colour1. The condition is met only above 160 rounds.
                    If ascend > 180 - attitudeSum Then negativeModifier = True
                End If

                If negativeModifier = True Then block2Name = block2Name + "✓ "
                If negativeModifier = False Then block2Name = block2Name + "✖ "
                block2Name = block2Name + "You need To have passed more Rounds (" + ascend.ToString + ") In the Meritocracy System Family than (180 - Factions attititudes (" + attitudeSum.ToString + ") towards Aristocracy). "
                ' Unlike the Parliament branch, no earlier check sets a colour here, so success
                ' sets Colour0 directly.
                If negativeModifier = True Then
                    conditionsMet = conditionsMet + 1
                    block1Colour = Colour0
                ElseIf helperValue < 35 Then
                    block1Colour = Colour1
                ElseIf helperValue < 70 Then
                    block1Colour = Colour2
                Else
                    block1Colour = Colour3
                End If

                If cooldownFeudalLevel > game.Data.Round Then
                    block2Name = block2Name & vbNewLine
                    conditionsNeeded = conditionsNeeded + 1
                    If block1Colour = Colour0 Then block1Colour = Colour1
                    block2Name = block2Name & "✖ You need To wait till Round " + cooldownFeudalLevel.ToString + " due To cooldown period Of a previous Decision."
                End If

                block2Name = block2Name & vbNewLine
                block2Name = block2Name & vbNewLine

                If conditionsMet < conditionsNeeded Then
                    block2Name = block2Name & "✖ You have Not met all conditions yet."
                Else
                    ' This is the same heart-based chance used for the Feudal Code path in the
                    ' middle column.
                    helperValue2 = CInt(100 * ((demographicsInfrastructuretemp - 1) / 80) ^ 3)
                    helperValue2 = CInt(Math.Ceiling(helperValue2 * 0.1))
                    block2Name = block2Name & "✓ You HAVE met all conditions. Chance For Installing Feudal Code Decision Is " + helperValue2.ToString + "% chance per round."
                End If

            Else

                Dim conditionsMet As Integer
                Dim conditionsNeeded As Integer
                conditionsMet = 0
                conditionsNeeded = 0

                conditionsNeeded = conditionsNeeded + 1

                Dim templist As SimpleList
                Dim attitudeSum As Integer
                Dim weightSum As Integer
                Dim ascend As Integer
                templist = republicaObj.Helper_GetFactionsPolticalSystemChangeAttitude(401, 1, True)
                attitudeSum = 0
                weightSum = 0
                For i = 0 To templist.Counter
                    attitudeSum = attitudeSum + templist.Data2(i) * templist.Data3(i)
                    weightSum = weightSum + templist.Data3(i)
                Next i
                ascend = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "currentAutocracyRounds", 2))
                attitudeSum = CInt(Math.Ceiling(attitudeSum / weightSum))
                Dim negativeModifier As Boolean
                negativeModifier = False
                helperValue = 999
                If attitudeSum >= 0 Then
                    helperValue = 140 - (attitudeSum + ascend)
                    ' Example: a leaning of 0 with 80 rounds leaves 140 − 80 = 60 missing, which
                    ' is Colour2.
                    If ascend > 140 - attitudeSum Then negativeModifier = True
                End If

                If negativeModifier = True Then block2Name = block2Name + "✓ "
                If negativeModifier = False Then block2Name = block2Name + "✖ "
                block2Name = block2Name + "You need To have passed more Rounds (" + ascend.ToString + ") In the Autocracy System Family than (140 - Factions attititudes (" + attitudeSum.ToString + ") towards Fanatical Autocracy). "
                If negativeModifier = True Then
                    conditionsMet = conditionsMet + 1
                    block1Colour = Colour0
                ElseIf helperValue < 35 Then
                    block1Colour = Colour1
                ElseIf helperValue < 70 Then
                    block1Colour = Colour2
                Else
                    block1Colour = Colour3
                End If

                If cooldownFanaticLevel > game.Data.Round Then
                    block2Name = block2Name & vbNewLine
                    block2Name = block2Name & vbNewLine
                    conditionsNeeded = conditionsNeeded + 1
                    If block1Colour = Colour0 Then block1Colour = Colour1
                    block2Name = block2Name & "✖ You need To wait till Round " + cooldownFanaticLevel.ToString + " due To cooldown period Of a previous Decision."
                End If

                block2Name = block2Name & vbNewLine
                block2Name = block2Name & vbNewLine

                ' This is stored at ten times the shown value, so 200 is shown as 20.0. The check
                ' changes only the text and colour; it is not counted in conditionsNeeded.
                Dim lead As Integer = Val(game.Data.StringListObj(RegimeCharactersList).GetData2(0, factionid, 1, "ascendencyScore", 2))

                ' The check includes its bound, so a stored 200 passes.
                If lead >= 200 Then
                    block2Name = block2Name & "✓ Ascendency Score needs to be >= 20. Current Ascendency Score is " + Math.Round(lead / 10, 1).ToString + "."
                Else
                    ' Each line lowers the colour one step. Colour1 is handled before Colour0 so
                    ' that a green colour does not drop two steps.
                    If block1Colour = Colour1 Then block1Colour = Colour2
                    If block1Colour = Colour0 Then block1Colour = Colour1
                    block2Name = block2Name & "✖ Ascendency Score needs to be >= 20. Current Ascendency Score is " + Math.Round(lead / 10, 1).ToString + "."
                End If

                block2Name = block2Name & vbNewLine
                block2Name = block2Name & vbNewLine

                ' Only the rounds condition and the cooldown are counted, so the summary can read
                ' met while the Ascendency line shows a cross.
                If conditionsMet < conditionsNeeded Then
                    block2Name = block2Name & "✖ You have Not met all conditions yet."
                Else
                    helperValue2 = 5
                    block2Name = block2Name & "✓ You HAVE met all conditions. Chance For Glorification Decision Is " + helperValue2.ToString + "% chance per round."
                End If

            End If

            block1ColourTemp = block1Colour

            zzXOffset = block1BoxStartX
            zzYOffset = block1BoxStartY
            ' The default Ideology target sits one cell right and one row down. Example for system
            ' 1: x = 94 + 272 = 366 and y = temp2 + 183 + 140 = temp2 + 323, the same row as the
            ' bottom target block.
            zzXOffset = zzXOffset + picWidth + spacing
            zzYOffset = zzYOffset + picHeight + spacing

            ' The target is the right-column system of the current family.
            targetSystem = 3
            ' Any value other than 4, 5, 7 or 8 leads to system 3 here.
            If currentSystem = 4 Or currentSystem = 5 Then targetSystem = 6
            If currentSystem = 7 Or currentSystem = 8 Then targetSystem = 9

            ' ideologyX and ideologyY keep this default cell. The Ideology path block is placed
            ' from it even when the target block is drawn at the middle column's saved spot.
            Dim ideologyX As Integer = zzXOffset
            Dim ideologyY As Integer = zzYOffset
            confirmA = game.EventRelatedObj.republicaObj.Helper_GetSystemName2(targetSystem)

            ' block2Target is non-zero here only for systems 2, 5 and 8. For those, the Low Virtus
            ' section saved its target's position and colour but drew no block there. That target
            ' (current + 1) is the same system as the Ideology target, so one block is drawn at
            ' the saved spot, and it shows the better of the two path colours. For 1, 4 and 7,
            ' block2Target was reset to 0 before the Low Virtus section, so the block goes to the
            ' lower-right cell instead.
            If block2Target > 0 Then

                zzXOffset = block2StartX
                zzYOffset = block2StartY

                ' The merge ranks Colour0 best, then Colour1, then Colour2. Each line replaces the
                ' Ideology colour only when the saved Low Virtus colour ranks higher, and Colour3
                ' never wins. Example: saved Colour1 with Ideology Colour2 gives Colour1.
                If savedBlockColour = Colour0 Then block1ColourTemp = savedBlockColour
                If savedBlockColour = Colour1 And Not (block1ColourTemp = Colour0) Then block1ColourTemp = savedBlockColour
                If savedBlockColour = Colour2 And Not (block1ColourTemp = Colour0 Or block1ColourTemp = Colour1) Then block1ColourTemp = savedBlockColour

                block2Center = confirmA & " can be reached through low Virtus or through Ideology."
            Else
                block2Center = confirmA & " can be reached through Ideology."
            End If

            ' The target block is drawn only once. It goes either at the saved middle-row spot
            ' with the merged colour, or at the default lower-right cell with the Ideology colour.
            IO_AddTemporaryPic(zzXOffset, zzYOffset, 155, 46, "shadow/politics/polblock1col.png", block1ColourTemp, 0, block2Center, -1, "", 0)
            IO_AddTemporaryPic(zzXOffset, zzYOffset, 155, 46, "shadow/politics/polblock1.png", Color.White, 0)
            confirmA = confirmA.Replace(" ", vbNewLine)

            ' Wrapped names are lifted 10 px, as for the current block.
            If InStr(confirmA, vbNewLine) > 0 Then
                IO_AddTextCenter(confirmA, zzXOffset, zzYOffset + 9 - 10, 155, IO_ColNr.Black, IO_FontNr.RegularBold)
            Else
                IO_AddTextCenter(confirmA, zzXOffset, zzYOffset + 9, 155, IO_ColNr.Black, IO_FontNr.RegularBold)
            End If

            zzXOffset = ideologyX
            zzYOffset = ideologyY

            confirmA = "Ideology"
            ' Example for system 1: x = 366 − CInt(58.5) + 30 = 366 − 58 + 30 = 338, and y = temp2
            ' + 323 − 47 − 20 + 3 = temp2 + 259, which is the lower path's row.
            zzXOffset = zzXOffset - CInt((zzXOffset - block1EndX) / 2) + 30
            zzYOffset = zzYOffset - CInt((zzYOffset - block1EndY) / 2) - 20
            zzYOffset = zzYOffset + 3
            ' The Ideology path block shows block1Colour, the Ideology result alone, even when the
            ' target block shows the merged colour.
            IO_AddTemporaryPic(zzXOffset, zzYOffset, 99, 39, "shadow/politics/polblock2col.png", block1Colour, 0, block2Name, -1, "", 0)
            IO_AddTemporaryPic(zzXOffset, zzYOffset, 99, 39, "shadow/politics/polblock2.png", Color.White, 0)

            IO_AddTextCenter(confirmA, zzXOffset, zzYOffset + 12, 99, IO_ColNr.Black, IO_FontNr.Small)

            ' When the merged target block sits in the middle row, the arrow goes above the
            ' Ideology block; otherwise it goes below, toward the lower-right block.
            If block2Target > 0 Then
                ' For systems 2, 5 and 8, the arrow sits 69 px into the block and points up toward
                ' the middle-row target. Otherwise it points down from the block's bottom edge.
                IO_AddTemporaryPic(zzXOffset + 49 + 20, zzYOffset - 30, 40, 30, "shadow/politics/polarrow3u.png", Color.Black, 0)
            Else
                IO_AddTemporaryPic(zzXOffset + 49, zzYOffset + 39, 40, 30, "shadow/politics/polarrow3.png", Color.Black, 0)
            End If

            ' This is the diagonal arrow from the current block's lower-right corner toward the
            ' Ideology block.
            IO_AddTemporaryPic(block1BoxEndX, block1BoxEndY - 26, 88, 57, "shadow/politics/polarrow2.png", Color.Black, 0)


        End If

    End Sub

End Class
