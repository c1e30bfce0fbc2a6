''' <summary>
''' The start screen in the classic look (screen 1, shown when ModIntroType is 0): FirstScreenClass2
''' on the classic background.
''' </summary>
Public Class FirstScreenClass
    Inherits FirstScreenClass2

    Public Sub New(ByRef tGame As GameClass, ByVal tformref As Form1)
        MyBase.New(tGame, tformref, False)
    End Sub
End Class
