''' <summary>
''' One Boolean per hex side of a map: Value(x, y, side) with side 0 to 5.
''' </summary>
<Serializable()> _
Public Class MapMatrix2Plus6
    Public Value(0, 0, 5) As Boolean

    Public Sub New(ByVal twidth As Integer, ByVal theight As Integer)
        ReDim Value(twidth, theight, 5)
    End Sub

    ''' <summary>
    ''' The values are copied, so changing the clone leaves this matrix unchanged.
    ''' </summary>
    Public Function Clone() As MapMatrix2Plus6
        Dim mat As New MapMatrix2Plus6(Value.GetUpperBound(0), Value.GetUpperBound(1))
        mat.Value = CType(Value.Clone, Boolean(,,))
        Return mat
    End Function
End Class
