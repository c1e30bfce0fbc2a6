''' <summary>
''' One Coordinate per hex of a map, such as the hex a path came from. Value runs 0 To Width and
''' 0 To Height inclusive; a new matrix holds coordinates with onmap False.
''' </summary>
<Serializable()> _
Public Class MapMatrix2Coordinate
    Public Value(0, 0) As Coordinate

    Public Sub New(ByVal twidth As Integer, ByVal theight As Integer)
        ReDim Value(twidth, theight)
    End Sub

    ''' <summary>
    ''' The coordinates are copied, so changing the clone leaves this matrix unchanged.
    ''' </summary>
    Public Function Clone() As MapMatrix2Coordinate
        Dim mat As New MapMatrix2Coordinate(Value.GetUpperBound(0), Value.GetUpperBound(1))
        mat.Value = CType(Value.Clone, Coordinate(,))
        Return mat
    End Function
End Class
