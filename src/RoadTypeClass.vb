''' <summary>
''' Describes one road type: its name, costs, sprite file names and the bitmap IDs those files get
''' once loaded, and saves and restores itself through ISerializable. Only file names, flags and
''' settings are written. The ID fields are filled by LoadSprites, the Replace methods and
''' ReloadSpecialSprites, which hand files to BitmapStore, and Kill passes those same IDs back for
''' removal. The restoring constructor gives a fallback for every key from Thickness onward, so data
''' saved without those keys still loads. ReloadSpecialSprites and Kill treat a layer ID above zero
''' as a loaded slot.
''' </summary>
<Serializable()> Public Class RoadTypeClass
    Implements Runtime.Serialization.ISerializable

    Public Name As String
    ''' <summary>
    ''' Six entries, indices 0 to 5, each paired with the same index in BasicSpriteID; the bridge
    ''' arrays use the same six-slot layout.
    ''' </summary>
    Public BasicSpriteFileName(5) As String
    Public BasicSpriteID(5) As Integer
    ''' <summary>
    ''' Holds 100 entries, 0 to 99; the restoring constructor resizes whatever was saved back to
    ''' this length.
    ''' </summary>
    Public MoveCostOverrule(99) As Integer
    Public EPCost As Integer
    Public Thickness As Integer


    ''' <summary>
    ''' Every loop in this class uses slots 1 to 64, so slot 0 is never loaded or removed. An ID of
    ''' zero or less marks a slot with no loaded bitmap for ReloadSpecialSprites and Kill.
    ''' </summary>
    Public LayerSpriteID(64) As Integer
    Public LayerSpriteFileName(64) As String
    Public SpecialLayer As Boolean
    Public FirstDrawOther As Integer
    Public SheetFileName As String
    Public SheetSpriteID As Integer
    Public UseSheet As Boolean
    Public Transparent As Boolean
    Public Category As Integer

    Public BridgeOverruleSpriteFileName(5) As String
    Public BridgeOverruleSpriteID(5) As Integer
    Public BridgeOverrule As Boolean
    Public useCenter6 As Boolean
    Public center6spriteId As Integer
    Public center6spriteFileName As String

    Public trafficPoints As Integer
    ''' <summary>
    ''' -1 is also the value given by the hardcoded constructor and when saved data has no
    ''' blockRailType key.
    ''' </summary>
    Public blockRailType As Integer = -1

    Public roadClearSpriteFileName As String
    Public roadClearOverruleSpriteId As Integer
    Public roadClear As Boolean

    ''' <summary>
    ''' Each key name here must match the one read by the restoring constructor.
    ''' BridgeOverruleSpriteID is the only bitmap ID written; the others are left out and get values
    ''' when LoadSprites runs, which also overwrites the saved bridge IDs.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext) Implements Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("Name", Name)
        info.AddValue("BasicSpriteFileName", BasicSpriteFileName)
        info.AddValue("MoveCostOverrule", MoveCostOverrule)
        info.AddValue("EPCost", EPCost)
        info.AddValue("Thickness", Thickness)
        info.AddValue("LayerSpriteFileName", LayerSpriteFileName)
        info.AddValue("SpecialLayer", SpecialLayer)
        info.AddValue("FirstDrawOther", FirstDrawOther)
        info.AddValue("SheetFileName", SheetFileName)
        info.AddValue("UseSheet", UseSheet)
        info.AddValue("Transparent", Transparent)
        info.AddValue("Category", Category)
        info.AddValue("BridgeOverrule", BridgeOverrule)
        info.AddValue("BridgeOverruleSpriteFileName", BridgeOverruleSpriteFileName)
        info.AddValue("BridgeOverruleSpriteID", BridgeOverruleSpriteID)
        info.AddValue("useCenter6", useCenter6)
        info.AddValue("center6spriteFileName", center6spriteFileName)
        info.AddValue("trafficPoints", trafficPoints)
        info.AddValue("blockRailType", blockRailType)
        info.AddValue("roadClear", roadClear)
        info.AddValue("roadClearSpriteFileName", roadClearSpriteFileName)
    End Sub

    ''' <summary>
    ''' The first four keys are read with no fallback, so a missing one makes the constructor throw.
    ''' Every later key sits in a Try whose Catch sets a default, which lets data lacking those keys
    ''' still load.
    ''' </summary>
    Protected Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        Name = info.GetString("Name")
        BasicSpriteFileName = CType(info.GetValue("BasicSpriteFileName", BasicSpriteFileName.GetType), String())
        MoveCostOverrule = CType(info.GetValue("MoveCostOverrule", MoveCostOverrule.GetType), Integer())
        ' Pads a shorter saved array to 100 entries and trims a longer one; e.g. a saved array of
        ' 50 entries keeps those 50 values and gains 50 zeros.
        ReDim Preserve MoveCostOverrule(99)
        EPCost = info.GetInt32("EPCost")
        Try
            Thickness = info.GetInt32("Thickness")
        Catch ex As Exception
            Thickness = 1
        End Try

        ' The flag and file name share one Try, so if the name is missing, the flag read just
        ' before is discarded and both fall back together; the later grouped blocks work the same
        ' way.
        Try
            useCenter6 = info.GetBoolean("useCenter6")
            center6spriteFileName = info.GetString("center6spriteFileName")
        Catch ex As Exception
            useCenter6 = False
            center6spriteFileName = "systemgraphics/trans.bmp"
        End Try
        Try
            roadClear = info.GetBoolean("roadClear")
            roadClearSpriteFileName = info.GetString("roadClearSpriteFileName")
        Catch ex As Exception
            roadClear = False
            roadClearSpriteFileName = "systemgraphics/trans.bmp"
        End Try
        ' The fallback makes a fresh array of 65 entries, all Nothing, and turns the special layer
        ' off, so LoadSprites then skips the layer slots.
        Try
            LayerSpriteFileName = CType(info.GetValue("LayerSpriteFileName", LayerSpriteFileName.GetType), String())
            SpecialLayer = info.GetBoolean("SpecialLayer")
        Catch ex As Exception
            ReDim LayerSpriteFileName(64)
            SpecialLayer = False
        End Try
        Try
            FirstDrawOther = info.GetInt32("FirstDrawOther")
        Catch ex As Exception
            FirstDrawOther = -1
        End Try
        Try
            SheetFileName = info.GetString("SheetFileName")
            UseSheet = info.GetBoolean("UseSheet")
        Catch ex As Exception
            SheetFileName = "systemgraphics/trans.bmp"
            UseSheet = False
        End Try
        Try
            Transparent = info.GetBoolean("Transparent")
        Catch ex As Exception
            Transparent = False
        End Try
        Try
            Category = info.GetInt32("Category")
        Catch ex As Exception
            Category = -1
        End Try

        Try
            BridgeOverrule = info.GetBoolean("BridgeOverrule")
            BridgeOverruleSpriteFileName = CType(info.GetValue("BridgeOverruleSpriteFileName", BridgeOverruleSpriteFileName.GetType), String())
            BridgeOverruleSpriteID = CType(info.GetValue("BridgeOverruleSpriteID", BridgeOverruleSpriteID.GetType), Integer())
        Catch ex As Exception
            BridgeOverrule = False
            ReDim BridgeOverruleSpriteFileName(5)
            ReDim BridgeOverruleSpriteID(5)
            For n As Integer = 0 To 5
                BridgeOverruleSpriteFileName(n) = "systemgraphics/trans.bmp"
            Next
        End Try
        Try
            trafficPoints = info.GetInt32("trafficPoints")
        Catch ex As Exception
            trafficPoints = 0
        End Try

        Try
            blockRailType = info.GetInt32("blockRailType")
        Catch ex As Exception
            blockRailType = -1
        End Try
    End Sub

    ''' <summary>
    ''' Fills layer slots 1 to 64 with names built from a folder, a fixed base name and an
    ''' extension, then loads them at once. Bases run a1, b1 to b6, c1 to c15, d1 to d20, e1 to e15,
    ''' f1 to f6 and g1 in slot order; with dirstring "roads/x" and extstring ".png", slot 8 becomes
    ''' "roads/x/c1.png". No separator is added before extstring, and slot 0 is left as it was.
    ''' </summary>
    Sub AutoLoadSpecial(ByVal dirstring As String, ByVal extstring As String)
        LayerSpriteFileName(1) = dirstring & "/a1" & extstring
        LayerSpriteFileName(2) = dirstring & "/b1" & extstring
        LayerSpriteFileName(3) = dirstring & "/b2" & extstring
        LayerSpriteFileName(4) = dirstring & "/b3" & extstring
        LayerSpriteFileName(5) = dirstring & "/b4" & extstring
        LayerSpriteFileName(6) = dirstring & "/b5" & extstring
        LayerSpriteFileName(7) = dirstring & "/b6" & extstring
        LayerSpriteFileName(8) = dirstring & "/c1" & extstring
        LayerSpriteFileName(9) = dirstring & "/c2" & extstring
        LayerSpriteFileName(10) = dirstring & "/c3" & extstring
        LayerSpriteFileName(11) = dirstring & "/c4" & extstring
        LayerSpriteFileName(12) = dirstring & "/c5" & extstring
        LayerSpriteFileName(13) = dirstring & "/c6" & extstring
        LayerSpriteFileName(14) = dirstring & "/c7" & extstring
        LayerSpriteFileName(15) = dirstring & "/c8" & extstring
        LayerSpriteFileName(16) = dirstring & "/c9" & extstring
        LayerSpriteFileName(17) = dirstring & "/c10" & extstring
        LayerSpriteFileName(18) = dirstring & "/c11" & extstring
        LayerSpriteFileName(19) = dirstring & "/c12" & extstring
        LayerSpriteFileName(20) = dirstring & "/c13" & extstring
        LayerSpriteFileName(21) = dirstring & "/c14" & extstring
        LayerSpriteFileName(22) = dirstring & "/c15" & extstring
        LayerSpriteFileName(23) = dirstring & "/d1" & extstring
        LayerSpriteFileName(24) = dirstring & "/d2" & extstring
        LayerSpriteFileName(25) = dirstring & "/d3" & extstring
        LayerSpriteFileName(26) = dirstring & "/d4" & extstring
        LayerSpriteFileName(27) = dirstring & "/d5" & extstring
        LayerSpriteFileName(28) = dirstring & "/d6" & extstring
        LayerSpriteFileName(29) = dirstring & "/d7" & extstring
        LayerSpriteFileName(30) = dirstring & "/d8" & extstring
        LayerSpriteFileName(31) = dirstring & "/d9" & extstring
        LayerSpriteFileName(32) = dirstring & "/d10" & extstring
        LayerSpriteFileName(33) = dirstring & "/d11" & extstring
        LayerSpriteFileName(34) = dirstring & "/d12" & extstring
        LayerSpriteFileName(35) = dirstring & "/d13" & extstring
        LayerSpriteFileName(36) = dirstring & "/d14" & extstring
        LayerSpriteFileName(37) = dirstring & "/d15" & extstring
        LayerSpriteFileName(38) = dirstring & "/d16" & extstring
        LayerSpriteFileName(39) = dirstring & "/d17" & extstring
        LayerSpriteFileName(40) = dirstring & "/d18" & extstring
        LayerSpriteFileName(41) = dirstring & "/d19" & extstring
        LayerSpriteFileName(42) = dirstring & "/d20" & extstring
        LayerSpriteFileName(43) = dirstring & "/e1" & extstring
        LayerSpriteFileName(44) = dirstring & "/e2" & extstring
        LayerSpriteFileName(45) = dirstring & "/e3" & extstring
        LayerSpriteFileName(46) = dirstring & "/e4" & extstring
        LayerSpriteFileName(47) = dirstring & "/e5" & extstring
        LayerSpriteFileName(48) = dirstring & "/e6" & extstring
        LayerSpriteFileName(49) = dirstring & "/e7" & extstring
        LayerSpriteFileName(50) = dirstring & "/e8" & extstring
        LayerSpriteFileName(51) = dirstring & "/e9" & extstring
        LayerSpriteFileName(52) = dirstring & "/e10" & extstring
        LayerSpriteFileName(53) = dirstring & "/e11" & extstring
        LayerSpriteFileName(54) = dirstring & "/e12" & extstring
        LayerSpriteFileName(55) = dirstring & "/e13" & extstring
        LayerSpriteFileName(56) = dirstring & "/e14" & extstring
        LayerSpriteFileName(57) = dirstring & "/e15" & extstring
        LayerSpriteFileName(58) = dirstring & "/f1" & extstring
        LayerSpriteFileName(59) = dirstring & "/f2" & extstring
        LayerSpriteFileName(60) = dirstring & "/f3" & extstring
        LayerSpriteFileName(61) = dirstring & "/f4" & extstring
        LayerSpriteFileName(62) = dirstring & "/f5" & extstring
        LayerSpriteFileName(63) = dirstring & "/f6" & extstring
        LayerSpriteFileName(64) = dirstring & "/g1" & extstring
        ' Slots already holding an ID are reloaded in place and the rest are added, so calling
        ' this after a first load reuses the existing IDs.
        ReloadSpecialSprites()
    End Sub

    ''' <summary>
    ''' Only hardcoded = 0 sets a name, the six basic file names and an EPCost of -1; any other
    ''' value leaves Name and those file names as Nothing and EPCost at 0. Both paths share the
    ''' remaining defaults, which match the restoring constructor's fallbacks, except that Thickness
    ''' stays 0 here against 1 there.
    ''' </summary>
    Sub New(ByVal hardcoded As Integer)
        FirstDrawOther = -1
        Category = -1
        blockRailType = -1
        trafficPoints = 0
        If hardcoded = 0 Then
            Name = "Default Road"
            BasicSpriteFileName(0) = "systemgraphics/trans.bmp"
            BasicSpriteFileName(1) = "systemgraphics/trans.bmp"
            BasicSpriteFileName(2) = "systemgraphics/trans.bmp"
            BasicSpriteFileName(3) = "systemgraphics/trans.bmp"
            BasicSpriteFileName(4) = "systemgraphics/trans.bmp"
            BasicSpriteFileName(5) = "systemgraphics/trans.bmp"
            EPCost = -1
        End If
        useCenter6 = False
        center6spriteFileName = "systemgraphics/trans.bmp"
        roadClear = False
        roadClearSpriteFileName = "systemgraphics/trans.bmp"
        SheetFileName = "systemgraphics/trans.bmp"
        UseSheet = False
        BridgeOverrule = False
        ReDim BridgeOverruleSpriteFileName(5)
        ReDim BridgeOverruleSpriteID(5)
        For n As Integer = 0 To 5
            BridgeOverruleSpriteFileName(n) = "systemgraphics/trans.bmp"
        Next
    End Sub

    ''' <summary>
    ''' Removes the basic, bridge, center6, road-clear and sheet sprites. Layer sprites are removed
    ''' under the same condition LoadSprites uses to add them, or when their slot holds a loaded ID.
    ''' </summary>
    Sub Kill()
        BitmapStore.RemoveBitmapNr(center6spriteId)
        BitmapStore.RemoveBitmapNr(roadClearOverruleSpriteId)
        For n As Integer = 0 To 5
            BitmapStore.RemoveBitmapNr(BasicSpriteID(n))
            BitmapStore.RemoveBitmapNr(BridgeOverruleSpriteID(n))
        Next
        For n As Integer = 1 To 64
            If (SpecialLayer = True AndAlso UseSheet = False) OrElse LayerSpriteID(n) > 0 Then
                BitmapStore.RemoveBitmapNr(LayerSpriteID(n))
            End If
        Next
        BitmapStore.RemoveBitmapNr(SheetSpriteID)
    End Sub


    ''' <summary>
    ''' Stores the new name first so a later save writes it, then keeps whatever ID ReloadFile
    ''' returns rather than assuming the old one. The other Replace methods follow the same two
    ''' steps.
    ''' </summary>
    Public Sub ReplaceRoadClear(filename As String)
        Me.roadClearSpriteFileName = filename
        Me.roadClearOverruleSpriteId = BitmapStore.ReloadFile(Me.roadClearOverruleSpriteId, filename, False, True, False, False)
    End Sub

    Public Sub ReplaceCenter6(filename As String)
        Me.center6spriteFileName = filename
        Me.center6spriteId = BitmapStore.ReloadFile(Me.center6spriteId, filename, False, True, False, False)
    End Sub

    ''' <summary>
    ''' nr must be 0 to 5, the bounds of both basic arrays; a value outside throws
    ''' IndexOutOfRangeException on the first line, before any bitmap is touched.
    ''' </summary>
    Public Sub ReplaceBasicSprite(ByVal nr As Integer, ByVal filename As String)
        BasicSpriteFileName(nr) = filename
        BasicSpriteID(nr) = BitmapStore.ReloadFile(BasicSpriteID(nr), filename, False, True, False, False)
    End Sub
    Public Sub ReplaceBridgeOverruleSprite(ByVal nr As Integer, ByVal filename As String)
        BridgeOverruleSpriteFileName(nr) = filename
        BridgeOverruleSpriteID(nr) = BitmapStore.ReloadFile(BridgeOverruleSpriteID(nr), filename, False, True, False, False)
    End Sub
    ''' <summary>
    ''' An ID above zero is taken to mean the slot is loaded, so it is reloaded from its current
    ''' name; zero or below gets a new entry from AddFile. Unlike LoadSprites, this loads all 64
    ''' slots whatever SpecialLayer and UseSheet say.
    ''' </summary>
    Public Sub ReloadSpecialSprites()
        For n As Integer = 1 To 64
            If LayerSpriteID(n) > 0 Then
                LayerSpriteID(n) = BitmapStore.ReloadFile(LayerSpriteID(n), LayerSpriteFileName(n), False, True, False, False)
            Else
                LayerSpriteID(n) = BitmapStore.AddFile(LayerSpriteFileName(n), False, True, False)
            End If
        Next
    End Sub


    Public Sub ReplaceSpriteSheet(filename As String)
        SheetFileName = filename
        SheetSpriteID = BitmapStore.ReloadFile(SheetSpriteID, SheetFileName, False, True, False, False)
    End Sub

    ''' <summary>
    ''' Gives each sprite field an ID from AddFile; the ID already in a field is overwritten without
    ''' being read.
    ''' </summary>
    Public Sub LoadSprites()
        center6spriteId = BitmapStore.AddFile(center6spriteFileName, False, True, False)
        roadClearOverruleSpriteId = BitmapStore.AddFile(roadClearSpriteFileName, False, True, False)
        For n As Integer = 0 To 5
            BasicSpriteID(n) = BitmapStore.AddFile(BasicSpriteFileName(n), False, True, False)
            BridgeOverruleSpriteID(n) = BitmapStore.AddFile(BridgeOverruleSpriteFileName(n), False, True, False)
        Next
        ' Layer slots load only when the special layer is on and no sheet is used; otherwise their
        ' IDs stay as they were. For that reason Kill tests the same condition or a positive ID.
        If SpecialLayer = True AndAlso UseSheet = False Then
            For n As Integer = 1 To 64
                LayerSpriteID(n) = BitmapStore.AddFile(LayerSpriteFileName(n), False, True, False)
            Next
        End If
        ' The sheet loads in every case, using the default file name set by the constructors when
        ' none was saved.
        SheetSpriteID = BitmapStore.AddFile(SheetFileName, False, True, False)
    End Sub
End Class
