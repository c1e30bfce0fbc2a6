Imports System.Runtime.Serialization

''' <summary>
''' A library variable. libId names the library that defines it (libId.id stays -1), type says
''' what kind of object it belongs to, and instanceId points at that object (-1 for General and
''' Hex variables; hex values live in HexClass.HexLibVarValue). Text variables keep their value in
''' valueText, all others in value.
''' </summary>
<Serializable()> Public Class LibVarClass
    Implements ISerializable

    Public name As String
    Public information As String
    Public libId As LibIdClass
    Public instanceId As LibIdClass
    Public type As NewEnums.LibVarType
    Public valueType As NewEnums.LibVarValueType
    Public value As Integer
    Public valueText As String

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("name", name)
        info.AddValue("information", information)
        info.AddValue("libId", libId)
        info.AddValue("instanceId", instanceId)
        info.AddValue("type", CInt(type))
        info.AddValue("valueType", CInt(valueType))
        info.AddValue("value", value)
        info.AddValue("valueText", valueText)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        name = info.GetString("name")
        information = info.GetString("information")
        libId = New LibIdClass
        libId = DirectCast(info.GetValue("libId", libId.GetType), LibIdClass)
        instanceId = New LibIdClass
        instanceId = DirectCast(info.GetValue("instanceId", instanceId.GetType), LibIdClass)
        type = CType(info.GetInt32("type"), NewEnums.LibVarType)
        valueType = CType(info.GetInt32("valueType"), NewEnums.LibVarValueType)
        value = info.GetInt32("value")
        valueText = info.GetString("valueText")
    End Sub

    ''' <summary>
    ''' A new General number variable with value 0 in library slot libSlot.
    ''' </summary>
    Public Sub New(ByVal libSlot As Integer)
        name = "New Variable"
        information = ""
        libId = New LibIdClass
        libId.libSlot = libSlot
        instanceId = New LibIdClass
        type = NewEnums.LibVarType.General
        valueType = NewEnums.LibVarValueType.Number
        value = 0
        valueText = ""
    End Sub

    ''' <summary>
    ''' The value as the event scripts read it: valueText for Text variables, the number as text
    ''' for all other value types. The scripts always ask for this raw form (asNumber True); ids
    ''' stay ids, so data is not needed to turn them into names.
    ''' </summary>
    Public Function GetValue(ByVal data As DataClass, ByVal asNumber As Boolean) As String
        If valueType = NewEnums.LibVarValueType.Text Then
            If IsNothing(valueText) Then Return ""
            Return valueText
        End If
        Return value.ToString
    End Function
End Class
