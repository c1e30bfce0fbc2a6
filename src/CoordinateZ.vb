''' <summary>
''' A hex position with a third value z beside x and y; onmap False means off the map.
''' </summary>
<Serializable()> _
Public Structure CoordinateZ
    Public x As Integer
    Public y As Integer
    Public z As Integer
    Public onmap As Boolean
End Structure
