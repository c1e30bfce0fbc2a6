''' <summary>
''' One Integer per hex of a map. Value runs 0 To Width and 0 To Height inclusive.
''' </summary>
<Serializable()> _
Public Class MapMatrix2
    Public Width As Integer
    Public Height As Integer
    Public Value(0, 0) As Integer

    Public Sub New(ByVal twidth As Integer, ByVal theight As Integer)
        Width = twidth
        Height = theight
        ReDim Value(Width, Height)
    End Sub

    ''' <summary>
    ''' The values are copied, so changing the clone leaves this matrix unchanged.
    ''' </summary>
    Public Function Clone() As MapMatrix2
        Dim mat As New MapMatrix2(Width, Height)
        mat.Value = CType(Value.Clone, Integer(,))
        Return mat
    End Function
End Class
