Imports System.Runtime.Serialization

''' <summary>
''' One unit on the map: its troops (SFList into DataClass.SFObj), stock, orders, logs and AI
''' state. Counters hold the highest used index and are -1 when the list is empty; the arrays keep
''' at least one slot.
''' </summary>
<Serializable()> Public Class UnitClass
    Implements ISerializable

    Public Name As String = ""
    ''' <summary>
    ''' X and Y are the unit's own hex and stay -1 until something places it. While OnBoard is above
    ''' -1, RealX and RealY answer the carrier's hex instead, so code that must find a carried unit
    ''' on the map should call those.
    ''' </summary>
    Public X As Integer = -1
    Public Y As Integer = -1
    Public Map As Integer = 0
    Public Regime As Integer = -1
    Public Historical As Integer = -1
    Public HistoricalSubPart As Integer = -1
    Public PreDef As Integer = -1
    ''' <summary>
    ''' Made new by the first constructor and replaced by the stored object when loading. The same
    ''' holds for items, lisInstructions and tempRequestItems, the other objects created in New.
    ''' </summary>
    Public LibId As LibIdClass
    Public IsHQ As Boolean = False
    Public HQ As Integer = -1
    Public items As ItemList
    ''' <summary>
    ''' SFCount, PassengerCounter, TransportCounter and LogCounter bound every loop over their
    ''' arrays. After a remove, an array can be longer than its counter plus one, so loops must stop
    ''' at the counter, not at the upper bound. Example: three troops and one RemoveSF leave SFCount
    ''' 1 with three slots.
    ''' </summary>
    Public SFCount As Integer = -1
    Public SFList(0) As Integer
    ''' <summary>
    ''' Index into Data.UnitObj of the unit carrying this one, -1 when it is not carried. RealX and
    ''' RealY follow it through carriers of carriers to the outermost unit.
    ''' </summary>
    Public OnBoard As Integer = -1
    Public PassengerCounter As Integer = -1
    Public PassengerList(0) As Integer
    Public TransportCounter As Integer = -1
    Public TransportList(0) As Integer
    Public attachedTo As Integer = -1
    Public moveMode As Integer = 0
    Public Red As Integer = 0
    Public Green As Integer = 0
    Public Blue As Integer = 0
    Public Supply As Integer = 0
    Public Reserve As Integer = 0
    Public SupplyConsume As Integer = 100
    Public SupplyIn As Integer = 0
    Public SupplyInReq As Integer = 0
    Public SupplyReq As Integer = 0
    Public SupplyOut As Integer = 0
    Public SupplyLost As Integer = 0
    Public supplyX As Integer = -1
    Public supplyY As Integer = -1
    Public supplyBaseSupplyIn As Integer = 0
    Public supplyBaseFuelIn As Integer = 0
    Public LastSupplyPercent As Integer = -1
    Public Fuel As Integer = 0
    Public FuelRequested As Integer = 0
    Public FuelReceived As Integer = 0
    Public FuelUsedMove As Integer = 0
    Public StockpileCurrent As Integer = 0
    Public StartPower As Integer = 0
    Public AirCap As Integer = 0
    Public LandCap As Integer = 0
    Public NavyCap As Integer = 0
    Public apReserve As Integer = 0
    Public SetAPToZero As Integer = 0
    Public LastAP As Integer = -1
    Public MoveAPSpent As Integer = 0
    Public offensiveCombat As Integer = 0
    Public defensiveCombat As Integer = 0
    Public DidMove As Boolean = False
    Public DidAttack As Boolean = False
    Public DidHQ As Boolean = False
    Public DidJustDLMsplit As Boolean = False
    Public breakContactFireDone As Boolean = False
    Public UnitIsGiven As Boolean = False
    Public Spotted As Boolean = False
    Public Identified As Boolean = False
    Public IsVirtual As Boolean = False
    Public cycleOrder As Integer = 0
    Public autoMoveX As Integer = -1
    Public autoMoveY As Integer = -1
    Public FreeCombatX As Integer = -1
    Public FreeCombatY As Integer = -1
    Public FreeCombatMap As Integer = -1
    Public OldX As Integer = -1
    Public OldY As Integer = -1
    Public FireBrigadeMode As Integer = 0
    Public defLineModeHisID As Integer = -1
    Public SODefendPercent As Integer = 50
    Public SOSupReqPercent As Integer = 100
    Public SOInterceptRdnStop As Integer = 100
    Public SOReplacementPercent As Integer = 100
    Public SOInterceptFire As Integer = 0
    Public lisInstructions As SimpleList
    Public txtLog As String = ""
    ''' <summary>
    ''' LogType, LogData1, LogData2 and LogData3 are parallel: entry i is the four values at index
    ''' i. AddLog, SetLog and ClearLogs change all four together, which keeps their lengths equal.
    ''' </summary>
    Public LogCounter As Integer = -1
    Public LogType(0) As Integer
    Public LogData1(0) As Integer
    Public LogData2(0) As Integer
    Public LogData3(0) As Integer
    Public AIid As Integer = 0
    Public AIGroup As Integer = -1
    Public AIAttack As Integer = -1
    Public AIAttackStyle As Integer = 0
    Public AIDefend As Integer = -1
    Public AIFallback As Integer = -1
    Public AIFollowup As Integer = -1
    Public AILeftFlank As Integer = -1
    Public AIRightFlank As Integer = -1
    Public AIBottleneck As Integer = 0
    Public AIUnitGoal As Integer = 0
    Public AIReserve As Boolean = False
    Public FinalX As Integer = -1
    Public FinalY As Integer = -1
    Public sandAIGroup As Integer = -1
    Public sandAISubfront As Integer = -1
    Public sandAItargetX As Integer = -1
    Public sandAItargetY As Integer = -1
    ' These five carry over from one turn's processing to the next, so they are saved.
    Public TempOwner As Integer = -1
    Public TempCapHQ As Integer = -1
    Public TempGroup As Integer = -1
    Public tempRequestItems As SimpleList
    Public tempLisStartHistory As Integer = 0

    ' Values below are worked out again each turn or AI pass and are not saved.
    Public AIPlanRef As Object
    Public TempAIString As String = ""
    Public TempCategory As Integer = 0
    Public TempCategory2 As Integer = 0
    Public TempCapType As Integer = 0
    Public TempType As Integer = -1
    Public TempTypeRoad As Integer = -1
    Public TempTheater As Integer = 0
    Public TempSlot As Integer = -1
    Public TempX As Integer = -1
    Public TempY As Integer = -1
    Public TempStrategic As Boolean = False
    Public TempTopUnit As Boolean = False
    Public TempProtector As Boolean = False
    Public TempAttacked As Boolean = False
    Public TempEncircled As Integer = 0
    Public TempArtDam As Integer = 0
    Public TempUnitAP As Integer = 0
    Public TempUnitPower As Integer = 0
    Public TempUnitPowerAbs As Integer = 0
    Public TempUnitPowerWithoutMatrixAbs As Integer = 0
    Public TempCombatImprovePercent As Integer = 0
    Public TempLisItemPercentage As Integer = 0
    Public TempJustArrivedFromReserve As Boolean = False
    Public TempUnitSelectable As Boolean = False
    Public tempCanAttack As Boolean = False
    Public tempCanAttack2 As Boolean = False
    Public tempHardAtt As Integer = 0
    Public tempSoftAtt As Integer = 0
    Public tempHardPerc As Integer = 0
    Public tempSoftPerc As Integer = 0
    ''' <summary>
    ''' Neither constructor creates these reference fields. They are Nothing on a new unit and after
    ''' loading until other code assigns them.
    ''' </summary>
    Public tempCoords As CoordList
    Public tempComplexCoords As ComplexCoordList
    Public tempHandledItems As SimpleList
    Public tempMaxItems As SimpleList
    ''' <summary>
    ''' The only field Kill releases.
    ''' </summary>
    Public tempSFTypeBitmap As Bitmap

    ''' <summary>
    ''' The argument is not used. The unit starts off the map with no troops, no HQ and no
    ''' historical unit; DataClass.AddUnit places it.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        ' Only these four objects are created here; every other field keeps the default given in
        ' its declaration.
        LibId = New LibIdClass
        items = New ItemList
        lisInstructions = New SimpleList
        tempRequestItems = New SimpleList
    End Sub

    ''' <summary>
    ''' Appends SF nr to this unit's troops.
    ''' </summary>
    Public Sub AddSF(ByVal nr As Integer)
        ' There is no duplicate check. Adding the same SF twice gives two entries, and RemoveSF
        ' takes out only the first of them.
        SFCount = SFCount + 1
        ' ReDim Preserve sets the length to exactly SFCount + 1, so after a removal it also trims
        ' the leftover slot. Example: slots {4, 9, 9} with SFCount 1; AddSF(6) makes SFCount 2 and
        ' the array {4, 9, 6}.
        ReDim Preserve SFList(SFCount)
        SFList(SFCount) = nr
    End Sub

    ''' <summary>
    ''' Takes SF nr (the SF number, not the list index) out of the list; later entries move down.
    ''' The array keeps its length, so a caller looping to the old counter can still read every
    ''' slot. The same holds for RemovePassenger and RemoveTransport.
    ''' </summary>
    Public Sub RemoveSF(ByVal nr As Integer)
        Dim i As Integer
        Dim found As Integer

        ' The first slot holding nr is taken. With SFCount -1 the loop does not run, found stays
        ' -1 and the list is left as it is.
        found = -1
        For i = 0 To SFCount
            If SFList(i) = nr Then
                found = i
                Exit For
            End If
        Next
        If found = -1 Then Exit Sub
        ' Each later entry moves down one slot, keeping the order. Example: {4, 7, 9} with SFCount
        ' 2 and RemoveSF(7): found is 1 and slot 1 gets 9, giving {4, 9, 9} with SFCount 1. Slot 2
        ' keeps its old 9 but lies past the counter. Removing the last entry skips this loop.
        For i = found To SFCount - 1
            SFList(i) = SFList(i + 1)
        Next
        SFCount = SFCount - 1
    End Sub

    ''' <summary>
    ''' Only the list changes here. Neither this method nor RemovePassenger sets the passenger's
    ''' OnBoard, so callers must keep the two in step.
    ''' </summary>
    Public Sub AddPassenger(ByVal unr As Integer)
        PassengerCounter = PassengerCounter + 1
        ReDim Preserve PassengerList(PassengerCounter)
        PassengerList(PassengerCounter) = unr
    End Sub

    ''' <summary>
    ''' Takes unit unr (the unit number) off the passenger list.
    ''' </summary>
    Public Sub RemovePassenger(ByVal unr As Integer)
        Dim i As Integer
        Dim found As Integer

        ' Same search and shift as RemoveSF; a unit number not on the list leaves the list and
        ' counter unchanged.
        found = -1
        For i = 0 To PassengerCounter
            If PassengerList(i) = unr Then
                found = i
                Exit For
            End If
        Next
        If found = -1 Then Exit Sub
        For i = found To PassengerCounter - 1
            PassengerList(i) = PassengerList(i + 1)
        Next
        PassengerCounter = PassengerCounter - 1
    End Sub

    ''' <summary>
    ''' Registers unit unr as attached to this transporting unit.
    ''' </summary>
    Public Sub AddTransport(ByVal unr As Integer)
        TransportCounter = TransportCounter + 1
        ReDim Preserve TransportList(TransportCounter)
        TransportList(TransportCounter) = unr
    End Sub

    ''' <summary>
    ''' Undoes AddTransport with the search and shift of RemoveSF; only the first matching entry is
    ''' removed.
    ''' </summary>
    Public Sub RemoveTransport(ByVal unr As Integer)
        Dim i As Integer
        Dim found As Integer

        found = -1
        For i = 0 To TransportCounter
            If TransportList(i) = unr Then
                found = i
                Exit For
            End If
        Next
        If found = -1 Then Exit Sub
        For i = found To TransportCounter - 1
            TransportList(i) = TransportList(i + 1)
        Next
        TransportCounter = TransportCounter - 1
    End Sub

    ''' <summary>
    ''' A unit carried by another (OnBoard > -1) stands where its carrier stands.
    ''' </summary>
    Public Function RealX(ByVal tgame As GameClass) As Integer
        ' Recursive, one carrier up per step. Example: unit 5 has OnBoard 2, and unit 2 has
        ' OnBoard -1 and X 10, so RealX of unit 5 answers 10 whatever unit 5's own X is.
        If OnBoard > -1 Then Return tgame.Data.UnitObj(OnBoard).RealX(tgame)
        Return X
    End Function

    Public Function RealY(ByVal tgame As GameClass) As Integer
        If OnBoard > -1 Then Return tgame.Data.UnitObj(OnBoard).RealY(tgame)
        Return Y
    End Function

    ''' <summary>
    ''' Appends one log entry. The same type and data may be logged more than once; readers sum
    ''' the entries they want.
    ''' </summary>
    Public Sub AddLog(ByVal typ As Integer, ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer)
        ' All four arrays grow to LogCounter + 1 together, which also trims any slots that SetLog
        ' left past the counter.
        LogCounter = LogCounter + 1
        ReDim Preserve LogType(LogCounter)
        ReDim Preserve LogData1(LogCounter)
        ReDim Preserve LogData2(LogCounter)
        ReDim Preserve LogData3(LogCounter)
        LogType(LogCounter) = typ
        LogData1(LogCounter) = data1
        LogData2(LogCounter) = data2
        LogData3(LogCounter) = data3
    End Sub

    ''' <summary>
    ''' Replaces all entries of this type, data1 and data2 by a single entry holding data3.
    ''' </summary>
    Public Sub SetLog(ByVal typ As Integer, ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer)
        Dim i As Integer
        Dim i2 As Integer

        ' Walks down from the last entry so a removal only shifts entries already checked.
        ' Example: types {A, A, B} with A removed: i 2 keeps B, i 1 removes to give {A, B}, and i
        ' 0 removes to give {B}. A forward walk would skip the A shifted into slot 0.
        For i = LogCounter To 0 Step -1
            If LogType(i) = typ And LogData1(i) = data1 And LogData2(i) = data2 Then
                For i2 = i To LogCounter - 1
                    LogType(i2) = LogType(i2 + 1)
                    LogData1(i2) = LogData1(i2 + 1)
                    LogData2(i2) = LogData2(i2 + 1)
                    LogData3(i2) = LogData3(i2 + 1)
                Next
                ' The data3 values of the removed entries are dropped, not added to the new one.
                ' The arrays keep their length until AddLog resizes them.
                LogCounter = LogCounter - 1
            End If
        Next
        ' Runs whether or not anything matched, so SetLog on an unlogged key simply adds it, and
        ' the new entry is always last.
        AddLog(typ, data1, data2, data3)
    End Sub

    ''' <summary>
    ''' Sum of LogData3 over the entries of this type whose LogData1 is data1; 0 when there are none.
    ''' </summary>
    Public Function CheckLogReturnData3(ByVal typ As Integer, ByVal data1 As Integer) As Integer
        Dim i As Integer
        Dim total As Integer

        ' data2 is not compared, so entries that differ only in data2 are summed together.
        ' Example: entries (3, 1, 5, 10) and (3, 1, 6, 4) give 14 for CheckLogReturnData3(3, 1).
        total = 0
        For i = 0 To LogCounter
            If LogType(i) = typ And LogData1(i) = data1 Then total = total + LogData3(i)
        Next
        Return total
    End Function

    Public Sub ClearLogs()
        ' Returns the logs to the empty state of a new unit: counter -1 and one slot per array.
        ' txtLog is not touched.
        LogCounter = -1
        ReDim LogType(0)
        ReDim LogData1(0)
        ReDim LogData2(0)
        ReDim LogData3(0)
    End Sub

    ''' <summary>
    ''' Units load no sprites of their own.
    ''' </summary>
    Public Sub LoadSprites()
    End Sub

    ''' <summary>
    ''' Frees the cached troop type bitmap.
    ''' </summary>
    Public Sub Kill()
        If Not IsNothing(tempSFTypeBitmap) Then
            tempSFTypeBitmap.Dispose()
            ' Clearing the field makes a second Kill do nothing instead of disposing again.
            tempSFTypeBitmap = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Every key written here is read back under the same name in the constructor below. The
    ''' values grouped last in the field list (AI and drawing scratch values) are not written and
    ''' start at their declared defaults after loading.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        ' Keys are the field names as literals, and the loading constructor reads each by the same
        ' string. Renaming a key on one side alone makes loading fail.
        info.AddValue("Name", Name)
        info.AddValue("X", X)
        info.AddValue("Y", Y)
        info.AddValue("Map", Map)
        info.AddValue("Regime", Regime)
        info.AddValue("Historical", Historical)
        info.AddValue("HistoricalSubPart", HistoricalSubPart)
        info.AddValue("PreDef", PreDef)
        ' LibId, items, lisInstructions and tempRequestItems are added as objects, so the
        ' formatter writes their classes too and those classes must themselves be serializable.
        info.AddValue("LibId", LibId)
        info.AddValue("IsHQ", IsHQ)
        info.AddValue("HQ", HQ)
        info.AddValue("items", items)
        info.AddValue("SFCount", SFCount)
        ' The whole array is written, slots past SFCount included; the same goes for the
        ' passenger, transport and log arrays.
        info.AddValue("SFList", SFList)
        info.AddValue("OnBoard", OnBoard)
        info.AddValue("PassengerCounter", PassengerCounter)
        info.AddValue("PassengerList", PassengerList)
        info.AddValue("TransportCounter", TransportCounter)
        info.AddValue("TransportList", TransportList)
        info.AddValue("attachedTo", attachedTo)
        info.AddValue("moveMode", moveMode)
        info.AddValue("Red", Red)
        info.AddValue("Green", Green)
        info.AddValue("Blue", Blue)
        info.AddValue("Supply", Supply)
        info.AddValue("Reserve", Reserve)
        info.AddValue("SupplyConsume", SupplyConsume)
        info.AddValue("SupplyIn", SupplyIn)
        info.AddValue("SupplyInReq", SupplyInReq)
        info.AddValue("SupplyReq", SupplyReq)
        info.AddValue("SupplyOut", SupplyOut)
        info.AddValue("SupplyLost", SupplyLost)
        info.AddValue("supplyX", supplyX)
        info.AddValue("supplyY", supplyY)
        info.AddValue("supplyBaseSupplyIn", supplyBaseSupplyIn)
        info.AddValue("supplyBaseFuelIn", supplyBaseFuelIn)
        info.AddValue("LastSupplyPercent", LastSupplyPercent)
        info.AddValue("Fuel", Fuel)
        info.AddValue("FuelRequested", FuelRequested)
        info.AddValue("FuelReceived", FuelReceived)
        info.AddValue("FuelUsedMove", FuelUsedMove)
        info.AddValue("StockpileCurrent", StockpileCurrent)
        info.AddValue("StartPower", StartPower)
        info.AddValue("AirCap", AirCap)
        info.AddValue("LandCap", LandCap)
        info.AddValue("NavyCap", NavyCap)
        info.AddValue("apReserve", apReserve)
        info.AddValue("SetAPToZero", SetAPToZero)
        info.AddValue("LastAP", LastAP)
        info.AddValue("MoveAPSpent", MoveAPSpent)
        info.AddValue("offensiveCombat", offensiveCombat)
        info.AddValue("defensiveCombat", defensiveCombat)
        info.AddValue("DidMove", DidMove)
        info.AddValue("DidAttack", DidAttack)
        info.AddValue("DidHQ", DidHQ)
        info.AddValue("DidJustDLMsplit", DidJustDLMsplit)
        info.AddValue("breakContactFireDone", breakContactFireDone)
        info.AddValue("UnitIsGiven", UnitIsGiven)
        info.AddValue("Spotted", Spotted)
        info.AddValue("Identified", Identified)
        info.AddValue("IsVirtual", IsVirtual)
        info.AddValue("cycleOrder", cycleOrder)
        info.AddValue("autoMoveX", autoMoveX)
        info.AddValue("autoMoveY", autoMoveY)
        info.AddValue("FreeCombatX", FreeCombatX)
        info.AddValue("FreeCombatY", FreeCombatY)
        info.AddValue("FreeCombatMap", FreeCombatMap)
        info.AddValue("OldX", OldX)
        info.AddValue("OldY", OldY)
        info.AddValue("FireBrigadeMode", FireBrigadeMode)
        info.AddValue("defLineModeHisID", defLineModeHisID)
        info.AddValue("SODefendPercent", SODefendPercent)
        info.AddValue("SOSupReqPercent", SOSupReqPercent)
        info.AddValue("SOInterceptRdnStop", SOInterceptRdnStop)
        info.AddValue("SOReplacementPercent", SOReplacementPercent)
        info.AddValue("SOInterceptFire", SOInterceptFire)
        info.AddValue("lisInstructions", lisInstructions)
        info.AddValue("txtLog", txtLog)
        info.AddValue("LogCounter", LogCounter)
        info.AddValue("LogType", LogType)
        info.AddValue("LogData1", LogData1)
        info.AddValue("LogData2", LogData2)
        info.AddValue("LogData3", LogData3)
        info.AddValue("AIid", AIid)
        info.AddValue("AIGroup", AIGroup)
        info.AddValue("AIAttack", AIAttack)
        info.AddValue("AIAttackStyle", AIAttackStyle)
        info.AddValue("AIDefend", AIDefend)
        info.AddValue("AIFallback", AIFallback)
        info.AddValue("AIFollowup", AIFollowup)
        info.AddValue("AILeftFlank", AILeftFlank)
        info.AddValue("AIRightFlank", AIRightFlank)
        info.AddValue("AIBottleneck", AIBottleneck)
        info.AddValue("AIUnitGoal", AIUnitGoal)
        info.AddValue("AIReserve", AIReserve)
        info.AddValue("FinalX", FinalX)
        info.AddValue("FinalY", FinalY)
        info.AddValue("sandAIGroup", sandAIGroup)
        info.AddValue("sandAISubfront", sandAISubfront)
        info.AddValue("sandAItargetX", sandAItargetX)
        info.AddValue("sandAItargetY", sandAItargetY)
        info.AddValue("TempOwner", TempOwner)
        info.AddValue("TempCapHQ", TempCapHQ)
        info.AddValue("TempGroup", TempGroup)
        info.AddValue("tempRequestItems", tempRequestItems)
        info.AddValue("tempLisStartHistory", tempLisStartHistory)
    End Sub

    ''' <summary>
    ''' Called by the formatter on load. Field initializers run before this body, so the unsaved
    ''' fields start at their declared values. Each Get throws a SerializationException when its key
    ''' is absent, so every key read here must be present in the stored data.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        X = info.GetInt32("X")
        Y = info.GetInt32("Y")
        Map = info.GetInt32("Map")
        Regime = info.GetInt32("Regime")
        Historical = info.GetInt32("Historical")
        HistoricalSubPart = info.GetInt32("HistoricalSubPart")
        PreDef = info.GetInt32("PreDef")
        ' DirectCast throws InvalidCastException unless the stored object is a LibIdClass or
        ' derives from it; the other object reads below behave the same.
        LibId = DirectCast(info.GetValue("LibId", GetType(LibIdClass)), LibIdClass)
        IsHQ = info.GetBoolean("IsHQ")
        HQ = info.GetInt32("HQ")
        items = DirectCast(info.GetValue("items", GetType(ItemList)), ItemList)
        ' Lookups go by name, so the order of these reads need not match the order of the AddValue
        ' calls.
        SFCount = info.GetInt32("SFCount")
        ' The loaded array replaces the declared one-slot array. It has whatever length was saved,
        ' which may exceed SFCount + 1.
        SFList = DirectCast(info.GetValue("SFList", GetType(Integer())), Integer())
        OnBoard = info.GetInt32("OnBoard")
        PassengerCounter = info.GetInt32("PassengerCounter")
        PassengerList = DirectCast(info.GetValue("PassengerList", GetType(Integer())), Integer())
        TransportCounter = info.GetInt32("TransportCounter")
        TransportList = DirectCast(info.GetValue("TransportList", GetType(Integer())), Integer())
        attachedTo = info.GetInt32("attachedTo")
        moveMode = info.GetInt32("moveMode")
        Red = info.GetInt32("Red")
        Green = info.GetInt32("Green")
        Blue = info.GetInt32("Blue")
        Supply = info.GetInt32("Supply")
        Reserve = info.GetInt32("Reserve")
        SupplyConsume = info.GetInt32("SupplyConsume")
        SupplyIn = info.GetInt32("SupplyIn")
        SupplyInReq = info.GetInt32("SupplyInReq")
        SupplyReq = info.GetInt32("SupplyReq")
        SupplyOut = info.GetInt32("SupplyOut")
        SupplyLost = info.GetInt32("SupplyLost")
        supplyX = info.GetInt32("supplyX")
        supplyY = info.GetInt32("supplyY")
        supplyBaseSupplyIn = info.GetInt32("supplyBaseSupplyIn")
        supplyBaseFuelIn = info.GetInt32("supplyBaseFuelIn")
        LastSupplyPercent = info.GetInt32("LastSupplyPercent")
        Fuel = info.GetInt32("Fuel")
        FuelRequested = info.GetInt32("FuelRequested")
        FuelReceived = info.GetInt32("FuelReceived")
        FuelUsedMove = info.GetInt32("FuelUsedMove")
        StockpileCurrent = info.GetInt32("StockpileCurrent")
        StartPower = info.GetInt32("StartPower")
        AirCap = info.GetInt32("AirCap")
        LandCap = info.GetInt32("LandCap")
        NavyCap = info.GetInt32("NavyCap")
        apReserve = info.GetInt32("apReserve")
        SetAPToZero = info.GetInt32("SetAPToZero")
        LastAP = info.GetInt32("LastAP")
        MoveAPSpent = info.GetInt32("MoveAPSpent")
        offensiveCombat = info.GetInt32("offensiveCombat")
        defensiveCombat = info.GetInt32("defensiveCombat")
        DidMove = info.GetBoolean("DidMove")
        DidAttack = info.GetBoolean("DidAttack")
        DidHQ = info.GetBoolean("DidHQ")
        DidJustDLMsplit = info.GetBoolean("DidJustDLMsplit")
        breakContactFireDone = info.GetBoolean("breakContactFireDone")
        UnitIsGiven = info.GetBoolean("UnitIsGiven")
        Spotted = info.GetBoolean("Spotted")
        Identified = info.GetBoolean("Identified")
        IsVirtual = info.GetBoolean("IsVirtual")
        cycleOrder = info.GetInt32("cycleOrder")
        autoMoveX = info.GetInt32("autoMoveX")
        autoMoveY = info.GetInt32("autoMoveY")
        FreeCombatX = info.GetInt32("FreeCombatX")
        FreeCombatY = info.GetInt32("FreeCombatY")
        FreeCombatMap = info.GetInt32("FreeCombatMap")
        OldX = info.GetInt32("OldX")
        OldY = info.GetInt32("OldY")
        FireBrigadeMode = info.GetInt32("FireBrigadeMode")
        defLineModeHisID = info.GetInt32("defLineModeHisID")
        SODefendPercent = info.GetInt32("SODefendPercent")
        SOSupReqPercent = info.GetInt32("SOSupReqPercent")
        SOInterceptRdnStop = info.GetInt32("SOInterceptRdnStop")
        SOReplacementPercent = info.GetInt32("SOReplacementPercent")
        SOInterceptFire = info.GetInt32("SOInterceptFire")
        lisInstructions = DirectCast(info.GetValue("lisInstructions", GetType(SimpleList)), SimpleList)
        txtLog = info.GetString("txtLog")
        LogCounter = info.GetInt32("LogCounter")
        LogType = DirectCast(info.GetValue("LogType", GetType(Integer())), Integer())
        LogData1 = DirectCast(info.GetValue("LogData1", GetType(Integer())), Integer())
        LogData2 = DirectCast(info.GetValue("LogData2", GetType(Integer())), Integer())
        LogData3 = DirectCast(info.GetValue("LogData3", GetType(Integer())), Integer())
        AIid = info.GetInt32("AIid")
        AIGroup = info.GetInt32("AIGroup")
        AIAttack = info.GetInt32("AIAttack")
        AIAttackStyle = info.GetInt32("AIAttackStyle")
        AIDefend = info.GetInt32("AIDefend")
        AIFallback = info.GetInt32("AIFallback")
        AIFollowup = info.GetInt32("AIFollowup")
        AILeftFlank = info.GetInt32("AILeftFlank")
        AIRightFlank = info.GetInt32("AIRightFlank")
        AIBottleneck = info.GetInt32("AIBottleneck")
        AIUnitGoal = info.GetInt32("AIUnitGoal")
        AIReserve = info.GetBoolean("AIReserve")
        FinalX = info.GetInt32("FinalX")
        FinalY = info.GetInt32("FinalY")
        sandAIGroup = info.GetInt32("sandAIGroup")
        sandAISubfront = info.GetInt32("sandAISubfront")
        sandAItargetX = info.GetInt32("sandAItargetX")
        sandAItargetY = info.GetInt32("sandAItargetY")
        TempOwner = info.GetInt32("TempOwner")
        TempCapHQ = info.GetInt32("TempCapHQ")
        TempGroup = info.GetInt32("TempGroup")
        ' tempRequestItems is one of the saved carry-over values, so it is read back here rather
        ' than made new as in the first constructor.
        tempRequestItems = DirectCast(info.GetValue("tempRequestItems", GetType(SimpleList)), SimpleList)
        tempLisStartHistory = info.GetInt32("tempLisStartHistory")
    End Sub
End Class
