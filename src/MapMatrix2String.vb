''' <summary>
''' One String per hex of a map. Value runs 0 To Width and 0 To Height inclusive.
''' </summary>
Public Class MapMatrix2String
    Public Value(0, 0) As String

    Public Sub New(ByVal twidth As Integer, ByVal theight As Integer)
        ReDim Value(twidth, theight)
    End Sub
End Class
