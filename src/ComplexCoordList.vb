''' <summary>
''' A list of hex coordinates where every hex also carries a CoordList of its own, such as the
''' route that leads to it. counter is the index of the last used slot, and -1 means empty.
''' </summary>
<Serializable()> _
Public Class ComplexCoordList
    Public counter As Integer
    Public coord() As Coordinate
    Public coordList() As CoordList

    Public Sub New()
        counter = -1
        ReDim coord(10)
        ReDim coordList(10)
    End Sub

    ''' <summary>
    ''' Appends the hex with its data and its own list at the end.
    ''' </summary>
    Public Sub AddCoord(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer, ByVal data1 As Integer, ByVal data2 As Integer, ByVal tlist As CoordList)
        counter += 1
        If counter > UBound(coord) Then
            ReDim Preserve coord(counter + 100)
            ReDim Preserve coordList(counter + 100)
        End If
        coord(counter).x = x
        coord(counter).y = y
        coord(counter).map = map
        coord(counter).onmap = True
        coord(counter).data1 = data1
        coord(counter).data2 = data2
        coordList(counter) = tlist
    End Sub

    ''' <summary>
    ''' Returns the slot of the first entry for hex x,y on map, or -1.
    ''' </summary>
    Public Function FindSlot(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Integer
        Dim i As Integer
        For i = 0 To counter
            If coord(i).x = x And coord(i).y = y And coord(i).map = map Then Return i
        Next
        Return -1
    End Function
End Class
