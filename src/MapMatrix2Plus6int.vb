''' <summary>
''' One Integer per hex side of a map: Value(x, y, side) with side 0 to 5.
''' </summary>
<Serializable()> _
Public Class MapMatrix2Plus6int
    Public Value(0, 0, 5) As Integer

    Public Sub New(ByVal twidth As Integer, ByVal theight As Integer)
        ReDim Value(twidth, theight, 5)
    End Sub
End Class
