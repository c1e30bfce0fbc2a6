''' <summary>
''' The history screen in the classic look (screen 6): HistoryScreenClass2 over the classic map.
''' </summary>
Public Class HistoryScreenClass
    Inherits HistoryScreenClass2

    Public Sub New(ByRef tGame As GameClass)
        MyBase.New(tGame, tGame.FormRef, False)
    End Sub
End Class
