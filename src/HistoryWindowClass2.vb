''' <summary>
''' The history replay panel of the new play screen (HistoryScreenClass2). It replays the regime's
''' recorded steps like HistoryWindowClass, which already returns to the screen RuleVar(839) picks;
''' the map of the new play screen (MapWindowClass2) looks for this type to leave the drawing of
''' the replay to it.
''' </summary>
Public Class HistoryWindowClass2
    Inherits HistoryWindowClass

    Public Sub New(ByRef tGame As GameClass, Optional ByVal screenbitmap As Bitmap = Nothing, Optional ByVal sx As Integer = -1, Optional ByVal sy As Integer = -1)
        MyBase.New(tGame, screenbitmap, sx, sy)
    End Sub
End Class
