' Builds the bottom info panel for the selected regime by reading game string-list tables and
' drawing text blocks with IO_AddTextAndReturnHeight. Helper_Regime_Info_For_Bottom draws a header
' with the owner name, then a diplomacy table, a status label and tariffs, then profile, culture
' and politics/factions columns. Each column shifts infoLeft and restarts at a saved top so they
' line up. The regime's recon value gates how much each column reveals.
' Helper_Regime_Profile_Formatted turns three groups of three regime values into one text label
' each for the profile column, while Helper_Regime_Profile returns the same nine raw values
' unlabelled.
Option Strict Off
Option Explicit On

Partial Public Class EventRelatedClass


    Sub Helper_Regime_Info_For_Bottom(ByVal regNr As Integer)

        Dim st As String
        Dim st2 As String
        Dim rec As Integer
        Dim uncertainID As Boolean
        Dim ownerName As String

        ' Each table lookup takes two steps: CheckStringlistID's result goes to GetStringListByID,
        ' and that second value (the ...IDID variables) is the index into game.Data.StringListObj
        ' used by every later read.
        Dim StIO_ID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim StIOID As Integer = game.HandyFunctionsObj.GetStringListByID(StIO_ID)

        Dim nr As Integer, factionTypeNr As Integer
        Dim stPresentID As Integer = CheckStringlistID("SE_Present", 165, 0, 0)

        Dim infoDataID As Integer = CheckStringlistID("SE_Data", 143, 0, 0)
        Dim infoDataIDID As Integer = game.HandyFunctionsObj.GetStringListByID(infoDataID)

        Dim stMainListID As Integer = CheckStringlistID("SE_Data", 196, 0, 0)
        Dim stMainListIDID As Integer = game.HandyFunctionsObj.GetStringListByID(stMainListID)

        Dim stFacRolesID As Integer = CheckStringlistID("SE_Data", 204, 0, 0)
        Dim stFacRolesIDID As Integer = game.HandyFunctionsObj.GetStringListByID(stFacRolesID)

        Dim stFactionsID As Integer = CheckStringlistID("SE_Data", 210, 0, 0)
        Dim stFactionsIDID As Integer = game.HandyFunctionsObj.GetStringListByID(stFactionsID)

        Dim stRelationID As Integer = CheckStringlistID("SE_Data", 288, 0, 0)
        Dim stRelationIDID As Integer = game.HandyFunctionsObj.GetStringListByID(stRelationID)
        Dim stDiplomacyID As Integer = CheckStringlistID("SE_Data", 275, 0, 0)
        Dim stDiplomacyIDID As Integer = game.HandyFunctionsObj.GetStringListByID(stDiplomacyID)
        Dim stStatsID As Integer = CheckStringlistID("SE_Data", 297, 0, 0)
        Dim stStatsIDID As Integer = game.HandyFunctionsObj.GetStringListByID(stStatsID)

        Dim stCultureID As Integer = CheckStringlistID("SE_Data", 306, 0, 0)
        Dim stCultureIDID As Integer = game.HandyFunctionsObj.GetStringListByID(stCultureID)
        Dim stCultureGroupID As Integer = CheckStringlistID("SE_Data", 310, 0, 0)
        Dim stCultureGroupIDID As Integer = game.HandyFunctionsObj.GetStringListByID(stCultureGroupID)

        Dim stFacTypeID As Integer = CheckStringlistID("SE_Data", 406, 0, 0)
        Dim stFacTypeIDID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(stFacTypeID)

        Dim stFactionsMainID As Integer = CheckStringlistID("SE_Data", 200, 0, 0)
        Dim stFactionsMainIDID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(stFactionsMainID)

        Dim stFacPropsID As Integer = CheckStringlistID("SE_Data", 202, 0, 0)
        Dim stFacPropsIDID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(stFacPropsID)
        Dim stStructureID As Integer = CheckStringlistID("SE_Data", 388, 0, 0)
        Dim stStructureIDID As Integer = game.HandyFunctionsObj.GetStringListByID(stStructureID)

        ' rec is the regime's id, which keys all table reads, while regNr is the array index used
        ' for RegimeObj and RegimeRel.
        rec = game.Data.RegimeObj(regNr).id

        Dim powPars As Boolean
        Dim powSeat As Boolean
        Dim powSen As Boolean

        Dim voteSystem As Integer
        Dim votePop As Integer
        Dim voteWorker As Integer
        Dim voteSoldier As Integer
        Dim voteLeader As Integer
        Dim voteLast As Integer
        Dim votePer As Integer

        ' Vote settings are read from the factions table by regime id, with the key in column 1
        ' and the value in column 2; Val turns non-numeric text into 0.
        voteSystem = Val(game.Data.StringListObj(stFactionsIDID).GetData2(0, rec, 1, "voteSystem", 2))
        votePop = Val(game.Data.StringListObj(stFactionsIDID).GetData2(0, rec, 1, "votePop", 2))
        voteWorker = Val(game.Data.StringListObj(stFactionsIDID).GetData2(0, rec, 1, "voteWorker", 2))
        voteSoldier = Val(game.Data.StringListObj(stFactionsIDID).GetData2(0, rec, 1, "voteSoldier", 2))
        voteLeader = Val(game.Data.StringListObj(stFactionsIDID).GetData2(0, rec, 1, "voteLeader", 2))
        voteLast = Val(game.Data.StringListObj(stFactionsIDID).GetData2(0, rec, 1, "voteLast", 2))
        votePer = Val(game.Data.StringListObj(stFactionsIDID).GetData2(0, rec, 1, "votePeriod", 2))

        Dim found As Integer
        Dim found2 As Integer
        Dim found3 As Integer

        ' A search result above -1 means a matching structure row exists for this regime; the
        ' three flags only choose the POLITICS label further down.
        found = Val(game.Data.StringListObj(stStructureIDID).FindRow2(1, 11, 0, rec)) 'party - party id (also faction id)
        found2 = Val(game.Data.StringListObj(stStructureIDID).FindRow2(1, 28, 0, rec))
        found3 = Val(game.Data.StringListObj(stStructureIDID).FindRow2(1, 29, 0, rec))

        If found > -1 Then powPars = True
        If found2 > -1 Then powSen = True
        If found3 > -1 Then powSeat = True

        Dim recVision As Integer
        ' recVision is the id of the regime whose turn it is, the viewer; diplomacy reads pass it
        ' before rec for the viewer's side, and the AI mood reads pass it after rec for the
        ' reverse side.
        recVision = game.Data.RegimeObj(game.Data.Turn).id


        ' The owner is taken from the selected hex, not from regNr; an "unclear" owner in any
        ' letter case sets uncertainID, which skips the diplomacy block and all later columns.
        ownerName = Helper_GetOwnerNameForGuiDisplay(game.SelectX, game.SelectY)
        If LCase(ownerName) = "unclear" Then uncertainID = True

        ' Only the header text changes here; with regNr at -1 neither diplomacy branch runs, so
        ' recon and diploRel stay 0.
        If regNr <= -1 Then
            ownerName = "No regime selected"
        End If

        Dim recon As Integer
        Dim diploRel As Integer

        Dim infoLeft As Integer
        Dim infoTop As Integer
        Dim infoWordWrap As Integer
        ' infoLeft is the x position, infoTop the running y and infoWordWrap the width; adding
        ' each returned height to infoTop stacks blocks downward.
        infoLeft = 138
        infoWordWrap = 300
        infoTop = 10
        infoTop += IO_AddTextAndReturnHeight(ownerName, infoLeft - 1, infoTop, infoWordWrap, IO_ColNr.Black, IO_FontNr.RegularBigger)

        'relation
        infoTop += 6

        ' Every later column resets to this saved y so all columns start just below the header.
        Dim infoTopStandard As Integer = infoTop

        If uncertainID = True Then
            infoWordWrap = 900
            infoTop += IO_AddTextAndReturnHeight("There is uncertainty about who owns the selected hex.", infoLeft, infoTop, infoWordWrap, IO_ColNr.Black, IO_FontNr.Regular)
            recon = 0
            diploRel = 2
        Else
            If regNr = game.Data.Turn Then
                infoTop += IO_AddTextAndReturnHeight("You have selected your own regime.", infoLeft, infoTop, infoWordWrap, IO_ColNr.Black, IO_FontNr.Regular)
                ' 9999 exceeds every recon threshold used below (the highest is 6), and diploRel 1
                ' selects the full major-regime layout in all columns.
                recon = 9999
                diploRel = 1
            ElseIf regNr > -1 Then

                ' diploRel comes from column 1 of the regime's info row; 1 shows as Major, 2 as
                ' Minor, 4 as UNCLEAR in the status label, anything else as "-".
                diploRel = Val(game.Data.StringListObj(infoDataIDID).GetData(0, rec, 1))

                ' With fog of war off the stored recon is overridden so everything is revealed.
                recon = Val(game.Data.StringListObj(stDiplomacyIDID).GetData3(0, recVision, 1, rec, 2, "recon", 3))
                If game.Data.FOWOn = False Then
                    recon = 9999
                End If
                Dim diploComm As Integer
                Dim diploTrade As Integer
                Dim diploPres As Integer
                Dim diploPact As Integer

                Dim aiStoryMode As Integer
                Dim aiHatred As Integer
                Dim aiLove As Integer
                Dim aiDipClear As Integer

                Dim impTar As Integer
                Dim expTar As Integer

                Dim rel As Integer 'relation number

                rel = Val(game.Data.StringListObj(stDiplomacyIDID).GetData3(0, recVision, 1, rec, 2, "relation", 3))

                diploComm = Val(game.Data.StringListObj(stDiplomacyIDID).GetData3(0, recVision, 1, rec, 2, "diprel", 3))
                diploTrade = Val(game.Data.StringListObj(stDiplomacyIDID).GetData3(0, recVision, 1, rec, 2, "diptrade", 3))
                diploPres = Val(game.Data.StringListObj(stDiplomacyIDID).GetData3(0, recVision, 1, rec, 2, "dipres", 3))
                diploPact = Val(game.Data.StringListObj(stDiplomacyIDID).GetData3(0, recVision, 1, rec, 2, "dippact", 3))


                ' Import and export tariffs come from the stats row for viewer and target, columns
                ' 2 and 3.
                impTar = Val(game.Data.StringListObj(stStatsIDID).GetData2(0, recVision, 1, rec, 2))
                expTar = Val(game.Data.StringListObj(stStatsIDID).GetData2(0, recVision, 1, rec, 3))

                ' top tracks the bottom of the left label block and becomes infoTop at the end of
                ' this branch.
                Dim top As Integer = infoTop


                ' st holds labels and st2 the matching values drawn 95 px to the right, so both
                ' must have the same line count: eight lines for a major regime, five otherwise.
                st = "TYPE" & vbNewLine
                st &= "REL" & vbNewLine
                st &= "RECON" & vbNewLine


                If diploRel = 1 Then
                    st &= "COMM" & vbNewLine
                    st &= "TRADE" & vbNewLine
                    st &= "RES" & vbNewLine
                    st &= "MIL.PACT" & vbNewLine
                Else
                    ' master is checked before protector; the value column repeats this order so
                    ' label and value refer to the same regime.
                    Dim friendID As Integer = Val(game.Data.StringListObj(stFactionsIDID).GetData2(0, rec, 1, "protector", 2))
                    Dim masterID As Integer = Val(game.Data.StringListObj(stFactionsIDID).GetData2(0, rec, 1, "master", 2))
                    If masterID > 0 Then
                        st &= "MASTER"
                    ElseIf friendID > 0 Then
                        st &= "PROTECT"
                    Else
                        st &= "FRIEND"
                    End If

                    st &= vbNewLine

                End If

                st &= "IMP.TAR"

                If diploRel = 1 Then
                    st2 = "Major"
                ElseIf diploRel = 2 Then
                    st2 = "Minor"
                Else
                    st2 = "-"
                End If


                st2 &= vbNewLine

                st2 &= rel.ToString & vbNewLine
                st2 &= recon.ToString & vbNewLine

                If diploRel = 1 Then


                    ' Codes 0 to 3 map to words; any other code adds nothing, but the line break
                    ' that follows still keeps the rows aligned.
                    If diploComm = 0 Then
                        st2 &= "-"
                    ElseIf diploComm = 1 Then
                        st2 &= "open comm"
                    ElseIf diploComm = 2 Then
                        st2 &= "embassy"
                    ElseIf diploComm = 3 Then
                        st2 &= "cult.exchange"
                    End If

                    st2 &= vbNewLine


                    If diploTrade = 0 Then
                        st2 &= "-"
                    ElseIf diploTrade = 1 Then
                        st2 &= "trade"
                    ElseIf diploTrade = 2 Then
                        st2 &= "free trade"
                    ElseIf diploTrade = 3 Then
                        st2 &= "open border"
                    End If

                    st2 &= vbNewLine

                    If diploPres = 0 Then
                        st2 &= "-"
                    ElseIf diploPres = 1 Then
                        st2 &= "cooperation"
                    ElseIf diploPres = 2 Then
                        st2 &= "exchange"
                    ElseIf diploPres = 3 Then
                        st2 &= "joint effort"
                    End If

                    st2 &= vbNewLine


                    If diploPact = 0 Then
                        st2 &= "-"
                    ElseIf diploPact = 1 Then
                        st2 &= "non-agression"
                    ElseIf diploPact = 2 Then
                        st2 &= "friendship"
                    ElseIf diploPact = 3 Then
                        st2 &= "victory"
                    End If

                    st2 &= vbNewLine

                Else

                    Dim friendID As Integer = Val(game.Data.StringListObj(stFactionsIDID).GetData2(0, rec, 1, "protector", 2))
                    Dim masterID As Integer = Val(game.Data.StringListObj(stFactionsIDID).GetData2(0, rec, 1, "master", 2))

                    If masterID > 0 Then
                        ' GetRegimeByID turns the id into an index so it can be compared with
                        ' Turn; other names are cut to 15 characters by Left.
                        found = game.HandyFunctionsObj.GetRegimeByID(masterID)
                        If found = game.Data.Turn Then
                            st2 &= "You"
                        Else
                            st2 &= Left(game.Data.RegimeObj(found).Name, 15)
                        End If
                    ElseIf friendID > 0 Then
                        found = game.HandyFunctionsObj.GetRegimeByID(friendID)
                        If found = game.Data.Turn Then
                            st2 &= "You"
                        Else
                            st2 &= Left(game.Data.RegimeObj(found).Name, 15)
                        End If
                    Else
                        st2 &= "-"
                    End If
                    st2 &= vbNewLine

                End If

                st2 &= impTar.ToString

                ' Only the label block's height advances top; the value block is drawn at the same
                ' y and its height is ignored.
                top += IO_AddTextAndReturnHeight(st, infoLeft, infoTop, infoWordWrap, IO_ColNr.Black, IO_FontNr.Regular)
                IO_AddTextAndReturnHeight(st2, infoLeft + 95, infoTop, infoWordWrap, IO_ColNr.Black, IO_FontNr.Regular)

                'love, hatred, storymode
                aiDipClear = Val(game.Data.StringListObj(stDiplomacyIDID).GetData3(0, rec, 1, recVision, 2, "dipClear", 3))
                ' These mood values are read in the reverse direction, rec's view of the viewer,
                ' unlike the diplomacy values above.
                aiStoryMode = Val(game.Data.StringListObj(stDiplomacyIDID).GetData3(0, rec, 1, recVision, 2, "aiStoryMode", 3))
                aiLove = Val(game.Data.StringListObj(stDiplomacyIDID).GetData3(0, rec, 1, recVision, 2, "aiLove", 3))
                aiHatred = Val(game.Data.StringListObj(stDiplomacyIDID).GetData3(0, rec, 1, recVision, 2, "aiHatred", 3))

                Dim st3 As String
                st3 = "UNKNOWN"
                Dim col As Integer = 1


                'text part: any info about regime
                If game.Data.RegimeObj(game.Data.Turn).RegimeRel(regNr) = 1 Then
                    st3 = "PEACE"
                    col = 1
                    If aiStoryMode = 1 Then st3 = "ALLIES"


                    If aiStoryMode = 2 Then st3 = "FRIENDS"
                    If aiStoryMode = 3 Then
                        st3 = "COLD"
                        col = 3
                    End If
                    If aiStoryMode = 4 Then
                        st3 = "BLACKMAIL"
                        col = 3
                    End If
                    If aiStoryMode = 5 Then
                        st3 = "HOSTILE"
                        col = 2

                    End If
                ElseIf diploRel = 2 Then
                    If aiDipClear = 1 Then
                        st3 = "AT WAR"
                        col = 2
                    Else
                        st3 = "UNCLEAR"
                        col = 2
                    End If

                ElseIf diploRel = 4 Then
                    st3 = "UNCLEAR"
                    col = 2
                Else
                    st3 = "AT WAR"
                    col = 2
                End If

                ' The leading line break puts the status on the second row, beside REL; col picks
                ' green for 1, red for 2 and dark blue for 3.
                If col = 1 Then IO_AddTextAndReturnHeight(vbNewLine & st3, infoLeft + 150, infoTop, infoWordWrap, IO_ColNr.GreenDarker, IO_FontNr.Regular)
                If col = 2 Then IO_AddTextAndReturnHeight(vbNewLine & st3, infoLeft + 150, infoTop, infoWordWrap, IO_ColNr.Red, IO_FontNr.Regular)
                If col = 3 Then IO_AddTextAndReturnHeight(vbNewLine & st3, infoLeft + 150, infoTop, infoWordWrap, IO_ColNr.BlueDark, IO_FontNr.Regular)

                If Helper_IsDebug() = True Then
                    If game.Data.RegimeObj(game.Data.Turn).RegimeRel(regNr) = 1 Then
                        st3 = "love=" & aiLove.ToString
                        ' The debug value sits 40 px lower in the same column, shown only at
                        ' peace.
                        IO_AddTextAndReturnHeight(st3, infoLeft + 150, infoTop + 40, infoWordWrap, IO_ColNr.Black, IO_FontNr.Small)
                    End If
                End If

                ' Blank lines push EXP.TAR onto the row of IMP.TAR: four for the five-line layout,
                ' seven for the eight-line major layout.
                st = vbNewLine & vbNewLine & vbNewLine & vbNewLine

                If diploRel = 1 Then
                    st &= vbNewLine & vbNewLine & vbNewLine
                End If

                st &= "EXP.TAR  "

                st2 = vbNewLine & vbNewLine & vbNewLine & vbNewLine

                If diploRel = 1 Then
                    st2 &= vbNewLine & vbNewLine & vbNewLine
                End If

                st2 &= expTar.ToString

                IO_AddTextAndReturnHeight(st, infoLeft + 150, infoTop, infoWordWrap, IO_ColNr.Black, IO_FontNr.Regular)
                IO_AddTextAndReturnHeight(st2, infoLeft + 230, infoTop, infoWordWrap, IO_ColNr.Black, IO_FontNr.Regular)

                ' Restores the running y to the bottom of the left block, though later columns
                ' reset to infoTopStandard anyway.
                infoTop = top

            End If
        End If

        ' With regNr at -1 diploRel is 0, so the profile and politics columns are skipped and
        ' culture shows Unknown because recon 0 is below 2.
        If uncertainID = False Then

            st = ""
            st2 = ""


            ' Each row of the returned list holds a lowercase group name in column 0 and its label
            ' in column 1.
            Dim stList As StringListClass = Helper_Regime_Profile_Formatted(regNr)

            '[second column]
            infoLeft += 300
            ' Columns move right by 300, then 270, then 220, all starting at the same saved y.
            infoTop = infoTopStandard

            Dim i As Integer

            If diploRel = 1 Then
                ' Profile labels are always listed, but their values need recon of at least 5,
                ' otherwise each shows Unknown.
                For i = 0 To stList.Length
                    st &= UCase(stList.Data(i, 0)) & vbNewLine
                    If recon >= 5 Then
                        st2 &= stList.Data(i, 1) & vbNewLine
                    Else
                        st2 &= "Unknown" & vbNewLine
                    End If
                Next

                IO_AddTextAndReturnHeight(st, infoLeft, infoTop, infoWordWrap, IO_ColNr.Black, IO_FontNr.Regular)
                IO_AddTextAndReturnHeight(st2, infoLeft + 170, infoTop, infoWordWrap, IO_ColNr.Black, IO_FontNr.Regular)
            End If

            st = ""
            st2 = ""

            infoLeft += 270

            infoTop = infoTopStandard

            ' The culture number is in column 2 of the regime's info row; its name is column 4 of
            ' the culture table and its group number column 1.
            found = Val(game.Data.StringListObj(infoDataIDID).GetData(0, rec, 2)) 'culture no.

            st &= "CULTURE" & vbNewLine
            st2 = game.Data.StringListObj(stCultureIDID).GetData(0, found, 4)
            If found < 1 Then st2 = "None"
            ' The recon check comes last, so below 2 it hides the name even when the culture is
            ' None.
            If recon < 2 Then st2 = "Unknown"
            st &= st2

            found2 = Val(game.Data.StringListObj(stCultureIDID).GetData(0, found, 1)) 'culture group no.

            st &= vbNewLine & vbNewLine

            st &= "CULTUREGROUP" & vbNewLine
            st2 = game.Data.StringListObj(stCultureGroupIDID).GetData(0, found2, 1)
            If found2 < 1 Then st2 = "None"
            If recon < 2 Then st2 = "Unknown"
            st &= st2


            IO_AddTextAndReturnHeight(st, infoLeft + 130, infoTop, infoWordWrap, IO_ColNr.Black, IO_FontNr.Regular)

            If diploRel = 1 Then

                st = ""
                st2 = ""

                infoLeft += 220

                infoTop = infoTopStandard

                found = Val(game.Data.StringListObj(infoDataIDID).GetData(0, rec, 2)) 'culture no.

                st &= "POLITICS" & vbNewLine
                st2 = "Unclear"

                ' Later checks overwrite earlier ones, so Politburo beats Senate beats Parliament,
                ' and recon below 3 hides the result.
                If powPars = True Then st2 = "Parliament"
                If powSen = True Then st2 = "Senate"
                If powSeat = True Then st2 = "Politburo"
                If recon < 3 Then st2 = "Unknown"
                st &= st2

                st &= vbNewLine & vbNewLine


                st &= "FACTIONS"

                ' Factions need recon of at least 4; below that only the heading is built and
                ' nothing from this column is drawn.
                If recon >= 4 Then

                    ' Reading column 13 below needs a table at least 13 wide; narrower tables show
                    ' Unknown.
                    If game.Data.StringListObj(infoDataIDID).Width >= 13 Then

                        Dim rankedFactions As New SimpleList
                        Dim regimeFactionType As Integer
                        regimeFactionType = Val(game.Data.StringListObj(infoDataIDID).GetData(0, rec, 13))

                        Dim target As Integer

                        ' Collects the factions whose column 3 is this regime; the score is column
                        ' 11 (shown as a percent) plus 1000 when the faction type matches the
                        ' regime's, so a matching faction at 20 scores 1020 and ranks above a
                        ' non-matching one at 60.
                        For i = 0 To game.Data.StringListObj(stFactionsMainIDID).Length
                            If Val(game.Data.StringListObj(stFactionsMainIDID).Data(i, 3)) = rec Then
                                nr = Val(game.Data.StringListObj(stFactionsMainIDID).Data(i, 0))
                                factionTypeNr = Val(game.Data.StringListObj(stFactionsMainIDID).Data(i, 12))

                                target = Val(game.Data.StringListObj(stFactionsMainIDID).Data(i, 11))

                                found2 = target
                                If factionTypeNr = regimeFactionType Then found2 += 1000
                                rankedFactions.Add(nr, found2, 0, 0, 0, 0, 0, True, False)
                            End If
                        Next

                        Dim nr3 As Integer
                        Dim code As String
                        Dim desc As String
                        Dim sup As Integer
                        Dim num As Integer

                        Dim num2 As Integer
                        Dim factionLeaderChar As Integer

                        ' After the descending sort only the first three entries (i up to 2) are
                        ' shown.
                        rankedFactions.ReverseSort()

                        For i = 0 To rankedFactions.Counter
                            If i <= 2 Then
                                ' The stored faction number is the row key for the GetData reads
                                ' below.
                                nr = rankedFactions.Id(i)

                                factionTypeNr = Val(game.Data.StringListObj(stFactionsMainIDID).GetData(0, nr, 12))
                                num = Val(game.Data.StringListObj(stFactionsMainIDID).GetData(0, nr, 11))
                                sup = Val(game.Data.StringListObj(stFactionsMainIDID).GetData(0, nr, 13))

                                desc = game.Data.StringListObj(stFactionsMainIDID).GetData(0, nr, 4)
                                code = game.Data.StringListObj(stFactionsMainIDID).GetData(0, nr, 10)

                                factionLeaderChar = Val(game.Data.StringListObj(stFactionsMainIDID).GetData(0, nr, 6))


                                st &= vbNewLine

                                st2 = ""

                                ' Both branches build the same <<code;desc;details>> shape, but
                                ' full details and the percent need recon of at least 6.
                                If recon >= 6 Then

                                    If factionTypeNr > 0 Then
                                        Dim facType As String = game.Data.StringListObj(stFacTypeIDID).GetData(1, factionTypeNr, 3)
                                        ' facType is read from column 3 of the faction-type row
                                        ' looked up in column 1, unlike the other lookups here
                                        ' which search column 0.
                                        st2 = st2 & "This is a faction composed of " & facType & "." & vbNewLine & vbNewLine

                                        ' Foreign support is shown only for factions with a type
                                        ' (factionTypeNr > 0).
                                        If sup > 0 Then st2 = st2 & "This faction is enjoying " & sup.ToString & " points of Foreign Support," & vbNewLine & vbNewLine

                                    End If

                                    If factionLeaderChar > 0 Then
                                        ' The leader's column 3 and column 4 text are joined with
                                        ' a space, followed by the job title in parentheses.
                                        st2 = st2 & "Faction leader is " & (game.Data.StringListObj(stMainListIDID).GetData(0, factionLeaderChar, 3) & " " & game.Data.StringListObj(stMainListIDID).GetData(0, factionLeaderChar, 4) & " (" & Helper_GetCharacterJobTitle(factionLeaderChar, False, False) & ").") & vbNewLine & vbNewLine
                                    End If

                                    st2 &= "FACTION PROFILE"

                                    ' Profile rows belong to the faction whose number is in column
                                    ' 0; column 1 is the property name and column 2 a score where
                                    ' 1 to 3 become --- to - and 4 to 6 become + to +++, while
                                    ' other scores leave only the name.
                                    For nr3 = 0 To game.Data.StringListObj(stFacPropsIDID).Length
                                        If Val(game.Data.StringListObj(stFacPropsIDID).Data(nr3, 0)) = nr Then
                                            found2 = Val(game.Data.StringListObj(stFacPropsIDID).Data(nr3, 2))
                                            st2 = st2 & vbNewLine & game.Data.StringListObj(stFacPropsIDID).Data(nr3, 1) & " "
                                            If found2 = 1 Then st2 &= "---"
                                            If found2 = 2 Then st2 &= "--"
                                            If found2 = 3 Then st2 &= "-"
                                            If found2 = 4 Then st2 &= "+"
                                            If found2 = 5 Then st2 &= "++"
                                            If found2 = 6 Then st2 &= "+++"
                                        End If
                                    Next

                                    ' The percent comes from column 11, the same value used as the
                                    ' base ranking score.
                                    st &= num.ToString & "% <<" & code & ";" & desc & ";" & st2 & ">>"
                                Else
                                    st &= "<<" & code & ";" & desc & ";You need 6 Recon Points on Regime to get more information>>"
                                End If
                            End If
                        Next
                    Else
                        st &= vbNewLine & "Unknown"

                    End If
                    IO_AddTextAndReturnHeight(st, infoLeft + 130, infoTop, infoWordWrap, IO_ColNr.Black, IO_FontNr.Regular)

                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the nine raw profile values of a regime, three per group for politics, society and
    ''' psychology, each added under its own key name with the value read from the factions table.
    ''' </summary>
    Function Helper_Regime_Profile(ByVal regnr As Integer) As SimpleStringList

        Dim stMainListID As Integer = CheckStringlistID("SE_Data", 143, 0, 0)
        Dim stMainListIDID As Integer = game.HandyFunctionsObj.GetStringListByID(stMainListID)

        Dim stFactionsID As Integer = CheckStringlistID("SE_Data", 210, 0, 0)
        Dim stFactionsIDID As Integer = game.HandyFunctionsObj.GetStringListByID(stFactionsID)
        Dim st As String
        Dim rec As Integer

        Dim var As String
        Dim var2 As String
        Dim var3 As String

        rec = game.Data.RegimeObj(regnr).id

        Dim stList As New SimpleStringList

        Dim i As Integer
        For i = 1 To 3 'first = politics, second = society, third = psychology


            If i = 1 Then
                var = "democracy"
                var2 = "autocracy"
                var3 = "meritocracy"
                st = "Politics"
            End If

            If i = 2 Then
                var = "enforcement"
                var2 = "commerce"
                var3 = "government"
                st = "Society"
            End If

            If i = 3 Then
                var = "fist"
                var2 = "mind"
                var3 = "heart"
                st = "Psychology"
            End If

            st = LCase(st)

            Dim votePop As Integer
            Dim voteWorker As Integer
            Dim voteSoldier As Integer

            ' Each key is looked up in column 1 of the regime's rows in the factions table and its
            ' value taken from column 2.
            votePop = Val(game.Data.StringListObj(stFactionsIDID).GetData2(0, rec, 1, var, 2))
            voteWorker = Val(game.Data.StringListObj(stFactionsIDID).GetData2(0, rec, 1, var2, 2))
            voteSoldier = Val(game.Data.StringListObj(stFactionsIDID).GetData2(0, rec, 1, var3, 2))


            stList.Add(var, votePop, 0, 0, 0, 0, 0, True, False)
            stList.Add(var2, voteWorker, 0, 0, 0, 0, 0, True, False)
            stList.Add(var3, voteSoldier, 0, 0, 0, 0, 0, True, False)
        Next


        Return stList
    End Function

    ''' <summary>
    ''' Builds a two-column list with one row per group, holding the lowercase group name and a text
    ''' label for which of its three values dominates and by how much.
    ''' </summary>
    Function Helper_Regime_Profile_Formatted(ByVal regnr As Integer) As StringListClass

        Dim st As String
        Dim st2 As String

        Dim var1 As String
        Dim var2 As String
        Dim var3 As String

        Dim regimeID As Integer
        Dim stList As New StringListClass(0)

        ' Both columns must exist before AddRowWithData fills columns 0 and 1 below.
        stList.AddCol(0, "Temp")
        stList.AddCol(1, "Temp")


        Dim stStrucIDID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim stStrucIDIDID As Integer = game.HandyFunctionsObj.GetStringListByID(stStrucIDID)

        Dim stPresentID As Integer = CheckStringlistID("SE_Present", 165, 0, 0)

        Dim stMainListID As Integer = CheckStringlistID("SE_Data", 143, 0, 0)
        Dim stMainListIDID As Integer = game.HandyFunctionsObj.GetStringListByID(stMainListID)
        Dim stFactionsID As Integer = CheckStringlistID("SE_Data", 210, 0, 0)

        Dim stFactionsIDID As Integer = game.HandyFunctionsObj.GetStringListByID(stFactionsID)

        regimeID = game.Data.RegimeObj(regnr).id

        For i As Integer = 1 To 3 'first = politics, second = society, third = psychology


            If i = 1 Then
                var1 = "democracy"
                var2 = "autocracy"
                var3 = "meritocracy"
                st = "Politics"
            End If

            If i = 2 Then
                var1 = "enforcement"
                var2 = "commerce"
                var3 = "government"
                st = "Society"
            End If

            If i = 3 Then
                var1 = "fist"
                var2 = "mind"
                var3 = "heart"
                st = "Psychology"
            End If

            st = LCase(st)

            Dim v1 As Integer
            Dim v2 As Integer
            Dim v3 As Integer

            v1 = Val(game.Data.StringListObj(stFactionsIDID).GetData2(0, regimeID, 1, var1, 2))
            v2 = Val(game.Data.StringListObj(stFactionsIDID).GetData2(0, regimeID, 1, var2, 2))
            v3 = Val(game.Data.StringListObj(stFactionsIDID).GetData2(0, regimeID, 1, var3, 2))

            Dim profileDomV As Integer 'profile value for dominating path (the strongest one)
            Dim type As Integer
            Dim val1 As Integer
            Dim val2 As Integer


            ' The first value that is at least as large as both others wins, so ties go to the
            ' earlier key; the margin is its distance to the closer of the other two.
            If v1 >= v2 And v1 >= v3 Then
                type = 1
                val1 = v1 - v2
                val2 = v1 - v3
            ElseIf v2 >= v1 And v2 >= v3 Then
                type = 2
                val1 = v2 - v1
                val2 = v2 - v3
            Else
                type = 3
                val1 = v3 - v1
                val2 = v3 - v2
            End If

            ' For example democracy 55, autocracy 30, meritocracy 20 gives type 1, differences 25
            ' and 35, margin 25, and the label "Light democracy".
            profileDomV = Math.Min(val1, val2)


            ' Margins go in bands of ten, from Slight at 10 to Very solid at 50 and above; below
            ' 10 the group is labelled Mixed, so 40, 40, 10 gives margin 0 and Mixed.
            If profileDomV < 10 Then
                st2 = ""
            ElseIf profileDomV < 20 Then
                st2 = "Slight"
            ElseIf profileDomV < 30 Then
                st2 = "Light"
            ElseIf profileDomV < 40 Then
                st2 = "Moderate"
            ElseIf profileDomV < 50 Then
                st2 = "Solid"
            Else
                st2 = "Very solid"
            End If

            If type = 1 Then var1 = var1
            If type = 2 Then var1 = var2
            If type = 3 Then var1 = var3

            If profileDomV >= 10 Then
                var1 = st2 & " " & var1
            Else
                var1 = "Mixed"
            End If

            ' Only the first two values fill the two columns; the rest are empty strings for the
            ' method's remaining parameters.
            stList.AddRowWithData(st, var1, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        Next

        Return stList
    End Function

End Class
