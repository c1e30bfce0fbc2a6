' Expands bracketed placeholder tags in an event message text into current game values, then
' appends the finished text as a new message entry to one regime, two regimes or every regime.
' Tags are resolved in fixed passes: temp strings, then temp variables, then one combined pass for
' game variables, names, portraits, regime variables and hex names, and last the date. Text
' inserted by an earlier pass is scanned again by the later passes. The stored message takes its
' style, notes, group, name, visibility flags and sound from settings on game.EditObj, which must
' be set before the call. The sound setting is cleared once the message is stored.
Option Strict Off
Option Explicit On

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Pass -1 in regnr1 to post the message to every regime, or a regime index to post it to that
    ''' regime. regnr2 names a second recipient and is used only when regnr1 is a valid index. When
    ''' overwritescndesc is above zero, the expanded text also becomes game.Data.Description.
    ''' eventpicnr is the default front picture, and portrait tags may replace it. useStyle3 forces
    ''' style 3 in place of EditObj.MessageStyle. Tag contents are read with Val, so
    ''' "[tempvar]12[/tempvar]" reads index 12, and empty or non-numeric contents read as 0.
    ''' </summary>
    Public Sub GenericAddMessage(ByVal regnr1 As Integer, ByVal regnr2 As Integer, ByVal overwritescndesc As Integer, ByVal eventpicnr As Integer, ByVal datastring As String, Optional ByVal useStyle3 As Boolean = False)
        Dim scn As Integer
        Dim neww As Integer
        Dim foundnr1 As String
        Dim foundnr As String
        Dim dataf As String
        Dim hh1 As Integer
        Dim hh2 As Integer
        Dim hhh As Integer
        Dim SearchAgain As Integer
        Dim nr As Integer
        Dim nr1 As Integer

        'translate tempvars and gamevars
        SearchAgain = 1
        ' Each pass replaces only the first [tempstring] pair and sets SearchAgain so the loop
        ' runs again. The loop ends once no usable pair is left. Temp strings are expanded before
        ' every other tag, so a temp string may itself contain [tempvar], [unitname] or other
        ' tags, and the later loops resolve them.
        Do While SearchAgain = 1
            SearchAgain = 0
            hh1 = InStr(datastring, "[tempstring]")
            If hh1 > 0 Then
                hh2 = InStr(datastring, "[/tempstring]")
                ' The positions come from the first opening tag and the first closing tag. Only a
                ' closing tag that lies after the opening tag makes a pair; otherwise the text is
                ' left as it is and the loop stops.
                If hh2 > hh1 And hh2 > 0 Then
                    ' Example: in "A[tempstring]7[/tempstring]" the opening tag is at 2 and is 12
                    ' characters long, so the contents start at 14. The closing tag is at 15, so
                    ' the length is 15 - 14 = 1, which reads "7".
                    foundnr = Mid(datastring, hh1 + Len("[tempstring]"), hh2 - (hh1 + Len("[tempstring]")))
                    nr = Val(foundnr)
                    foundnr1 = game.Data.RealTempString(nr)
                    ' Left keeps the text before the opening tag and Mid keeps the text after the
                    ' closing tag. The whole tag pair, number included, is therefore replaced by
                    ' the looked-up text.
                    dataf = Left(datastring, hh1 - 1) + foundnr1 + Mid(datastring, hh2 + Len("[/tempstring]"))
                    datastring = dataf
                    SearchAgain = 1
                End If
            End If
        Loop

        SearchAgain = 1
        ' This pass runs before the main tag pass, so nested input such as
        ' "[unitname][tempvar]3[/tempvar][/unitname]" first becomes a unit index and is then
        ' turned into a unit name by the next loop.
        Do While SearchAgain = 1
            SearchAgain = 0
            hh1 = InStr(datastring, "[tempvar]")
            If hh1 > 0 Then
                hh2 = InStr(datastring, "[/tempvar]")
                If hh2 > hh1 And hh2 > 0 Then
                    foundnr = Mid(datastring, hh1 + Len("[tempvar]"), hh2 - (hh1 + Len("[tempvar]")))
                    nr = Val(foundnr)
                    ' Str puts a leading space before non-negative numbers and Trim removes it, so
                    ' a value of 42 is inserted as "42".
                    foundnr1 = Trim(Str(game.Data.TempVar(nr)))
                    dataf = Left(datastring, hh1 - 1) + foundnr1 + Mid(datastring, hh2 + Len("[/tempvar]"))
                    datastring = dataf
                    SearchAgain = 1
                End If
            End If
        Loop

        SearchAgain = 1
        ' Each pass handles at most one occurrence of each tag kind, in the order written below.
        ' Any replacement sets SearchAgain, so the whole set is scanned again. The loop stops
        ' after a pass that replaces nothing.
        Do While SearchAgain = 1
            SearchAgain = 0
            hh1 = InStr(datastring, "[gamevar]")
            If hh1 > 0 Then
                hh2 = InStr(datastring, "[/gamevar]")
                If hh2 > hh1 And hh2 > 0 Then
                    foundnr = Mid(datastring, hh1 + Len("[gamevar]"), hh2 - (hh1 + Len("[gamevar]")))
                    nr = Val(foundnr)
                    foundnr1 = Trim(Str(game.Data.GameSlot(nr)))
                    dataf = Left(datastring, hh1 - 1) + foundnr1 + Mid(datastring, hh2 + Len("[/gamevar]"))
                    datastring = dataf
                    SearchAgain = 1
                End If
            End If

            hh1 = InStr(datastring, "[regimename]")
            If hh1 > 0 Then
                hh2 = InStr(datastring, "[/regimename]")
                If hh2 > hh1 And hh2 > 0 Then
                    foundnr = Mid(datastring, hh1 + Len("[regimename]"), hh2 - (hh1 + Len("[regimename]")))
                    nr = Val(foundnr)
                    ' The tag contents are used directly as an index into RegimeObj.
                    foundnr1 = (game.Data.RegimeObj(nr).Name)
                    dataf = Left(datastring, hh1 - 1) + foundnr1 + Mid(datastring, hh2 + Len("[/regimename]"))
                    datastring = dataf
                    SearchAgain = 1
                End If
            End If

            hh1 = InStr(datastring, "[unitname]")
            If hh1 > 0 Then
                hh2 = InStr(datastring, "[/unitname]")
                If hh2 > hh1 And hh2 > 0 Then
                    foundnr = Mid(datastring, hh1 + Len("[unitname]"), hh2 - (hh1 + Len("[unitname]")))
                    nr = Val(foundnr)
                    foundnr1 = (game.Data.UnitObj(nr).Name)
                    dataf = Left(datastring, hh1 - 1) + foundnr1 + Mid(datastring, hh2 + Len("[/unitname]"))
                    datastring = dataf
                    SearchAgain = 1
                End If
            End If

            hh1 = InStr(datastring, "[hisname]")
            If hh1 > 0 Then
                hh2 = InStr(datastring, "[/hisname]")
                If hh2 > hh1 And hh2 > 0 Then
                    foundnr = Mid(datastring, hh1 + Len("[hisname]"), hh2 - (hh1 + Len("[hisname]")))
                    nr = Val(foundnr)
                    ' A unit linked to a historical unit (Historical above -1) shows that
                    ' historical unit's name. A unit with no link shows its own name.
                    If game.Data.UnitObj(nr).Historical > -1 Then
                        nr = game.Data.UnitObj(nr).Historical
                        foundnr1 = (game.Data.HistoricalUnitObj(nr).Name)
                    Else
                        foundnr1 = (game.Data.UnitObj(nr).Name)
                    End If
                    dataf = Left(datastring, hh1 - 1) + foundnr1 + Mid(datastring, hh2 + Len("[/hisname]"))
                    datastring = dataf
                    SearchAgain = 1
                End If
            End If

            hh1 = InStr(datastring, "[realhisname]")
            If hh1 > 0 Then
                hh2 = InStr(datastring, "[/realhisname]")
                If hh2 > hh1 And hh2 > 0 Then
                    foundnr = Mid(datastring, hh1 + Len("[realhisname]"), hh2 - (hh1 + Len("[realhisname]")))
                    ' Unlike [hisname], the contents here are a historical unit ID, which
                    ' GetHistoricalUnitByID maps to an index. A negative ID, or a lookup that
                    ' returns -1, inserts empty text, and the tag is still removed.
                    nr = Val(foundnr)
                    foundnr1 = ""
                    If nr > -1 Then
                        nr = game.HandyFunctionsObj.GetHistoricalUnitByID(nr)
                        If nr > -1 Then
                            foundnr1 = (game.Data.HistoricalUnitObj(nr).Name)
                        End If
                    Else
                        foundnr1 = ""
                    End If
                    dataf = Left(datastring, hh1 - 1) + foundnr1 + Mid(datastring, hh2 + Len("[/realhisname]"))
                    datastring = dataf
                    SearchAgain = 1
                End If
            End If

            hh1 = InStr(datastring, "[commander]")
            If hh1 > 0 Then
                hh2 = InStr(datastring, "[/commander]")
                If hh2 > hh1 And hh2 > 0 Then
                    foundnr = Mid(datastring, hh1 + Len("[commander]"), hh2 - (hh1 + Len("[commander]")))
                    nr = Val(foundnr)
                    ' A negative unit index gives "Commander", as in Execmessagenote2.
                    If nr > -1 Then
                        ' For a linked unit the historical commander name is used. For an unlinked
                        ' unit the unit's own name is used.
                        If game.Data.UnitObj(nr).Historical > -1 Then
                            nr = game.Data.UnitObj(nr).Historical
                            foundnr1 = (game.Data.HistoricalUnitObj(nr).CommanderName)
                        Else
                            foundnr1 = (game.Data.UnitObj(nr).Name)
                        End If
                    Else
                        foundnr1 = "Commander"
                    End If
                    dataf = Left(datastring, hh1 - 1) + foundnr1 + Mid(datastring, hh2 + Len("[/commander]"))
                    datastring = dataf
                    SearchAgain = 1
                End If
            End If

            hh1 = InStr(datastring, "[realcommander]")
            If hh1 > 0 Then
                hh2 = InStr(datastring, "[/realcommander]")
                If hh2 > hh1 And hh2 > 0 Then
                    foundnr = Mid(datastring, hh1 + Len("[realcommander]"), hh2 - (hh1 + Len("[realcommander]")))
                    ' The contents work the same way as [realhisname]: an ID is looked up, and an
                    ' unknown or negative ID inserts empty text. The difference is that
                    ' CommanderName is inserted.
                    nr = Val(foundnr)
                    foundnr1 = ""
                    If nr > -1 Then
                        nr = game.HandyFunctionsObj.GetHistoricalUnitByID(nr)
                        If nr > -1 Then
                            foundnr1 = (game.Data.HistoricalUnitObj(nr).CommanderName)
                        End If
                    Else
                        foundnr1 = ""
                    End If
                    dataf = Left(datastring, hh1 - 1) + foundnr1 + Mid(datastring, hh2 + Len("[/realcommander]"))
                    datastring = dataf
                    SearchAgain = 1
                End If
            End If

            ' Portrait tags insert no text. They only change eventpicnr, and because each tag
            ' overwrites it, the last portrait tag resolved decides the picture.
            hh1 = InStr(datastring, "[portrait]")
            If hh1 > 0 Then
                hh2 = InStr(datastring, "[/portrait]")
                If hh2 > hh1 And hh2 > 0 Then
                    foundnr = Mid(datastring, hh1 + Len("[portrait]"), hh2 - (hh1 + Len("[portrait]")))
                    nr = Val(foundnr)
                    If nr > -1 Then

                        If game.Data.UnitObj(nr).Historical > -1 Then
                            nr = game.Data.UnitObj(nr).Historical
                            ' The picture number is the historical unit index plus 10000; for
                            ' example, index 5 gives 10005. A unit with no historical link leaves
                            ' eventpicnr as it was passed in.
                            eventpicnr = 10000 + nr
                        End If

                    Else
                        'nem mert hamarabb kiírta, hogy X megjelent, mintha esemény lett volna
                        eventpicnr = -1
                    End If

                    dataf = Left(datastring, hh1 - 1) + Mid(datastring, hh2 + Len("[/portrait]"))
                    datastring = dataf
                    SearchAgain = 1
                End If
            End If

            hh1 = InStr(datastring, "[realportrait]")
            If hh1 > 0 Then
                hh2 = InStr(datastring, "[/realportrait]")
                If hh2 > hh1 And hh2 > 0 Then
                    foundnr = Mid(datastring, hh1 + Len("[realportrait]"), hh2 - (hh1 + Len("[realportrait]")))
                    ' The contents are a historical unit ID here. A negative or unknown ID leaves
                    ' eventpicnr unchanged, whereas a negative [portrait] value sets it to -1.
                    nr = Val(foundnr)
                    If nr > -1 Then
                        nr = game.HandyFunctionsObj.GetHistoricalUnitByID(nr)
                        If nr > -1 Then
                            eventpicnr = 10000 + nr
                        End If
                    End If
                    dataf = Left(datastring, hh1 - 1) + Mid(datastring, hh2 + Len("[/realportrait]"))
                    datastring = dataf
                    SearchAgain = 1
                End If
            End If

            hh1 = InStr(datastring, "[regimevar]")
            If hh1 > 0 Then
                hh2 = InStr(datastring, "[/regimevar]")
                If hh2 > hh1 And hh2 > 0 Then
                    foundnr = Mid(datastring, hh1 + Len("[regimevar]"), hh2 - (hh1 + Len("[regimevar]")))
                    ' The contents must be "regime,slot". For example, "2,5" gives hhh = 2 and
                    ' reads slot 5 of regime 2. Without a comma no replacement is made and the tag
                    ' stays in the text.
                    hhh = InStr(foundnr, ",")
                    If hhh > 0 Then
                        foundnr1 = Left(foundnr, hhh - 1)
                        nr = Val(foundnr1)
                        foundnr1 = Mid(foundnr, hhh + 1)
                        nr1 = Val(foundnr1)
                        foundnr1 = Trim(Str(game.Data.RegimeObj(nr).RegimeSlot(nr1)))
                        dataf = Left(datastring, hh1 - 1) + foundnr1 + Mid(datastring, hh2 + Len("[/regimevar]"))
                        datastring = dataf
                        SearchAgain = 1
                    End If
                End If
            End If

            hh1 = InStr(datastring, "[hexname]")
            If hh1 > 0 Then
                hh2 = InStr(datastring, "[/hexname]")
                If hh2 > hh1 And hh2 > 0 Then
                    ' The contents are an "x,y" pair read the same way as [regimevar]. The name
                    ' comes from GetHexName for those coordinates on game.EditObj.EventMap.
                    foundnr = Mid(datastring, hh1 + Len("[hexname]"), hh2 - (hh1 + Len("[hexname]")))
                    hhh = InStr(foundnr, ",")
                    If hhh > 0 Then
                        foundnr1 = Left(foundnr, hhh - 1)
                        nr = Val(foundnr1)
                        foundnr1 = Mid(foundnr, hhh + 1)
                        nr1 = Val(foundnr1)
                        foundnr1 = game.HandyFunctionsObj.GetHexName(nr, nr1, game.EditObj.EventMap, False)
                        dataf = Left(datastring, hh1 - 1) + foundnr1 + Mid(datastring, hh2 + Len("[/hexname]"))
                        datastring = dataf
                        SearchAgain = 1
                    End If
                End If
            End If


        Loop

        SearchAgain = 1
        ' Dates are expanded last, so a round number produced by an earlier tag inside [date] is
        ' already a plain number here.
        Do While SearchAgain = 1
            SearchAgain = 0
            hh1 = InStr(datastring, "[date]")
            If hh1 > 0 Then
                hh2 = InStr(datastring, "[/date]")
                If hh2 > hh1 And hh2 > 0 Then

                    ' AlternateRound takes precedence over AlternateRound2. When neither is above
                    ' zero the [date] tag is left in the text and SearchAgain stays 0, so the loop
                    ' ends.
                    If game.Data.AlternateRound > 0 Then

                        foundnr = Mid(datastring, hh1 + Len("[date]"), hh2 - (hh1 + Len("[date]")))
                        nr = Val(foundnr)

                        Dim Span As System.TimeSpan
                        Dim NewDate As New System.DateTime

                        ' A new DateTime starts at the first day of the first month of year 1, so
                        ' one is subtracted from each StartData part to land on the start date
                        ' itself. For example, a start day of 6 adds 5 days.
                        NewDate = NewDate.AddYears(game.Data.StartData.Year - 1)
                        NewDate = NewDate.AddMonths(game.Data.StartData.Month - 1)
                        NewDate = NewDate.AddDays(game.Data.StartData.Day - 1)

                        ' An AlternateRound of 31 steps by calendar months: round 3 adds 2 months.
                        ' Any other value steps by that many days: round 3 with AlternateRound 7
                        ' adds 14 days. Round 1 always shows the start date.
                        If game.Data.AlternateRound = 31 Then
                            NewDate = NewDate.AddMonths((nr - 1) * 1)
                        Else
                            ' The four-argument TimeSpan constructor takes days, hours, minutes
                            ' and seconds, so the round offset is in whole days.
                            Span = New System.TimeSpan((nr - 1) * game.Data.AlternateRound, 0, 0, 0)
                            NewDate = NewDate.Add(Span)
                        End If

                        foundnr1 = game.HandyFunctionsObj.GetMonth(NewDate.Month) & " " & Trim(Str(NewDate.Day))
                        ' The year is appended only when a round is longer than 2 days. The text
                        ' then reads month text from GetMonth, then the day, then a comma and the
                        ' year.
                        If game.Data.AlternateRound > 2 Then
                            foundnr1 = foundnr1 & ", " & Trim(Str(NewDate.Year))
                        End If

                        dataf = Left(datastring, hh1 - 1) + foundnr1 + Mid(datastring, hh2 + Len("[/date]"))
                        datastring = dataf
                        SearchAgain = 1

                    ElseIf game.Data.AlternateRound2 > 0 Then

                        foundnr = Mid(datastring, hh1 + Len("[date]"), hh2 - (hh1 + Len("[date]")))
                        nr = Val(foundnr)

                        Dim Span As System.TimeSpan
                        Dim NewDate As New System.DateTime

                        NewDate = NewDate.AddYears(game.Data.StartData.Year - 1)
                        NewDate = NewDate.AddMonths(game.Data.StartData.Month - 1)
                        NewDate = NewDate.AddDays(game.Data.StartData.Day - 1)
                        ' For hour-based rounds the start hour is added as well, because the hour
                        ' is part of the displayed text.
                        NewDate = NewDate.AddHours(game.Data.StartData.Hour)

                        ' Here the offset is in hours. For example, round 4 with AlternateRound2 6
                        ' adds 18 hours; from a start hour of 10 that gives 28 hours, which is 4
                        ' the next day, and the day shown advances.
                        Span = New System.TimeSpan(0, (nr - 1) * game.Data.AlternateRound2, 0, 0)
                        NewDate = NewDate.Add(Span)

                        foundnr1 = game.HandyFunctionsObj.GetMonth(NewDate.Month) & " " & Trim(Str(NewDate.Day))
                        If game.Data.AlternateRound2 > 2 Then
                            foundnr1 = foundnr1 & ", " & Trim(Str(NewDate.Year))
                        End If

                        ' The hour is written without padding and followed by ":00", so 4 o'clock
                        ' shows as "4:00".
                        foundnr1 = foundnr1 & " " & Trim(Str(NewDate.Hour)) & ":00"

                        dataf = Left(datastring, hh1 - 1) + foundnr1 + Mid(datastring, hh2 + Len("[/date]"))
                        datastring = dataf
                        SearchAgain = 1

                    End If

                End If
            End If
        Loop
        'translate tempvars and gamevars end

        If regnr1 = -1 Then 'all regimes
            ' The loop runs from regime 0 to RegimeCounter inclusive, so each regime gets its own
            ' copy of the same entry.
            For scn = 0 To game.Data.RegimeCounter
                ' MessCounter is raised first and then used as the new upper bound. Every parallel
                ' message array is resized to that bound with Preserve, so all of them keep the
                ' same length, old entries survive, and index neww addresses the new entry in each
                ' array.
                game.Data.RegimeObj(scn).MessCounter = game.Data.RegimeObj(scn).MessCounter + 1
                neww = game.Data.RegimeObj(scn).MessCounter
                ReDim Preserve game.Data.RegimeObj(scn).MessString(neww)
                ReDim Preserve game.Data.RegimeObj(scn).MessBackPic(neww)
                ReDim Preserve game.Data.RegimeObj(scn).MessFrontPic(neww)
                ReDim Preserve game.Data.RegimeObj(scn).MessWav(neww)
                ReDim Preserve game.Data.RegimeObj(scn).MesStyle(neww)
                ReDim Preserve game.Data.RegimeObj(scn).MesNote(neww)
                ReDim Preserve game.Data.RegimeObj(scn).MesNote2(neww)
                ReDim Preserve game.Data.RegimeObj(scn).MesGroup(neww)
                ReDim Preserve game.Data.RegimeObj(scn).MesName(neww)
                ReDim Preserve game.Data.RegimeObj(scn).MesChosen(neww)
                ReDim Preserve game.Data.RegimeObj(scn).MesHideFromStart(neww)
                ReDim Preserve game.Data.RegimeObj(scn).MesHideFromTab(neww)
                game.Data.RegimeObj(scn).MessString(neww) = datastring
                ' The back picture is always stored as -2. The front picture is eventpicnr as
                ' possibly changed by the portrait tags. MesChosen starts at 0.
                game.Data.RegimeObj(scn).MessBackPic(neww) = -2
                game.Data.RegimeObj(scn).MessFrontPic(neww) = eventpicnr
                game.Data.RegimeObj(scn).MessWav(neww) = game.EditObj.TempEventWav
                game.Data.RegimeObj(scn).MesStyle(neww) = game.EditObj.MessageStyle

                ' useStyle3 overrides the style copied from EditObj just above.
                If useStyle3 = True Then
                    game.Data.RegimeObj(scn).MesStyle(neww) = 3
                End If

                game.Data.RegimeObj(scn).MesNote(neww) = game.EditObj.MessageNote
                game.Data.RegimeObj(scn).MesNote2(neww) = game.EditObj.MessageNote2
                game.Data.RegimeObj(scn).MesGroup(neww) = game.EditObj.MessageGroup
                game.Data.RegimeObj(scn).MesName(neww) = game.EditObj.MessageName
                game.Data.RegimeObj(scn).MesChosen(neww) = 0
                game.Data.RegimeObj(scn).MesHideFromStart(neww) = game.EditObj.MessageHideFromStart
                game.Data.RegimeObj(scn).MesHideFromTab(neww) = game.EditObj.MessageHideFromTab
            Next scn
        Else
            scn = regnr1
            ' A regnr1 other than -1 that is outside 0 to RegimeCounter adds no message at all. In
            ' that case regnr2 is ignored as well.
            If regnr1 > -1 And regnr1 <= game.Data.RegimeCounter Then
                game.Data.RegimeObj(scn).MessCounter = game.Data.RegimeObj(scn).MessCounter + 1
                neww = game.Data.RegimeObj(scn).MessCounter
                ReDim Preserve game.Data.RegimeObj(scn).MessString(neww)
                ReDim Preserve game.Data.RegimeObj(scn).MessBackPic(neww)
                ReDim Preserve game.Data.RegimeObj(scn).MessFrontPic(neww)
                ReDim Preserve game.Data.RegimeObj(scn).MessWav(neww)
                ReDim Preserve game.Data.RegimeObj(scn).MesStyle(neww)
                ReDim Preserve game.Data.RegimeObj(scn).MesNote(neww)
                ReDim Preserve game.Data.RegimeObj(scn).MesNote2(neww)
                ReDim Preserve game.Data.RegimeObj(scn).MesGroup(neww)
                ReDim Preserve game.Data.RegimeObj(scn).MesName(neww)
                ReDim Preserve game.Data.RegimeObj(scn).MesChosen(neww)
                ReDim Preserve game.Data.RegimeObj(scn).MesHideFromStart(neww)
                ReDim Preserve game.Data.RegimeObj(scn).MesHideFromTab(neww)
                game.Data.RegimeObj(scn).MessString(neww) = datastring
                game.Data.RegimeObj(scn).MessBackPic(neww) = -2
                game.Data.RegimeObj(scn).MessFrontPic(neww) = eventpicnr
                game.Data.RegimeObj(scn).MessWav(neww) = game.EditObj.TempEventWav
                game.Data.RegimeObj(scn).MesStyle(neww) = game.EditObj.MessageStyle

                If useStyle3 = True Then
                    game.Data.RegimeObj(scn).MesStyle(neww) = 3
                End If

                game.Data.RegimeObj(scn).MesNote(neww) = game.EditObj.MessageNote
                game.Data.RegimeObj(scn).MesNote2(neww) = game.EditObj.MessageNote2
                game.Data.RegimeObj(scn).MesGroup(neww) = game.EditObj.MessageGroup
                game.Data.RegimeObj(scn).MesName(neww) = game.EditObj.MessageName
                game.Data.RegimeObj(scn).MesChosen(neww) = 0
                game.Data.RegimeObj(scn).MesHideFromStart(neww) = game.EditObj.MessageHideFromStart
                game.Data.RegimeObj(scn).MesHideFromTab(neww) = game.EditObj.MessageHideFromTab
                ' The second recipient gets an entry built the same way as the first, from the
                ' same expanded text and EditObj settings.
                If regnr2 > -1 Then
                    scn = regnr2
                    game.Data.RegimeObj(scn).MessCounter = game.Data.RegimeObj(scn).MessCounter + 1
                    neww = game.Data.RegimeObj(scn).MessCounter
                    ReDim Preserve game.Data.RegimeObj(scn).MessString(neww)
                    ReDim Preserve game.Data.RegimeObj(scn).MessBackPic(neww)
                    ReDim Preserve game.Data.RegimeObj(scn).MessFrontPic(neww)
                    ReDim Preserve game.Data.RegimeObj(scn).MessWav(neww)
                    ReDim Preserve game.Data.RegimeObj(scn).MesStyle(neww)
                    ReDim Preserve game.Data.RegimeObj(scn).MesNote(neww)
                    ReDim Preserve game.Data.RegimeObj(scn).MesNote2(neww)
                    ReDim Preserve game.Data.RegimeObj(scn).MesGroup(neww)
                    ReDim Preserve game.Data.RegimeObj(scn).MesName(neww)
                    ReDim Preserve game.Data.RegimeObj(scn).MesChosen(neww)
                    ReDim Preserve game.Data.RegimeObj(scn).MesHideFromStart(neww)
                    ReDim Preserve game.Data.RegimeObj(scn).MesHideFromTab(neww)
                    game.Data.RegimeObj(scn).MessString(neww) = datastring
                    game.Data.RegimeObj(scn).MessBackPic(neww) = -2
                    game.Data.RegimeObj(scn).MessFrontPic(neww) = eventpicnr
                    game.Data.RegimeObj(scn).MessWav(neww) = game.EditObj.TempEventWav
                    game.Data.RegimeObj(scn).MesStyle(neww) = game.EditObj.MessageStyle

                    If useStyle3 = True Then
                        game.Data.RegimeObj(scn).MesStyle(neww) = 3
                    End If

                    game.Data.RegimeObj(scn).MesNote(neww) = game.EditObj.MessageNote
                    game.Data.RegimeObj(scn).MesNote2(neww) = game.EditObj.MessageNote2
                    game.Data.RegimeObj(scn).MesGroup(neww) = game.EditObj.MessageGroup
                    game.Data.RegimeObj(scn).MesName(neww) = game.EditObj.MessageName
                    game.Data.RegimeObj(scn).MesChosen(neww) = 0
                    game.Data.RegimeObj(scn).MesHideFromStart(neww) = game.EditObj.MessageHideFromStart
                    game.Data.RegimeObj(scn).MesHideFromTab(neww) = game.EditObj.MessageHideFromTab
                End If
            End If

        End If

        ' The description receives the fully expanded text, not the raw tagged input.
        If overwritescndesc > 0 Then
            game.Data.Description = datastring
        End If

        ' TempEventWav is cleared after it has been stored, so the sound belongs to this message
        ' only. A later call adds no sound unless TempEventWav is set again.
        game.EditObj.TempEventWav = ""
    End Sub
End Class
