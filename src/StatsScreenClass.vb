''' <summary>
''' The statistics screen (screen 9). No file tells of its content: the plain screen of
''' EventScreenClass with its title, back to the play screen.
''' </summary>
Public Class StatsScreenClass
    Inherits EventScreenClass

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.FormRef, "STATISTICS", "BACK")
    End Sub
End Class
