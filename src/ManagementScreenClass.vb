''' <summary>
''' The management screen (screen 24), opened from the vidcom tabs with EditObj.se1_ManagementMode
''' set. No file tells of its content: the plain screen of EventScreenClass with its title, whose
''' way back ends the management mode and leads to the map (11).
''' </summary>
Public Class ManagementScreenClass
    Inherits EventScreenClass

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, tformref, "MANAGEMENT", "BACK")
    End Sub

    Public Overrides Function Back() As Integer
        Game.EditObj.se1_ManagementMode = False
        Return 11
    End Function
End Class
