''' <summary>
''' The event screen (screen 7). No file tells of its content: it shows its title in
''' ATFlexMessageWindowClass, whose button is the way back, to the play screen (3, or 11 with
''' RuleVar(839) = 1). The other screens no file tells of (2, 9, 23, 24, 25) are this plain screen
''' with their own title, button and way back.
''' </summary>
Public Class EventScreenClass
    Inherits ScreenClass

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        Me.New(tGame, tformref, "EVENTS", "BACK")
    End Sub

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1, ByVal title As String, ByVal button As String)
        MyBase.New(tGame, tGame.BACKGROUND1BRADATRO, tformref)
        Game.EditObj.QuestionText = title
        Game.EditObj.AnswerCount = 1
        Game.EditObj.AnswerText(1) = button
        Game.EditObj.AnswerTextMouseOver(1) = ""
        AddWindow(New ATFlexMessageWindowClass(tGame), CInt((Game.ScreenWidth - 800) / 2), CInt((Game.ScreenHeight - 200) / 2), 800, 200)
    End Sub

    ''' <summary>
    ''' The screen the way back leads to, taken when the window closes (6). EditObj.AnswerChosen is
    ''' 1 for the button or Space, 2 for Escape.
    ''' </summary>
    Public Overridable Function Back() As Integer
        If Game.Data.RuleVar(839) = 1 Then Return 11
        Return 3
    End Function

    Private Function Leave(ByVal sr As ScreenReturnClass) As ScreenReturnClass
        If sr.ClosePopUp Then
            sr.ClosePopUp = False
            sr.NewScreen = Back()
        End If
        Return sr
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Return Leave(MyBase.HandleMouseClick(x, y, b))
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Return Leave(MyBase.HandleKeyPress(nr))
    End Function
End Class
