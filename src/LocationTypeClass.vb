''' <summary>
''' Holds the settings for one location type: graphics numbers, build rules, costs, supply limits
''' and AI options, all as public fields. GetObjectData writes each field under a string key, and
''' the protected constructor reads them back by the same keys. Most keys after the first block are
''' read inside Try blocks, so a stream that lacks them still loads with fixed fallback values.
''' New(hardcoded) builds a fresh template with the same fallbacks, and Clone makes a deep copy by
''' serializing the instance and deserializing it again.
''' </summary>
<Serializable>
Public Class LocationTypeClass
    Implements System.Runtime.Serialization.ISerializable
    Public Name As String
    Public OverdrawLTNr As Integer
    Public OverdrawSpriteNr As Integer
    Public ExtraGraphic As Integer
    Public SmallGraphic As Integer 'used to draw smaller structures 16*16
    Public SmallGraphicSpecialMode As Integer
    Public SmallGraphicSpecialData As Integer
    ''' <summary>
    ''' BuildgroundType, PeopleGroup and ItemGroup each have indexes 0 to 99; after loading, ReDim
    ''' Preserve brings them back to that length.
    ''' </summary>
    Public BuildgroundType(99) As Boolean
    Public PeopleGroup(99) As Boolean
    Public ItemGroup(99) As Boolean


    'extra properties
    Public MaxProd As Integer
    Public IsPort As Boolean
    Public IsAirfield As Boolean
    Public StructuralPts As Integer
    Public OnDestructLT As Integer
    Public OnDestructSpriteNr As Integer
    Public AutoRecoverPts As Integer
    Public Invincible As Boolean
    Public UpgradeNr As Integer
    Public DowngradeNr As Integer
    Public LocTypeGroup As Integer
    ''' <summary>
    ''' MinDistance also has indexes 0 to 99, and the constructor forces it back to that length
    ''' after loading.
    ''' </summary>
    Public MinDistance(99) As Integer
    Public Buildable As Boolean
    Public SupplyCost As Integer
    Public PPCost As Integer
    Public EPCost As Integer
    Public ZOrder As Integer
    ''' <summary>
    ''' Research, VarType and VarQty each have five slots, 0 to 4; the template constructor and the
    ''' load fallback set them together.
    ''' </summary>
    Public Research(4) As Integer
    Public VarType(4) As Integer
    Public VarQty(4) As Integer
    Public Description As String
    Public SlotType As Integer
    Public SlotValue As Integer
    Public PictureLT As Integer
    Public PictureSprite As Integer
    Public AIPriority As Integer
    Public AIEvent As Integer
    Public AILocEvent As Integer
    Public AIAfterBuildEvent As Integer
    Public AICanBuild As Boolean
    Public HumanCanBuild As Boolean
    Public SetPeopleToSlotX As Integer
    Public NoHQ As Boolean
    Public AutoProd As Integer
    Public TopAirStack As Integer
    Public Repairable As Boolean
    Public Logistical As Integer
    Public useSmallLabel As Boolean
    Public isSupplyBase As Boolean
    Public isSupplySource As Boolean
    Public maxSupply As Integer
    Public maxFuel As Integer
    Public maxEvacuate As Integer
    Public maxDestroy As Integer
    Public needsCityLevel As Integer
    Public cityLevel As Integer
    Public supplyRange As Integer
    Public editorBlock As Boolean
    Public fwPreReq As Integer
    Public fwCost As Integer
    Public preferSlot As Integer
    ''' <summary>
    ''' Every key string written here must match the key the deserializing constructor reads. If a
    ''' key is renamed on only one side, an unguarded field throws on load and a Try-guarded field
    ''' quietly takes its fallback value. The method is Overridable, so a derived class can add its
    ''' own values.
    ''' </summary>
    Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, _
ByVal context As System.Runtime.Serialization.StreamingContext) _
Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("OverdrawLTNr", OverdrawLTNr)
        info.AddValue("OverdrawSpriteNr", OverdrawSpriteNr)
        ' Each array is stored as a single object value, so its length at save time goes into the
        ' stream.
        info.AddValue("BuildgroundType", BuildgroundType)
        info.AddValue("PeopleGroup", PeopleGroup)
        info.AddValue("ItemGroup", ItemGroup)
        info.AddValue("Repairable", Repairable)
        info.AddValue("MaxProd", MaxProd)
        info.AddValue("IsPort", IsPort)
        info.AddValue("IsAirfield", IsAirfield)
        info.AddValue("StructuralPts", StructuralPts)
        info.AddValue("OnDestructLT", OnDestructLT)
        info.AddValue("OnDestructSpriteNr", OnDestructSpriteNr)
        info.AddValue("AutoRecoverPts", AutoRecoverPts)
        info.AddValue("LocTypeGroup", LocTypeGroup)
        info.AddValue("MinDistance", MinDistance)
        info.AddValue("Buildable", Buildable)
        info.AddValue("EPCost", EPCost)
        info.AddValue("Invincible", Invincible)
        info.AddValue("UpgradeNr", UpgradeNr)
        info.AddValue("DowngradeNr", DowngradeNr)
        info.AddValue("SupplyCost", SupplyCost)
        info.AddValue("PPCost", PPCost)
        info.AddValue("ZOrder", ZOrder)
        info.AddValue("ExtraGraphic", ExtraGraphic)
        info.AddValue("SmallGraphic", SmallGraphic)
        info.AddValue("SmallGraphicSpecialMode", SmallGraphicSpecialMode)
        info.AddValue("SmallGraphicSpecialData", SmallGraphicSpecialData)
        info.AddValue("Research", Research)
        info.AddValue("VarType", VarType)
        info.AddValue("VarQty", VarQty)
        info.AddValue("Description", Description)

        info.AddValue("SlotType", SlotType)
        info.AddValue("SlotValue", SlotValue)


        info.AddValue("PictureLT", PictureLT)
        info.AddValue("PictureSprite", PictureSprite)

        info.AddValue("AIPriority", AIPriority)
        info.AddValue("AIEvent", AIEvent)
        info.AddValue("AILocEvent", AILocEvent)
        info.AddValue("AICanBuild", AICanBuild)
        info.AddValue("HumanCanBuild", HumanCanBuild)
        info.AddValue("SetPeopleToSlotX", SetPeopleToSlotX)

        info.AddValue("NoHQ", NoHQ)
        info.AddValue("AutoProd", AutoProd)

        info.AddValue("AIAfterBuildEvent", AIAfterBuildEvent)

        info.AddValue("TopAirStack", TopAirStack)

        info.AddValue("Logistical", Logistical)

        ' The key is spelled with a capital U while the field is not; the read uses the same
        ' spelling.
        info.AddValue("UseSmallLabel", useSmallLabel)

        info.AddValue("isSupplyBase", isSupplyBase)
        info.AddValue("maxSupply", maxSupply)
        info.AddValue("maxFuel", maxFuel)
        info.AddValue("maxEvacuate", maxEvacuate)
        info.AddValue("maxDestroy", maxDestroy)
        info.AddValue("needsCityLevel", needsCityLevel)
        info.AddValue("cityLevel", cityLevel)
        info.AddValue("supplyRange", supplyRange)

        info.AddValue("isSupplySource", isSupplySource)

        info.AddValue("editorBlock", editorBlock)


        info.AddValue("fwPreReq", fwPreReq)
        info.AddValue("fwCost", fwCost)
        info.AddValue("preferSlot", preferSlot)

    End Sub

    ' The special constructor is used to deserialize values. 
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
    ByVal context As System.Runtime.Serialization.StreamingContext)

        ' The keys read before the first Try block have no fallback, so SerializationInfo throws
        ' if any of them is missing from the stream.
        Name = info.GetString("Name")
        OverdrawLTNr = info.GetInt32("OverdrawLTNr")
        OverdrawSpriteNr = info.GetInt32("OverdrawSpriteNr")


        ' GetValue returns Object and the assignment converts it implicitly.
        ' BuildgroundType.GetType works here because field initializers have already created the
        ' arrays before this constructor body runs.
        BuildgroundType = info.GetValue("BuildgroundType", BuildgroundType.GetType)
        ' ReDim Preserve keeps stored values and fixes the bounds. A stored array of 40 elements
        ' grows to 100, with the new slots False, and a longer one is cut to 100.
        ReDim Preserve BuildgroundType(99)
        PeopleGroup = info.GetValue("PeopleGroup", PeopleGroup.GetType)
        ReDim Preserve PeopleGroup(99)
        ItemGroup = info.GetValue("ItemGroup", ItemGroup.GetType)
        ReDim Preserve ItemGroup(99)


        MaxProd = info.GetInt32("MaxProd")
        IsPort = info.GetBoolean("IsPort")
        IsAirfield = info.GetBoolean("IsAirfield")
        StructuralPts = info.GetInt32("StructuralPts")
        OnDestructLT = info.GetInt32("OnDestructLT")
        OnDestructSpriteNr = info.GetInt32("OnDestructSpriteNr")
        AutoRecoverPts = info.GetInt32("AutoRecoverPts")
        LocTypeGroup = info.GetInt32("LocTypeGroup")

        MinDistance = info.GetValue("MinDistance", MinDistance.GetType)
        ReDim Preserve MinDistance(99)

        Buildable = info.GetBoolean("Buildable")
        EPCost = info.GetInt32("EPCost")
        Invincible = info.GetBoolean("Invincible")
        UpgradeNr = info.GetInt32("UpgradeNr")
        DowngradeNr = info.GetInt32("DowngradeNr")
        SupplyCost = info.GetInt32("SupplyCost")
        PPCost = info.GetInt32("PPCost")

        ' From here on a missing key throws inside the Try, and the Catch sets the value the
        ' template constructor would use, here 0.
        Try
            ZOrder = info.GetInt32("ZOrder")
        Catch ex As Exception
            ZOrder = 0
        End Try

        Try
            ExtraGraphic = info.GetInt32("ExtraGraphic")
        Catch ex As Exception
            ExtraGraphic = -1
        End Try

        Try
            SmallGraphic = info.GetInt32("SmallGraphic")
        Catch ex As Exception
            SmallGraphic = -1
        End Try

        Try
            SmallGraphicSpecialMode = info.GetInt32("SmallGraphicSpecialMode")
        Catch ex As Exception
            SmallGraphicSpecialMode = -1
        End Try

        Try
            SmallGraphicSpecialData = info.GetInt32("SmallGraphicSpecialData")
        Catch ex As Exception
            SmallGraphicSpecialData = -1
        End Try


        ' If any one of the four keys is missing, the Catch overwrites all five slots of every
        ' array. Values already read from the stream are replaced, so the group loads either fully
        ' or as defaults.
        Try
            Research = info.GetValue("Research", Research.GetType)
            VarType = info.GetValue("VarType", VarType.GetType)
            VarQty = info.GetValue("VarQty", VarQty.GetType)
            Description = info.GetString("Description")
        Catch ex As Exception
            For i = 0 To 4
                Research(i) = -1
                VarType(i) = -1
                VarQty(i) = 0
                Description = ""
            Next
        End Try

        Try
            SlotType = info.GetInt32("SlotType")
            SlotValue = info.GetInt32("SlotValue")
        Catch ex As Exception
            SlotType = -1
            SlotValue = -1
        End Try

        Try
            PictureLT = info.GetInt32("PictureLT")
            PictureSprite = info.GetInt32("PictureSprite")
        Catch ex As Exception
            PictureLT = -1
            PictureSprite = -1
        End Try

        ' The Catch does not assign AIPriority, so it keeps whatever was read before the failure,
        ' or 0.
        Try
            AIPriority = info.GetInt32("AIPriority")
            AIEvent = info.GetInt32("AIEvent")
            AILocEvent = info.GetInt32("AILocEvent")
            AICanBuild = info.GetBoolean("AICanBuild")
            HumanCanBuild = info.GetBoolean("HumanCanBuild")

        Catch ex As Exception
            AICanBuild = False
            HumanCanBuild = False
            AIEvent = -1
            AILocEvent = -1
        End Try

        Try

            AIAfterBuildEvent = info.GetInt32("AIAfterBuildEvent")
        Catch ex As Exception
            AIAfterBuildEvent = -1
        End Try

        Try
            SetPeopleToSlotX = info.GetInt32("SetPeopleToSlotX")
        Catch ex As Exception
            SetPeopleToSlotX = -1
        End Try


        Try
            NoHQ = info.GetBoolean("NoHQ")
            AutoProd = info.GetInt32("AutoProd")

        Catch ex As Exception
            NoHQ = False
            AutoProd = -1
        End Try


        Try
            Repairable = info.GetBoolean("Repairable")

        Catch ex As Exception
            Repairable = False
        End Try

        Try
            TopAirStack = info.GetInt32("TopAirStack")
        Catch ex As Exception
            TopAirStack = 0
        End Try


        Try
            Logistical = info.GetInt32("Logistical")
        Catch ex As Exception
            Logistical = 0
        End Try

        Try
            useSmallLabel = info.GetBoolean("UseSmallLabel")
        Catch ex As Exception
            useSmallLabel = False
        End Try

        ' These nine keys are loaded as a group, and one missing key resets all of them.
        Try
            isSupplyBase = info.GetBoolean("isSupplyBase")
            maxSupply = info.GetInt32("maxSupply")
            maxFuel = info.GetInt32("maxFuel")
            maxEvacuate = info.GetInt32("maxEvacuate")
            maxDestroy = info.GetInt32("maxDestroy")
            needsCityLevel = info.GetInt32("needsCityLevel")
            cityLevel = info.GetInt32("cityLevel")
            supplyRange = info.GetInt32("supplyRange")
            editorBlock = info.GetBoolean("editorBlock")
        Catch ex As Exception
            isSupplyBase = False
            maxSupply = 0
            maxFuel = 0
            maxEvacuate = 0
            maxDestroy = 0
            needsCityLevel = 0
            cityLevel = 0
            supplyRange = 0
            editorBlock = False
        End Try

        Try
            isSupplySource = info.GetBoolean("isSupplySource")

        Catch ex As Exception
            isSupplySource = False
        End Try

        Try
            ' editorBlock is read again on its own, so a stream that has this key but lacks an
            ' earlier key of the group above still gets its stored value.
            editorBlock = info.GetBoolean("editorBlock")
        Catch ex As Exception
            editorBlock = False
        End Try


        ' The fallbacks here, -1, -1 and 0, match the values set by New(hardcoded).
        Try
            fwPreReq = info.GetInt32("fwPreReq")
            fwCost = info.GetInt32("fwCost")
            preferSlot = info.GetInt32("preferSlot")
        Catch ex As Exception
            fwPreReq = -1
            fwCost = -1
            preferSlot = 0
        End Try



    End Sub
    ''' <summary>
    ''' Sets the same fallback values the deserializing constructor uses, so new and old-format
    ''' objects start out alike. Name, OverdrawLTNr, OverdrawSpriteNr, MaxProd and ExtraGraphic are
    ''' given values only when hardcoded is 0. Otherwise they keep their type defaults: Name
    ''' Nothing, the integers 0 and every array slot False.
    ''' </summary>
    Sub New(ByVal hardcoded As Integer) 'empty template constructor
        fwPreReq = -1
        fwCost = -1

        preferSlot = 0

        isSupplySource = False
        isSupplyBase = False

        maxSupply = 0
        maxFuel = 0
        maxEvacuate = 0
        maxDestroy = 0
        needsCityLevel = 0
        cityLevel = 0
        supplyRange = 0

        editorBlock = False

        'AI
        PictureLT = -1
        PictureSprite = -1
        AIEvent = -1

        useSmallLabel = False


        Logistical = 0

        TopAirStack = 0

        NoHQ = False
        AutoProd = -1
        AILocEvent = -1

        SetPeopleToSlotX = -1

        Dim i As Integer

        ' All five slots are reset: both id arrays to -1 and the quantities to 0.
        For i = 0 To 4
            Research(i) = -1
            VarType(i) = -1
            VarQty(i) = 0
        Next


        If hardcoded = 0 Then 'if true, then it is not from database_struct and has default values assigned.

            Name = "Default Loc Type"
            OverdrawLTNr = 0
            OverdrawSpriteNr = 0

            For i = 0 To 19
                BuildgroundType(i) = False
                PeopleGroup(i) = False
            Next

            For i = 0 To 39
                ItemGroup(i) = False
            Next

            ' MaxProd 1000 and ExtraGraphic -1 are the only non-zero values special to the
            ' hardcoded = 0 path.
            MaxProd = 1000
            ExtraGraphic = -1
        End If

        ' The slot values, AIAfterBuildEvent and the small-graphic fields below are set for both
        ' values of hardcoded.
        SlotType = -1
        SlotValue = -1

        AIAfterBuildEvent = -1


        SmallGraphic = -1 'used to draw smaller structures 16*16
        SmallGraphicSpecialMode = -1
        SmallGraphicSpecialData = -1

    End Sub

    ''' <summary>
    ''' Makes a deep copy by writing Me to a memory stream and reading it back, so the copy shares
    ''' no arrays with the original. The copy is built by the protected constructor, so its arrays
    ''' get the same ReDim and fallback handling as a loaded object.
    ''' </summary>
    Function Clone() As LocationTypeClass
        Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        Dim m As New System.IO.MemoryStream()
        ' Serialize calls GetObjectData, so a field left out there would not reach the copy.
        bf.Serialize(m, Me)
        ' The stream position has to return to 0 after writing, or Deserialize would start reading
        ' at the end of the data.
        m.Position = 0

        ' Deserialize returns Object, and it is converted implicitly to LocationTypeClass on
        ' return.
        Return bf.Deserialize(m)
    End Function

    Sub Kill()

    End Sub

    Public Sub LoadSprites()


    End Sub
End Class
