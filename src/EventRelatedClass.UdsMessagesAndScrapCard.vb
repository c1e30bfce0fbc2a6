' Creates and lays out player-facing event content: messages addressed to a regime, formatted
' report bodies, and randomly generated action cards. A message for the regime whose turn it is
' gets drawn on screen at once and queued as a row in a presentation string list; messages for any
' other regime go into a detailed report instead. The text formatter walks bracketed segments,
' draws plain text, progress bars or leader portraits, and returns the running y position so
' callers can stack further content below. The card generator appends a new action row and links
' effect, requirement and count rows to it by the shared id, then calls ExecMakeGiveActionCards.
Partial Public Class EventRelatedClass
    Inherits Object

    ''' <summary>
    ''' Chooses between showing a message now and filing it in a report, depending on whether
    ''' forRegId is the regime of the current turn.
    ''' </summary>
    Public Sub Helper_AddMessageToUpcomingOrCurrentUDS(ByVal forRegId As Integer, ByVal title As String, ByVal texty As String, ByVal id As Integer, ByVal detType As DetailType)
        Dim cardName As String
        Dim priority As Integer
        Dim cardtype As Integer
        Dim art As Integer
        Dim sc As String
        Dim fontTexty As String
        Dim startY As Integer
        Dim useRegNr As Integer
        Dim useCharNr As Integer
        Dim stringid As Integer

        ' Resolves the list that queues cards for presentation; stringid points to a separate list
        ' whose "FINALTEXT" key is read below.
        Dim stringListNr As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))
        stringid = CheckStringlistID("SE_IO", 158, 0, 0)
        If id = 131 Then
            id = id
        End If
        ' Only the regime whose turn it is gets the on-screen card; every other regime receives
        ' the same title and text through Helper_AddDetailedReport.
        If game.Data.RegimeObj(game.Data.Turn).id = forRegId Then
            'player
            'display now to player
            IO_AddClear()
            cardName = title
            ' Helper_TextIntro draws the title and returns the y position where the body text
            ' should start, so the body never overlaps the heading.
            startY = Helper_TextIntro(cardName, 0, -1, 0)
            ' The body is the caller's text wrapped in a fixed salutation and blank lines, with
            ' the closing text from Helper_TextExtro appended.
            sc = "Sir," & vbNewLine & vbNewLine & texty & vbNewLine & vbNewLine
            sc = sc & Helper_TextExtro(0, -1)
            IO_AddText(sc, 0, startY, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            'add to queue
            priority = game.Data.StringListObj(stringListNr).GetHighestValue(0, False)
            ' New entries go after the highest value already queued. For example, if the highest
            ' is 4 the new row gets 5; if the list reports a negative value, priority is floored
            ' to 0 and the entry becomes 1.
            If priority < 0 Then
                priority = 0
            End If
            priority += 1
            art = 1
            useRegNr = 10
            useCharNr = 20
            'add stamp
            IO_AddStamp(1, -35, -35)
            cardtype = 3
            fontTexty = CheckKey(stringid, "FINALTEXT", 0, 0)
            ' A 35 by 35 layout element is put in front of the stored text, matching the space the
            ' stamp was drawn into at -35,-35.
            fontTexty = "[element][type]layout[/type][w]35[/w][h]35[/h][/element]" & fontTexty
            ' The queued row holds priority, card type 3, the fixed values 10 and 20, the title
            ' and the prefixed text; the trailing empty strings fill the row's remaining columns.
            game.Data.StringListObj(stringListNr).AddRowWithData(priority.ToString(), cardtype.ToString(), useRegNr.ToString(), useCharNr.ToString(), cardName, "0", "0", "-1", fontTexty, "0", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        Else
            ' Title and text are joined with a line break so the report keeps them as one entry
            ' under detType and id.
            Helper_AddDetailedReport(detType, id, title & vbNewLine & texty, forRegId)
        End If
    End Sub


    ''' <summary>
    ''' Lays out a markup string starting at (x, y) within width w and returns the y just below the
    ''' last item. When afterY is positive, width switches to newW once the layout passes afterY,
    ''' which lets text wrap past something drawn beside its top.
    ''' </summary>
    Public Function Helper_FormatTextToUDS(ByVal datastring As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, Optional ByVal afterY As Integer = 0, Optional ByVal newW As Integer = 0) As Integer
        Dim i As Integer
        Dim spl() As String
        Dim seg As String
        Dim spl2() As String
        Dim sctype As String
        Dim curVal As Integer
        Dim valc As Integer
        Dim valt As Integer
        Dim v As String
        Dim barX As Integer
        Dim barW As Integer
        Dim barW2 As Integer
        Dim barMinW As Integer
        Dim bar2W As Integer
        Dim portraitCode As Integer
        Dim portraitFeelCode As Integer
        Dim portraitW As Integer

        ' An empty string draws nothing and hands back the starting y unchanged.
        If datastring = "" Then Return y

        ' Splitting on both bracket characters and dropping empties turns
        ' "Intro[progressbar::3,2,10,Food]Outro" into three segments: "Intro", the bar markup and
        ' "Outro".
        spl = datastring.Split("[]".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)

        For i = 0 To spl.GetUpperBound(0)
            seg = spl(i)
            'we use in all cases [ with end on ] so that we distinguish text from html
            If seg.Length > 0 Then

                ' Only segments containing "::" are treated as markup; any other segment,
                ' including one that contains single colons or commas, is drawn as plain text.
                If InStr(seg, "::") > 0 Then
                    'html
                    spl2 = seg.Split(":,".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                    sctype = spl2(0).ToLower
                    If sctype = "progressbar" Then

                        ' Val reads the leading number of each part, so a non-numeric part gives
                        ' 0.
                        curVal = CInt(Val(spl2(1)))
                        valc = CInt(Val(spl2(2)))
                        valt = CInt(Val(spl2(3)))
                        v = ""
                        If spl2.GetUpperBound(0) > 3 Then v = spl2(4)
                        ' The gain is clamped so current plus gain never exceeds the total. For
                        ' example, current 15, gain 10 and total 20 turns the gain into 5.
                        If curVal + valc > valt Then
                            valc = valt - curVal
                        End If

                        ' A bar takes 5 pixels above and 25 below its top, 30 in all, before the
                        ' next segment starts.
                        y += 5
                        ' The uppercased label is drawn first and its width, plus a 10 pixel gap,
                        ' becomes the bar's offset from x.
                        barX = IO_AddTextAndReturnWidth(v.ToUpper, x, y + 4, 300, IO_ColNr.Black, IO_FontNr.Small)
                        barX += 10

                        ' The bar fills whatever width is left after the label, but no more than
                        ' 400 pixels.
                        barW = w - barX
                        If barW > 400 Then barW = 400
                        ' Two overlaid pictures make the frame: a dark outer one and a light inner
                        ' one inset by 1 pixel on each side.
                        IO_AddTemporaryPic(x + barX, y, barW, 20, "shadow/interface/profileblock.png", Color.FromArgb(128, 0, 0, 0), 0)
                        IO_AddTemporaryPic(x + barX + 1, y + 1, barW - 2, 18, "shadow/interface/profileblock.png", Color.FromArgb(128, 255, 255, 255), 0)

                        ' The fill widths scale the 2 pixel smaller interior by the ratio to the
                        ' total and are capped at the interior width. For example, interior 398,
                        ' current 50, gain 2, total 100 gives an outer fill of CInt(206.96) = 207
                        ' and an inner fill of 199.
                        bar2W = Math.Min(barW - 2, CInt((barW - 2) * (curVal + valc) / valt))
                        barW2 = Math.Min(barW - 2, CInt((barW - 2) * curVal / valt))
                        ' On a full-width bar with a positive gain, the gain band is widened to at
                        ' least 30 pixels by pulling the current fill back. In the example above,
                        ' the gap of 8 gives barMinW 22, so the current fill drops to 177; it
                        ' cannot go below 0.
                        If barW >= 400 And valc > 0 Then
                            If bar2W - barW2 < 30 Then
                                barMinW = 30 - (bar2W - barW2)
                                barW2 -= barMinW
                                bar2W = bar2W
                                If barW2 < 0 Then barW2 = 0
                                If bar2W > barW Then
                                    bar2W = barW
                                End If
                            End If
                        End If
                        ' A bar that reaches its total is green, otherwise blue. The darker
                        ' current-plus-gain band is drawn first, and the lighter current band is
                        ' drawn over it, so the gain shows as the darker remainder.
                        If curVal + valc >= valt Then
                            'green
                            If bar2W > 0 Then
                                IO_AddTemporaryPic(x + barX + 1, y + 1, bar2W, 18, "shadow/interface/profileblock.png", Color.FromArgb(255, 160, 220, 160), 0)
                            End If
                            If barW2 > 0 Then
                                IO_AddTemporaryPic(x + barX + 1, y + 1, barW2, 18, "shadow/interface/profileblock.png", Color.FromArgb(255, 200, 240, 200), 0)
                            End If
                        Else
                            'blue
                            If bar2W > 0 Then
                                IO_AddTemporaryPic(x + barX + 1, y + 1, bar2W, 18, "shadow/interface/profileblock.png", Color.FromArgb(255, 160, 160, 220), 0)
                            End If
                            If barW2 > 0 Then
                                IO_AddTemporaryPic(x + barX + 1, y + 1, barW2, 18, "shadow/interface/profileblock.png", Color.FromArgb(255, 200, 200, 240), 0)
                            End If
                        End If

                        ' The number labels appear only when their band is wide enough to hold
                        ' them: the current value above 30 pixels, and the "+gain" above 40
                        ' pixels, placed just right of the current band.
                        If curVal > 0 And barW2 > 30 Then
                            IO_AddText(curVal.ToString, x + barX, y - 3, 50, IO_ColNr.GrayDark, IO_FontNr.Regular, False, False, False, False)
                        End If
                        If valc > 0 And bar2W > 40 Then
                            IO_AddText("+" & valc.ToString, x + barX + barW2 + 5, y - 3, 50, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        End If
                        ' The "reached/total" label goes to the right of the bar only when at
                        ' least 70 pixels of room remain.
                        If x + barX + barW + 70 < w Then
                            IO_AddText((curVal + valc).ToString & "/" & valt.ToString, x + barX + barW + 2, y - 3, 150, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        End If

                        ' This completes the 30 pixel step for a bar.
                        y += 25

                    ElseIf sctype = "portrait" Then

                        ' Portrait markup carries a portrait code and a second number that both
                        ' sizes the portrait and decides whether paper is drawn behind it.
                        portraitCode = CInt(Val(spl2(1)))
                        portraitFeelCode = CInt(Val(spl2(2)))
                        ' Size is 1.4 times the second number, so 100 gives a 140 pixel portrait.
                        portraitW = CInt(portraitFeelCode * 1.4)

                        y += 10
                        ' A value of exactly 100 adds a paper picture 7 pixels above the portrait.
                        If portraitFeelCode = 100 Then
                            'add paper if 100%
                            IO_AddEventPic(x, y - 7, 120, 10000 + game.SE1_PORTRAITPAPER)
                        End If
                        ' The portrait is drawn for the regime of the current turn, 8 pixels in
                        ' from x.
                        Helper_AddPortraitUdsCode(portraitCode, x + 8, y, portraitFeelCode, portraitW, game.Data.RegimeObj(game.Data.Turn).id, 0, "", 0, -1, False, "Leader referenced in report", "", 0, 0)
                        ' Together with the earlier 10, a portrait of size 140 advances y by 10 +
                        ' 10 + 140 + 15 = 175.
                        y += 10 + portraitW + 15

                    Else
                        ' Markup with an unknown type falls back to plain text, so the raw segment
                        ' is still shown and still advances y by its height.
                        y += IO_AddTextAndReturnHeight(seg, x, y, w, IO_ColNr.Black, IO_FontNr.Regular)
                    End If
                Else
                    ' Plain text wraps to the current width and moves y down by the height it
                    ' took.
                    y += IO_AddTextAndReturnHeight(seg, x, y, w, IO_ColNr.Black, IO_FontNr.Regular)
                End If

                ' The width switch happens after the segment that crosses afterY, so that segment
                ' itself still uses the old width; once switched, the width stays newW for the
                ' rest of the string.
                If afterY > 0 And y >= afterY Then
                    'reduce width
                    w = newW
                End If

            End If
        Next

        ' The returned y lets the caller place further content directly below what was drawn.
        Return y
    End Function


    ''' <summary>
    ''' Creates one new random action card, either a leader recruit or a private asset project, for
    ''' the regime at index regNr. It writes the card row, its effect rows, any requirement rows and
    ''' a count row, then hands cards out.
    ''' </summary>
    Sub ExecMakeAndGiveScrapCard(ByVal regNr As Integer)
        Dim d As Integer
        Dim id As Integer
        Dim id2 As Integer
        Dim data3 As Integer
        Dim data4 As Integer
        Dim data5 As Integer
        Dim data6 As Integer
        Dim data7 As Integer
        Dim sc As String
        Dim c As String
        Dim rnd As Integer
        Dim t As Integer
        Dim i As Integer
        Dim i2 As Integer
        Dim cardtype As Integer
        Dim fow As String()
        Dim dy As String()
        Dim dx As String()
        Dim fb As String()
        Dim fg As String()
        Dim companyStatus As String()
        Dim companystatusTitle As String()
        Dim level As Integer
        Dim per As Integer
        Dim tag As Integer
        Dim tai As Integer
        Dim tac As Integer
        Dim tah As Integer
        Dim bid As Integer
        Dim polid As Integer
        Dim tad As Integer
        Dim tae As Integer
        Dim taf As Integer
        Dim taf1 As Integer
        Dim abilityValue As Integer
        Dim tag1 As Integer
        Dim ran As Integer
        Dim regid3 As Integer
        Dim card As Integer
        Dim taa As String()
        Dim tab As String()
        Dim tbf As String()
        Dim tbg As String()
        Dim dataid0 As Integer
        Dim assetvalue As Integer
        Dim reservevalue As Integer
        Dim tbk As SimpleList
        Dim weight As Integer
        Dim x As Boolean
        Dim tbl As Integer
        Dim tbm As Integer
        Dim tbn As Integer
        Dim positiontext As String
        Dim lctext As String
        Dim actiontext As String
        Dim actiontext2 As String
        Dim gainadtitle As String
        Dim lcname As String
        Dim targetzonReq As String
        Dim stringlistid As String = "SE_Data"
        ' regimeNr is the regime's id rather than its index; the count list is keyed on this id.
        Dim regimeNr As Integer = game.Data.RegimeObj(regNr).id
        ' Each table is resolved from the "SE_Data" list family by its number before use; the
        ' action, effect, count, requirement and project tables are the ones written or read
        ' below.
        Dim listid148 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistid, 148, 0, 0))
        Dim projectlistid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistid, 144, 0, 0))
        Dim actlistid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistid, 277, 0, 0))
        Dim efflistid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistid, 278, 0, 0))
        Dim countlistid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistid, 276, 0, 0))
        Dim reqlistid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistid, 345, 0, 0))
        Dim listid210 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistid, 210, 0, 0))
        Dim listid169 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistid, 169, 0, 0))
        Dim listid168 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistid, 168, 0, 0))
        Dim reslistid2 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))

        'randomly choose whether to make a leader or a popularity project
        rnd = 1
        ' A roughly even draw between the two card kinds: rnd stays 1 for a leader or becomes 2
        ' for a popularity project.
        If RandyNumber.Next(0, 100) < 50 Then
            rnd = 2
        End If

        '1=Leader, 2=popularity
        d = -1
        id2 = -1
        id = -1

        ' The new card id is one more than the highest column-0 id below 100000 in the action
        ' list, so ids at or above 100000 do not affect the numbering. For example, existing ids
        ' 12, 40 and 100500 give a new id of 41.
        For i2 = 0 To game.Data.StringListObj(actlistid).Length
            id2 = CInt(Val(game.Data.StringListObj(actlistid).Data(i2, 0)))
            If id2 < 100000 Then
                If id2 > d Then
                    d = id2
                End If
            End If
        Next
        ' These two event pictures fill columns 17 and 18 for either kind of card.
        id2 = game.Data.FindEventPic(177, "SE_Fate")
        id = game.Data.FindEventPic(178, "SE_Fate")

        ' If no id below 100000 is found, d stays -1 and the first card gets id 0.
        d += 1

        ' The row is appended and t is then read back from Length, so t indexes the new row for
        ' all the column writes that follow.
        game.Data.StringListObj(actlistid).AddRow(game.Data.StringListObj(actlistid).Length)
        t = game.Data.StringListObj(actlistid).Length
        game.Data.StringListObj(actlistid).Data(t, 0) = d.ToString()
        game.Data.StringListObj(actlistid).Data(t, 1) = "name"
        game.Data.StringListObj(actlistid).Data(t, 2) = "2"
        game.Data.StringListObj(actlistid).Data(t, 3) = "0"
        game.Data.StringListObj(actlistid).Data(t, 4) = "description"
        game.Data.StringListObj(actlistid).Data(t, 5) = "-1"
        game.Data.StringListObj(actlistid).Data(t, 6) = ""
        game.Data.StringListObj(actlistid).Data(t, 7) = ""
        game.Data.StringListObj(actlistid).Data(t, 8) = ""
        game.Data.StringListObj(actlistid).Data(t, 9) = ""
        game.Data.StringListObj(actlistid).Data(t, 10) = ""
        ' These column defaults are written first; both branches overwrite columns 1 to 4, 7 and
        ' 11 and add columns 20 to 24.
        game.Data.StringListObj(actlistid).Data(t, 11) = "4"
        game.Data.StringListObj(actlistid).Data(t, 12) = "999"
        game.Data.StringListObj(actlistid).Data(t, 13) = "0"
        game.Data.StringListObj(actlistid).Data(t, 14) = "0"
        game.Data.StringListObj(actlistid).Data(t, 15) = "0"
        game.Data.StringListObj(actlistid).Data(t, 16) = "0"
        game.Data.StringListObj(actlistid).Data(t, 17) = id2.ToString()
        game.Data.StringListObj(actlistid).Data(t, 18) = id.ToString()
        game.Data.StringListObj(actlistid).Data(t, 19) = "0"


        ' Leader branch. cardtype from Next(1, 3) is 1 or 2; type 2 names the leader after a
        ' political trait and adds a political bonus, and type 1 sets a personality stat instead.
        If rnd = 1 Then
            'leader

            cardtype = RandyNumber.Next(1, 3)

            ' Index 0 and indices 34 and 35 are empty in this table, and the draw loop below
            ' rerolls whenever it lands on an empty entry.
            fow = New String(42) {}
            fow(0) = ""
            fow(1) = "Fence"
            fow(2) = "Diplomat"
            fow(3) = "Chief"
            fow(4) = "Lawyer"
            fow(5) = "Rogue"
            fow(6) = "Agitator"
            fow(7) = "Ranger"
            fow(8) = "Gambler"
            fow(9) = "Roughneck"
            fow(10) = "Guard"
            fow(11) = "Officer"
            fow(12) = "Sport"
            fow(13) = "Ghoster"
            fow(14) = "Admin"
            fow(15) = "Improviser"
            fow(16) = "Warrior"
            fow(17) = "Indie"
            fow(18) = "Staffer"
            fow(19) = "Inspector"
            fow(20) = "Trader"
            fow(21) = "Techie"
            fow(22) = "Doctor"
            fow(23) = "Razer"
            fow(24) = "CO"
            fow(25) = "Scientist"
            fow(26) = "Prospector"
            fow(27) = "Scavenger"
            fow(28) = "Extractor"
            fow(29) = "Farmer"
            fow(30) = "Inventor"
            fow(31) = "Tanker"
            fow(32) = "Gunner"
            fow(33) = "Pothead"
            fow(34) = ""
            fow(35) = ""
            fow(36) = "Attacker"
            fow(37) = "Defender"
            fow(38) = "Wheeler"
            fow(39) = "Entrencher"
            fow(40) = "Spy"
            fow(41) = "Ecologist"
            dy = New String(99) {}
            dx = New String(99) {}
            dy(0) = ""
            dy(45) = "Logical"
            dy(46) = "Timid"
            dy(47) = "Loyal"
            dy(48) = "Submissive"
            dy(49) = "Altruist"
            dx(45) = "Emotional"
            dx(46) = "Heroic"
            dx(47) = "Ambitious"
            dx(48) = "Strong"
            dx(49) = "Corrupt"
            fb = New String(9) {}
            fg = New String(9) {}
            fb(1) = "Autocracy"
            fg(1) = "Autocratic"
            fb(2) = "Meritocracy"
            fg(2) = "Meritocratic"
            fb(3) = "Democracy"
            fg(3) = "Democratic"
            fb(4) = "Commerce"
            fg(4) = "Commercial"
            fb(5) = "Enforcement"
            fg(5) = "Enforcer"
            fb(6) = "Government"
            fg(6) = "Government"
            fb(7) = "Fist"
            fg(7) = "Militant"
            fb(8) = "Mind"
            fg(8) = "Thinking"
            fb(9) = "Heart"
            fg(9) = "Feeling"
            companyStatus = New String(5) {}
            companystatusTitle = New String(5) {}
            companyStatus(0) = ""
            companyStatus(1) = ""
            companyStatus(2) = "II"
            companyStatus(3) = "III"
            companyStatus(4) = "IV"
            companyStatus(5) = "V"
            companystatusTitle(1) = "A junior"
            companystatusTitle(2) = "An able"
            companystatusTitle(3) = "A talented"
            companystatusTitle(4) = "A great"
            companystatusTitle(5) = "A legendary"
            level = 0
            ' Starting at index 0, which is empty, forces at least one draw; Next(1, 42) picks
            ' from 1 to 41 until a named entry comes up.
            Do While fow(level) = ""
                level = RandyNumber.Next(1, 42)
            Loop
            per = 0
            tag = 0
            tai = 0
            ' Next(45, 50) only returns 45 to 49, all filled in dy, so this loop runs once; tag
            ' picks between the dy and dx words for that index.
            Do While dy(per) = ""
                per = RandyNumber.Next(45, 50)
                tag = RandyNumber.Next(0, 2)
            Loop

            ' tag 0 gives a low stat value from 1 to 9, and tag 1 gives a high value from 90 to
            ' 99.
            If tag = 0 Then
                tai = RandyNumber.Next(1, 10)
            End If
            If tag = 1 Then
                tai = RandyNumber.Next(90, 100)
            End If

            ' tac from 0 to 100 sets the leader grade tah: 0–59 gives 1, 60–84 gives 2, 85–94
            ' gives 3, 95–99 gives 4, and only 100 gives 5.
            tac = RandyNumber.Next(0, 101)
            If tac < 60 Then
                tah = 1
            ElseIf tac < 85 Then
                tah = 2
            ElseIf tac < 95 Then
                tah = 3
            ElseIf tac < 100 Then
                tah = 4
            Else
                tah = 5
            End If
            bid = RandyNumber.Next(1, 10)
            ' The political bonus scales with grade. For example, grade 2 gives 3 + {1,2,3}×2, so
            ' 5, 7 or 9.
            polid = 3 + RandyNumber.Next(1, 4) * tah
            c = ""
            If tag = 0 Then
                c = dy(per) & " " & fow(level)
            End If
            If tag = 1 Then
                c = dx(per) & " " & fow(level)
            End If
            ' For type 2 the political adjective replaces the personality-based name built just
            ' above.
            If cardtype = 2 Then
                c = fg(bid) & " " & fow(level)
            End If

            ' The grade title starts the description. A type 2 card also names the political key
            ' it raises, for example " If played Democracy +7.".
            sc = companystatusTitle(tah) & " " & c & " has been convinced to join us."
            If cardtype = 2 Then
                sc = sc & " If played " & fb(bid) & " +" & polid.ToString & "."
            End If
            ' Grades 2 to 5 add a roman numeral to the card name; grade 1 leaves it unchanged.
            If companyStatus(tah).Length > 0 Then
                c = c & " " & companyStatus(tah)
            End If
            game.Data.StringListObj(actlistid).Data(t, 7) = "0"
            game.Data.StringListObj(actlistid).Data(t, 11) = "4"
            game.Data.StringListObj(actlistid).Data(t, 1) = c
            ' The value in column 2 grows with grade. For example, grade 1 gives 2 + {1,2,3}×2, so
            ' 4, 6 or 8.
            tad = 2 + RandyNumber.Next(1, tah + 3) * 2
            game.Data.StringListObj(actlistid).Data(t, 2) = tad.ToString()
            ' Two distinct picture numbers are drawn; taf1 is bumped by one on a clash, and
            ' because its range stops at 165 the result stays within 137–166. Both numbers are
            ' then mapped to event pictures.
            tae = RandyNumber.Next(137, 167)
            taf1 = RandyNumber.Next(137, 166)
            If taf1 = tae Then
                taf1 = taf1 + 1
            End If
            taf1 = game.Data.FindEventPic(taf1, "SE_Fate")
            tae = game.Data.FindEventPic(tae, "SE_Fate")
            abilityValue = game.Data.FindEventPic(RandyNumber.Next(167, 177), "SE_Fate")
            ' tag1 is a random number written into column 24 and also passed into the effect
            ' script, so the row and its effect carry the same value.
            tag1 = RandyNumber.Next(1, 999999)
            game.Data.StringListObj(actlistid).Data(t, 4) = sc
            game.Data.StringListObj(actlistid).Data(t, 3) = tae.ToString()
            game.Data.StringListObj(actlistid).Data(t, 20) = "1"
            game.Data.StringListObj(actlistid).Data(t, 21) = taf1.ToString()
            game.Data.StringListObj(actlistid).Data(t, 22) = abilityValue.ToString()
            game.Data.StringListObj(actlistid).Data(t, 23) = "1"
            game.Data.StringListObj(actlistid).Data(t, 24) = tag1.ToString()
            'create leader card
            ran = RandyNumber.Next(1, 15)
            ' taf repeats the grade, and tac is redrawn in a grade-dependent range. For example,
            ' grade 1 gives 14 to 19, and grade 5 gives 30 to 59.
            tad = 0
            taf = tah
            tac = RandyNumber.Next(10 + taf * 4, 10 + taf * 10)
            ' The effect script is built by concatenating the drawn values into one statement
            ' string. The type 2 script clamps the political key at 100 with min; type 1 instead
            ' sets the stat numbered per to tai.
            If cardtype = 2 Then
                c = "exe(346,1," & tad.ToString & "," & ran.ToString & "," & taf.ToString & "," & tag1.ToString & "); TEMP1=che(249,13); exe(346,50,TEMP1," & level.ToString & "," & tac.ToString & "); CHARID=TEMP1; CHARPROFILE." & fb(bid) & "=6; REGKEY." & fb(bid) & "=min(100,REGKEY." & fb(bid) & "+" & polid.ToString & ");"
                game.Data.StringListObj(efflistid).AddRowWithData("[" + d.ToString() + "]", "", c, "Thanks to the scrapping of previous projects and focusing parts of those efforts on recruitment a travelling unaligned Leader has been convinced to join us. We pushed <LOOKUPCHARFIRSTNAME=<TEMP1>> <LOOKUPCHARLASTNAME=<TEMP1>> into our service. You can find this Leader in the Reserve Pool.", "1", "1", "A new Leader will be placed in the Reserve Pool.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            Else
                c = "exe(346,1," & tad.ToString & "," & ran.ToString & "," & taf.ToString & "," & tag1.ToString & "); TEMP1=che(249,13); exe(346,50,TEMP1," & level.ToString & "," & tac.ToString & "); CHARID=TEMP1; CHARSTAT." & per.ToString & "=" & tai.ToString & ";"
                game.Data.StringListObj(efflistid).AddRowWithData("[" + d.ToString() + "]", "", c, "Thanks to the scrapping of previous projects and focusing parts of those efforts on recruitment a travelling unaligned Leader has been convinced to join us. We pushed <LOOKUPCHARFIRSTNAME=<TEMP1>> <LOOKUPCHARLASTNAME=<TEMP1>> into our service. You can find this Leader in the Reserve Pool.", "1", "1", "A new Leader will be placed in the Reserve Pool.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If
            ' The count row for this regime and card id is read, incremented and written back, so
            ' a missing row starts from 0 and becomes 1.
            tac = CInt(Val(game.Data.StringListObj(countlistid).GetData2(0, regimeNr, 1, d, 2)))
            tac += 1
            game.Data.StringListObj(countlistid).SetData2(0, regimeNr, 1, d, 2, tac, True)


        Else
            'popularity

            regid3 = 1
            ' regid3 and card are fixed at 1, so every branch below that tests them runs.
            card = 1
            taa = New String(9) {}
            tab = New String(9) {}
            taa(1) = "Autocracy"
            tab(1) = "Autocratic"
            taa(2) = "Meritocracy"
            tab(2) = "Proud"
            taa(3) = "Democracy"
            tab(3) = "Democratic"
            taa(4) = "Commerce"
            tab(4) = "Commercial"
            taa(5) = "Enforcement"
            tab(5) = "Enforcer"
            taa(6) = "Government"
            tab(6) = "Statist"
            taa(7) = "Fist"
            tab(7) = "Militant"
            taa(8) = "Mind"
            tab(8) = "Thinking"
            taa(9) = "Heart"
            tab(9) = "Feeling"
            tbf = New String(9) {}
            tbg = New String(9) {}
            tbf(1) = "unrest"
            tbg(1) = ""
            tbf(2) = "fear"
            tbg(2) = ""
            tbf(3) = ""
            tbg(3) = ""
            tbf(4) = ""
            tbg(4) = ""
            tbf(5) = ""
            tbg(5) = ""
            tbf(6) = ""
            tbg(6) = ""
            tbf(7) = ""
            tbg(7) = ""
            tbf(8) = ""
            tbg(8) = ""
            tbf(9) = ""
            tbg(9) = ""

            ' Three values from the resources list shape the project filter below: dataid0 selects
            ' which ids are excluded, reservevalue gates id 104, and assetvalue gates id 771.
            dataid0 = CInt(Val(game.Data.StringListObj(reslistid2).GetData(0, 8, 2)))
            assetvalue = CInt(Val(game.Data.StringListObj(reslistid2).GetData(0, 11, 2)))
            reservevalue = CInt(Val(game.Data.StringListObj(reslistid2).GetData(0, 44, 2)))
            tbk = New SimpleList()
            ' Candidate projects go into a weighted SimpleList that is later drawn from at random.
            For i = 0 To game.Data.StringListObj(projectlistid).Length
                id2 = CInt(Val(game.Data.StringListObj(projectlistid).Data(i, 0)))
                data3 = CInt(Val(game.Data.StringListObj(projectlistid).Data(i, 2)))
                data4 = CInt(Val(game.Data.StringListObj(projectlistid).Data(i, 4)))
                data5 = CInt(Val(game.Data.StringListObj(projectlistid).Data(i, 5)))
                data7 = CInt(Val(game.Data.StringListObj(projectlistid).Data(i, 7)))
                data6 = CInt(Val(game.Data.StringListObj(projectlistid).Data(i, 14)))

                ' Rows whose column 7 is 1, 2, 3 or 7 are skipped, and only rows with columns 4
                ' and 5 below 1 and column 2 at most 1 are candidates.
                If data7 = 7 Or data7 = 1 Or data7 = 2 Or data7 = 3 Then
                Else
                    ' Weight starts at 1 and is raised by two further lookups on the same list
                    ' keyed on this row's column-14 value; the later check wins, so the weight
                    ' ends as 1, 2 or 3.
                    If data4 < 1 And data3 <= 1 And data5 < 1 Then
                        weight = 1
                        If CInt(Val(game.Data.StringListObj(projectlistid).GetData2(14, data6, 2, 2, 0))) > 0 Then
                            weight = 2
                        End If
                        If CInt(Val(game.Data.StringListObj(projectlistid).GetData2(14, data6, 2, 3, 0))) > 0 Then
                            weight = 3
                        End If
                        x = True
                        ' Ids from 801 to 809 are never offered.
                        If id2 >= 801 And id2 <= 809 Then x = False
                        'don't generate projects that are legal in the regime
                        If dataid0 = 1 Then
                            If id2 = 106 Then x = False
                            If id2 = 105 Then x = False
                        ElseIf dataid0 = 2 Then
                            If id2 = 101 Then x = False
                            If id2 = 106 Then x = False
                        ElseIf dataid0 = 3 Then
                            If id2 = 101 Then x = False
                            If id2 = 105 Then x = False
                        End If
                        ' Id 104 is dropped when the reserve value is below 1, and id 771 when the
                        ' asset value is below 3.
                        If reservevalue < 1 Then
                            If id2 = 104 Then x = False
                        End If
                        If assetvalue < 3 Then
                            If id2 = 771 Then x = False
                        End If
                        If x = True Then
                            ' The weight goes in the third position, which drives the weighted
                            ' draw below.
                            tbk.Add(id2, 10, weight, 0, 0, 0, 0, True, False)
                        End If
                    End If
                End If
            Next
            ' bid is the chosen project id; it is used below for the asset lookups, the effect and
            ' requirement scripts, and column 24.
            bid = tbk.GetRandomIdbasedOnWeight()
            ' tbl, read back from the list for the chosen id, is the level threshold used in the
            ' requirement row.
            tbl = tbk.FindData(bid, 1)
            ' tbm from 1 to 9 picks the political key and adjective, which are both indexed from
            ' 1.
            tbm = RandyNumber.Next(1, 10)
            tbn = 0
            positiontext = ""
            lctext = ""
            actiontext = ""
            actiontext2 = ""
            gainadtitle = ""
            ' The bonus is 3 plus 1 to 5, so 4 to 8.
            polid = 3 + RandyNumber.Next(1, 6) * 1
            If regid3 = 1 Then
                lctext = game.Data.StringListObj(projectlistid).GetData(0, bid, 1)
                positiontext = game.Data.StringListObj(projectlistid).GetData(0, bid, 12)
            End If
            If card = 1 Then
                actiontext = tab(tbm)
            End If
            If regid3 = 1 Then
                actiontext2 = actiontext & " " & positiontext
                gainadtitle = tab(tbm) & " artisans construct " & lctext & "."
            End If
            If card = 1 Then
                gainadtitle = gainadtitle & " If played " & taa(tbm) & " +" & polid.ToString & "."
            End If
            ' Project cards store 2 in column 7 and 7 in column 11, where leader cards store 0 and
            ' 4.
            game.Data.StringListObj(actlistid).Data(t, 7) = "2"
            game.Data.StringListObj(actlistid).Data(t, 11) = "7"
            game.Data.StringListObj(actlistid).Data(t, 1) = actiontext2
            ' The value in column 2 is 6, 8 or 10.
            tad = 2 + RandyNumber.Next(2, 5) * 2
            game.Data.StringListObj(actlistid).Data(t, 2) = tad.ToString()
            tae = RandyNumber.Next(137, 167)
            taf1 = RandyNumber.Next(137, 166)
            If taf1 = tae Then
                taf1 = taf1 + 1
            End If
            taf1 = game.Data.FindEventPic(taf1, "SE_Fate")
            tae = game.Data.FindEventPic(tae, "SE_Fate")
            ' The range 167 to 169 is narrower than the leader branch's 167 to 176.
            abilityValue = game.Data.FindEventPic(RandyNumber.Next(167, 170), "SE_Fate")
            game.Data.StringListObj(actlistid).Data(t, 4) = gainadtitle
            game.Data.StringListObj(actlistid).Data(t, 3) = tae.ToString()
            game.Data.StringListObj(actlistid).Data(t, 20) = "1"
            game.Data.StringListObj(actlistid).Data(t, 21) = taf1.ToString()
            game.Data.StringListObj(actlistid).Data(t, 22) = abilityValue.ToString()
            game.Data.StringListObj(actlistid).Data(t, 23) = "3"
            ' Column 23 is 3 here, against 1 for leaders, and column 24 holds the project id
            ' instead of a random number.
            game.Data.StringListObj(actlistid).Data(t, 24) = bid.ToString()
            lcname = ""
            targetzonReq = ""
            ' Two effect rows share the card id with opposite conditions: one applies when the
            ' zone already has a level of this asset, the other when it has none, so exactly one
            ' matches any zone.
            targetzonReq = "che(249,11,ZONEID," & bid.ToString() & ")>0"
            lcname = "exe(346,17,ZONEID," & bid.ToString() & ");"
            ' The bonus is clamped at 100. For example, a key at 97 raised by 6 ends at 100.
            lcname = lcname & " REGKEY." & taa(tbm) & "=min(100,REGKEY." & taa(tbm) & "+" & polid.ToString & ");"
            game.Data.StringListObj(efflistid).AddRowWithData("[" + d.ToString() + "]", targetzonReq, lcname, "Thanks to the scrapping of previous projects and focusing parts of those efforts on recruitment a group of " & tab(tbm) & " artisans have been convinced to upgrade the Private Asset '" & lctext & "'.", "1", "1", "The " & lctext & " Private Asset will be upgraded.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            ' The second variant, for zones with no level yet, builds a new asset instead of
            ' upgrading and carries the same bonus.
            targetzonReq = "che(249,11,ZONEID," & bid.ToString() & ")==0"
            lcname = "exe(346,18,ZONEID," & bid.ToString() & ");"
            lcname = lcname & " REGKEY." & taa(tbm) & "=min(100,REGKEY." & taa(tbm) & "+" & polid.ToString & ");"
            game.Data.StringListObj(efflistid).AddRowWithData("[" + d.ToString() + "]", targetzonReq, lcname, "Thanks to the scrapping of previous projects and focusing parts of those efforts on recruitment a group of " & tab(tbm) & " artisans have been convinced to construct a new " + lctext + ".", "1", "1", lctext & " Private Asset will be constructed.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            ' The requirement blocks zones whose level of this asset is already tbl or higher.
            lcname = "che(249,11,ZONEID," + bid.ToString() + ")<" + tbl.ToString() + ";"
            game.Data.StringListObj(reqlistid).AddRowWithData("[" + d.ToString() + "]", lcname, "Zone already has the highest level " + tbl.ToString() + " of this Asset Type", "1", "Must be friendly Zone that not yet a level " + tbl.ToString() + " of this Asset Type.")
            ' A second requirement limits the target to the player's own zones.
            If regid3 = 1 Then
                lcname = "TARGETREGIMEID==REGIMEID;"
                game.Data.StringListObj(reqlistid).AddRowWithData("[" + d.ToString() + "]", lcname, "Must be a friendly zone.", "1", "")
            End If
            ' Same read-increment-write of the per-regime count as in the leader branch.
            tac = CInt(Val(game.Data.StringListObj(countlistid).GetData2(0, regimeNr, 1, d, 2)))
            tac += 1
            game.Data.StringListObj(countlistid).SetData2(0, regimeNr, 1, d, 2, tac, True)
        End If


        ' Runs after both branches, once the new card and its linked rows exist.
        ExecMakeGiveActionCards(True)

    End Sub


    ''' <summary>
    ''' The card limit starts at 300 and gains 100 for each enabled feature, giving 300, 400 or 500.
    ''' </summary>
    Function Helper_MaxActionCards() As Integer
        Dim value As Integer
        value = 300
        If Helper_PolticsEnabled() Then value += 100
        If Helper_NavyEnabled() Then value += 100
        Return value
    End Function

End Class
