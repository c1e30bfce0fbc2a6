Imports System.Runtime.Serialization

''' <summary>
''' A card a regime can hold in its hand (RegimeClass.ActionCard) or a historical unit in its
''' deck. Event, picture and graphic numbers are -1 when unused.
''' </summary>
<Serializable()> Public Class ActionCardClass
    Implements ISerializable

    ''' <summary>
    ''' Title is the name the hand list shows; Text and MouseOver start as empty strings like Title,
    ''' so a new card serializes strings rather than Nothing.
    ''' </summary>
    Public Title As String = ""
    Public Text As String = ""
    Public MouseOver As String = ""
    Public LibId As LibIdClass
    Public Category As Integer = 0
    Public ColorScheme As Integer = 0
    ''' <summary>
    ''' PPCost is compared with the regime's ResPts. The hand window disables PLAY, and refuses the
    ''' play, when the cost is higher.
    ''' </summary>
    Public PPCost As Integer = 0
    ''' <summary>
    ''' Each -1 type default goes with a 0 quantity, here and in HisVarCostType with HisVarCostQty.
    ''' </summary>
    Public customCostType As Integer = -1
    Public customCostQty As Integer = 0
    Public HisVarCostType As Integer = -1
    Public HisVarCostQty As Integer = 0
    Public ExecuteEvent As Integer = -1
    Public PreExecuteEvent As Integer = -1
    Public EventPicNr As Integer = -1
    Public AlternateEventPicNr As Integer = -1
    Public SmallGfx As Integer = -1
    Public Nato As Integer = -1
    Public LimitedShow As Integer = -1
    Public UnitSelect As Boolean = False
    ''' <summary>
    ''' AreaSlot above -1 makes the hand window run the pre-event and send the card into order 23
    ''' instead of playing it at once; AreaSlot and AreaValue are then copied into EditObj.
    ''' </summary>
    Public AreaSlot As Integer = -1
    Public AreaValue As Integer = -1
    Public quickButton As Integer = 0
    Public quickSmall As Integer = 0
    Public AILabel As Integer = -1
    Public AILabel2 As Integer = 0
    Public aILabel3 As Integer = 0
    Public TempVar0 As Integer = 0
    Public TempVar1 As Integer = 0

    Public Sub New()
        ' The ordinary constructor makes a fresh LibId, and the serialization constructor reads
        ' one from the stream instead, so LibId is set after either path.
        LibId = New LibIdClass
    End Sub

    ''' <summary>
    ''' Deep copy by a binary round trip; the copy has its own LibId.
    ''' </summary>
    Public Function Clone() As ActionCardClass
        ' The formatter goes through GetObjectData and the protected constructor below, so only
        ' fields named in both survive the copy; all 28 fields are named in both.
        Dim bf As New Formatters.Binary.BinaryFormatter
        Dim ms As New System.IO.MemoryStream

        bf.Serialize(ms, Me)
        ' Rewinds the stream that Serialize left at its end; without this Deserialize would start
        ' reading past the written data.
        ms.Position = 0
        Return DirectCast(bf.Deserialize(ms), ActionCardClass)
    End Function

    ''' <summary>
    ''' Writes every field under its own name as key. The keys must match the reads in the protected
    ''' constructor exactly, and a field added here must be read there too, or clones and loads lose
    ''' it.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Title", Title)
        info.AddValue("Text", Text)
        info.AddValue("MouseOver", MouseOver)
        info.AddValue("LibId", LibId)
        info.AddValue("Category", Category)
        info.AddValue("ColorScheme", ColorScheme)
        info.AddValue("PPCost", PPCost)
        info.AddValue("customCostType", customCostType)
        info.AddValue("customCostQty", customCostQty)
        info.AddValue("HisVarCostType", HisVarCostType)
        info.AddValue("HisVarCostQty", HisVarCostQty)
        info.AddValue("ExecuteEvent", ExecuteEvent)
        info.AddValue("PreExecuteEvent", PreExecuteEvent)
        info.AddValue("EventPicNr", EventPicNr)
        info.AddValue("AlternateEventPicNr", AlternateEventPicNr)
        info.AddValue("SmallGfx", SmallGfx)
        info.AddValue("Nato", Nato)
        info.AddValue("LimitedShow", LimitedShow)
        info.AddValue("UnitSelect", UnitSelect)
        info.AddValue("AreaSlot", AreaSlot)
        info.AddValue("AreaValue", AreaValue)
        info.AddValue("quickButton", quickButton)
        info.AddValue("quickSmall", quickSmall)
        info.AddValue("AILabel", AILabel)
        info.AddValue("AILabel2", AILabel2)
        info.AddValue("aILabel3", aILabel3)
        info.AddValue("TempVar0", TempVar0)
        info.AddValue("TempVar1", TempVar1)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Title = info.GetString("Title")
        Text = info.GetString("Text")
        MouseOver = info.GetString("MouseOver")
        ' LibId is stored as a nested object, so LibIdClass must itself be serializable for this
        ' to load.
        LibId = DirectCast(info.GetValue("LibId", GetType(LibIdClass)), LibIdClass)
        Category = info.GetInt32("Category")
        ColorScheme = info.GetInt32("ColorScheme")
        PPCost = info.GetInt32("PPCost")
        customCostType = info.GetInt32("customCostType")
        customCostQty = info.GetInt32("customCostQty")
        HisVarCostType = info.GetInt32("HisVarCostType")
        HisVarCostQty = info.GetInt32("HisVarCostQty")
        ExecuteEvent = info.GetInt32("ExecuteEvent")
        PreExecuteEvent = info.GetInt32("PreExecuteEvent")
        EventPicNr = info.GetInt32("EventPicNr")
        AlternateEventPicNr = info.GetInt32("AlternateEventPicNr")
        SmallGfx = info.GetInt32("SmallGfx")
        Nato = info.GetInt32("Nato")
        LimitedShow = info.GetInt32("LimitedShow")
        ' UnitSelect is the one Boolean, so it is read with GetBoolean; every other number is an
        ' Int32.
        UnitSelect = info.GetBoolean("UnitSelect")
        AreaSlot = info.GetInt32("AreaSlot")
        AreaValue = info.GetInt32("AreaValue")
        quickButton = info.GetInt32("quickButton")
        quickSmall = info.GetInt32("quickSmall")
        AILabel = info.GetInt32("AILabel")
        AILabel2 = info.GetInt32("AILabel2")
        aILabel3 = info.GetInt32("aILabel3")
        TempVar0 = info.GetInt32("TempVar0")
        TempVar1 = info.GetInt32("TempVar1")
    End Sub
End Class
