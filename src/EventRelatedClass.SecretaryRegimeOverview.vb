' Builds the player's Empire Dashboard screen in one long routine. It reads the moving regime's
' current and previous-turn values from game string lists and places text, pictures and text areas
' through the IO_ helper calls. Most score rows follow the same path: read the value from the
' current regime list and the previous-turn list, choose a label by threshold, print the number,
' then draw an up, down or flat arrow with the size of the change, which is forced to zero in
' round 1. Layout is driven by startX and startY, which each block advances, and bottomY2
' remembers where the left column's optional score rows ended so the Momentum and budget sections
' sit below them. Politics-only blocks are gated by Helper_PolticsEnabled, and the budget table at
' the end is drawn only for scenarios whose Designer number is below 225.
Option Explicit On

Partial Public Class EventRelatedClass
    '----------------------
    ' Hardcoded Related Discussion Story
    '----------------------
    Public Sub ExecHardcodedStory_Secretary_RegimeOverview(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        ' i_result is shared by the score rows: it is set to the arrow picture chosen from the
        ' sign of that row's change just before the IO_AddEventPic call that draws it, so no row
        ' relies on a value left by an earlier one.
        Dim i_result As Integer
        Dim listSet As String = "SE_Data"
        Dim ss1 As String
        Dim ss2 As String
        Dim ss3 As String
        Dim ss1a As String
        Dim reasonText As String
        Dim percentText As String
        Dim orgTypeName As String
        Dim text4 As String
        Dim input As String
        Dim i As Integer
        Dim n1 As Integer
        Dim n2 As Integer
        Dim n3 As Integer
        Dim n6 As Integer
        Dim i1 As Integer
        Dim valueChange As Integer
        Dim i3 As Integer
        Dim prevSoldierSupport As Integer
        Dim i9 As Integer
        Dim i_decrease As Integer
        Dim i_increase As Integer
        Dim i_apparatchikDecrease As Integer
        Dim modLibraryCount As Integer
        Dim i_noChange As Integer
        Dim playerRegimeId As Integer = -1
        Dim characterId As Integer
        Dim nations As Integer
        Dim startX As Integer
        Dim startY As Integer

        Dim storyListId As Integer
        storyListId = CheckStringlistID("SE_IO", 158, 0, 0)

        ' Game.Data.Turn indexes RegimeObj, so the dashboard is built for whichever regime is
        ' moving now; its id, not its index, is what the string lists hold in their regime
        ' columns, and every GetData2 lookup and budget-list filter below is keyed on it.
        playerRegimeId = game.Data.RegimeObj(game.Data.Turn).id
        ' Each CheckStringlistID result is passed through GetStringListByID to get an index into
        ' game.Data.StringListObj; regimeListId holds this turn's regime values and
        ' regimePrevListId the matching values from the previous turn, which every change arrow
        ' below is measured against.
        Dim mainListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
        Dim characterListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listSet, 191, 0, 0))
        Dim movementListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listSet, 196, 0, 0))
        Dim fleetListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listSet, 204, 0, 0))
        Dim regimeListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listSet, 210, 0, 0))
        Dim regimePrevListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listSet, 255, 0, 0))
        Dim stratListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listSet, 184, 0, 0))
        Dim propListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listSet, 185, 0, 0))
        Dim propTypesListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listSet, 189, 0, 0))
        Dim budgetTypesListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listSet, 188, 0, 0))
        Dim extraListId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listSet, 257, 0, 0))
        Dim budgetDataListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listSet, 186, 0, 0))
        Dim stratProgressListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listSet, 187, 0, 0))
        Dim stratagemListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listSet, 190, 0, 0))
        Dim techList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listSet, 225, 0, 0))
        Dim researchProjListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listSet, 228, 0, 0))
        Dim inventionListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listSet, 236, 0, 0))
        Dim inventionProgressListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listSet, 238, 0, 0))
        Dim budgetListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listSet, 372, 0, 0))

        characterId = Helper_GetCharacterId(playerRegimeId, 8, 0, 0, -1)
        Dim cls1 As New SimpleList

        input = "Empire Dashboard"
        ' Shows the screen heading before any other element is placed.
        Call Helper_TextIntro(input, 0, -1, 1)

        ' game Build
        Dim addTxt As String
        ' addTxt collects the version block; each addition after the first starts with its own
        ' vbCrLf, and the block is output only once, by the IO_AddText call that follows the mod
        ' list.
        addTxt = ""

        ' Str puts a leading space before non-negative numbers, which Trim removes:
        ' Math.Floor(1.32) gives 1, Str gives " 1", Trim gives "1", and with "32" and "e6" the
        ' text becomes "v 1.32 e6".
        input = "v " & Trim(Str(Math.Floor(1.32))) & "." &
            Trim(Str(32)) & " " & Trim("e6")

        addTxt &= "Game Build: " & input & vbCrLf

        input = game.Data.scenarioVersion
        addTxt &= "Scenario Build Version: " & input & vbCrLf
        ' A stored Version of 400 or more prints the fixed text "Before v1.03", adding subVersion
        ' in brackets only when it is non-empty; lower values print the number followed directly
        ' by subVersion, so 105 and "b" give "105b".
        If game.Data.RegimeObj(game.Data.Turn).Version >= 400 Then
            input = "Before v1.03"
            If game.Data.RegimeObj(game.Data.Turn).subVersion.Length > 0 Then
                input = input & " (" & game.Data.RegimeObj(game.Data.Turn).subVersion & ")"
            End If
        Else
            input = game.Data.RegimeObj(game.Data.Turn).Version.ToString & game.Data.RegimeObj(game.Data.Turn).subVersion
        End If
        addTxt &= "Last Game Build used: " & input & vbCrLf

        ' Designer is appended without a trailing break; the DLC, nations, difficulty and mod text
        ' that may follow each begin with their own vbCrLf.
        addTxt &= "Scenario Version Number: #" & game.Data.Designer

        ' Only with SuperAdminRights is the DLC flag read from the main list; a value of 1 or more
        ' counts as using it, and an empty or non-numeric entry reads as 0 through Val.
        If game.SuperAdminRights = True Then
            addTxt &= vbCrLf
            Dim dlcValue As Integer = CInt(Val(game.Data.StringListObj(mainListId).GetData(0, 79, 2)))
            If dlcValue >= 1 Then
                addTxt &= "Uses Republica DLC"
            Else
                addTxt &= "DOES NOT use Republica DLC"
            End If
        End If

        Dim addTxt2 As String
        addTxt2 = ""
        ' nations counts human regimes from index 2 upward that have a recorded Version above 0;
        ' their build lines collect in addTxt2.
        nations = 0
        For i = 2 To game.Data.RegimeCounter
            If game.Data.RegimeObj(i).AI = False Then
                If game.Data.RegimeObj(i).Version > 0 Then
                    nations = nations + 1
                    addTxt2 &= vbCrLf & game.Data.RegimeObj(i).Name & " used Game Build: " & game.Data.RegimeObj(i).Version.ToString & game.Data.RegimeObj(i).subVersion
                    ' A sleeping regime is still counted and listed, only marked as resigned.
                    If game.Data.RegimeObj(i).Sleep = True Then
                        addTxt2 &= " (resigned)"
                    End If
                End If
            End If
        Next i

        ' The per-nation list is added only when at least two human regimes were found, so a game
        ' with one player shows no such list.
        If nations > 1 Then
            addTxt &= vbCrLf & addTxt2 & vbCrLf
        End If

        Dim addTxt3 As String
        addTxt3 = ""
        For i = 0 To game.Data.LibraryCounter
            ' Libraries past index 28 whose name does not contain "SE" are listed as mods;
            ' InStr returns 0 when the text is absent. modLibraryCount counts them and decides whether the
            ' list is added after the difficulty lines.
            If i > 28 And InStr(game.Data.LibraryObj(i).name, "SE") <= 0 Then
                modLibraryCount = modLibraryCount + 1
                addTxt3 &= vbCrLf & "Mod Library used: '" & game.Data.LibraryObj(i).name & "', version: " & game.Data.LibraryObj(i).version.ToString & ", creator: " & game.Data.LibraryObj(i).creator & "."
            End If
        Next i

        Dim xDifficulty As Integer
        ' Only 0, 10, 20 and 30 produce a difficulty line; any other stored value adds nothing,
        ' and Val turns an empty entry into 0, which shows as Beginner.
        xDifficulty = CInt(Val(game.Data.StringListObj(mainListId).GetData(0, 42, 2)))
        If xDifficulty = 0 Then
            addTxt &= vbCrLf & "Difficulty Level: Beginner"
        ElseIf xDifficulty = 10 Then
            addTxt &= vbCrLf & "Difficulty Level: Regular"
        ElseIf xDifficulty = 20 Then
            addTxt &= vbCrLf & "Difficulty Level: Hard"
        ElseIf xDifficulty = 30 Then
            addTxt &= vbCrLf & "Difficulty Level: Extreme"
        End If

        If Me.Helper_PolticsEnabled() = True Then
            ' this part enforces that Politics Difficulty cannot be different from the normal difficulty
            Dim xDifficultyNormal As Integer
            xDifficultyNormal = CInt(Val(game.Data.StringListObj(mainListId).GetData(0, 42, 2)))
            Dim xDifficulty2 As Integer
            xDifficulty2 = CInt(Val(game.Data.StringListObj(mainListId).GetData(0, 80, 2)))
            If xDifficulty2 = -1 Then
                xDifficulty2 = xDifficultyNormal
                game.Data.StringListObj(mainListId).SetData(0, 80, 2, xDifficulty2, True) ' set it automatically to Difficulty Normal if not active.
            End If
            ' The politics difficulty uses its own names for the same 0/10/20/30 steps; after the
            ' -1 substitution above, a value outside these four adds no line.
            If xDifficulty2 = 0 Then
                addTxt &= vbCrLf & "Politics Difficulty Level: Limited"
            ElseIf xDifficulty2 = 10 Then
                addTxt &= vbCrLf & "Politics Difficulty Level: Regular"
            ElseIf xDifficulty2 = 20 Then
                addTxt &= vbCrLf & "Politics Difficulty Level: Challenging"
            ElseIf xDifficulty2 = 30 Then
                addTxt &= vbCrLf & "Politics Difficulty Level: Hard"
            End If
        End If

        ' Mod lines come last, after both difficulty lines, and only when the library scan found
        ' at least one.
        If modLibraryCount > 0 Then
            addTxt &= vbCrLf & addTxt3
        End If

        ' The finished addTxt is placed inside a "<<...;...;...>>" string together with the
        ' Designer number and a title; text added to addTxt after this call does not appear.
        Me.IO_AddText("<<(Version #" & game.Data.Designer & ");Your game and scenario version;" & addTxt & ">>", -2, 40, 340, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)

        Call Me.IO_AddTemporaryPic(541, 10, 260, 373, "shadow/random/illu3.png", Color.White, 0)

        ' standard BP display:
        Dim prevTurnValue As Integer
        Dim workerSupport As Integer
        Dim soldierSupport As Integer
        Dim leaderSupport As Integer
        Dim scoreWidth As Integer
        Dim i_apparatchikIncrease As Integer
        Dim prevWorkerSupport As Integer
        Dim prevLeaderSupport As Integer
        Dim prevSupportValue As Integer
        Dim thermometerOffset As Integer

        ' Each current value is paired with its previous-turn value from regimePrevListId. i9 and
        ' i3 hold population support here and are reused later for the tech, admin and
        ' civilisation fractions, which works only because the support loop that reads them runs
        ' before they are overwritten.
        i1 = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, "popularity", 2)))
        prevTurnValue = CInt(Val(game.Data.StringListObj(regimePrevListId).GetData2(0, playerRegimeId, 1, "popularity", 2)))
        i9 = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, "popSup", 2)))
        workerSupport = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, "workerSup", 2)))
        soldierSupport = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, "soldiersMorale", 2)))
        leaderSupport = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, "espritDeCorps", 2)))
        i3 = CInt(Val(game.Data.StringListObj(regimePrevListId).GetData2(0, playerRegimeId, 1, "popSup", 2)))
        prevWorkerSupport = CInt(Val(game.Data.StringListObj(regimePrevListId).GetData2(0, playerRegimeId, 1, "workerSup", 2)))
        prevSoldierSupport = CInt(Val(game.Data.StringListObj(regimePrevListId).GetData2(0, playerRegimeId, 1, "soldiersMorale", 2)))
        prevLeaderSupport = CInt(Val(game.Data.StringListObj(regimePrevListId).GetData2(0, playerRegimeId, 1, "espritDeCorps", 2)))

        Dim xPopularityScore As Integer
        Dim xWordScore As Integer
        Dim supportValue As Integer
        ' Offset passed as the last argument of the second thermometer picture, which is drawn
        ' over the first. Above 50 it runs from 0 to 150: popularity 75 gives 150 * 25 / 50 =
        ' 75, and 100 gives 150. Below 50 it runs from 210 to 360: 25 gives 210 + 75 = 285,
        ' and 0 gives 210. At exactly 50 neither branch runs, so thermometerOffset keeps its default of 0.
        If i1 > 50 Then
            thermometerOffset = CInt(150 * (((i1 - 50) / 50)))
        End If
        If i1 < 50 Then
            thermometerOffset = 210 + CInt(150 * ((i1 / 50)))
        End If

        ' Left column origin; the popularity, word and optional score rows are all placed relative
        ' to startX and startY.
        startX = 0
        startY = 70
        Call Me.IO_AddTemporaryPic(startX - 10, startY, 400, 300, "shadow/random/tabular6.png", Color.White, 0)

        Dim txt4 As String
        txt4 = "Your Popularity can protect you against internal Unrest and external meddling."
        txt4 = txt4 & vbCrLf
        txt4 = txt4 & "Population Support is based on average Population Happiness." & vbCrLf
        txt4 = txt4 & "Worker Support is based on average Worker Happiness." & vbCrLf
        txt4 = txt4 & "Soldier Support is based on average Soldier Morale." & vbCrLf
        txt4 = txt4 & "Leader Support is based on average Leader Relation (aka Esprit de Corps)."
        ' Attaches txt4 to a 400 by 200 area over the popularity block without drawing a picture
        ' (-1); the same pattern is used for the other explanatory texts below.
        Call Me.IO_AddEventPic(startX - 10, startY, 400, 200, -1, txt4, -1)

        txt4 = "Your Word score helps you to make believable promises."

        Call Me.IO_AddEventPic(startX - 10, startY + 250, 400, 50, -1, txt4, -1)

        input = "POPULARITY" & vbCrLf & "SCORE"
        Call Me.IO_AddText(input, startX + 10, startY + 9, 240, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)

        ' Popularity labels use bands 20 wide: 0 to 19 Loathed, 20 to 39 Rejected, 40 to 59
        ' Tolerated, 60 to 79 Respected, 80 and above Loved; a score of 55 shows Tolerated.
        If i1 < 20 Then
            input = "Loathed"
        ElseIf i1 < 40 Then
            input = "Rejected"
        ElseIf i1 < 60 Then
            input = "Tolerated"
        ElseIf i1 < 80 Then
            input = "Respected"
        Else
            input = "Loved"
        End If
        Call Me.IO_AddText(input, startX + 110, startY + 3, 240, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
        xPopularityScore = i1
        Call Me.IO_AddText(xPopularityScore.ToString, startX + 278, startY + 3, 240, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
        ' The change is this turn minus last turn, so 62 now and 58 before gives an up arrow with
        ' "4"; in round 1 it is forced to 0, which shows the flat arrow and no number.
        valueChange = i1 - prevTurnValue
        If game.Data.Round = 1 Then
            valueChange = 0
        End If

        ' The arrow pictures are looked up by number in the SE_Present set: one for a negative
        ' change, another for a positive one, and the flat one for zero.
        If valueChange < 0 Then
            i_result = game.Data.FindEventPic("", 9, "SE_Present")
        ElseIf valueChange > 0 Then
            i_result = game.Data.FindEventPic("", 8, "SE_Present")
        Else
            i_result = game.Data.FindEventPic("", 11, "SE_Present")
        End If
        Call Me.IO_AddEventPic(startX + 315, startY + 16, 15, 15, i_result, "", -1)
        If valueChange <> 0 Then
            ' Only the size of the change is printed; the direction comes from the arrow, so -4
            ' shows as "4" beside the down arrow.
            Call Me.IO_AddText(Math.Abs(valueChange).ToString, startX + 330, startY + 11, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        End If

        ' Both thermometer images share one rectangle; the second is drawn over the first and
        ' takes thermometerOffset, derived from popularity above, as its last argument.
        Call Me.IO_AddTemporaryPic(startX + 5, startY + 50, 187, 166, "shadow/random/termometer1.png", Color.White, 0)
        Call Me.IO_AddTemporaryPic(startX + 5, startY + 50, 187, 166, "shadow/random/termometer2.png", Color.White, thermometerOffset)

        Dim bottomY As Integer
        bottomY = startY
        game.EventRelatedObj.Helper_PolticsEnabled()

        ' i1 and prevTurnValue are reused for the Word score, since the popularity values are not
        ' needed after the thermometer is drawn.
        i1 = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, "word", 2)))
        prevTurnValue = CInt(Val(game.Data.StringListObj(regimePrevListId).GetData2(0, playerRegimeId, 1, "word", 2)))
        xWordScore = i1
        input = "WORD" & vbCrLf & "SCORE"
        Call Me.IO_AddText(input, startX + 10, startY + 226 + 40, 240, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        ' Word bands match the popularity bands: below 20 Worthless, below 40 Feeble, below 60
        ' Shifty, below 80 Solid, otherwise Truthful.
        If xWordScore < 20 Then
            input = "Worthless"
        ElseIf xWordScore < 40 Then
            input = "Feeble"
        ElseIf xWordScore < 60 Then
            input = "Shifty"
        ElseIf xWordScore < 80 Then
            input = "Solid"
        Else
            input = "Truthful"
        End If
        Call Me.IO_AddText(input, startX + 110, startY + 221 + 40, 240, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
        ' IO_AddTextAndReturnWidth returns the drawn width so the arrow sits 2 pixels after the
        ' number and the change text 17 pixels after the arrow; a three-digit score pushes both
        ' further right than a one-digit score.
        scoreWidth = Me.IO_AddTextAndReturnWidth(xWordScore.ToString, startX + 278, startY + 221 + 40, 240, IO_ColNr.Black, IO_FontNr.RegularBigger)
        valueChange = i1 - prevTurnValue
        If game.Data.Round = 1 Then
            valueChange = 0
        End If
        ' The five arrow pictures are fetched once here and reused by every later row, so this
        ' block must stay ahead of the Virtus, Apparatchik, Oligarch, Tyrant, support, level and
        ' table rows.
        i_decrease = game.Data.FindEventPic("", 9, "SE_Present")
        i_increase = game.Data.FindEventPic("", 8, "SE_Present")
        i_apparatchikDecrease = game.Data.FindEventPic("", 124, "SE_Present")
        i_apparatchikIncrease = game.Data.FindEventPic("", 123, "SE_Present")
        i_noChange = game.Data.FindEventPic("", 11, "SE_Present")
        If valueChange < 0 Then
            i_result = i_decrease
        ElseIf valueChange > 0 Then
            i_result = i_increase
        Else
            i_result = i_noChange
        End If
        Call Me.IO_AddEventPic(startX + 278 + scoreWidth + 2, startY + 221 + 11 + 40, 15, 15, i_result, "", -1)
        If valueChange <> 0 Then
            Call Me.IO_AddText(Math.Abs(valueChange).ToString, startX + 278 + scoreWidth + 2 + 17, startY + 221 + 7 + 40, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        End If

        ' Virtus row, drawn only with politics enabled; Virtus is stored in tenths of a percent,
        ' so a stored 653 shows as 65.3.
        If game.EventRelatedObj.Helper_PolticsEnabled() = True Then
            Dim xVirtus As Integer
            i1 = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, "virtus", 2)))
            prevTurnValue = CInt(Val(game.Data.StringListObj(regimePrevListId).GetData2(0, playerRegimeId, 1, "virtus", 2)))
            input = "VIRTUS" & vbCrLf & "SCORE"
            reasonText = ""
            ' Collects the budget-list entries for this regime whose type column is 5, each text
            ' as a bullet; rows 0 through Length are scanned.
            For n1 = 0 To game.Data.StringListObj(budgetListId).Length
                If CInt(Val(game.Data.StringListObj(budgetListId).Data(n1, 0))) = playerRegimeId AndAlso CInt(Val(game.Data.StringListObj(budgetListId).Data(n1, 1))) = 5 Then
                    ' reasonText is empty before the first match, so the first bullet gets no
                    ' break and each later one starts on a new line.
                    If reasonText.Length > 1 Then
                        reasonText &= vbCrLf
                    End If
                    reasonText &= "• " & game.Data.StringListObj(budgetListId).Data(n1, 2)
                End If
            Next n1
            ' The heading is added only when at least one rule was found; the general Virtus
            ' description is then put in front in either case.
            If reasonText <> "" Then
                reasonText = "Virtus score has been modified by the following rules: " & vbCrLf & reasonText
            End If

            reasonText = "Virtus % represents the intangible life force of a culture, the faith of your people in each other, their virtue and their readiness to sacrifice themselves for the common good." & vbCrLf & vbCrLf & reasonText
            ' The strip is placed at startY + 305 before startY moves, so its 40-pixel band lines
            ' up with the row text drawn after the 45-pixel shift, and it carries reasonText.
            Call Me.IO_AddTemporaryPicRect(New Rectangle(0, 260, 400, 40), startX - 10, startY + 305, 400, 40, "shadow/random/tabular6.png", Color.White, 0, reasonText, -1, "", 0)

            ' Each optional row moves startY down 45; bottomY2 later records the total, so the
            ' Momentum heading and budget table start below however many of these rows were drawn.
            startY += 45
            Call Me.IO_AddText(input, startX + 10, startY + 226 + 40, 240, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            xVirtus = i1
            ' Bands apply to the stored tenths value: below 200 Very Bad, below 400 Bad, below 600
            ' Medium, below 800 Okay, else Good; a stored 653 shows Okay.
            If xVirtus < 200 Then
                input = "Very Bad"
            ElseIf xVirtus < 400 Then
                input = "Bad"
            ElseIf xVirtus < 600 Then
                input = "Medium"
            ElseIf xVirtus < 800 Then
                input = "Okay"
            Else
                input = "Good"
            End If
            Call Me.IO_AddText(input, startX + 110, startY + 221 + 40, 240, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

            scoreWidth = Me.IO_AddTextAndReturnWidth(Math.Round(xVirtus / 10, 1).ToString, startX + 278, startY + 221 + 40, 240, IO_ColNr.Black, IO_FontNr.RegularBigger)
            valueChange = i1 - prevTurnValue
            If game.Data.Round = 1 Then
                valueChange = 0
            End If
            If valueChange < 0 Then
                i_result = i_decrease
            ElseIf valueChange > 0 Then
                i_result = i_increase
            Else
                i_result = i_noChange
            End If
            Call Me.IO_AddEventPic(startX + 278 + scoreWidth + 2, startY + 221 + 11 + 40, 15, 15, i_result, "", -1)
            If valueChange <> 0 Then
                ' Changes beyond 99 tenths are shown rounded to a whole number, smaller ones with
                ' one decimal: 150 shows "15", -37 shows "3.7". Math.Round rounds halves to even,
                ' so a change of 125 shows "12".
                If valueChange > 99 Or valueChange < -99 Then
                    Call Me.IO_AddText(Math.Round(Math.Abs(valueChange / 10), 0).ToString, startX + 278 + scoreWidth + 2 + 17, startY + 221 + 7 + 40, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                Else
                    Call Me.IO_AddText(Math.Round(Math.Abs(valueChange) / 10, 1).ToString, startX + 278 + scoreWidth + 2 + 17, startY + 221 + 7 + 40, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                End If
            End If
        End If

        If game.EventRelatedObj.Helper_PolticsEnabled() = True Then
            input = "APPARATCHIK" & vbCrLf & "SCORE"
            Dim xScore As Integer
            ' The Apparatchik score is also stored in tenths of a percent.
            i1 = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, "apparatchik", 2)))
            prevTurnValue = CInt(Val(game.Data.StringListObj(regimePrevListId).GetData2(0, playerRegimeId, 1, "apparatchik", 2)))
            xScore = i1

            reasonText = ""
            ' Same collection as for Virtus but with type 6; the rule list goes into text4 so it
            ' can follow the description instead of preceding it.
            For n1 = 0 To game.Data.StringListObj(budgetListId).Length
                If CInt(Val(game.Data.StringListObj(budgetListId).Data(n1, 0))) = playerRegimeId AndAlso CInt(Val(game.Data.StringListObj(budgetListId).Data(n1, 1))) = 6 Then
                    If reasonText.Length > 1 Then
                        reasonText &= vbCrLf
                    End If
                    reasonText &= "• " & game.Data.StringListObj(budgetListId).Data(n1, 2)
                End If
            Next n1
            text4 = ""
            If reasonText <> "" Then
                text4 = "Apparatchik Score has been modified by the following rules: " & vbCrLf & reasonText
            End If

            reasonText = "Apparatchik Score represents the percentage of your workers that have managed to bureaucratically entrench themselves. These Apparatchiks take 10 times the salary of a regular worker. "
            Dim xapp As Integer
            ' Apparatchiks earn ten times a worker's salary, so each percent of them adds nine
            ' percent to the wage bill; xScore / 10 is the percent and 900 / 100 is that factor of
            ' 9. A stored 125 gives 12.5 × 9 = 112.5, rounded up by Ceiling to 113%.
            xapp = CInt(Math.Ceiling(((xScore / 10)) * 900 / 100))
            reasonText = reasonText & "That means with current Apparatchik Score you pay " & xapp.ToString & "% more salary to Workers than you would have paid at 0 Apparatchik Score."

            ' The rule list is appended after a blank line only when it holds more than one
            ' character.
            If text4.Length > 1 Then
                reasonText &= vbCrLf & vbCrLf & text4
            End If
            Call Me.IO_AddTemporaryPicRect(New Rectangle(0, 260, 400, 40), startX - 10, startY + 305, 400, 40, "shadow/random/tabular6.png", Color.White, 0, reasonText, -1, "", 0)

            startY += 45
            Call Me.IO_AddText(input, startX + 10, startY + 226 + 40, 240, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            ' Thresholds apply to the stored tenths value: 400 (40.0%) and up is Extreme, 50 to 99
            ' Low-Medium, 26 to 49 Quite Low, 1 to 25 Very Low, and 0 or below Zero.
            If xScore >= 400 Then
                input = "Extreme"
            ElseIf xScore >= 300 Then
                input = "Very high"
            ElseIf xScore >= 200 Then
                input = "High"
            ElseIf xScore >= 100 Then
                input = "Medium"
            ElseIf xScore >= 50 Then
                input = "Low-Medium"
            ElseIf xScore > 25 Then
                input = "Quite Low"
            ElseIf xScore > 0 Then
                input = "Very Low"
            Else
                input = "Zero"
            End If
            Call Me.IO_AddText(input, startX + 110, startY + 221 + 40, 240, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            scoreWidth = Me.IO_AddTextAndReturnWidth(Math.Round(xScore / 10, 1).ToString, startX + 278, startY + 221 + 40, 240, IO_ColNr.Black, IO_FontNr.RegularBigger)
            valueChange = i1 - prevTurnValue
            If game.Data.Round = 1 Then
                valueChange = 0
            End If
            If valueChange < 0 Then
                i_result = i_apparatchikDecrease
                ' For scenarios whose Designer number, read with Val, is 238 or less, the generic
                ' arrows replace the apparatchik-specific pictures fetched earlier.
                If CInt(Val(game.Data.Designer)) <= 238 Then
                    i_result = i_decrease
                End If
            ElseIf valueChange > 0 Then
                i_result = i_apparatchikIncrease
                If CInt(Val(game.Data.Designer)) <= 238 Then
                    i_result = i_increase
                End If
            Else
                i_result = i_noChange
            End If
            Call Me.IO_AddEventPic(startX + 278 + scoreWidth + 2, startY + 221 + 11 + 40, 15, 15, i_result, "", -1)
            If valueChange <> 0 Then
                If valueChange > 99 Or valueChange < -99 Then
                    Call Me.IO_AddText(Math.Round(Math.Abs(valueChange / 10), 0).ToString, startX + 278 + scoreWidth + 2 + 17, startY + 221 + 7 + 40, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                Else
                    Call Me.IO_AddText(Math.Round(Math.Abs(valueChange) / 10, 1).ToString, startX + 278 + scoreWidth + 2 + 17, startY + 221 + 7 + 40, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                End If
            End If
        End If

        Dim i_system As Integer
        ' The political system number, its level and its round counter are read once here; the
        ' system decides the Oligarch and Tyrant rows, the note in the second column and the
        ' eighth Momentum row.
        i_system = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, "currentSystem", 2)))
        Dim i_sysLev As Integer
        Dim i_sysRounds As Integer
        i_sysLev = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, "currentSystemLevel", 2)))
        i_sysRounds = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, "currentSystemRounds", 2)))

        Dim diffY As Integer = 0
        ' The Oligarch row appears only for systems 4 and 5 with politics enabled, the Tyrant row
        ' below only for 7 and 8, so at most one of the two is drawn.
        If game.EventRelatedObj.Helper_PolticsEnabled() = True And ((i_system = 4) Or (i_system = 5)) Then
            diffY = 45
            i1 = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, "oligarchyScore", 2)))
            prevTurnValue = CInt(Val(game.Data.StringListObj(regimePrevListId).GetData2(0, playerRegimeId, 1, "oligarchyScore", 2)))

            input = "OLIGARCH" & vbCrLf & "SCORE"
            reasonText = ""
            text4 = ""
            reasonText = "Oligarch Score represents the percentage of your Leaders that has the Oligarch Leader Feat. "
            Call Me.IO_AddTemporaryPicRect(New Rectangle(0, 260, 400, 40), startX - 10, startY + 305, 400, 40, "shadow/random/tabular6.png", Color.White, 0, reasonText, -1, "", 0)

            startY += 45
            Call Me.IO_AddText(input, startX + 10, startY + 226 + 40, 240, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            ' The Oligarch score is a plain percent, not tenths, and is printed as is; bands are
            ' Zero at 0 or below, Very Low 1 to 3, Quite Low 4 to 5, Low-Medium 6 to 13, Medium 14
            ' to 19, High 20 to 32, Very high 33 to 49, Extreme from 50.
            If i1 >= 50 Then
                input = "Extreme"
            ElseIf i1 >= 33 Then
                input = "Very high"
            ElseIf i1 >= 20 Then
                input = "High"
            ElseIf i1 >= 14 Then
                input = "Medium"
            ElseIf i1 >= 6 Then
                input = "Low-Medium"
            ElseIf i1 > 3 Then
                input = "Quite Low"
            ElseIf i1 > 0 Then
                input = "Very Low"
            Else
                input = "Zero"
            End If
            Call Me.IO_AddText(input, startX + 110, startY + 221 + 40, 240, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

            scoreWidth = Me.IO_AddTextAndReturnWidth(i1.ToString, startX + 278, startY + 221 + 40, 240, IO_ColNr.Black, IO_FontNr.RegularBigger)
            valueChange = i1 - prevTurnValue
            If game.Data.Round = 1 Then
                valueChange = 0
            End If
            If valueChange < 0 Then
                i_result = i_decrease
            ElseIf valueChange > 0 Then
                i_result = i_increase
            Else
                i_result = i_noChange
            End If

            Call Me.IO_AddEventPic(startX + 278 + scoreWidth + 2, startY + 221 + 11 + 40, 15, 15, i_result, "", -1)
            If valueChange <> 0 Then
                ' Unlike the other rows, the change is printed with its sign, so a fall of 3 reads
                ' "-3" beside the down arrow.
                Call Me.IO_AddText(valueChange.ToString, startX + 278 + scoreWidth + 2 + 17, startY + 221 + 7 + 40, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            End If
        End If

        If game.EventRelatedObj.Helper_PolticsEnabled() = True And ((i_system = 7) Or (i_system = 8)) Then
            diffY = 45
            ' The Tyrant row repeats the Oligarch layout, bands and signed change, with
            ' tyrannyScore as its value.
            i1 = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, "tyrannyScore", 2)))
            prevTurnValue = CInt(Val(game.Data.StringListObj(regimePrevListId).GetData2(0, playerRegimeId, 1, "tyrannyScore", 2)))

            input = "TYRANT" & vbCrLf & "SCORE"
            reasonText = ""
            text4 = ""
            reasonText = "Tyrant Score represents the percentage of your Leaders that has the Tyrant or Sadist Leader Feat. "
            Call Me.IO_AddTemporaryPicRect(New Rectangle(0, 260, 400, 40), startX - 10, startY + 305, 400, 40, "shadow/random/tabular6.png", Color.White, 0, reasonText, -1, "", 0)

            startY += 45
            Call Me.IO_AddText(input, startX + 10, startY + 226 + 40, 240, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            If i1 >= 50 Then
                input = "Extreme"
            ElseIf i1 >= 33 Then
                input = "Very high"
            ElseIf i1 >= 20 Then
                input = "High"
            ElseIf i1 >= 14 Then
                input = "Medium"
            ElseIf i1 >= 6 Then
                input = "Low-Medium"
            ElseIf i1 > 3 Then
                input = "Quite Low"
            ElseIf i1 > 0 Then
                input = "Very Low"
            Else
                input = "Zero"
            End If
            Call Me.IO_AddText(input, startX + 110, startY + 221 + 40, 240, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

            scoreWidth = Me.IO_AddTextAndReturnWidth(i1.ToString, startX + 278, startY + 221 + 40, 240, IO_ColNr.Black, IO_FontNr.RegularBigger)
            valueChange = i1 - prevTurnValue
            If game.Data.Round = 1 Then
                valueChange = 0
            End If
            If valueChange < 0 Then
                i_result = i_decrease
            ElseIf valueChange > 0 Then
                i_result = i_increase
            Else
                i_result = i_noChange
            End If

            Call Me.IO_AddEventPic(startX + 278 + scoreWidth + 2, startY + 221 + 11 + 40, 15, 15, i_result, "", -1)
            If valueChange <> 0 Then
                Call Me.IO_AddText(valueChange.ToString, startX + 278 + scoreWidth + 2 + 17, startY + 221 + 7 + 40, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            End If
        End If
        ' end of section
        Dim bottomY2 As Integer
        ' bottomY2 is startY after the optional Virtus, Apparatchik, Oligarch or Tyrant shifts: 70
        ' when none were drawn, plus 45 for each one that was.
        bottomY2 = startY

        startY = bottomY

        startX = 210
        startY = 120
        ' The four support blocks stack 40 pixels apart in a column at x 210, at y 120, 160, 200
        ' and 240, each with name, value, arrow and change; i9 and i3 still hold population
        ' support at this point.
        For i = 1 To 4
            supportValue = 0
            prevSupportValue = 0
            If i = 1 Then
                input = "Pop Support"
                supportValue = i9
                prevSupportValue = i3
            End If
            If i = 2 Then
                input = "Worker Support"
                supportValue = workerSupport
                prevSupportValue = prevWorkerSupport
            End If
            If i = 3 Then
                input = "Soldier Support"
                supportValue = soldierSupport
                prevSupportValue = prevSoldierSupport
            End If
            If i = 4 Then
                input = "Leader Support"
                supportValue = leaderSupport
                prevSupportValue = prevLeaderSupport
            End If

            Call Me.IO_AddText(input, startX, startY, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            ' The value sits 12 pixels below its name, the arrow 40 pixels right of the value and
            ' the size of the change 20 pixels past the arrow.
            Call Me.IO_AddText(supportValue.ToString, startX, startY + 12, 240, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            valueChange = supportValue - prevSupportValue
            If game.Data.Round = 1 Then
                valueChange = 0
            End If
            If valueChange < 0 Then
                i_result = i_decrease
            ElseIf valueChange > 0 Then
                i_result = i_increase
            Else
                i_result = i_noChange
            End If

            Call Me.IO_AddEventPic(startX + 40, startY + 11 + 13, 15, 15, i_result, "", -1)
            If valueChange <> 0 Then
                Call Me.IO_AddText(Math.Abs(valueChange).ToString, startX + 40 + 20, startY + 11 + 8, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            End If
            startY = startY + 40
        Next i

        ' start of part 2 (column2)
        startX = 430
        ' The second column starts above the origin because its elements add offsets of 84 or more
        ' to startY, so the first block lands near the top of the screen.
        startY = -25
        Dim secondColumnTopY As Integer
        secondColumnTopY = startY

        If game.EventRelatedObj.Helper_PolticsEnabled() = True Then
            Dim textColumn As String
            textColumn = "POLITICAL SYSTEM" & vbCrLf & vbCrLf
            Dim xVirtus As Integer
            Dim xText As String
            Dim xText2 As String
            xVirtus = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, "virtus", 2)))
            ' Helper_GetSystemName2 turns the system number into the name used both in the panel
            ' text and in large type beside the panel.
            xText = republicaObj.Helper_GetSystemName2(i_system)
            xText2 = "Level " & i_sysLev.ToString
            input = "POLITICAL" & vbCrLf & "SYSTEM"
            textColumn &= "Current System is '" & xText & "'." & vbCrLf
            textColumn &= "Current Level is '" & xText2 & "'" & vbCrLf

            Dim reqActiveRounds As Integer
            Dim x1f As Integer

            reqActiveRounds = 0
            ' Rounds needed for the next level grow by 6, 8, 10, 12 and 14: 4, 10, 18, 28, 40 and
            ' 54 for levels 0 to 5. At level 2 with 11 rounds in the system, 18 − 11 gives "7
            ' Rounds".
            If i_sysLev = 0 Then
                reqActiveRounds = 4
            End If
            If i_sysLev = 1 Then
                reqActiveRounds = 10
            End If
            If i_sysLev = 2 Then
                reqActiveRounds = 18
            End If
            If i_sysLev = 3 Then
                reqActiveRounds = 28
            End If
            If i_sysLev = 4 Then
                reqActiveRounds = 40
            End If
            If i_sysLev = 5 Then
                reqActiveRounds = 54
            End If
            x1f = reqActiveRounds - i_sysRounds
            ' Level 6 or higher is treated as the top, and no round count is shown.
            If i_sysLev >= 6 Then
                textColumn &= "You are at the highest System Level." & vbCrLf
            Else
                textColumn &= "Next Level will be reach in " & x1f.ToString & " Rounds." & vbCrLf
            End If

            Dim xTemp As Integer
            Dim xTemp2 As Integer
            Dim xTemp3 As Integer

            xTemp = Math.Max(i_sysRounds, 1)
            ' Pack interval by level: 12 at level 0, 10 at 1, 8 at 2, 6 at 3, and 5 from level 4
            ' up.
            xTemp2 = 12
            If i_sysLev = 1 Then
                xTemp2 = 10
            End If
            If i_sysLev = 2 Then
                xTemp2 = 8
            End If
            If i_sysLev = 3 Then
                xTemp2 = 6
            End If
            If i_sysLev >= 4 Then
                xTemp2 = 5
            End If
            xTemp3 = i_sysRounds Mod xTemp2
            xTemp = xTemp2 - xTemp3
            If game.Data.Round < 2 Then
                xTemp = 1
            End If

            Dim i_temp_wait As Integer
            i_temp_wait = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, "currentSystemPackWait", 2)))
            If i_temp_wait < 1 Then
                i_temp_wait = 1
            End If
            ' The rounds shown are the level's pack interval minus the stored pack wait, which is
            ' raised to at least 1, with a floor of 1: level 2 (interval 8) and a wait of 3 give 5
            ' rounds, while a wait of 10 still gives 1.
            xTemp = xTemp2 - i_temp_wait
            If xTemp < 1 Then xTemp = 1

            textColumn &= "Next Political Stratagem Pack in " & xTemp.ToString & " Rounds." & vbCrLf

            textColumn &= vbCrLf

            ' Systems fall into three triples: 1, 4 and 7 get the normal-state note, 2, 5 and 8
            ' the corrupted note, 3, 6 and 9 the radical note; any other number adds no note. For
            ' systems 1 and 2 the Virtus shown is the stored tenths value divided by 10.
            If i_system = 1 Or i_system = 4 Or i_system = 7 Then
                If i_system = 1 Then
                    textColumn &= "You are in a normal political system state." & vbCrLf & "Note that your current Virtus is " & Math.Round(xVirtus / 10, 1).ToString & ". When it drops below 65 your Political System will degrade to the corrupted version."
                End If
                If i_system = 4 Then
                    textColumn &= "If Oligarchy Score goes above 12 then your Political System will degrade to the corrupted version."
                End If
                If i_system = 7 Then
                    textColumn &= "If Tyranny Score goes above 12 then your Political System will degrade to the corrupted version."
                End If
            ElseIf i_system = 2 Or i_system = 5 Or i_system = 8 Then
                If i_system = 2 Then
                    textColumn &= "You are in a corrupted political system state." & vbCrLf & "Note that your current Virtus is " & Math.Round(xVirtus / 10, 1).ToString & ". When it rises above 75 your Political System will upgrade to the normal 'healthy' version."
                End If
                If i_system = 5 Then
                    textColumn &= "If Oligarchy Score goes below 8 then your Political System will upgrade to the normal 'healthy' version."
                End If
                If i_system = 8 Then
                    textColumn &= "If Tyranny Score goes below 8 then your Political System will upgrade to the normal 'healthy' version."
                End If
            ElseIf i_system = 3 Or i_system = 6 Or i_system = 9 Then
                textColumn &= "Your are in a radical political system. Take care as level increases will make the system even more radical."
            End If

            ' Two pieces of tabular6.png are placed side by side, 200 wide at startX + 33 and 128
            ' wide at startX + 233, forming one 328-wide panel; both carry textColumn so the same
            ' text belongs to the whole panel.
            Call Me.IO_AddTemporaryPicRect(New Rectangle(0, 260, 200, 40), startX + 33, startY + 97, 200, 40, "shadow/random/tabular6.png", Color.White, 0, textColumn, -1, "", 0)
            Call Me.IO_AddTemporaryPicRect(New Rectangle(149, 260, 128, 40), startX + 33 + 200, startY + 97, 128, 40, "shadow/random/tabular6.png", Color.White, 0, textColumn, -1, "", 0)
            Call Me.IO_AddText(input, startX + 33 + 20, startY + 102, 120, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            Call Me.IO_AddText(xText, startX + 33 + 117, startY + 92, 200, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            Call Me.IO_AddText(xText2, startX + 33 + 117, startY + 113, 200, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            ' The political system panel pushes the Tech, Admin and Civilisation rows down 56
            ' pixels; without politics they start 56 pixels higher.
            startY = startY + 56
        End If

        i1 = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, "techLevel", 2)))
        prevTurnValue = CInt(Val(game.Data.StringListObj(regimePrevListId).GetData2(0, playerRegimeId, 1, "techLevel", 2)))
        ' The fraction is read in hundredths of a level and capped at 99; values below 10 get a
        ' leading zero, so 7 shows as ".07", placed after the whole number using its returned
        ' width.
        i9 = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, "techLevelFraction", 2)))
        i3 = CInt(Val(game.Data.StringListObj(regimePrevListId).GetData2(0, playerRegimeId, 1, "techLevelFraction", 2)))
        Dim xTextWidth As Integer
        xTextWidth = Me.IO_AddTextAndReturnWidth(i1.ToString, startX + 45, startY + 100, 240, IO_ColNr.Black, IO_FontNr.SmallerHeader)
        If i9 > 99 Then
            i9 = 99
        End If
        If i9 < 10 Then
            Call Me.IO_AddText("." & "0" & i9.ToString, startX + xTextWidth + 38, startY + 110, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        End If
        If i9 >= 10 Then
            Call Me.IO_AddText("." & i9.ToString, startX + xTextWidth + 38, startY + 110, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        End If
        Call Me.IO_AddText("Tech Level", startX + 45, startY + 84, 240, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

        ' The change is measured in hundredths so whole and fractional parts combine: 3.07 now and
        ' 2.95 before give 300 − 200 + 7 − 95 = 12, which Helper_AddDeltaTextAndGraphic then
        ' draws.
        valueChange = i1 * 100 - prevTurnValue * 100 + i9 - i3
        If game.Data.Round = 1 Then
            valueChange = 0
        End If
        If valueChange < 0 Then
            i_result = i_decrease
        ElseIf valueChange > 0 Then
            i_result = i_increase
        Else
            i_result = i_noChange
        End If

        Dim xTemp5 As Integer
        ' Bar width is 40 pixels per level, capped at level 6: level 3 gives 120 pixels, level 8
        ' gives 240.
        xTemp5 = CInt(400 * Math.Min(6, i1) / 10)
        Call Me.IO_AddTemporaryPic(startX + 80, startY + 110, xTemp5, 25, "shadow/random/whiteblock2.png", Color.White, 0)

        Call Me.Helper_AddDeltaTextAndGraphic(startX + 95, startY + 115, valueChange, "", False)

        text4 = "Tech Level is the square root of the number of Techs you have researched."
        Call Me.IO_AddEventPic(startX, startY + 84, 330, 44, -1, text4, -1)

        ' Each level row sits 45 pixels below the previous one.
        startY = startY + 45

        ' Admin Level repeats the Tech Level pattern with adminLevel and adminLevelFraction,
        ' including the cap at 99, the leading zero and the bar capped at level 6.
        i1 = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, "adminLevel", 2)))
        prevTurnValue = CInt(Val(game.Data.StringListObj(regimePrevListId).GetData2(0, playerRegimeId, 1, "adminLevel", 2)))
        i9 = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, "adminLevelFraction", 2)))
        i3 = CInt(Val(game.Data.StringListObj(regimePrevListId).GetData2(0, playerRegimeId, 1, "adminLevelFraction", 2)))
        xTextWidth = Me.IO_AddTextAndReturnWidth(i1.ToString, startX + 45, startY + 100, 240, IO_ColNr.Black, IO_FontNr.SmallerHeader)
        If i9 > 99 Then
            i9 = 99
        End If
        If i9 < 10 Then
            Call Me.IO_AddText("." & "0" & i9.ToString, startX + xTextWidth + 38, startY + 110, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        End If
        If i9 >= 10 Then
            Call Me.IO_AddText("." & i9.ToString, startX + xTextWidth + 38, startY + 110, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        End If
        Call Me.IO_AddText("Admin Level", startX + 45, startY + 84, 240, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

        valueChange = i1 * 100 - prevTurnValue * 100 + i9 - i3
        If game.Data.Round = 1 Then
            valueChange = 0
        End If
        If valueChange < 0 Then
            i_result = i_decrease
        ElseIf valueChange > 0 Then
            i_result = i_increase
        Else
            i_result = i_noChange
        End If

        xTemp5 = CInt(400 * Math.Min(6, i1) / 10)
        Call Me.IO_AddTemporaryPic(startX + 80, startY + 110, xTemp5, 25, "shadow/random/whiteblock2.png", Color.White, 0)
        Call Me.Helper_AddDeltaTextAndGraphic(startX + 95, startY + 115, valueChange, "", False)

        text4 = "Admin Level is the double square root of your BP increased with the square root of the number of Organisations you have."
        Call Me.IO_AddEventPic(startX, startY + 84, 330, 44, -1, text4, -1)

        startY = startY + 45

        ' Civilisation Level repeats the same pattern with cultureLevel and cultureLevelFraction.
        i1 = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, "cultureLevel", 2)))
        prevTurnValue = CInt(Val(game.Data.StringListObj(regimePrevListId).GetData2(0, playerRegimeId, 1, "cultureLevel", 2)))
        i9 = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, "cultureLevelFraction", 2)))
        i3 = CInt(Val(game.Data.StringListObj(regimePrevListId).GetData2(0, playerRegimeId, 1, "cultureLevelFraction", 2)))
        xTextWidth = Me.IO_AddTextAndReturnWidth(i1.ToString, startX + 45, startY + 100, 240, IO_ColNr.Black, IO_FontNr.SmallerHeader)
        If i9 > 99 Then
            i9 = 99
        End If
        If i9 < 10 Then
            Call Me.IO_AddText("." & "0" & i9.ToString, startX + xTextWidth + 38, startY + 110, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        End If
        If i9 >= 10 Then
            Call Me.IO_AddText("." & i9.ToString, startX + xTextWidth + 38, startY + 110, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        End If
        Call Me.IO_AddText("Civilisation Level", startX + 45, startY + 84, 240, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

        valueChange = i1 * 100 - prevTurnValue * 100 + i9 - i3
        If game.Data.Round = 1 Then
            valueChange = 0
        End If
        If valueChange < 0 Then
            i_result = i_decrease
        ElseIf valueChange > 0 Then
            i_result = i_increase
        Else
            i_result = i_noChange
        End If

        xTemp5 = CInt(400 * Math.Min(6, i1) / 10)
        Call Me.IO_AddTemporaryPic(startX + 80, startY + 110, xTemp5, 25, "shadow/random/whiteblock2.png", Color.White, 0)
        Call Me.Helper_AddDeltaTextAndGraphic(startX + 95, startY + 115, valueChange, "", False)
        text4 = "Civilisation Level is the square root of your average Regular Zone Civilisation Levels and diminished with 1."
        Call Me.IO_AddEventPic(startX, startY + 84, 330, 44, -1, text4, -1)

        ' second section
        startX = 470
        ' A seven-row table of budget figures on the right, starting at y 205 and moved 60 pixels
        ' lower when politics is enabled so it clears the system panel.
        startY = 205

        If game.EventRelatedObj.Helper_PolticsEnabled() = True Then
            startY = startY + 60
        End If

        ' The 208-pixel background fits the seven 28-pixel rows (196 pixels).
        Call Me.IO_AddTemporaryPic(startX, startY, 330, 208, "shadow/random/tabular9b.png", Color.White, 0)

        ' Each pass sets the row label, the regimeListId key in ss1 and the default text in text4;
        ' the shared code after the Ifs then reads and draws the row.
        For i = 1 To 7
            If i = 1 Then
                input = "Next turn BP's"
                ss1 = "bp"
                ' The default text for the first two rows comes from the budget-list entry for
                ' this regime with type 4 or 3 respectively.
                text4 = game.Data.StringListObj(budgetListId).GetData2(0, playerRegimeId.ToString, 1, 4, 2)
            End If

            If i = 2 Then
                input = "New PP's"
                ss1 = "ppGain"
                text4 = game.Data.StringListObj(budgetListId).GetData2(0, playerRegimeId.ToString, 1, 3, 2)
            End If

            If i = 3 Then
                input = "Start turn Credits"
                ss1 = "startCredits"
                text4 = "Credits in treasury at start of your turn. And the difference compared to your previous end of turn."
            End If

            If i = 4 Then
                input = "Prestige Damage"
                ss1 = "prestigeDamage"
                text4 = "The percentage of prestige Damage you currently have. "
            End If

            If i = 5 Then
                input = "Income Tax %"
                ss1 = "incomeTax"
                text4 = "The percentage of tax you are levying on the Population. "
            End If

            If i = 6 Then
                input = "Sales Tax %"
                ss1 = "salesTax"
                text4 = "The percentage of tax your are levying on the Traders. "
            End If

            If i = 7 Then
                input = "Customize Pts"
                ss1 = "oobCustomPoints"
                text4 = "The number of customize points (to customize your Formation Types) you have available. "
            End If

            ' With politics enabled, the first three rows append every budget entry of type 31, 32
            ' or 33 to their default text after a blank line; the other rows keep their default
            ' text.
            If game.EventRelatedObj.Helper_PolticsEnabled() = True Then
                If i = 1 Or i = 2 Or i = 3 Then
                    i1 = 31
                    If i = 2 Then
                        i1 = 32
                    End If
                    If i = 3 Then
                        i1 = 33
                    End If
                    ss3 = ""
                    For n6 = 0 To game.Data.StringListObj(budgetListId).Length
                        If CInt(Val(game.Data.StringListObj(budgetListId).Data(n6, 0))) = playerRegimeId AndAlso CInt(Val(game.Data.StringListObj(budgetListId).Data(n6, 1))) = i1 Then
                            If ss3.Length > 1 Then
                                ss3 &= vbCrLf
                            End If
                            ss3 &= game.Data.StringListObj(budgetListId).Data(n6, 2)
                        End If
                    Next n6
                    If ss3.Length > 1 Then
                        If text4.Length > 0 Then
                            text4 &= vbCrLf & vbCrLf
                        End If
                        text4 &= ss3
                    End If
                End If
            Else
                ' Without politics every row's text is cleared and only the first row gets text,
                ' from entries of type 4 or 31 for this regime, so rows 2 to 7 carry an empty
                ' text.
                text4 = ""
                If i = 1 Then
                    ss2 = ""
                    For n6 = 0 To game.Data.StringListObj(budgetListId).Length
                        If CInt(Val(game.Data.StringListObj(budgetListId).Data(n6, 0))) = playerRegimeId AndAlso (CInt(Val(game.Data.StringListObj(budgetListId).Data(n6, 1))) = 4 Or CInt(Val(game.Data.StringListObj(budgetListId).Data(n6, 1))) = 31) Then
                            If ss2.Length > 1 Then
                                ss2 &= vbCrLf
                            End If
                            ss2 &= game.Data.StringListObj(budgetListId).Data(n6, 2)
                        End If
                    Next n6
                    If ss2.Length > 1 Then
                        If text4.Length > 0 Then
                            text4 &= vbCrLf & vbCrLf
                        End If
                        text4 &= ss2
                    End If
                End If
            End If

            Call Me.IO_AddEventPic(startX, startY, 330, 35, -1, text4, -1)

            i1 = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, ss1, 2)))
            ss2 = ss1
            ' Start-turn credits are compared with the previous turn's "credits" value rather than
            ' "startCredits", giving the change since the end of the last turn, as the row text
            ' says.
            If i = 3 Then
                ss2 = "credits"
            End If
            prevTurnValue = CInt(Val(game.Data.StringListObj(regimePrevListId).GetData2(0, playerRegimeId, 1, ss2, 2)))

            Call Me.IO_AddText(input, startX + 15, startY + 9, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            ' The value sits at startX + 197, 6 pixels above the label; the arrow and change
            ' follow its returned width as in the left column.
            scoreWidth = Me.IO_AddTextAndReturnWidth(i1.ToString, startX + 182 + 15, startY - 6 + 9, 240, IO_ColNr.Black, IO_FontNr.RegularBigger)

            valueChange = i1 - prevTurnValue
            If game.Data.Round = 1 Then
                valueChange = 0
            End If
            If valueChange < 0 Then
                i_result = i_decrease
            ElseIf valueChange > 0 Then
                i_result = i_increase
            Else
                i_result = i_noChange
            End If
            Call Me.IO_AddEventPic(startX + 182 + scoreWidth + 15, startY + 6 + 9, 15, 15, i_result, "", -1)
            If valueChange <> 0 Then
                Call Me.IO_AddText(Math.Abs(valueChange).ToString, startX + 182 + scoreWidth + 30, startY + 1 + 9, 80, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            End If
            ' Rows are 28 pixels apart.
            startY = startY + 28

        Next i

        ' A nine-row table below the budget figures, drawn only with politics enabled.
        If Me.Helper_PolticsEnabled() = True Then
            startX = 470
            startY = startY + 30
            Call Me.IO_AddText("Revolutionary Indicators", startX + 5, startY, 240, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            startY = startY + 25
            ' The 298-pixel background covers the nine 28-pixel rows (252 pixels).
            Call Me.IO_AddTemporaryPic(startX, startY, 330, 298, "shadow/politics/tabular9c.png", Color.White, 0)

            For i = 1 To 9
                If i = 1 Then
                    input = "Palace Rev, BDL"
                    ss1 = "palaceBDL"
                    text4 = "Bureacratic Decline Level. Based on loss of total BP or apparatchik jobs, strongly increased by low Virtus. If >1000 then chance for Palace Revolution."
                End If
                If i = 2 Then
                    input = "Coup, OPL"
                    ss1 = "coupOPL"
                    text4 = "Outside Pressure Level. Based on loss of troops, territory and VP. If OPL>1000 and MCP>50 then chance for Military Coup."
                End If

                If i = 3 Then
                    input = "Coup, Leader MCP"
                    ss1 = "coupMCP"
                    text4 = "Military Coup Potential. Based on Leaders willingness to commit to a Military Coup. If OPL>1000 and MCP>50 then chance for Military Coup."
                End If
                If i = 4 Then
                    input = "Uprising, PDL"
                    ss1 = "uprisingPDL"
                    text4 = "Private Decline Level. Based on declining Population levels, wages and Culture Scores. If PDL>1000 and PCS>5 to 20 then chance for Uprising. "
                End If

                If i = 5 Then
                    input = "Uprising, Leader PCS"
                    ss1 = "uprisingPCS"
                    text4 = "Popular Complicity Score. Based on the number of Leaders that would symphatize with a Popular Uprising. If PDL>1000 and PCS>5 to 20 then chance for Uprising. "
                End If

                If i = 6 Then
                    input = "Military Coup %"
                    ss1 = "coupChance"
                    text4 = "What is the current chance for a Military Coup to occur?"
                End If

                If i = 7 Then
                    input = "Palace Revolution %"
                    ss1 = "palaceChance"
                    text4 = "What is the current chance for a Palace Revolution to occur?"
                End If

                If i = 8 Then
                    input = "Popular Uprising %"
                    ss1 = "uprisingChance"
                    text4 = "What is the current chance for a Popular Uprising to occur?"
                End If

                If i = 9 Then
                    input = "Dynastic Revolt %"
                    ss1 = "dynasticChance"
                    text4 = "What is the current chance for a Dynastic Revolt to occur?"
                End If

                ss1a = ""
                For n6 = 0 To game.Data.StringListObj(budgetListId).Length
                    ' Extra reasons come from budget entries typed i + 40, so 41 to 49 for the
                    ' nine rows, each as a bullet added after a blank line.
                    If CInt(Val(game.Data.StringListObj(budgetListId).Data(n6, 0))) = playerRegimeId AndAlso CInt(Val(game.Data.StringListObj(budgetListId).Data(n6, 1))) = (i + 40) Then
                        If ss1a.Length > 1 Then
                            ss1a &= vbCrLf
                        End If
                        ss1a &= "• " & game.Data.StringListObj(budgetListId).Data(n6, 2)
                    End If
                Next n6
                If ss1a.Length > 1 Then
                    If text4.Length > 0 Then
                        text4 &= vbCrLf & vbCrLf
                    End If
                    text4 &= ss1a
                End If

                ' The text area covers the 330 by 35 row before its label and value are drawn on
                ' it.
                Call Me.IO_AddEventPic(startX, startY, 330, 35, -1, text4, -1)

                ' Indicator values are shown as read, without the tenths scaling used for Virtus.
                i1 = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, ss1, 2)))
                ss2 = ss1
                prevTurnValue = CInt(Val(game.Data.StringListObj(regimePrevListId).GetData2(0, playerRegimeId, 1, ss2, 2)))

                Call Me.IO_AddText(input, startX + 15, startY + 9, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                scoreWidth = Me.IO_AddTextAndReturnWidth(i1.ToString, startX + 182 + 15, startY - 6 + 9, 240, IO_ColNr.Black, IO_FontNr.RegularBigger)

                valueChange = i1 - prevTurnValue
                If game.Data.Round = 1 Then
                    valueChange = 0
                End If
                If valueChange < 0 Then
                    i_result = i_decrease
                ElseIf valueChange > 0 Then
                    i_result = i_increase
                Else
                    i_result = i_noChange
                End If
                Call Me.IO_AddEventPic(startX + 182 + scoreWidth + 15, startY + 6 + 9, 15, 15, i_result, "", -1)
                If valueChange <> 0 Then
                    Call Me.IO_AddText(Math.Abs(valueChange).ToString, startX + 182 + scoreWidth + 30, startY + 1 + 9, 80, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                End If
                startY = startY + 28

            Next i

            ' now column 1 again
            startX = 0
            ' Momentum goes under the left column: bottomY2 + 266 is where the last optional score
            ' row's text was placed, plus 45 for one more row; with no optional rows that is y
            ' 381.
            startY = bottomY2 + 226 + 40 + 45

            Call Me.IO_AddText("Momentum", startX + 5, startY, 240, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)

            startY += 25

            Call Me.IO_AddTemporaryPic(startX, startY, 330, 298, "shadow/politics/tabular9c.png", Color.White, 0)

            Dim divider As Integer
            ' Eight rows; the eighth depends on the system: Inequality for 1 and 2, Technocracy
            ' for 4 and 5, Violency for 7 and 8, and none otherwise, because input is emptied and
            ' the drawing block is skipped without moving startY.
            For i = 1 To 8
                If i = 1 Then
                    input = "Morality Momentum"
                    ss1 = "moralityMomentum"
                    text4 = "Is your Morality Score in the last 10 rounds going up, compared the period just before that? or down? If up you will gain Virtus from your Momentum." & vbCrLf & vbCrLf & "You need MIND Profile at least above 40 to get Virtus from this Momentum type." & vbCrLf
                End If
                If i = 2 Then
                    input = "Wellbeing Momentum"
                    ss1 = "wellbeingMomentum"
                    text4 = "Is your Wellbeing Score in the last 10 rounds going up, compared the period just before that? or down? If up you will gain Virtus from your Momentum." & vbCrLf & vbCrLf & "You need HEART Profile at least above 40 to get Virtus from this Momentum type." & vbCrLf
                End If
                If i = 3 Then
                    input = "Ascendency Momentum"
                    ss1 = "ascendencyMomentum"
                    text4 = "Is your Ascendency Score in the last 10 rounds going up, compared the period just before that? or down? If up you will gain Virtus from your Momentum." & vbCrLf & vbCrLf & "You need FIST Profile at least above 40 to get Virtus from this Momentum type." & vbCrLf
                End If

                If i = 4 Then
                    input = "Morality Score"
                    ss1 = "moralityScore"
                    text4 = "Your current Morality Score. It is based on relations with neighbouring Regimes, morality Decisions and low military losses."
                End If
                If i = 5 Then
                    input = "Wellbeing Score"
                    ss1 = "wellbeingScore"
                    text4 = "Your current Wellbeing Score. It is based on luxury consumption, Happiness and QOL Points."
                End If
                If i = 6 Then
                    input = "Ascendency Score"
                    ss1 = "ascendencyScore"
                    text4 = "Your current Ascendency Score. It is based on your territory size, kills and the relative size of your military."
                End If
                If i = 7 Then
                    input = "Morality Decisions"
                    ss1 = "morality"
                    text4 = "Your current morality based on Morality Decisions you made. Influences Morality Score."
                End If

                If i_system >= 1 And i_system <= 2 Then
                    If i = 8 Then
                        input = "Inequality Score"
                        ss1 = "inequalityScore"
                        text4 = "This Imperfection causes a % of weight allocated for the Democracy Stratagem Pack to switch to the Spoiled Democracy Stratagem Pack. Also allows getting Regime Feat Stratagems."
                    End If
                ElseIf i_system >= 4 And i_system <= 5 Then
                    If i = 8 Then
                        input = "Technocracy Score"
                        ss1 = "technocracyScore"
                        text4 = "This Imperfection causes a % of weight allocated for the Meritocracy Stratagem Pack to switch to the Oligarchy Stratagem Pack. Also allows getting Regime Feat Stratagems."
                    End If
                ElseIf i_system >= 7 And i_system <= 8 Then
                    If i = 8 Then
                        input = "Violency Score"
                        ss1 = "violencyScore"
                        text4 = "This Imperfection causes a % of weight allocated for the Autocracy Stratagem Pack to switch to the Tyranny Stratagem Pack. Also allows getting Regime Feat Stratagems."
                    End If
                ElseIf i = 8 Then
                    input = ""
                End If

                If input <> "" Then

                    ss1a = ""
                    For n6 = 0 To game.Data.StringListObj(budgetListId).Length
                        ' Reasons come from budget entries typed i + 10 (11 to 18) whose text is
                        ' longer than one character, each as a bullet on a new line after the
                        ' default text.
                        If CInt(Val(game.Data.StringListObj(budgetListId).Data(n6, 0))) = playerRegimeId AndAlso CInt(Val(game.Data.StringListObj(budgetListId).Data(n6, 1))) = (i + 10) AndAlso game.Data.StringListObj(budgetListId).Data(n6, 2).Length > 1 Then
                            If ss1a.Length > 1 Then
                                ss1a &= vbCrLf
                            End If
                            ss1a &= "• " & game.Data.StringListObj(budgetListId).Data(n6, 2)
                        End If
                    Next n6
                    If ss1a.Length > 0 Then
                        text4 &= vbCrLf
                        text4 &= ss1a
                    End If

                    ' Rows 1 to 6 are stored in tenths and shown divided by 10, so a stored 235
                    ' shows 23.5; Morality Decisions and the eighth row are shown as stored.
                    divider = 10
                    If i = 7 Or i = 8 Then divider = 1

                    Call Me.IO_AddEventPic(startX, startY, 330, 35, -1, text4, -1)

                    i1 = CInt(Val(game.Data.StringListObj(regimeListId).GetData2(0, playerRegimeId, 1, ss1, 2)))
                    ss2 = ss1
                    prevTurnValue = CInt(Val(game.Data.StringListObj(regimePrevListId).GetData2(0, playerRegimeId, 1, ss2, 2)))

                    Call Me.IO_AddText(input, startX + 15, startY + 9, 240, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    scoreWidth = Me.IO_AddTextAndReturnWidth(Math.Round(i1 / divider, 1).ToString, startX + 182 + 15, startY - 6 + 9, 240, IO_ColNr.Black, IO_FontNr.RegularBigger)

                    ' Momentum rows 1 to 3 show only their value with no arrow or change; only
                    ' rows 4 and up are compared with last turn.
                    If i >= 4 Then ' instead of "momentum"
                        valueChange = i1 - prevTurnValue
                        If game.Data.Round = 1 Then
                            valueChange = 0
                        End If
                        If valueChange < 0 Then
                            i_result = i_decrease
                        ElseIf valueChange > 0 Then
                            i_result = i_increase
                        Else
                            i_result = i_noChange
                        End If
                        Call Me.IO_AddEventPic(startX + 182 + scoreWidth + 15, startY + 6 + 9, 15, 15, i_result, "", -1)
                        If valueChange <> 0 Then
                            ' The change uses the same divider, so a tenths change of -15 shows
                            ' "1.5".
                            Call Me.IO_AddText(Math.Abs(Math.Round(valueChange / divider, 1)).ToString, startX + 182 + scoreWidth + 30, startY + 1 + 9, 80, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        End If

                    End If
                    startY += 28
                End If
            Next i
        End If

        ' For scenarios with Designer 225 or higher the routine ends here and the budget table is
        ' not drawn.
        If CInt(Val(game.Data.Designer)) >= 225 Then
            Exit Sub
        End If

        startX = 0
        ' The table starts 35 pixels below the last row drawn or 20 below bottomY2, whichever is
        ' lower on screen.
        startY = Math.Max(startY + 35, bottomY2 + 20)
        Dim budgetTopY As Integer
        budgetTopY = startY
        ' i1 counts strategy-list entries whose column 2 is this regime; with none, neither
        ' headline nor table is drawn.
        i1 = game.Data.StringListObj(stratListId).GetDataCount(2, playerRegimeId)
        ' headline: 
        Dim budgetRows As Integer
        budgetRows = 0
        If i1 >= 1 Then
            ' The headline sits 33 pixels above the first table row.
            Call Me.IO_AddText("Budgets allocated:", startX + 2, startY - 33, 400, IO_ColNr.Black, IO_FontNr.RegularBigger, False, False, False, False)
            budgetRows = budgetRows + 1

            Dim cls3 As New SimpleList
            Dim budgetId As Integer
            Dim budgetType As Integer
            Dim budgetRegime As Integer
            Dim budgetShown As Integer
            Dim sortKey As Integer
            Dim budgetPercent As Integer
            Dim budgetBP As Integer
            Dim row As Integer

            ' The first pass collects the strategy-list row index of each budget of this regime
            ' whose type has 1 in column 2 of the budget types list; its sort key is column 8 of
            ' that type when the list is at least 8 wide, otherwise the type number.
            For i = 0 To game.Data.StringListObj(stratListId).Length
                budgetRegime = CInt(Val(game.Data.StringListObj(stratListId).Data(i, 2)))
                budgetType = CInt(Val(game.Data.StringListObj(stratListId).Data(i, 1)))
                budgetShown = CInt(Val(game.Data.StringListObj(budgetTypesListId).GetData(0, budgetType, 2)))
                If game.Data.StringListObj(budgetTypesListId).Width >= 8 Then
                    sortKey = CInt(Val(game.Data.StringListObj(budgetTypesListId).GetData(0, budgetType, 8)))
                Else
                    sortKey = budgetType
                End If
                If budgetRegime = playerRegimeId And budgetShown = 1 Then
                    cls3.Add(i, sortKey, 0, 0, 0, 0, 0, True, False)
                End If
            Next i
            ' After sorting, cls3 gives the order in which the budgets are drawn.
            cls3.Sort()

            ' The second pass draws each budget header, 29 pixels high, with its type name,
            ' percent and BP, then one row for each of its organisations; the regime and shown
            ' checks are repeated here.
            For n2 = 0 To cls3.Counter
                row = cls3.Id(n2)
                budgetId = CInt(Val(game.Data.StringListObj(stratListId).Data(row, 0)))
                budgetType = CInt(Val(game.Data.StringListObj(stratListId).Data(row, 1)))
                budgetRegime = CInt(Val(game.Data.StringListObj(stratListId).Data(row, 2)))
                budgetShown = CInt(Val(game.Data.StringListObj(budgetTypesListId).GetData(0, budgetType, 2)))
                If budgetRegime = playerRegimeId And budgetShown = 1 Then
                    budgetPercent = CInt(Val(game.Data.StringListObj(stratListId).Data(row, 3)))
                    budgetBP = CInt(Val(game.Data.StringListObj(stratListId).Data(row, 5)))
                    ' The budget's display name is column 1 of its type in the budget types list.
                    text4 = game.Data.StringListObj(budgetTypesListId).GetData(0, budgetType, 1)
                    Call Me.IO_AddTemporaryPic(startX, startY, 791, 29, "shadow/random/tabular4.png", Color.White, 0)
                    input = text4
                    Call Me.IO_AddText(input, startX + 5, startY + 3, 400, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                    Call Me.IO_AddText(budgetPercent.ToString & "%", startX + 305, startY + 3, 400, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                    Call Me.IO_AddText(budgetBP.ToString & " BP", startX + 390, startY + 3, 400, IO_ColNr.Black, IO_FontNr.RegularBold, False, False, False, False)
                    startY = startY + 29

                    Dim orgBudgetId As Integer
                    Dim orgBudgetType As Integer
                    Dim discoveryPts As Integer
                    Dim stratagemId As Integer
                    Dim stratProgress As Integer
                    Dim stratCol2 As Integer
                    Dim stratCol6 As Integer
                    Dim researchId As Integer
                    Dim inventionId As Integer

                    orgBudgetId = budgetId
                    orgBudgetType = budgetType

                    ' The Discovery Points you will gain
                    discoveryPts = CInt(Val(game.Data.StringListObj(budgetDataListId).GetData2(0, orgBudgetId, 1, "discoveryPoints", 2)))

                    ' The stratagem, research and invention targets are read once per budget from
                    ' its property-list entries of types 4, 5 and 6, and are shared by every
                    ' organisation row of that budget.
                    stratagemId = CInt(Val(game.Data.StringListObj(propListId).GetData2(0, orgBudgetId, 1, 4, 4)))
                    stratProgress = 0
                    stratCol6 = 0
                    If stratagemId > 0 Then
                        stratProgress = CInt(Val(game.Data.StringListObj(stratProgressListId).GetData2(0, stratagemId, 1, playerRegimeId, 2)))
                        stratCol2 = CInt(Val(game.Data.StringListObj(stratagemListId).GetData(0, stratagemId, 2)))
                        stratCol6 = CInt(Val(game.Data.StringListObj(stratagemListId).GetData(0, stratagemId, 6)))
                    End If

                    researchId = CInt(Val(game.Data.StringListObj(propListId).GetData2(0, orgBudgetId, 1, 5, 4)))
                    inventionId = CInt(Val(game.Data.StringListObj(propListId).GetData2(0, orgBudgetId, 1, 6, 4)))
                    ' Each property-list row whose column 0 matches the budget becomes an indented
                    ' organisation row beneath it.
                    For n3 = 0 To game.Data.StringListObj(propListId).Length
                        Dim orgBudget As Integer
                        orgBudget = CInt(Val(game.Data.StringListObj(propListId).Data(n3, 0)))
                        If orgBudget = budgetId Then
                            Dim orgType As Integer
                            Dim orgPercent As Integer
                            Dim orgBP As Integer
                            Dim orgCol4 As Integer

                            ' top part
                            Call Me.IO_AddTemporaryPic(startX, startY, 791, 29, "shadow/random/tabular4c.png", Color.White, 0) ' white background small
                            orgType = CInt(Val(game.Data.StringListObj(propListId).Data(n3, 1)))
                            orgPercent = CInt(Val(game.Data.StringListObj(propListId).Data(n3, 2)))
                            orgBP = CInt(Val(game.Data.StringListObj(propListId).Data(n3, 3)))
                            orgCol4 = CInt(Val(game.Data.StringListObj(propListId).Data(n3, 4)))
                            ' The organisation's name is looked up in the property types list by
                            ' both its type and the budget's type, so one organisation type can
                            ' read differently under different budgets.
                            orgTypeName = game.Data.StringListObj(propTypesListId).GetData2(0, orgType, 2, orgBudgetType, 1)
                            Call Me.IO_AddText(Space(4) & "• " & orgTypeName, startX + 5, startY + 3, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            ' The organisation's share of the total is budget percent times
                            ' organisation percent over 100, rounded to one decimal: a 40% budget
                            ' and a 25% share give "10", 30% and 15% give "4.5".
                            percentText = Math.Round(CSng(budgetPercent * orgPercent / 100), 1).ToString
                            Call Me.IO_AddText("(" & percentText & "%)", startX + 305, startY + 3, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            Call Me.IO_AddText("(" & orgBP.ToString & " BP)", startX + 390, startY + 3, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            input = ""

                            ' Organisation types 1 to 3 show the budget's discovery points; 4 to 6
                            ' show the first target found in the order stratagem, research,
                            ' invention, or "No research target yet"; other types show "-".
                            If orgType >= 1 And orgType <= 3 Then
                                input = input & "Discovery Investment at " & discoveryPts.ToString & " BP"
                            ElseIf orgType >= 4 And orgType <= 6 Then
                                Dim researchPercent As Integer
                                If stratagemId > 0 Then
                                    ' stratagem
                                    input = input & game.Data.StringListObj(stratagemListId).GetData(0, stratagemId, 1)
                                    input = input & " at " & stratProgress.ToString & "%"

                                ElseIf researchId > 0 Then
                                    ' research
                                    Dim researchTech As Integer
                                    Dim researchLevel As Integer
                                    Dim researchCol6 As Integer
                                    Dim researchDone As Integer
                                    Dim researchCost As Integer
                                    researchTech = CInt(Val(game.Data.StringListObj(researchProjListId).GetData(0, researchId, 1)))
                                    researchLevel = CInt(Val(game.Data.StringListObj(researchProjListId).GetData(0, researchId, 4)))
                                    researchCol6 = CInt(Val(game.Data.StringListObj(researchProjListId).GetData(0, researchId, 6)))
                                    researchDone = CInt(Val(game.Data.StringListObj(researchProjListId).GetData(0, researchId, 7)))
                                    researchCost = CInt(Val(game.Data.StringListObj(researchProjListId).GetData(0, researchId, 8)))
                                    ' Research percent is work done over cost, so 30 of 120 gives
                                    ' 25%.
                                    researchPercent = CInt(researchDone * 100 / researchCost)
                                    ' A level 1 project is named after its tech from the tech
                                    ' list; for higher levels the name comes from GetData3 on the
                                    ' research project list, keyed by the tech, the column 6 value
                                    ' and the previous level.
                                    If researchLevel = 1 Then
                                        input = game.Data.StringListObj(techList).GetData(0, researchTech, 1)
                                    ElseIf researchLevel > 1 Then
                                        input = game.Data.StringListObj(researchProjListId).GetData3(1, researchTech, 6, researchCol6, 4, (researchLevel - 1).ToString, 3)
                                    End If
                                    input = input & " at " & researchPercent.ToString & "%"

                                ElseIf inventionId > 0 Then
                                    ' invention
                                    Dim inventionDone As Integer
                                    Dim inventionCost As Integer
                                    inventionDone = CInt(Val(game.Data.StringListObj(inventionProgressListId).GetData2(0, inventionId, 1, playerRegimeId, 5)))
                                    inventionCost = CInt(Val(game.Data.StringListObj(inventionProgressListId).GetData2(0, inventionId, 1, playerRegimeId, 6)))
                                    researchPercent = 0
                                    ' A cost of 0 or less leaves the percent at 0.
                                    If inventionCost > 0 Then
                                        researchPercent = CInt(inventionDone * 100 / inventionCost)
                                    End If
                                    input = game.Data.StringListObj(inventionListId).GetData(0, inventionId, 1)
                                    input = input & " at " & researchPercent.ToString & "%"
                                Else
                                    input = "No research target yet"
                                End If
                            Else
                                input = "-"
                            End If

                            ' The target text starts at x 480, to the right of the percent and BP
                            ' columns at 305 and 390.
                            Call Me.IO_AddText(input, startX + 480, startY + 3, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                            startY = startY + 29
                        End If
                    Next n3
                End If
            Next n2

            ' budgetRows was set to 1 along with the headline, so the footer strip is drawn under
            ' the last row.
            If budgetRows > 0 Then
                Call Me.IO_AddTemporaryPic(startX, startY, 791, 29, "shadow/random/tabular4b.png", Color.White, 0)
                text4 = "Your budget including the dispersal of that budget within your Organisations." & vbCrLf & "The percentages are those that are currently set." & vbCrLf & "The BP are the BP dispensed at start of your turn."
                ' The explanatory text area spans from budgetTopY down to the footer, so its
                ' height grows with the number of budget and organisation rows.
                Call Me.IO_AddEventPic(startX - 10, budgetTopY, 800, startY - budgetTopY, -1, text4, -1)
            End If
        End If

    End Sub

End Class
