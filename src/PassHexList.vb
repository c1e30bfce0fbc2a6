''' <summary>
''' The hexes an AI theater has passed over while planning moves, each tagged with the kind of
''' move it was passed for (1 attack, 2 defend, 3 fallback or zone). counter is the index of the
''' last used slot, and -1 means empty.
''' </summary>
Public Class PassHexList
    Public counter As Integer
    Public x() As Integer
    Public y() As Integer
    Public passType() As Integer

    Public Sub New()
        counter = -1
        ReDim x(10)
        ReDim y(10)
        ReDim passType(10)
    End Sub

    Public Sub AddCoord(ByVal tx As Integer, ByVal ty As Integer, ByVal tpassType As Integer)
        counter += 1
        If counter > UBound(x) Then
            ReDim Preserve x(counter + 100)
            ReDim Preserve y(counter + 100)
            ReDim Preserve passType(counter + 100)
        End If
        x(counter) = tx
        y(counter) = ty
        passType(counter) = tpassType
    End Sub

    ''' <summary>
    ''' True when hex tx,ty is in the list with the given type. An entry holds the hex for every
    ''' unit slot, so onlyUnitSlot does not narrow the search.
    ''' </summary>
    Public Function Exists(ByVal tx As Integer, ByVal ty As Integer, ByVal tpassType As Integer, Optional ByVal onlyUnitSlot As Integer = -1) As Boolean
        Dim i As Integer
        For i = 0 To counter
            If x(i) = tx And y(i) = ty And passType(i) = tpassType Then Return True
        Next
        Return False
    End Function
End Class
