Imports System.Runtime.Serialization

''' <summary>
''' Ties a scenario object to a library: libSlot is the index in DataClass.LibraryObj and id the
''' object's number inside that library. Both are -1 for an object that belongs to no library.
''' </summary>
<Serializable()> Public Class LibIdClass
    Implements ISerializable

    Public libSlot As Integer
    Public id As Integer

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("libSlot", libSlot)
        info.AddValue("id", id)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        libSlot = info.GetInt32("libSlot")
        id = info.GetInt32("id")
    End Sub

    Public Sub New()
        libSlot = -1
        id = -1
    End Sub

    ''' <summary>
    ''' Both fields are Integers, so the memberwise copy is independent of this instance.
    ''' </summary>
    Public Function Clone() As LibIdClass
        Return DirectCast(Me.MemberwiseClone(), LibIdClass)
    End Function
End Class
