''' <summary>
''' The statistics screen (screen 9): the plain screen of EventScreenClass with its title, back to
''' the play screen, and below it the table of StatsWindowClass.
''' </summary>
Public Class StatsScreenClass
    Inherits EventScreenClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.FormRef, "STATISTICS", "BACK")
        AddWindow(New StatsWindowClass(tGame, 800, CInt((Game.ScreenHeight - 200) / 2) - 40), CInt((Game.ScreenWidth - 800) / 2), CInt((Game.ScreenHeight + 200) / 2) + 20, 800, CInt((Game.ScreenHeight - 200) / 2) - 40)
    End Sub
End Class
