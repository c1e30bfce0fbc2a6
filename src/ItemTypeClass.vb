Imports System.Runtime.Serialization

''' <summary>
''' Something a location can produce: troops of an SF type, supply, research points or regime
''' slot points. The five-entry arrays run 0 to 4.
''' </summary>
<Serializable()> Public Class ItemTypeClass
    Implements ISerializable

    ''' <summary>
    ''' Every field below is saved by GetObjectData and restored by the serialization constructor
    ''' under the same key. Clone goes through both, so a field left out of either is reset to its
    ''' initial value in every clone and is lost on save.
    ''' </summary>
    Public Name As String = "Default Item Type"
    Public ItemGroup As Integer = 0
    ''' <summary>
    ''' PeopleGroup has 100 entries, indices 0 to 99.
    ''' </summary>
    Public PeopleGroup(99) As Boolean
    Public IsSFType As Integer = -1
    Public IsSupply As Boolean = False
    Public IsResPt As Boolean = False
    Public IsRegimeSlot As Integer = -1
    Public ProdWeight As Integer = 0
    Public Multiplier As Integer = 1
    Public RegimeSpecific As Integer = -1
    Public PeopleMod As Integer = -1
    Public Blocks As Integer = -1
    ''' <summary>
    ''' ResFieldNeeded, RegimeSlotsCost and RegimeSlotsCostQty hold five entries each, indices 0 to
    ''' 4. The public constructor fills them with -1, -1 and 0.
    ''' </summary>
    Public ResFieldNeeded(4) As Integer
    Public RegimeSlotsCost(4) As Integer
    Public RegimeSlotsCostQty(4) As Integer
    Public XpMod As Integer = 0
    Public MorMod As Integer = 0
    Public MoveTypeMod As Integer = -1

    ''' <summary>
    ''' The argument is not used. No research, regime slot cost or people group is set.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Dim i As Integer

        ' A new Integer array is all zeros, so this loop is what turns the two cost lists to -1;
        ' RegimeSlotsCostQty gets 0, the value it already holds.
        For i = 0 To 4
            ResFieldNeeded(i) = -1
            RegimeSlotsCost(i) = -1
            RegimeSlotsCostQty(i) = 0
        Next
    End Sub

    ''' <summary>
    ''' Deep copy by a binary round trip, so the arrays of the copy are its own.
    ''' </summary>
    Public Function Clone() As ItemTypeClass
        Dim bf As New Formatters.Binary.BinaryFormatter
        Dim ms As New System.IO.MemoryStream

        ' Serializing Me runs GetObjectData, and Deserialize builds the copy through the protected
        ' constructor.
        bf.Serialize(ms, Me)
        ' Rewind the stream after writing, because Deserialize reads from the current position,
        ' which is at the end of the written data.
        ms.Position = 0
        Return DirectCast(bf.Deserialize(ms), ItemTypeClass)
    End Function

    ''' <summary>
    ''' Item types have no sprites.
    ''' </summary>
    Public Sub LoadSprites()
    End Sub

    Public Sub Kill()
    End Sub

    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("ItemGroup", ItemGroup)
        info.AddValue("PeopleGroup", PeopleGroup)
        info.AddValue("IsSFType", IsSFType)
        info.AddValue("IsSupply", IsSupply)
        info.AddValue("IsResPt", IsResPt)
        info.AddValue("IsRegimeSlot", IsRegimeSlot)
        info.AddValue("ProdWeight", ProdWeight)
        info.AddValue("Multiplier", Multiplier)
        info.AddValue("RegimeSpecific", RegimeSpecific)
        info.AddValue("PeopleMod", PeopleMod)
        info.AddValue("Blocks", Blocks)
        info.AddValue("ResFieldNeeded", ResFieldNeeded)
        info.AddValue("RegimeSlotsCost", RegimeSlotsCost)
        info.AddValue("RegimeSlotsCostQty", RegimeSlotsCostQty)
        info.AddValue("XpMod", XpMod)
        info.AddValue("MorMod", MorMod)
        info.AddValue("MoveTypeMod", MoveTypeMod)
    End Sub

    ''' <summary>
    ''' Each Get call throws a SerializationException when its key is missing, so every key that
    ''' GetObjectData writes must be in the data being read.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        ItemGroup = info.GetInt32("ItemGroup")
        PeopleGroup = DirectCast(info.GetValue("PeopleGroup", GetType(Boolean())), Boolean())
        IsSFType = info.GetInt32("IsSFType")
        IsSupply = info.GetBoolean("IsSupply")
        IsResPt = info.GetBoolean("IsResPt")
        IsRegimeSlot = info.GetInt32("IsRegimeSlot")
        ProdWeight = info.GetInt32("ProdWeight")
        Multiplier = info.GetInt32("Multiplier")
        RegimeSpecific = info.GetInt32("RegimeSpecific")
        PeopleMod = info.GetInt32("PeopleMod")
        Blocks = info.GetInt32("Blocks")
        ResFieldNeeded = DirectCast(info.GetValue("ResFieldNeeded", GetType(Integer())), Integer())
        RegimeSlotsCost = DirectCast(info.GetValue("RegimeSlotsCost", GetType(Integer())), Integer())
        RegimeSlotsCostQty = DirectCast(info.GetValue("RegimeSlotsCostQty", GetType(Integer())), Integer())
        XpMod = info.GetInt32("XpMod")
        MorMod = info.GetInt32("MorMod")
        MoveTypeMod = info.GetInt32("MoveTypeMod")
    End Sub
End Class
