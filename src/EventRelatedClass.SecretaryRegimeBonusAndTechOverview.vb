' Builds two secretary reports for the regime whose turn it is. Each report is drawn into the
' event window with IO_AddText and IO_AddEventPic, and a running ypos moves down the page as rows
' are added. The first report lists regime feats with their bonus surplus or deficit. It then
' lists category 1 and category 2 rows of the status table, showing current values from the status
' values list and change icons against the value stored for the same regime and key in the design
' list. The second report sorts basic tech rows into research groups and prints each non-empty
' group under a header with clickable rows. Both methods resolve their string list indexes through
' CheckStringlistID and GetStringListByID before drawing anything, and both end with the text from
' Helper_TextExtro.
Partial Public Class EventRelatedClass
    Inherits Object

    ' use this sub (remember as Private Sub ! ) only if you establish the story from within VB code - it contains some raw logic that cannot be user defined.
    Public Sub ExecHardcodedStory_Secretary_RegimeBonusOverview(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim tiID As Integer = CheckStringlistID("SE_IO", 158, 0, 0) ' Titles 
        ' The report is always built for the regime whose turn it currently is, and its id is the
        ' key for every regime-keyed lookup below.
        Dim regimeCNr As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim cntX As Integer

        Dim temp, str As String
        Dim i, e, c, p, point, lastPoint, tempid, picNr As Integer

        Dim sID As String = "SE_Data"
        Dim slBonusCat As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sID, 515, 0, 0))
        Dim slCharID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sID, 191, 0, 0)) ' SecDep 
        Dim lsdID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sID, 196, 0, 0)) ' LifeSupportData 
        Dim slStatReq As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sID, 204, 0, 0)) ' Status Requirements
        Dim slBonusValues As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sID, 210, 0, 0)) ' Status Values
        Dim slNewBonus As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sID, 291, 0, 0)) ' Status Table
        Dim slDesign = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sID, 255, 0, 0)) ' Design
        Dim slTech = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sID, 184, 0, 0)) ' Tech
        Dim slTechFields = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sID, 185, 0, 0)) ' Tech Fields
        Dim slCharacter = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sID, 189, 0, 0)) ' Character
        Dim slCharacterAccessory = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sID, 188, 0, 0)) ' Character Accessory
        Dim slDesignTech = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(sID, 257, 0, 0)) ' Designs<->Tech
        Dim slNewBonusCat = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(sID, 291, 0, 0)) ' Status Table
        Dim slDesignTech2 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(sID, 257, 0, 0)) ' Designs<->Tech
        Dim slRegCharType = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(sID, 387, 0, 0)) ' RegimeCharType
        Dim slRegChar = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(sID, 388, 0, 0)) ' RegimeChar
        Dim slBasicRegChar = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(sID, 390, 0, 0)) ' BasicRegimeType

        ' read characters
        Dim characterID As Integer = Helper_GetCharacterId(regimeCNr, 8, 0, 0, -1)
        Dim characters As New SimpleList
        ' These life-support reads are keyed on the character id returned by Helper_GetCharacterId
        ' for this regime. cname is reused further down as a bonus key and then as a display
        ' label, so this value does not survive into the feat section.
        Dim speciesId As String = game.Data.StringListObj(lsdID).GetData(0, characterID, 2)
        Dim techlevel As String = game.Data.StringListObj(lsdID).GetData(0, characterID, 3)
        Dim cname As String = game.Data.StringListObj(lsdID).GetData(0, characterID, 4)
        Dim cjobtitle As String = Helper_GetCharacterJobTitle(characterID, False, False)

        Dim text As String
        Dim ypos As Integer

        str = "Feats and Bonuses overview"
        ' Any value returned by Helper_TextIntro is ignored here, because the body starts at a
        ' fixed ypos of 100 just below.
        Call Helper_TextIntro(str, 0, -1, 0)
        text = "FRM:"
        Dim textAuthor As String = techlevel & " " & cname

#Region "Regime Feats (text only)"
        ypos = 100
        text = "Sir," & vbNewLine & vbNewLine
        Call IO_AddText(text, 0, ypos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        text = ""
        temp = ""

        ypos += 40

#Region "Regime Feat Text"
        Dim sum As Integer
        ' Each RegimeChar row pairs a regime in column 0 with a feat type id in column 1, and only
        ' rows for the current regime are used.
        For e = 0 To game.Data.StringListObj(slRegChar).Length
            If Val(game.Data.StringListObj(slRegChar).Data(e, 0)) = regimeCNr Then
                tempid = Val(game.Data.StringListObj(slRegChar).Data(e, 1))
                ' From the feat type row, column 3 is the label shown in the bullet, column 5 is
                ' the bonus key used for the value lookup, and column 21 is the amount the feat
                ' requires.
                temp = game.Data.StringListObj(slRegCharType).GetData(0, tempid, 3)
                cname = game.Data.StringListObj(slRegCharType).GetData(0, tempid, 5)
                sum = Val(game.Data.StringListObj(slRegCharType).GetData(0, tempid, 21)) ' item is a bonus category

                ' GetData2 is called with the regime in column 0 and the bonus key in column 1,
                ' and reads column 2. Val turns the text into a number.
                p = Val(game.Data.StringListObj(slBonusValues).GetData2(0, regimeCNr, 1, cname, 2))
                point = Val(game.Data.StringListObj(slRegCharType).GetData(0, tempid, 1))
                ' Only feat types whose column 1 equals 1 are listed.
                If point = 1 Then
                    ' The intro sentence is printed once, before the first listed feat. text is
                    ' then set to "xxx" as a marker so the intro is not repeated and the check
                    ' after the loop knows that at least one feat was printed.
                    If text = "" Then
                        text = text & "Here is an overview of our regime feats."
                        Call IO_AddText(text, 0, ypos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        ypos += 40
                        text = "xxx"
                    End If

                    ' The label shows the difference between the bonus value and the requirement.
                    ' For example, p = 5 and sum = 3 gives "+2 surplus", p = 2 and sum = 3 gives
                    ' "-1 deficit" (the minus sign comes from ToString), and equal values give
                    ' "just enough".
                    If p - sum > 0 Then
                        cname = "+" & (p - sum).ToString & " surplus " & cname
                    ElseIf p - sum < 0 Then
                        cname = (p - sum).ToString & " deficit " & cname
                    Else
                        cname = "just enough " & cname
                    End If

                    ' The surplus or deficit note in brackets is shown only when the feat type
                    ' requires a positive amount. IO_AddTextAndReturnHeight advances ypos by the
                    ' rendered height, so long labels that wrap still push later rows down.
                    If sum > 0 Then
                        ypos += IO_AddTextAndReturnHeight("• {regimefeat}" & temp & " (" & cname & ")", 0, ypos, 800, IO_ColNr.Black, IO_FontNr.Regular)
                    Else
                        ypos += IO_AddTextAndReturnHeight("• {regimefeat}" & temp, 0, ypos, 800, IO_ColNr.Black, IO_FontNr.Regular)
                    End If
                Else
                    point = point
                End If
            End If
        Next

        ' text is still empty only when no feat passed the filters, so the no-feats line appears
        ' exactly when no intro or bullet was drawn.
        If text.Length < 2 Then
            Call IO_AddText("• You have no Regime Feats.", 0, ypos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            ypos += 20
        End If

        ' This adds 20 more pixels of spacing after the list whether or not any feats were found.
        If text.Length > 0 Then
            ypos += 20
        End If


#End Region
#End Region

#Region "Regime Bonuses (is bonus category 1)"
        text = "Here is an overview of our regime bonuses."
        Call IO_AddText(text, 0, ypos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        ypos += 40

        Dim text2 As String = ""
        Dim rowTooltip As String = ""

        temp = ""

        point = 0
        ' cntX counts the bonus rows actually drawn, and it drives the "no bonuses" fallback after
        ' the loop.
        cntX = 0

#Region "New Bonus"
        For e = 0 To game.Data.StringListObj(slNewBonusCat).Length
            ' Status table rows with 1 in column 1 are regime bonuses. Column 0 holds the bonus
            ' key.
            If Val(game.Data.StringListObj(slNewBonusCat).Data(e, 1)) = 1 Then
                str = game.Data.StringListObj(slNewBonusCat).Data(e, 0)
                p = Val(game.Data.StringListObj(slBonusValues).GetData2(0, regimeCNr, 1, str, 2))
                ' The comparison value is read from the design list with the same regime and key
                ' pattern as the current value, and the difference between the two drives the
                ' change icon.
                lastPoint = Val(game.Data.StringListObj(slDesign).GetData2(0, regimeCNr, 1, str, 2))

                If game.Data.Round = 1 Then ' because bonuses = points, status vs last status which one set of points did not have for turn 1
                    lastPoint = p
                End If

                ' A row is drawn if either the current value or the comparison value is positive.
                ' For example, a bonus that fell from 10 to 0 still appears, with a drop of 10.
                If p > 0 Or lastPoint > 0 Then
                    cntX += 1
                    point += 1
                    ' When the bonus category list exists and has a row for the key, the key is
                    ' replaced by the display name from column 1. Otherwise the raw key is shown.
                    ' FindRow's -1 result means the key was not found.
                    If slBonusCat > -1 Then
                        i = game.Data.StringListObj(slBonusCat).FindRow(0, str)
                        If i > -1 Then
                            str = game.Data.StringListObj(slBonusCat).Data(i, 1)
                        End If
                    End If

                    Call IO_AddText("• " & str, 0, ypos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    Call IO_AddText(p.ToString & "%", 250, ypos, 100, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    rowTooltip = ""
                    ' The tooltip joins column 3 of every Designs<->Tech row for this regime whose
                    ' column 1 matches str case-insensitively, one per line. At this point str
                    ' already holds the display name substituted above, not the raw key.
                    For c = 0 To game.Data.StringListObj(slDesignTech2).Length
                        If regimeCNr.ToString = game.Data.StringListObj(slDesignTech2).Data(c, 0) AndAlso LCase(str) = LCase(game.Data.StringListObj(slDesignTech2).Data(c, 1)) Then
                            If rowTooltip.Length > 0 Then
                                rowTooltip = rowTooltip & vbNewLine
                            End If
                            rowTooltip = rowTooltip & game.Data.StringListObj(slDesignTech2).Data(c, 3)
                        End If
                    Next

                    ' Picture index -1 adds no image. It places a 150×20 hover area over the value
                    ' column so the tooltip built above is shown there.
                    Call IO_AddEventPic(250, ypos, 150, 20, -1, rowTooltip, -1)
                    ' display change as well
                    i = p - lastPoint

                    ' The icon shows the sign of the change and the number beside it shows its
                    ' size. For example, p = 12 and a comparison value of 15 give i = -3, so the
                    ' icon at picture 9 is drawn with "3" next to it. When i is 0 only the icon at
                    ' picture 11 is drawn, with no number.
                    If i < 0 Then
                        picNr = game.Data.FindEventPic("", 9, "SE_Present")
                        Call IO_AddEventPic(300, ypos + 5, 15, 15, picNr, rowTooltip, -1)
                        Call IO_AddText(Math.Abs(i).ToString, 315, ypos + 7, 100, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                    ElseIf i > 0 Then
                        picNr = game.Data.FindEventPic("", 8, "SE_Present")
                        Call IO_AddEventPic(300, ypos + 5, 15, 15, picNr, rowTooltip, -1)
                        Call IO_AddText(Math.Abs(i).ToString, 315, ypos + 7, 100, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                    Else
                        picNr = game.Data.FindEventPic("", 11, "SE_Present")
                        Call IO_AddEventPic(300, ypos + 5, 15, 15, picNr, rowTooltip, -1)
                    End If
                    ' Each drawn bonus row takes a fixed 20 pixels, so the icon and its number
                    ' must stay within that height.
                    ypos += 20
                End If
            End If
        Next
        If cntX < 1 Then
            Call IO_AddText("• You have no bonuses.", 0, ypos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            ypos += 20
        End If
#End Region

#Region "New Bonus Point"
        ' This section repeats the bonus pass above for category 2 rows. Those values are shown
        ' without a percent sign, and a fixed tooltip replaces the per-row design list.
        ypos += 20

        text = "Here is an overview of bonus points (that will be translated to bonuses next turn)."
        Call IO_AddText(text, 0, ypos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        ypos += 40

        text2 = ""
        rowTooltip = ""

        temp = ""

        point = 0
        cntX = 0

        For e = 0 To game.Data.StringListObj(slNewBonusCat).Length
            ' Status table rows with 2 in column 1 are treated as bonus points rather than
            ' bonuses.
            If Val(game.Data.StringListObj(slNewBonusCat).Data(e, 1)) = 2 Then
                str = game.Data.StringListObj(slNewBonusCat).Data(e, 0)
                p = Val(game.Data.StringListObj(slBonusValues).GetData2(0, regimeCNr, 1, str, 2))
                lastPoint = Val(game.Data.StringListObj(slDesign).GetData2(0, regimeCNr, 1, str, 2))

                ' In round 1 the comparison value is set equal to the current one, so every row
                ' shows the unchanged icon.
                If game.Data.Round = 1 Then ' because bonus points = points, status vs last status which one set of points did not have for turn 1
                    lastPoint = p
                End If

                ' As in the bonus pass, a row is kept when either value is positive, and cntX
                ' counts the drawn rows for the fallback message.
                If p > 0 Or lastPoint > 0 Then
                    cntX += 1
                    point += 1

                    If slBonusCat > -1 Then
                        i = game.Data.StringListObj(slBonusCat).FindRow(0, str)
                        If i > -1 Then
                            str = game.Data.StringListObj(slBonusCat).Data(i, 1)
                        End If
                    End If

                    Call IO_AddText("• " & str, 0, ypos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    ' The point value is printed raw at x = 400, so the change icon sits further
                    ' right, at 450, than in the bonus section.
                    Call IO_AddText(p.ToString, 400, ypos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)


                    rowTooltip = "The change in Bonus Points acquired compared to previous turn."

                    ' display change as well
                    i = p - lastPoint
                    ' The same sign-to-icon mapping as the bonus section is used, shifted 150
                    ' pixels right to follow the wider value column.
                    If i < 0 Then
                        picNr = game.Data.FindEventPic("", 9, "SE_Present")
                        Call IO_AddEventPic(450, ypos + 5, 15, 15, picNr, rowTooltip, -1)
                        Call IO_AddText(Math.Abs(i).ToString, 465, ypos + 7, 100, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                    ElseIf i > 0 Then
                        picNr = game.Data.FindEventPic("", 8, "SE_Present")
                        Call IO_AddEventPic(450, ypos + 5, 15, 15, picNr, rowTooltip, -1)
                        Call IO_AddText(Math.Abs(i).ToString, 465, ypos + 7, 100, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                    Else
                        picNr = game.Data.FindEventPic("", 11, "SE_Present")
                        Call IO_AddEventPic(450, ypos + 5, 15, 15, picNr, rowTooltip, -1)
                    End If
                    ypos += 20
                End If
            End If
        Next
        If cntX < 1 Then
            Call IO_AddText("• No Bonus Points have been generated.", 0, ypos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            ypos += 20
        End If

        ' Helper_TextExtro returns the closing text, which is placed at the final ypos below the
        ' last section.
        str = Helper_TextExtro(0, -1)
        Call IO_AddText(str, 0, ypos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
#End Region
#End Region
    End Sub

    ' use this sub (remember as Private Sub ! ) only if you establish the story from within VB code - it contains some raw logic that cannot be user defined.
    Public Sub ExecHardcodedStory_Secretary_RegimeTechnologyOverview(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim tiID As Integer = CheckStringlistID("SE_IO", 158, 0, 0) ' Titles 
        Dim regimeCNr As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim i, h, k, c As Integer
        Dim temp, str As String

        Dim sID As String = "SE_Data"
        Dim slBasicTech = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sID, 190, 0, 0)) ' Basic Tech list
        Dim slStatus = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sID, 187, 0, 0)) ' Status (not necessary / might be an issue)
        Dim slStatReq = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sID, 204, 0, 0))
        Dim slStatPoint = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sID, 210, 0, 0))
        Dim slDesign = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sID, 255, 0, 0))
        Dim slTech = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sID, 184, 0, 0))
        Dim slTechFields = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sID, 185, 0, 0))
        Dim slCharacter = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sID, 189, 0, 0))
        Dim slCharAccess = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(sID, 188, 0, 0))
        Dim slDesignTech = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(sID, 257, 0, 0))
        Dim slNewBonusPoint = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(sID, 291, 0, 0))

        ' In this method the y position returned by Helper_TextIntro is used as the start of the
        ' body.
        Dim ypos As Integer = Helper_TextIntro("Technology overview", 0, -1, 1)

        temp = "Sir," & vbNewLine & vbNewLine
        temp = temp & "Here is an overview of the technology levels we have reached and the technology we know that exists."
        Call IO_AddText(temp, 0, ypos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        ' The 80-pixel step leaves room for the two-line greeting and intro sentence drawn just
        ' above.
        ypos += 80
        ' Each pass of the outer loop rescans all basic tech rows and collects into a fresh
        ' SimpleList the rows that belong to group i. That group's header and rows are then
        ' printed before the next pass starts.
        For i = 1 To 4
            Dim sl As New SimpleList
            For k = 0 To game.Data.StringListObj(slBasicTech).Length
                Dim techID As Integer = Val(game.Data.StringListObj(slBasicTech).Data(k, 0))
                temp = game.Data.StringListObj(slBasicTech).Data(k, 1)
                ' Column 2 of the basic tech row sets the kind: 1 is binary and 2 is linear.
                ' Column 3 holds the field id used for the field name lookup.
                Dim isLinear As Integer = Val(game.Data.StringListObj(slBasicTech).Data(k, 2))
                Dim fieldID As Integer = Val(game.Data.StringListObj(slBasicTech).Data(k, 3))
                str = ""
                If fieldID > 0 Then
                    ' The field name is read from the character accessory list, keyed on the field
                    ' id.
                    str = game.Data.StringListObj(slCharAccess).GetData(0, fieldID, 1)
                End If
                ' Call for the status
                c = Val(game.Data.StringListObj(slStatus).GetData2(0, techID, 1, regimeCNr, 2))
                If game.Data.StringListObj(slStatus).FindRow2(0, techID, 1, regimeCNr) = -1 Then c = -1

                ' A tech is grouped only when it has a positive field id and a field name other
                ' than "-1".
                If fieldID > 0 And str <> "-1" Then
                    'binary tech, researched
                    If i = 1 And c >= 100 And isLinear = 1 Then
                        ' The row index k is stored as the list id so the print loop can reread
                        ' the row through sl.Id(h). The field id is stored alongside it.
                        sl.Add(k, fieldID, 0, 0, 0, 0, 0, True, False)
                    End If

                    'Linear tech, researched
                    If i = 2 And c > 0 And isLinear = 2 Then
                        sl.Add(k, fieldID, 0, 0, 0, 0, 0, True, False)
                    End If

                    'binary tech not researched but started on
                    If i = 3 And c >= 0 And c < 100 And isLinear = 1 Then
                        sl.Add(k, fieldID, 0, 0, 0, 0, 0, True, False)
                    End If

                    'linear tech, not started on
                    If i = 4 And c = 0 And isLinear = 2 Then
                        sl.Add(k, fieldID, 0, 0, 0, 0, 0, True, False)
                    End If

                    'binary tech not yet discovered
                    If i = 5 And c < 0 And isLinear = 1 Then
                        sl.Add(k, fieldID, 0, 0, 0, 0, 0, True, False)
                    End If

                    'linear tech Non existent
                    If i = 6 And c < 0 And isLinear = 2 Then
                        sl.Add(k, fieldID, 0, 0, 0, 0, 0, True, False)
                    End If
                Else
                    If i = 7 Then
                        sl.Add(k, fieldID, 0, 0, 0, 0, 0, True, False)
                    End If

                End If
            Next
            ' Counter is the last used index, as the For h = 0 To sl.Counter loop shows, so -1
            ' means the group is empty. Empty groups get no header and no spacing.
            If sl.Counter > -1 Then
                ypos += 15
                If i = 1 Then
                    Call IO_AddText("Researched Binary Tech Fields", 0, ypos, 800, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
                    ypos += 35
                End If
                If i = 2 Then
                    Call IO_AddText("Researched Linear Tech Fields", 0, ypos, 800, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
                    ypos += 35
                End If
                If i = 3 Then
                    Call IO_AddText("Known and Research-in-Progress Binary Tech Fields", 0, ypos, 800, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
                    ypos += 35
                End If
                If i = 4 Then
                    Call IO_AddText("Known, but not researched, Linear Tech Fields", 0, ypos, 800, IO_ColNr.Black, IO_FontNr.SmallerHeader, False, False, False, False)
                    ypos += 35
                End If
                If i = 5 Then
                    Call IO_AddText("Yet Undiscovered Binary Tech Fields", 0, ypos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    ypos += 25
                End If
                If i = 6 Then
                    Call IO_AddText("Yet Undiscovered Linear Tech Fields", 0, ypos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    ypos += 25
                End If
                If i = 7 Then
                    Call IO_AddText("Development Note : Unassigned Tech Fields", 0, ypos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    ypos += 25
                End If
                ' The collected rows are sorted with SimpleList.Sort before they are printed.
                sl.Sort()
                Dim tmpID As Integer = -1

                ' The event looked up here is the one fired when a tech row is clicked. Each
                ' clickable area passes the row's tech id as TECHID.
                Dim eventID As Integer = CheckGetEventByLib("SE_Present", 560, 0, 0)
                For h = 0 To sl.Counter
                    Dim techID As Integer = Val(game.Data.StringListObj(slBasicTech).Data(sl.Id(h), 0))
                    temp = game.Data.StringListObj(slBasicTech).Data(sl.Id(h), 1)
                    Dim fieldID As Integer = Val(game.Data.StringListObj(slBasicTech).Data(sl.Id(h), 3))
                    str = ""
                    If fieldID > 0 Then
                        str = game.Data.StringListObj(slCharAccess).GetData(0, fieldID, 1)
                    End If
                    ' The status is reread here because only the row index was stored in the list.
                    ' k becomes -1 when the tech has no status row for this regime.
                    k = Val(game.Data.StringListObj(slStatus).GetData2(0, techID, 1, regimeCNr, 2))
                    tmpID = game.Data.StringListObj(slStatus).FindRow2(0, techID, 1, regimeCNr)
                    If tmpID = -1 Then k = -1
                    ' Groups 1 to 3 show the status value from column 2 as a percentage. The k >
                    ' -1 check makes sure tmpID is a real row before Data(tmpID, 2) is read.
                    If i >= 1 And i <= 3 And k > -1 Then
                        ' acquire static technology data
                        c = Val(game.Data.StringListObj(slStatus).Data(tmpID, 2))
                        Call IO_AddText(temp, 0, ypos, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        Call IO_AddText(c.ToString & "%", 350, ypos, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        Call IO_AddText(str.ToString, 450, ypos, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        ' A transparent 600×15 strip across the whole row is the click target, so
                        ' the name, percentage and field columns all open the detail event.
                        Call IO_AddEventPic(0, ypos, 600, 15, -1, "Click for detailed information", eventID, "TECHID", techID, 0)
                        ypos += 20
                    End If
                    ' Linear techs in group 4 always have a value of 0, so only the name and the
                    ' field are printed, with the field moved left to x = 350.
                    If i >= 4 And i <= 6 Then
                        Call IO_AddText(temp, 0, ypos, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        Call IO_AddText(str.ToString, 350, ypos, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        Call IO_AddEventPic(0, ypos, 600, 15, -1, "Click for detailed information", eventID, "TECHID", techID, 0)
                        ypos += 20
                    End If
                    If i = 7 Then '  This is where dev notes get put.
                        Call IO_AddText(temp, 0, ypos, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        If tmpID > -1 Then
                            c = Val(game.Data.StringListObj(slStatus).Data(tmpID, 2))
                            Call IO_AddText(c.ToString, 350, ypos, 300, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            Call IO_AddEventPic(0, ypos, 600, 15, -1, "Click for detailed information", eventID, "TECHID", techID, 0)
                        End If
                        ypos += 20
                    End If
                Next
            End If
        Next
        ' This 20-pixel gap separates the last group from the closing text.
        ypos += 20

        temp = Helper_TextExtro(0, -1)
        ypos = IO_AddTextAndReturnHeight(temp, 0, ypos, 800, IO_ColNr.Black, IO_FontNr.Regular)

    End Sub

End Class
