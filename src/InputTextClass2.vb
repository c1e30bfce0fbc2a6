''' <summary>
''' Keeps an editable text value and draws it as a boxed, word-wrapped input field on its own
''' bitmap. Input arrives through Refresh as a string of characters: backspace deletes, line feeds
''' add hard line breaks, and any other character is appended, each checked against the character
''' and line limits. EnforceLimits then re-cleans the whole text. Text is stored with LF breaks and
''' handed out by GetText with CRLF breaks. Paint wraps the stored text into pixel-measured visual
''' lines through MakeVisualLines and AddWordToVisualLines, and shows only the last lines that fit.
''' </summary>
Public Class InputTextClass2
    Inherits SubPartClass
    Dim OwnFont As Font
    Dim OwnText As String
    ''' <summary>
    ''' maxchar and maxSize both cap the stored length, line breaks included; zero or a negative
    ''' value disables that cap, so the smaller positive one is the effective limit.
    ''' </summary>
    Dim maxchar As Integer
    ''' <summary>
    ''' Only changes the colours used by Paint; Refresh still accepts input.
    ''' </summary>
    Dim inactive As Boolean
    Dim noSpace As Boolean
    Dim maxSize As Integer
    ''' <summary>
    ''' The constructor clamps this to at least 1, so the default of 1 forbids any hard line break.
    ''' </summary>
    Dim maxLines As Integer
    ''' <summary>
    ''' When false, line breaks in the initial text become spaces and CanAddNewLine rejects typed
    ''' line feeds.
    ''' </summary>
    Dim allowReturns As Boolean


    ''' <summary>
    ''' Cleans the initial text in the order EnforceLimits uses, then applies the limits. With the
    ''' defaults (maxLines 1, returns allowed), an initial "ab" &amp; vbCrLf &amp; "cd" becomes
    ''' "ab", because only the first hard line is kept.
    ''' </summary>
    Sub New(ByVal txt As String, ByVal f As Font, ByVal w As Integer, ByVal h As Integer, ByVal tinactive As Boolean, ByVal tmaxchar As Integer, Optional tnospace As Boolean = False, Optional tmaxsize As Integer = 50, Optional tmaxLines As Integer = 1, Optional tallowReturns As Boolean = True)

        MyBase.New(w, h)
        OwnFont = f
        inactive = tinactive
        maxchar = tmaxchar
        noSpace = tnospace
        maxSize = tmaxsize
        maxLines = Math.Max(1, tmaxLines)
        allowReturns = tallowReturns

        ' A Nothing argument becomes an empty string here, so OwnText starts out non-null.
        txt = NormalizeNewLines(txt)
        txt = txt.Replace(Chr(8).ToString, "")

        If noSpace Then
            txt = txt.Replace(" ", "")
        End If

        If Not allowReturns Then
            txt = txt.Replace(vbLf, " ")
        End If

        OwnText = txt
        EnforceLimits()
    End Sub

    ''' <summary>
    ''' CRLF is replaced before a lone CR, so a Windows break yields one LF rather than two.
    ''' </summary>
    Private Function NormalizeNewLines(ByVal s As String) As String
        If s Is Nothing Then Return ""
        s = s.Replace(vbCrLf, vbLf)
        s = s.Replace(vbCr, vbLf)
        Return s
    End Function

    ''' <summary>
    ''' An empty text still gives one element, and a trailing LF adds an empty last element, so "a"
    ''' &amp; vbLf counts as two lines.
    ''' </summary>
    Private Function GetHardLines() As String()
        Return NormalizeNewLines(OwnText).Split(New Char() {vbLf})
    End Function

    Public ReadOnly Property LineCount As Integer
        Get
            Return GetHardLines().Length
        End Get
    End Property

    ''' <summary>
    ''' Uses &gt;= because it checks for room before one more character is appended: with maxchar
    ''' 10, a 10-character text accepts nothing further.
    ''' </summary>
    Private Function CanAddCharacter() As Boolean
        If maxchar > 0 AndAlso OwnText.Length >= maxchar Then Return False
        If maxSize > 0 AndAlso OwnText.Length >= maxSize Then Return False
        Return True
    End Function

    ''' <summary>
    ''' A break is allowed only while the hard line count is below maxLines, and the LF itself
    ''' counts against the character caps. For example, with maxLines 3, the text "a" &amp; vbLf
    ''' &amp; "b" accepts one more break.
    ''' </summary>
    Private Function CanAddNewLine() As Boolean
        If Not allowReturns Then Return False
        If maxLines <= 1 Then Return False
        If GetHardLines().Length >= maxLines Then Return False
        If Not CanAddCharacter() Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Truncation to maxchar and then maxSize runs before extra hard lines are dropped. For
    ''' example, with maxLines 2, "a", "b", "c" joined by LF becomes "a" &amp; vbLf &amp; "b".
    ''' </summary>
    Private Sub EnforceLimits()
        OwnText = NormalizeNewLines(OwnText)
        OwnText = OwnText.Replace(Chr(8).ToString, "")

        If noSpace Then
            OwnText = OwnText.Replace(" ", "")
        End If

        If Not allowReturns Then
            OwnText = OwnText.Replace(vbLf, " ")
        End If

        If maxchar > 0 AndAlso OwnText.Length > maxchar Then
            OwnText = Left(OwnText, maxchar)
        End If

        If maxSize > 0 AndAlso OwnText.Length > maxSize Then
            OwnText = Left(OwnText, maxSize)
        End If

        If allowReturns AndAlso maxLines > 0 Then
            Dim lines() As String = GetHardLines()
            If lines.Length > maxLines Then
                Dim newText As String = ""
                For i As Integer = 0 To maxLines - 1
                    If i > 0 Then newText &= vbLf
                    newText &= lines(i)
                Next
                OwnText = newText
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies the characters of s in order, as if typed. With OwnText "abc" and s = "d" &amp;
    ''' Chr(8) &amp; Chr(8), the text goes abcd, abc, ab. A Nothing argument leaves the text
    ''' unchanged.
    ''' </summary>
    Public Overrides Sub Refresh(s As String)
        If s Is Nothing Then Exit Sub

        ' A CR from the Enter key is turned into LF here, so it reaches the vbLf case.
        s = NormalizeNewLines(s)

        For i As Integer = 0 To s.Length - 1
            Select Case s(i)

                Case Chr(8) ' backspace
                    ' The removed character may be a line break, which merges two hard lines.
                    If OwnText.Length > 0 Then
                        OwnText = Left(OwnText, OwnText.Length - 1)
                    End If

                Case vbLf
                    If CanAddNewLine() Then
                        OwnText &= vbLf
                    End If

                Case Else
                    ' Spaces are silently dropped when noSpace is set; no other character is
                    ' filtered here.
                    If noSpace AndAlso s(i) = " "c Then
                        Continue For
                    End If

                    If CanAddCharacter() Then
                        OwnText &= s(i).ToString
                    End If
            End Select
        Next

        EnforceLimits()
    End Sub

    ''' <summary>
    ''' EnforceLimits runs first, so the returned text respects the current limits even if OwnText
    ''' changed since the last cleanup.
    ''' </summary>
    Public Overrides Function GetText() As String
        EnforceLimits()
        Return OwnText.Replace(vbLf, vbCrLf)
    End Function


    Private Function MakeVisualLines(ByVal g As Graphics,
                                     ByVal sourceText As String,
                                     ByVal maxPixelWidth As Integer) As List(Of String)

        ' Each hard line is split into words at spaces, and AddWordToVisualLines places each word.
        ' A space is kept only if it still fits; otherwise the current line is closed. An empty
        ' hard line gives an empty visual line.
        Dim result As New List(Of String)

        If sourceText Is Nothing Then
            result.Add("")
            Return result
        End If

        sourceText = NormalizeNewLines(sourceText)
        For Each hardLine As String In sourceText.Split(New Char() {vbLf})

            If hardLine.Length = 0 Then
                result.Add("")
            Else
                Dim currentLine As String = ""
                Dim currentWord As String = ""

                For i As Integer = 0 To hardLine.Length - 1
                    Dim ch As Char = hardLine(i)

                    If ch = " "c Then
                        If currentWord.Length > 0 Then
                            AddWordToVisualLines(g, result, currentLine, currentWord, maxPixelWidth)
                            currentWord = ""
                        End If

                        ' A space at the start of a visual line is dropped, so wrapped lines never
                        ' begin with one.
                        If currentLine.Length > 0 Then
                            Dim testSpace As String = currentLine & " "
                            If g.MeasureString(testSpace, OwnFont).Width <= maxPixelWidth Then
                                currentLine = testSpace
                            Else
                                ' When even the space does not fit, the line is closed with
                                ' trailing spaces trimmed and the space is discarded.
                                result.Add(currentLine.TrimEnd())
                                currentLine = ""
                            End If
                        End If
                    Else
                        currentWord &= ch
                    End If
                Next

                If currentWord.Length > 0 Then
                    AddWordToVisualLines(g, result, currentLine, currentWord, maxPixelWidth)
                    currentWord = ""
                End If

                If currentLine.Length > 0 Then
                    result.Add(currentLine.TrimEnd())
                End If
            End If
        Next

        ' Ensures at least one entry, so Paint always has a last line to carry the cursor.
        If result.Count < 1 Then
            result.Add("")
        End If

        Return result
    End Function

    Private Sub AddWordToVisualLines(ByVal g As Graphics,
                                     ByRef result As List(Of String),
                                     ByRef currentLine As String,
                                     ByVal word As String,
                                     ByVal maxPixelWidth As Integer)

        ' currentLine is ByRef and keeps the partly filled line between calls. A word wider than
        ' maxPixelWidth is broken character by character: if three characters fit, "abcdefg" adds
        ' "abc" and "def" to result and leaves "g" as currentLine.
        Dim testLine As String
        ' currentLine already ends with the space MakeVisualLines appended, so no separator is
        ' added.
        If currentLine.Length > 0 Then
            testLine = currentLine & word
        Else
            testLine = word
        End If

        If g.MeasureString(testLine, OwnFont).Width <= maxPixelWidth Then
            currentLine = testLine
        Else
            If currentLine.Length > 0 Then
                result.Add(currentLine.TrimEnd())
                currentLine = ""
            End If

            Dim part As String = ""
            For i As Integer = 0 To word.Length - 1
                Dim testPart As String = part & word(i)
                If g.MeasureString(testPart, OwnFont).Width <= maxPixelWidth Then
                    part = testPart
                Else
                    If part.Length > 0 Then
                        result.Add(part)
                    End If
                    ' A character that does not fit starts the next part; even a character wider
                    ' than the limit is kept rather than lost.
                    part = word(i).ToString
                End If
            Next

            currentLine = part
        End If
    End Sub

    ''' <summary>
    ''' Background is grey when inactive, otherwise black, with a light border, plus a red inner
    ''' border when Descript is "select".
    ''' </summary>
    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)

        If inactive = True Then
            Clear(g, 80, 80, 80, 255)
        Else
            Clear(g, 0, 0, 0, 255)
        End If

        DrawRectangle(g, 0, 0, OwnBitmap.Width, OwnBitmap.Height, 200, 200, 200, 200, 2)

        If Descript = "select" Then
            DrawRectangle(g, 2, 2, OwnBitmap.Width - 4, OwnBitmap.Height - 4, 255, 0, 0, 200, 2)
        End If

        Dim ttc As Color = Color.White
        If inactive Then ttc = Color.LightGray

        Dim usex As Integer = 4
        Dim usey As Integer = 4
        Dim wrapWidth As Integer = OwnBitmap.Width - usex * 2
        ' The wrap width never goes below 10 pixels, even for very narrow bitmaps.
        If wrapWidth < 10 Then wrapWidth = 10

        Dim visualLines As List(Of String) = MakeVisualLines(g, OwnText, wrapWidth)

        Dim lineStep As Integer
        Dim visibleLines As Integer
        Dim bitmapMaxLines As Integer
        Dim startIndex As Integer

        ' Measuring "Ag" covers ascenders and descenders; the height is rounded up, with the font
        ' height as a fallback below one pixel.
        lineStep = Math.Ceiling(g.MeasureString("Ag", OwnFont).Height)
        If lineStep < 1 Then lineStep = OwnFont.Height

        ' Rows are the smaller of what fits in the bitmap and maxLines. For example, height 40 and
        ' step 15 give floor(32 / 15) = 2 rows, so maxLines 1 shows one row.
        bitmapMaxLines = Math.Max(1, Math.Floor((OwnBitmap.Height - usey * 2) / lineStep))
        visibleLines = bitmapMaxLines
        If maxLines > 0 Then visibleLines = Math.Min(visibleLines, maxLines)

        startIndex = 0
        If visualLines.Count > visibleLines Then startIndex = visualLines.Count - visibleLines

        For i As Integer = 0 To visibleLines - 1
            Dim lineIndex As Integer = startIndex + i
            If lineIndex >= visualLines.Count Then Exit For

            Dim printed As String = visualLines(lineIndex)

            ' The scrolling above always keeps the last visual line in view, so the cursor bar is
            ' drawn whenever the field is selected.
            If Descript = "select" Then
                If lineIndex = visualLines.Count - 1 Then
                    printed &= "|"
                End If
            End If

            DrawTextColouredBradatro(g, printed, OwnFont, usex, usey + i * lineStep, ttc, False)
        Next

        ' Only the Graphics is disposed; the bitmap it drew on is returned.
        If g IsNot Nothing Then
            g.Dispose()
            g = Nothing
        End If

        Return OwnBitmap
    End Function

End Class
