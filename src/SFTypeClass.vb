Imports System.Runtime.Serialization

''' <summary>
''' A troop type: combat values per target group (the (99) arrays), per landscape type
''' (CombatModAtt, CombatModDef, ExtraRecon, sized to DataClass.LandscapeTypeCounter) and per
''' research field (the Model arrays, sized to DataClass.ResearchCounter), plus its symbols.
''' </summary>
<Serializable()> Public Class SFTypeClass
    Implements ISerializable

    ''' <summary>
    ''' Starts at -1 until a caller sets it. Clone and loading carry the saved value over unchanged.
    ''' </summary>
    Public Id As Integer = -1
    ''' <summary>
    ''' Set to a new LibIdClass by the main constructor and saved as a nested object, so Clone makes
    ''' the copy its own instance.
    ''' </summary>
    Public LibId As LibIdClass
    Public Name As String = "Default SF Type"
    Public Description As String = ""
    Public Theater As Integer = 0
    Public UnitGroup As Integer = 0
    Public MoveType As Integer = 0
    Public Ratio As Integer = 1
    Public PowerPts As Integer = 0
    Public Weight As Integer = 0
    Public Weight2 As Integer = 0
    Public CarryCap As Integer = 0
    Public manpower As Integer = 0
    Public manpowerCarry As Integer = 0
    Public SupplyCarry As Integer = 0
    Public FuelCarry As Integer = 0
    Public Cap As Integer = 0
    Public RailCap As Integer = 0
    Public StaffPts As Integer = 0
    Public scrapable As Integer = 0
    Public BasicSupplyNeed As Integer = 0
    Public SupplyForAttack As Integer = 0
    Public SupplyForAttackDef As Integer = 0
    Public SupplyMaxIn As Integer = 0
    Public FuelForMove As Integer = 0
    Public FuelForAttack As Integer = 0
    Public FuelForAttackDef As Integer = 0
    ''' <summary>
    ''' Starts at -1, as do ArtSFType, the three reinforcement types, UpgradeToo and CopyDataFrom.
    ''' The main constructor leaves all of them unchanged.
    ''' </summary>
    Public FuelRegimeVar As Integer = -1
    Public OutOfFuelAttack As Single = 1
    Public OutOfFuelDefense As Single = 1
    Public OutOfSupplyDefense As Single = 1
    Public StockpileMax As Integer = 0
    Public StockpileMaxIn As Integer = 0
    Public StockpileUsedPerRound As Integer = 0
    Public EP As Integer = 0
    Public ApMod As Single = 1
    Public AirAPRule As Integer = 1
    Public ReadinessLoss As Integer = 0
    Public unreliability As Integer = 0
    Public BlowBridgePts As Integer = 0
    Public AntiStrucPts As Integer = 0
    Public ReconPts As Integer = 0
    Public HidePts As Integer = 0
    Public AntiSupply As Integer = 0
    Public AntiSupplyRange As Integer = 0
    Public AntiSupplySea As Integer = 0
    Public CanDoParadrop As Boolean = False
    Public redeployer As Boolean = False
    Public BackBench As Boolean = False
    Public AutoDestroy As Boolean = False
    ''' <summary>
    ''' When True, SFDesignWindowClass.View leaves the type out of its troop types list, whatever
    ''' ModelRegime holds.
    ''' </summary>
    Public DontShowInList As Boolean = False
    Public DontReturnFromHQ As Boolean = False
    Public Initiative As Integer = 0
    Public InitiativeDef As Integer = 0
    Public Attacks As Integer = 1
    Public MaxAttacked As Integer = 1
    Public Frontage As Integer = 0
    Public DefPower As Integer = 0
    Public EntrenchPower As Single = 0
    ''' <summary>
    ''' The count sits beside an array of one entry. Neither the constructor nor loading makes the
    ''' two agree, and both are saved as they stand.
    ''' </summary>
    Public EntrenchTypeCount As Integer = 0
    Public EntrenchType(0) As Integer
    Public ArtRange As Integer = 0
    Public AARange As Integer = 0
    Public directRange As Integer = 0
    Public directModFirstHex As Integer = 0
    Public directModPerHex As Integer = 0
    Public heightLevelDiff As Integer = 0
    Public targettedByRangedChance As Integer = 0
    Public ArtSFType As Integer = -1
    Public KillPercent As Integer = 0
    Public RetreatPercent As Integer = 0
    Public ChanceOnDeathIfMakeHit As Single = 0
    Public MoveRedux As Integer = 0
    Public DepletingHitpointRule As Integer = 0
    Public MaxPreventPointsUsed As Integer = 0
    ''' <summary>
    ''' Starts at -1 beside a one-entry PreventChance array. As with EntrenchTypeCount, the count
    ''' and the array length are kept and saved separately.
    ''' </summary>
    Public PreventCounter As Integer = -1
    Public PreventChance(0) As Integer
    Public StartCombatRound As Integer = 0
    Public EndCombatRound As Integer = 0
    Public FavTargetTries As Integer = 0
    ''' <summary>
    ''' Each (99) array holds 100 entries, indexed 0 to 99. The main constructor sets every
    ''' FavTarget and FavArtTarget entry to -1 and leaves the others at 0.
    ''' </summary>
    Public FavTarget(99) As Integer
    Public FavArtTarget(99) As Integer
    Public AttackPower(99) As Integer
    Public AttackPowerDef(99) As Integer
    Public HitPoints(99) As Integer
    Public HitPointsDef(99) As Integer
    Public AttackArt(99) As Integer
    ''' <summary>
    ''' These three hold one entry as declared. The main constructor resizes them to
    ''' landscapeCounter + 1 entries, and loading takes whatever length was saved.
    ''' </summary>
    Public CombatModAtt(0) As Single
    Public CombatModDef(0) As Single
    Public ExtraRecon(0) As Integer
    Public AIRoleScore(99) As Integer
    Public SFTypeVar(99) As Integer
    Public artCode(9) As Integer
    Public LogoString(99) As String
    ''' <summary>
    ''' Nothing until the main constructor creates it or the deserializing constructor reads it
    ''' back.
    ''' </summary>
    Public FigurinesList As SimpleList
    Public ReinforcementType As Integer = -1
    Public ReinforcementType2 As Integer = -1
    Public ReinforcementType3 As Integer = -1
    Public UpgradeToo As Integer = -1
    Public UpgradeCost As Integer = 0
    Public CopyDataFrom As Integer = -1
    Public MoveWAV As String = ""
    Public BattleWAV As String = ""
    Public BaseColor As Integer = 0
    Public SymbolGroup As Integer = 0
    Public SymbolWeight As Integer = 0
    Public SymbolOverrule As Boolean = False
    ''' <summary>
    ''' Every symbol file name starts as the same file, which LoadSprites loads like any other name.
    ''' </summary>
    Public SymbolFileName As String = "systemgraphics/trans.bmp"
    Public SymbolFileName2 As String = "systemgraphics/trans.bmp"
    Public SymbolColBigFileName As String = "systemgraphics/trans.bmp"
    Public SymbolColBigFileName2 As String = "systemgraphics/trans.bmp"
    Public SidewaysFileName As String = "systemgraphics/trans.bmp"
    ''' <summary>
    ''' -1 with one-entry name arrays means no extra symbols. LoadSprites loops 0 To ExtraCounter,
    ''' so each ExtraSymbol file name array must reach index ExtraCounter; LoadSprites grows only
    ''' the sprite number arrays.
    ''' </summary>
    Public ExtraCounter As Integer = -1
    Public ExtraCode(0) As Integer
    Public ExtraSymbolFileName(0) As String
    Public ExtraSymbolFileName2(0) As String
    Public ExtraSymbolColBigFileName(0) As String
    Public ExtraSymbolColBigFileName2(0) As String
    Public ModelID As Integer = -1
    Public ModelName As String = ""
    Public ModelNameList As Integer = -1
    ''' <summary>
    ''' With -1, SFDesignWindowClass lists the type for every regime; any other value lists it only
    ''' while that regime has the turn.
    ''' </summary>
    Public ModelRegime As Integer = -1
    Public ModelIsBase As Boolean = True
    Public ModelBaseModel As Integer = -1
    Public ModelLevel As Integer = 0
    Public ModelMark As Integer = 0
    Public ModelVersion As Integer = 0
    Public ModelItemType As Integer = -1
    Public ModelCostType As Integer = -1
    Public ModelSFTypeUpgrade As Single = 1
    Public ModelInitialForAll As Boolean = False
    Public ModelNewEvent As Integer = -1
    Public ModelInitialEvent As Integer = -1
    ''' <summary>
    ''' Ten entries, all set to -1 by the main constructor. Its size is fixed, not tied to the
    ''' research counter as the four arrays below are.
    ''' </summary>
    Public ModelResearch(9) As Integer
    ''' <summary>
    ''' Sized to researchCounter + 1 by the main constructor. AddResField and RemoveResField grow
    ''' and shrink all four together, so one index means the same research field in each.
    ''' </summary>
    Public ModelLastState(0) As Integer
    Public ModelPossibleImp(0) As Integer
    Public ModelImproveEvent(0) As Integer
    Public ModelAutoImprovement(0) As Boolean
    ''' <summary>
    ''' -1 with one-entry arrays, the same pairing of a count with separately sized arrays as
    ''' PreventCounter.
    ''' </summary>
    Public ModelVariantCounter As Integer = -1
    Public ModelVariantCheck(0) As Integer
    Public ModelVariantExec(0) As Integer

    ' Not saved: sprite numbers (rebuilt by LoadSprites) and the Temp values, which are worked
    ' out again before each use.
    Public SymbolSpriteID As Integer = -1
    ''' <summary>
    ''' Field initializers run in every constructor, the deserializing one included, so a loaded or
    ''' cloned type starts with -1 here. LoadOne treats any number not above 0 as not loaded.
    ''' </summary>
    Public SymbolSprite2ID As Integer = -1
    Public SymbolColBigSpriteID As Integer = -1
    Public SymbolColBigSprite2ID As Integer = -1
    Public SidewaysSpriteID As Integer = -1
    ''' <summary>
    ''' One entry each, holding 0. LoadSprites grows them to ExtraCounter + 1 entries, and 0, like
    ''' -1, counts as not loaded.
    ''' </summary>
    Public ExtraSymbolSpriteID(0) As Integer
    Public ExtraSymbolSprite2ID(0) As Integer
    Public ExtraSymbolColBigSpriteID(0) As Integer
    Public ExtraSymbolColBigSprite2ID(0) As Integer
    Public TempNewCost As Integer = 0
    Public TempNewLevels As Integer = 0
    Public TempImproveCost As Integer = 0
    Public TempUpgradeCost As Integer = 0
    Public TempUpgradeLevels As Integer = 0
    Public TempAvgCombatMatrixAtt As Single = 1
    Public TempAvgCombatMatrixDef As Single = 1

    ''' <summary>
    ''' The first argument is not used. Every landscape type gets combat factors of 1 and no extra
    ''' recon, and every research field gets an empty model slot (no improve event).
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer, ByVal landscapeCounter As Integer, ByVal researchCounter As Integer)
        Dim i As Integer

        ' LibId and FigurinesList exist only after this constructor or after loading; their
        ' declarations leave them Nothing.
        LibId = New LibIdClass
        FigurinesList = New SimpleList
        ' ReDim x(n) makes n + 1 entries, 0 to n. With landscapeCounter 3, each array holds 4
        ' entries; with -1, it is empty.
        ReDim CombatModAtt(landscapeCounter)
        ReDim CombatModDef(landscapeCounter)
        ReDim ExtraRecon(landscapeCounter)
        ' ExtraRecon keeps the 0 that ReDim gives; only the two combat factors are set to 1.
        For i = 0 To landscapeCounter
            CombatModAtt(i) = 1
            CombatModDef(i) = 1
        Next
        ' ModelLastState and ModelPossibleImp stay at 0 and ModelAutoImprovement at False. Only
        ' ModelImproveEvent gets -1, in the loop below.
        ReDim ModelLastState(researchCounter)
        ReDim ModelPossibleImp(researchCounter)
        ReDim ModelImproveEvent(researchCounter)
        ReDim ModelAutoImprovement(researchCounter)
        For i = 0 To researchCounter
            ModelImproveEvent(i) = -1
        Next
        ' These loops use the fixed bounds 9 and 99, matching the declared sizes of ModelResearch
        ' and of the target arrays.
        For i = 0 To 9
            ModelResearch(i) = -1
        Next
        For i = 0 To 99
            FavTarget(i) = -1
            FavArtTarget(i) = -1
        Next
    End Sub

    ''' <summary>
    ''' Deep copy by a binary round trip. Sprite numbers are not copied, so the copy needs its own
    ''' LoadSprites, and Kill on either never frees the other's bitmaps.
    ''' </summary>
    Public Function Clone() As SFTypeClass
        ' BinaryFormatter goes through GetObjectData and the deserializing constructor, so only
        ' saved fields reach the copy. Its sprite numbers come back as -1 and its Temp values at
        ' their declared defaults.
        Dim bf As New Formatters.Binary.BinaryFormatter
        Dim ms As New System.IO.MemoryStream

        ' LibId and FigurinesList are serialized with the type, so the copy gets its own
        ' instances. Serialize throws if either graph holds a type that is not serializable.
        bf.Serialize(ms, Me)
        ' After Serialize the stream sits at its end. Without rewinding, Deserialize would find no
        ' data and throw.
        ms.Position = 0
        Return DirectCast(bf.Deserialize(ms), SFTypeClass)
    End Function

    ''' <summary>
    ''' Adds a model slot for the research field just appended to DataClass.ResearchObj.
    ''' </summary>
    Public Sub AddResField()
        Dim nr As Integer

        ' nr is the new last index. With slots 0 to 4, nr is 5, and all four arrays grow to 6
        ' entries, keeping their values. The length of ModelLastState is taken to be the length of
        ' all four arrays.
        nr = ModelLastState.GetUpperBound(0) + 1
        ReDim Preserve ModelLastState(nr)
        ReDim Preserve ModelPossibleImp(nr)
        ReDim Preserve ModelImproveEvent(nr)
        ReDim Preserve ModelAutoImprovement(nr)
        ' The new slot gets -1, like the slots the main constructor sets. Its other three values
        ' start at 0 and False.
        ModelImproveEvent(nr) = -1
    End Sub

    ''' <summary>
    ''' Drops the model slot of research field nr; later slots move down one.
    ''' </summary>
    Public Sub RemoveResField(ByVal nr As Integer)
        Dim i As Integer
        Dim last As Integer

        ' The bound of ModelLastState stands for all four arrays, which the constructor and
        ' AddResField keep equal in length.
        last = ModelLastState.GetUpperBound(0)
        ' An index outside 0 to last changes nothing.
        If nr < 0 Or nr > last Then Exit Sub
        ' Example: with last 4 and nr 1, slots 2 to 4 move to 1 to 3, and the old slot 1 is
        ' overwritten. With a single slot (last 0, nr 0), the loop does not run and the arrays
        ' become empty.
        For i = nr To last - 1
            ModelLastState(i) = ModelLastState(i + 1)
            ModelPossibleImp(i) = ModelPossibleImp(i + 1)
            ModelImproveEvent(i) = ModelImproveEvent(i + 1)
            ModelAutoImprovement(i) = ModelAutoImprovement(i + 1)
        Next
        ' ReDim Preserve drops only the last entry, which after the shift repeats the one before
        ' it.
        ReDim Preserve ModelLastState(last - 1)
        ReDim Preserve ModelPossibleImp(last - 1)
        ReDim Preserve ModelImproveEvent(last - 1)
        ReDim Preserve ModelAutoImprovement(last - 1)
    End Sub

    ''' <summary>
    ''' Loads every symbol from its file name. A sprite already loaded is reloaded into its own
    ''' number, so calling this again after a file name changed does not add a bitmap.
    ''' </summary>
    Public Sub LoadSprites()
        Dim i As Integer

        ' Each number goes through LoadOne, so a first call adds bitmaps and later calls reload
        ' into the numbers already held.
        SymbolSpriteID = LoadOne(SymbolSpriteID, SymbolFileName)
        SymbolSprite2ID = LoadOne(SymbolSprite2ID, SymbolFileName2)
        SymbolColBigSpriteID = LoadOne(SymbolColBigSpriteID, SymbolColBigFileName)
        SymbolColBigSprite2ID = LoadOne(SymbolColBigSprite2ID, SymbolColBigFileName2)
        SidewaysSpriteID = LoadOne(SidewaysSpriteID, SidewaysFileName)
        ' The arrays are grown, never shrunk, and new entries are 0, so LoadOne adds them fresh.
        ' For example, ExtraCounter 2 with arrays of one entry grows them to three: entries 1 and
        ' 2 are added, and entry 0 is reloaded if it is above 0.
        If ExtraSymbolSpriteID.GetUpperBound(0) < ExtraCounter Then
            ReDim Preserve ExtraSymbolSpriteID(ExtraCounter)
            ReDim Preserve ExtraSymbolSprite2ID(ExtraCounter)
            ReDim Preserve ExtraSymbolColBigSpriteID(ExtraCounter)
            ReDim Preserve ExtraSymbolColBigSprite2ID(ExtraCounter)
        End If
        ' With ExtraCounter -1 the loop does not run, and only the five main symbols load.
        For i = 0 To ExtraCounter
            ExtraSymbolSpriteID(i) = LoadOne(ExtraSymbolSpriteID(i), ExtraSymbolFileName(i))
            ExtraSymbolSprite2ID(i) = LoadOne(ExtraSymbolSprite2ID(i), ExtraSymbolFileName2(i))
            ExtraSymbolColBigSpriteID(i) = LoadOne(ExtraSymbolColBigSpriteID(i), ExtraSymbolColBigFileName(i))
            ExtraSymbolColBigSprite2ID(i) = LoadOne(ExtraSymbolColBigSprite2ID(i), ExtraSymbolColBigFileName2(i))
        Next
    End Sub

    Private Function LoadOne(ByVal nr As Integer, ByVal filename As String) As Integer
        ' Any number above 0 is reused by reloading into it. Both 0 and -1 fall through to
        ' AddFile, and the caller stores the number it returns.
        If nr > 0 Then Return BitmapStore.ReloadFile(nr, filename, False, False, False, False)
        Return BitmapStore.AddFile(filename, False, False, False)
    End Function

    ''' <summary>
    ''' Frees every loaded sprite; numbers are set to -1, so a second call frees nothing.
    ''' </summary>
    Public Sub Kill()
        Dim i As Integer

        ' Only numbers above 0 are freed, matching LoadOne's test for a loaded sprite.
        If SymbolSpriteID > 0 Then BitmapStore.RemoveBitmapNr(SymbolSpriteID)
        If SymbolSprite2ID > 0 Then BitmapStore.RemoveBitmapNr(SymbolSprite2ID)
        If SymbolColBigSpriteID > 0 Then BitmapStore.RemoveBitmapNr(SymbolColBigSpriteID)
        If SymbolColBigSprite2ID > 0 Then BitmapStore.RemoveBitmapNr(SymbolColBigSprite2ID)
        If SidewaysSpriteID > 0 Then BitmapStore.RemoveBitmapNr(SidewaysSpriteID)
        ' Resetting to -1 makes a later LoadSprites add fresh bitmaps rather than reload into
        ' freed numbers.
        SymbolSpriteID = -1
        SymbolSprite2ID = -1
        SymbolColBigSpriteID = -1
        SymbolColBigSprite2ID = -1
        SidewaysSpriteID = -1
        ' The loop runs over the arrays' own bounds, not ExtraCounter, so entries grown for an
        ' earlier, larger count are freed too.
        For i = 0 To ExtraSymbolSpriteID.GetUpperBound(0)
            If ExtraSymbolSpriteID(i) > 0 Then BitmapStore.RemoveBitmapNr(ExtraSymbolSpriteID(i))
            If ExtraSymbolSprite2ID(i) > 0 Then BitmapStore.RemoveBitmapNr(ExtraSymbolSprite2ID(i))
            If ExtraSymbolColBigSpriteID(i) > 0 Then BitmapStore.RemoveBitmapNr(ExtraSymbolColBigSpriteID(i))
            If ExtraSymbolColBigSprite2ID(i) > 0 Then BitmapStore.RemoveBitmapNr(ExtraSymbolColBigSprite2ID(i))
            ExtraSymbolSpriteID(i) = -1
            ExtraSymbolSprite2ID(i) = -1
            ExtraSymbolColBigSpriteID(i) = -1
            ExtraSymbolColBigSprite2ID(i) = -1
        Next
    End Sub

    ''' <summary>
    ''' The current number goes to ReloadFile as it stands. LoadOne, by contrast, adds a new bitmap
    ''' when the number is not above 0.
    ''' </summary>
    Public Sub ReplaceSymbolSprite(ByVal filename As String)
        SymbolFileName = filename
        SymbolSpriteID = BitmapStore.ReloadFile(SymbolSpriteID, SymbolFileName, False, False, False, False)
    End Sub

    Public Sub ReplaceSymbolSprite2(ByVal filename As String)
        SymbolFileName2 = filename
        SymbolSprite2ID = BitmapStore.ReloadFile(SymbolSprite2ID, SymbolFileName2, False, False, False, False)
    End Sub

    Public Sub ReplaceColBigSymbolSprite(ByVal filename As String)
        SymbolColBigFileName = filename
        SymbolColBigSpriteID = BitmapStore.ReloadFile(SymbolColBigSpriteID, SymbolColBigFileName, False, False, False, False)
    End Sub

    ''' <summary>
    ''' Each Replace method keeps the file name and the sprite number in step, so a later save
    ''' writes the new name and LoadSprites reloads from it.
    ''' </summary>
    Public Sub ReplaceSidewaysSprite(ByVal filename As String)
        SidewaysFileName = filename
        SidewaysSpriteID = BitmapStore.ReloadFile(SidewaysSpriteID, SidewaysFileName, False, False, False, False)
    End Sub

    ''' <summary>
    ''' Every key written here is read back under the same name in the constructor below. Sprite
    ''' numbers and the Temp values are not written.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Id", Id)
        ' LibId and FigurinesList are stored as nested objects and go through their own
        ' serialization.
        info.AddValue("LibId", LibId)
        info.AddValue("Name", Name)
        info.AddValue("Description", Description)
        info.AddValue("Theater", Theater)
        info.AddValue("UnitGroup", UnitGroup)
        info.AddValue("MoveType", MoveType)
        info.AddValue("Ratio", Ratio)
        info.AddValue("PowerPts", PowerPts)
        info.AddValue("Weight", Weight)
        info.AddValue("Weight2", Weight2)
        info.AddValue("CarryCap", CarryCap)
        info.AddValue("manpower", manpower)
        info.AddValue("manpowerCarry", manpowerCarry)
        info.AddValue("SupplyCarry", SupplyCarry)
        info.AddValue("FuelCarry", FuelCarry)
        info.AddValue("Cap", Cap)
        info.AddValue("RailCap", RailCap)
        info.AddValue("StaffPts", StaffPts)
        info.AddValue("scrapable", scrapable)
        info.AddValue("BasicSupplyNeed", BasicSupplyNeed)
        info.AddValue("SupplyForAttack", SupplyForAttack)
        info.AddValue("SupplyForAttackDef", SupplyForAttackDef)
        info.AddValue("SupplyMaxIn", SupplyMaxIn)
        info.AddValue("FuelForMove", FuelForMove)
        info.AddValue("FuelForAttack", FuelForAttack)
        info.AddValue("FuelForAttackDef", FuelForAttackDef)
        info.AddValue("FuelRegimeVar", FuelRegimeVar)
        info.AddValue("OutOfFuelAttack", OutOfFuelAttack)
        info.AddValue("OutOfFuelDefense", OutOfFuelDefense)
        info.AddValue("OutOfSupplyDefense", OutOfSupplyDefense)
        info.AddValue("StockpileMax", StockpileMax)
        info.AddValue("StockpileMaxIn", StockpileMaxIn)
        info.AddValue("StockpileUsedPerRound", StockpileUsedPerRound)
        info.AddValue("EP", EP)
        info.AddValue("ApMod", ApMod)
        info.AddValue("AirAPRule", AirAPRule)
        info.AddValue("ReadinessLoss", ReadinessLoss)
        info.AddValue("unreliability", unreliability)
        info.AddValue("BlowBridgePts", BlowBridgePts)
        info.AddValue("AntiStrucPts", AntiStrucPts)
        info.AddValue("ReconPts", ReconPts)
        info.AddValue("HidePts", HidePts)
        info.AddValue("AntiSupply", AntiSupply)
        info.AddValue("AntiSupplyRange", AntiSupplyRange)
        info.AddValue("AntiSupplySea", AntiSupplySea)
        info.AddValue("CanDoParadrop", CanDoParadrop)
        info.AddValue("redeployer", redeployer)
        info.AddValue("BackBench", BackBench)
        info.AddValue("AutoDestroy", AutoDestroy)
        info.AddValue("DontShowInList", DontShowInList)
        info.AddValue("DontReturnFromHQ", DontReturnFromHQ)
        info.AddValue("Initiative", Initiative)
        info.AddValue("InitiativeDef", InitiativeDef)
        info.AddValue("Attacks", Attacks)
        info.AddValue("MaxAttacked", MaxAttacked)
        info.AddValue("Frontage", Frontage)
        info.AddValue("DefPower", DefPower)
        info.AddValue("EntrenchPower", EntrenchPower)
        info.AddValue("EntrenchTypeCount", EntrenchTypeCount)
        ' Arrays are written whole at their current lengths. EntrenchType, PreventChance and the
        ' Extra arrays keep whatever size they have, whatever their counters say.
        info.AddValue("EntrenchType", EntrenchType)
        info.AddValue("ArtRange", ArtRange)
        info.AddValue("AARange", AARange)
        info.AddValue("directRange", directRange)
        info.AddValue("directModFirstHex", directModFirstHex)
        info.AddValue("directModPerHex", directModPerHex)
        info.AddValue("heightLevelDiff", heightLevelDiff)
        info.AddValue("targettedByRangedChance", targettedByRangedChance)
        info.AddValue("ArtSFType", ArtSFType)
        info.AddValue("KillPercent", KillPercent)
        info.AddValue("RetreatPercent", RetreatPercent)
        info.AddValue("ChanceOnDeathIfMakeHit", ChanceOnDeathIfMakeHit)
        info.AddValue("MoveRedux", MoveRedux)
        info.AddValue("DepletingHitpointRule", DepletingHitpointRule)
        info.AddValue("MaxPreventPointsUsed", MaxPreventPointsUsed)
        info.AddValue("PreventCounter", PreventCounter)
        info.AddValue("PreventChance", PreventChance)
        info.AddValue("StartCombatRound", StartCombatRound)
        info.AddValue("EndCombatRound", EndCombatRound)
        info.AddValue("FavTargetTries", FavTargetTries)
        info.AddValue("FavTarget", FavTarget)
        info.AddValue("FavArtTarget", FavArtTarget)
        info.AddValue("AttackPower", AttackPower)
        info.AddValue("AttackPowerDef", AttackPowerDef)
        info.AddValue("HitPoints", HitPoints)
        info.AddValue("HitPointsDef", HitPointsDef)
        info.AddValue("AttackArt", AttackArt)
        ' These three carry the length set from the landscape counter when the type was built or
        ' last loaded.
        info.AddValue("CombatModAtt", CombatModAtt)
        info.AddValue("CombatModDef", CombatModDef)
        info.AddValue("ExtraRecon", ExtraRecon)
        info.AddValue("AIRoleScore", AIRoleScore)
        info.AddValue("SFTypeVar", SFTypeVar)
        info.AddValue("artCode", artCode)
        info.AddValue("LogoString", LogoString)
        info.AddValue("FigurinesList", FigurinesList)
        info.AddValue("ReinforcementType", ReinforcementType)
        info.AddValue("ReinforcementType2", ReinforcementType2)
        info.AddValue("ReinforcementType3", ReinforcementType3)
        info.AddValue("UpgradeToo", UpgradeToo)
        info.AddValue("UpgradeCost", UpgradeCost)
        info.AddValue("CopyDataFrom", CopyDataFrom)
        info.AddValue("MoveWAV", MoveWAV)
        info.AddValue("BattleWAV", BattleWAV)
        info.AddValue("BaseColor", BaseColor)
        info.AddValue("SymbolGroup", SymbolGroup)
        info.AddValue("SymbolWeight", SymbolWeight)
        info.AddValue("SymbolOverrule", SymbolOverrule)
        info.AddValue("SymbolFileName", SymbolFileName)
        info.AddValue("SymbolFileName2", SymbolFileName2)
        info.AddValue("SymbolColBigFileName", SymbolColBigFileName)
        info.AddValue("SymbolColBigFileName2", SymbolColBigFileName2)
        info.AddValue("SidewaysFileName", SidewaysFileName)
        info.AddValue("ExtraCounter", ExtraCounter)
        info.AddValue("ExtraCode", ExtraCode)
        info.AddValue("ExtraSymbolFileName", ExtraSymbolFileName)
        info.AddValue("ExtraSymbolFileName2", ExtraSymbolFileName2)
        info.AddValue("ExtraSymbolColBigFileName", ExtraSymbolColBigFileName)
        info.AddValue("ExtraSymbolColBigFileName2", ExtraSymbolColBigFileName2)
        info.AddValue("ModelID", ModelID)
        info.AddValue("ModelName", ModelName)
        info.AddValue("ModelNameList", ModelNameList)
        info.AddValue("ModelRegime", ModelRegime)
        info.AddValue("ModelIsBase", ModelIsBase)
        info.AddValue("ModelBaseModel", ModelBaseModel)
        info.AddValue("ModelLevel", ModelLevel)
        info.AddValue("ModelMark", ModelMark)
        info.AddValue("ModelVersion", ModelVersion)
        info.AddValue("ModelItemType", ModelItemType)
        info.AddValue("ModelCostType", ModelCostType)
        info.AddValue("ModelSFTypeUpgrade", ModelSFTypeUpgrade)
        info.AddValue("ModelInitialForAll", ModelInitialForAll)
        info.AddValue("ModelNewEvent", ModelNewEvent)
        info.AddValue("ModelInitialEvent", ModelInitialEvent)
        info.AddValue("ModelResearch", ModelResearch)
        ' These are written at the length that the constructor, AddResField and RemoveResField
        ' left them.
        info.AddValue("ModelLastState", ModelLastState)
        info.AddValue("ModelPossibleImp", ModelPossibleImp)
        info.AddValue("ModelImproveEvent", ModelImproveEvent)
        info.AddValue("ModelAutoImprovement", ModelAutoImprovement)
        info.AddValue("ModelVariantCounter", ModelVariantCounter)
        info.AddValue("ModelVariantCheck", ModelVariantCheck)
        info.AddValue("ModelVariantExec", ModelVariantExec)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' GetInt32, GetString and the other reads throw SerializationException when a key is
        ' absent. A field added to GetObjectData must also be read here, and data saved without
        ' that key will not load unless the read is guarded.
        Id = info.GetInt32("Id")
        ' Field initializers have already run, so unsaved fields such as the sprite numbers hold
        ' -1 and the Temp values their declared defaults.
        LibId = DirectCast(info.GetValue("LibId", GetType(LibIdClass)), LibIdClass)
        Name = info.GetString("Name")
        Description = info.GetString("Description")
        Theater = info.GetInt32("Theater")
        UnitGroup = info.GetInt32("UnitGroup")
        MoveType = info.GetInt32("MoveType")
        Ratio = info.GetInt32("Ratio")
        PowerPts = info.GetInt32("PowerPts")
        Weight = info.GetInt32("Weight")
        Weight2 = info.GetInt32("Weight2")
        CarryCap = info.GetInt32("CarryCap")
        manpower = info.GetInt32("manpower")
        manpowerCarry = info.GetInt32("manpowerCarry")
        SupplyCarry = info.GetInt32("SupplyCarry")
        FuelCarry = info.GetInt32("FuelCarry")
        Cap = info.GetInt32("Cap")
        RailCap = info.GetInt32("RailCap")
        StaffPts = info.GetInt32("StaffPts")
        scrapable = info.GetInt32("scrapable")
        BasicSupplyNeed = info.GetInt32("BasicSupplyNeed")
        SupplyForAttack = info.GetInt32("SupplyForAttack")
        SupplyForAttackDef = info.GetInt32("SupplyForAttackDef")
        SupplyMaxIn = info.GetInt32("SupplyMaxIn")
        FuelForMove = info.GetInt32("FuelForMove")
        FuelForAttack = info.GetInt32("FuelForAttack")
        FuelForAttackDef = info.GetInt32("FuelForAttackDef")
        FuelRegimeVar = info.GetInt32("FuelRegimeVar")
        OutOfFuelAttack = info.GetSingle("OutOfFuelAttack")
        OutOfFuelDefense = info.GetSingle("OutOfFuelDefense")
        OutOfSupplyDefense = info.GetSingle("OutOfSupplyDefense")
        StockpileMax = info.GetInt32("StockpileMax")
        StockpileMaxIn = info.GetInt32("StockpileMaxIn")
        StockpileUsedPerRound = info.GetInt32("StockpileUsedPerRound")
        EP = info.GetInt32("EP")
        ApMod = info.GetSingle("ApMod")
        AirAPRule = info.GetInt32("AirAPRule")
        ReadinessLoss = info.GetInt32("ReadinessLoss")
        unreliability = info.GetInt32("unreliability")
        BlowBridgePts = info.GetInt32("BlowBridgePts")
        AntiStrucPts = info.GetInt32("AntiStrucPts")
        ReconPts = info.GetInt32("ReconPts")
        HidePts = info.GetInt32("HidePts")
        AntiSupply = info.GetInt32("AntiSupply")
        AntiSupplyRange = info.GetInt32("AntiSupplyRange")
        AntiSupplySea = info.GetInt32("AntiSupplySea")
        CanDoParadrop = info.GetBoolean("CanDoParadrop")
        redeployer = info.GetBoolean("redeployer")
        BackBench = info.GetBoolean("BackBench")
        AutoDestroy = info.GetBoolean("AutoDestroy")
        DontShowInList = info.GetBoolean("DontShowInList")
        DontReturnFromHQ = info.GetBoolean("DontReturnFromHQ")
        Initiative = info.GetInt32("Initiative")
        InitiativeDef = info.GetInt32("InitiativeDef")
        Attacks = info.GetInt32("Attacks")
        MaxAttacked = info.GetInt32("MaxAttacked")
        Frontage = info.GetInt32("Frontage")
        DefPower = info.GetInt32("DefPower")
        EntrenchPower = info.GetSingle("EntrenchPower")
        EntrenchTypeCount = info.GetInt32("EntrenchTypeCount")
        ' Unlike RiverTypeClass, no ReDim Preserve follows any array read here, so every array
        ' keeps the length it was saved with. A (99) array saved shorter stays shorter.
        EntrenchType = DirectCast(info.GetValue("EntrenchType", GetType(Integer())), Integer())
        ArtRange = info.GetInt32("ArtRange")
        AARange = info.GetInt32("AARange")
        directRange = info.GetInt32("directRange")
        directModFirstHex = info.GetInt32("directModFirstHex")
        directModPerHex = info.GetInt32("directModPerHex")
        heightLevelDiff = info.GetInt32("heightLevelDiff")
        targettedByRangedChance = info.GetInt32("targettedByRangedChance")
        ArtSFType = info.GetInt32("ArtSFType")
        KillPercent = info.GetInt32("KillPercent")
        RetreatPercent = info.GetInt32("RetreatPercent")
        ChanceOnDeathIfMakeHit = info.GetSingle("ChanceOnDeathIfMakeHit")
        MoveRedux = info.GetInt32("MoveRedux")
        DepletingHitpointRule = info.GetInt32("DepletingHitpointRule")
        MaxPreventPointsUsed = info.GetInt32("MaxPreventPointsUsed")
        PreventCounter = info.GetInt32("PreventCounter")
        PreventChance = DirectCast(info.GetValue("PreventChance", GetType(Integer())), Integer())
        StartCombatRound = info.GetInt32("StartCombatRound")
        EndCombatRound = info.GetInt32("EndCombatRound")
        FavTargetTries = info.GetInt32("FavTargetTries")
        FavTarget = DirectCast(info.GetValue("FavTarget", GetType(Integer())), Integer())
        FavArtTarget = DirectCast(info.GetValue("FavArtTarget", GetType(Integer())), Integer())
        AttackPower = DirectCast(info.GetValue("AttackPower", GetType(Integer())), Integer())
        AttackPowerDef = DirectCast(info.GetValue("AttackPowerDef", GetType(Integer())), Integer())
        HitPoints = DirectCast(info.GetValue("HitPoints", GetType(Integer())), Integer())
        HitPointsDef = DirectCast(info.GetValue("HitPointsDef", GetType(Integer())), Integer())
        AttackArt = DirectCast(info.GetValue("AttackArt", GetType(Integer())), Integer())
        ' The landscape arrays come back at their saved length, which need not match
        ' LandscapeTypeCounter if the counter changed after saving.
        CombatModAtt = DirectCast(info.GetValue("CombatModAtt", GetType(Single())), Single())
        CombatModDef = DirectCast(info.GetValue("CombatModDef", GetType(Single())), Single())
        ExtraRecon = DirectCast(info.GetValue("ExtraRecon", GetType(Integer())), Integer())
        AIRoleScore = DirectCast(info.GetValue("AIRoleScore", GetType(Integer())), Integer())
        SFTypeVar = DirectCast(info.GetValue("SFTypeVar", GetType(Integer())), Integer())
        artCode = DirectCast(info.GetValue("artCode", GetType(Integer())), Integer())
        ' DirectCast needs the exact array type, so LogoString is read as String() and, further
        ' down, ModelAutoImprovement as Boolean().
        LogoString = DirectCast(info.GetValue("LogoString", GetType(String())), String())
        ' A saved Nothing comes back as Nothing, since DirectCast passes Nothing through.
        FigurinesList = DirectCast(info.GetValue("FigurinesList", GetType(SimpleList)), SimpleList)
        ReinforcementType = info.GetInt32("ReinforcementType")
        ReinforcementType2 = info.GetInt32("ReinforcementType2")
        ReinforcementType3 = info.GetInt32("ReinforcementType3")
        UpgradeToo = info.GetInt32("UpgradeToo")
        UpgradeCost = info.GetInt32("UpgradeCost")
        CopyDataFrom = info.GetInt32("CopyDataFrom")
        MoveWAV = info.GetString("MoveWAV")
        BattleWAV = info.GetString("BattleWAV")
        BaseColor = info.GetInt32("BaseColor")
        SymbolGroup = info.GetInt32("SymbolGroup")
        SymbolWeight = info.GetInt32("SymbolWeight")
        SymbolOverrule = info.GetBoolean("SymbolOverrule")
        SymbolFileName = info.GetString("SymbolFileName")
        SymbolFileName2 = info.GetString("SymbolFileName2")
        SymbolColBigFileName = info.GetString("SymbolColBigFileName")
        SymbolColBigFileName2 = info.GetString("SymbolColBigFileName2")
        SidewaysFileName = info.GetString("SidewaysFileName")
        ' ExtraCounter and the Extra file name arrays are read separately. LoadSprites depends on
        ' those arrays reaching index ExtraCounter.
        ExtraCounter = info.GetInt32("ExtraCounter")
        ExtraCode = DirectCast(info.GetValue("ExtraCode", GetType(Integer())), Integer())
        ExtraSymbolFileName = DirectCast(info.GetValue("ExtraSymbolFileName", GetType(String())), String())
        ExtraSymbolFileName2 = DirectCast(info.GetValue("ExtraSymbolFileName2", GetType(String())), String())
        ExtraSymbolColBigFileName = DirectCast(info.GetValue("ExtraSymbolColBigFileName", GetType(String())), String())
        ExtraSymbolColBigFileName2 = DirectCast(info.GetValue("ExtraSymbolColBigFileName2", GetType(String())), String())
        ModelID = info.GetInt32("ModelID")
        ModelName = info.GetString("ModelName")
        ModelNameList = info.GetInt32("ModelNameList")
        ModelRegime = info.GetInt32("ModelRegime")
        ModelIsBase = info.GetBoolean("ModelIsBase")
        ModelBaseModel = info.GetInt32("ModelBaseModel")
        ModelLevel = info.GetInt32("ModelLevel")
        ModelMark = info.GetInt32("ModelMark")
        ModelVersion = info.GetInt32("ModelVersion")
        ModelItemType = info.GetInt32("ModelItemType")
        ModelCostType = info.GetInt32("ModelCostType")
        ModelSFTypeUpgrade = info.GetSingle("ModelSFTypeUpgrade")
        ModelInitialForAll = info.GetBoolean("ModelInitialForAll")
        ModelNewEvent = info.GetInt32("ModelNewEvent")
        ModelInitialEvent = info.GetInt32("ModelInitialEvent")
        ' The saved array replaces the declared ten-entry one, at whatever length it was saved.
        ModelResearch = DirectCast(info.GetValue("ModelResearch", GetType(Integer())), Integer())
        ModelLastState = DirectCast(info.GetValue("ModelLastState", GetType(Integer())), Integer())
        ModelPossibleImp = DirectCast(info.GetValue("ModelPossibleImp", GetType(Integer())), Integer())
        ModelImproveEvent = DirectCast(info.GetValue("ModelImproveEvent", GetType(Integer())), Integer())
        ModelAutoImprovement = DirectCast(info.GetValue("ModelAutoImprovement", GetType(Boolean())), Boolean())
        ModelVariantCounter = info.GetInt32("ModelVariantCounter")
        ' ModelVariantCheck and ModelVariantExec keep their saved lengths; nothing here ties them
        ' to ModelVariantCounter.
        ModelVariantCheck = DirectCast(info.GetValue("ModelVariantCheck", GetType(Integer())), Integer())
        ModelVariantExec = DirectCast(info.GetValue("ModelVariantExec", GetType(Integer())), Integer())
    End Sub
End Class
