' Builds two story-event screens about Maritime Trade Houses (MTH) and answers one map query about
' ports. Both screen builders follow the same path. They look up string-list tables by library and
' number, and key their lookups on the id of the regime whose turn it is. They store STORYID and
' INSTANCE1ID as hidden fields, then lay out text, sliders and buttons from top to bottom by
' adding each IO call's returned height to a running y coordinate. Each button carries a command
' string, optionally suffixed with a target id, and every button shares one state value read from
' CheckGetEventByLib. The port query scans a map table on its own and shares no state with the
' screens.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Renders the policy-meeting menu for the trade house whose id is instance1id. It shows an
    ''' intro with the house name and Influence Points, five fixed policy rows, one Beware row and
    ''' one Piracy row per visible major regime, one Beware row and one Befriend row per other
    ''' visible trade house, a postpone row and the outro text.
    ''' </summary>
    Public Sub ExecHardcodedStory_TradeContractMaritime_PolicyMeeting(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim sLib As String = "SE_Data"
        Dim option1 As Integer
        Dim i As Integer
        Dim Text As String
        Dim exploreText As String
        Dim y As Integer
        Dim textIntroText As String
        Dim eventtypeStr As String
        Dim id As Integer
        Dim rid As Integer
        Dim b As Integer
        Dim introId As Integer
        Dim c As Integer
        Dim vi1 As Integer
        Dim sText As String
        Dim blnMajor As Boolean
        Dim recon As Integer
        Dim fowmod As Integer
        Dim r As SimpleList

        Dim stringlist1id As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        ' rid is the regime's id, not its slot index in RegimeObj, and it is the key used in every
        ' per-regime table lookup below.
        rid = game.Data.RegimeObj(game.Data.Turn).id

        ' Each sN holds an index into game.Data.StringListObj. CheckStringlistID maps a library
        ' name and number to a list id, and GetStringListByID turns that id into the index.
        Dim s5 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 143, 0, 0))
        Dim s13 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 191, 0, 0))
        Dim s8 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 196, 0, 0))
        Dim s24 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 204, 0, 0))
        s13 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 191, 0, 0))
        s8 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 196, 0, 0))
        Dim s25 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 123, 0, 0))
        Dim s6 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 148, 0, 0))
        Dim s2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 144, 0, 0))
        Dim s7 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 184, 0, 0))
        Dim s4 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 185, 0, 0))
        Dim s9 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 189, 0, 0))
        Dim s3 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 188, 0, 0))
        Dim s10 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 187, 0, 0))
        Dim s12 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 190, 0, 0))
        s10 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 187, 0, 0))
        s12 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 190, 0, 0))
        Dim s14 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 236, 0, 0))
        Dim s16 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 238, 0, 0))
        Dim s17 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 169, 0, 0))
        Dim s18 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 168, 0, 0))
        Dim s19 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 210, 0, 0))
        Dim s20 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim s21 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim s22 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim s23 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        Dim s15 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 555, 0, 0))

        ' trid is the trade house id. It matches column 0 of the trade-house list s21, where
        ' column 2 acts as an active flag and column 3 holds the name.
        Dim trid As Integer = instance1id

        ' Reads the house name from column 3 of the s21 row keyed by trid. The loops below read
        ' the same columns row by row.
        Dim cs As String = game.Data.StringListObj(s21).GetData(0, trid, 3)

        ' GetData3 matches column 0 to trid, column 1 to rid and column 2 to the key name, then
        ' returns column 3. Val followed by CInt turns a non-numeric result into 0, so iExplore
        ' becomes a row key into s25.
        Dim iExplore As Integer = CInt(Val(game.Data.StringListObj(s23).GetData3(0, trid, 1, rid, 2, "exploreMeeting", 3)))
        exploreText = game.Data.StringListObj(s25).GetData(0, iExplore, 7)

        ' vi1 is the number of Influence Points this regime holds with this house. It is only
        ' shown in the intro text; nothing here limits the buttons by it.
        vi1 = CInt(Val(game.Data.StringListObj(s23).GetData3(0, trid, 1, rid, 2, "influencePoints", 3)))

        Dim iLeader As Integer = CInt(Val(game.Data.StringListObj(s22).GetData2(0, trid, 1, "leader", 2)))
        Dim cLeader As String = Helper_GetCharacterName(iLeader)

        c = CInt(Val(game.Data.StringListObj(s19).GetData2(0, rid, 1, "credits", 2)))

        introId = -1

        option1 = 1
        ' The intro id comes from the s7 row with 1 in column 1 and rid in column 2. Any result
        ' below 1 falls back to the row with 32 in column 1 for the same regime. The chosen id
        ' feeds both Helper_TextIntro and Helper_TextExtro.
        introId = CInt(Val(game.Data.StringListObj(s7).GetData2(1, 1, 2, rid, 0)))

        If introId < 1 Then
            introId = CInt(Val(game.Data.StringListObj(s7).GetData2(1, 32, 2, rid, 0)))
        End If

        Dim cGold As String = game.Data.StringListObj(s3).GetData(0, option1, 1)

        IO_AddHidden("STORYID", storyId)
        IO_AddHidden("INSTANCE1ID", instance1id)

        ' Helper_TextIntro draws the heading and returns the y coordinate where the body starts.
        y = Helper_TextIntro("Policy Meeting with MTH", 7, introId, 0)

        textIntroText = "Sir," & vbNewLine & vbNewLine

        textIntroText +=
                "We have started our Policy Meeting with" &
                vbNewLine & cs & " Maritime Trade House (MTH)." & vbNewLine &
                "We have " & vi1.ToString & " Influence Points available. In which direction will we try to push them?" & vbNewLine

        y += 20
        y += IO_AddTextAndReturnHeight(textIntroText, 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular)
        y += 20

        ' state is passed unchanged to every button on this screen, so all of them share one
        ' enable/appearance setting.
        Dim state As Integer = CheckGetEventByLib("SE_Present", 517, 0, 0)

        Dim initiatingRegimeSupportType As Integer = 0

        Dim SupportCost As Single

        SupportCost = Maritime_Ports_PriceMod(trid, -1, False)

        initiatingRegimeSupportType = 0
        Dim hovertext As String = "Click to try to specify a number of Influence Points to use to improve your relation."
        eventtypeStr = "Use all means to make the MTH like us more..."
        ' Row layout: a 200 px button at x 0, its description at x 204 and 3 px lower to line up
        ' with the caption. The row then advances by the text height plus 45. Every policy button
        ' passes 1 and 0 as its numeric arguments, because initiatingRegimeSupportType is reset to
        ' 0 before each row.
        IO_AddButton("Support!", 0, y, 200, "POLICY_SUPPORT", 1, initiatingRegimeSupportType, hovertext, state, 0)
        y += IO_AddText(eventtypeStr, 204, y + 3, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        y += 45

        initiatingRegimeSupportType = 0
        hovertext = "Click to try to specify a number of Influence Points to use to agitate against current MTH leadership."
        eventtypeStr = "Use all means to undermine the current MTH leadership..."
        IO_AddButton("Agitate!", 0, y, 200, "POLICY_AGITATE", 1, initiatingRegimeSupportType, hovertext, state, 0)
        y += IO_AddText(eventtypeStr, 204, y + 3, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        y += 45

        initiatingRegimeSupportType = 0
        eventtypeStr = "Convince the MTH they should pay more Dividends..."
        hovertext = "Click to try to specify a number of Influence Points to convince the MTH to favorize Dividends over Expansion.."
        IO_AddButton("Dividends!", 0, y, 200, "POLICY_DIVIDENDS", 1, initiatingRegimeSupportType, hovertext, state, 0)
        y += IO_AddText(eventtypeStr, 204, y + 3, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        y += 45

        initiatingRegimeSupportType = 0
        eventtypeStr = "Convince the MTH they should buy more Ships..."
        hovertext = "Click to try to specify a number of Influence Points to convince the MTH to favorize Expansion over Dividends.."
        IO_AddButton("Expansion!", 0, y, 200, "POLICY_EXPANSION", 1, initiatingRegimeSupportType, hovertext, state, 0)
        y += IO_AddText(eventtypeStr, 204, y + 3, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        y += 45

        initiatingRegimeSupportType = 0
        eventtypeStr = "Convince the MTH they should not (in general) sign Piracy Contracts with Minor Regimes..."
        hovertext = "Click to try to specify a number of Influence Points to convince the MTH to frown on Piracy.."
        IO_AddButton("Anti-Piracy", 0, y, 200, "POLICY_DISCOURAGE_PIRACY", 1, initiatingRegimeSupportType, hovertext, state, 0)
        ' This description is placed 6 px above the button top rather than 3 px below it, unlike
        ' the other rows.
        y += IO_AddText(eventtypeStr, 204, y - 6, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        y += 45

        ' Walks regime slots 2 through RegimeCounter and skips the slot whose turn it is. A regime
        ' is treated as major when column 1 of its s5 row equals 1. It is offered only if the
        ' recon value stored for this regime toward that regime is above 0. For example, with fog
        ' of war on and no recon row, Val gives 0 and no row is drawn.
        For i = 2 To game.Data.RegimeCounter
            If i <> game.Data.Turn Then
                blnMajor = CInt(Val(game.Data.StringListObj(s5).GetData(0, game.Data.RegimeObj(i).id, 1))) = 1
                If blnMajor = True Then

                    recon = CInt(Val(game.Data.StringListObj(s19).GetData3(0, rid, 1, game.Data.RegimeObj(i).id, 2, "recon", 3)))
                    fowmod = 0
                    ' In debug mode, or with fog of war off, the regime counts as visible anyway.
                    ' fowmod then appends "*" to the label so these forced entries can be
                    ' recognized.
                    If Helper_IsDebug() Or game.Data.FOWOn = False Then
                        recon = 1
                        fowmod = 1
                    End If

                    If recon > 0 Then
                        initiatingRegimeSupportType = 0
                        eventtypeStr = "Beware of (Major Regime) " & game.Data.RegimeObj(i).Name
                        If fowmod > 0 Then
                            eventtypeStr = eventtypeStr & "*"
                        End If
                        hovertext = "Click to try to specify a number of Influence Points to use to turn the MTH against this Major Regime."
                        ' The target regime id is appended to the command, so a regime with id 12
                        ' produces POLICY_BEWARE_REGIME12.
                        IO_AddButton("Beware", 0, y, 200, "POLICY_BEWARE_REGIME" & game.Data.RegimeObj(i).id.ToString, 1, initiatingRegimeSupportType, hovertext, state, 0)
                        y += IO_AddText(eventtypeStr, 204, y + 3, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        y += 45
                    End If
                End If
            End If
        Next

        ' A second pass with the same filter keeps every Beware row together above every Piracy
        ' row.
        For i = 2 To game.Data.RegimeCounter
            If i <> game.Data.Turn Then
                blnMajor = CInt(Val(game.Data.StringListObj(s5).GetData(0, game.Data.RegimeObj(i).id, 1))) = 1
                If blnMajor = True Then
                    recon = CInt(Val(game.Data.StringListObj(s19).GetData3(0, rid, 1, game.Data.RegimeObj(i).id, 2, "recon", 3)))
                    fowmod = 0
                    If Helper_IsDebug() Or game.Data.FOWOn = False Then
                        recon = 1
                        fowmod = 1
                    End If

                    If recon > 0 Then
                        initiatingRegimeSupportType = 0
                        eventtypeStr = "Encourage Piracy against " & game.Data.RegimeObj(i).Name
                        If fowmod > 0 Then
                            eventtypeStr = eventtypeStr & "*"
                        End If
                        hovertext = "Click to try to specify a number of Influence Points to use to influence the MTH to facilitate Piracy Contracts against this Regime."
                        IO_AddButton("Piracy", 0, y, 200, "POLICY_ENCOURAGE_PIRACY" & game.Data.RegimeObj(i).id.ToString, 1, initiatingRegimeSupportType, hovertext, state, 0)
                        y += IO_AddText(eventtypeStr, 204, y + 3, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        y += 45
                    End If
                End If
            End If
        Next

        ' r is the list from OceanStories_CanRegSee for the current regime, with the debug flag
        ' passed through. A trade house gets a row only when FindNr finds its id in r, meaning it
        ' returns an index above -1.
        r = OceanStories_CanRegSee(rid, -1, Helper_IsDebug(), True)
        ' Loops from 0 to Length inclusive over s21. Only rows whose column 2 is 1 are considered,
        ' and the meeting's own house is skipped.
        For i = 0 To game.Data.StringListObj(s21).Length
            id = CInt(Val(game.Data.StringListObj(s21).Data(i, 0)))
            b = CInt(Val(game.Data.StringListObj(s21).Data(i, 2)))

            ' Both tests are evaluated because And does not short-circuit. The row is used only
            ' when the id differs from trid and the flag equals 1.
            If id <> trid And b = 1 Then

                If r.FindNr(id, -1, -1, -1, -1, -1) > -1 Then
                    sText = game.Data.StringListObj(s21).Data(i, 3)

                    initiatingRegimeSupportType = 0
                    eventtypeStr = "Beware of (MTH) " & sText
                    hovertext = "Click to try to specify a number of Influence Points to use to turn our MTH against this MTH."
                    ' The other house's id is appended to the command, for example
                    ' POLICY_BEWARE_MTH5 for house id 5.
                    IO_AddButton("Beware", 0, y, 200, "POLICY_BEWARE_MTH" & id.ToString, 1, initiatingRegimeSupportType, hovertext, state, 0)
                    y += IO_AddText(eventtypeStr, 204, y + 3, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    y += 45
                End If
            End If
        Next


        ' A second pass with the same filters lists the Befriend rows after all Beware rows.
        For i = 0 To game.Data.StringListObj(s21).Length
            id = CInt(Val(game.Data.StringListObj(s21).Data(i, 0)))
            b = CInt(Val(game.Data.StringListObj(s21).Data(i, 2)))

            If id <> trid And b = 1 Then
                If r.FindNr(id, -1, -1, -1, -1, -1) > -1 Then
                    sText = game.Data.StringListObj(s21).Data(i, 3)

                    initiatingRegimeSupportType = 0
                    eventtypeStr = "Befriend (MTH) " & sText
                    hovertext = "Click to try to specify a number of Influence Points to use make our MTH warm to this MTH."
                    IO_AddButton("Befriend", 0, y, 200, "POLICY_BEFRIEND_MTH" & id.ToString, 1, initiatingRegimeSupportType, hovertext, state, 0)
                    y += IO_AddText(eventtypeStr, 204, y + 3, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    y += 45
                End If

            End If

        Next

        Dim url3 As String = "LATERPLEASE"
        Dim hovertext3 As String = "Tell them we have no interest right now."
        ' The postpone row uses a narrower 160 px button, so its text starts at x 164. Its
        ' LATERPLEASE command carries 1 and 0 as arguments like the other buttons.
        IO_AddButton("POSTPONE", 0, y, 160, url3, 1, 0, hovertext3, state, 0)
        y += IO_AddText("Let's cancel this negotiations for now and get back to them at a later time.", 164, y + 3, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        y += 50

        ' Closes the screen with the outro text for the same intro id chosen above.
        Text = Helper_TextExtro(1, introId)
        IO_AddText(Text, 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

    End Sub
    ''' <summary>
    ''' Renders the stock-auction screen for the trade house whose id is instance1id. Each share lot
    ''' that passes CheckMTHAuction gets a description, a bid slider and a BID button. A closing NO
    ''' MORE BIDS button ends the list, and BID_COUNT records how many lots were shown.
    ''' </summary>
    Public Sub ExecHardcodedStory_MTH_Auction(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim sLib As String = "SE_Data"
        Dim option1 As Integer
        Dim i As Integer
        Dim b As Integer
        Dim e As Integer
        Dim f As Integer
        Dim g As Integer
        Dim h As Integer
        Dim d As Integer
        Dim a As Integer
        Dim minorpr As Integer
        Dim Text As String
        Dim x As Integer
        Dim y As Integer
        Dim textIntroText As String
        Dim id As Integer
        Dim rid As Integer
        Dim c As Integer
        Dim k As Integer
        Dim j As Integer
        Dim j2 As Integer
        Dim t As Integer
        Dim l As Integer
        Dim url As String
        Dim bar As Integer
        Dim ai As Integer
        Dim br As Integer
        Dim contractorText As String
        Dim m As Integer
        Dim x2 As Integer
        Dim count As Integer
        Dim minorregimetitleprice As Integer
        Dim fh As Integer
        Dim cnt As Integer
        Dim m2 As Integer

        Dim stringlist1id As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        rid = game.Data.RegimeObj(game.Data.Turn).id
        Dim s14 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 191, 0, 0))
        Dim s13 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 196, 0, 0))
        Dim s7 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 204, 0, 0))
        s14 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 191, 0, 0))
        s13 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 196, 0, 0))
        Dim s5 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 123, 0, 0))
        Dim s3 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 148, 0, 0))
        Dim s2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 144, 0, 0))
        Dim s9 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 184, 0, 0))
        Dim s8 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 185, 0, 0))
        Dim s11 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 189, 0, 0))
        Dim s4 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 188, 0, 0))
        Dim s10 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 187, 0, 0))
        Dim s12 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 190, 0, 0))
        s10 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 187, 0, 0))
        s12 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 190, 0, 0))
        Dim s15 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 236, 0, 0))
        Dim s16 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 238, 0, 0))
        Dim s17 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 169, 0, 0))
        Dim s18 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 168, 0, 0))
        Dim s19 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 210, 0, 0))
        Dim s23 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 253, 0, 0))
        Dim s21 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 252, 0, 0))
        Dim s25 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))
        Dim s26 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 549, 0, 0))
        Dim s20 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 555, 0, 0))
        Dim s22 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 556, 0, 0))
        Dim s24 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Navy", 557, 0, 0))
        Dim trid As Integer = instance1id
        Dim cs As String = game.Data.StringListObj(s21).GetData(0, trid, 3)
        Dim iLeader As Integer = CInt(Val(game.Data.StringListObj(s25).GetData2(0, trid, 1, "leader", 2)))
        Dim cLeader As String = Helper_GetCharacterName(iLeader)
        ' c2 is the current regime's credit balance. It caps the bid slider and decides whether a
        ' BID button is disabled.
        Dim c2 As Integer = CInt(Val(game.Data.StringListObj(s19).GetData2(0, rid, 1, "credits", 2)))
        c = -1
        option1 = 1
        ' c serves as the intro id here. It uses the same lookup as the policy meeting: the row
        ' with 1 in column 1 for this regime, falling back to 32 when the result is below 1.
        c = CInt(Val(game.Data.StringListObj(s9).GetData2(1, 1, 2, rid, 0)))
        If c < 1 Then
            c = CInt(Val(game.Data.StringListObj(s9).GetData2(1, 32, 2, rid, 0)))
        End If
        Dim cGold As String = game.Data.StringListObj(s4).GetData(0, option1, 1)
        IO_AddHidden("STORYID", storyId)
        IO_AddHidden("INSTANCE1ID", instance1id)
        x = 0
        y = Helper_TextIntro("MTH Stock Auction", 7, c, 0)
        textIntroText = "Sir," & vbNewLine & vbNewLine
        textIntroText = textIntroText & cs & " Maritime Trade House (MTH) stock auction!" & vbNewLine
        textIntroText = textIntroText & "Their Clan Elder's name is " & cLeader & "." & vbNewLine
        y += 2
        y += IO_AddTextAndReturnHeight(textIntroText, 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular)
        y += 20
        Dim state As Integer = CheckGetEventByLib("SE_Present", 517, 0, 0)
        count = 0
        ' Each s22 row is a lot. Column 0 is the lot id a, column 1 the seller kind e, column 2
        ' the seller id f, column 3 the house whose shares are sold d, column 4 the minimum bid
        ' and column 5 the share count g. Only rows with 1 in column 7 and d equal to this
        ' screen's house are considered.
        For i = 0 To game.Data.StringListObj(s22).Length
            a = CInt(Val(game.Data.StringListObj(s22).Data(i, 0)))
            e = CInt(Val(game.Data.StringListObj(s22).Data(i, 1)))
            f = CInt(Val(game.Data.StringListObj(s22).Data(i, 2)))
            d = CInt(Val(game.Data.StringListObj(s22).Data(i, 3)))
            minorregimetitleprice = CInt(Val(game.Data.StringListObj(s22).Data(i, 4)))
            g = CInt(Val(game.Data.StringListObj(s22).Data(i, 5)))
            h = CInt(Val(game.Data.StringListObj(s22).Data(i, 6)))
            minorpr = CInt(Val(game.Data.StringListObj(s22).Data(i, 7)))
            If minorpr = 1 And d = trid Then
                ' CheckMTHAuction must return a positive value for the house, the regime and the
                ' lot, otherwise the lot is not shown.
                br = CheckMTHAuction(d, rid, a)
                If br > 0 Then
                    ' Scans the bid list s24 for rows of this lot and keeps the highest amount
                    ' (column 3) in m. The bidder kind is in column 1 (1 = trade house, 2 =
                    ' regime) and the bidder id in column 2. For example, bids of 40 and 55 leave
                    ' m = 55 and name the second bidder. Because m starts at 0, amounts of 0 or
                    ' less never set a name.
                    m = 0
                    contractorText = ""
                    For j2 = 0 To game.Data.StringListObj(s24).Length
                        id = CInt(Val(game.Data.StringListObj(s24).Data(j2, 0)))
                        If id = a Then
                            k = CInt(Val(game.Data.StringListObj(s24).Data(j2, 1)))
                            l = CInt(Val(game.Data.StringListObj(s24).Data(j2, 2)))
                            m2 = CInt(Val(game.Data.StringListObj(s24).Data(j2, 3)))
                            x2 = CInt(Val(game.Data.StringListObj(s24).Data(j2, 4)))
                            fh = CInt(Val(game.Data.StringListObj(s24).Data(j2, 5)))
                            cnt = CInt(Val(game.Data.StringListObj(s24).Data(j2, 6)))
                            t = CInt(Val(game.Data.StringListObj(s24).Data(j2, 7)))
                            If m2 > m Then
                                m = m2
                                If k = 1 Then
                                    contractorText = game.Data.StringListObj(s21).GetData(0, l, 3)
                                    ' GetData returning "-1" is treated as the id not being found
                                    ' in the trade-house list.
                                    If contractorText = "-1" Then
                                        contractorText = "Unknown Trade House"
                                    End If
                                ElseIf k = 2 Then
                                    ' GetRegimeByID returns a slot index, or -1 when no regime has
                                    ' that id, which selects the fallback text.
                                    j = game.HandyFunctionsObj.GetRegimeByID(l)
                                    If j > -1 Then
                                        contractorText = game.Data.RegimeObj(j).Name
                                    Else
                                        contractorText = "Unknown Regime"
                                    End If
                                End If
                            End If
                        End If
                    Next
                    Dim sellerText As String = ""
                    Dim buyerText As String = ""
                    ' The seller is named from the trade-house list for kind 1 or from the regimes
                    ' for kind 2. Any other kind leaves sellerText empty.
                    If e = 1 Then
                        sellerText = game.Data.StringListObj(s21).GetData(0, f, 3)
                        If sellerText = "-1" Then
                            sellerText = "Unknown Trade House"
                        End If
                    ElseIf e = 2 Then
                        j = game.HandyFunctionsObj.GetRegimeByID(f)
                        If j > -1 Then
                            sellerText = game.Data.RegimeObj(j).Name
                        Else
                            sellerText = "Unknown Regime"
                        End If
                    End If
                    buyerText = game.Data.StringListObj(s21).GetData(0, d, 3)
                    If buyerText = "-1" Then
                        buyerText = "Unknown Trade House"
                    End If
                    textIntroText = g.ToString & " share(s) in " & buyerText & " for sale. Seller is " & sellerText & ". "
                    textIntroText = textIntroText & "Minimum bid requested: " & minorregimetitleprice.ToString & " Credits."
                    ' ai + 1 gives back the minimum bid, so the slider's lower bound and start
                    ' value both equal the minimum price. Its upper bound is the larger of that
                    ' price and the available credits. For example, a minimum of 100 with 250
                    ' credits allows 100 to 250; with 60 credits the slider is fixed at 100 and
                    ' the button is disabled.
                    ai = minorregimetitleprice - 1
                    y += IO_AddTextAndReturnHeight(textIntroText, 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular)
                    textIntroText = "Bid: [[<value>]]"
                    ' The slider id includes the lot id, so each lot on the screen has its own
                    ' slider.
                    Dim sliderId As String = "BID_SLIDER_" & a.ToString
                    j = ai + 1
                    j2 = j
                    Dim bidx As Integer = Math.Max(j, c2)
                    IO_AddSlider(textIntroText, sliderId, j, j2, bidx, x, y, 550, IO_ColNr.Black, IO_FontNr.Regular, 0)
                    url = "Click to bid the specified amount!"
                    bar = 0
                    ' bar = 1 disables the button, and the hover text explains the shortage
                    ' whenever credits are below the minimum bid.
                    If c2 < j Then
                        bar = 1
                        url = "You do not have enough Credits to make a bid."
                    End If
                    ' The lot id a is passed as the BID button's argument, so the chosen lot can
                    ' be matched to its BID_SLIDER_ field.
                    IO_AddButton("BID", x + 600, y + 8, 200, "BID", a, bar, url, state, 0)
                    count += 1
                    y += 50
                End If
            End If
        Next
        ' BID_COUNT counts the lots that got a slider and button, and is 0 when none qualified.
        IO_AddHidden("BID_COUNT", count)
        y += 2
        textIntroText = "Or you could stop any further bidding this turn..."
        y += IO_AddTextAndReturnHeight(textIntroText, 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular)
        y += 20
        url = "We'll be making no (further) bids this turn!"
        ' The stop button reuses the BID command but passes 0 where a lot id would go.
        IO_AddButton("NO MORE BIDS", x, y + 8, 200, "BID", 0, 0, url, state, 0)
        y += 50
        Text = Helper_TextExtro(1, c)
        IO_AddText(Text, 0, y, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
    End Sub
    ''' <summary>
    ''' Returns True as soon as any row of the SE_Data 148 table sits on hex (ix, iy) and has a
    ''' column 1 value from 571 to 599 inclusive; otherwise returns False. The local y receives
    ''' column 3 and is compared with ix, while a2 receives column 4 and is compared with iy. A row
    ''' at the hex whose value is out of range does not end the scan, so later rows at the same hex
    ''' can still return True.
    ''' </summary>
    Public Function Maritime_Ports_Hex_Has_Port(ByVal ix As Integer, ByVal iy As Integer) As Boolean
        Dim sLib As String = "SE_Data"
        Dim a As Integer
        Dim s7 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sLib, 148, 0, 0))
        Dim x, y, a2 As Integer
        For a = 0 To game.Data.StringListObj(s7).Length
            y = CInt(Val(game.Data.StringListObj(s7).Data(a, 3)))
            a2 = CInt(Val(game.Data.StringListObj(s7).Data(a, 4)))
            If y = ix And a2 = iy Then
                x = CInt(Val(game.Data.StringListObj(s7).Data(a, 1)))
                If x >= 571 And x <= 599 Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function
End Class
