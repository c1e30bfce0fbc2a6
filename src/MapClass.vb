Imports System.Runtime.Serialization

''' <summary>
''' One map of the scenario (DataClass.MapObj). HexObj runs from (0, 0) to (MapWidth, MapHeight),
''' both bounds inclusive. With MapLoop the map wraps around from its right edge to its left.
''' CanSee tells whether the regime whose turn it is sees anything on this map this turn.
''' </summary>
<Serializable()> Public Class MapClass
    Implements ISerializable

    Public Name As String
    Public MapWidth As Integer
    Public MapHeight As Integer
    Public MapLoop As Boolean
    Public CanSee As Boolean
    Public HexObj(,) As HexClass

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("MapWidth", MapWidth)
        info.AddValue("MapHeight", MapHeight)
        info.AddValue("MapLoop", MapLoop)
        info.AddValue("CanSee", CanSee)
        info.AddValue("HexObj", HexObj)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        MapWidth = info.GetInt32("MapWidth")
        MapHeight = info.GetInt32("MapHeight")
        MapLoop = info.GetBoolean("MapLoop")
        CanSee = info.GetBoolean("CanSee")
        HexObj = CType(info.GetValue("HexObj", GetType(HexClass(,))), HexClass(,))
    End Sub

    ''' <summary>
    ''' A map of hexes 0 to w by 0 to h, all of landscape type 0 and sprite 0, each holding
    ''' per-regime data for regimes 0 to regimeCount. The hardcoded argument is not used.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer, ByVal regimeCount As Integer, ByVal w As Integer, ByVal h As Integer)
        Dim x, y As Integer
        Name = "New Map"
        MapWidth = w
        MapHeight = h
        MapLoop = False
        CanSee = False
        ReDim HexObj(w, h)
        For x = 0 To w
            For y = 0 To h
                HexObj(x, y) = New HexClass(0, 0, regimeCount)
            Next
        Next
    End Sub
End Class
