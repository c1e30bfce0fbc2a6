Imports System.Runtime.Serialization

''' <summary>
''' A historical formation or officer that units refer to through UnitClass.Historical. Its
''' variables (HisVarType/HisVarValue), deck and hand cards and auto events are parallel arrays
''' with counters that hold the highest used index (-1 when empty).
''' </summary>
<Serializable()> Public Class HistoricalUnitClass
    Implements ISerializable

    ''' <summary>
    ''' A unit made with New keeps ID -1 until its caller sets it; the deserialising constructor
    ''' reads the saved ID back.
    ''' </summary>
    Public ID As Integer = -1
    Public Name As String = ""
    Public Descript As String = ""
    Public Type As Integer = 0
    ''' <summary>
    ''' New gives each of these a fresh LibIdClass; the deserialising constructor takes the objects
    ''' stored with the unit instead.
    ''' </summary>
    Public LibId As LibIdClass
    Public OffLibId As LibIdClass
    Public People As Integer = 0
    Public UsePeopleGfx As Integer = -1
    ''' <summary>
    ''' The declarations and the New loop give these three arrays ten slots, 0 to 9. Deserialising
    ''' replaces them with the saved arrays, so after a load their length is whatever was written.
    ''' </summary>
    Public SubParts(9) As Integer
    Public Designation(9) As Integer
    Public DesignationSmall(9) As Integer
    Public Counter As Integer = 0
    Public CounterString As String = ""
    Public SmallGfx As Integer = -1
    Public Red As Integer = 0
    Public Green As Integer = 0
    Public Blue As Integer = 0
    Public CommanderName As String = ""
    Public CommanderFileName As String = ""
    Public OverdrawFileName As String = ""
    Public Pool As Boolean = False
    Public PP As Integer = 0
    Public TempRegime As Integer = -1
    Public Xp As Integer = 0
    Public MoraleMod As Integer = 0
    Public CombatMod As Integer = 0
    Public StaffSize As Integer = 0
    Public StartSize As Integer = 0
    Public MaxPresent As Integer = 0
    Public NameCounter As Integer = 0
    Public PercentOldName As Integer = 0
    Public UseRomans As Boolean = False
    Public NoSplit As Boolean = False
    Public Model As Boolean = False
    Public ModelMaster As Integer = -1
    Public UseModelCounter As Integer = -1
    Public BattleGroup As Integer = 0
    Public AIlist As Integer = 0
    ''' <summary>
    ''' At -1 the arrays still have one slot, but loops such as For i = 0 To HisVarCount do not run,
    ''' so the unit reads as having no variables. SetHisVarValue grows all four HisVar arrays
    ''' together, so they stay the same length.
    ''' </summary>
    Public HisVarCount As Integer = -1
    Public HisVarType(0) As Integer
    Public HisVarValue(0) As Integer
    Public HisVarNato(0) As Integer
    Public HisVarSmall(0) As Integer
    ''' <summary>
    ''' Each counter works the same way for its own pair of parallel arrays; only the counter tells
    ''' how many entries are in use.
    ''' </summary>
    Public DeckCardCounter As Integer = -1
    Public DeckCard(0) As Integer
    Public DeckChance(0) As Integer
    Public HandCardCounter As Integer = -1
    Public HandCard(0) As Integer
    Public AutoEventCounter As Integer = -1
    Public AutoEvent(0) As Integer
    Public AutoChance(0) As Integer
    ''' <summary>
    ''' The Temp fields are written by GetObjectData and read back by the deserialising constructor,
    ''' so they survive a save and a Clone, unlike the sprite numbers below.
    ''' </summary>
    Public TempVar1 As Integer = 0
    Public TempVar2 As Integer = 0
    Public TempVar3 As Integer = 0
    Public TempVar4 As Integer = 0
    Public TempVar5 As Integer = 0
    Public TempAttack As Integer = -1
    Public TempDefend As Integer = -1
    Public TempStance As Integer = -1
    Public TempTargetX As Integer = -1
    Public TempTargetY As Integer = -1
    Public TempTargetAttackX As Integer = -1
    Public TempTargetAttackY As Integer = -1

    ' Sprite numbers are rebuilt by LoadSprites and are not saved.
    Public CommanderSpriteID As Integer = -1
    ''' <summary>
    ''' LoadSprites reloads into an existing sprite only when the ID is above 0; at 0 or -1 it adds
    ''' a new file instead.
    ''' </summary>
    Public OverdrawSpriteID As Integer = -1

    ''' <summary>
    ''' DataClass.AddHistoricalUnit gives the new unit its ID. All ten sub parts and designations
    ''' start empty (-1).
    ''' </summary>
    Public Sub New()
        Dim i As Integer

        LibId = New LibIdClass
        OffLibId = New LibIdClass
        ' Slot values of -1 mark every sub part and designation as empty.
        For i = 0 To 9
            SubParts(i) = -1
            Designation(i) = -1
            DesignationSmall(i) = -1
        Next
    End Sub

    ''' <summary>
    ''' Deep copy by a binary round trip. The copy loads its own portrait and overlay, so a later
    ''' reload on one of the two never changes the other's pictures.
    ''' </summary>
    Public Function Clone() As HistoricalUnitClass
        ' The round trip goes through GetObjectData and the protected constructor, so every field
        ' they name is copied, including the LibIdClass objects, which come back as new instances.
        Dim bf As New Formatters.Binary.BinaryFormatter
        Dim ms As New System.IO.MemoryStream
        Dim copy As HistoricalUnitClass

        bf.Serialize(ms, Me)
        ' The stream is rewound after writing; without this Deserialize would start reading at the
        ' end of the data.
        ms.Position = 0
        ' The protected constructor does not set the sprite numbers, so their initialisers leave
        ' them at -1. LoadSprites therefore takes the AddFile branch for the copy and gives it
        ' sprite numbers of its own.
        copy = DirectCast(bf.Deserialize(ms), HistoricalUnitClass)
        copy.LoadSprites()
        Return copy
    End Function

    ''' <summary>
    ''' Value of historical variable typ, or 0 when the unit has none of that type.
    ''' </summary>
    Public Function GiveHisVarValue(ByVal typ As Integer) As Integer
        Dim i As Integer

        ' The scan stops at the first matching type. Example: types {3, 7} with values {10, 20};
        ' typ 7 returns 20, and typ 5 falls through to 0.
        For i = 0 To HisVarCount
            If HisVarType(i) = typ Then Return HisVarValue(i)
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Sets variable typ to value, appending it when missing. A nato above 0 is stored as well; a
    ''' new variable otherwise gets nato and small graphic -1.
    ''' </summary>
    Public Sub SetHisVarValue(ByVal typ As Integer, ByVal value As Integer, Optional ByVal nato As Integer = -1)
        Dim i As Integer

        ' When the type already exists, a nato of 0 or below keeps the stored nato, and
        ' HisVarSmall is never changed.
        For i = 0 To HisVarCount
            If HisVarType(i) = typ Then
                HisVarValue(i) = value
                If nato > 0 Then HisVarNato(i) = nato
                Exit Sub
            End If
        Next
        ' Example: with HisVarCount -1, the count becomes 0 and ReDim Preserve(0) keeps the single
        ' slot, which now holds the new entry.
        HisVarCount = HisVarCount + 1
        ReDim Preserve HisVarType(HisVarCount)
        ReDim Preserve HisVarValue(HisVarCount)
        ReDim Preserve HisVarNato(HisVarCount)
        ReDim Preserve HisVarSmall(HisVarCount)
        HisVarType(HisVarCount) = typ
        HisVarValue(HisVarCount) = value
        If nato > 0 Then
            HisVarNato(HisVarCount) = nato
        Else
            HisVarNato(HisVarCount) = -1
        End If
        HisVarSmall(HisVarCount) = -1
    End Sub

    ''' <summary>
    ''' Adds value to variable typ; a missing variable starts from 0.
    ''' </summary>
    Public Sub AddHisVarValue(ByVal typ As Integer, ByVal value As Integer)
        ' Example: typ absent and value 5; GiveHisVarValue returns 0, so SetHisVarValue appends
        ' the type with 5 and a nato of -1.
        SetHisVarValue(typ, GiveHisVarValue(typ) + value)
    End Sub

    ''' <summary>
    ''' Loads the commander portrait and the overlay; an empty file name gives sprite -1. Calling
    ''' it again after a file name changed reloads into the same sprite number.
    ''' </summary>
    Public Sub LoadSprites()
        ' Len of Nothing is 0 in Visual Basic, so a missing file name counts as empty and clears
        ' the sprite.
        If Len(CommanderFileName) > 0 Then
            If CommanderSpriteID > 0 Then
                ' ReloadFile's return value is stored, so the field follows whatever number the
                ' store gives back.
                CommanderSpriteID = BitmapStore.ReloadFile(CommanderSpriteID, CommanderFileName, False, False, False, False)
            Else
                CommanderSpriteID = BitmapStore.AddFile(CommanderFileName, False, False, False)
            End If
        Else
            CommanderSpriteID = -1
        End If
        If Len(OverdrawFileName) > 0 Then
            If OverdrawSpriteID > 0 Then
                OverdrawSpriteID = BitmapStore.ReloadFile(OverdrawSpriteID, OverdrawFileName, False, False, False, False)
            Else
                OverdrawSpriteID = BitmapStore.AddFile(OverdrawFileName, False, False, False)
            End If
        Else
            OverdrawSpriteID = -1
        End If
    End Sub

    ''' <summary>
    ''' Every field is written under its own name except CommanderSpriteID and OverdrawSpriteID. A
    ''' new field must be added both here and in the protected constructor under the same name, or
    ''' it will not be saved or restored.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("ID", ID)
        info.AddValue("Name", Name)
        info.AddValue("Descript", Descript)
        info.AddValue("Type", Type)
        ' The LibIdClass objects are written as part of the object graph, not as plain values.
        info.AddValue("LibId", LibId)
        info.AddValue("OffLibId", OffLibId)
        info.AddValue("People", People)
        info.AddValue("UsePeopleGfx", UsePeopleGfx)
        info.AddValue("SubParts", SubParts)
        info.AddValue("Designation", Designation)
        info.AddValue("DesignationSmall", DesignationSmall)
        info.AddValue("Counter", Counter)
        info.AddValue("CounterString", CounterString)
        info.AddValue("SmallGfx", SmallGfx)
        info.AddValue("Red", Red)
        info.AddValue("Green", Green)
        info.AddValue("Blue", Blue)
        info.AddValue("CommanderName", CommanderName)
        info.AddValue("CommanderFileName", CommanderFileName)
        info.AddValue("OverdrawFileName", OverdrawFileName)
        info.AddValue("Pool", Pool)
        info.AddValue("PP", PP)
        info.AddValue("TempRegime", TempRegime)
        info.AddValue("Xp", Xp)
        info.AddValue("MoraleMod", MoraleMod)
        info.AddValue("CombatMod", CombatMod)
        info.AddValue("StaffSize", StaffSize)
        info.AddValue("StartSize", StartSize)
        info.AddValue("MaxPresent", MaxPresent)
        info.AddValue("NameCounter", NameCounter)
        info.AddValue("PercentOldName", PercentOldName)
        info.AddValue("UseRomans", UseRomans)
        info.AddValue("NoSplit", NoSplit)
        info.AddValue("Model", Model)
        info.AddValue("ModelMaster", ModelMaster)
        info.AddValue("UseModelCounter", UseModelCounter)
        info.AddValue("BattleGroup", BattleGroup)
        info.AddValue("AIlist", AIlist)
        ' Each counter is written separately from its arrays. A new unit holds -1 with one-slot
        ' arrays, and both are saved as they stand.
        info.AddValue("HisVarCount", HisVarCount)
        info.AddValue("HisVarType", HisVarType)
        info.AddValue("HisVarValue", HisVarValue)
        info.AddValue("HisVarNato", HisVarNato)
        info.AddValue("HisVarSmall", HisVarSmall)
        info.AddValue("DeckCardCounter", DeckCardCounter)
        info.AddValue("DeckCard", DeckCard)
        info.AddValue("DeckChance", DeckChance)
        info.AddValue("HandCardCounter", HandCardCounter)
        info.AddValue("HandCard", HandCard)
        info.AddValue("AutoEventCounter", AutoEventCounter)
        info.AddValue("AutoEvent", AutoEvent)
        info.AddValue("AutoChance", AutoChance)
        info.AddValue("TempVar1", TempVar1)
        info.AddValue("TempVar2", TempVar2)
        info.AddValue("TempVar3", TempVar3)
        info.AddValue("TempVar4", TempVar4)
        info.AddValue("TempVar5", TempVar5)
        info.AddValue("TempAttack", TempAttack)
        info.AddValue("TempDefend", TempDefend)
        info.AddValue("TempStance", TempStance)
        info.AddValue("TempTargetX", TempTargetX)
        info.AddValue("TempTargetY", TempTargetY)
        info.AddValue("TempTargetAttackX", TempTargetAttackX)
        info.AddValue("TempTargetAttackY", TempTargetAttackY)
    End Sub

    ''' <summary>
    ''' Every name read here must be present in the stream, since SerializationInfo throws for a
    ''' name it lacks.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ID = info.GetInt32("ID")
        Name = info.GetString("Name")
        Descript = info.GetString("Descript")
        Type = info.GetInt32("Type")
        LibId = DirectCast(info.GetValue("LibId", GetType(LibIdClass)), LibIdClass)
        OffLibId = DirectCast(info.GetValue("OffLibId", GetType(LibIdClass)), LibIdClass)
        People = info.GetInt32("People")
        UsePeopleGfx = info.GetInt32("UsePeopleGfx")
        ' These replace the ten-slot arrays from the declarations, so their length comes from the
        ' saved data.
        SubParts = DirectCast(info.GetValue("SubParts", GetType(Integer())), Integer())
        Designation = DirectCast(info.GetValue("Designation", GetType(Integer())), Integer())
        DesignationSmall = DirectCast(info.GetValue("DesignationSmall", GetType(Integer())), Integer())
        Counter = info.GetInt32("Counter")
        CounterString = info.GetString("CounterString")
        SmallGfx = info.GetInt32("SmallGfx")
        Red = info.GetInt32("Red")
        Green = info.GetInt32("Green")
        Blue = info.GetInt32("Blue")
        CommanderName = info.GetString("CommanderName")
        CommanderFileName = info.GetString("CommanderFileName")
        OverdrawFileName = info.GetString("OverdrawFileName")
        Pool = info.GetBoolean("Pool")
        PP = info.GetInt32("PP")
        TempRegime = info.GetInt32("TempRegime")
        Xp = info.GetInt32("Xp")
        MoraleMod = info.GetInt32("MoraleMod")
        CombatMod = info.GetInt32("CombatMod")
        StaffSize = info.GetInt32("StaffSize")
        StartSize = info.GetInt32("StartSize")
        MaxPresent = info.GetInt32("MaxPresent")
        NameCounter = info.GetInt32("NameCounter")
        PercentOldName = info.GetInt32("PercentOldName")
        UseRomans = info.GetBoolean("UseRomans")
        NoSplit = info.GetBoolean("NoSplit")
        Model = info.GetBoolean("Model")
        ModelMaster = info.GetInt32("ModelMaster")
        UseModelCounter = info.GetInt32("UseModelCounter")
        BattleGroup = info.GetInt32("BattleGroup")
        AIlist = info.GetInt32("AIlist")
        ' The counter is taken as stored and is not checked against the length of the arrays read
        ' after it.
        HisVarCount = info.GetInt32("HisVarCount")
        HisVarType = DirectCast(info.GetValue("HisVarType", GetType(Integer())), Integer())
        HisVarValue = DirectCast(info.GetValue("HisVarValue", GetType(Integer())), Integer())
        HisVarNato = DirectCast(info.GetValue("HisVarNato", GetType(Integer())), Integer())
        HisVarSmall = DirectCast(info.GetValue("HisVarSmall", GetType(Integer())), Integer())
        DeckCardCounter = info.GetInt32("DeckCardCounter")
        DeckCard = DirectCast(info.GetValue("DeckCard", GetType(Integer())), Integer())
        DeckChance = DirectCast(info.GetValue("DeckChance", GetType(Integer())), Integer())
        HandCardCounter = info.GetInt32("HandCardCounter")
        HandCard = DirectCast(info.GetValue("HandCard", GetType(Integer())), Integer())
        AutoEventCounter = info.GetInt32("AutoEventCounter")
        AutoEvent = DirectCast(info.GetValue("AutoEvent", GetType(Integer())), Integer())
        AutoChance = DirectCast(info.GetValue("AutoChance", GetType(Integer())), Integer())
        TempVar1 = info.GetInt32("TempVar1")
        TempVar2 = info.GetInt32("TempVar2")
        TempVar3 = info.GetInt32("TempVar3")
        TempVar4 = info.GetInt32("TempVar4")
        TempVar5 = info.GetInt32("TempVar5")
        TempAttack = info.GetInt32("TempAttack")
        TempDefend = info.GetInt32("TempDefend")
        TempStance = info.GetInt32("TempStance")
        TempTargetX = info.GetInt32("TempTargetX")
        TempTargetY = info.GetInt32("TempTargetY")
        TempTargetAttackX = info.GetInt32("TempTargetAttackX")
        ' The constructor ends without loading sprites, so both sprite numbers stay at -1 until a
        ' caller runs LoadSprites, as Clone does.
        TempTargetAttackY = info.GetInt32("TempTargetAttackY")
    End Sub
End Class
