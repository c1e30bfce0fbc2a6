''' <summary>
''' A list of hex coordinates. counter is the index of the last used slot, and -1 means the list
''' is empty.
''' </summary>
<Serializable()> _
Public Class CoordList
    Public counter As Integer
    Public coord() As Coordinate
    ''' <summary>
    ''' Set while the list is on show as the map's highlighted hexes; DeActivate clears it.
    ''' </summary>
    Public active As Boolean

    ''' <summary>
    ''' initialSize is the number of slots made ready; the list grows beyond it when needed.
    ''' </summary>
    Public Sub New(Optional ByVal initialSize As Integer = 10)
        counter = -1
        If initialSize < 0 Then initialSize = 0
        ReDim coord(initialSize)
    End Sub

    ''' <summary>
    ''' The hexes are copied, so changing the clone leaves this list unchanged.
    ''' </summary>
    Public Function Clone() As CoordList
        Dim tclone As New CoordList(UBound(coord))
        tclone.counter = counter
        tclone.coord = CType(coord.Clone, Coordinate())
        tclone.active = active
        Return tclone
    End Function

    Public Sub DeActivate()
        active = False
    End Sub

    ''' <summary>
    ''' Appends the hex at the end of the list, without looking for the same hex.
    ''' </summary>
    Public Sub AddCoord(ByVal x As Integer, ByVal y As Integer, Optional ByVal map As Integer = 0, Optional ByVal data1 As Integer = 0, Optional ByVal data2 As Integer = 0)
        counter += 1
        If counter > UBound(coord) Then
            ReDim Preserve coord(counter + 100)
        End If
        coord(counter).x = x
        coord(counter).y = y
        coord(counter).map = map
        coord(counter).onmap = True
        coord(counter).data1 = data1
        coord(counter).data2 = data2
    End Sub

    ''' <summary>
    ''' Appends every hex of tlist, with its data, in order.
    ''' </summary>
    Public Sub AddList(ByVal tlist As CoordList)
        Dim i As Integer
        If IsNothing(tlist) Then Exit Sub
        For i = 0 To tlist.counter
            Me.AddCoord(tlist.coord(i).x, tlist.coord(i).y, tlist.coord(i).map, tlist.coord(i).data1, tlist.coord(i).data2)
        Next
    End Sub

    ''' <summary>
    ''' Removes the hex in slot nr. Later hexes move down one slot, so order is kept.
    ''' </summary>
    Public Sub RemoveCoord(ByVal nr As Integer)
        Dim i As Integer
        If nr < 0 Or nr > counter Then Exit Sub
        For i = nr To counter - 1
            coord(i) = coord(i + 1)
        Next
        counter -= 1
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

    Public Function Exists(ByVal x As Integer, ByVal y As Integer, ByVal map As Integer) As Boolean
        If Me.FindSlot(x, y, map) > -1 Then Return True
        Return False
    End Function
End Class
