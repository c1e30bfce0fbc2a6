' Holds the complete state of a scenario or saved game as one serializable object. This includes
' scenario and map metadata, the map and hex grids, regimes, units, the various type tables,
' libraries and their variables, rule and event tables, player slots, PBEM data and chat data.
' Most collections pair a counter with an array; the counter is the last valid index and is read
' inclusively, as in For x = 0 To LibVarCounter. The constructor builds a minimal blank scenario
' and then runs the default rule, string and event setup, with graphics loading optional.
' GetLibVarUseId resolves a library variable to its per-instance copy, and CheckDynamicGfxCache
' lazily builds coordinate and code lookups over one string list.
Imports System.IO
Imports System.IO.IsolatedStorage
Imports System.Runtime.Serialization
Imports System.Security.Cryptography
Imports System.Security.Permissions
Imports System.Drawing
Imports Newtonsoft
Imports System.Runtime.Serialization.Formatters.Binary


<Serializable()>
Partial Public Class DataClass
    Implements ISerializable

    '##ModelId(54A01E24039A)
    Public Const CONSTVERSION As Integer = 424
    Public Const CONSTSUBVERSION As String = "e6"
    Public Const CONSTFILEEXTENSIONSLOAD As String = "SE1 Scenario file (*.se1)|*.se1"
    ''' <summary>
    ''' Each filter string uses the "description|pattern" pairs of the .NET file dialog Filter
    ''' property, so the text before the bar is shown and the part after it selects files.
    ''' </summary>
    Public Const CONSTFILEEXTENSIONSSAVE As String = "SE1 Scenario file (*.se1)|*.se1"
    Public Const CONSTFILEEXTENSIONAUTOSAVE As String = ".se1"
    Public Const CONSTVERSIONDISPLAYMINUS As Integer = 292
    Public Const CONSTFILEEXTENSTIONLOADMAP As String = "SE1 Map file(*.se1map)|*.se1map"
    Public Const CONSTFILEEXTENSIONEVENTLIB As String = "SE1 Event library(*.se1evlib)|*.se1evlib"
    Public Const CONSTFILEEXTENSIONTROOPSLIB As String = "SE1 Troops&Equipment library(*.se1troops)|*.se1troops" 'OVO NE SMIJE GENERALNO, nego samo za force sheet
    Public Const CONSTFILEEXTENSIONHISTORICALLIB As String = "SE1 Historical library(*.se1his)|*.se1his"     'OVO JE ZA FORCE SHEET
    Public Const CONSTFILEEXTENSIONOFFICERLIB As String = "SE1 Officer library(*.se1off)|*.se1off"   'OVO JE ZA FORCE SHEET

    Public Const CONSTFILEEXTENSIONOFFICERCARDLIB As String = "SE1 Officer Card Library(*.se1offcard)|*.se1offcard"
    ''' <summary>
    ''' Alternating description and pattern entries joined by bars put every scenario, map, master
    ''' and library type into one dialog dropdown; the pairs must stay in step, or the descriptions
    ''' will show the wrong patterns.
    ''' </summary>
    Public Const CONSTFILEEXTENSIONLOADANYLIB As String = "SE1 Scenario file (*.se1)|*.se1|SE1 Map file(*.se1map)|*.se1map|SE1 Master file(*.se1master)|*.se1master|SE1 Event library(*.se1evlib)|*.se1evlib|SE1 Troops&Equipment library(*.se1troops)|*.se1troops|SE1 Historical library(*.se1his)|*.se1his|SE1 Officer Card Library(*.se1offcard)|*.se1offcard|SE1 Officer library(*.se1off)|*.se1off"
    Public Const CONSTFILEEXTENSIONLOADLIB As String = "SE1 Event library(*.se1evlib)|*.se1evlib|SE1 Troops&Equipment library(*.se1troops)|*.se1troops|SE1 Historical library(*.se1his)|*.se1his|SE1 Officer Card Library(*.se1offcard)|*.se1offcard|SE1 Officer library(*.se1off)|*.se1off"

    Public Const CONSTFILEEXTENSIONLOADMASTER As String = "SE1 Master file(*.se1master)|*.se1master"


    ''' <summary>
    ''' These bare extensions match the patterns inside the filter strings above and can be compared
    ''' directly against file names.
    ''' </summary>
    Public Const CONSTSHORTLOADMAP = ".se1map"
    Public Const CONSTSHORTEVENTLIB = ".se1evlib"
    Public Const CONSTSHORTTROOPSLIB = ".se1troops"
    Public Const CONSTSHORTHISTORICALLIB = ".se1his"
    Public Const CONSTSHORTOFFICERLIB = ".se1off"
    Public Const CONSTSHORTOFFICERCARDLIB = ".se1offcard"
    Public Const CONSTSHORTMASTER As String = ".se1master"

    Public Const CONSTPREINSTALLEDGFXDIR As String = "shadow" 'name of preinstalled (game provided) graphics subdir. Shadow, Belgarion and Castle don't count as "preinstalled"


    '##ModelId(54A01E040192)
    Public Name As String
    ' ##ModelId(54A01E040193)
    Public Product As Integer
    ' ##ModelId(54A01E0401B0)
    Public SubProduct As Integer
    ' ##ModelId(54A01E0401B1)
    Public Description As String
    ' ##ModelId(54A01E0401B2)
    Public Designer As String
    ' ##ModelId(54A01E0401B3)
    Public Designer2 As String
    ' ##ModelId(54A01E0401B4)
    Public Round As Integer
    ' ##ModelId(54A01E0401B5)
    Public Version As Integer

    ' ##ModelId(54A01E0401B6)
    Public Turn As Integer
    ' ##ModelId(54A01E0401DD)
    Public InTurn As Boolean
    ' ##ModelId(54A01E0401DE)
    Public StepNr As Integer
    ' ##ModelId(54A01E0401DF)
    Public GameSlot(499) As Integer
    ''' <summary>
    ''' GameSlotName and the slot arrays after it run parallel to GameSlot, so index 0..499
    ''' describes one slot in all of them. The constructor sets GameSlot and both small-gfx arrays
    ''' to -1 and the names to "Empty", while the Show and Nato arrays keep their default False or
    ''' 0.
    ''' </summary>
    Public GameSlotName(499) As String
    Public GameSlotShow(499) As Boolean
    Public GameSlotShow2(499) As Boolean
    Public RegimeSlotName(499) As String
    Public RegimeSlotShow(499) As Boolean
    Public RegimeSlotShow2(499) As Integer
    Public RegimeSlotNato(499) As Integer
    Public RegimeSlotSmallGfx(499) As Integer
    Public RealTempString(999) As String
    Public GameSlotNato(499) As Integer




    ' ##ModelId(54A01E0401E0)
    Public GameSlotSmallGfx(499) As Integer            ' Slot:small gfx ID
    ''' <summary>
    ''' This is the inclusive upper bound the constructor uses when looping over the slot arrays.
    ''' Those arrays are declared with a literal 499, so changing this value also requires resizing
    ''' them.
    ''' </summary>
    Public Const Slotcounter As Integer = 499
    'A and B channel
    Public ShrowdOn As Boolean
    Public FOWOn As Boolean
    Public UncertaintyOn As Boolean
    Public ASOn As Boolean
    Public ResMod As Integer
    Public LoadPass As String
    Public EditPass As String
    Public MasterFile As String

    Public Winner As Integer
    Public LastWinner As Integer
    Public VPWin As Integer
    Public PasswordsOn As Boolean

    Public PBEM As Boolean
    Public ScreenShotOn As Boolean
    Public CreatedWithShrowd As Boolean
    Public ShrowdPeek As Boolean
    Public AutoSave As Boolean

    Public battleReportIdCounter As Integer = 0

    Public Verify1 As Boolean
    Public Verify2 As Boolean

    Public MapCounter As Integer
    ''' <summary>
    ''' Each collection starts as a one-element array. The constructor sets most counters to -1 to
    ''' mean empty, but sets the landscape, road and river counters to 0 because it creates one
    ''' entry for each.
    ''' </summary>
    Public MapObj(0) As MapClass

    Public LibraryCounter As Integer
    Public LibraryObj(0) As LibraryClass
    Public LibVarCounter As Integer
    Public LibVarObj(0) As LibVarClass

    Public MapWidth As Integer
    Public MapHeight As Integer
    ''' <summary>
    ''' This grid-level hex array is separate from the per-map MapObj(n).HexObj grids, and the
    ''' constructor fills only MapObj(0).HexObj with hexes.
    ''' </summary>
    Public HexObj(0, 0) As HexClass

    Public LandscapeTypeCounter As Integer
    Public LandscapeTypeObj(0) As LandscapeTypeClass
    Public RoadTypeCounter As Integer
    Public RoadTypeObj(0) As RoadTypeClass
    Public RegimeCounter As Integer
    Public RegimeObj(0) As RegimeClass
    Public RegimeIdCounter As Integer

    Public UnitCounter As Integer
    Public UnitObj(0) As UnitClass

    Public SFCounter As Integer
    Public SFObj(0) As SFClass
    Public SFTypeCounter As Integer
    Public SFTypeObj(0) As SFTypeClass
    Public SFTypeIdCounter As Integer
    Public LocTypeCounter As Integer
    Public LocTypeObj(0) As LocationTypeClass
    Public LocCounter As Integer
    Public LocObj(0) As LocationClass
    Public ItemTypeCounter As Integer
    Public ItemTypeObj(0) As ItemTypeClass
    Public PeopleCounter As Integer
    Public PeopleObj(0) As PeopleClass
    Public PeopleIdCounter As Integer
    ''' <summary>
    ''' The 1600 here equals the upper bound of TempString, and RuleCounter likewise equals the 1000
    ''' bound of the Rule arrays.
    ''' </summary>
    Public StringCounter As Integer = 1600
    Public TempString(1600) As String
    ''' <summary>
    ''' RuleVar, RuleString, RuleGroup and RuleGroup2 are parallel by rule index 0..1000. RuleVar is
    ''' Single, so integer-valued rules are read through Math.Round, as CheckDynamicGfxCache does.
    ''' </summary>
    Public RuleVar(1000) As Single
    Public RuleString(1000) As String
    Public RuleGroup(1000) As Integer
    Public RuleGroup2(1000) As Integer
    Public RuleCounter As Integer = 1000
    Public RiverTypeCounter As Integer
    Public RiverTypeObj(0) As RiverTypeClass

    Public AreaCounter As Integer
    Public AreaObj(0) As AreaClass
    Public AreaIDCounter As Integer
    Public HistoricalUnitCounter As Integer
    Public HistoricalUnitObj(0) As HistoricalUnitClass
    Public HistoricalIDCounter As Integer
    Public BridgeObj(0) As BridgeClass

    Public ActionCardCounter As Integer
    Public ActionCardObj(0) As ActionCardClass

    Public ResearchCounter As Integer
    Public ResearchObj(0) As ResearchClass

    Public EventCounter As Integer
    Public EventObj(0) As EventClass

    Public EventIdCounter As Integer
    Public EventPicCounter As Integer
    Public EventPicName(0) As String
    Public EventPicNr(0) As Integer
    Public eventPicLibId(0) As LibIdClass
    Public SmallPicCounter As Integer
    Public SmallPicName(0) As String
    Public SmallPicNr(0) As Integer
    Public SmallLibId(0) As LibIdClass
    Public reinfIdCounter As Integer
    Public ReinfCounter As Integer
    Public ReinfName(0) As String
    Public ReinfLibId(0) As LibIdClass
    Public ReinfId(0) As Integer
    Public StringListCounter As Integer
    Public StringListObj(0) As StringListClass
    Public StringIDCounter As Integer
    ''' <summary>
    ''' The name tables have 400 entries while the per-check arrays have 300. The second dimension
    ''' of the VarName arrays allows up to five variable names per type, and the matching VarCount
    ''' array gives how many are in use.
    ''' </summary>
    Public CheckTypeNames(399) As String
    Public ExecTypeNames(399) As String
    Public CheckTypeVarName(299, 4) As String
    Public CheckTypeVarCount(299) As Integer
    Public CheckTypeCount As Integer
    Public CheckDesc(299) As String
    Public CheckCategory(299) As Integer
    Public CheckCategory2(299) As Integer
    Public ExecCategory(399) As Integer
    Public ExecCategory2(399) As Integer
    Public ExecTypeVarName(399, 4) As String
    Public ExecTypeVarCount(399) As Integer
    Public ExecDesc(399) As String
    Public ExecTypeCount As Integer
    Public ExecTypeString(399) As Integer
    Public TempVar(999) As Integer
    Public ExecCategoryName(99) As String
    Public CheckCategoryName(99) As String
    Public AlternateRound As Integer
    Public AlternateRound2 As Integer
    Public StartData As Date
    Public PPMultiplier As Single
    Public SupplyMultiplier As Single
    Public ResCostMod As Single
    Public NoPlayChoice As Boolean
    Public NoAIAdvice As Boolean


    ''' <summary>
    ''' The constructor sets all 12 entries of Variants and VariantEvent to -1.
    ''' </summary>
    Public Variants(11) As Integer
    Public VariantEvent(11) As Integer

    'Store Move Group
    Public Const MoveGroup1 As Integer = 0
    ''' <summary>
    ''' The group constants split an index space into blocks of 100: moves 0-99, landscapes 100-199,
    ''' people 200-299, items 300-399, SF types 400-499 and location types 500-599. The constructor
    ''' uses MoveGroup2 as the loop bound for the 0..99 movement arrays.
    ''' </summary>
    Public Const MoveGroup2 As Integer = 99
    'Store LandscapeType Group
    Public Const LandscapeGroup1 As Integer = 100
    Public Const LandscapeGroup2 As Integer = 199
    'Store People group
    Public Const PeopleGroup1 As Integer = 200
    Public Const PeopleGroup2 As Integer = 299
    'Store item group
    Public Const ItemGroup1 As Integer = 300
    Public Const ItemGroup2 As Integer = 399
    'Store SFType group
    Public Const SFTypeGroup1 As Integer = 400
    Public Const SFTypeGroup2 As Integer = 499
    'Store LocType group
    Public Const LocTypeGroup1 As Integer = 500
    Public Const LocTypeGroup2 As Integer = 599
    'Movement type
    Public MoveTypePenalty(99) As Integer
    ''' <summary>
    ''' The constructor sets every MoveTypePenalty and UnitTypePenalty entry to LandscapeGroup1,
    ''' which is 100.
    ''' </summary>
    Public UnitTypePenalty(99) As Integer

    Public WheaterColor(2) As Integer
    Public MasterfileReadPeople As Boolean
    Public MapLoop As Boolean
    ''' <summary>
    ''' The constructor sets all 50 entries to 1.
    ''' </summary>
    Public ReinfRatio(49) As Integer
    Public GameID As Integer
    Public TerrorMode As Boolean
    Public DontShowAIMove As Boolean
    Public LoadGame As String
    Public UseAI As Integer
    Public CampaignRoom As Integer

    Public SystemGfx As String
    Public ScenarioDir As String
    Public SoundDir As String

    Public SFModelIDCounter As Integer
    Public TurnString As String

    Public Loadable As Boolean
    Public specialSaveMode As Integer
    Public RuleSetName As String
    Public DoAllied As Boolean

    Public PermanentOverlayUse As Boolean
    Public PermanentOverlayName As String
    Public PermanentOverlaySpriteID As Integer

    Public PbemGameID As Integer
    Public PbemPlayer1 As String
    Public PbemPlayer2 As String
    Public PbemGameOver As Integer
    Public PbemDrawGame As Integer
    Public PbemBaseScenarioNr As Integer
    Public AIUnitCounter As Integer
    Public SimpleEditor As Boolean


    Public ExtraTabName As String
    Public ExtraTabEvent As Integer

    Public ExtraTabName2 As String
    Public ExtraTabEvent2 As Integer

    Public ExtraTabName3 As String
    Public ExtraTabEvent3 As Integer

    Public ExtraTabName4 As String
    Public ExtraTabEvent4 As Integer

    Public MapName As String
    Public MapVersion As Integer
    Public MapDesigner As String
    Public CombatLogId As Integer
    Public scenarioVersion As String
    Public scenarioVersionMaster As String
    Public transportMovementType(99) As Integer '0 - normal, 1 - river, 2 - both
    Public transportMovementType2(99) As Integer '0 - not, 1 - yes
    Public se1_earlyCinematicsLogin As Integer = 0

    ''' <summary>
    ''' The cache arrays start as small placeholders. CheckDynamicGfxCache replaces them once and
    ''' sets this flag, and later calls leave the cache as built even if the string list changes,
    ''' unless the flag is set back to False.
    ''' </summary>
    Public dynamicGfxCacheSet As Boolean = False
    Public dynamicGfxCache(1, 1, 1) As Integer
    Public dynamicGfxId(1) As Integer

    ''' <summary>
    ''' A value of -1 means there are no messages; the chatMes arrays are parallel and indexed by
    ''' message number.
    ''' </summary>
    Public chatMesCounter As Integer = -1
    Public chatMesFrom(0) As Integer
    Public chatMesTo(0) As Integer
    Public chatMesFromPlayer(0) As String
    Public chatMesToPlayer(0) As String
    Public chatMesText(0) As String
    Public chatMesVersion(0) As Integer
    Public chatMesRound(0) As Integer
    Public chatMesTurn(0) As Integer
    Public CHAT_TEXT_LIMIT As Integer = 1000
    Public CHAT_POST_LIMIT = 10
    Public askedAboutChat As Boolean = False

    ''' <summary>
    ''' Builds two lookups, once per object, over the string list whose index is RuleVar(728).
    ''' dynamicGfxCache maps a cell (y, x, z) to the row whose columns 6, 7 and 8 hold x, y and z.
    ''' dynamicGfxId maps the code in column 0 to its row. The guard checks read TGame.Data rather
    ''' than Me. A freshly constructed object has Product 7, so the method does nothing until
    ''' Product becomes 6.
    ''' </summary>
    Public Sub CheckDynamicGfxCache()
        If TGame.Data.Product <> 6 Then Exit Sub
        ' Math.Round on a Single uses banker's rounding, so a rule value of 0.5 rounds to 0 and
        ' exits, while 1.5 rounds to 2 and continues.
        If Math.Round(TGame.Data.RuleVar(728)) < 1 Then Exit Sub

        Dim i As Integer
        Dim b As Integer = Math.Round(TGame.Data.RuleVar(728))
        Dim x, y, z, codex As Integer

        If Me.dynamicGfxCacheSet = False Then
            ' The initialising loops cover indices 0..50, 0..50 and 0..4, which is the same range
            ' the row check below accepts. A value of -1 marks a cell with no row.
            ReDim Me.dynamicGfxCache(51, 51, 5)
            For x = 0 To 50
                For y = 0 To 50
                    For z = 0 To 4
                        Me.dynamicGfxCache(x, y, z) = -1
                    Next
                Next
            Next
            ' Codes that no row claims keep the default value 0 in this array.
            ReDim Me.dynamicGfxId(30000)
            Me.dynamicGfxCacheSet = True
            For i = 0 To TGame.Data.StringListObj(b).Length
                ' Val reads only the leading numeric text of a column, so "12abc" gives 12 and
                ' "abc" gives 0. The Double result is then rounded into the Integer.
                codex = Val(TGame.Data.StringListObj(b).Data(i, 0))
                x = Val(TGame.Data.StringListObj(b).Data(i, 6))
                y = Val(TGame.Data.StringListObj(b).Data(i, 7))
                z = Val(TGame.Data.StringListObj(b).Data(i, 8))
                ' A row is stored only when all three coordinates fall inside the cache, and it is
                ' indexed with y first. For example, row 3 with x=10, y=20, z=1 sets
                ' dynamicGfxCache(20, 10, 1) = 3. If two rows share coordinates, the later row
                ' overwrites the earlier one.
                If x >= 0 And y >= 0 And z >= 0 Then
                    If x <= 50 And y <= 50 And z <= 4 Then
                        Me.dynamicGfxCache(y, x, z) = i
                    End If
                End If
                ' Only codes 1..29999 are recorded, so code 0 (including non-numeric text) is
                ' skipped. If a code repeats, the last row wins.
                If codex >= 1 And codex < 30000 Then
                    Me.dynamicGfxId(codex) = i
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the index of the per-instance copy of libVarId for the object at slotId, or libVarId
    ''' itself when nothing matches. The object's identity is a pair (library slot, id) chosen by
    ''' the variable's type. A copy matches when it has the same library slot and name as libVarId
    ''' and its instanceId equals that pair.
    ''' </summary>
    Public Function GetLibVarUseId(ByVal libVarId As Integer, ByVal slotId As Integer) As Integer
        'Current it is made so it can work for hex libvars. However, in future if, for example, units could have many extra hacks
        '(and at the moment libvars are not made not to conflict with local libvars), there is a need to make a code which can differ
        'not only by instance ids (like hexes can, or historical units and officers), but also to differ by complete pointers.
        'One idea how to do it would be to make a list of pointers, which can be accessed by slotId (replacement for direct pointers)

        Dim x As Integer
        Dim k As Integer = slotId

        ' Hex and General variables are never redirected, and neither is any variable when slotId
        ' is negative.
        If LibVarObj(libVarId).type = NewEnums.LibVarType.Hex Then Return libVarId
        If LibVarObj(libVarId).type = NewEnums.LibVarType.General Then Return libVarId
        If k < 0 Then Return libVarId

        Dim tlibId1 As Integer = -1
        Dim tlibId2 As Integer = -1

        ' For a historical unit 7 whose LibId is (2, -1), the pair becomes (2, 7), because the
        ' unit's own index replaces a missing library id.
        If LibVarObj(libVarId).type = NewEnums.LibVarType.HistoricalUnit Then
            tlibId1 = Me.HistoricalUnitObj(k).LibId.libSlot
            tlibId2 = Me.HistoricalUnitObj(k).LibId.id
            If tlibId2 = -1 Then tlibId2 = k
        End If
        ' Unlike the HistoricalUnit case, there is no fallback to the slot index here, so (2, -1)
        ' stays as it is and only matches copies whose instance id is -1.
        If LibVarObj(libVarId).type = NewEnums.LibVarType.HistoricalUnitModel Then
            tlibId1 = Me.HistoricalUnitObj(k).LibId.libSlot
            tlibId2 = Me.HistoricalUnitObj(k).LibId.id
        End If
        If LibVarObj(libVarId).type = NewEnums.LibVarType.Officer Then
            ' The officer library id is preferred when its id is above -1. Otherwise the unit's
            ' LibId is used as is, without substituting the slot index.
            If Me.HistoricalUnitObj(k).OffLibId.id > -1 Then
                tlibId1 = Me.HistoricalUnitObj(k).OffLibId.libSlot
                tlibId2 = Me.HistoricalUnitObj(k).OffLibId.id
            Else
                tlibId1 = Me.HistoricalUnitObj(k).LibId.libSlot
                tlibId2 = Me.HistoricalUnitObj(k).LibId.id
            End If
        End If
        ' Types that are not library-based are identified only by their index, using -1 as the
        ' library slot.
        If LibVarObj(libVarId).type = NewEnums.LibVarType.Landscape Then
            tlibId1 = -1
            tlibId2 = k
        End If
        If LibVarObj(libVarId).type = NewEnums.LibVarType.LocationType Then
            tlibId1 = -1
            tlibId2 = k
        End If
        If LibVarObj(libVarId).type = NewEnums.LibVarType.People Then
            tlibId1 = Me.PeopleObj(k).LibId.libSlot
            tlibId2 = Me.PeopleObj(k).LibId.id
            If tlibId2 = -1 Then tlibId2 = k
        End If
        If LibVarObj(libVarId).type = NewEnums.LibVarType.Regime Then
            tlibId1 = Me.RegimeObj(k).libId.libSlot
            tlibId2 = Me.RegimeObj(k).libId.id
            If tlibId2 = -1 Then tlibId2 = k
        End If
        If LibVarObj(libVarId).type = NewEnums.LibVarType.River Then
            tlibId1 = -1
            tlibId2 = k
        End If
        If LibVarObj(libVarId).type = NewEnums.LibVarType.Road Then
            tlibId1 = -1
            tlibId2 = k
        End If
        If LibVarObj(libVarId).type = NewEnums.LibVarType.SFtype Then
            tlibId1 = Me.SFTypeObj(k).LibId.libSlot
            tlibId2 = Me.SFTypeObj(k).LibId.id
            If tlibId2 = -1 Then tlibId2 = k
        End If

        If k > -1 Then
            ' The scan runs inclusively over every library variable and returns the first match.
            ' Types not handled above leave the pair at (-1, -1), so they match only copies with
            ' that instanceId.
            For x = 0 To LibVarCounter
                If LibVarObj(libVarId).libId.libSlot = LibVarObj(x).libId.libSlot AndAlso LibVarObj(libVarId).name = LibVarObj(x).name Then
                    If tlibId1 = LibVarObj(x).instanceId.libSlot Then
                        If tlibId2 = LibVarObj(x).instanceId.id Then
                            Return x
                        End If
                    End If
                End If
            Next
        End If
        Return libVarId
    End Function

    ''' <summary>
    ''' Builds a blank scenario with a map whose upper bounds are twidth and theight (25 by
    ''' default). The order matters: collections and slots are reset before SetDefaultTempStrings,
    ''' SetDefaultRules, SetEventNames and the optional LoadGraphics run. The explicit RuleVar
    ''' assignments come after SetDefaultRules, so they take precedence over any value it wrote at
    ''' the same index.
    ''' </summary>
    Public Sub New(Optional ByVal twidth As Integer = 25, Optional ByVal theight As Integer = 25, Optional ByVal DontLoadGraphics As Boolean = False)
        Dim xhelp, yhelp As Integer

        UncertaintyOn = False

        Name = "New Scenario"
        Description = "This is a blank scenario."
        Round = 0
        Turn = 0
        scenarioVersion = ""
        scenarioVersionMaster = ""
        MapDesigner = "Unknown"
        MapName = "Unnamed"
        MapVersion = 1

        se1_earlyCinematicsLogin = 0

        PermanentOverlayName = "systemgraphics/trans.bmp"
        PermanentOverlayUse = False


        'ExtraTab
        Version = CONSTVERSION
        ExtraTabName = ""
        ExtraTabEvent = -1

        ExtraTabName2 = ""
        ExtraTabEvent2 = -1

        ExtraTabName3 = ""
        ExtraTabEvent3 = -1

        ExtraTabName4 = ""
        ExtraTabEvent4 = -1


        ' Landscape, road and river types each start with one entry and a counter of 0, while the
        ' other collections start empty.
        LandscapeTypeCounter = 0
        ReDim LandscapeTypeObj(LandscapeTypeCounter)
        'Create first landscapeType
        LandscapeTypeObj(0) = New LandscapeTypeClass(0)
        ReDim MapObj(0)


        MapCounter = 0
        MapObj(0) = New MapClass(0, 0, twidth, theight)
        MapObj(0).MapWidth = twidth
        MapObj(0).MapHeight = theight

        ReDim HexObj(MapWidth, MapHeight)
        ' Bounds are inclusive, so the default 25 creates HexClass objects at indices 0..25 on
        ' each axis, which is 26 by 26.
        For xhelp = 0 To MapObj(0).MapWidth
            For yhelp = 0 To MapObj(0).MapHeight
                MapObj(0).HexObj(xhelp, yhelp) = New HexClass(0, 0, 0)
            Next yhelp
        Next xhelp

        RoadTypeCounter = 0
        RoadTypeObj(0) = New RoadTypeClass(0)
        ' A counter of -1 marks these collections as empty, so inclusive loops over them run zero
        ' times.
        LibraryCounter = -1
        LibVarCounter = -1
        RegimeCounter = -1
        UnitCounter = -1
        SFCounter = -1
        SFTypeCounter = -1
        LocTypeCounter = -1
        LocCounter = -1
        ItemTypeCounter = -1
        PeopleCounter = -1

        ActionCardCounter = -1
        ActionCardObj(0) = Nothing


        RiverTypeCounter = 0
        RiverTypeObj(0) = New RiverTypeClass(0)
        BridgeObj(0) = New BridgeClass(0)
        StringListCounter = -1
        ' Resets every slot from 0 to Slotcounter inclusive.
        For xhelp = 0 To Slotcounter
            GameSlot(xhelp) = -1
            GameSlotName(xhelp) = "Empty"
            RegimeSlotName(xhelp) = "Empty"
            GameSlotSmallGfx(xhelp) = -1
            RegimeSlotSmallGfx(xhelp) = -1
        Next xhelp

        ResearchCounter = -1
        EventCounter = -1
        EventPicCounter = -1
        SmallPicCounter = -1
        ReinfCounter = -1
        HistoricalUnitCounter = -1
        AreaCounter = -1
        Winner = -1
        LastWinner = -1
        VPWin = -1
        ASOn = True
        ResCostMod = 1
        SupplyMultiplier = 1
        PPMultiplier = 1

        AlternateRound = -1
        AlternateRound2 = -1
        ' This overrides the Turn = 0 set earlier, so a new scenario ends up with Turn equal to
        ' -1.
        Turn = -1
        For xhelp = 0 To 11
            Variants(xhelp) = -1
            VariantEvent(xhelp) = -1
        Next
        For xhelp = 0 To MoveGroup2
            MoveTypePenalty(xhelp) = LandscapeGroup1
            UnitTypePenalty(xhelp) = LandscapeGroup1
        Next

        Designer = ""
        Designer2 = ""
        CampaignRoom = -1

        MasterfileReadPeople = False
        MapLoop = False


        ' These calls run after the counters and slots are reset.
        SetDefaultTempStrings()
        SetDefaultRules(False)
        SetEventNames()
        ' Passing True for DontLoadGraphics skips graphics loading entirely.
        If DontLoadGraphics = False Then LoadGraphics(Nothing)
        For xhelp = 0 To 49
            ReinfRatio(xhelp) = 1
        Next

        For xhelp = 0 To MoveGroup2
            transportMovementType(xhelp) = 0
            transportMovementType2(xhelp) = 0
        Next

        ' These assignments come after SetDefaultRules, so these indices end with the values given
        ' here.
        RuleVar(839) = 1
        RuleVar(501) = 1
        RuleVar(503) = 1
        RuleVar(504) = 1
        RuleVar(506) = 1
        RuleVar(509) = 0
        RuleVar(510) = 1
        RuleVar(517) = 1
        RuleVar(513) = 1
        RuleVar(847) = 1
        RuleVar(518) = 1
        RuleVar(519) = 1
        RuleVar(524) = 0
        RuleVar(307) = 1
        RuleVar(530) = 0
        RuleVar(861) = 0
        RuleVar(862) = 0
        RuleVar(316) = 1
        RuleVar(317) = 1
        RuleVar(344) = 1
        RuleVar(843) = -1
        RuleVar(340) = -1

        RuleVar(337) = 1
        RuleVar(884) = 1

        RuleVar(143) = 10
        RuleVar(144) = 10
        RuleVar(145) = 10
        RuleVar(146) = 10

        RuleVar(339) = 250

        RuleVar(887) = 1

        UseAI = 1


        MasterFile = ""
        EditPass = ""
        LoadPass = ""

        PbemGameID = 0
        PbemPlayer1 = ""
        PbemPlayer2 = ""
        PbemGameOver = 0
        PbemBaseScenarioNr = 0

        Dim nProd As Integer = 0
        Dim nsubProd As Integer = 0

        ' Every object built by this constructor gets Product 7 and SubProduct 0, whatever else
        ' has been set.
        nProd = 7


        SubProduct = nsubProd
        Product = nProd


        chatMesCounter = -1
        askedAboutChat = False

        ' This id counter is separate from HistoricalUnitCounter: it starts at 0 while the list
        ' counter stays at -1.
        HistoricalIDCounter = 0
    End Sub


End Class
