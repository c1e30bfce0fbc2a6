' Builds the faction detail popup for one faction of the regime whose turn it is. It reads its
' state from UDS keys: faction, sort mode, selected member, the return event and the tab. It then
' pulls figures from several game string lists and lays out text, portraits and buttons with the
' IO_ helpers. The buttons and hidden fields write the same UDS keys back, so each click rebuilds
' the popup with the new sort or selection. A TAB value of 99 makes the next call clear the output
' and stop.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Math

Partial Public Class EventRelatedClass
    
    Public Sub Hardcoded_Gui_Faction_Popup(ByVal feedback As Integer)
        Dim tl_sl_Set As String = "SE_Data"
        Dim FactionId, CharacterId As Integer
        Dim datahuman As Integer
        Dim leaderid, syn, laws As Integer
        Dim tabnr, popki As Integer
        Dim vote, support, oldShadowFactionId As Integer
        Dim datacharid As Integer
        Dim r, i, u, j, startx, starty, xOffset As Integer
        Dim coltime As Integer
        Dim temp, temp2, tempdesc, temprefmenu, seg1 As String
        Dim temprefevent As Integer
        Dim col As Integer
        Dim tempcommand As Integer
        Dim Success As Integer
        Dim mylist2 As SimpleList
        Dim mylist As SimpleList
        Dim ValueList As SimpleList
        Dim popupnr As Integer
        Dim powerupnr As Integer
        Dim SortMode As Integer
        Dim FactionId_AspectIds_StringListVar, FactionName_StringListVar, FactionData_StringListVar As Integer
        Dim PoliticalData_StringListVar, Character_StringListVar, Events_StringListVar As Integer
        Dim DynastyData_StringListVar As Integer
        Dim saveData_StringlistVar As Integer
        Dim characterIdLevel As Integer
        Dim fanaticLevel As Integer
        Dim feudalLevel As Integer
        Dim traitLevel As Integer
        Dim factionFanaticId, factionFeudalId, factionDynastyId As Integer
        Dim dps, fanaticLvl, lastVoteDone As Integer
        Dim factionName, technologyName, charName As String
        Dim electionTermLength As Integer
        Dim hasFanatic, hasFeudal, hasDynastyFamilies As Boolean
        Dim workLevel As Integer
        Dim soldierLevel As Integer
        Dim leadLevel As Integer
        Dim electionValue As Integer
        Dim nextAllowVote As Integer
        Dim allowPoliticsNow As Boolean
        Dim InternalMemberCount As Integer
        Dim memberCharId As Integer
        Dim techAssaultNumber As Integer
        Dim loyaltyLvl, fCCounter As Integer
        Dim gy As Integer
        Dim To_LeaderCurrentFaction As Integer
        Dim value1 As Integer
        Dim zoneName As String
        Dim lastY As Integer
        Dim selectedCharId As Integer
        'Faction Sort Modes: 1 = Seniority, 2 = Int. Fac/Dyn Rank, 3 = Soc. Standing 
        Success = CheckStringlistID("SE_IO", 158, 0, 0) 'success not really used.
        
        ' Regime id of the side whose turn it is. Every regime-keyed lookup below uses it, and
        ' member filtering checks against it.
        FactionId_AspectIds_StringListVar = game.Data.RegimeObj(game.Data.Turn).id
        Events_StringListVar = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(tl_sl_Set, 191, 0, 0))
        Character_StringListVar = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(tl_sl_Set, 196, 0, 0))
        PoliticalData_StringListVar = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(tl_sl_Set, 204, 0, 0))
        FactionData_StringListVar = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(tl_sl_Set, 200, 0, 0))
        FactionName_StringListVar = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(tl_sl_Set, 202, 0, 0))
        If Me.Helper_PolticsEnabled Then
            saveData_StringlistVar = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID("SE_Politics", 574, 0, 0))
        End If
        DynastyData_StringListVar = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(tl_sl_Set, 388, 0, 0))
        characterIdLevel = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(tl_sl_Set, 210, 0, 0))

        '- Read PoliticalPowerVars
        electionTermLength = Val(game.Data.StringListObj(characterIdLevel).GetData2(0, FactionId_AspectIds_StringListVar, 1, "voteSystem", 2))
        electionValue = Val(game.Data.StringListObj(characterIdLevel).GetData2(0, FactionId_AspectIds_StringListVar, 1, "votePop", 2))
        workLevel = Val(game.Data.StringListObj(characterIdLevel).GetData2(0, FactionId_AspectIds_StringListVar, 1, "voteWorker", 2))
        soldierLevel = Val(game.Data.StringListObj(characterIdLevel).GetData2(0, FactionId_AspectIds_StringListVar, 1, "voteSoldier", 2))
        leadLevel = Val(game.Data.StringListObj(characterIdLevel).GetData2(0, FactionId_AspectIds_StringListVar, 1, "voteLeader", 2))
        lastVoteDone = Val(game.Data.StringListObj(characterIdLevel).GetData2(0, FactionId_AspectIds_StringListVar, 1, "voteLast", 2))
        nextAllowVote = Val(game.Data.StringListObj(characterIdLevel).GetData2(0, FactionId_AspectIds_StringListVar, 1, "votePeriod", 2))

        '- Read FactionBonuses
        factionFanaticId = Val(game.Data.StringListObj(DynastyData_StringListVar).FindRow2(1, 11, 0, FactionId_AspectIds_StringListVar))
        factionFeudalId = Val(game.Data.StringListObj(DynastyData_StringListVar).FindRow2(1, 28, 0, FactionId_AspectIds_StringListVar))
        factionDynastyId = Val(game.Data.StringListObj(DynastyData_StringListVar).FindRow2(1, 29, 0, FactionId_AspectIds_StringListVar))

        If factionFanaticId > -1 Then hasFanatic = True
        If factionFeudalId > -1 Then hasFeudal = True
        If factionDynastyId > -1 Then hasDynastyFamilies = True

        '## UI FactionINFO  --------------------------------------------------------------------------
        memberCharId = Me.Helper_GetCharacterId(FactionId_AspectIds_StringListVar, 8, 0, 0, -1)
        mylist2 = New SimpleList
        allowPoliticsNow = False
        If Me.Helper_PolticsEnabled = True Then allowPoliticsNow = True
        ' The popup's state comes from UDS keys, which the hidden fields and buttons of the
        ' previous rendering set. A missing or non-numeric key becomes 0 through Val.
        FactionId = Val(Me.CheckUDSKey("FACTIONID", "", 0, 0))
        datahuman = Val(Me.CheckUDSKey("CHARID", "", 0, 0))
        oldShadowFactionId = Val(Me.CheckUDSKey("FROMEVENTNR", "", 0, 0))
        tabnr = Val(Me.CheckUDSKey("TAB", "", 0, 0))
        selectedCharId = Val(Me.CheckUDSKey("FACTIONCHARID", "", 0, 0))
        SortMode = Val(Me.CheckUDSKey("FACTIONSORTMODE", "", 0, 0))
        ' An unset sort key reads as 0, so seniority sorting is the default.
        If SortMode < 1 Then SortMode = 1

        ' The output is cleared before the TAB test. A TAB of 99, which both the Back and Exit
        ' buttons write, therefore leaves the popup empty and returns at once.
        Me.SetUDSKey("POPUP", 1)
        Me.IO_AddClear()
        If tabnr = 99 Then
            Exit Sub
        End If

        ' These hidden fields carry the current state into the next rebuild. TAB is reset to 1, so
        ' only the close buttons can make it 99.
        Me.IO_AddHidden("FACTIONID", FactionId)
        Me.IO_AddHidden("TAB", 1)
        Me.IO_AddHidden("CHARID", datahuman)
        Me.IO_AddHidden("FROMEVENTNR", oldShadowFactionId)
        Me.IO_AddHidden("FACTIONSORTMODE", SortMode)
        startx = 50
        starty = 80

        temp = ""
        ' Faction columns read by FactionId: 5 is shown as Happiness, 6 holds the leader's
        ' character id (0 or less means no leader), 11 is the vote percentage and 13 the support
        ' points.
        loyaltyLvl = Val(game.Data.StringListObj(FactionData_StringListVar).GetData(0, FactionId, 5))
        syn = Val(game.Data.StringListObj(FactionData_StringListVar).GetData(0, FactionId, 6))
        vote = Val(game.Data.StringListObj(FactionData_StringListVar).GetData(0, FactionId, 11))
        support = Val(game.Data.StringListObj(FactionData_StringListVar).GetData(0, FactionId, 13))
        popki = 0
        If game.EventRelatedObj.Helper_PolticsEnabled = True Then
            ' Column 16 is read only when politics is enabled; otherwise popki stays 0. Above 0 it
            ' switches the texts and rankings to their dynasty forms.
            popki = Val(game.Data.StringListObj(FactionData_StringListVar).GetData(0, FactionId, 16))
        End If
        mylist2 = New SimpleList
        ' Collects members: characters whose column 13 equals this faction and whose column 5
        ' equals the current regime. Each is added with a sort value that depends on SortMode.
        For r = 0 To game.Data.StringListObj(Character_StringListVar).Length
            If Val(game.Data.StringListObj(Character_StringListVar).Data(r, 13)) = FactionId Then
                To_LeaderCurrentFaction = Val(game.Data.StringListObj(Character_StringListVar).Data(r, 5))
                If To_LeaderCurrentFaction = FactionId_AspectIds_StringListVar Then
                    leaderid = Val(game.Data.StringListObj(Character_StringListVar).Data(r, 34))
                    CharacterId = Val(game.Data.StringListObj(Character_StringListVar).Data(r, 0))
                    If SortMode = 1 Then
                        value1 = Me.Helper_GetCharacterSeniorityRanking(FactionId_AspectIds_StringListVar, CharacterId, 0) 'seniority
                    ElseIf SortMode = 2 Then
                        ' In internal-rank mode a faction with popki above 0 is ranked by dynasty
                        ' ranking instead of internal faction ranking.
                        If popki > 0 Then
                            value1 = Me.republicaObj.Helper_GetInternalDynastyRanking(CharacterId) 'dyn
                        Else
                            value1 = Me.republicaObj.Helper_GetInternalFactionRanking(CharacterId) 'internal fac rank
                            value1 = value1
                        End If
                    ElseIf SortMode = 3 Then
                        laws = game.EventRelatedObj.Helper_GetCharacterSocialStandingRanking(FactionId_AspectIds_StringListVar, CharacterId) 'social standing
                        value1 = laws
                    End If
                    ' The ranking value is stored as the entry's weight. The member list reads it
                    ' back later, both as the displayed rank and as the leader marker.
                    mylist2.Add(CharacterId, value1, 0, 0, 0, 0, 0, True, False)
                End If
            End If
        Next r
        mylist2.ReverseSort()
        ' Counter is the last index, as the loops over 0 To Counter show, so adding 1 gives the
        ' number of members.
        InternalMemberCount = mylist2.Counter + 1

        '## FACTION BASIC INFOS ------------------------------------------------------------------------------
        charName = game.Data.StringListObj(FactionData_StringListVar).GetData(0, FactionId, 4)
        technologyName = game.Data.StringListObj(FactionData_StringListVar).GetData(0, FactionId, 10)
        factionName = technologyName
        ' Top y shared by the five side columns (traits, sector, PROF., POWER BASE, REL.). With
        ' starty 80 it is 111, so these columns start level with the details text, not under the
        ' heading.
        techAssaultNumber = starty + 11 + 20
        temp = charName & " (" & technologyName & ")" & vbCrLf

        ' Drawn at starty - 85, which is -5 for the default starty of 80, above the content area.
        Me.IO_AddText(temp, startx - 5, starty - 85, 800, Me.IO_ColNr.Black, Me.IO_FontNr.Header, False, False, False, False)

        starty += 23
        temp = "FACTION DETAILS"
        starty += Me.IO_AddTextAndReturnHeight(temp, startx - 2, starty - 2, 675, IO_ColNr.Black, IO_FontNr.SmallerHeader)

        temp = ""
        temp = temp & "Vote: " & vote.ToString & "%" & vbCrLf
        temp = temp & "Members: " & InternalMemberCount.ToString & vbCrLf
        temp = temp & "Happiness: " & loyaltyLvl.ToString & vbCrLf

        If Me.Helper_PolticsEnabled Then
            ' vote is reused here for column 15 and shown as an offset from 50. For example, 62
            ' gives "Populism: +12", 40 gives "Populism: -10" and 50 gives "Populism: 0".
            vote = Val(game.Data.StringListObj(FactionData_StringListVar).GetData(0, FactionId, 15))
            If vote > 50 Then
                temp = temp & "Populism: +" & (vote - 50).ToString & vbCrLf
            Else
                temp = temp & "Populism: " & (vote - 50).ToString & vbCrLf
            End If

            temp = temp & "Voterblock Compatibility: "
            ' Eight compatibility values are read from the politics save list by faction and index
            ' 1 to 8. Each gets a short label. Positive values get a "+", while zero and negative
            ' values print as they are.
            For i = 1 To 8
                value1 = Val(game.Data.StringListObj(saveData_StringlistVar).GetData2(0, FactionId, 1, i, 2))
                If i = 1 Then temp = temp & "Pop: "
                If i = 2 Then temp = temp & "Work: "
                If i = 3 Then temp = temp & "App: "
                If i = 4 Then temp = temp & "Sol: "
                If i = 5 Then temp = temp & "Trad: "
                If i = 6 Then temp = temp & "Lead: "
                If i = 7 Then temp = temp & "CabL: "
                If i = 8 Then temp = temp & "Mil: "
                If value1 <= 0 Then
                    temp = temp & value1.ToString
                ElseIf value1 > 0 Then
                    temp = temp & "+" & value1.ToString
                End If
                temp = temp & " "
            Next
            temp = temp & vbCrLf
        End If

        'Ideology
        fanaticLevel = Val(game.Data.StringListObj(characterIdLevel).GetData2(0, FactionId_AspectIds_StringListVar, 1, "fanaticLevel", 2))
        factionFeudalId = Val(game.Data.StringListObj(characterIdLevel).GetData2(0, FactionId_AspectIds_StringListVar, 1, "feudalLevel", 2))

        If syn > 0 Then
            ' syn is a character id. Columns 3 and 4 of its character row give the two name parts
            ' used in the leader line.
            charName = game.Data.StringListObj(Character_StringListVar).GetData(0, syn, 3)
            technologyName = game.Data.StringListObj(Character_StringListVar).GetData(0, syn, 4)
            If popki > 0 Then
                'This a feudal character
                temp = temp & "Dynasty Leader: " & charName & " " & technologyName & " (Primus Inter Pares)" & vbCrLf
                ' A dynasty faction in a regime with a feudal row also lists its fiefs. These are
                ' entries of the second feudal query whose Data1 is this faction and whose Data2
                ' is below 1, named from column 7 of list 123.
                If hasFeudal = True Then
                    'This is the faction with the feudal system.. display potential dynasty choice info.
                    mylist = republicaObj.CheckBestFactionsOrZonesForFeudal(FactionId_AspectIds_StringListVar, factionFeudalId, True, False, False, False, False)
                    ' The score is the weight that FindWeight returns for this faction in the
                    ' ranking list from CheckBestFactionsOrZonesForFeudal.
                    dps = mylist.FindWeight(FactionId, -1, -1, -1, -1, -1)
                    temp = temp & "Dynasty Potential Score (DPS): " & dps.ToString & vbCrLf
                    mylist = republicaObj.CheckBestFactionsOrZonesForFeudal(FactionId_AspectIds_StringListVar, factionFeudalId, False, True, False, False, False)

                    temprefmenu = ""
                    gy = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(tl_sl_Set, 123, 0, 0))

                    fCCounter = 0
                    For j = 0 To mylist.Counter
                        If mylist.Data2(j) < 1 And mylist.Data1(j) = FactionId Then
                            ' A separator is added only once some text exists, so the first fief
                            ' name has no leading comma.
                            If temprefmenu.Length > 1 Then temprefmenu = temprefmenu & ", "
                            temprefmenu = temprefmenu & game.Data.StringListObj(gy).GetData(0, mylist.Id(j), 7)

                            fCCounter = fCCounter + 1

                        End If
                    Next
                    ' The fief line is omitted when no entry matched.
                    If fCCounter > 0 Then
                        temp = temp & fCCounter.ToString & " Dynasty Fiefs: " & temprefmenu & "." & vbCrLf
                    End If

                Else
                    temp = temp & "Leader: " & charName & " " & technologyName
                    temp = temp & vbCrLf
                    If Me.Helper_PolticsEnabled Then
                        mylist = republicaObj.CheckBestFactionsOrZonesForFeudal(FactionId_AspectIds_StringListVar, factionFeudalId, True, False, False, False, False)
                        dps = mylist.FindWeight(FactionId, -1, -1, -1, -1, -1)
                        temp = temp & "Dynasty Potential Score (DPS): " & dps.ToString & vbCrLf

                        mylist = republicaObj.CheckBestFactionsForFanatic(FactionId_AspectIds_StringListVar, fanaticLevel)
                        dps = mylist.FindWeight(FactionId, -1, -1, -1, -1, -1)
                        temp = temp & "Fanatical Potential Score (FPS): " & dps.ToString & vbCrLf
                    End If
                End If
            Else
                If Me.Helper_PolticsEnabled Then
                    temp = temp & "Leader: " & charName & " " & technologyName
                    ' Column 17 is the fanatic level, appended to the leader line only when it is
                    ' positive.
                    fanaticLvl = Val(game.Data.StringListObj(FactionData_StringListVar).GetData(0, FactionId, 17))
                    If fanaticLvl > 0 Then temp = temp & " (Fanatic Level " & fanaticLvl.ToString & ")"
                    temp = temp & vbCrLf

                    mylist = republicaObj.CheckBestFactionsOrZonesForFeudal(FactionId_AspectIds_StringListVar, factionFeudalId, True, False, False, False, False)
                    dps = mylist.FindWeight(FactionId, -1, -1, -1, -1, -1)
                    temp = temp & "Dynasty Potential Score (DPS): " & dps.ToString & vbCrLf

                    mylist = republicaObj.CheckBestFactionsForFanatic(FactionId_AspectIds_StringListVar, fanaticLevel)
                    dps = mylist.FindWeight(FactionId, -1, -1, -1, -1, -1)
                    temp = temp & "Fanatical Potential Score (FPS): " & dps.ToString & vbCrLf

                Else
                    temp = temp & "Leader: " & charName & " " & technologyName & vbCrLf
                End If
            End If

        Else

            ' Without a leader the DPS and FPS lines still appear when politics is enabled, so
            ' they are computed for every faction.
            temp = temp & "Leader: none" & vbCrLf
            If Me.Helper_PolticsEnabled Then
                mylist = republicaObj.CheckBestFactionsOrZonesForFeudal(FactionId_AspectIds_StringListVar, factionFeudalId, True, False, False, False, False)
                dps = mylist.FindWeight(FactionId, -1, -1, -1, -1, -1)
                temp = temp & "Dynasty Potential Score (DPS): " & dps.ToString & vbCrLf

                mylist = republicaObj.CheckBestFactionsForFanatic(FactionId_AspectIds_StringListVar, fanaticLevel)
                dps = mylist.FindWeight(FactionId, -1, -1, -1, -1, -1)
                temp = temp & "Fanatical Potential Score (FPS): " & dps.ToString & vbCrLf
            End If
        End If
        ' Support points appear only when positive.
        If support > 0 Then temp = temp & "Support Points: " & support.ToString & vbCrLf
        If allowPoliticsNow = True Then
            temp = temp & "Voting Rights Support: "
            ' Maps the eight positions to political-system codes 1, 2, 4, 6, 101, 201, 301 and
            ' 401. feudalLevel is reused to hold the code. Each code's attitude list gives this
            ' faction's Data2 value as a percentage.
            For r = 1 To 8
                seg1 = ""
                If r = 1 Then
                    seg1 = "Pop"
                    feudalLevel = 1
                End If
                If r = 2 Then
                    seg1 = "Workers"
                    feudalLevel = 2
                End If

                If r = 3 Then
                    seg1 = "Soldiers"
                    feudalLevel = 4
                End If

                If r = 4 Then
                    seg1 = "Leaders"
                    feudalLevel = 6
                End If
                If r = 5 Then
                    seg1 = "ClassVote"
                    feudalLevel = 101
                End If
                If r = 6 Then
                    seg1 = "Syndic Compu"
                    feudalLevel = 201
                    ' Codes from 201 on go on a new "Radicalism:" line. No comma is added before
                    ' the first item of either line, at r = 1 and r = 6.
                    temp = temp & vbCrLf & "Radicalism: "
                End If
                If r = 7 Then
                    seg1 = "Feudal Code"
                    feudalLevel = 301
                End If
                If r = 8 Then
                    seg1 = "Glorification"
                    feudalLevel = 401
                End If

                mylist = republicaObj.Helper_GetFactionsPolticalSystemChangeAttitude(feudalLevel, 1, True)
                ' FindData looks up FactionId and returns its Data2 field, as the 2 selects.
                value1 = mylist.FindData(FactionId, 2)
                If (r <> 1 And r <> 6) Then temp = temp & ", "
                temp = temp & seg1 & ": " & value1.ToString & "%"
            Next r
        End If


        ' The left column is 875 wide and drawn after the side columns' positions are fixed. Its
        ' height moves starty to the bottom of the details text.
        starty += Me.IO_AddTextAndReturnHeight(temp, startx, starty, 875, Me.IO_ColNr.Black, Me.IO_FontNr.Regular)


        coltime = starty
        starty = techAssaultNumber
        temp = vbCrLf


        ' Trait rows are matched by column 0 equal to FactionId. Column 1 is the trait text, with
        ' its first letter capitalised, and column 2 is a level from 1 to 6.
        For u = 0 To game.Data.StringListObj(FactionName_StringListVar).Length
            If Val(game.Data.StringListObj(FactionName_StringListVar).Data(u, 0)) = FactionId Then
                temp2 = game.Data.StringListObj(FactionName_StringListVar).Data(u, 1)
                temp2 = Left(temp2, 1).ToUpper & Mid(temp2, 2)
                traitLevel = Val(game.Data.StringListObj(FactionName_StringListVar).Data(u, 2))
                ' Levels 1–3 show as "---", "--", "-" and 4–6 as "+", "++", "+++". Any other level
                ' leaves the trait out.
                If traitLevel = 1 Then temp = temp & temp2 & " ---" & vbCrLf
                If traitLevel = 2 Then temp = temp & temp2 & " --" & vbCrLf
                If traitLevel = 3 Then temp = temp & temp2 & " -" & vbCrLf
                If traitLevel = 4 Then temp = temp & temp2 & " +" & vbCrLf
                If traitLevel = 5 Then temp = temp & temp2 & " ++" & vbCrLf
                If traitLevel = 6 Then temp = temp & temp2 & " +++" & vbCrLf
            End If
        Next u

        starty += Me.IO_AddTextAndReturnHeight(temp, startx + 200, starty, 375, Me.IO_ColNr.Black, Me.IO_FontNr.Regular)
        starty = techAssaultNumber

        ' ValueList entries 0, 1 and 2 match the three sector rows. For each, Data2 is printed as
        ' PROF., Data1 as the power-base level and Weight as REL.
        ValueList = Helper_GetFactionPowerBase(FactionId)

        temp = "SECTOR" & vbCrLf
        temp = temp & "Zone Administration" & vbCrLf
        temp = temp & "National Government" & vbCrLf
        temp = temp & "Military Hierarchy"

        starty += Me.IO_AddTextAndReturnHeight(temp, startx + 390, starty, 375, Me.IO_ColNr.Black, Me.IO_FontNr.Regular)
        starty = techAssaultNumber
        temp = "PROF." & vbCrLf

        ' Positive values get an explicit "+". Zero and negatives print unchanged, so, for
        ' example, 3 becomes "+3" and -2 stays "-2".
        If ValueList.Data2(0) > 0 Then
            temp = temp & "+"
        End If
        temp = temp & ValueList.Data2(0).ToString & vbCrLf
        If ValueList.Data2(1) > 0 Then
            temp = temp & "+"
        End If
        temp = temp & ValueList.Data2(1).ToString & vbCrLf
        If ValueList.Data2(2) > 0 Then
            temp = temp & "+"
        End If
        temp = temp & ValueList.Data2(2).ToString

        starty += Me.IO_AddTextAndReturnHeight(temp, startx + 550, starty, 375, Me.IO_ColNr.Black, Me.IO_FontNr.Regular)
        starty = techAssaultNumber
        temp = "POWER BASE" & vbCrLf
        ' Levels 0–5 map to words. Any value outside that range shows as "None", the default given
        ' before the checks.
        For j = 0 To 2
            temp2 = "None"
            If ValueList.Data1(j) = 0 Then temp2 = "None"
            If ValueList.Data1(j) = 1 Then temp2 = "Very Weak"
            If ValueList.Data1(j) = 2 Then temp2 = "Weak"
            If ValueList.Data1(j) = 3 Then temp2 = "Average"
            If ValueList.Data1(j) = 4 Then temp2 = "Strong"
            If ValueList.Data1(j) = 5 Then temp2 = "Very Strong"
            temp = temp & temp2
            If j < 2 Then temp = temp & vbCrLf
        Next j

        starty += Me.IO_AddTextAndReturnHeight(temp, startx + 610, starty, 375, Me.IO_ColNr.Black, Me.IO_FontNr.Regular)
        starty = techAssaultNumber
        temp = "REL." & vbCrLf

        If ValueList.Weight(0) > 0 Then
            temp = temp & "+"
        End If
        temp = temp & ValueList.Weight(0).ToString & vbCrLf

        If ValueList.Weight(1) > 0 Then
            temp = temp & "+"
        End If
        temp = temp & ValueList.Weight(1).ToString & vbCrLf

        If ValueList.Weight(2) > 0 Then
            temp = temp & "+"
        End If
        temp = temp & ValueList.Weight(2).ToString

        starty += Me.IO_AddTextAndReturnHeight(temp, startx + 730, starty, 375, Me.IO_ColNr.Black, Me.IO_FontNr.Regular)

        ' The member section starts below the lower of the details text and the side columns.
        If coltime > starty Then starty = coltime
        If InternalMemberCount > 0 Then
            starty += 10
        End If
        tempdesc = ""
        ' lastY records where the member section starts. The selected-leader panel on the right is
        ' drawn from the same y.
        lastY = starty
        temp = "FACTION MEMBER LEADERS"
        starty += Me.IO_AddTextAndReturnHeight(temp, startx, starty, 675, Me.IO_ColNr.Black, Me.IO_FontNr.SmallerHeader)
        starty += 7
        ' Each sort button writes its mode into FACTIONSORTMODE and raises the SE_Present event
        ' 1761. col = 1 highlights the active mode.
        popupnr = CheckGetEventByLib("SE_Present", 1761, 0, 0)
        col = 0
        If SortMode = 1 Then col = 1
        Me.IO_AddButton("SENIORITY SORT", startx, starty, 150, "FACTIONSORTMODE", 1, col, "Sort member Leader on Seniority Ranking.", popupnr, 3)
        col = 0
        If SortMode = 2 Then col = 1
        Me.IO_AddButton("INTERNAL RANK SORT", startx + 160, starty, 200, "FACTIONSORTMODE", 2, col, "Sort member Leader on their Internal Faction Ranking (or in case of a Dynasty on Dynastic Ranking).", popupnr, 3)
        col = 0
        If SortMode = 3 Then col = 1
        Me.IO_AddButton("SOCIAL STANDING RANK SORT", startx + 370, starty, 300, "FACTIONSORTMODE", 3, col, "Sort member Leader on their Social Standing Ranking.", popupnr, 3)

        starty = starty + 40

        For r = 0 To mylist2.Counter
            ' Members are laid out in two columns. Even r goes left with xOffset 0 and odd r goes
            ' right with xOffset 350. starty moves down 70 only after a right-column entry, so r =
            ' 0 and r = 1 share a row.
            If (r + 2) Mod 2 = 0 Then
                xOffset = 0
            Else
                xOffset = 350

            End If
            datacharid = mylist2.Id(r)
            If selectedCharId < 1 Then selectedCharId = datacharid
            If selectedCharId = datacharid Then
                ' The selected member is marked with a tinted block behind its entry.
                Me.IO_AddTemporaryPic(startx + xOffset, starty - 4, 340, 65, "shadow/random/whiteblock4.png", System.Drawing.Color.FromArgb(60, 0, 255, 255), 0)
            End If
            temp = game.Data.StringListObj(Character_StringListVar).GetData(0, datacharid, 2)
            temp2 = game.Data.StringListObj(Character_StringListVar).GetData(0, datacharid, 3)
            technologyName = game.Data.StringListObj(Character_StringListVar).GetData(0, datacharid, 4)
            zoneName = Me.Helper_GetCharacterJobTitle(datacharid, False, False)
            tempcommand = Val(game.Data.StringListObj(Character_StringListVar).GetData(0, datacharid, 12))
            popupnr = CheckGetEventByLib("SE_Present", 1761, 0, 0)
            ' Clicking the portrait sets FACTIONCHARID to this character and raises the same popup
            ' event as the SEL button.
            Me.Helper_AddPortraitUdsCode(datacharid, startx + xOffset + 5, starty, 40, 56, FactionId_AspectIds_StringListVar, 0, "FACTIONCHARID", datacharid, popupnr, False, temp2 & " " & technologyName, "", 0, 0)

            temprefmenu = ""
            ' Column 2 is put in front of the name only when it is not empty, so the name has no
            ' leading space.
            If temp.Length > 0 Then temprefmenu = temprefmenu & temp & " "
            temprefmenu = temprefmenu & temp2 & " " & technologyName
            ' The returned height of the name text places the job-title line directly beneath it.
            temprefevent = Me.IO_AddTextAndReturnHeight(temprefmenu, startx + xOffset + 55, starty - 4, 275, IO_ColNr.Black, IO_FontNr.Regular)

            ' A weight of 10000 or more marks the faction leader. The marker is added to the title
            ' and subtracted, so the rank number shown is the plain ranking. For example, 10003
            ' shows "LEADER OF …, … Rank #3".
            If mylist2.Weight(r) >= 10000 Then
                If popki > 0 Then
                    zoneName = zoneName & ", PRIMUS OF " & factionName
                Else
                    zoneName = zoneName & ", LEADER OF " & factionName
                End If
                ' This changes the weight inside mylist2 itself. The list is not read again for
                ' sorting in this call.
                mylist2.Weight(r) -= 10000
            End If

            If SortMode = 1 Then
                zoneName = zoneName & ", Seniority Rank #" & mylist2.Weight(r).ToString
            ElseIf SortMode = 2 Then
                zoneName = zoneName & ", Intern.Fac. Rank #" & mylist2.Weight(r).ToString
            ElseIf SortMode = 3 Then
                zoneName = zoneName & ", Soc.Standing Rank #" & mylist2.Weight(r).ToString
            End If
            Me.IO_AddTextAndReturnHeight(zoneName, startx + xOffset + 55, starty - 4 + temprefevent, 275, IO_ColNr.Black, IO_FontNr.Small)
            Me.IO_AddButton("SEL", startx + 292 + xOffset, starty - 12, 45, "FACTIONCHARID", datacharid, 0, "Select this Leader.", popupnr, 3)
            ' On the last member no extra row is added, so a trailing right-column entry leaves
            ' starty on its own row.
            If r < mylist2.Counter And xOffset > 100 Then starty += 70

        Next
        Me.IO_AddHidden("FACTIONCHARID", selectedCharId)

        starty = lastY
        If selectedCharId > 0 Then
            datacharid = selectedCharId

            startx = 745

            ' The panel height grows with the member count. For example, 4 members give 100 + 4 ×
            ' 32 = 228.
            Me.IO_AddTemporaryPic(startx - 5, starty - 10, 250, 100 + (mylist2.Counter + 1) * 32, "shadow/random/whiteblock4.png", System.Drawing.Color.FromArgb(60, 150, 150, 150), 0)
            temp2 = game.Data.StringListObj(Character_StringListVar).GetData(0, datacharid, 3)
            technologyName = game.Data.StringListObj(Character_StringListVar).GetData(0, datacharid, 4)
            tempdesc = temp2 & " " & technologyName & vbCrLf & "internal vote support"
            starty += Me.IO_AddTextAndReturnHeight(tempdesc, startx, starty, 675, Me.IO_ColNr.Black, Me.IO_FontNr.SmallerHeader)

            starty += 30
            temprefmenu = ""
            ' temprefmenu is passed in empty and tested afterwards. When it is still empty, a
            ' fallback message is chosen based on whether the faction has only one member.
            republicaObj.GetInternalVotes(temprefmenu, FactionId, datacharid, False, 1, False)
            If temprefmenu.Length < 1 Then
                If mylist2.Counter = 0 Then
                    temprefmenu = "1 member Faction has no internal politics"
                Else
                    temprefmenu = "Not getting any votes from others."
                End If
            End If
            If temprefmenu.Length > 1 Then
                starty += Me.IO_AddTextAndReturnHeight(temprefmenu, startx, starty, 675, IO_ColNr.Black, IO_FontNr.Small)
            End If
        End If

        starty = starty + 15

        ' FROMEVENTNR decides where the close button leads. A positive value raises that
        ' SE_Present event, and otherwise event 1761 is used. Both buttons set TAB to 99, which
        ' clears and ends the next call.
        If oldShadowFactionId > 0 Then
            powerupnr = CheckGetEventByLib("SE_Present", oldShadowFactionId, 0, 0)
            Me.IO_AddButton("Back", 940, 30, 150, "TAB", 99, 0, "Click to close tech detail popup", powerupnr, 0)

        Else
            powerupnr = CheckGetEventByLib("SE_Present", 1761, 0, 0)
            Me.IO_AddButton("Exit", 940, 30, 150, "TAB", 99, 0, "Click to close tech detail popup", powerupnr, 0)
        End If
        starty = starty + 25
    End Sub
    
End Class
