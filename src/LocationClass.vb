Imports System.Runtime.Serialization

''' <summary>
''' A location (city, base, structure) on a hex: its type, production slots, supply stock and
''' logs. Log counters hold the highest used index and are -1 when empty.
''' </summary>
<Serializable()> Public Class LocationClass
    Implements ISerializable

    Public Name As String = ""
    Public X As Integer = -1
    Public Y As Integer = -1
    Public Map As Integer = 0
    Public ID As Integer = -1
    Public Type As Integer = 0
    Public People As Integer = 0
    Public HQ As Integer = -1
    Public LocSlot As Integer = 1
    ''' <summary>
    ''' The public constructor creates an empty list; loading replaces it with the saved one.
    ''' </summary>
    Public items As ItemList
    ''' <summary>
    ''' Production, ProdPercent and ProdPointRemainder are parallel per production slot, with
    ''' indices 0 to 3 (upper bound 3 gives four elements). ProdPercent and ProdPointRemainder start
    ''' at 0.
    ''' </summary>
    Public Production(3) As Integer
    Public ProdPercent(3) As Integer
    Public ProdPointRemainder(3) As Integer
    Public StructuralPts As Integer = 0
    Public startTurnStructuralPts As Integer = 0
    Public isAirfield As Boolean = False
    Public tempAirfieldLevel As Integer = 0
    Public supply As Integer = 0
    Public fuel As Integer = 0
    Public supplyBaseMode As Integer = 0
    Public supplyBaseFixed As Integer = 0
    Public supplyReq As Integer = 0
    Public fuelReq As Integer = 0
    Public supplyIn As Integer = 0
    Public fuelIn As Integer = 0
    Public supplyOutUnits As Integer = 0
    Public fuelOutUnits As Integer = 0
    Public supplyOutBases As Integer = 0
    Public fuelOutBases As Integer = 0
    Public supplyEvacuated As Integer = 0
    Public fuelEvacuated As Integer = 0
    Public supplyDestroyed As Integer = 0
    Public fuelDestroyed As Integer = 0
    Public supplyExcess As Integer = 0
    Public fuelExcess As Integer = 0
    ''' <summary>
    ''' LogCounter and the four Log arrays go together: entry i is LogType(i), LogData1(i),
    ''' LogData2(i), LogData3(i). After AddLog, SetLog or ClearLogs the arrays hold exactly
    ''' LogCounter + 1 elements, or one unused element when LogCounter is -1.
    ''' </summary>
    Public LogCounter As Integer = -1
    Public LogType(0) As Integer
    Public LogData1(0) As Integer
    Public LogData2(0) As Integer
    Public LogData3(0) As Integer
    ''' <summary>
    ''' Both lists are saved and loaded despite the temp prefix, unlike the fields grouped below.
    ''' </summary>
    Public tempRequestItems As SimpleList
    Public tempReserveItems As SimpleList

    ' Values below are worked out again each turn and are not saved.
    Public TempProdPredict(3) As Integer
    ''' <summary>
    ''' tempLIS, tempLISfreeAP and tempHandledItems are set by neither constructor, so they are
    ''' Nothing after construction and after loading until other code assigns them.
    ''' </summary>
    Public tempLIS As SimpleList
    Public tempLISfreeAP As SimpleList
    Public tempHandledItems As SimpleList

    ''' <summary>
    ''' The argument is not used. All four production slots start empty (-1).
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        Dim i As Integer

        items = New ItemList
        ' The loop bound 3 matches the declared upper bound of Production.
        For i = 0 To 3
            Production(i) = -1
        Next
    End Sub

    ''' <summary>
    ''' Appends one log entry; the same type and data may be logged more than once.
    ''' </summary>
    Public Sub AddLog(ByVal typ As Integer, ByVal data1 As Integer, ByVal data2 As Integer, ByVal data3 As Integer)
        ' Each call copies all four arrays to grow them by one. Starting from LogCounter -1, the
        ' first call makes it 0, keeps length 1 and writes index 0.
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

        ' The walk runs backwards so that removing entry i cannot skip an unchecked entry;
        ' shifting only moves entries above i, which were already checked. Example with matches A
        ' at 0 and 2 and B at 1: i = 2 drops the last A, i = 1 keeps B, i = 0 drops the first A
        ' and moves B to 0. AddLog then puts the new entry at 1, leaving [B, new].
        For i = LogCounter To 0 Step -1
            If LogType(i) = typ And LogData1(i) = data1 And LogData2(i) = data2 Then
                ' Only the counter shrinks here, not the arrays. The stale tail is cut off when
                ' AddLog resizes the arrays to LogCounter + 1.
                For i2 = i To LogCounter - 1
                    LogType(i2) = LogType(i2 + 1)
                    LogData1(i2) = LogData1(i2 + 1)
                    LogData2(i2) = LogData2(i2 + 1)
                    LogData3(i2) = LogData3(i2 + 1)
                Next
                LogCounter = LogCounter - 1
            End If
        Next
        ' The new entry always lands last, even if the replaced one sat earlier, so log order
        ' reflects the time of the latest set.
        AddLog(typ, data1, data2, data3)
    End Sub

    ''' <summary>
    ''' Without onlyRange every entry goes; with it only the entries whose type lies from fromType
    ''' to toType.
    ''' </summary>
    Public Sub ClearLogs(Optional ByVal onlyRange As Boolean = False, Optional ByVal fromType As Integer = 0, Optional ByVal toType As Integer = 0)
        Dim i As Integer
        Dim i2 As Integer

        ' The same backward removal as in SetLog, so every entry is checked once even while later
        ' entries shift down.
        For i = LogCounter To 0 Step -1
            ' The range is inclusive at both ends, so fromType 2 and toType 4 removes types 2, 3
            ' and 4. If fromType is above toType, nothing matches. Without onlyRange the test is
            ' true for every entry.
            If Not onlyRange Or (LogType(i) >= fromType And LogType(i) <= toType) Then
                For i2 = i To LogCounter - 1
                    LogType(i2) = LogType(i2 + 1)
                    LogData1(i2) = LogData1(i2 + 1)
                    LogData2(i2) = LogData2(i2 + 1)
                    LogData3(i2) = LogData3(i2 + 1)
                Next
                LogCounter = LogCounter - 1
            End If
        Next
        ' Trims the arrays to the remaining entries. When none remain, it keeps one element so
        ' that the arrays are never empty, matching the state after construction.
        If LogCounter > -1 Then
            ReDim Preserve LogType(LogCounter)
            ReDim Preserve LogData1(LogCounter)
            ReDim Preserve LogData2(LogCounter)
            ReDim Preserve LogData3(LogCounter)
        Else
            ReDim LogType(0)
            ReDim LogData1(0)
            ReDim LogData2(0)
            ReDim LogData3(0)
        End If
    End Sub

    ''' <summary>
    ''' Locations draw through their location type and hold no sprites of their own.
    ''' </summary>
    Public Sub LoadSprites()
    End Sub

    Public Sub Kill()
    End Sub

    ''' <summary>
    ''' Every key written here is read back under the same name in the constructor below. The
    ''' values grouped last in the field list are not written and start empty after loading.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        ' Each value is stored under a key spelled like its field, and enums are absent, so every
        ' value here is a plain Integer, Boolean, String, array or serializable list.
        info.AddValue("Name", Name)
        info.AddValue("X", X)
        info.AddValue("Y", Y)
        info.AddValue("Map", Map)
        info.AddValue("ID", ID)
        info.AddValue("Type", Type)
        info.AddValue("People", People)
        info.AddValue("HQ", HQ)
        info.AddValue("LocSlot", LocSlot)
        info.AddValue("items", items)
        info.AddValue("Production", Production)
        info.AddValue("ProdPercent", ProdPercent)
        info.AddValue("ProdPointRemainder", ProdPointRemainder)
        info.AddValue("StructuralPts", StructuralPts)
        info.AddValue("startTurnStructuralPts", startTurnStructuralPts)
        info.AddValue("isAirfield", isAirfield)
        info.AddValue("tempAirfieldLevel", tempAirfieldLevel)
        info.AddValue("supply", supply)
        info.AddValue("fuel", fuel)
        info.AddValue("supplyBaseMode", supplyBaseMode)
        info.AddValue("supplyBaseFixed", supplyBaseFixed)
        info.AddValue("supplyReq", supplyReq)
        info.AddValue("fuelReq", fuelReq)
        info.AddValue("supplyIn", supplyIn)
        info.AddValue("fuelIn", fuelIn)
        info.AddValue("supplyOutUnits", supplyOutUnits)
        info.AddValue("fuelOutUnits", fuelOutUnits)
        info.AddValue("supplyOutBases", supplyOutBases)
        info.AddValue("fuelOutBases", fuelOutBases)
        info.AddValue("supplyEvacuated", supplyEvacuated)
        info.AddValue("fuelEvacuated", fuelEvacuated)
        info.AddValue("supplyDestroyed", supplyDestroyed)
        info.AddValue("fuelDestroyed", fuelDestroyed)
        info.AddValue("supplyExcess", supplyExcess)
        info.AddValue("fuelExcess", fuelExcess)
        ' LogCounter is saved next to the arrays, which after the log methods hold exactly the
        ' entries in use plus no more than the one spare slot of an empty log.
        info.AddValue("LogCounter", LogCounter)
        info.AddValue("LogType", LogType)
        info.AddValue("LogData1", LogData1)
        info.AddValue("LogData2", LogData2)
        info.AddValue("LogData3", LogData3)
        info.AddValue("tempRequestItems", tempRequestItems)
        info.AddValue("tempReserveItems", tempReserveItems)
    End Sub

    ''' <summary>
    ''' Field initializers run before this body as well, so TempProdPredict comes back as a fresh
    ''' four-element array. Every saved field is then overwritten by its stored value.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Name = info.GetString("Name")
        X = info.GetInt32("X")
        Y = info.GetInt32("Y")
        Map = info.GetInt32("Map")
        ID = info.GetInt32("ID")
        Type = info.GetInt32("Type")
        People = info.GetInt32("People")
        HQ = info.GetInt32("HQ")
        LocSlot = info.GetInt32("LocSlot")
        items = DirectCast(info.GetValue("items", GetType(ItemList)), ItemList)
        ' The loaded arrays replace the initial four-element ones, so their lengths are those that
        ' were saved.
        Production = DirectCast(info.GetValue("Production", GetType(Integer())), Integer())
        ProdPercent = DirectCast(info.GetValue("ProdPercent", GetType(Integer())), Integer())
        ProdPointRemainder = DirectCast(info.GetValue("ProdPointRemainder", GetType(Integer())), Integer())
        StructuralPts = info.GetInt32("StructuralPts")
        startTurnStructuralPts = info.GetInt32("startTurnStructuralPts")
        isAirfield = info.GetBoolean("isAirfield")
        tempAirfieldLevel = info.GetInt32("tempAirfieldLevel")
        supply = info.GetInt32("supply")
        fuel = info.GetInt32("fuel")
        supplyBaseMode = info.GetInt32("supplyBaseMode")
        supplyBaseFixed = info.GetInt32("supplyBaseFixed")
        supplyReq = info.GetInt32("supplyReq")
        fuelReq = info.GetInt32("fuelReq")
        supplyIn = info.GetInt32("supplyIn")
        fuelIn = info.GetInt32("fuelIn")
        supplyOutUnits = info.GetInt32("supplyOutUnits")
        fuelOutUnits = info.GetInt32("fuelOutUnits")
        supplyOutBases = info.GetInt32("supplyOutBases")
        fuelOutBases = info.GetInt32("fuelOutBases")
        supplyEvacuated = info.GetInt32("supplyEvacuated")
        fuelEvacuated = info.GetInt32("fuelEvacuated")
        supplyDestroyed = info.GetInt32("supplyDestroyed")
        fuelDestroyed = info.GetInt32("fuelDestroyed")
        supplyExcess = info.GetInt32("supplyExcess")
        fuelExcess = info.GetInt32("fuelExcess")
        ' The counter must stay matched to the four arrays read next, since AddLog and the removal
        ' loops index them up to LogCounter.
        LogCounter = info.GetInt32("LogCounter")
        LogType = DirectCast(info.GetValue("LogType", GetType(Integer())), Integer())
        LogData1 = DirectCast(info.GetValue("LogData1", GetType(Integer())), Integer())
        LogData2 = DirectCast(info.GetValue("LogData2", GetType(Integer())), Integer())
        LogData3 = DirectCast(info.GetValue("LogData3", GetType(Integer())), Integer())
        tempRequestItems = DirectCast(info.GetValue("tempRequestItems", GetType(SimpleList)), SimpleList)
        tempReserveItems = DirectCast(info.GetValue("tempReserveItems", GetType(SimpleList)), SimpleList)
    End Sub
End Class
