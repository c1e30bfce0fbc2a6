' Builds the secretary's "Factions Overview" screen for the regime whose turn it is, as a
' hardcoded story with no csv event. It first reads the regime's vote settings and which houses
' exist. It then writes a summary of this regime's factions, each with its seat share, happiness
' and majority tag, followed by who may vote and when the next vote falls. Next comes a row of tab
' buttons, one per faction: the faction named by the FACTIONID key is marked as selected, or the
' first listed faction if that key gives none of them. That faction gets a detail block with
' stats, leader, voterblock and stance lists, power-base columns and a two-column grid of member
' portraits, all placed by the running y-coordinate `padding`.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Math

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' The three parameters are not read in this body; the regime, factions and characters shown
    ''' all follow from game.Data.Turn.
    ''' </summary>
    Sub ExecHardcodedStory_Secretary_FactionOverview(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        '*******This is a hardcoded event, so no event has to be declared in the csv
        Dim i As Integer
        Dim tempString As String
        Dim titleString As String
        Dim stringlistToUse As String = "SE_Data"
        Dim characterstringlist As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim facstringlist As Integer
        Dim curcharstringlist As Integer
        Dim spstringlist As Integer
        ' Every faction and character row below is filtered against this id, so only the current
        ' regime's factions and members appear.
        Dim targetRegimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim politicsfacStringlist As Integer
        Dim politicsvrStringlist As Integer
        Dim politicsdssStringlist As Integer
        Dim synstringlist As Integer

        ' CheckStringlistID gives a list id and GetStringListByID turns it into the index that
        ' StringListObj expects, so these variables hold indices, not ids.
        facstringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistToUse, 191, 0, 0))
        curcharstringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistToUse, 196, 0, 0))
        politicsfacStringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistToUse, 204, 0, 0))
        synstringlist = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistToUse, 200, 0, 0))
        politicsvrStringlist = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistToUse, 202, 0, 0))
        ' This list is resolved only when politics is enabled; the voterblock loop that reads it
        ' sits under the same check, so it is never read while left at 0.
        If Me.Helper_PolticsEnabled = True Then
            politicsdssStringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Politics", 574, 0, 0))
        End If
        spstringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistToUse, 388, 0, 0))
        Dim voteSystemStringlist As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistToUse, 210, 0, 0))
        Dim politicspollstringlist As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistToUse, 292, 0, 0))
        ' Each vote setting is looked up by regime id in column 0 and its key in column 1, with
        ' column 2 returned; Val turns a value that does not parse as a number into 0, so a
        ' missing voteSystem reads as mode 0 (the 'Proportional' wording below).
        Dim lc_votemode As Integer = Val(game.Data.StringListObj(voteSystemStringlist).GetData2(0, targetRegimeId, 1, "voteSystem", 2))
        Dim lc_vote_pop As Integer = Val(game.Data.StringListObj(voteSystemStringlist).GetData2(0, targetRegimeId, 1, "votePop", 2))
        Dim lc_vote_work As Integer = Val(game.Data.StringListObj(voteSystemStringlist).GetData2(0, targetRegimeId, 1, "voteWorker", 2))
        Dim lc_vote_sol As Integer = Val(game.Data.StringListObj(voteSystemStringlist).GetData2(0, targetRegimeId, 1, "voteSoldier", 2))
        Dim lc_vote_lead As Integer = Val(game.Data.StringListObj(voteSystemStringlist).GetData2(0, targetRegimeId, 1, "voteLeader", 2))
        Dim lc_vote_last As Integer = Val(game.Data.StringListObj(voteSystemStringlist).GetData2(0, targetRegimeId, 1, "voteLast", 2))
        Dim lc_vote_period As Integer = Val(game.Data.StringListObj(voteSystemStringlist).GetData2(0, targetRegimeId, 1, "votePeriod", 2))
        ' Each result is treated as a row index, with -1 meaning no matching row; the three checks
        ' below turn these into house flags.
        Dim lc_is_parliament_active As Integer = Val(game.Data.StringListObj(spstringlist).FindRow2(1, 11, 0, targetRegimeId))
        Dim lc_is_senate_active As Integer = Val(game.Data.StringListObj(spstringlist).FindRow2(1, 28, 0, targetRegimeId))
        Dim lc_is_politburo_active As Integer = Val(game.Data.StringListObj(spstringlist).FindRow2(1, 29, 0, targetRegimeId))

        Dim lc_has_senate As Boolean = False
        Dim lc_has_parliament As Boolean = False
        Dim lc_has_politburo As Boolean = False

        If lc_is_parliament_active > -1 Then
            lc_has_parliament = True
        End If
        If lc_is_senate_active > -1 Then
            lc_has_senate = True
        End If
        If lc_is_politburo_active > -1 Then
            lc_has_politburo = True
        End If

        'Execution
        Dim tempInt As Integer
        Dim happiness As Integer
        Dim silInt As Integer
        Dim dataString1 As String
        Dim dataString2 As String
        Dim dataString3 As String
        Dim dataString4 As String
        Dim posTotal As Integer
        Dim padding As Integer
        Dim maxjobs As Integer
        Dim position As Integer
        Dim tempint2 As Integer
        Dim tempinteger3 As Integer
        Dim current_year As Integer
        Dim neoRegimeId4 As Integer
        Dim dynastyLevel As Integer
        Dim binlayoutId As Integer
        Dim tsl2 As SimpleList
        Dim tsl3 As SimpleList
        Dim numbb As Integer
        Dim numbc As Integer
        Dim nid As Integer

        ' The secretary's name fields and job title are read here; the text fields are reused as
        ' scratch strings further down.
        Dim secretaryId As Integer = Helper_GetCharacterId(targetRegimeId, 8, 0, 0, -1)
        'add text fields that will be shown
        dataString2 = game.Data.StringListObj(curcharstringlist).GetData(0, secretaryId, 2)
        dataString3 = game.Data.StringListObj(curcharstringlist).GetData(0, secretaryId, 3)
        dataString4 = game.Data.StringListObj(curcharstringlist).GetData(0, secretaryId, 4)
        Dim myTitle As String = Helper_GetCharacterJobTitle(secretaryId, False, False)
        titleString = "Factions Overview"
        Helper_TextIntro(titleString, 0, -1, 1)
        dataString1 = dataString3 & " " & dataString4

        ' padding is the running y-coordinate of the page; it starts at 60 to clear the intro, and
        ' each IO_AddTextAndReturnHeight call adds the height it drew.
        padding = 60

        tempString = ""
        ' When politics is off, the text opens with a salutation and blank lines between
        ' paragraphs; when it is on, those spacers are left out and a "Voting Rights Support"
        ' section is added to the detail block.
        Dim go_to_the_senate As Boolean = Me.Helper_PolticsEnabled()
        If go_to_the_senate = False Then
            tempString = "Sir,"
            tempString = tempString + vbCrLf + vbCrLf
        End If

        Dim republicMaxTerm As Integer
        ' Despite its name, republicMaxTerm holds the selected faction id read from the FACTIONID
        ' key; a positive value is passed on again with IO_AddHidden under the same key.
        republicMaxTerm = Val(CheckUDSKey("FACTIONID", "", 0, 0))
        If republicMaxTerm > 0 Then IO_AddHidden("FACTIONID", republicMaxTerm)

        ' tempSL first collects (faction id, seat %) pairs for this regime and is sorted with
        ' ReverseSort before listing; it is replaced later by the member list of the selected
        ' faction.
        Dim tempSL As New SimpleList
        Dim is_choosen_in_official_faction_list As Boolean = False
        ' The summary runs only when the faction list is at least 11 wide; otherwise tempSL stays
        ' empty, the selection flag stays False and republicMaxTerm ends at -1 below.
        If game.Data.StringListObj(synstringlist).Width >= 11 Then
            ' Each existing house appends its own header sentence.
            If lc_has_parliament = True Then
                tempString = tempString & "The Factions occupy the following % of seats in our Parliament:"
            End If
            If lc_has_senate = True Then
                tempString = tempString & "The Factions hold the following % of seats of the Senate:"
            End If
            If lc_has_politburo = True Then
                tempString = tempString & "The Factions have the following % of influence in the Politburo:"
            End If
            ' A row belongs to this regime when column 3 equals its id; column 0 is the faction id
            ' and column 11 its seat %. The loop also notes whether the FACTIONID faction is one
            ' of these rows.
            For i = 0 To game.Data.StringListObj(synstringlist).Length
                If Val(game.Data.StringListObj(synstringlist).Data(i, 3)) = targetRegimeId Then
                    Dim localFactionId As Integer = Val(game.Data.StringListObj(synstringlist).Data(i, 0))
                    Dim localSeats As Integer = Val(game.Data.StringListObj(synstringlist).Data(i, 11))
                    tempSL.Add(localFactionId, localSeats, 0, 0, 0, 0, 0, True, False)
                    If localFactionId = republicMaxTerm Then
                        is_choosen_in_official_faction_list = True
                    End If
                End If
            Next
            tempSL.ReverseSort()
            Dim seatcounter As Integer = 0
            ' Per faction, GetData looks up the row by faction id in column 0: name from column 4,
            ' happiness from 5, seat % from 11 and support points from 13.
            For z1 = 0 To tempSL.Counter
                dataString1 = game.Data.StringListObj(synstringlist).GetData(0, tempSL.Id(z1), 4)
                dataString3 = game.Data.StringListObj(synstringlist).GetData(0, tempSL.Id(z1), 4)
                happiness = Val(game.Data.StringListObj(synstringlist).GetData(0, tempSL.Id(z1), 5))
                silInt = Val(game.Data.StringListObj(synstringlist).GetData(0, tempSL.Id(z1), 11))
                tempint2 = Val(game.Data.StringListObj(synstringlist).GetData(0, tempSL.Id(z1), 13))
                tempString = tempString + vbCrLf
                tempString = tempString + "• " & dataString1 & " has " & tempSL.Weight(z1).ToString & "%. Happiness: " & happiness.ToString & "."
                If tempint2 > 0 Then
                    tempString = tempString + " " & tempint2.ToString & " Sup.Pts."
                End If
                ' seatcounter is the sum of the seat % of the factions listed before this one, so
                ' a faction is tagged Majority while those earlier factions together hold at most
                ' 50%. Example: shares listed as 40, 35, 25 give counters 0, 40, 75, so the tags
                ' read Majority, Majority, Minority.
                If seatcounter <= 50 Then
                    tempString = tempString + " (Majority)"
                Else
                    tempString = tempString + " (Minority)"
                End If
                ' Poll figures appear only with politics on and when lc_vote_last differs from the
                ' current round. The poll row is matched on the "Political Polls" key, turn,
                ' faction name and round. The suffix is added only for a positive figure and a
                ' Designer value of at least 234.
                If game.EventRelatedObj.Helper_PolticsEnabled() = True And lc_vote_last <> game.Data.Round Then
                    'we can check what % the factions received in polls
                    Dim fvPerc As Integer = Val(game.Data.StringListObj(politicspollstringlist).GetData4(0, "Political Polls", 1, game.Data.Turn.ToString, 2, dataString3, 3, game.Data.Round.ToString, 4))
                    If fvPerc > 0 And CInt(Val(game.Data.Designer)) >= 234 Then
                        tempString = tempString + " (at " + fvPerc.ToString + "% in polls)."
                    End If
                End If
                seatcounter = seatcounter + silInt
            Next
            tempString = tempString & vbCrLf
            tempString = tempString & vbCrLf
            tempString = tempString & "The following Classes have voting rights:"
            tempString = tempString & vbCrLf
            ' Each class with a positive flag is listed. For leaders, a positive voteLeader lists
            ' all leaders and 0 lists only cabinet members; a negative value lists neither.
            If lc_vote_pop > 0 Then
                tempString = tempString & "• Population"
                tempString = tempString & "   "
            End If
            If lc_vote_work > 0 Then
                tempString = tempString & "• Workers"
                tempString = tempString & "   "
            End If
            If lc_vote_sol > 0 Then
                tempString = tempString & "• Soldiers"
                tempString = tempString & "   "
            End If
            If lc_vote_lead > 0 Then
                tempString = tempString & "• All Leaders"
                tempString = tempString & "   "
            End If
            If lc_vote_lead = 0 Then
                tempString = tempString & "• Cabinet member Leaders"
                tempString = tempString & "   "
            End If
            tempString = tempString & vbCrLf
            If go_to_the_senate = False Then
                tempString = tempString & vbCrLf
            End If
            ' Rounds to the next vote are lc_vote_last + lc_vote_period - Round; for example, last
            ' 10, period 6 and round 13 give 3. Vote modes other than 0 and 1 print no line.
            If lc_votemode = 0 Then
                tempString = tempString & "Next 'Proportional' vote is in " & (lc_vote_last + lc_vote_period - game.Data.Round).ToString & " rounds."
                tempString = tempString & vbCrLf
            End If
            If lc_votemode = 1 Then
                tempString = tempString & "Next 'Class based' vote is in " & (lc_vote_last + lc_vote_period - game.Data.Round).ToString & " rounds."
                tempString = tempString & vbCrLf
            End If
            If go_to_the_senate = False Then
                tempString = tempString & vbCrLf
            End If
        End If
        ' A FACTIONID that is not one of this regime's factions is dropped, so the tab loop below
        ' picks the first listed faction instead.
        If is_choosen_in_official_faction_list = False Then
            republicMaxTerm = -1
        End If

        padding += IO_AddTextAndReturnHeight(tempString, 0, padding, 800, IO_ColNr.Black, IO_FontNr.Regular)
        padding += 20

        Dim buttonx As Integer = 0
        Dim ey As Integer
        Dim adjud As Integer
        Dim rra_reg As Integer
        ' Tab mode is switched on with a fresh list holding one entry for rra_reg, the same value
        ' passed to every unselected faction button below.
        rra_reg = 1
        game.EditObj.UdsInsideTabOpenMode = True
        game.EditObj.udsInsideTabOpenModeList = New SimpleList
        game.EditObj.udsInsideTabOpenModeList.Add(rra_reg, 1, 0, 0, 0, 0, 0, True, False)

        ' When no valid selection exists, the first entry fills republicMaxTerm, making the top
        ' listed faction the selected tab. That tab gets a button with no key, while each other
        ' button sets FACTIONID to its faction id. Labels come from column 10, and buttons are 80
        ' wide, 90 apart.
        For r2 = 0 To tempSL.Counter
            If republicMaxTerm < 1 Then
                republicMaxTerm = tempSL.Id(r2)
            End If
            dataString2 = game.Data.StringListObj(synstringlist).GetData(0, tempSL.Id(r2), 4)
            dataString1 = game.Data.StringListObj(synstringlist).GetData(0, tempSL.Id(r2), 10)
            If tempSL.Id(r2) = republicMaxTerm Then
                IO_AddButton(dataString1, buttonx, padding, 80, "", -1, 1, "The currently selected Faction", -1, 0)
            Else
                IO_AddButton(dataString1, buttonx, padding, 80, "FACTIONID", tempSL.Id(r2), 0, "Get detailed info on " & dataString2, rra_reg, 0)
            End If
            buttonx += 90
        Next
        padding += 40

        buttonx = 0

        'activate the first button on the tab layout above and show the contents of the first house
        For z2 = 0 To game.Data.StringListObj(synstringlist).Length
            Dim tempinteger4 As Integer = Val(game.Data.StringListObj(synstringlist).Data(z2, 0))

            If Val(game.Data.StringListObj(synstringlist).Data(z2, 3)) = targetRegimeId And tempinteger4 = republicMaxTerm Then
                happiness = Val(game.Data.StringListObj(synstringlist).GetData(0, tempinteger4, 5))
                neoRegimeId4 = Val(game.Data.StringListObj(synstringlist).GetData(0, tempinteger4, 6))
                silInt = Val(game.Data.StringListObj(synstringlist).GetData(0, tempinteger4, 11))
                tempint2 = Val(game.Data.StringListObj(synstringlist).GetData(0, tempinteger4, 13))
                ' Dynasty level comes from column 16 only with politics enabled; otherwise it
                ' stays 0 and every dynasty branch below is skipped.
                dynastyLevel = 0
                If game.EventRelatedObj.Helper_PolticsEnabled() = True Then
                    dynastyLevel = Val(game.Data.StringListObj(synstringlist).GetData(0, tempinteger4, 16))
                End If
                ' tempSL now holds (character id, seniority rank) for characters whose column 13
                ' is this faction and column 5 this regime. The faction leader gets 10000 added so
                ' it can be picked out when titles are written, where the bonus is removed again.
                tempSL = New SimpleList
                For x9 = 0 To game.Data.StringListObj(curcharstringlist).Length
                    nid = Val(game.Data.StringListObj(curcharstringlist).Data(x9, 13))
                    If nid = tempinteger4 Then
                        tempInt = Val(game.Data.StringListObj(curcharstringlist).Data(x9, 5))
                        If tempInt = targetRegimeId Then
                            'let's get the seniority ranking
                            Dim tmpInt7 As Integer = Val(game.Data.StringListObj(curcharstringlist).Data(x9, 34))
                            Dim tmpInt8 As Integer = Val(game.Data.StringListObj(curcharstringlist).Data(x9, 0))
                            posTotal = Helper_GetCharacterSeniorityRanking(targetRegimeId, tmpInt8, 0)
                            If neoRegimeId4 = tmpInt8 Then
                                posTotal += 10000
                            End If
                            tempSL.Add(tmpInt8, posTotal, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If
                Next
                tempSL.ReverseSort()
                ' Member count is Counter + 1, matching the 0-to-Counter loops used with this
                ' list.
                ey = tempSL.Counter + 1

                dataString3 = game.Data.StringListObj(synstringlist).GetData(0, tempinteger4, 4)
                myTitle = game.Data.StringListObj(synstringlist).GetData(0, tempinteger4, 10)
                Dim faction_name As String = myTitle
                ' padding3 fixes a y 11 pixels below the heading's top; each side column resets
                ' padding to it, so all columns start at the same height.
                Dim padding3 As Integer = padding + 11
                tempString = dataString3 & " (" & myTitle & ")" & vbCrLf
                padding += IO_AddTextAndReturnHeight(tempString, 0, padding, 675, IO_ColNr.Black, IO_FontNr.SmallerHeader)

                'votebox with padding
                padding = padding + 6

                dataString2 = ""
                dataString2 = dataString2 & "Vote: " & silInt.ToString & "%" & vbCrLf
                dataString2 = dataString2 & "Members: " & ey.ToString & vbCrLf
                dataString2 = dataString2 & "Happiness: " & happiness.ToString & vbCrLf
                If Helper_PolticsEnabled() = True Then 'populism and voterblock compatibility
                    ' Column 15 is shown relative to 50 with a sign: 65 shows "+15", 50 shows "0"
                    ' and 40 shows "-10".
                    tempInt = Val(game.Data.StringListObj(synstringlist).GetData(0, tempinteger4, 15))
                    If tempInt > 50 Then
                        dataString2 = dataString2 & "Populism: +" & (tempInt - 50).ToString & vbCrLf
                    Else
                        dataString2 = dataString2 & "Populism: " & (tempInt - 50).ToString & vbCrLf
                    End If
                    dataString2 += "Voterblock Compatibility: "
                    ' Eight voterblock values are read from the politics list by faction id and
                    ' block number u; positive values get a "+", and zero or negative values print
                    ' as they are.
                    maxjobs = 8
                    For u = 1 To maxjobs
                        position = Val(game.Data.StringListObj(politicsdssStringlist).GetData2(0, tempinteger4, 1, u, 2))
                        If u = 1 Then
                            dataString2 += "Pop: "
                        End If
                        If u = 2 Then
                            dataString2 += "Work: "
                        End If
                        If u = 3 Then
                            dataString2 += "App: "
                        End If
                        If u = 4 Then
                            dataString2 += "Sol: "
                        End If
                        If u = 5 Then
                            dataString2 += "Trad: "
                        End If
                        If u = 6 Then
                            dataString2 += "Lead: "
                        End If
                        If u = 7 Then
                            dataString2 += "CabL: "
                        End If
                        If u = 8 Then
                            dataString2 += "Mil: "
                        End If
                        If position <= 0 Then
                            dataString2 = dataString2 & position.ToString
                        ElseIf position > 0 Then
                            dataString2 = dataString2 & "+" & position.ToString
                        End If
                        dataString2 += " "
                    Next
                    dataString2 = dataString2 & vbCrLf
                End If

                ' The regime's fanatic and feudal levels feed the republicaObj scoring calls; each
                ' score shown (DPS, FPS) is this faction's weight in the returned list, found with
                ' FindWeight.
                Dim tempinteger10 As Integer = Val(game.Data.StringListObj(voteSystemStringlist).GetData2(0, targetRegimeId, 1, "fanaticLevel", 2))
                Dim tempinteger11 As Integer = Val(game.Data.StringListObj(voteSystemStringlist).GetData2(0, targetRegimeId, 1, "feudalLevel", 2))
                ' Leader branches: with a dynasty, a "Dynasty Leader" line plus, if a Senate
                ' exists, the DPS and fief list; without a Senate it adds a plain Leader line too.
                ' A non-dynasty leader with politics on gets the fanatic level and both scores,
                ' otherwise just the name. No leader writes "none".
                If neoRegimeId4 > 0 Then
                    dataString3 = game.Data.StringListObj(curcharstringlist).GetData(0, neoRegimeId4, 3)
                    dataString4 = game.Data.StringListObj(curcharstringlist).GetData(0, neoRegimeId4, 4)
                    If dynastyLevel > 0 Then
                        dataString2 = dataString2 & "Dynasty Leader: " & dataString3 & " " & dataString4 & " (Primus Inter Pares)" & vbCrLf
                        If lc_has_senate = True Then
                            tsl2 = republicaObj.CheckBestFactionsOrZonesForFeudal(targetRegimeId, tempinteger11, True, False, False, False, False)
                            numbb = tsl2.FindWeight(tempinteger4, -1, -1, -1, -1, -1)
                            dataString2 = dataString2 & "Dynasty Potential Score (DPS): " & numbb.ToString & vbCrLf
                            tsl2 = republicaObj.CheckBestFactionsOrZonesForFeudal(targetRegimeId, tempinteger11, False, True, False, False, False)
                            dataString4 = ""
                            Dim nidar As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistToUse, 123, 0, 0))
                            Dim engfief_counter As Integer = 0
                            ' Fiefs come from a second feudal call with other flags: entries whose
                            ' Data1 is this faction and Data2 is below 1 are counted, and each is
                            ' named from column 7 of list 123 by the entry's id. A comma goes in
                            ' once the text holds more than one character.
                            For z8 = 0 To tsl2.Counter
                                If tsl2.Data2(z8) < 1 And tsl2.Data1(z8) = tempinteger4 Then
                                    If dataString4.Length > 1 Then
                                        dataString4 = dataString4 & ", "
                                    End If
                                    dataString4 = dataString4 & game.Data.StringListObj(nidar).GetData(0, tsl2.Id(z8), 7)
                                    engfief_counter += 1
                                End If
                            Next
                            If engfief_counter > 0 Then
                                dataString2 = dataString2 & engfief_counter.ToString & " Dynasty Fiefs: " & dataString4 & "." & vbCrLf
                            End If
                        Else
                            dataString2 = dataString2 & "Leader: " & dataString3 & " " & dataString4
                            dataString2 = dataString2 & vbCrLf
                            If Helper_PolticsEnabled() = True Then
                                tsl2 = republicaObj.CheckBestFactionsOrZonesForFeudal(targetRegimeId, tempinteger11, True, False, False, False, False)
                                numbb = tsl2.FindWeight(tempinteger4, -1, -1, -1, -1, -1)
                                dataString2 = dataString2 & "Dynasty Potential Score (DPS): " & numbb.ToString & vbCrLf
                                tsl2 = republicaObj.CheckBestFactionsForFanatic(targetRegimeId, tempinteger10)
                                numbc = tsl2.FindWeight(tempinteger4, -1, -1, -1, -1, -1)
                                dataString2 = dataString2 & "Fanatical Potential Score (FPS): " & numbc.ToString & vbCrLf
                            End If
                        End If
                    ElseIf Helper_PolticsEnabled() = True Then
                        dataString2 = dataString2 & "Leader: " & dataString3 & " " & dataString4
                        tempinteger3 = Val(game.Data.StringListObj(synstringlist).GetData(0, tempinteger4, 17))
                        If tempinteger3 > 0 Then
                            dataString2 = dataString2 & " (Fanatic Level " & tempinteger3.ToString & ")"
                        End If
                        dataString2 = dataString2 & vbCrLf
                        tsl2 = republicaObj.CheckBestFactionsOrZonesForFeudal(targetRegimeId, tempinteger11, True, False, False, False, False)
                        numbb = tsl2.FindWeight(tempinteger4, -1, -1, -1, -1, -1)
                        dataString2 = dataString2 & "Dynasty Potential Score (DPS): " & numbb.ToString & vbCrLf
                        tsl2 = republicaObj.CheckBestFactionsForFanatic(targetRegimeId, tempinteger10)
                        numbc = tsl2.FindWeight(tempinteger4, -1, -1, -1, -1, -1)
                        dataString2 = dataString2 & "Fanatical Potential Score (FPS): " & numbc.ToString & vbCrLf
                    Else
                        dataString2 = dataString2 & "Leader: " & dataString3 & " " & dataString4 & vbCrLf
                    End If
                Else
                    dataString2 = dataString2 & "Leader: none" & vbCrLf
                    If Helper_PolticsEnabled() = True Then
                        tsl2 = republicaObj.CheckBestFactionsOrZonesForFeudal(targetRegimeId, tempinteger11, True, False, False, False, False)
                        numbb = tsl2.FindWeight(tempinteger4, -1, -1, -1, -1, -1)
                        dataString2 = dataString2 & "Dynasty Potential Score (DPS): " & numbb.ToString & vbCrLf
                        tsl2 = republicaObj.CheckBestFactionsForFanatic(targetRegimeId, tempinteger10)
                        numbc = tsl2.FindWeight(tempinteger4, -1, -1, -1, -1, -1)
                        dataString2 = dataString2 & "Fanatical Potential Score (FPS): " & numbc.ToString & vbCrLf
                    End If
                End If
                If tempint2 > 0 Then
                    dataString2 = dataString2 & "Support Points: " & tempint2.ToString & vbCrLf
                End If
                'focus on the Voting rights from classes.

                If go_to_the_senate = True Then
                    dataString2 = dataString2 & "Voting Rights Support: "
                    For s = 1 To 8
                        dataString3 = ""
                        If s = 1 Then
                            dataString3 = "Pop"
                            maxjobs = 1
                        End If
                        If s = 2 Then
                            dataString3 = "Workers"
                            maxjobs = 2
                        End If
                        If s = 3 Then
                            dataString3 = "Soldiers"
                            maxjobs = 4
                        End If
                        If s = 4 Then
                            dataString3 = "Leaders"
                            maxjobs = 6
                        End If
                        If s = 5 Then
                            dataString3 = "ClassVote"
                            maxjobs = 101
                        End If
                        If s = 6 Then
                            dataString3 = "Syndic Compu"
                            maxjobs = 201
                            dataString2 += vbCrLf + "Radicalism: "
                        End If
                        If s = 7 Then
                            dataString3 = "Feudal Code"
                            maxjobs = 301
                        End If
                        If s = 8 Then
                            dataString3 = "Glorification"
                            maxjobs = 401
                        End If
                        tsl2 = republicaObj.Helper_GetFactionsPolticalSystemChangeAttitude(maxjobs, 1, True)
                        position = tsl2.FindData(tempinteger4, 2)
                        If s <> 1 And s <> 6 Then
                            dataString2 = dataString2 & ", "
                        End If
                        dataString2 = dataString2 & dataString3 & ": " & position.ToString & "%"
                    Next
                End If

                ' The stats block is drawn at x 0; its bottom is kept in padding2 and padding goes
                ' back to padding3 for the side columns.
                padding += IO_AddTextAndReturnHeight(dataString2, 0, padding, 875, IO_ColNr.Black, IO_FontNr.Regular)
                Dim padding2 As Integer = padding
                padding = padding3
                dataString2 = vbCrLf
                ' Stance rows are those whose column 0 is this faction; column 1 is the topic with
                ' its first letter uppercased, and column 2 is a 1 to 6 scale drawn as "---" to
                ' "+++" (1 "---", 3 "-", 4 "+", 6 "+++"). Other values print no line. The text
                ' starts with a line break to sit one line lower.
                For sp2 = 0 To game.Data.StringListObj(politicsvrStringlist).Length
                    If Val(game.Data.StringListObj(politicsvrStringlist).Data(sp2, 0)) = tempinteger4 Then
                        dataString1 = game.Data.StringListObj(politicsvrStringlist).Data(sp2, 1)
                        dataString1 = Left(dataString1, 1).ToUpper & Mid(dataString1, 2)
                        maxjobs = Val(game.Data.StringListObj(politicsvrStringlist).Data(sp2, 2))
                        If maxjobs = 1 Then
                            dataString2 = dataString2 & dataString1 & " ---" & vbCrLf
                        End If
                        If maxjobs = 2 Then
                            dataString2 = dataString2 & dataString1 & " --" & vbCrLf
                        End If
                        If maxjobs = 3 Then
                            dataString2 = dataString2 & dataString1 & " -" & vbCrLf
                        End If
                        If maxjobs = 4 Then
                            dataString2 = dataString2 & dataString1 & " +" & vbCrLf
                        End If
                        If maxjobs = 5 Then
                            dataString2 = dataString2 & dataString1 & " ++" & vbCrLf
                        End If
                        If maxjobs = 6 Then
                            dataString2 = dataString2 & dataString1 & " +++" & vbCrLf
                        End If
                    End If
                Next
                padding += IO_AddTextAndReturnHeight(dataString2, 200, padding, 375, IO_ColNr.Black, IO_FontNr.Regular)
                'power base and sector and national gov and military. 
                padding = padding3
                ' The three power-base entries are shown in side columns: labels at x 390, Data2
                ' under PROF. at 550, Data1 under POWER BASE at 610 and Weight under REL. at 730.
                ' Positive numbers get a "+".
                tsl3 = Me.Helper_GetFactionPowerBase(tempinteger4)
                dataString2 = "SECTOR" & vbCrLf
                dataString2 += "Zone Administration" & vbCrLf
                dataString2 += "National Government" & vbCrLf
                dataString2 += "Military Hierarchy"
                padding += IO_AddTextAndReturnHeight(dataString2, 390, padding, 375, IO_ColNr.Black, IO_FontNr.Regular)

                padding = padding3
                dataString2 = "PROF." & vbCrLf
                If tsl3.Data2(0) > 0 Then
                    dataString2 += "+"
                End If
                dataString2 += tsl3.Data2(0).ToString & vbCrLf

                If tsl3.Data2(1) > 0 Then
                    dataString2 += "+"
                End If
                dataString2 += tsl3.Data2(1).ToString & vbCrLf

                If tsl3.Data2(2) > 0 Then
                    dataString2 += "+"
                End If
                dataString2 += tsl3.Data2(2).ToString
                padding += IO_AddTextAndReturnHeight(dataString2, 550, padding, 375, IO_ColNr.Black, IO_FontNr.Regular)

                padding = padding3
                dataString2 = "POWER BASE" & vbCrLf
                ' Data1 is a 0 to 5 strength scale mapped to words; any value outside it shows
                ' "None".
                For xd = 0 To 2
                    dataString1 = "None"
                    If tsl3.Data1(xd) = 0 Then
                        dataString1 = "None"
                    End If
                    If tsl3.Data1(xd) = 1 Then
                        dataString1 = "Very Weak"
                    End If
                    If tsl3.Data1(xd) = 2 Then
                        dataString1 = "Weak"
                    End If
                    If tsl3.Data1(xd) = 3 Then
                        dataString1 = "Average"
                    End If
                    If tsl3.Data1(xd) = 4 Then
                        dataString1 = "Strong"
                    End If
                    If tsl3.Data1(xd) = 5 Then
                        dataString1 = "Very Strong"
                    End If
                    dataString2 += dataString1
                    If xd < 2 Then
                        dataString2 += vbCrLf
                    End If
                Next
                padding += IO_AddTextAndReturnHeight(dataString2, 610, padding, 375, IO_ColNr.Black, IO_FontNr.Regular)

                padding = padding3
                dataString2 = "REL." & vbCrLf
                If tsl3.Weight(0) > 0 Then
                    dataString2 += "+"
                End If
                dataString2 += tsl3.Weight(0).ToString & vbCrLf
                If tsl3.Weight(1) > 0 Then
                    dataString2 += "+"
                End If
                dataString2 += tsl3.Weight(1).ToString & vbCrLf
                If tsl3.Weight(2) > 0 Then
                    dataString2 += "+"
                End If
                dataString2 += tsl3.Weight(2).ToString
                padding += IO_AddTextAndReturnHeight(dataString2, 730, padding, 375, IO_ColNr.Black, IO_FontNr.Regular)
                ' At this point padding reflects only the REL column's bottom, which is compared
                ' with the stats block's bottom so the larger one carries on.
                If padding2 > padding Then
                    padding = padding2
                End If

                'Small spacer between parties positions and the individual seats of the current party.
                If ey > 0 Then
                    padding = padding + 10
                End If

                ' The MORE DETAIL button needs politics enabled and a Designer value of at least
                ' 230; it opens the SE_Present event it looks up, with FACTIONID set to this
                ' faction.
                If Me.Helper_PolticsEnabled() = True And CInt(Val(game.Data.Designer)) >= 230 Then
                    Dim tempinteger8 As Integer = CheckGetEventByLib("SE_Present", 1761, 0, 0)
                    IO_AddButton("MORE DETAIL", 0, padding, 260, "FACTIONID", tempinteger4, 0, "Get also detailed info on the Internal Politics of this Faction.", tempinteger8, 0)
                    padding = padding + 40
                End If


                'politicians in this faction
                dataString2 = ""
                ' Members fill a two-column grid: even r at x 0 and odd r at x 400. A row advances
                ' 70 after each right-hand entry except the last, and the +70 after the loop
                ' closes the final row. Example: with 3 members, r0 and r1 share a row, padding
                ' +70, r2 starts the next row, then +70.
                For r = 0 To tempSL.Counter
                    If (r + 2) Mod 2 = 0 Then
                        buttonx = 0
                    Else
                        buttonx = 400
                    End If

                    adjud = tempSL.Id(r)
                    dataString1 = game.Data.StringListObj(curcharstringlist).GetData(0, adjud, 2)
                    dataString3 = game.Data.StringListObj(curcharstringlist).GetData(0, adjud, 3)
                    dataString4 = game.Data.StringListObj(curcharstringlist).GetData(0, adjud, 4)
                    myTitle = Helper_GetCharacterJobTitle(adjud, False, False)
                    binlayoutId = Val(game.Data.StringListObj(curcharstringlist).GetData(0, adjud, 12))
                    current_year = CheckGetEventByLib("SE_Present", 531, 0, 0)
                    ' Each portrait carries CHARID set to the member's id, with the value from
                    ' CheckGetEventByLib passed along.
                    Helper_AddPortraitUdsCode(adjud, buttonx + 5, padding, 40, 56, targetRegimeId, 0, "CHARID", adjud, current_year, False, dataString3 & " " & dataString4, "", 0, 0)

                    Dim charnameString As String = ""
                    ' The name is an optional column-2 prefix followed by the first and last names
                    ' from columns 3 and 4.
                    If Len(dataString1) > 0 Then
                        charnameString = charnameString + dataString1 + " "
                    End If
                    charnameString = charnameString + dataString3 + " " + dataString4
                    tempInt = IO_AddTextAndReturnHeight(charnameString, buttonx + 55, padding - 4, 275, IO_ColNr.Black, IO_FontNr.Regular)
                    ' A weight of 10000 or more marks the faction leader: the title gains the
                    ' leader tag (DYN.LEADER when dynastyLevel is above 0) and 10000 is taken off,
                    ' so a leader stored as 10003 shows "Seniority Rank #3".
                    If tempSL.Weight(r) >= 10000 Then
                        If dynastyLevel > 0 Then
                            myTitle = myTitle & ", DYN.LEADER OF " & faction_name
                        Else
                            myTitle = myTitle & ", LEADER OF " & faction_name
                        End If
                        tempSL.Weight(r) = tempSL.Weight(r) - 10000
                    End If
                    myTitle = myTitle & ", Seniority Rank #" & tempSL.Weight(r).ToString
                    IO_AddTextAndReturnHeight(myTitle, buttonx + 55, padding - 4 + tempInt, 275, IO_ColNr.Black, IO_FontNr.Small)

                    If r < tempSL.Counter And buttonx > 100 Then
                        padding = padding + 70
                    End If
                Next
                padding = padding + 70

            End If
        Next

        ' The closing text from Helper_TextExtro is drawn below everything else, at the final
        ' padding.
        titleString = Helper_TextExtro(0, -1)
        IO_AddText(titleString, 0, padding, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

    End Sub

End Class
