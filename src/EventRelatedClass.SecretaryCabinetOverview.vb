' Builds the cabinet overview text box for the regime whose turn it is, listing its cabinet
' members grouped into up to four categories with portraits, names, descriptions and call buttons.
' Members are first read from a character string list into a SimpleList whose weight encodes both
' category (hundreds band) and sort order, then the sorted list is walked once per category to lay
' out shaded panels. A vertical cursor, posystore, is shared across all categories and tracks
' where the next item goes. Category 2 is drawn in a right-hand column with two sub-columns, so
' its starting height is restored from the height saved before the other categories were drawn.
Option Strict Off
Option Explicit On

Imports System.Math

Partial Public Class EventRelatedClass

#Region "Hardcoded Events"

    ''' <summary>
    ''' Only the current regime's character id drives the output; the storyId and instance arguments
    ''' are not read here. The intro text must be emitted before the body and the extro after it,
    ''' because IO_AddText positions are absolute.
    ''' </summary>
    Sub ExecHardcodedStory_Secretary_CabinetOverview(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)

        'Cabinet overview Text Box
        'Member list in each category, sorted by relevance

        Dim text As String
        Dim charid, liegeid, locarrayid, jobid, i As Integer, stringid, stringid2, counter, tmp, tmp2, tmp3, number As Integer
        Dim count As Integer
        Dim ar1, ar2, ar5, j1, j10 As String
        Dim posx, posy, posxstore, posystore, lastposy, posxSubColumn, lastcategory As Integer
        Dim positivecolor As Color, namestring, namestring2, description As String
        Dim within1, within1b, level, j As Integer

        Dim ioStringlistId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ' charid is the regime's own character; cabinet rows are matched against it through column
        ' 5 of the character list.
        charid = game.Data.RegimeObj(game.Data.Turn).id
        stringid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 191, 0, 0))
        stringid2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        Dim stringid3 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 204, 0, 0))
        Dim stringid4 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0))
        Dim stringid5 As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 210, 0, 0))
        Dim stringid7 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 184, 0, 0))
        Dim stringid8 As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 188, 0, 0))
        'Link to Liege
        liegeid = Helper_GetCharacterId(charid, 8, 0, 0, -1)

        'Link to capital city
        locarrayid = Val(game.Data.StringListObj(stringid4).GetData(0, charid, 12))

        Dim list As New SimpleList
        ar1 = "Cabinet overview"


        Helper_TextIntro(ar1, 0, -1, 0)

        'Link to Liege
        liegeid = Helper_GetCharacterId(charid, 8, 0, 0, -1)


        ' A computer level above zero adds a "Superiors" category (index -1) to the loop and lets
        ' rows with column 8 equal to 21 into the list.
        Dim compulevel As Integer = Val(game.Data.StringListObj(stringid5).GetData2(0, game.Data.RegimeObj(game.Data.Turn).id, 1, "compuLevel", 2))
        Dim inLands As Boolean = False
        Dim startpos As Integer = 0
        If compulevel > 0 Then
            inLands = True
            startpos = -1
        End If

        ' Collects every character row owned by charid into list, giving each a weight whose
        ' hundreds band selects the category: type 6 falls in 0 to 99 (Advisors), type 4 in 100 to
        ' 199 (SHQ Commanders), type 5 in 200 to 299 (Council Directors) and superiors in -100 to
        ' -1.
        For i = 0 To game.Data.StringListObj(stringid2).Length
            counter = Val(game.Data.StringListObj(stringid2).Data(i, 5))
            If counter = charid Then
                within1 = Val(game.Data.StringListObj(stringid2).Data(i, 6))
                within1b = Val(game.Data.StringListObj(stringid2).Data(i, 8))
                ' The order of these checks matters because a row of type 4, 5 or 6 never falls
                ' through to the superior check, even when its column 8 is 21.
                If within1 = 4 Or within1 = 5 Or within1 = 6 Then
                    tmp = Val(game.Data.StringListObj(stringid2).Data(i, 7))
                    tmp2 = Val(game.Data.StringListObj(stringid2).Data(i, 0))
                    If within1 = 6 Then
                        number = 0
                    End If
                    If within1 = 5 Then
                        number = 200
                    End If
                    If within1 = 4 Then
                        number = 100
                    End If

                    ' Council directors get their level added to the base 200 so sorting orders
                    ' them within the band, e.g. a level of 3 gives weight 203. The level comes
                    ' from column 8 of list stringid8 when that list is wide enough, otherwise
                    ' from the value found in list stringid7.
                    If within1 = 5 Then
                        tmp3 = Val(game.Data.StringListObj(stringid7).GetData(0, tmp, 1))
                        If game.Data.StringListObj(stringid8).Width >= 8 Then
                            ' code added 03.11.2017 to add level bonus to attached cabinet members
                            level = Val(game.Data.StringListObj(stringid8).GetData(0, tmp3, 8))
                        Else
                            level = tmp3
                        End If
                        number = number + level
                    End If
                    Call list.Add(tmp2, number, 0, 0, 0, 0, 0, True, False)

                ElseIf inLands And within1b = 21 Then
                    tmp2 = Val(game.Data.StringListObj(stringid2).Data(i, 0))
                    ' Superiors use a fixed weight of -50, which puts them in the band from -100
                    ' to -1 that loop pass within1b = -1 selects.
                    list.Add(tmp2, -50, 0, 0, 0, 0, 0, True, False)
                End If
            End If
        Next

        ' Sorting by weight puts categories in ascending band order and orders members inside each
        ' band before layout.
        list.Sort()

        ' Counter is the last index, so one is added to get the member count; superiors are
        ' included in this number.
        count = list.Counter + 1

        posystore = 60

        ar1 = "Sir," + vbNewLine + vbNewLine
        'get the capital city
        ar1 = ar1 & "Your cabinet is currently composed of " & count.ToString & " member(s)." & vbNewLine
        If locarrayid > 0 Then
            number = game.HandyFunctionsObj.GetLocationByID(locarrayid)
            If number > -1 Then
                ar1 = ar1 + "Your cabinet is seated at your capital city: " & game.Data.LocObj(number).Name & "."
            End If
        End If
        ' The greeting block is given a fixed 100 pixels in total, from the two increments below,
        ' no matter how long the text turns out to be.
        IO_AddText(ar1, 0, posystore, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        posystore += 80

        posystore += 20


        ' From here liegeid holds an event id that the Call buttons fire, not a character id.
        liegeid = CheckGetEventByLib("SE_Present", 546, 0, 0)

        posxstore = posx
        ' posxSubColumn saves the vertical start of the first panel so that category 2 can begin
        ' at the same height in the right column.
        posxSubColumn = posystore
        lastposy = posystore
        lastcategory = 0
        ' Half-transparent gray (alpha 128) used to tint every category's background panel.
        positivecolor = Color.FromArgb(128, game.seColGray.R, game.seColGray.G, game.seColGray.B)
        number = 0

        ' One pass per category; the first pass is -1 only when superiors are enabled.
        For within1b = startpos To 2 'category
            namestring2 = ""
            within1 = 0
            For i = 0 To list.Counter
                ' First counts the members in this band, so the background panel can be sized
                ' before any entries are drawn.
                If (list.Weight(i) >= within1b * 100 And list.Weight(i) < (within1b + 1) * 100) Then
                    within1 += 1
                End If
            Next
            ' A 10 pixel gap separates categories 0 and 1 from the one above, but only when the
            ' previous category drew anything.
            If within1b = 1 And lastcategory > 0 Then posystore += 10
            If within1b = 0 And lastcategory > 0 Then posystore += 10
            If within1b = 2 Then
                posx = posxstore + 270 + 25
                posystore = posxSubColumn
            End If
            ' The count is stored here because within1 is reused inside the entry loop for each
            ' member's type.
            lastcategory = within1
            If within1 > 0 Then
                If within1b <= 1 Then
                    ' Left column panel: 270 wide and 120 per member plus 10 padding, e.g. 3
                    ' advisors give a height of 370.
                    IO_AddTemporaryPic(posx - 5, posystore - 5, 270, 10 + 120 * within1, "shadow/random/whiteblock3.png", positivecolor, 0)
                End If
                If within1b = 2 Then
                    ' Category 2 has two members per row, so height uses half the count rounded
                    ' up, e.g. 5 directors give 10 + 120 * 3 = 370, and the panel is 540 wide.
                    IO_AddTemporaryPic(posx - 5, posystore - 5, 270 * 2, 10 + 120 * CInt(Ceiling(within1 / 2)), "shadow/random/whiteblock3.png", positivecolor, 0)
                End If

                If within1b = -1 Then ar1 = "Superiors"
                If within1b = 0 Then ar1 = "Advisors"
                If within1b = 1 Then ar1 = "SHQ Commanders"
                If within1b = 2 Then ar1 = "Council Directors"

                IO_AddText(ar1, posx, posystore - 12, 400, IO_ColNr.GrayDark, IO_FontNr.SmallerHeader, False, False, False, False)
                posystore += 25
                number = -1
                For i = 0 To list.Counter
                    If (list.Weight(i) >= within1b * 100 And list.Weight(i) < (within1b + 1) * 100) Then
                        number += 1
                        If within1b = 2 Then
                            ' Even positions take the left sub-column and odd positions the right
                            ' one, e.g. number 0 at posxstore + 295 and number 1 at posxstore +
                            ' 565.
                            If (number + 2) Mod 2 = 0 Then
                                posx = posxstore + 270 + 25
                            Else
                                posx = posxstore + 270 + 25 + 270
                            End If

                        End If
                        posy = posystore
                        ' tmp2 is the member's character id, used to look up name parts, type,
                        ' link and job from the character list.
                        tmp2 = list.Id(i)
                        namestring2 = ""

                        j1 = game.Data.StringListObj(stringid2).GetData(0, tmp2, 2)
                        ar2 = game.Data.StringListObj(stringid2).GetData(0, tmp2, 3)
                        ar5 = game.Data.StringListObj(stringid2).GetData(0, tmp2, 4)
                        j10 = Helper_GetCharacterJobTitle(tmp2, False, True)

                        within1 = Val(game.Data.StringListObj(stringid2).GetData(0, tmp2, 6))
                        tmp = Val(game.Data.StringListObj(stringid2).GetData(0, tmp2, 7))

                        jobid = Val(game.Data.StringListObj(stringid2).GetData(0, tmp2, 12))
                        ar1 = game.Data.StringListObj(stringid3).GetData(0, jobid, 1)
                        ' counter now holds the event fired by clicking the portrait of
                        ' non-superior members.
                        counter = CheckGetEventByLib("SE_Present", 531, 0, 0)

                        IO_AddEventPic(posx + 5, posystore, 66, 10000 + game.SE1_PORTRAITPAPER2)
                        ' Superiors get a fixed tooltip text, while others show their first and
                        ' last name parts.
                        If within1b = -1 Then
                            Helper_AddPortraitUdsCode(tmp2, posx + 8, posystore + 4, 58, 81, charid, 0, "CHARID", tmp2, -1, False, "The Computer will try to make sure the nation is governed correctly and fairly for all.", "", 0, 0)
                        Else
                            Helper_AddPortraitUdsCode(tmp2, posx + 8, posystore + 4, 58, 81, charid, 0, "CHARID", tmp2, counter, False, ar2 + " " + ar5, "", 0, 0)
                        End If

                        ar1 = ""
                        ' The optional prefix from column 2 is put before the name only when it is
                        ' non-empty; TrimStart below removes the leading space left when the first
                        ' name part is empty.
                        If j1.Length > 0 Then
                            ar1 = ar1 & j1 & " "
                        End If
                        ar1 = ar1 & ar2 & " " & ar5


                        namestring = ar1
                        namestring = namestring.TrimStart
                        description = j10
                        ' For superiors the job title is replaced with the computer level and a
                        ' compact loyalty summary.
                        If within1b = -1 Then
                            description = "Level " & compulevel.ToString & vbNewLine
                            ' stringid5 is overwritten here; compulevel was already read from the
                            ' earlier list, so nothing later depends on the old value.
                            stringid5 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 197, 0, 0))
                            Dim loyaltystring(10) As String
                            loyaltystring(1) = "Dem"
                            loyaltystring(2) = "Mer"
                            loyaltystring(3) = "Aut"
                            loyaltystring(4) = "Com"
                            loyaltystring(5) = "Enf"
                            loyaltystring(6) = "Gov"
                            loyaltystring(7) = "Fist"
                            loyaltystring(8) = "Mind"
                            loyaltystring(9) = "Heart"
                            Dim loyalty(10) As Integer
                            loyalty(1) = Val(game.Data.StringListObj(stringid5).GetData2(0, tmp2, 1, "democracy", 2))
                            loyalty(2) = Val(game.Data.StringListObj(stringid5).GetData2(0, tmp2, 1, "meritocracy", 2))
                            loyalty(3) = Val(game.Data.StringListObj(stringid5).GetData2(0, tmp2, 1, "autocracy", 2))
                            loyalty(4) = Val(game.Data.StringListObj(stringid5).GetData2(0, tmp2, 1, "commerce", 2))
                            loyalty(5) = Val(game.Data.StringListObj(stringid5).GetData2(0, tmp2, 1, "enforcement", 2))
                            loyalty(6) = Val(game.Data.StringListObj(stringid5).GetData2(0, tmp2, 1, "government", 2))
                            loyalty(7) = Val(game.Data.StringListObj(stringid5).GetData2(0, tmp2, 1, "fist", 2))
                            loyalty(8) = Val(game.Data.StringListObj(stringid5).GetData2(0, tmp2, 1, "mind", 2))
                            loyalty(9) = Val(game.Data.StringListObj(stringid5).GetData2(0, tmp2, 1, "heart", 2))
                            tmp3 = 0
                            ' Each loyalty value of 1 to 3 is shown with 4 - value minus signs and
                            ' each value of 4 or more with value - 3 plus signs, e.g. democracy 2
                            ' gives "Dem--" and commerce 5 gives "Com++". A value of 7 or more
                            ' still adds the name, but with no sign.
                            For j = 1 To 9
                                j10 = ""
                                If loyalty(j) > 0 And loyalty(j) < 4 Then

                                    level = 4 - loyalty(j)
                                    ' Entries are separated by commas, three per line: the
                                    ' separator is skipped at the start of each line and a line
                                    ' break follows every third entry.
                                    If (tmp3 Mod 3) > 0 And tmp3 > 0 Then description = description + ", "
                                    description = description + loyaltystring(j)
                                    If level = 1 Then description = description + "-"
                                    If level = 2 Then description = description + "--"
                                    If level = 3 Then description = description + "---"
                                    tmp3 += 1
                                    If tmp3 Mod 3 = 0 Then description = description + vbNewLine
                                ElseIf loyalty(j) >= 4 Then

                                    level = loyalty(j) - 3
                                    If (tmp3 Mod 3) > 0 And tmp3 > 0 Then description = description + ", "
                                    description = description + loyaltystring(j)
                                    If level = 1 Then description = description + "+"
                                    If level = 2 Then description = description + "++"
                                    If level = 3 Then description = description + "+++"
                                    tmp3 += 1
                                    If tmp3 Mod 3 = 0 Then description = description + vbNewLine
                                End If


                            Next j

                        End If

                        ar1 = ar1 & ", " & j10
                        ' Type 6 members show their attachment, while all other types show a
                        ' suitability rating computed from their id, type and column 7 link.
                        If within1 = 6 Then
                            'attachable

                            If tmp < 1 Then
                                namestring2 = "(is not attached)"
                            Else

                                ar1 = game.Data.StringListObj(stringid2).GetData(0, tmp, 2)
                                ar2 = game.Data.StringListObj(stringid2).GetData(0, tmp, 3)
                                ar5 = game.Data.StringListObj(stringid2).GetData(0, tmp, 4)
                                j10 = Helper_GetCharacterJobTitle(tmp, False, False)
                                namestring2 = "(attached: " & j10 & ")."
                            End If
                        Else
                            namestring2 = "Suitability: " & Helper_GetCharacterSuitabilityRating(tmp2, within1, tmp).ToString
                        End If

                        ' Each text block returns its drawn height, so the cursor moves down by
                        ' the real wrapped height inside the 185-wide text column; the 3 pixel
                        ' step back tightens the gap under the bold name.
                        posystore += IO_AddTextAndReturnHeight(namestring, posx + 80, posystore - 5, 185, IO_ColNr.Black, IO_FontNr.RegularBold)
                        posystore -= 3
                        posystore += IO_AddTextAndReturnHeight(description, posx + 80, posystore, 185, IO_ColNr.Black, IO_FontNr.Small)
                        ' Superiors show neither the attachment or suitability line nor a Call
                        ' button.
                        If namestring2.Length > 0 And within1b > -1 Then posystore += IO_AddTextAndReturnHeight(namestring2, posx + 80, posystore, 185, IO_ColNr.Black, IO_FontNr.Small)


                        ' The button passes the member's character id as the choice value to the
                        ' event held in liegeid.
                        If within1b > -1 Then IO_AddButton("Call", posx + 80, posystore, 80, "CHOICE", tmp2, 0, "Click to call this Leader.", liegeid, 3)

                        ' After a left director the cursor goes back to the row top so the right
                        ' sibling lines up, with the row's end saved in lastposy. After a right
                        ' director the cursor moves down one 120 pixel row.
                        If within1b = 2 Then
                            If (number + 2) Mod 2 > 0 Then
                                posystore = posy + 120
                            Else
                                If posystore + 120 > lastposy Then lastposy = posystore + 120
                                posystore = posy
                            End If
                        Else
                            posystore = posy + 120
                        End If


                        ' lastposy keeps the lowest point reached in either column, so the extro
                        ' lands below the taller one.
                        If posystore > lastposy Then lastposy = posystore
                    End If
                Next i
            End If
        Next within1b
        ' The extro starts 40 pixels above the lowest point reached, taking up part of the last
        ' row's 120 pixel space.
        posystore = lastposy - 40
        ar1 = Helper_TextExtro(0, -1)
        IO_AddText(ar1, 0, posystore, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)


    End Sub

#End Region


End Class
