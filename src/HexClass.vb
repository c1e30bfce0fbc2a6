Imports System.Runtime.Serialization

''' <summary>
''' One hex of a map (MapClass.HexObj(x, y)).
''' </summary>
''' <remarks>
''' Side arrays (RoadType, RiverType, Bridge, BridgeType, tempPreviewRoadPull) are indexed by side
''' 0 to 5, which is direction 1 to 6 of HandyFunctionsClass.HexNeighbour minus one. The LIS arrays
''' (logistics) hold slots 0 to 8: the six sides, 6 for the hex itself, and 7 and 8 as spares used
''' by the pull calculation. Per-regime arrays are indexed by regime number and hold RegimeCount + 1
''' slots; DataClass.AddRegime, RemoveRegime and ChangeRegimeNr keep them in step through
''' UNUSED_addnewregime, removeregime and redimRegime. RegimeFullCount is the highest regime that
''' keeps full data (a regime without minimumDataUsage). The hex's library variables are a list of
''' (HexLibVarSlotNr = index in DataClass.LibVarObj, HexLibVarValue) pairs.
''' </remarks>
<Serializable()> Public Class HexClass
    Implements ISerializable

    Public LandscapeType As Integer
    Public SpriteNr As Integer
    Public SpecialType As Integer
    Public SpecialSprite As Integer
    Public SpecialType2 As Integer
    Public SpecialSprite2 As Integer
    Public SpecialType3 As Integer
    Public SpecialSprite3 As Integer
    Public HeightLevel As Integer
    Public Name As String

    Public Regime As Integer
    Public OrigOwner As Integer
    Public TempOwner As Integer
    Public Location As Integer
    Public Location2 As Integer
    Public Location3 As Integer
    Public VP As Integer
    Public CardUponConquest As Integer
    Public AreaCode(9) As Integer

    Public RoadType(5) As Integer
    Public RiverType(5) As Integer
    Public Bridge(5) As Boolean
    Public BridgeType(5) As Integer
    Public blockRail As Integer

    Public UnitCounter As Integer
    Public UnitList(0) As Integer

    Public ConnectionCount As Integer
    Public ConnectionMap(0) As Integer

    Public HexLibVarCounter As Integer
    Public HexLibVarSlotNr(0) As Integer
    Public HexLibVarValue(0) As Integer

    Public SmallLabel As String
    Public SmallLabelType As Integer
    Public LabelText1 As String
    Public LabelType1 As Integer
    Public LabelText2 As String
    Public LabelType2 As Integer

    Public MaxRecon As Integer
    Public MaxLos As Integer
    Public MaxObstruct As Integer
    Public FuzzyBlock As Integer
    Public DammageToInfra As Integer
    Public randomOverrule As Integer

    Public LISpoints(8) As Integer
    Public LIShistory(8) As Integer
    Public LIStotalHistory(8) As Integer
    Public LISpull(8) As Integer
    Public LISorganic(8) As Integer
    Public LISorganicPercentage(8) As Single

    ' Working data of the processing and AI passes; not saved.
    Public tempPreviewLIS(8) As Integer
    Public tempPreviewAssetLIS(8) As Integer
    Public tempOldLISpoints(8) As Integer
    Public tempPreviewPull(8) As Integer
    Public tempPreviewRoadPull(5) As Integer
    Public TempPowerMulti As Integer
    Public TempPowerAbove As Integer
    Public tempDc4_var1 As Integer

    Public RegimeCount As Integer
    Public RegimeFullCount As Integer
    Private ShroudCounterList() As Integer
    Public ReconPts() As Integer
    Public ZocPts() As Integer
    Public Recon() As Integer
    Public HasSeen() As Integer
    Public KnownByRegime() As Integer
    Public LastLT() As Integer
    Public LastSpr() As Integer
    Public LastReg() As Integer
    Public APPenalty() As Integer
    Public BattleStack() As Integer
    Public BattleStackArt() As Integer
    Public BattleStackAir() As Integer
    Public BattlePenalty() As Integer
    Public SupplyLost() As Integer
    Public SupplyKilled() As Integer
    Public PowerPointsLost() As Integer
    Public PowerPointsKilled() As Integer
    Public DammagePerRegime() As Integer

    ''' <summary>
    ''' Whether regime regnr sees the hex: below 1 it is shrouded for that regime. The turn start
    ''' (ProcessingClass.SetInitialReconAndZOC) sets it to 0 under shroud and 1 otherwise, then to 1
    ''' wherever the regime has recon points. It is the default property, so HexObj(x, y)(regnr)
    ''' reads and writes it.
    ''' </summary>
    Default Public Property ShroudCounter(ByVal regnr As Integer) As Integer
        Get
            Return ShroudCounterList(regnr)
        End Get
        Set(ByVal value As Integer)
            ShroudCounterList(regnr) = value
        End Set
    End Property

    ''' <summary>
    ''' A map holds thousands of hexes, so each hex is written as four packed arrays instead of one
    ''' entry per field: "n" holds the numbers in the order below, "b" the bridges, "p" the LIS
    ''' organic percentages and "s" the texts. The deserialising constructor reads them back in the
    ''' same order. Working data (the temp fields) is not written.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Dim v() As Integer
        Dim p, n, r As Integer
        ReDim v(31 + 10 + 18 + 45 + (UnitCounter + 1) + (ConnectionCount + 1) + 2 * (HexLibVarCounter + 1) + 19 * (RegimeCount + 1))
        v(0) = LandscapeType : v(1) = SpriteNr : v(2) = SpecialType : v(3) = SpecialSprite
        v(4) = SpecialType2 : v(5) = SpecialSprite2 : v(6) = SpecialType3 : v(7) = SpecialSprite3
        v(8) = HeightLevel : v(9) = Regime : v(10) = OrigOwner : v(11) = Location
        v(12) = Location2 : v(13) = Location3 : v(14) = VP : v(15) = CardUponConquest
        v(16) = blockRail : v(17) = SmallLabelType : v(18) = LabelType1 : v(19) = LabelType2
        v(20) = MaxRecon : v(21) = MaxLos : v(22) = MaxObstruct : v(23) = FuzzyBlock
        v(24) = DammageToInfra : v(25) = randomOverrule : v(26) = RegimeCount : v(27) = RegimeFullCount
        v(28) = UnitCounter : v(29) = ConnectionCount : v(30) = HexLibVarCounter
        p = 31
        For n = 0 To 9
            v(p) = AreaCode(n) : p += 1
        Next
        For n = 0 To 5
            v(p) = RoadType(n) : v(p + 1) = RiverType(n) : v(p + 2) = BridgeType(n) : p += 3
        Next
        For n = 0 To 8
            v(p) = LISpoints(n) : v(p + 1) = LIShistory(n) : v(p + 2) = LIStotalHistory(n) : v(p + 3) = LISpull(n) : v(p + 4) = LISorganic(n) : p += 5
        Next
        For n = 0 To UnitCounter
            v(p) = UnitList(n) : p += 1
        Next
        For n = 0 To ConnectionCount
            v(p) = ConnectionMap(n) : p += 1
        Next
        For n = 0 To HexLibVarCounter
            v(p) = HexLibVarSlotNr(n) : v(p + 1) = HexLibVarValue(n) : p += 2
        Next
        For r = 0 To RegimeCount
            v(p) = ShroudCounterList(r) : v(p + 1) = ReconPts(r) : v(p + 2) = ZocPts(r) : v(p + 3) = Recon(r)
            v(p + 4) = HasSeen(r) : v(p + 5) = KnownByRegime(r) : v(p + 6) = LastLT(r) : v(p + 7) = LastSpr(r)
            v(p + 8) = LastReg(r) : v(p + 9) = APPenalty(r) : v(p + 10) = BattleStack(r) : v(p + 11) = BattleStackArt(r)
            v(p + 12) = BattleStackAir(r) : v(p + 13) = BattlePenalty(r) : v(p + 14) = SupplyLost(r) : v(p + 15) = SupplyKilled(r)
            v(p + 16) = PowerPointsLost(r) : v(p + 17) = PowerPointsKilled(r) : v(p + 18) = DammagePerRegime(r)
            p += 19
        Next
        info.AddValue("n", v)
        info.AddValue("b", Bridge)
        info.AddValue("p", LISorganicPercentage)
        info.AddValue("s", New String() {Name, SmallLabel, LabelText1, LabelText2})
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Dim v() As Integer
        Dim s() As String
        Dim p, n, r As Integer
        v = CType(info.GetValue("n", GetType(Integer())), Integer())
        LandscapeType = v(0) : SpriteNr = v(1) : SpecialType = v(2) : SpecialSprite = v(3)
        SpecialType2 = v(4) : SpecialSprite2 = v(5) : SpecialType3 = v(6) : SpecialSprite3 = v(7)
        HeightLevel = v(8) : Regime = v(9) : OrigOwner = v(10) : Location = v(11)
        Location2 = v(12) : Location3 = v(13) : VP = v(14) : CardUponConquest = v(15)
        blockRail = v(16) : SmallLabelType = v(17) : LabelType1 = v(18) : LabelType2 = v(19)
        MaxRecon = v(20) : MaxLos = v(21) : MaxObstruct = v(22) : FuzzyBlock = v(23)
        DammageToInfra = v(24) : randomOverrule = v(25) : RegimeCount = v(26) : RegimeFullCount = v(27)
        UnitCounter = v(28) : ConnectionCount = v(29) : HexLibVarCounter = v(30)
        p = 31
        For n = 0 To 9
            AreaCode(n) = v(p) : p += 1
        Next
        For n = 0 To 5
            RoadType(n) = v(p) : RiverType(n) = v(p + 1) : BridgeType(n) = v(p + 2) : p += 3
        Next
        For n = 0 To 8
            LISpoints(n) = v(p) : LIShistory(n) = v(p + 1) : LIStotalHistory(n) = v(p + 2) : LISpull(n) = v(p + 3) : LISorganic(n) = v(p + 4) : p += 5
        Next
        If UnitCounter > -1 Then ReDim UnitList(UnitCounter)
        For n = 0 To UnitCounter
            UnitList(n) = v(p) : p += 1
        Next
        If ConnectionCount > -1 Then ReDim ConnectionMap(ConnectionCount)
        For n = 0 To ConnectionCount
            ConnectionMap(n) = v(p) : p += 1
        Next
        If HexLibVarCounter > -1 Then
            ReDim HexLibVarSlotNr(HexLibVarCounter)
            ReDim HexLibVarValue(HexLibVarCounter)
        End If
        For n = 0 To HexLibVarCounter
            HexLibVarSlotNr(n) = v(p) : HexLibVarValue(n) = v(p + 1) : p += 2
        Next
        ReDim ShroudCounterList(RegimeCount), ReconPts(RegimeCount), ZocPts(RegimeCount), Recon(RegimeCount)
        ReDim HasSeen(RegimeCount), KnownByRegime(RegimeCount), LastLT(RegimeCount), LastSpr(RegimeCount)
        ReDim LastReg(RegimeCount), APPenalty(RegimeCount), BattleStack(RegimeCount), BattleStackArt(RegimeCount)
        ReDim BattleStackAir(RegimeCount), BattlePenalty(RegimeCount), SupplyLost(RegimeCount), SupplyKilled(RegimeCount)
        ReDim PowerPointsLost(RegimeCount), PowerPointsKilled(RegimeCount), DammagePerRegime(RegimeCount)
        For r = 0 To RegimeCount
            ShroudCounterList(r) = v(p) : ReconPts(r) = v(p + 1) : ZocPts(r) = v(p + 2) : Recon(r) = v(p + 3)
            HasSeen(r) = v(p + 4) : KnownByRegime(r) = v(p + 5) : LastLT(r) = v(p + 6) : LastSpr(r) = v(p + 7)
            LastReg(r) = v(p + 8) : APPenalty(r) = v(p + 9) : BattleStack(r) = v(p + 10) : BattleStackArt(r) = v(p + 11)
            BattleStackAir(r) = v(p + 12) : BattlePenalty(r) = v(p + 13) : SupplyLost(r) = v(p + 14) : SupplyKilled(r) = v(p + 15)
            PowerPointsLost(r) = v(p + 16) : PowerPointsKilled(r) = v(p + 17) : DammagePerRegime(r) = v(p + 18)
            p += 19
        Next
        Bridge = CType(info.GetValue("b", GetType(Boolean())), Boolean())
        LISorganicPercentage = CType(info.GetValue("p", GetType(Single())), Single())
        s = CType(info.GetValue("s", GetType(String())), String())
        Name = s(0) : SmallLabel = s(1) : LabelText1 = s(2) : LabelText2 = s(3)
        TempOwner = -1
    End Sub

    ''' <summary>
    ''' A hex of landscape type tLandscapeType with sprite tSpriteNr, holding per-regime data for
    ''' regimes 0 to tRegimeCount (none when tRegimeCount is -1), all of them with full data. The
    ''' hex starts unowned, without roads, rivers, locations or units.
    ''' </summary>
    Public Sub New(ByVal tLandscapeType As Integer, ByVal tSpriteNr As Integer, ByVal tRegimeCount As Integer)
        Dim n As Integer
        LandscapeType = tLandscapeType
        SpriteNr = tSpriteNr
        SpecialType = -1
        SpecialSprite = 0
        SpecialType2 = -1
        SpecialSprite2 = -1
        SpecialType3 = -1
        SpecialSprite3 = -1
        Name = ""
        Regime = -1
        OrigOwner = -1
        TempOwner = -1
        Location = -1
        Location2 = -1
        Location3 = -1
        CardUponConquest = -1
        For n = 0 To 5
            RoadType(n) = -1
            RiverType(n) = -1
        Next
        UnitCounter = -1
        ConnectionCount = -1
        HexLibVarCounter = -1
        SmallLabel = ""
        LabelText1 = ""
        LabelText2 = ""
        RegimeCount = -1
        RegimeFullCount = -1
        redimRegime(tRegimeCount, tRegimeCount)
    End Sub

    ''' <summary>
    ''' Same as LastLT(regnr): the landscape type regime regnr last saw here, -1 if never seen.
    ''' </summary>
    Public Function get_LastLT(ByVal regnr As Integer) As Integer
        Return LastLT(regnr)
    End Function

    ''' <summary>
    ''' Same as LastReg(regnr): the owner regime regnr last saw here, -1 if never seen.
    ''' </summary>
    Public Function get_LastReg(ByVal regnr As Integer) As Integer
        Return LastReg(regnr)
    End Function

    ''' <summary>
    ''' Sizes every per-regime array to slots 0 to tRegimeCount, keeping the values of the regimes
    ''' that remain. New slots start empty, with LastLT, LastSpr and LastReg at -1 (never seen).
    ''' tFullCount is the highest regime with full data.
    ''' </summary>
    Public Sub redimRegime(ByVal tRegimeCount As Integer, ByVal tFullCount As Integer)
        Dim n As Integer
        ReDim Preserve ShroudCounterList(tRegimeCount)
        ReDim Preserve ReconPts(tRegimeCount)
        ReDim Preserve ZocPts(tRegimeCount)
        ReDim Preserve Recon(tRegimeCount)
        ReDim Preserve HasSeen(tRegimeCount)
        ReDim Preserve KnownByRegime(tRegimeCount)
        ReDim Preserve LastLT(tRegimeCount)
        ReDim Preserve LastSpr(tRegimeCount)
        ReDim Preserve LastReg(tRegimeCount)
        ReDim Preserve APPenalty(tRegimeCount)
        ReDim Preserve BattleStack(tRegimeCount)
        ReDim Preserve BattleStackArt(tRegimeCount)
        ReDim Preserve BattleStackAir(tRegimeCount)
        ReDim Preserve BattlePenalty(tRegimeCount)
        ReDim Preserve SupplyLost(tRegimeCount)
        ReDim Preserve SupplyKilled(tRegimeCount)
        ReDim Preserve PowerPointsLost(tRegimeCount)
        ReDim Preserve PowerPointsKilled(tRegimeCount)
        ReDim Preserve DammagePerRegime(tRegimeCount)
        For n = RegimeCount + 1 To tRegimeCount
            LastLT(n) = -1
            LastSpr(n) = -1
            LastReg(n) = -1
        Next
        RegimeCount = tRegimeCount
        RegimeFullCount = tFullCount
    End Sub

    ''' <summary>
    ''' Adds the slot of regime nr, which must be RegimeCount + 1 (DataClass.AddRegime adds one
    ''' regime at a time). fullData says the regime keeps full data. With noRedimNecc the arrays are
    ''' only grown when they lack the slot.
    ''' </summary>
    Public Sub UNUSED_addnewregime(ByVal nr As Integer, ByVal fullData As Boolean, ByVal noRedimNecc As Boolean)
        Dim tFullCount As Integer
        tFullCount = RegimeFullCount
        If fullData Then tFullCount = nr
        If noRedimNecc AndAlso LastLT.GetUpperBound(0) >= nr Then
            LastLT(nr) = -1
            LastSpr(nr) = -1
            LastReg(nr) = -1
            RegimeCount = nr
            RegimeFullCount = tFullCount
        Else
            redimRegime(nr, tFullCount)
        End If
    End Sub

    ''' <summary>
    ''' Drops the slot of regime nr; the slots of higher regimes move down one. fullData says the
    ''' removed regime kept full data, which lowers RegimeFullCount; so does the removal of any
    ''' regime below it, as the full-data regimes above move down.
    ''' </summary>
    Public Sub removeregime(ByVal fullData As Boolean, ByVal nr As Integer)
        Dim n As Integer
        If nr < 0 Or nr > RegimeCount Then Exit Sub
        For n = nr To RegimeCount - 1
            ShroudCounterList(n) = ShroudCounterList(n + 1)
            ReconPts(n) = ReconPts(n + 1)
            ZocPts(n) = ZocPts(n + 1)
            Recon(n) = Recon(n + 1)
            HasSeen(n) = HasSeen(n + 1)
            KnownByRegime(n) = KnownByRegime(n + 1)
            LastLT(n) = LastLT(n + 1)
            LastSpr(n) = LastSpr(n + 1)
            LastReg(n) = LastReg(n + 1)
            APPenalty(n) = APPenalty(n + 1)
            BattleStack(n) = BattleStack(n + 1)
            BattleStackArt(n) = BattleStackArt(n + 1)
            BattleStackAir(n) = BattleStackAir(n + 1)
            BattlePenalty(n) = BattlePenalty(n + 1)
            SupplyLost(n) = SupplyLost(n + 1)
            SupplyKilled(n) = SupplyKilled(n + 1)
            PowerPointsLost(n) = PowerPointsLost(n + 1)
            PowerPointsKilled(n) = PowerPointsKilled(n + 1)
            DammagePerRegime(n) = DammagePerRegime(n + 1)
        Next
        If fullData Or nr < RegimeFullCount Then RegimeFullCount -= 1
        If RegimeFullCount > RegimeCount - 1 Then RegimeFullCount = RegimeCount - 1
        redimRegime(RegimeCount - 1, RegimeFullCount)
    End Sub

    Public Sub AddUnitToList(ByVal unr As Integer)
        UnitCounter += 1
        ReDim Preserve UnitList(UnitCounter)
        UnitList(UnitCounter) = unr
    End Sub

    ''' <summary>
    ''' Removes unit unr from the hex's list; later units move up one place. A unit not in the list
    ''' changes nothing.
    ''' </summary>
    Public Sub RemoveUnitFromList(ByVal unr As Integer)
        Dim n As Integer
        Dim found As Integer
        found = -1
        For n = 0 To UnitCounter
            If UnitList(n) = unr Then
                found = n
                Exit For
            End If
        Next
        If found = -1 Then Exit Sub
        For n = found To UnitCounter - 1
            UnitList(n) = UnitList(n + 1)
        Next
        UnitCounter -= 1
        If UnitCounter > -1 Then ReDim Preserve UnitList(UnitCounter)
    End Sub

    Public Sub RemoveConnection(ByVal nr As Integer)
        Dim n As Integer
        For n = nr To ConnectionCount - 1
            ConnectionMap(n) = ConnectionMap(n + 1)
        Next
        ConnectionCount -= 1
        If ConnectionCount > -1 Then ReDim Preserve ConnectionMap(ConnectionCount)
    End Sub

    Public Sub AddHexLibVar(ByVal libVarSlot As Integer, ByVal value As Integer)
        HexLibVarCounter += 1
        ReDim Preserve HexLibVarSlotNr(HexLibVarCounter)
        ReDim Preserve HexLibVarValue(HexLibVarCounter)
        HexLibVarSlotNr(HexLibVarCounter) = libVarSlot
        HexLibVarValue(HexLibVarCounter) = value
    End Sub

    ''' <summary>
    ''' Removes entry nr of the hex's library variable list.
    ''' </summary>
    Public Sub RemoveHexLibVar(ByVal nr As Integer)
        Dim n As Integer
        For n = nr To HexLibVarCounter - 1
            HexLibVarSlotNr(n) = HexLibVarSlotNr(n + 1)
            HexLibVarValue(n) = HexLibVarValue(n + 1)
        Next
        HexLibVarCounter -= 1
        If HexLibVarCounter > -1 Then
            ReDim Preserve HexLibVarSlotNr(HexLibVarCounter)
            ReDim Preserve HexLibVarValue(HexLibVarCounter)
        End If
    End Sub

    ''' <summary>
    ''' Removes every entry for library variable libVarSlot, so its value reads 0 again.
    ''' </summary>
    Public Sub RemoveHexLibVarSlotNr(ByVal libVarSlot As Integer)
        Dim n As Integer
        For n = HexLibVarCounter To 0 Step -1
            If HexLibVarSlotNr(n) = libVarSlot Then RemoveHexLibVar(n)
        Next
    End Sub

    ''' <summary>
    ''' The hex's value of library variable libVarSlot, 0 when the hex holds none (also for a slot
    ''' of -1, which FindLibVar gives for a missing variable).
    ''' </summary>
    Public Function GetHexLibVarValue(ByVal libVarSlot As Integer) As Integer
        Dim n As Integer
        For n = 0 To HexLibVarCounter
            If HexLibVarSlotNr(n) = libVarSlot Then Return HexLibVarValue(n)
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Sets the hex's value of library variable libVarSlot, adding an entry when it has none. A
    ''' negative slot (variable not found) is ignored.
    ''' </summary>
    Public Sub SetHexLibVarValue(ByVal libVarSlot As Integer, ByVal value As Integer)
        Dim n As Integer
        If libVarSlot < 0 Then Exit Sub
        For n = 0 To HexLibVarCounter
            If HexLibVarSlotNr(n) = libVarSlot Then
                HexLibVarValue(n) = value
                Exit Sub
            End If
        Next
        AddHexLibVar(libVarSlot, value)
    End Sub
End Class
