' Holds one terrain type's settings. Per-sprite file names and handles live in parallel arrays
' indexed 0..BasicSpriteCounter, alongside a 64-slot layer set, two override lists, movement costs
' and defence bonuses. GetObjectData writes names, flags, numbers and arrays under string keys.
' The deserializing constructor reads them back, fills defaults for keys missing from older data,
' and checks every stored count against its array. BitmapStore handles are not serialized, so a
' loaded or cloned instance holds none until LoadSprites registers every file, and Kill later
' releases the same set.
Imports System.Runtime.Serialization

''' <summary>
''' Implements ISerializable, so BinaryFormatter calls GetObjectData to write and the protected
''' New(info, context) to read, instead of copying fields itself; any field that must persist has to
''' be handled in both.
''' </summary>
<System.Serializable()> Public Class LandscapeTypeClass
    Implements ISerializable

    Public Name As String
    ''' <summary>
    ''' Highest valid index in every per-sprite array (BasicSprite*, BasicPic*, PlotLast,
    ''' PlotBeforeRiver, BasicSpriteRandom, OverIsTop, Sideways*); -1 means no sprites, a value
    ''' Kill, LoadSprites and CheckUpperBound all accept.
    ''' </summary>
    Public BasicSpriteCounter As Integer
    ''' <summary>
    ''' Declared with one slot to match BasicSpriteCounter's default of 0, so the hardcoded
    ''' constructor can write index 0 directly.
    ''' </summary>
    Public BasicSpriteFileName(0) As String
    Public BasicSpriteID(0) As Integer

    Public BasicSpriteFileName2(0) As String
    Public BasicSpriteFileName3(0) As String
    Public BasicSpriteID2(0) As Integer
    Public BasicSpriteID3(0) As Integer

    ''' <summary>
    ''' -1 is the value the deserializing constructor uses for every sprite when nothing is stored.
    ''' </summary>
    Public BasicSpriteRandom(0) As Integer
    Public BasicPicFileName(0) As String
    Public BasicPicID(0) As Integer

    Public PlotLast(0) As Boolean
    Public PlotBeforeRiver(0) As Boolean

    Public SheetFileName As String
    Public SheetSpriteID As Integer
    Public UseSheet As Boolean

    Public SidewaysSpriteFileName1(0) As String
    Public SidewaysSPriteID1(0) As Integer
    Public SidewaysSpriteFileName2(0) As String
    Public SidewaysSPriteID2(0) As Integer
    Public SidewaysSpriteFileName3(0) As String
    Public SidewaysSPriteID3(0) As Integer

    Public SpecialLayer As Boolean
    Public SpecialLayer6 As Boolean
    ''' <summary>
    ''' Layer slots 1 to 64 are the ones used by AutoLoadSpecial, LoadSprites, Kill and
    ''' ReloadSpecialSprites; this class's code never touches index 0.
    ''' </summary>
    Public LayerSpriteID(64) As Integer
    Public LayerSpriteFileName(64) As String
    ''' <summary>
    ''' Highest valid index of OverridesType, or -1 when the list is empty; CheckOverride,
    ''' AddOverride and RemoveOverride key off this count rather than the array length.
    ''' </summary>
    Public OverridesCount As Integer
    Public OverridesType(0) As Integer
    Public OverridesZ As Integer

    ''' <summary>
    ''' Second override list, kept by the *2 methods and read from data only when TGame.Data.Version
    ''' is 130 or above.
    ''' </summary>
    Public OverridesCount2 As Integer
    Public OverridesType2(0) As Integer

    ''' <summary>
    ''' Fixed at 100 entries; deserialization pads or trims a stored array back to indices 0..99, so
    ''' callers can index it without a length check.
    ''' </summary>
    Public MoveCost(99) As Integer
   
    Public BuildGround As Integer
    Public IsSea As Boolean

    ''' <summary>
    ''' Same fixed 0..99 range as MoveCost, restored the same way on load.
    ''' </summary>
    Public DefBonus(99) As Single
    Public DefBonusMax(99) As Single
    Public CanBuildRoad As Boolean

    Public CanParadrop As Boolean
    Public CanAmph As Boolean
    Public RoadCostModifier As Single
    Public OverIsTop(0) As Boolean
    Public HidePts As Integer
    Public PreHexPicFileName As String
    Public PreHexPicID As Integer
    ''' <summary>
    ''' GetObjectData does not write this, so a deserialized or cloned instance starts with Nothing
    ''' here.
    ''' </summary>
    Public TempHexBitmap As System.Drawing.Bitmap

    Public PreHexTextureFileName As String
    Public PreHexTextureID As Integer
    Public UsePreHexTexture As Boolean
    Public UsePreHexBorderTexture As Boolean
    Public UsePreHexTextureAndRegularPreHex As Boolean
    Public usePreHexBorderOwnZ As Boolean

    Public SheetTextureFileName As String
    Public SheetTextureID As Integer
    Public useSheetTexture As Boolean

    Public AIBlock As Integer
    Public Red As Integer
    Public Blue As Integer
    Public Green As Integer
    Public Interior As Boolean
    Public ExtraExterior As Integer
    Public ExtraExteriorSame As Boolean
    Public BlackedOut As Boolean
    Public PreHexBorder As Integer

    Public Description As String
    Public DontShowInList As Boolean
    Public NavyOverride As Integer
    Public AirOverride As Integer
    Public Transparent As Boolean
    Public TempDefenseBonus As Integer

    Public NoPortReq As Boolean

    Public Obstruction As Integer
    Public FuzzyOwnerAssured As Boolean

    ''' <summary>
    ''' GetObjectData does not persist the NewGfx values; both constructors set them to -1, the
    ''' deserializing one only on its Version 130 or above path.
    ''' </summary>
    Public NewGfxSkyEventPic As Integer
    Public NewGfxSkyX As Integer
    Public NewGfxSkyY As Integer
    Public NewGfxBackgroundEventPic As Integer
    Public NewGfxBackgroundX As Integer
    Public NewGfxBackgroundY As Integer
    Public NewGfxForegroundEventPic As Integer
    Public NewGfxForegroundX As Integer
    Public NewGfxForegroundY As Integer

    Public NewGfxWeatherBackgroundEventPic As Integer
    Public NewGfxWeatherBackgroundX As Integer
    Public NewGfxWeatherBackgroundY As Integer

    Public NewGfxWeatherForegroundEventPic As Integer
    Public NewGfxWeatherForegroundX As Integer
    Public NewGfxWeatherForegroundY As Integer

    Public fwBlocked As Integer

    Public useRoadClear As Boolean

    ''' <summary>
    ''' Starts at -1 and is set back to -1 by both constructors whenever no stored value is
    ''' available.
    ''' </summary>
    Public interConnectRoadType As Integer = -1
    ''' <summary>
    ''' Makes a deep copy by round-tripping through BinaryFormatter in memory, so the copy passes
    ''' through GetObjectData and the deserializing constructor. Fields GetObjectData skips do not
    ''' carry over: every sprite ID, TempHexBitmap, TempDefenseBonus and the NewGfx values. Because
    ''' that constructor consults TGame.Data.Version, a copy made while it is below 130 gets the
    ''' older-data defaults for many fields.
    ''' </summary>
    Public Function Clone() As LandscapeTypeClass
        Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        Dim st As New System.IO.MemoryStream()

        bf.Serialize(st, Me)

        ' Rewind so Deserialize reads from the start of what Serialize just wrote.
        st.Position = 0

        Return CType(bf.Deserialize(st), LandscapeTypeClass)
    End Function

    ''' <summary>
    ''' Writes every persisted field under a string key. The deserializing constructor reads the
    ''' same keys, so renaming a key means changing both places. The key spelling is what the reader
    ''' matches, not the field name: usePreHexBorderOwnZ is stored as "UsePreHexBorderOwnZ".
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("BasicSpriteCounter", BasicSpriteCounter)
        info.AddValue("BasicSpriteFileName", BasicSpriteFileName)
        info.AddValue("BasicSpriteFileName2", BasicSpriteFileName2)
        info.AddValue("BasicSpriteFileName3", BasicSpriteFileName3)
        info.AddValue("BasicPicFileName", BasicPicFileName)
        info.AddValue("SpecialLayer", SpecialLayer)
        info.AddValue("SpecialLayer6", SpecialLayer6)
        info.AddValue("LayerSpriteFileName", LayerSpriteFileName)
        info.AddValue("OverridesCount", OverridesCount)
        info.AddValue("OverridesZ", OverridesZ)
        info.AddValue("OverridesType", OverridesType)
        info.AddValue("OverridesCount2", OverridesCount2)
        info.AddValue("OverridesType2", OverridesType2)
        info.AddValue("MoveCost", MoveCost)
        info.AddValue("BuildGround", BuildGround)
        info.AddValue("PlotLast", PlotLast)
        info.AddValue("IsSea", IsSea)
        info.AddValue("DefBonus", DefBonus)
        info.AddValue("DefBonusMax", DefBonusMax)
        info.AddValue("CanBuildRoad", CanBuildRoad)
        info.AddValue("HidePts", HidePts)
        info.AddValue("RoadCostModifier", RoadCostModifier)
        info.AddValue("PreHexPicFileName", PreHexPicFileName)
        info.AddValue("AIBlock", AIBlock)
        info.AddValue("CanParadrop", CanParadrop)
        info.AddValue("BasicSpriteRandom", BasicSpriteRandom)
        info.AddValue("CanAmph", CanAmph)
        info.AddValue("Red", Red)
        info.AddValue("Blue", Blue)
        info.AddValue("Green", Green)
        info.AddValue("Interior", Interior)
        info.AddValue("ExtraExterior", ExtraExterior)
        info.AddValue("ExtraExteriorSame", ExtraExteriorSame)
        info.AddValue("BlackedOut", BlackedOut)
        info.AddValue("PreHexBorder", PreHexBorder)
        info.AddValue("SidewaysSpriteFileName1", SidewaysSpriteFileName1)
        info.AddValue("SidewaysSpriteFileName2", SidewaysSpriteFileName2)
        info.AddValue("SidewaysSpriteFileName3", SidewaysSpriteFileName3)
        info.AddValue("Description", Description)
        info.AddValue("OverIsTop", OverIsTop)
        info.AddValue("DontShowInList", DontShowInList)
        info.AddValue("NavyOverride", NavyOverride)
        info.AddValue("AirOverride", AirOverride)
        info.AddValue("SheetFileName", SheetFileName)
        info.AddValue("UseSheet", UseSheet)
        info.AddValue("Transparent", Transparent)
        info.AddValue("NoPortReq", NoPortReq)
        info.AddValue("PlotBeforeRiver", PlotBeforeRiver)
        info.AddValue("PreHexTextureFileName", PreHexTextureFileName)
        info.AddValue("UsePreHexTexture", UsePreHexTexture)
        info.AddValue("UsePreHexBorderTexture", UsePreHexBorderTexture)
        info.AddValue("UsePreHexBorderOwnZ", usePreHexBorderOwnZ)
        info.AddValue("UsePreHexTextureAndRegularPreHex", UsePreHexTextureAndRegularPreHex)
        info.AddValue("SheetTextureFileName", SheetTextureFileName)
        info.AddValue("useSheetTexture", useSheetTexture)

        info.AddValue("Obstruction", Obstruction)
        info.AddValue("FuzzyOwnerAssured", FuzzyOwnerAssured)

        info.AddValue("fwBlocked", fwBlocked)

        info.AddValue("useRoadClear", useRoadClear)

        info.AddValue("interConnectRoadType", interConnectRoadType)

    End Sub

    ''' <summary>
    ''' Reads keys in a fixed order, starting with the sprite count, because it sizes every
    ''' per-sprite array and sets the bounds CheckUpperBound enforces. Keys read without a Try throw
    ''' SerializationException if absent and abort loading. Keys older data may lack are wrapped in
    ''' Try blocks that fall back to defaults.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")

        BasicSpriteCounter = info.GetInt32("BasicSpriteCounter")
        ' The primary file-name array is taken as stored and must reach index BasicSpriteCounter,
        ' otherwise CheckUpperBound aborts deserialization.
        BasicSpriteFileName = CType(info.GetValue("BasicSpriteFileName", BasicSpriteFileName.GetType), String())
        CheckUpperBound(BasicSpriteFileName, BasicSpriteCounter)
        ' Pre-sizes the remaining per-sprite arrays. The ID arrays get one zeroed slot per sprite
        ' for LoadSprites, and arrays whose stored value turns out missing can be filled in place
        ' below. PlotLast, BasicSpriteFileName2 and BasicPicFileName are then replaced wholesale
        ' by the stored arrays, whose lengths are checked further down.
        ReDim BasicSpriteFileName2(BasicSpriteCounter)
        ReDim BasicPicFileName(BasicSpriteCounter)
        ReDim BasicSpriteID(BasicSpriteCounter)
        ReDim BasicSpriteID2(BasicSpriteCounter)
        ReDim BasicSpriteID3(BasicSpriteCounter)

        ReDim BasicPicID(BasicSpriteCounter)
        ReDim PlotLast(BasicSpriteCounter)
        ReDim BasicSpriteRandom(BasicSpriteCounter)

        PlotLast = CType(info.GetValue("PlotLast", PlotLast.GetType), Boolean())

        BasicSpriteFileName2 = CType(info.GetValue("BasicSpriteFileName2", BasicSpriteFileName2.GetType), String())

        BasicPicFileName = CType(info.GetValue("BasicPicFileName", BasicPicFileName.GetType), String())

        ' Sized here because the Version below 130 path never reads this array, and both fallback
        ' loops below write into it slot by slot.
        ReDim BasicSpriteFileName3(BasicSpriteCounter)

        ' With TGame.Data.Version below 130, later keys are not read. Every sprite gets
        ' BasicSpriteRandom -1, OverIsTop False and the transparent placeholder as its third file.
        ' Example: with BasicSpriteCounter 2 the loop fills indices 0, 1 and 2; with -1 it fills
        ' nothing.
        If TGame.Data.Version < 130 Then
            ReDim OverIsTop(BasicSpriteCounter)
            For i As Integer = 0 To BasicSpriteCounter
                BasicSpriteRandom(i) = -1
                OverIsTop(i) = False

                BasicSpriteFileName3(i) = "systemgraphics/trans.bmp"
            Next

            SpecialLayer6 = False
        Else

            ' Each optional per-sprite array is read in its own Try, so one missing key does not
            ' discard the others; the Catch loops rely on the ReDim calls having sized the array
            ' first.
            Try
                BasicSpriteFileName3 = CType(info.GetValue("BasicSpriteFileName3", BasicSpriteFileName3.GetType), String())
            Catch
                For i As Integer = 0 To BasicSpriteCounter
                    BasicSpriteFileName3(i) = "systemgraphics/trans.bmp"
                Next
            End Try

            ReDim OverIsTop(BasicSpriteCounter)

            Try
                OverIsTop = CType(info.GetValue("OverIsTop", OverIsTop.GetType), Boolean())

            Catch
                For i As Integer = 0 To BasicSpriteCounter
                    OverIsTop(i) = False
                Next
            End Try


            Try
                BasicSpriteRandom = CType(info.GetValue("BasicSpriteRandom", BasicSpriteRandom.GetType), Integer())
            Catch ex As Exception
                For i As Integer = 0 To BasicSpriteCounter
                    BasicSpriteRandom(i) = -1
                Next
            End Try

            Try
                SpecialLayer6 = info.GetBoolean("SpecialLayer6")
            Catch
                SpecialLayer6 = False
            End Try

        End If


        ' Validates every per-sprite array against the count, whichever branch supplied it.
        ' Example: BasicSpriteCounter 3 with a stored PlotLast of length 3 (upper bound 2) throws,
        ' while a longer array passes unchanged.
        CheckUpperBound(BasicSpriteFileName2, BasicSpriteCounter)
        CheckUpperBound(BasicSpriteFileName3, BasicSpriteCounter)
        CheckUpperBound(BasicPicFileName, BasicSpriteCounter)
        CheckUpperBound(PlotLast, BasicSpriteCounter)
        CheckUpperBound(OverIsTop, BasicSpriteCounter)
        CheckUpperBound(BasicSpriteRandom, BasicSpriteCounter)

        SpecialLayer = info.GetBoolean("SpecialLayer")
        ' ReDim Preserve forces 65 slots so indices 1..64 are valid: a shorter stored array is
        ' padded with Nothing and a longer one is cut at 64.
        LayerSpriteFileName = CType(info.GetValue("LayerSpriteFileName", LayerSpriteFileName.GetType), String())
        ReDim Preserve LayerSpriteFileName(64)
        OverridesCount = info.GetInt32("OverridesCount")
        OverridesZ = info.GetInt32("OverridesZ")


        ' The stored array is read only when the count says the list is non-empty; otherwise a
        ' single unused slot is kept, which CheckOverride never reads while the count is -1.
        If (OverridesCount > -1) Then
            OverridesType = CType(info.GetValue("OverridesType", OverridesType.GetType), Integer())
            CheckUpperBound(OverridesType, OverridesCount)

        Else
            ReDim OverridesType(0)
        End If

        ' Data below Version 130 has no second override list, so it starts empty.
        If TGame.Data.Version < 130 Then
            OverridesCount2 = -1
            ReDim OverridesType2(0)

        Else

            ' Count and array share one Try, so any failure, including a CheckUpperBound mismatch,
            ' is caught here. Both are then reset to the empty state together instead of aborting
            ' the load.
            Try
                OverridesCount2 = info.GetInt32("OverridesCount2")

                If (OverridesCount2 > -1) Then
                    OverridesType2 = CType(info.GetValue("OverridesType2", OverridesType2.GetType), Integer())
                    CheckUpperBound(OverridesType2, OverridesCount2)

                Else
                    ReDim OverridesType2(0)
                End If
            Catch
                ReDim OverridesType2(0)
                OverridesCount2 = -1
            End Try

        End If

        ' Padded or trimmed to indices 0..99, like DefBonus and DefBonusMax below.
        MoveCost = CType(info.GetValue("MoveCost", MoveCost.GetType), Integer())
        ReDim Preserve MoveCost(99)

        BuildGround = info.GetInt32("BuildGround")
        IsSea = info.GetBoolean("IsSea")

        DefBonus = CType(info.GetValue("DefBonus", DefBonus.GetType), Single())
        DefBonusMax = CType(info.GetValue("DefBonusMax", DefBonusMax.GetType), Single())
        ReDim Preserve DefBonus(99)
        ReDim Preserve DefBonusMax(99)

        ' Written as a Boolean but read through GetInt32: the formatter converts True to 1 and
        ' False to 0, and CType turns any non-zero back into True. FuzzyOwnerAssured uses the same
        ' round trip.
        CanBuildRoad = CType(info.GetInt32("CanBuildRoad"), Boolean)

        HidePts = info.GetInt32("HidePts")
        RoadCostModifier = CType(info.GetSingle("RoadCostModifier"), Single)

        PreHexPicFileName = info.GetString("PreHexPicFileName")
        AIBlock = info.GetInt32("AIBlock")
        CanParadrop = info.GetBoolean("CanParadrop")

        ' A missing CanAmph defaults to True, unlike most optional flags here, which default to
        ' False.
        Try
            CanAmph = info.GetBoolean("CanAmph")
        Catch ex As Exception
            CanAmph = True
        End Try

        ' The three colour values share one Try, so if any is missing all become -1 together,
        ' including values already read before the failure.
        Try
            Red = info.GetInt32("Red")
            Green = info.GetInt32("Green")
            Blue = info.GetInt32("Blue")

        Catch ex As Exception
            Red = -1
            Green = -1
            Blue = -1

        End Try

        ' Obstruction and FuzzyOwnerAssured are read only when TGame.Data.Product is 6 or higher;
        ' otherwise they get 0 and False without looking at the stream.
        If (TGame.Data.Product >= 6) Then
            Try
                Obstruction = info.GetInt32("Obstruction")
            Catch ex As Exception
                Obstruction = 0
            End Try

            Try
                FuzzyOwnerAssured = CType(info.GetInt32("FuzzyOwnerAssured"), Boolean)
            Catch
                FuzzyOwnerAssured = False

            End Try

        Else
            Obstruction = 0

            FuzzyOwnerAssured = False

        End If


        ' Data below Version 130 carries none of these keys, so everything is set to defaults. The
        ' sideways arrays get one placeholder file per sprite so LoadSprites has a name for every
        ' index. useRoadClear and interConnectRoadType keep their field defaults.
        If TGame.Data.Version < 130 Then
            DontShowInList = False
            NavyOverride = -1
            AirOverride = -1
            Description = ""

            ReDim SidewaysSpriteFileName1(BasicSpriteCounter)
            ReDim SidewaysSpriteFileName2(BasicSpriteCounter)
            ReDim SidewaysSpriteFileName3(BasicSpriteCounter)

            ReDim SidewaysSPriteID1(BasicSpriteCounter)
            ReDim SidewaysSPriteID2(BasicSpriteCounter)
            ReDim SidewaysSPriteID3(BasicSpriteCounter)

            For i As Integer = 0 To BasicSpriteCounter
                SidewaysSpriteFileName1(i) = "systemgraphics/trans.bmp"
                SidewaysSpriteFileName2(i) = "systemgraphics/trans.bmp"
                SidewaysSpriteFileName3(i) = "systemgraphics/trans.bmp"
            Next

            PreHexBorder = -1
            BlackedOut = False
            ExtraExteriorSame = False
            Interior = False
            SheetFileName = "systemgraphics/trans.bmp"
            UseSheet = False
            Transparent = False

            fwBlocked = 0

        Else

            Try
                Interior = info.GetBoolean("Interior")
            Catch
                Interior = False
            End Try

            'PlotBeforeRiver

            Try
                ' When the stored array is missing, an all-False array sized to the sprite count
                ' is used; a negative count still gets one slot.
                PlotBeforeRiver = CType(info.GetValue("PlotBeforeRiver", PlotBeforeRiver.GetType), Boolean())

            Catch
                If BasicSpriteCounter >= 0 Then
                    ReDim PlotBeforeRiver(BasicSpriteCounter)
                Else
                    ReDim PlotBeforeRiver(0)
                End If

            End Try

            Try
                ExtraExterior = info.GetInt32("ExtraExterior")
            Catch
                ExtraExterior = -1
            End Try

            Try
                ExtraExteriorSame = info.GetBoolean("ExtraExteriorSame")
            Catch
                ExtraExteriorSame = False
            End Try

            Try
                BlackedOut = info.GetBoolean("BlackedOut")
            Catch
                BlackedOut = False
            End Try

            Try
                PreHexBorder = info.GetInt32("PreHexBorder")
            Catch
                PreHexBorder = -1
            End Try


            ' Sized up front so the copy and placeholder fallbacks below can write by index.
            ReDim SidewaysSpriteFileName1(BasicSpriteCounter)
            ReDim SidewaysSpriteFileName2(BasicSpriteCounter)
            ReDim SidewaysSpriteFileName3(BasicSpriteCounter)

            ReDim SidewaysSPriteID1(BasicSpriteCounter)
            ReDim SidewaysSPriteID2(BasicSpriteCounter)
            ReDim SidewaysSPriteID3(BasicSpriteCounter)

            ' Three fallbacks in turn: stored arrays, then one string per key copied into every
            ' sprite slot, then the transparent placeholder everywhere. All three keys share each
            ' Try, so one failure moves all three to the next fallback. Example:
            ' BasicSpriteCounter 2 with single stored strings copies slot 0 into slots 1 and 2.
            Try
                SidewaysSpriteFileName1 = CType(info.GetValue("SidewaysSpriteFileName1", SidewaysSpriteFileName1.GetType), String())
                SidewaysSpriteFileName2 = CType(info.GetValue("SidewaysSpriteFileName2", SidewaysSpriteFileName1.GetType), String())
                SidewaysSpriteFileName3 = CType(info.GetValue("SidewaysSpriteFileName3", SidewaysSpriteFileName1.GetType), String())

            Catch
                Try
                    SidewaysSpriteFileName1(0) = info.GetString("SidewaysSpriteFileName1")
                    SidewaysSpriteFileName2(0) = info.GetString("SidewaysSpriteFileName2")
                    SidewaysSpriteFileName3(0) = info.GetString("SidewaysSpriteFileName3")

                    For i As Integer = 1 To BasicSpriteCounter
                        SidewaysSpriteFileName1(i) = SidewaysSpriteFileName1(0)
                        SidewaysSpriteFileName2(i) = SidewaysSpriteFileName2(0)
                        SidewaysSpriteFileName3(i) = SidewaysSpriteFileName3(0)

                    Next
                Catch
                    For i As Integer = 0 To BasicSpriteCounter
                        SidewaysSpriteFileName1(i) = "systemgraphics/trans.bmp"
                        SidewaysSpriteFileName2(i) = "systemgraphics/trans.bmp"
                        SidewaysSpriteFileName3(i) = "systemgraphics/trans.bmp"
                    Next
                End Try

            End Try

            ' Checked after whichever fallback ran; a stored array shorter than the sprite count
            ' aborts deserialization here.
            CheckUpperBound(SidewaysSpriteFileName1, BasicSpriteCounter)
            CheckUpperBound(SidewaysSpriteFileName2, BasicSpriteCounter)
            CheckUpperBound(SidewaysSpriteFileName3, BasicSpriteCounter)

            Try
                SheetFileName = info.GetString("SheetFileName")
                UseSheet = info.GetBoolean("UseSheet")
            Catch ex As Exception
                SheetFileName = "systemgraphics/trans.bmp"
                UseSheet = False
            End Try

            Try
                Description = info.GetString("Description")
            Catch
                Description = ""
            End Try

            Try
                DontShowInList = info.GetBoolean("DontShowInList")
            Catch
                DontShowInList = False
            End Try

            Try
                NavyOverride = info.GetInt32("NavyOverride")
                AirOverride = info.GetInt32("AirOverride")
            Catch
                NavyOverride = -1
                AirOverride = -1
            End Try

            Try
                Transparent = info.GetBoolean("Transparent")
            Catch ex As Exception
                Transparent = False
            End Try

            Try
                NoPortReq = info.GetBoolean("NoPortReq")
            Catch ex As Exception
                NoPortReq = False
            End Try

            ' PreHexTextureID is set to -1 only on this fallback path; when the keys are present
            ' it stays 0 until LoadSprites assigns a handle. The sheet texture block below behaves
            ' the same way.
            Try
                PreHexTextureFileName = info.GetString("PreHexTextureFileName")
                UsePreHexTexture = info.GetBoolean("UsePreHexTexture")
            Catch ex As Exception
                PreHexTextureFileName = "systemgraphics/trans.bmp"
                PreHexTextureID = -1
                UsePreHexTexture = False
            End Try

            Try
                SheetTextureFileName = info.GetString("SheetTextureFileName")
                useSheetTexture = info.GetBoolean("useSheetTexture")

            Catch ex As Exception
                SheetTextureFileName = "systemgraphics/trans.bmp"
                useSheetTexture = False
                SheetTextureID = -1
            End Try


            Try
                UsePreHexBorderTexture = info.GetBoolean("UsePreHexBorderTexture")

            Catch
                UsePreHexBorderTexture = False

            End Try

            Try
                usePreHexBorderOwnZ = info.GetBoolean("UsePreHexBorderOwnZ")

            Catch
                usePreHexBorderOwnZ = False

            End Try


            Try
                UsePreHexTextureAndRegularPreHex = info.GetBoolean("UsePreHexTextureAndRegularPreHex")

            Catch
                UsePreHexTextureAndRegularPreHex = False

            End Try

            ' GetObjectData never writes these, so on this path they are always reset to -1 rather
            ' than read.
            NewGfxSkyEventPic = -1
            NewGfxSkyX = -1
            NewGfxSkyY = -1

            NewGfxBackgroundEventPic = -1
            NewGfxBackgroundX = -1
            NewGfxBackgroundY = -1

            NewGfxForegroundEventPic = -1
            NewGfxForegroundX = -1
            NewGfxForegroundY = -1


            NewGfxWeatherBackgroundEventPic = -1
            NewGfxWeatherBackgroundX = -1
            NewGfxWeatherBackgroundY = -1

            NewGfxWeatherForegroundEventPic = -1
            NewGfxWeatherForegroundX = -1
            NewGfxWeatherForegroundY = -1


            Try
                fwBlocked = info.GetInt32("fwBlocked")
            Catch
                fwBlocked = 0
            End Try

            Try
                useRoadClear = info.GetBoolean("useRoadClear")
            Catch ex As Exception
                useRoadClear = False
            End Try

            Try
                interConnectRoadType = info.GetInt32("interConnectRoadType")
            Catch ex As Exception
                interConnectRoadType = -1
            End Try


        End If


    End Sub

    ''' <summary>
    ''' Throws SerializationException when a stored count cannot index its array: any count below
    ''' -1, or a count of 0 or more with a missing array or one whose upper bound is smaller. A
    ''' count of -1 accepts any array, even Nothing, and longer arrays pass. Example: upper 2 with a
    ''' 2-element array (upper bound 1) throws.
    ''' </summary>
    Private Shared Sub CheckUpperBound(ByVal values As Array, ByVal upper As Integer)
        If upper < -1 OrElse (upper > -1 AndAlso (values Is Nothing OrElse values.GetUpperBound(0) < upper)) Then
            Throw New SerializationException("Stored count does not match the stored array.")
        End If
    End Sub

    ''' <summary>
    ''' Scans OverridesType(0..OverridesCount) for lt; the loop runs to the end, and anz only
    ''' records a hit. Example: types {3, 8} with count 1 returns True for 8 and False for 5. A
    ''' count of -1 returns False without touching the array.
    ''' </summary>
    Function CheckOverride(ByVal lt As Integer) As Boolean
        If (OverridesCount > -1) Then
            Dim i As Integer
            Dim anz As Integer = 0
            For i = 0 To OverridesCount
                If OverridesType(i) = lt Then anz = 1
            Next i

            If (anz = 1) Then
                Return True
            Else
                Return False
            End If


        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same scan over the second list, OverridesType2 bounded by OverridesCount2.
    ''' </summary>
    Function CheckOverride2(ByVal lt As Integer) As Boolean
        If (OverridesCount2 > -1) Then
            Dim i As Integer
            Dim anz As Integer = 0
            For i = 0 To OverridesCount2
                If OverridesType2(i) = lt Then anz = 1
            Next i

            If (anz = 1) Then
                Return True
            Else
                Return False
            End If


        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Appends lt without checking for duplicates. A count below -1 is first clamped to -1, so the
    ''' first entry lands at index 0, and ReDim Preserve grows the array to exactly count+1 slots.
    ''' Example: count -1 becomes 0 and lt is stored at OverridesType(0).
    ''' </summary>
    Sub AddOverride(ByVal lt As Integer)
        If OverridesCount < -1 Then OverridesCount = -1

        OverridesCount += 1
        ReDim Preserve OverridesType(OverridesCount)

        OverridesType(OverridesCount) = lt
    End Sub

    ''' <summary>
    ''' Removes the entry at index nr by shifting later entries down one place, then shrinks the
    ''' array to the new count. Example: {4, 7, 9} with count 2 and nr 0 becomes {7, 9} with count
    ''' 1. With nr equal to OverridesCount no shift happens and the last entry is dropped. At count
    ''' -1 the array keeps its slot, which CheckOverride ignores.
    ''' </summary>
    Sub RemoveOverride(ByVal nr As Integer)
        Dim i As Integer
        If nr < OverridesCount Then
            For i = nr To OverridesCount - 1
                OverridesType(i) = OverridesType(i + 1)
            Next i

        End If

        OverridesCount -= 1
        If OverridesCount > -1 Then
            ReDim Preserve OverridesType(OverridesCount)
        End If
    End Sub

    ''' <summary>
    ''' Same append logic for OverridesType2 and OverridesCount2.
    ''' </summary>
    Sub AddOverride2(ByVal lt As Integer)
        If OverridesCount2 < -1 Then OverridesCount2 = -1

        OverridesCount2 += 1
        ReDim Preserve OverridesType2(OverridesCount2)

        OverridesType2(OverridesCount2) = lt
    End Sub

    ''' <summary>
    ''' Same removal logic for OverridesType2 and OverridesCount2.
    ''' </summary>
    Sub RemoveOverride2(ByVal nr As Integer)
        Dim i As Integer
        If nr < OverridesCount2 Then
            For i = nr To OverridesCount2 - 1
                OverridesType2(i) = OverridesType2(i + 1)
            Next i

        End If

        OverridesCount2 -= 1
        If OverridesCount2 > -1 Then
            ReDim Preserve OverridesType2(OverridesCount2)
        End If
    End Sub


    ''' <summary>
    ''' Builds a type in code rather than from a stream. hardcoded 0 gives a land template; 1 gives
    ''' a sea template with a special layer and one override, type 0. Any other value gets only the
    ''' shared defaults, leaving BasicSpriteCounter 0 and a single slot whose main file names are
    ''' Nothing.
    ''' </summary>
    Sub New(ByVal hardcoded As Integer)
        fwBlocked = 0

        ExtraExterior = -1

        interConnectRoadType = -1
        useRoadClear = False
        ExtraExteriorSame = False
        OverridesCount2 = -1
        FuzzyOwnerAssured = False
        NavyOverride = -1
        AirOverride = -1
        PreHexBorder = -1

        SidewaysSpriteFileName1(0) = "systemgraphics/trans.bmp"
        SidewaysSpriteFileName2(0) = "systemgraphics/trans.bmp"
        SidewaysSpriteFileName3(0) = "systemgraphics/trans.bmp"

        Dim i As Integer

        If hardcoded = 0 Then
            SidewaysSpriteFileName1(0) = "systemgraphics/trans.bmp"
            SidewaysSpriteFileName2(0) = "systemgraphics/trans.bmp"
            SidewaysSpriteFileName3(0) = "systemgraphics/trans.bmp"
            Name = "Default Land"
            BasicSpriteCounter = 0
            BasicSpriteFileName(0) = "systemgraphics/trans.bmp"
            BasicSpriteFileName2(0) = "systemgraphics/trans.bmp"
            BasicSpriteFileName3(0) = "systemgraphics/trans.bmp"
            BasicPicFileName(0) = "systemgraphics/trans.bmp"
            PreHexPicFileName = "systemgraphics/blackhex.bmp"
            BasicSpriteRandom(0) = -1
            BasicSpriteID(0) = 0
            SpecialLayer = False
            ' Only MoveCost indices 0..19 get the template cost; 20..99 stay 0, and DefBonus stays
            ' all zero.
            For i = 0 To 19
                MoveCost(i) = 9999
            Next i

            CanParadrop = True

        End If

        If hardcoded = 1 Then
            Name = "Sea"
            CanParadrop = True
            BasicSpriteCounter = 0
            BasicSpriteFileName(0) = "systemgraphics/trans.bmp"
            BasicSpriteFileName2(0) = "systemgraphics/trans.bmp"
            BasicSpriteFileName3(0) = "systemgraphics/trans.bmp"
            BasicPicFileName(0) = "systemgraphics/trans.bmp"
            PreHexPicFileName = "systemgraphics/whitehex.bmp"
            BasicSpriteRandom(0) = -1
            BasicSpriteID(0) = 0
            SpecialLayer = True
            ' Every layer slot 1..64 gets the placeholder, so LoadSprites has a file for each
            ' while SpecialLayer is True.
            For i = 1 To 64
                LayerSpriteFileName(i) = "systemgraphics/trans.bmp"
            Next i
            ' One override entry of type 0, so CheckOverride(0) returns True for this type.
            OverridesCount = 0
            OverridesType(0) = 0
            NavyOverride = -1
            AirOverride = -1
            OverridesZ = 100
            RoadCostModifier = 1.0F
            For i = 0 To 19
                MoveCost(i) = 999
            Next i

        End If

        ' These defaults follow both branches, so they apply to every value of hardcoded.
        SheetFileName = "systemgraphics/trans.bmp"
        UseSheet = False
        NoPortReq = False

        PreHexTextureFileName = "systemgraphics/trans.bmp"
        PreHexTextureID = -1
        UsePreHexTexture = False
        UsePreHexBorderTexture = False
        usePreHexBorderOwnZ = False
        useSheetTexture = False
        SheetTextureID = -1
        SheetTextureFileName = "systemgraphics/trans.bmp"

        NewGfxSkyEventPic = -1
        NewGfxSkyX = -1
        NewGfxSkyY = -1

        NewGfxBackgroundEventPic = -1
        NewGfxBackgroundX = -1
        NewGfxBackgroundY = -1

        NewGfxForegroundEventPic = -1
        NewGfxForegroundX = -1
        NewGfxForegroundY = -1


        NewGfxWeatherBackgroundEventPic = -1
        NewGfxWeatherBackgroundX = -1
        NewGfxWeatherBackgroundY = -1

        NewGfxWeatherForegroundEventPic = -1
        NewGfxWeatherForegroundX = -1
        NewGfxWeatherForegroundY = -1


    End Sub

    ''' <summary>
    ''' Fills layer slots 1..64 with dirstring + "/" + a code + extstring, then loads them. The
    ''' codes run a1, b1-b6, c1-c15, d1-d20, e1-e15, f1-f6 and g1, exactly 64 names; slot 0 is left
    ''' as is. Example: dirstring "t" and extstring ".png" give slot 8 "t/c1.png" and slot 64
    ''' "t/g1.png".
    ''' </summary>
    Sub AutoLoadSpecial(ByVal dirstring As String, ByVal extstring As String)

        LayerSpriteFileName(1) = dirstring + "/a1" + extstring
        LayerSpriteFileName(2) = dirstring + "/b1" + extstring
        LayerSpriteFileName(3) = dirstring + "/b2" + extstring
        LayerSpriteFileName(4) = dirstring + "/b3" + extstring
        LayerSpriteFileName(5) = dirstring + "/b4" + extstring
        LayerSpriteFileName(6) = dirstring + "/b5" + extstring
        LayerSpriteFileName(7) = dirstring + "/b6" + extstring
        LayerSpriteFileName(8) = dirstring + "/c1" + extstring
        LayerSpriteFileName(9) = dirstring + "/c2" + extstring
        LayerSpriteFileName(10) = dirstring + "/c3" + extstring
        LayerSpriteFileName(11) = dirstring + "/c4" + extstring
        LayerSpriteFileName(12) = dirstring + "/c5" + extstring
        LayerSpriteFileName(13) = dirstring + "/c6" + extstring
        LayerSpriteFileName(14) = dirstring + "/c7" + extstring
        LayerSpriteFileName(15) = dirstring + "/c8" + extstring
        LayerSpriteFileName(16) = dirstring + "/c9" + extstring
        LayerSpriteFileName(17) = dirstring + "/c10" + extstring
        LayerSpriteFileName(18) = dirstring + "/c11" + extstring
        LayerSpriteFileName(19) = dirstring + "/c12" + extstring
        LayerSpriteFileName(20) = dirstring + "/c13" + extstring
        LayerSpriteFileName(21) = dirstring + "/c14" + extstring
        LayerSpriteFileName(22) = dirstring + "/c15" + extstring

        LayerSpriteFileName(23) = dirstring + "/d1" + extstring
        LayerSpriteFileName(24) = dirstring + "/d2" + extstring
        LayerSpriteFileName(25) = dirstring + "/d3" + extstring
        LayerSpriteFileName(26) = dirstring + "/d4" + extstring
        LayerSpriteFileName(27) = dirstring + "/d5" + extstring
        LayerSpriteFileName(28) = dirstring + "/d6" + extstring
        LayerSpriteFileName(29) = dirstring + "/d7" + extstring
        LayerSpriteFileName(30) = dirstring + "/d8" + extstring
        LayerSpriteFileName(31) = dirstring + "/d9" + extstring
        LayerSpriteFileName(32) = dirstring + "/d10" + extstring
        LayerSpriteFileName(33) = dirstring + "/d11" + extstring
        LayerSpriteFileName(34) = dirstring + "/d12" + extstring
        LayerSpriteFileName(35) = dirstring + "/d13" + extstring
        LayerSpriteFileName(36) = dirstring + "/d14" + extstring
        LayerSpriteFileName(37) = dirstring + "/d15" + extstring
        LayerSpriteFileName(38) = dirstring + "/d16" + extstring
        LayerSpriteFileName(39) = dirstring + "/d17" + extstring
        LayerSpriteFileName(40) = dirstring + "/d18" + extstring
        LayerSpriteFileName(41) = dirstring + "/d19" + extstring
        LayerSpriteFileName(42) = dirstring + "/d20" + extstring

        LayerSpriteFileName(43) = dirstring + "/e1" + extstring
        LayerSpriteFileName(44) = dirstring + "/e2" + extstring
        LayerSpriteFileName(45) = dirstring + "/e3" + extstring
        LayerSpriteFileName(46) = dirstring + "/e4" + extstring
        LayerSpriteFileName(47) = dirstring + "/e5" + extstring
        LayerSpriteFileName(48) = dirstring + "/e6" + extstring
        LayerSpriteFileName(49) = dirstring + "/e7" + extstring
        LayerSpriteFileName(50) = dirstring + "/e8" + extstring
        LayerSpriteFileName(51) = dirstring + "/e9" + extstring
        LayerSpriteFileName(52) = dirstring + "/e10" + extstring
        LayerSpriteFileName(53) = dirstring + "/e11" + extstring
        LayerSpriteFileName(54) = dirstring + "/e12" + extstring
        LayerSpriteFileName(55) = dirstring + "/e13" + extstring
        LayerSpriteFileName(56) = dirstring + "/e14" + extstring
        LayerSpriteFileName(57) = dirstring + "/e15" + extstring

        LayerSpriteFileName(58) = dirstring + "/f1" + extstring
        LayerSpriteFileName(59) = dirstring + "/f2" + extstring
        LayerSpriteFileName(60) = dirstring + "/f3" + extstring
        LayerSpriteFileName(61) = dirstring + "/f4" + extstring
        LayerSpriteFileName(62) = dirstring + "/f5" + extstring
        LayerSpriteFileName(63) = dirstring + "/f6" + extstring

        LayerSpriteFileName(64) = dirstring + "/g1" + extstring

        ' Slots that already hold a handle are reloaded and the rest are added, so this works both
        ' before and after LoadSprites.
        ReloadSpecialSprites()
    End Sub

    ''' <summary>
    ''' Passes each handle LoadSprites assigns to BitmapStore.RemoveBitmapNr under the same
    ''' conditions. Per-sprite IDs are released for 0..BasicSpriteCounter, and layer IDs only when
    ''' SpecialLayer is True and UseSheet is False. The ID fields are not reset afterwards and still
    ''' hold the old numbers.
    ''' </summary>
    Sub Kill()
        If BasicSpriteCounter > -1 Then

            For i As Integer = 0 To BasicSpriteCounter
                BitmapStore.RemoveBitmapNr(BasicSpriteID(i))
                BitmapStore.RemoveBitmapNr(BasicSpriteID2(i))
                BitmapStore.RemoveBitmapNr(BasicSpriteID3(i))
                BitmapStore.RemoveBitmapNr(BasicPicID(i))
                BitmapStore.RemoveBitmapNr(SidewaysSPriteID1(i))
                BitmapStore.RemoveBitmapNr(SidewaysSPriteID2(i))
                BitmapStore.RemoveBitmapNr(SidewaysSPriteID3(i))
            Next
        End If

        If SpecialLayer = True Then
            If UseSheet = False Then
                For i As Integer = 1 To 64
                    BitmapStore.RemoveBitmapNr(LayerSpriteID(i))
                Next
            End If
        End If
        BitmapStore.RemoveBitmapNr(SheetSpriteID)
        BitmapStore.RemoveBitmapNr(PreHexPicID)
        BitmapStore.RemoveBitmapNr(PreHexTextureID)
        BitmapStore.RemoveBitmapNr(SheetTextureID)
    End Sub

    ''' <summary>
    ''' Grows each of the eighteen per-sprite arrays by one so they stay indexed
    ''' 0..BasicSpriteCounter, then fills the new slot. filename becomes the main sprite and
    ''' picfilename the picture, with the transparent placeholder for the second, third and sideways
    ''' files, each registered with BitmapStore.AddFile at once. Starting from BasicSpriteCounter
    ''' -1, the first call creates index 0.
    ''' </summary>
    Sub AddBasicSprite(ByVal filename As String, ByVal picfilename As String)
        BasicSpriteCounter += 1
        ReDim Preserve BasicSpriteFileName(BasicSpriteCounter)
        ReDim Preserve BasicSpriteID(BasicSpriteCounter)

        ReDim Preserve BasicSpriteFileName2(BasicSpriteCounter)
        ReDim Preserve BasicSpriteID2(BasicSpriteCounter)
        ReDim Preserve BasicSpriteFileName3(BasicSpriteCounter)
        ReDim Preserve BasicSpriteID3(BasicSpriteCounter)

        ReDim Preserve BasicPicFileName(BasicSpriteCounter)
        ReDim Preserve BasicPicID(BasicSpriteCounter)


        ReDim Preserve PlotLast(BasicSpriteCounter)
        ReDim Preserve PlotBeforeRiver(BasicSpriteCounter)
        ' The new PlotLast, PlotBeforeRiver and BasicSpriteRandom slots keep their zero or False
        ' defaults, since nothing below assigns them.
        ReDim Preserve BasicSpriteRandom(BasicSpriteCounter)
        ReDim Preserve OverIsTop(BasicSpriteCounter)

        ReDim Preserve SidewaysSpriteFileName1(BasicSpriteCounter)
        ReDim Preserve SidewaysSpriteFileName2(BasicSpriteCounter)
        ReDim Preserve SidewaysSpriteFileName3(BasicSpriteCounter)
        ReDim Preserve SidewaysSPriteID1(BasicSpriteCounter)
        ReDim Preserve SidewaysSPriteID2(BasicSpriteCounter)
        ReDim Preserve SidewaysSPriteID3(BasicSpriteCounter)

        BasicSpriteFileName(BasicSpriteCounter) = filename
        BasicSpriteID(BasicSpriteCounter) = BitmapStore.AddFile(BasicSpriteFileName(BasicSpriteCounter), False, True, False)

        BasicSpriteFileName2(BasicSpriteCounter) = "systemgraphics/trans.bmp"
        BasicSpriteID2(BasicSpriteCounter) = BitmapStore.AddFile(BasicSpriteFileName2(BasicSpriteCounter), False, True, False)

        BasicSpriteFileName3(BasicSpriteCounter) = "systemgraphics/trans.bmp"
        BasicSpriteID3(BasicSpriteCounter) = BitmapStore.AddFile(BasicSpriteFileName3(BasicSpriteCounter), False, True, False)

        SidewaysSpriteFileName1(BasicSpriteCounter) = "systemgraphics/trans.bmp"
        SidewaysSPriteID1(BasicSpriteCounter) = BitmapStore.AddFile(SidewaysSpriteFileName1(BasicSpriteCounter), False, True, False)
        SidewaysSpriteFileName2(BasicSpriteCounter) = "systemgraphics/trans.bmp"
        SidewaysSPriteID2(BasicSpriteCounter) = BitmapStore.AddFile(SidewaysSpriteFileName2(BasicSpriteCounter), False, True, False)
        SidewaysSpriteFileName3(BasicSpriteCounter) = "systemgraphics/trans.bmp"
        SidewaysSPriteID3(BasicSpriteCounter) = BitmapStore.AddFile(SidewaysSpriteFileName3(BasicSpriteCounter), False, True, False)

        BasicPicFileName(BasicSpriteCounter) = picfilename

        OverIsTop(BasicSpriteCounter) = False

        BasicPicID(BasicSpriteCounter) = BitmapStore.AddFile(BasicPicFileName(BasicSpriteCounter), False, False, False)
    End Sub
    ''' <summary>
    ''' Each Replace method stores the new file name first, then passes the current handle and that
    ''' name to BitmapStore.ReloadFile and keeps the handle it returns, which may differ from the
    ''' old one.
    ''' </summary>
    Sub ReplaceSpriteSheet(ByVal filename As String)
        SheetFileName = filename
        SheetSpriteID = BitmapStore.ReloadFile(SheetSpriteID, SheetFileName, False, True, False, False)
    End Sub

    ''' <summary>
    ''' nr indexes the per-sprite arrays and must lie in 0..BasicSpriteCounter.
    ''' </summary>
    Sub ReplaceBasicSprite(ByVal nr As Integer, ByVal filename As String)

        BasicSpriteFileName(nr) = filename
        BasicSpriteID(nr) = BitmapStore.ReloadFile(BasicSpriteID(nr), filename, False, True, False, False)


    End Sub

    Sub ReplaceBasicSprite2(ByVal nr As Integer, ByVal filename As String)

        BasicSpriteFileName2(nr) = filename
        BasicSpriteID2(nr) = BitmapStore.ReloadFile(BasicSpriteID2(nr), filename, False, True, False, False)


    End Sub

    Sub ReplaceBasicSprite3(ByVal nr As Integer, ByVal filename As String)

        BasicSpriteFileName3(nr) = filename
        BasicSpriteID3(nr) = BitmapStore.ReloadFile(BasicSpriteID3(nr), filename, False, True, False, False)


    End Sub

    ''' <summary>
    ''' After reloading, clears the simpleByteCache entries at the returned handle so nothing cached
    ''' for that slot carries over to the new texture.
    ''' </summary>
    Sub ReplacePreHexTexture(ByVal filename As String)
        PreHexTextureFileName = filename
        PreHexTextureID = BitmapStore.ReloadFile(PreHexTextureID, filename, False, True, False, False)

        BitmapStore.simpleByteCacheObj(PreHexTextureID) = Nothing
        BitmapStore.simpleByteCacheSet(PreHexTextureID) = False


    End Sub

    ''' <summary>
    ''' Clears the byte cache at the returned handle for the same reason as ReplacePreHexTexture.
    ''' </summary>
    Sub ReplaceSheetTexture(ByVal filename As String)
        SheetTextureFileName = filename
        SheetTextureID = BitmapStore.ReloadFile(SheetTextureID, filename, False, True, False, False)

        BitmapStore.simpleByteCacheObj(SheetTextureID) = Nothing
        BitmapStore.simpleByteCacheSet(SheetTextureID) = False

    End Sub

    ''' <summary>
    ''' Picture sprites are reloaded with the second flag False, matching how AddBasicSprite and
    ''' LoadSprites register them.
    ''' </summary>
    Sub ReplacePicSprite(ByVal nr As Integer, ByVal filename As String)

        BasicPicFileName(nr) = filename
        BasicPicID(nr) = BitmapStore.ReloadFile(BasicPicID(nr), filename, False, False, False, False)
    End Sub

    ''' <summary>
    ''' The sideways Replace methods take filename first and nr second, the reverse of the other
    ''' per-sprite Replace methods.
    ''' </summary>
    Sub ReplaceSidewaysSprite1(ByVal filename As String, ByVal nr As Integer)
        SidewaysSpriteFileName1(nr) = filename
        SidewaysSPriteID1(nr) = BitmapStore.ReloadFile(SidewaysSPriteID1(nr), SidewaysSpriteFileName1(nr), False, False, False, False)
    End Sub
    Sub ReplaceSidewaysSprite2(ByVal filename As String, ByVal nr As Integer)
        SidewaysSpriteFileName2(nr) = filename
        SidewaysSPriteID2(nr) = BitmapStore.ReloadFile(SidewaysSPriteID2(nr), SidewaysSpriteFileName2(nr), False, False, False, False)
    End Sub
    Sub ReplaceSidewaysSprite3(ByVal filename As String, ByVal nr As Integer)
        SidewaysSpriteFileName3(nr) = filename
        SidewaysSPriteID3(nr) = BitmapStore.ReloadFile(SidewaysSPriteID3(nr), SidewaysSpriteFileName3(nr), False, False, False, False)
    End Sub

    Sub ReplacePreHexPicSprite(ByVal filename As String)
        PreHexPicFileName = filename
        PreHexPicID = BitmapStore.ReloadFile(PreHexPicID, filename, False, True, False, False)
    End Sub


    ''' <summary>
    ''' nr is a layer slot; 1..64 are the slots LoadSprites, Kill and AutoLoadSpecial use.
    ''' </summary>
    Sub ReplaceSpecialSprite(ByVal nr As Integer, ByVal filename As String)

        LayerSpriteFileName(nr) = filename
        LayerSpriteID(nr) = BitmapStore.ReloadFile(LayerSpriteID(nr), filename, False, True, False, False)
    End Sub

    ''' <summary>
    ''' Registers every stored file name with BitmapStore.AddFile and keeps the returned handles;
    ''' this is needed after deserialization or Clone, since handles are not serialized. Layer
    ''' sprites load only when SpecialLayer is True and UseSheet is False, the condition Kill uses
    ''' to release them. Sheet, pre-hex picture and texture handles always load.
    ''' </summary>
    Sub LoadSprites()
        Dim i As Integer

        If BasicSpriteCounter > -1 Then

            For i = 0 To BasicSpriteCounter
                BasicSpriteID(i) = BitmapStore.AddFile(BasicSpriteFileName(i), False, True, False)
                BasicSpriteID2(i) = BitmapStore.AddFile(BasicSpriteFileName2(i), False, True, False)
                BasicSpriteID3(i) = BitmapStore.AddFile(BasicSpriteFileName3(i), False, True, False)

                BasicPicID(i) = BitmapStore.AddFile(BasicPicFileName(i), False, False, False)

                SidewaysSPriteID1(i) = BitmapStore.AddFile(SidewaysSpriteFileName1(i), False, False, False)
                SidewaysSPriteID2(i) = BitmapStore.AddFile(SidewaysSpriteFileName2(i), False, False, False)
                SidewaysSPriteID3(i) = BitmapStore.AddFile(SidewaysSpriteFileName3(i), False, False, False)

            Next i

        End If

        If SpecialLayer = True Then
            If UseSheet = False Then
                For i = 1 To 64
                    LayerSpriteID(i) = BitmapStore.AddFile(LayerSpriteFileName(i), False, True, False)

                Next
            End If
        End If


        PreHexPicID = BitmapStore.AddFile(PreHexPicFileName, False, True, False)

        SheetSpriteID = BitmapStore.AddFile(SheetFileName, False, True, False)

        PreHexTextureID = BitmapStore.AddFile(PreHexTextureFileName, False, True, False)
        SheetTextureID = BitmapStore.AddFile(SheetTextureFileName, False, True, False)
    End Sub

    ''' <summary>
    ''' Treats a layer handle above 0 as loaded and reloads it in place; 0 or below means no handle
    ''' yet, so the file is added fresh. Unlike LoadSprites and Kill, it does not check SpecialLayer
    ''' or UseSheet.
    ''' </summary>
    Sub ReloadSpecialSprites()

        Dim i As Integer
        For i = 1 To 64
            If LayerSpriteID(i) > 0 Then

                LayerSpriteID(i) = BitmapStore.ReloadFile(LayerSpriteID(i), LayerSpriteFileName(i), False, True, False, False)
            Else
                LayerSpriteID(i) = BitmapStore.AddFile(LayerSpriteFileName(i), False, True, False)
            End If
        Next i

    End Sub


End Class
