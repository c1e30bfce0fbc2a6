''' <summary>
''' Keeps an editable text value and renders it as a boxed, word-wrapped input field, optionally
''' showing asterisks instead of the characters. Refresh applies typed characters one by one:
''' backspace deletes, line feeds add hard breaks within the limits, and other characters are
''' appended; EnforceLimits then re-cleans the whole text. Because OwnText and EnforceLimits are
''' public, callers can also set the text directly and re-apply the limits. GetText returns CRLF
''' breaks while LF is used internally. Paint wraps the text into pixel-measured visual lines, keeps
''' a typed trailing space visible, and draws only the last lines that fit, while mouse clicks,
''' releases and moves are answered with 0 or False.
''' </summary>
Public Class InputTextClass3
    Inherits SubPartClass

    Dim OwnFont As Font
    ''' <summary>
    ''' Text written here from outside skips every check until EnforceLimits, Refresh or GetText
    ''' runs; Paint draws it as it stands.
    ''' </summary>
    Public OwnText As String
    ''' <summary>
    ''' maxchar and maxSize both cap the stored length, line breaks included; zero or a negative
    ''' value disables that cap.
    ''' </summary>
    Dim maxchar As Integer
    Dim inactive As Boolean
    Dim noSpace As Boolean
    Dim maxSize As Integer
    ''' <summary>
    ''' Clamped to at least 1 by the constructor, so the default of 1 allows no hard line break.
    ''' </summary>
    Dim maxLines As Integer
    Dim allowReturns As Boolean

    Dim allowspecialchars As Boolean
    ''' <summary>
    ''' Changes only what Paint draws; the stored text and GetText are unaffected.
    ''' </summary>
    Dim maskText As Boolean

    ''' <summary>
    ''' Cleans the initial text, then applies the limits. For example, with maxchar 3 and tnospace
    ''' True, "a b cd" becomes "abcd" and then "abc".
    ''' </summary>
    Sub New(ByVal txt As String,
            ByVal f As Font,
            ByVal w As Integer,
            ByVal h As Integer,
            ByVal tinactive As Boolean,
            ByVal tmaxchar As Integer,
            Optional tnospace As Boolean = False,
            Optional tmaxsize As Integer = 50,
            Optional tmaxLines As Integer = 1,
            Optional tallowReturns As Boolean = True,
            Optional tallowSpecialChars As Boolean = False,
            Optional tmaskText As Boolean = False)

        MyBase.New(w, h)
        OwnFont = f
        inactive = tinactive
        maxchar = tmaxchar
        noSpace = tnospace
        maxSize = tmaxsize
        maxLines = Math.Max(1, tmaxLines)
        allowReturns = tallowReturns

        allowspecialchars = tallowSpecialChars
        maskText = tmaskText

        ' A Nothing argument becomes an empty string, so OwnText starts out non-null.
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
    ''' CRLF is replaced before a lone CR, so a Windows break becomes one LF, not two.
    ''' </summary>
    Private Function NormalizeNewLines(ByVal s As String) As String
        If s Is Nothing Then Return ""
        s = s.Replace(vbCrLf, vbLf)
        s = s.Replace(vbCr, vbLf)
        Return s
    End Function

    ''' <summary>
    ''' An empty text gives one element, and a trailing LF adds an empty last element.
    ''' </summary>
    Private Function GetHardLines() As String()
        Return NormalizeNewLines(OwnText).Split(New Char() {vbLf})
    End Function

    ''' <summary>
    ''' Click and HandleMouseUp return 0 for any coordinates and button without touching the text.
    ''' </summary>
    Public Overrides Function Click(x As Integer, y As Integer, Optional b As Integer = 1) As Integer
        Return 0
    End Function

    Public Overrides Function HandleMouseUp(x As Integer, y As Integer) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Returns False for every move.
    ''' </summary>
    Public Overrides Function MouseMove(x As Integer, y As Integer) As Boolean


        Return False
    End Function

    Public ReadOnly Property LineCount As Integer
        Get
            Return GetHardLines().Length
        End Get
    End Property

    ''' <summary>
    ''' Checks for room before one more character is appended, hence &gt;=.
    ''' </summary>
    Private Function CanAddCharacter() As Boolean
        If maxchar > 0 AndAlso OwnText.Length >= maxchar Then Return False
        If maxSize > 0 AndAlso OwnText.Length >= maxSize Then Return False
        Return True
    End Function

    ''' <summary>
    ''' For example, with maxLines 2, "x" accepts one break; after that there are two hard lines and
    ''' further breaks are ignored.
    ''' </summary>
    Private Function CanAddNewLine() As Boolean
        If Not allowReturns Then Return False
        If maxLines <= 1 Then Return False
        If GetHardLines().Length >= maxLines Then Return False
        If Not CanAddCharacter() Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Public so code that writes OwnText directly can bring it back within limits. Truncation to
    ''' maxchar, then maxSize, runs before lines beyond maxLines are dropped.
    ''' </summary>
    Public Sub EnforceLimits()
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
    ''' For example, with OwnText "ab", maxchar 3 and s = "cd", the text becomes "abc" and the d is
    ''' rejected. A Nothing argument changes nothing.
    ''' </summary>
    Public Overrides Sub Refresh(s As String)
        If s Is Nothing Then Exit Sub

        s = NormalizeNewLines(s)

        For i As Integer = 0 To s.Length - 1
            Select Case s(i)

                Case Chr(8)
                    ' May remove a line break, merging two hard lines.
                    If OwnText.Length > 0 Then
                        OwnText = Left(OwnText, OwnText.Length - 1)
                    End If

                Case vbLf
                    If CanAddNewLine() Then
                        OwnText &= vbLf
                    End If

                Case Else
                    ' With noSpace set, spaces are skipped; no other character is filtered.
                    If noSpace AndAlso s(i) = " "c Then Continue For
                    If CanAddCharacter() Then
                        OwnText &= s(i).ToString
                    End If
            End Select
        Next

        EnforceLimits()
    End Sub

    ''' <summary>
    ''' EnforceLimits runs first, which also covers text assigned directly to OwnText.
    ''' </summary>
    Public Overrides Function GetText() As String
        EnforceLimits()
        Return OwnText.Replace(vbLf, vbCrLf)
    End Function

    ' Esta versión arregla el caso:
    ' "Hola" + " " + clic
    ' y lo convierte a "Hola" + " |"
    Private Function MakeVisualLines(ByVal g As Graphics,
                                     ByVal sourceText As String,
                                     ByVal maxPixelWidth As Integer) As List(Of String)

        ' Each hard line is split into words at spaces, and AddWordToVisualLines places each one;
        ' a space is kept only if it still fits. Visual lines are stored with trailing spaces
        ' trimmed.
        Dim result As New List(Of String)

        If sourceText Is Nothing Then
            result.Add("")
            Return result
        End If

        sourceText = NormalizeNewLines(sourceText)
        ' Ends up true only when the last character of the last non-empty hard line is a space; an
        ' empty final hard line resets it.
        Dim wasSpace As Boolean = False
        For Each hardLine As String In sourceText.Split(New Char() {vbLf})

            If hardLine.Length = 0 Then
                wasSpace = False
                result.Add("")
            Else
                Dim currentLine As String = ""
                Dim currentWord As String = ""

                For i As Integer = 0 To hardLine.Length - 1
                    wasSpace = False
                    Dim ch As Char = hardLine(i)

                    If ch = " "c Then
                        wasSpace = True
                        If currentWord.Length > 0 Then
                            AddWordToVisualLines(g, result, currentLine, currentWord, maxPixelWidth)
                            currentWord = ""
                        End If

                        ' A space at the start of a visual line is dropped.
                        If currentLine.Length > 0 Then
                            Dim testSpace As String = currentLine & " "
                            If g.MeasureString(testSpace, OwnFont).Width <= maxPixelWidth Then
                                currentLine = testSpace
                            Else
                                ' A space that does not fit closes the line and is discarded.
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

        ' Trimmed lines would hide a typed trailing space, so one space is re-added to the last
        ' visual line. "ab" followed by three spaces is shown as "ab" plus one space.
        If wasSpace And result.Count > 0 Then
            result(result.Count - 1) &= " "
        End If

        ' Ensures at least one visual line for the cursor.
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

        ' currentLine is ByRef and holds the partly filled line across calls. If the joined text
        ' is too wide, the current line is flushed first. An overlong word is cut per character:
        ' if four characters fit, "hello" adds "hell" and leaves "o" as currentLine.
        Dim testLine As String
        ' currentLine already ends with the space appended by MakeVisualLines, so the word is
        ' joined directly.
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
                    ' A character that does not fit starts the next part; even one wider than the
                    ' limit is kept.
                    part = word(i).ToString
                End If
            Next

            currentLine = part
        End If
    End Sub

    Public Overrides Function Paint() As Bitmap
        Dim g As Graphics = Graphics.FromImage(OwnBitmap)

        ' Grey background when inactive, otherwise black, with a light border, plus a red inner
        ' border when Descript is "select".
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
        If wrapWidth < 10 Then wrapWidth = 10

        Dim printSource As String = OwnText
        If maskText Then
            ' Line breaks are masked too, so masked text wraps as a single hard line.
            printSource = New String("*"c, OwnText.Length)
        End If

        Dim visualLines As List(Of String) = MakeVisualLines(g, printSource, wrapWidth)

        Dim lineStep As Integer
        Dim visibleLines As Integer
        Dim bitmapMaxLines As Integer
        Dim startIndex As Integer

        ' Measuring "Ag" covers ascenders and descenders; the height is rounded up, with the font
        ' height as a fallback.
        lineStep = Math.Ceiling(g.MeasureString("Ag", OwnFont).Height)
        If lineStep < 1 Then lineStep = OwnFont.Height

        ' For example, height 60 and step 14 give floor(52 / 14) = 3 rows, and maxLines 2 reduces
        ' that to 2.
        bitmapMaxLines = Math.Max(1, Math.Floor((OwnBitmap.Height - usey * 2) / lineStep))
        visibleLines = bitmapMaxLines
        If maxLines > 0 Then visibleLines = Math.Min(visibleLines, maxLines)

        startIndex = 0
        ' Scrolls to the end so the last visual line, where typing happens, stays visible.
        If visualLines.Count > visibleLines Then startIndex = visualLines.Count - visibleLines

        For i As Integer = 0 To visibleLines - 1
            Dim lineIndex As Integer = startIndex + i
            If lineIndex >= visualLines.Count Then Exit For

            Dim printed As String = visualLines(lineIndex)

            ' The last visual line is always in view after scrolling, so a selected field always
            ' shows the cursor bar.
            If Descript = "select" Then
                If lineIndex = visualLines.Count - 1 Then
                    printed &= "|"
                End If
            End If

            DrawTextColouredBradatro(g, printed, OwnFont, usex, usey + i * lineStep, ttc, False)
        Next

        ' Only the Graphics is disposed; the bitmap is returned to the caller.
        If g IsNot Nothing Then
            g.Dispose()
            g = Nothing
        End If

        Return OwnBitmap
    End Function

End Class
