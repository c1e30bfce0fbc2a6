Imports System.Runtime.Serialization

''' <summary>
''' The scenario's bridge (DataClass.BridgeObj(0)). EPCost is the engineering cost of building one,
''' which river types scale by BridgeCostModifier and landscapes by RoadCostModifier. The six
''' sprites are drawn on the hex side (0 to 5, as HexClass.Bridge) that the bridge crosses; only
''' the file names are saved and LoadSprites turns them into BitmapStore IDs.
''' </summary>
<Serializable()> Public Class BridgeClass
    Implements ISerializable

    Public EPCost As Integer
    Public BasicSpriteFileName(5) As String
    Public BasicSpriteID(5) As Integer

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("EPCost", EPCost)
        info.AddValue("BasicSpriteFileName", BasicSpriteFileName)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        EPCost = info.GetInt32("EPCost")
        BasicSpriteFileName = CType(info.GetValue("BasicSpriteFileName", BasicSpriteFileName.GetType), String())
        ReDim Preserve BasicSpriteFileName(5)
    End Sub

    Public Sub New(ByVal hardcoded As Integer)
        Dim n As Integer
        EPCost = 10
        For n = 0 To 5
            BasicSpriteFileName(n) = "systemgraphics/trans.bmp"
        Next
    End Sub

    Public Sub LoadSprites()
        Dim n As Integer
        For n = 0 To 5
            BasicSpriteID(n) = BitmapStore.AddFile(BasicSpriteFileName(n), False, True, False)
        Next
    End Sub
End Class
