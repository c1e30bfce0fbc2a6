''' <summary>
''' Screen 25. No file tells of its content: the plain screen of EventScreenClass with its title,
''' back to the play screen.
''' </summary>
Public Class SS_ScreenClass
    Inherits EventScreenClass

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, tformref, "SS", "BACK")
    End Sub
End Class
