Imports System.Runtime.Serialization

''' <summary>
''' A named map area: the hexes whose AreaCode(Slot) equals Code. ID is handed out by
''' DataClass.AddArea from AreaIDCounter.
''' </summary>
<Serializable()> Public Class AreaClass
    Implements ISerializable

    Public ID As Integer
    Public Slot As Integer
    Public Code As Integer

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("ID", ID)
        info.AddValue("Slot", Slot)
        info.AddValue("Code", Code)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ID = info.GetInt32("ID")
        Slot = info.GetInt32("Slot")
        Code = info.GetInt32("Code")
    End Sub

    Public Sub New()
        ID = -1
        Slot = 0
        Code = 0
    End Sub
End Class
