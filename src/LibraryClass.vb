Imports System.Runtime.Serialization

''' <summary>
''' One library loaded into the scenario. Objects point at it through LibIdClass.libSlot, and the
''' event scripts find it by name (DataClass.FindLibrary).
''' </summary>
<Serializable()> Public Class LibraryClass
    Implements ISerializable

    Public name As String
    Public version As Integer
    Public creator As String
    Public information As String

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("name", name)
        info.AddValue("version", version)
        info.AddValue("creator", creator)
        info.AddValue("information", information)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        name = info.GetString("name")
        version = info.GetInt32("version")
        creator = info.GetString("creator")
        information = info.GetString("information")
    End Sub

    Public Sub New()
        name = "New Library"
        version = 1
        creator = ""
        information = ""
    End Sub
End Class
