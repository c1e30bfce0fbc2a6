''' <summary>
''' Shows the game's current question text as a paged message window with answer buttons, and
''' records which answer the player picks. View is the only drawing path: it removes the old
''' buttons, wraps the text into WrappedLines, clamps CurrentPage, draws that page's lines and then
''' re-adds the paging and answer buttons. Wrapping goes from BuildWrappedLines to
''' AddWrappedParagraph to AddVeryLongWord. Keys and clicks change CurrentPage through GoPageUp or
''' GoPageDown, which redraw with View. Choosing an answer writes its number to
''' game.EditObj.AnswerChosen and returns command 6.
''' </summary>
Public Class FlexMessageWindowClass2
    Inherits WindowClass

    '------------------------------------------------
    ' Paginated story / flex message dialog.
    ' Long text is wrapped into lines and shown in
    ' pages. The up / down buttons page through the
    ' text. Answer buttons stay on every page.
    '------------------------------------------------

    Dim Answer(9) As Integer
    ''' <summary>
    ''' Sub-part ids of the paging buttons; 0 means no button is registered, which
    ''' ClearExistingSubParts relies on before it removes one.
    ''' </summary>
    Dim UpId As Integer = 0
    Dim DownId As Integer = 0
    ''' <summary>
    ''' Zero-based page index; View clamps it into 0 to page count minus 1 before drawing.
    ''' </summary>
    Dim CurrentPage As Integer = 0

    Private Const WINDOW_WIDTH As Integer = 600
    Private Const WINDOW_HEIGHT As Integer = 600
    Private Const TEXT_LEFT As Integer = 40
    Private Const TEXT_RIGHT As Integer = 560
    Private Const TEXT_TOP As Integer = 35
    Private Const TEXT_BOTTOM As Integer = 440
    Private Const LINE_HEIGHT As Integer = 20
    Private Const NAV_Y As Integer = 458
    Private Const ANSWER_Y As Integer = 520

    ''' <summary>
    ''' One entry per screen line after wrapping; an empty string is a blank line that still takes a
    ''' row.
    ''' </summary>
    Private WrappedLines As New List(Of String)

    ''' <summary>
    ''' CurrentPage starts at 0, so the first View shows page one ("PAGE 1 / n").
    ''' </summary>
    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 600, 600, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)
        CurrentPage = 0
        View()
    End Sub

    ''' <summary>
    ''' (440 - 35) / 20 = 20.25, floored to 20 lines per page; the minimum of 1 stops a division by
    ''' zero in GetPageCount if the constants change.
    ''' </summary>
    Private Function GetLinesPerPage() As Integer
        Dim tLinesPerPage As Integer
        tLinesPerPage = CInt(Math.Floor((TEXT_BOTTOM - TEXT_TOP) / LINE_HEIGHT))
        If tLinesPerPage < 1 Then tLinesPerPage = 1
        Return tLinesPerPage
    End Function

    ''' <summary>
    ''' Rounds up so a partly filled last page still counts, e.g. 45 lines at 20 per page gives 3
    ''' pages. An empty or missing list still counts as 1 page, so the clamp in View never drops
    ''' below 0.
    ''' </summary>
    Private Function GetPageCount() As Integer
        ' Pagecount.

        Dim tLinesPerPage As Integer
        tLinesPerPage = GetLinesPerPage()

        If IsNothing(WrappedLines) OrElse WrappedLines.Count < 1 Then
            Return 1
        Else
            Return CInt(Math.Ceiling(WrappedLines.Count / tLinesPerPage))
        End If
    End Function

    ''' <summary>
    ''' Must run before View adds buttons again, or every redraw would stack another copy of the
    ''' paging and answer buttons. Resetting each id to 0 stops a later call from removing the same
    ''' part twice.
    ''' </summary>
    Private Sub ClearExistingSubParts()
        If UpId > 0 Then
            RemoveSubPart(UpId)
            UpId = 0
        End If
        If DownId > 0 Then
            RemoveSubPart(DownId)
            DownId = 0
        End If
        For t As Integer = 1 To 9
            If Answer(t) > 0 Then
                RemoveSubPart(Answer(t))
                Answer(t) = 0
            End If
        Next t
    End Sub

    ''' <summary>
    ''' Rebuilds WrappedLines from scratch on each View, using the same Graphics and font as the
    ''' drawing so measured widths match what is drawn.
    ''' </summary>
    Private Sub BuildWrappedLines(ByVal g As Graphics)

        ' Build wrapped lines for QuestionText after the
        ' screen text wrapping.

        Dim tText As String
        Dim tParagraphs As String()
        Dim tParagraph As String
        Dim tMaxWidth As Integer

        WrappedLines = New List(Of String)

        tText = game.EditObj.QuestionText
        If IsNothing(tText) Then tText = ""

        ' CRLF is turned into LF before lone CR, so a Windows line break becomes one break and not
        ' two.
        tText = tText.Replace(Chr(13) & Chr(10), Chr(10))
        tText = tText.Replace(Chr(13), Chr(10))
        tText = tText.Replace(Chr(9), "    ")

        tParagraphs = tText.Split(Chr(10))
        ' The wrap width is 520 pixels, which is the value of ANSWER_Y.
        tMaxWidth = ANSWER_Y

        For Each tParagraph In tParagraphs
            ' Blank or whitespace-only paragraphs become one empty line, which keeps the vertical
            ' gaps between paragraphs.
            If String.IsNullOrWhiteSpace(tParagraph) Then
                WrappedLines.Add("")
            Else
                AddWrappedParagraph(WrappedLines, tParagraph, g, tMaxWidth)
            End If
        Next tParagraph

        ' Ensures at least one entry, so the line indexing in View always has something to read.
        If WrappedLines.Count < 1 Then WrappedLines.Add("")

    End Sub

    ''' <summary>
    ''' Greedy word wrap: each word is tried on the current line and measured, and the line is
    ''' flushed once adding the word would exceed maxWidth. Runs of spaces collapse, because empty
    ''' entries are dropped by the split.
    ''' </summary>
    Private Sub AddWrappedParagraph(ByRef result As List(Of String), ByVal paragraph As String, ByVal g As Graphics, ByVal maxWidth As Integer)

        ' Wrap one paragraph.

        Dim tWords As String()
        Dim tCurrentLine As String
        Dim tTestLine As String
        Dim tSize As SizeF
        Dim tWordSize As SizeF

        paragraph = paragraph.Trim
        If paragraph.Length < 1 Then
            result.Add("")
            Exit Sub
        End If

        tWords = paragraph.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        tCurrentLine = ""

        For Each tWord As String In tWords

            If tCurrentLine.Length < 1 Then
                tTestLine = tWord
            Else
                tTestLine = tCurrentLine & " " & tWord
            End If
            tSize = g.MeasureString(tTestLine, game.BradatroFont4)

            If tSize.Width <= maxWidth Then
                tCurrentLine = tTestLine
            Else
                ' Flushes the full line first, so the word that overflowed starts the next line.
                If tCurrentLine.Length > 0 Then
                    result.Add(tCurrentLine)
                    tCurrentLine = ""
                End If

                tWordSize = g.MeasureString(tWord, game.BradatroFont4)

                If tWordSize.Width <= maxWidth Then
                    tCurrentLine = tWord
                Else
                    ' tCurrentLine is passed ByRef and is empty at this point; it comes back
                    ' holding the last piece of the long word, so the following words continue on
                    ' that piece's line.
                    AddVeryLongWord(result, tWord, tCurrentLine, g, maxWidth)
                End If
            End If
        Next tWord

        If tCurrentLine.Length > 0 Then result.Add(tCurrentLine)

    End Sub

    ''' <summary>
    ''' Splits a word character by character: each full chunk goes to result and the last partial
    ''' chunk comes back through currentLine instead of being added.
    ''' </summary>
    Private Sub AddVeryLongWord(ByRef result As List(Of String), ByVal word As String, ByRef currentLine As String, ByVal g As Graphics, ByVal maxWidth As Integer)

        ' Wrap a word that is longer than one line.

        Dim tLine As String
        Dim tCh As String
        Dim tTest As String
        Dim tSize As SizeF

        tLine = ""
        For t As Integer = 0 To word.Length - 1
            tCh = word.Substring(t, 1)
            tTest = tLine & tCh
            tSize = g.MeasureString(tTest, game.BradatroFont4)
            ' The tLine.Length > 0 check keeps at least one character on each chunk, even one
            ' wider than maxWidth, so the loop always makes progress.
            If tSize.Width > maxWidth AndAlso tLine.Length > 0 Then
                result.Add(tLine)
                tLine = word.Substring(t, 1)
            Else
                tLine = tTest
            End If
        Next t

        currentLine = tLine

    End Sub

    ''' <summary>
    ''' Redraws the whole window for CurrentPage. It must also re-add every button, because
    ''' ClearExistingSubParts removes them first.
    ''' </summary>
    Public Sub View()

        ' Build screen.

        Dim tLine As Integer
        Dim tLineStart As Integer
        Dim tLineEnd As Integer
        Dim tWw As Integer
        Dim tY As Integer
        Dim tString As String
        Dim tSize As SizeF
        Dim tPageCount As Integer
        Dim tLinesPerPage As Integer

        ClearExistingSubParts()
        ClearMouse()
        NewBackGroundAndClearAll(600, 600, -1)

        Dim Gr As Graphics = Drawing.Graphics.FromImage(OwnBitmap)

        DrawMod.DrawMessFrame(OwnBitmap, Gr, 0, 0, 600, 600, -1)

        BuildWrappedLines(Gr)

        tPageCount = GetPageCount()
        tLinesPerPage = GetLinesPerPage()

        ' The clamp covers a page count that shrank since the last draw, e.g. CurrentPage 3 with 2
        ' pages becomes 1.
        If CurrentPage < 0 Then CurrentPage = 0
        If CurrentPage >= tPageCount Then CurrentPage = tPageCount - 1

        tLineStart = CurrentPage * tLinesPerPage
        ' For 45 lines on page index 2, this gives start 40 and end Min(44, 59) = 44, so the last
        ' page shows 5 lines.
        tLineEnd = Math.Min(WrappedLines.Count - 1, tLineStart + tLinesPerPage - 1)

        tY = TEXT_TOP
        For tLine = tLineStart To tLineEnd

            tString = WrappedLines(tLine)
            ' Empty lines are not measured or drawn, but tY still advances, which leaves a blank
            ' row.
            If tString.Length > 0 Then
                tSize = Gr.MeasureString(tString, game.BradatroFont4)
                ' Each line is centred in the 600-pixel window: a 200-pixel line starts at x 200.
                ' A line wider than 520 would start left of 40, so it is pinned to TEXT_LEFT.
                tWw = CInt((600 - tSize.Width) / 2)
                If tWw < TEXT_LEFT Then tWw = TEXT_LEFT
                DrawMod.DrawTextColouredBradatro(Gr, tString, game.BradatroFont4, tWw, tY, Color.White, False)
            End If

            tY += LINE_HEIGHT
        Next tLine

        UpId = AddSubPart(New TextButtonPartClass("▲", 60, "", OwnBitmap, 190, NAV_Y, False, False, 36, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 190, NAV_Y, 60, 36, 1)
        AddMouse(New Rectangle(190, NAV_Y, 60, 36), "", "Previous page", -1, -1)

        DownId = AddSubPart(New TextButtonPartClass("▼", 60, "", OwnBitmap, 350, NAV_Y, False, False, 36, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 350, NAV_Y, 60, 36, 1)
        AddMouse(New Rectangle(350, NAV_Y, 60, 36), "", "Next page", -1, -1)

        tString = "PAGE " & (CurrentPage + 1).ToString & " / " & tPageCount.ToString
        tSize = Gr.MeasureString(tString, game.BradatroFont4)
        ' The page label is centred on x 300, between the up button (190 to 250) and the down
        ' button (350 to 410).
        DrawMod.DrawTextColouredBradatro(Gr, tString, game.BradatroFont4, CInt(300 - tSize.Width / 2), 467, Color.White, False)

        ' Add answer(s).

        If game.EditObj.AnswerCount = 1 Then
            ' Button layouts exist only for 1, 2 or 3 answers; any other AnswerCount draws no
            ' answer buttons, though clicks and keys still use AnswerCount.
            Answer(1) = AddSubPart(New TextButtonPartClass(game.EditObj.AnswerText(1), 100, "", OwnBitmap, 250, ANSWER_Y, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 250, ANSWER_Y, 100, 36, 1)
            AddMouse(New Rectangle(250, ANSWER_Y, 100, 35), "", game.EditObj.AnswerTextMouseOver(1), -1, -1)
        ElseIf game.EditObj.AnswerCount = 2 Then
            Answer(1) = AddSubPart(New TextButtonPartClass(game.EditObj.AnswerText(1), 100, "", OwnBitmap, 175, ANSWER_Y, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 175, ANSWER_Y, 100, 36, 1)
            AddMouse(New Rectangle(175, ANSWER_Y, 100, 35), "", game.EditObj.AnswerTextMouseOver(1), -1, -1)
            Answer(2) = AddSubPart(New TextButtonPartClass(game.EditObj.AnswerText(2), 100, "", OwnBitmap, 325, ANSWER_Y, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 325, ANSWER_Y, 100, 36, 1)
            AddMouse(New Rectangle(325, ANSWER_Y, 100, 35), "", game.EditObj.AnswerTextMouseOver(2), -1, -1)
        ElseIf game.EditObj.AnswerCount = 3 Then
            Answer(1) = AddSubPart(New TextButtonPartClass(game.EditObj.AnswerText(1), 166, "", OwnBitmap, 25, ANSWER_Y, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 25, ANSWER_Y, 166, 36, 1)
            AddMouse(New Rectangle(25, ANSWER_Y, 166, 36), "", game.EditObj.AnswerTextMouseOver(1), -1, -1)
            Answer(2) = AddSubPart(New TextButtonPartClass(game.EditObj.AnswerText(2), 166, "", OwnBitmap, 216, ANSWER_Y, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 216, ANSWER_Y, 166, 36, 1)
            AddMouse(New Rectangle(216, ANSWER_Y, 166, 36), "", game.EditObj.AnswerTextMouseOver(2), -1, -1)
            Answer(3) = AddSubPart(New TextButtonPartClass(game.EditObj.AnswerText(3), 166, "", OwnBitmap, 407, ANSWER_Y, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, ""), 407, ANSWER_Y, 166, 36, 1)
            AddMouse(New Rectangle(407, ANSWER_Y, 166, 36), "", game.EditObj.AnswerTextMouseOver(3), -1, -1)
        End If

        ' Copies the finished bitmap as the background after all text and buttons are drawn.
        BackBitmap = DirectCast(OwnBitmap.Clone, Bitmap)
        Gr.Dispose()
        Gr = Nothing

    End Sub

    ''' <summary>
    ''' Returns False on the first page without redrawing, so callers leave the flag unset.
    ''' </summary>
    Private Function GoPageUp() As Boolean

        ' Go one page up.

        If CurrentPage <= 0 Then Return False
        CurrentPage -= 1
        View()
        Return True

    End Function

    Private Function GoPageDown() As Boolean

        ' Go one page down.

        Dim tPageCount As Integer

        ' Uses WrappedLines from the last View, so the page count matches what is on screen.
        tPageCount = GetPageCount()

        If CurrentPage >= tPageCount - 1 Then Return False
        CurrentPage += 1
        View()
        Return True

    End Function

    ''' <summary>
    ''' Any key other than the handled codes, or any exception inside the Try, falls through and
    ''' returns an unflagged result.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass

        Dim tReturn As New WindowReturnClass

        Try

            ' Keys for pagination.

            If nr = 38 OrElse nr = 33 Then
                ' Up or page up.
                If GoPageUp() Then
                    tReturn.SetFlag(True)
                End If
                Return tReturn

            ElseIf nr = 40 OrElse nr = 34 Then
                ' Down or page down.
                If GoPageDown() Then
                    tReturn.SetFlag(True)
                End If
                Return tReturn

            ElseIf nr = 27 Then
                ' Esc.
                If game.EditObj.AnswerCount >= 2 Then
                    ' Escape selects answer 2 when there are two or more answers, otherwise answer
                    ' 1; Space and Enter always select answer 1.
                    game.EditObj.AnswerChosen = 2
                Else
                    game.EditObj.AnswerChosen = 1
                End If
                tReturn.AddCommand(6, 0)
                tReturn.SetFlag(True)
                Return tReturn

            ElseIf nr = 32 OrElse nr = 13 Then
                ' Space, Enter.
                game.EditObj.AnswerChosen = 1
                tReturn.AddCommand(6, 0)
                tReturn.SetFlag(True)
                Return tReturn
            End If

        Catch

        End Try

        Return tReturn

    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass

        ' Handle mouse click.

        Dim t As Integer
        Dim tReturn As New WindowReturnClass

        ' Hit-testing uses strict comparisons, so a click exactly on a part's edge does not count.
        If SubPartCounter > -1 Then

            For t = 0 To SubPartCounter

                If x > SubPartX(t) AndAlso x < SubPartX(t) + SubPartW(t) Then
                    If y > SubPartY(t) AndAlso y < SubPartY(t) + SubPartH(t) Then

                        If SubPartID(t) = UpId Then
                            ' Up.
                            If GoPageUp() Then tReturn.SetFlag(True)
                            Return tReturn

                        ElseIf SubPartID(t) = DownId Then
                            ' Down.
                            If GoPageDown() Then tReturn.SetFlag(True)
                            Return tReturn
                        Else
                            ' Only answers 1 to AnswerCount are checked, so stale ids above that
                            ' count are ignored.
                            For tt As Integer = 1 To game.EditObj.AnswerCount
                                If Answer(tt) = SubPartID(t) Then
                                    tReturn.AddCommand(6, 0)
                                    game.EditObj.AnswerChosen = tt
                                    tReturn.SetFlag(True)
                                    Return tReturn
                                End If
                            Next tt
                        End If
                    End If
                End If
            Next t

        End If

        ' A click on no button, or on a paging button at the first or last page, returns with the
        ' flag False.
        tReturn.SetFlag(False)
        Return tReturn

    End Function

End Class
