Imports System.Runtime.Serialization

''' <summary>
''' A scripted event: CommandList(0 to CommandCounter) holds its lines (see CommandClass and
''' EventRelatedClass.DoCheckSpecificEvent). CheckMode is the moment DoCheckEvents runs it (a
''' gSubPhase value; 0 means it only runs when called), Priority orders the events of one moment
''' (highest first), Category is the group RuleVar(815) can filter on, and Blocked events are
''' skipped. Id is unique within the scenario; LibId ties the event to a library.
''' </summary>
<Serializable()> Public Class EventClass
    Implements ISerializable

    Public Name As String
    Public Id As Integer
    Public LibId As LibIdClass
    Public CheckMode As Integer
    Public Priority As Integer
    Public Category As Integer
    Public Blocked As Boolean
    Public CommandCounter As Integer
    Public CommandList(0) As CommandClass

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("Id", Id)
        info.AddValue("LibId", LibId)
        info.AddValue("CheckMode", CheckMode)
        info.AddValue("Priority", Priority)
        info.AddValue("Category", Category)
        info.AddValue("Blocked", Blocked)
        info.AddValue("CommandCounter", CommandCounter)
        info.AddValue("CommandList", CommandList)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        Id = info.GetInt32("Id")
        LibId = New LibIdClass
        LibId = DirectCast(info.GetValue("LibId", LibId.GetType), LibIdClass)
        CheckMode = info.GetInt32("CheckMode")
        Priority = info.GetInt32("Priority")
        Category = info.GetInt32("Category")
        Blocked = info.GetBoolean("Blocked")
        CommandCounter = info.GetInt32("CommandCounter")
        CommandList = CType(info.GetValue("CommandList", CommandList.GetType), CommandClass())
    End Sub

    ''' <summary>
    ''' An empty event. The hardcoded argument is not used; DataClass.AddEvent sets the Id.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Name = "New Event"
        Id = -1
        LibId = New LibIdClass
        CheckMode = 0
        Priority = 0
        Category = 0
        Blocked = False
        CommandCounter = -1
    End Sub

    ''' <summary>
    ''' Deep copy by a binary round trip, so the copy shares no command lines with this event.
    ''' </summary>
    Public Function Clone() As EventClass
        Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        Dim m As New System.IO.MemoryStream()
        bf.Serialize(m, Me)
        m.Position = 0
        Return DirectCast(bf.Deserialize(m), EventClass)
    End Function
End Class
