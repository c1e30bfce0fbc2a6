''' <summary>
''' One Boolean per hex of a map. Value runs 0 To Width and 0 To Height inclusive.
''' </summary>
<Serializable()> _
Public Class MapMatrix2Boolean
    Public Value(0, 0) As Boolean

    Public Sub New(ByVal twidth As Integer, ByVal theight As Integer)
        ReDim Value(twidth, theight)
    End Sub
End Class
