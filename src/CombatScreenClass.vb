''' <summary>
''' The battle screen of the classic interface (screen 5): the battle in Game.TempCombat, shown full
''' screen by CombatResultWindowClass2. The window's close (6) leads back to the play screen (3, or 11
''' with RuleVar(839) = 1); its card pop-ups open over this screen.
''' </summary>
Public Class CombatScreenClass
    Inherits ScreenClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.BACKGROUND1BRADATRO, tGame.FormRef)
        AddWindow(New CombatResultWindowClass2(tGame, Game.ScreenWidth, Game.ScreenHeight), 0, 0, Game.ScreenWidth, Game.ScreenHeight)
    End Sub

    ''' <summary>
    ''' A close of the window (6) becomes the way back to the play screen.
    ''' </summary>
    Private Function Back(ByVal sr As ScreenReturnClass) As ScreenReturnClass
        If sr.ClosePopUp Then
            sr.ClosePopUp = False
            sr.NewScreen = 3
            If Game.Data.RuleVar(839) = 1 Then sr.NewScreen = 11
        End If
        Return sr
    End Function

    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, ByVal b As Integer) As ScreenReturnClass
        Return Back(MyBase.HandleMouseClick(x, y, b))
    End Function

    Public Overrides Function HandleKeyPress(ByVal nr As Integer) As ScreenReturnClass
        Return Back(MyBase.HandleKeyPress(nr))
    End Function

    Public Overrides Function HandleKeyup(ByVal nr As Integer) As ScreenReturnClass
        Return Back(MyBase.HandleKeyup(nr))
    End Function

    Public Overrides Function HandleTimer() As ScreenReturnClass
        Return Back(MyBase.HandleTimer())
    End Function
End Class
