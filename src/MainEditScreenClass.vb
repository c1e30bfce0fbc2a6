''' <summary>
''' The editor (screen 2), opened from the scenario set-up with EditObj.InEditor set. No file tells
''' of its content: the plain screen of EventScreenClass with its title, whose way back leaves the
''' editor for the set-up (12).
''' </summary>
Public Class MainEditScreenClass
    Inherits EventScreenClass

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, tformref, "EDITOR", "BACK")
    End Sub

    Public Overrides Function Back() As Integer
        Game.EditObj.InEditor = False
        Return 12
    End Function
End Class
