''' <summary>
''' The turn loop in the classic look (screen 4): GameLoopScreenClass2 with the classic background and
''' login window.
''' </summary>
Public Class GameLoopScreenClass
    Inherits GameLoopScreenClass2

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, tformref, False)
    End Sub
End Class
