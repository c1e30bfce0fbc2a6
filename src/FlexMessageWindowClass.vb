''' <summary>
''' Shows a 600 by 200 window that presents game.EditObj.QuestionText as centred lines and one, two
''' or three answer buttons, whose labels and mouse-over text come from game.EditObj. The
''' constructor calls View, which draws the frame and text into OwnBitmap and registers the buttons.
''' Key presses and mouse clicks write the chosen answer's number into game.EditObj.AnswerChosen and
''' return a DoChosenAction command with the flag set, so the caller reads the choice from EditObj
''' after the window reports back.
''' </summary>
Public Class FlexMessageWindowClass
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
    ''' Holds the sub-part ID returned by AddSubPart for each answer button, indexed from 1 to
    ''' AnswerCount. HandleMouseClick maps a clicked sub-part back to its answer number through this
    ''' array.
    ''' </summary>
    Dim Answer(9) As Integer
    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, 600, 200, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)
        View()
    End Sub

    Public Sub View()
        ClearMouse()

        NewBackGroundAndClearAll(600, 200, -1)


        Dim g As Graphics
        g = Graphics.FromImage(OwnBitmap)

        DrawMod.DrawMessFrame(OwnBitmap, g, 0, 0, 600, 200, -1)
        ' The clone is taken after the frame is drawn but before the question text and buttons, so
        ' BackBitmap holds only the frame.
        BackBitmap = OwnBitmap.Clone

        Dim line As Integer

        Dim part As String
        Dim tempsize As SizeF
        Dim ss As String
        tempsize = New SizeF
        part = game.EditObj.QuestionText
        tempsize = g.MeasureString(part, game.BradatroFont4)

        line = -1
        Dim p1 As Integer
        Dim p2 As Integer
        Dim co1 As Integer
        Dim co2 As Integer

        ' Breaks the text after the first "." or ":", whichever comes first, but only when another
        ' "." follows that break; the rest stays on one line. Example: "Attack now. Are you sure:
        ' yes." gives "Attack now.", then " Are you sure:", then " yes.". Each line is centred on
        ' x 300, starting at y 40 and stepping 20 pixels, and keeps its leading space.
        While Len(part) > 0
            line = line + 1
            p1 = InStr(part, ".")
            co1 = 0
            p2 = InStr(part, ":")
            co2 = 0

            If p1 > 0 Then
                co1 = InStr(p1 + 1, part, ".")
            End If
            If p2 > 0 Then
                co2 = InStr(p2 + 1, part, ".")
            End If

            ' The colon wins when it comes before the first period or when there is no period. Its
            ' follow-up check then uses the first "." after the colon.
            If (p2 < p1 Or p1 < 1) And p2 > 0 Then
                p1 = p2
                co1 = co2
            End If

            If p1 > 0 And co1 > 0 Then
                ss = Left(part, p1)
                part = Mid(part, p1 + 1)
            Else
                ss = part
                part = ""
            End If
            tempsize = g.MeasureString(ss, game.BradatroFont4)
            DrawMod.DrawTextColouredBradatro(g, ss, game.BradatroFont4, CInt(300 - tempsize.Width / 2), 40 + line * 20, Color.White, False)

        End While
        g.Dispose()

        Dim tp As SubPartClass
        ' Buttons are placed symmetrically across the 600-pixel width. Any AnswerCount other than
        ' 1, 2 or 3 adds no buttons, leaving only keyboard input.
        If game.EditObj.AnswerCount = 1 Then
            tp = New TextButtonPartClass(game.EditObj.AnswerText(1), 100, "", OwnBitmap, 250, 100, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, "")
            Answer(1) = AddSubPart(tp, 250, 100, 100, 36, 1)
            AddMouse(New Rectangle(250, 100, 100, 35), "", game.EditObj.AnswerTextMouseOver(1), -1, -1)
        ElseIf game.EditObj.AnswerCount = 2 Then
            tp = New TextButtonPartClass(game.EditObj.AnswerText(1), 100, "", OwnBitmap, 175, 100, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, "")
            Answer(1) = AddSubPart(tp, 175, 100, 100, 36, 1)
            AddMouse(New Rectangle(175, 100, 100, 35), "", game.EditObj.AnswerTextMouseOver(1), -1, -1)

            tp = New TextButtonPartClass(game.EditObj.AnswerText(2), 100, "", OwnBitmap, 325, 100, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, "")
            Answer(2) = AddSubPart(tp, 325, 100, 100, 36, 1)
            AddMouse(New Rectangle(325, 100, 100, 35), "", game.EditObj.AnswerTextMouseOver(2), -1, -1)
        ElseIf game.EditObj.AnswerCount = 3 Then
            tp = New TextButtonPartClass(game.EditObj.AnswerText(1), 166, "", OwnBitmap, 25, 100, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, "")
            Answer(1) = AddSubPart(tp, 25, 100, 166, 36, 1)
            AddMouse(New Rectangle(25, 100, 166, 36), "", game.EditObj.AnswerTextMouseOver(1), -1, -1)

            tp = New TextButtonPartClass(game.EditObj.AnswerText(2), 166, "", OwnBitmap, 216, 100, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, "")
            Answer(2) = AddSubPart(tp, 216, 100, 166, 36, 1)
            AddMouse(New Rectangle(216, 100, 166, 36), "", game.EditObj.AnswerTextMouseOver(2), -1, -1)

            tp = New TextButtonPartClass(game.EditObj.AnswerText(3), 166, "", OwnBitmap, 407, 100, False, False, 35, 13, game.BradatroFont3, True, True, "", Nothing, False, 0, 0, 0, 0, "")
            Answer(3) = AddSubPart(tp, 407, 100, 166, 36, 1)
            AddMouse(New Rectangle(407, 100, 166, 36), "", game.EditObj.AnswerTextMouseOver(3), -1, -1)
        End If

    End Sub

    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional ByVal fromTimer As Boolean = False) As WindowReturnClass
        Dim RC As New WindowReturnClass
        Try
            ' Esc always chooses answer 2 and Space always chooses answer 1, whatever AnswerCount
            ' is.
            If nr = 27 Then 'Esc
                game.EditObj.AnswerChosen = 2
                RC.AddCommand(WindowReturnClass.commandEnum.DoChosenAction, 0)
                RC.SetFlag(True)
                Return RC
            ElseIf nr = 32 Then 'Spacebar
                game.EditObj.AnswerChosen = 1
                RC.AddCommand(WindowReturnClass.commandEnum.DoChosenAction, 0)
                RC.SetFlag(True)
                Return RC
            End If
        Catch
        End Try
        Return RC
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As WindowReturnClass
        Dim tt As Integer
        Dim i As Integer
        Dim RC As New WindowReturnClass
        If SubPartCounter > -1 Then
            For i = 0 To SubPartCounter
                ' The hit test uses strict comparisons, so a click exactly on a sub-part's edge
                ' does not count.
                If x > SubPartX(i) And x < SubPartX(i) + SubPartW(i) AndAlso y > SubPartY(i) And y < SubPartY(i) + SubPartH(i) Then
                    ' A hit sub-part is matched against the stored answer IDs. The first match
                    ' sets AnswerChosen to that answer's 1-based number and returns at once.
                    For tt = 1 To game.EditObj.AnswerCount
                        If Answer(tt) = SubPartID(i) Then
                            RC.AddCommand(WindowReturnClass.commandEnum.DoChosenAction, 0)
                            game.EditObj.AnswerChosen = tt
                            RC.SetFlag(True)
                            Return RC
                        End If
                    Next
                End If
            Next
            ' Clicks outside every button, or on a sub-part that is not an answer, return with the
            ' flag cleared.
            RC.SetFlag(False)
            Return RC
        End If
        RC.SetFlag(False)
        Return RC
    End Function

End Class
