''' <summary>
''' A hex position: x, y and map, with onmap False when the position is not (or no longer) on a
''' map. data1, data2 and penalty carry a value that goes with the hex, such as a cost or a share.
''' </summary>
<Serializable()> _
Public Structure Coordinate
    Public x As Integer
    Public y As Integer
    Public map As Integer
    Public onmap As Boolean
    Public data1 As Integer
    Public data2 As Integer
    Public penalty As Integer
End Structure
