''' <summary>
''' Shows a question taken from game.EditObj.QuestionText in an 800 by 200 window, with one answer
''' button below it. View breaks the text into centred lines, one per sentence, and stores the
''' button's subpart id in Answer. A click, Escape or space writes the chosen answer number to
''' game.EditObj.AnswerChosen and asks to return to the main window, so the caller must fill the
''' question and answer fields before the window is built.
''' </summary>
Public Class ATFlexMessageWindowClass
    Inherits WindowClass

    Dim okid As Integer
    Dim cancelid As Integer
    Dim oktextid As Integer
    Dim Pic1Id As Integer
    Dim TAid As Integer

    Dim His As Integer
    Dim Card As Integer
    Dim Unr As Integer
    ''' <summary>
    ''' Holds subpart ids indexed by answer number. Index 0 is never set.
    ''' </summary>
    Dim Answer(9) As Integer
    Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 800, 200, -1, tGame.BACKGROUND2BRADATRO, True, 0, True)
        View()
    End Sub

    Sub View()

        Dim z As Integer
        Dim tex As String
        Dim subtex As String
        Dim NewH As SizeF
        Dim i As Integer

        ClearMouse()

        NewBackGroundAndClearAll(800, 200, DrawMod.TGame.BACKGROUND2BRADATRO)
        Dim Grh As Graphics = Graphics.FromImage(OwnBitmap)

        BackBitmap = OwnBitmap.Clone


        NewH = New SizeF
        tex = game.EditObj.QuestionText
        NewH = Grh.MeasureString(tex, game.PridaniaFont3)
        z = -1
        Dim ip As Integer
        Dim ip2 As Integer

        ' Splits only at a period that has another period somewhere after it. "A. B. C" becomes
        ' "A." and " B. C", because the final period stays with the remaining text.
        Do While Len(tex) > 0
            z = z + 1
            ip = InStr(tex, ".")
            ip2 = 0
            If ip > 0 Then
                ip2 = InStr(ip + 1, tex, ".")
            End If
            If ip > 0 And ip2 > 0 Then
                subtex = Left(tex, ip)
                tex = Mid(tex, ip + 1)
            Else
                subtex = tex
                tex = ""
            End If
            NewH = Grh.MeasureString(subtex, game.PridaniaFont3)
            ' Each line is centred on x 400 using its measured width, and lines are placed 20
            ' pixels apart starting at y 40.
            DrawMod.DrawTextPridania2(Grh, subtex, game.PridaniaFont3, 400 - NewH.Width / 2, 40 + (z * 20), game.PridaniaColor2, game.PridaniaColor2Shade)
        Loop

        Answer(1) = AddSubPart(New TextButtonPartClass(game.EditObj.AnswerText(1), 100, "", OwnBitmap, 350, 150, False, False, 35), 350, 150, 100, 36, 1)
        ' Registers a mouse region over the button, so hovering shows AnswerTextMouseOver(1).
        AddMouse(New Rectangle(350, 150, 100, 35), "", game.EditObj.AnswerTextMouseOver(1))
        Grh.Dispose()

    End Sub

    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim ReturnValue As New WindowReturnClass
        Try

            ' Escape records answer 2 and space records answer 1, and both close the window.
            If nr = 27 Then
                game.EditObj.AnswerChosen = 2
                ReturnValue.AddCommand(eFunctionCode.ReturnToMainWindow)
                ReturnValue.SetFlag(True)
                Return ReturnValue
            End If
            If nr = 32 Then
                game.EditObj.AnswerChosen = 1
                ReturnValue.AddCommand(eFunctionCode.ReturnToMainWindow)
                ReturnValue.SetFlag(True)
                Return ReturnValue
            End If
        Catch
        End Try
        Return ReturnValue
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim ReturnValue As New WindowReturnClass
        Dim i As Integer
        Dim ii As Integer

        If SubPartCounter > -1 Then
            For ii = 0 To SubPartCounter
                If x > SubPartX(ii) And x < SubPartX(ii) + SubPartW(ii) Then
                    If y > SubPartY(ii) And y < SubPartY(ii) + SubPartH(ii) Then
                        ' Matches the clicked subpart against the ids in Answer(1..AnswerCount),
                        ' and the matching index becomes the chosen answer.
                        For i = 1 To game.EditObj.AnswerCount
                            If SubPartID(ii) = Answer(i) Then
                                ReturnValue.AddCommand(eFunctionCode.ReturnToMainWindow)
                                game.EditObj.AnswerChosen = i
                                ReturnValue.SetFlag(True)
                                Return ReturnValue
                            End If
                        Next

                    End If
                End If
            Next ii
            ReturnValue.SetFlag(False)
            Return ReturnValue
        End If
        ReturnValue.SetFlag(False)
        Return ReturnValue
    End Function


End Class
