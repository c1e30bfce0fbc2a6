Partial Public Class DataClass

    ''' <summary>
    ''' Replaces every use of the small graphic number oldnr with newnr in string list columns typed
    ''' SmallGfxId, library variables, historical units, regime and game slots, action cards,
    ''' location types and, when RuleVar(947) is 1, TempString slots 1000 to 1099. A newnr of -1
    ''' removes matching library variables and empties matching TempString entries, while every
    ''' other place just receives -1.
    ''' </summary>
    Public Sub SmallChangeEventNr(ByVal oldnr As Integer, ByVal newnr As Integer)
        Dim StringVal As Integer
        For z = 0 To StringListCounter
            For x = 0 To StringListObj(z).Width
                For y = 0 To StringListObj(z).Length
                    ' Only columns whose declared value type is SmallGfxId are touched, so a
                    ' number in any other column that happens to equal oldnr is left alone.
                    If (StringListObj(z).ColValueType(x) = NewEnums.LibVarValueType.SmallGfxId) Then
                        If (StringListObj(z).Data(y, x).Length > 0) Then
                            ' Val reads the leading number of the text, and the cell is written
                            ' back even when it did not match, so a cell such as " 7" is stored
                            ' again as "7".
                            StringVal = Val(StringListObj(z).Data(y, x))
                            If StringVal = oldnr Then StringVal = newnr
                            StringListObj(z).Data(y, x) = StringVal.ToString
                        End If
                    End If
                Next
            Next
        Next

        ' Runs from the highest index down, the usual order when entries can be removed inside the
        ' loop, so the indices still to be visited lie below the one just handled.
        For z = LibVarCounter To 0 Step -1
            ' All three conditions must hold: an instance id of 0 or more, the SmallGfxId value
            ' type and a value equal to oldnr. Plain And evaluates every operand, not only the
            ' first.
            If (LibVarObj(z).instanceId.id > -1 And LibVarObj(z).valueType = NewEnums.LibVarValueType.SmallGfxId And LibVarObj(z).value = oldnr) Then
                If (newnr = -1) Then RemoveLibVar(z) Else LibVarObj(z).value = newnr
            End If
        Next

        For z = 0 To HistoricalUnitCounter
            If (HistoricalUnitObj(z).SmallGfx = oldnr) Then HistoricalUnitObj(z).SmallGfx = newnr
            ' DesignationSmall is read as a fixed block of ten slots, indices 0 to 9.
            For q = 0 To 9
                If (HistoricalUnitObj(z).DesignationSmall(q) = oldnr) Then HistoricalUnitObj(z).DesignationSmall(q) = newnr
            Next
            ' HisVarCount is used as the last index, inclusive, not as a count.
            For q = 0 To HistoricalUnitObj(z).HisVarCount
                If (HistoricalUnitObj(z).HisVarSmall(q) = oldnr) Then HistoricalUnitObj(z).HisVarSmall(q) = newnr
            Next
        Next

        ' Both slot arrays are walked over indices 0 to 499 in the same loop.
        For z = 0 To 499
            If (RegimeSlotSmallGfx(z) = oldnr) Then RegimeSlotSmallGfx(z) = newnr
            If (GameSlotSmallGfx(z) = oldnr) Then GameSlotSmallGfx(z) = newnr
        Next

        For z = 0 To ActionCardCounter
            If (ActionCardObj(z).SmallGfx = oldnr) Then ActionCardObj(z).SmallGfx = newnr
        Next


        For z = 0 To LocTypeCounter
            If (LocTypeObj(z).SmallGraphic = oldnr) Then LocTypeObj(z).SmallGraphic = newnr
        Next

        ' The TempString range is scanned only when RuleVar(947) equals 1. For example, with oldnr
        ' 5 and newnr 8 an entry "5" becomes "8", and with newnr -1 it becomes "".
        If (RuleVar(947) = 1) Then
            For z = 1000 To 1099
                If (TempString(z).Length > 0) Then
                    If (Val(TempString(z)) = oldnr) Then
                        If (newnr = -1) Then TempString(z) = "" Else TempString(z) = newnr.ToString
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Swaps reinforcement type oldnr for newnr in all three reinforcement fields of each SF type.
    ''' Unlike SmallChangeEventNr, -1 gets no special handling and is stored as is.
    ''' </summary>
    Public Sub ReinfChangeEventNr(ByVal oldnr As Integer, ByVal newnr As Integer)
        For q = 0 To SFTypeCounter
            If (SFTypeObj(q).ReinforcementType = oldnr) Then SFTypeObj(q).ReinforcementType = newnr
            If (SFTypeObj(q).ReinforcementType2 = oldnr) Then SFTypeObj(q).ReinforcementType2 = newnr
            If (SFTypeObj(q).ReinforcementType3 = oldnr) Then SFTypeObj(q).ReinforcementType3 = newnr
        Next
    End Sub

End Class

''' <summary>
''' A command holds a type code, a grid of strings and one free string, and uses custom
''' serialization whose layout depends on the global game data version.
''' </summary>
<System.Serializable()> Public Class CommandClass
    Implements System.Runtime.Serialization.ISerializable

    Public type As Integer
    ''' <summary>
    ''' The bounds are inclusive, so the grid has 3 rows (0 to 2) by 31 columns (0 to 30), 93 cells
    ''' in all.
    ''' </summary>
    Public Data(2, 30) As String
    Public DataString As String

    ''' <summary>
    ''' Above version 407 the grid is flattened into one string under key "s", with each of the 93
    ''' cells prefixed by "®". For example, cells "a", "", "b" begin "®a®®b". Older versions store
    ''' the array itself under "Data". The choice reads the global version when the object is saved.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData

        info.AddValue("Type", type)
        If (DrawMod.TGame.Data.Version > 407) Then
            Dim SData As String
            ' The row-major order, z then zz, must match the parse loop in the deserializing
            ' constructor.
            For z = 0 To 2
                For zz = 0 To 30
                    SData = SData & "®"
                    SData = SData & Data(z, zz)
                Next
            Next
            info.AddValue("s", SData)
        Else
            info.AddValue("Data", Data)
        End If
        info.AddValue("DataString", DataString)

    End Sub
    ''' <summary>
    ''' Mirrors GetObjectData and picks the layout from the current global version. If anything in
    ''' the delimited path throws, including a missing "s" key, the outer Catch retries with the
    ''' "Data" layout.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Saves that stored the grid as integers are read into this array and then converted to
        ' text.
        Dim OldData(2, 30) As Integer
        type = info.GetInt32("Type")
        Try
            If (DrawMod.TGame.Data.Version > 407) Then
                Dim SData As String
                SData = info.GetString("s")
                Dim p1 As Integer = 1
                For z = 0 To 2
                    For zz = 0 To 30
                        ' x1 finds the delimiter that opens the cell and x2 the one that closes
                        ' it. Each pass cuts SData to start at x2, so p1 can stay at 1. Trace with
                        ' "®a®®b": x1=1, x2=3 gives "a" and leaves "®®b". Then x1=1, x2=2 gives ""
                        ' and leaves "®b". Then x1=1, x2=0 gives "b" and leaves "".
                        Dim x1 As Integer = InStr(p1, SData, "®", CompareMethod.Text)
                        Dim x2 As Integer = InStr(x1 + 1, SData, "®", CompareMethod.Text)
                        Data(z, zz) = ""
                        ' Once no delimiter is left, the remaining cells keep the empty string set
                        ' just above.
                        If x1 > 0 Then
                            If x2 > 0 Then
                                Data(z, zz) = Mid(SData, x1 + 1, x2 - x1 - 1)
                                SData = Mid(SData, x2)
                            Else
                                Data(z, zz) = Mid(SData, x1 + 1)
                                SData = ""
                            End If
                        End If
                    Next
                Next
            Else
                ' The older layout is tried first as a string array and, if that cast fails, as an
                ' integer array.
                Try
                    Data = info.GetValue("Data", Data.GetType)
                Catch
                    OldData = info.GetValue("Data", OldData.GetType)
                    For z = 0 To 2
                        For zz = 0 To 30
                            ' Str puts a leading space before non-negative numbers and Trim
                            ' removes it, so 5 gives " 5" and then "5".
                            Data(z, zz) = Trim(Str(OldData(z, zz)))
                        Next
                    Next
                End Try
            End If
        Catch
            Try
                Data = info.GetValue("Data", Data.GetType)
            Catch
                OldData = info.GetValue("Data", OldData.GetType)
                For z = 0 To 2
                    For zz = 0 To 30
                        Data(z, zz) = Trim(Str(OldData(z, zz)))
                    Next
                Next
            End Try
        End Try

        ' DataString uses the same key in both layouts, so it is read after the layout handling.
        DataString = info.GetString("DataString")

    End Sub

    ''' <summary>
    ''' Makes a deep copy by a round trip through BinaryFormatter in memory. The copy passes through
    ''' GetObjectData and the protected constructor, so the version rules above apply to it too.
    ''' </summary>
    Public Function Clone() As CommandClass

        Dim Bin As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim Str As New System.IO.MemoryStream
        Bin.Serialize(Str, Me)
        Str.Position = 0
        Clone = Bin.Deserialize(Str)

    End Function

    ''' <summary>
    ''' The argument is not used. Only type is set, and the grid cells stay Nothing until assigned.
    ''' </summary>
    Public Sub New(ByVal hardcoded As Integer)
        type = 0
    End Sub
End Class


''' <summary>
''' A report is an ordered list of battle steps plus an id. battleStepCounter is the last used
''' index, -1 when the report is empty, and the array always keeps at least one slot.
''' </summary>
<System.Serializable()> Public Class BattleReportClass
    Implements System.Runtime.Serialization.ISerializable

    Public ID As Integer
    Public battleStepCounter As Integer
    Public battleSteps() As BattleStepClass

    ''' <summary>
    ''' Only when increaseCounter is True does it take the next id from the global counter. For
    ''' example, a counter of 41 becomes 42 and ID is set to 42. Otherwise ID stays -1.
    ''' </summary>
    Sub New(ByVal increaseCounter As Boolean)
        ReDim battleSteps(0)
        battleStepCounter = -1
        ID = -1
        If (increaseCounter) Then
            DrawMod.TGame.Data.battleReportIdCounter += 1
            ID = DrawMod.TGame.Data.battleReportIdCounter
        End If
    End Sub

    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("ID", ID)
        info.AddValue("battleStepCounter", battleStepCounter)
        info.AddValue("battleSteps", battleSteps)
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ReDim Me.battleSteps(0)
        ID = info.GetInt32("ID")
        battleStepCounter = info.GetInt32("battleStepCounter")
        ' The stored counter and array replace the one-slot array, so the counter must still match
        ' the stored array's last index.
        battleSteps = info.GetValue("battleSteps", Me.battleSteps.GetType)
    End Sub

    ' Add method
    Public Function AddBattleStep(ByVal tBattleRound As Integer, ByVal tType As Integer) As BattleStepClass
        ' Each add grows the array by exactly one slot, copying the existing entries.
        battleStepCounter = battleStepCounter + 1
        ReDim Preserve Me.battleSteps(battleStepCounter)

        battleSteps(battleStepCounter) = New BattleStepClass
        battleSteps(battleStepCounter).BattleRound = tBattleRound
        battleSteps(battleStepCounter).Type = tType

        Return battleSteps(battleStepCounter)
    End Function

    ''' <summary>
    ''' Stores the caller's object itself, not a copy, so later changes to it also show in the
    ''' report.
    ''' </summary>
    Public Sub AddBattleStepObject(ByRef tBattleStep As BattleStepClass)
        battleStepCounter = battleStepCounter + 1
        ReDim Preserve Me.battleSteps(battleStepCounter)

        battleSteps(battleStepCounter) = tBattleStep
    End Sub

    'Find method
    Public Function FindBattleStepObject(ByVal tType As Integer) As BattleStepClass
        ' Returns the first step whose Type matches, or Nothing if none does or the report is
        ' empty.
        For q = 0 To battleStepCounter
            If (battleSteps(q).Type = tType) Then
                Return battleSteps(q)
            End If
        Next

        Return Nothing
    End Function

    'Find method
    Public Function FindBattleStepObject(ByVal tType As Integer, ByVal tVarType As Integer, ByVal tVarValue As Integer) As BattleStepClass
        For q = 0 To battleStepCounter
            If (battleSteps(q).Type = tType) Then
                ' FindVarValue returns 0 for a missing variable, so a tVarValue of 0 also matches
                ' steps that lack tVarType entirely.
                If (battleSteps(q).FindVarValue(tVarType) = tVarValue) Then
                    Return battleSteps(q)
                End If
            End If
        Next

        Return Nothing
    End Function
End Class

''' <summary>
''' A battle step keeps two pairs of parallel arrays keyed by type numbers: integer variables and
''' strings. Each counter is the last used index, -1 when empty.
''' </summary>
<System.Serializable()> Public Class BattleStepClass
    Implements System.Runtime.Serialization.ISerializable

    Public BattleRound As Integer
    Public Type As Integer

    Public VarCounter As Integer
    Public VarType() As Integer
    Public VarValue() As Integer

    Public StringCounter As Integer
    Public StringType() As Integer
    Public StringValue() As String

    Sub New()
        ReDim VarType(0)
        ReDim VarValue(0)
        ReDim StringType(0)
        ReDim StringValue(0)
        VarCounter = -1
        StringCounter = -1
        Type = -1
        BattleRound = -1
    End Sub

    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("BattleRound", BattleRound)
        info.AddValue("Type", Type)

        info.AddValue("VarCounter", VarCounter)
        info.AddValue("VarType", VarType)
        info.AddValue("VarValue", VarValue)

        info.AddValue("StringCounter", StringCounter)
        info.AddValue("StringType", StringType)
        info.AddValue("StringValue", StringValue)
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ReDim VarType(0)
        ReDim VarValue(0)
        ReDim StringType(0)
        ReDim StringValue(0)

        BattleRound = info.GetInt32("BattleRound")
        Type = info.GetInt32("Type")

        VarCounter = info.GetInt32("VarCounter")

        If (VarCounter > -1) Then
            ReDim VarType(VarCounter)
            ReDim VarValue(VarCounter)
        Else
            ReDim VarType(0)
            ReDim VarValue(0)
        End If
        VarType = info.GetValue("VarType", Me.VarType.GetType)
        VarValue = info.GetValue("VarValue", Me.VarValue.GetType)

        StringCounter = info.GetInt32("StringCounter")

        If (StringCounter > -1) Then
            ReDim StringType(StringCounter)
            ReDim StringValue(StringCounter)
        Else
            ReDim StringType(0)
            ReDim StringValue(0)
        End If
        StringType = info.GetValue("StringType", Me.StringType.GetType)
        StringValue = info.GetValue("StringValue", Me.StringValue.GetType)

    End Sub

    'Add method
    Public Sub AddVar(ByVal tVarType As Integer, ByVal tVarValue As Integer)
        ' The type and value arrays grow together so their indices stay paired. Duplicate types
        ' are allowed, and lookups return the first one.
        VarCounter = VarCounter + 1
        ReDim Preserve Me.VarType(VarCounter)
        ReDim Preserve Me.VarValue(VarCounter)

        VarType(VarCounter) = tVarType
        VarValue(VarCounter) = tVarValue
    End Sub

    'Add method
    Public Sub AddString(ByVal tStringType As Integer, ByVal tStringValue As String)
        StringCounter = StringCounter + 1
        ReDim Preserve Me.StringType(StringCounter)
        ReDim Preserve Me.StringValue(StringCounter)

        StringType(StringCounter) = tStringType
        StringValue(StringCounter) = tStringValue
    End Sub

    'Find method
    Public Function FindVarValue(ByVal tVarType As Integer) As Integer
        ' Returning Nothing from an Integer function yields 0, so a missing type looks the same as
        ' a stored 0. HasVarValue tells the two cases apart.
        For q = 0 To VarCounter
            If (VarType(q) = tVarType) Then
                Return VarValue(q)
            End If
        Next

        Return Nothing
    End Function

    Public Function HasVarValue(ByVal tVarType As Integer) As Boolean
        For q = 0 To VarCounter
            If (VarType(q) = tVarType) Then
                Return True
            End If
        Next

        Return False
    End Function

    'Find method
    Public Function FindVarString(ByVal tStringType As Integer) As String
        ' Returns "" when no string of that type was added.
        For q = 0 To StringCounter
            If (StringType(q) = tStringType) Then
                Return StringValue(q)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Deep copy through a BinaryFormatter round trip, the same way as CommandClass.Clone.
    ''' </summary>
    Public Function Clone() As BattleStepClass

        Dim Bin As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim Str As New System.IO.MemoryStream
        Bin.Serialize(Str, Me)
        Str.Position = 0
        Return Bin.Deserialize(Str)

    End Function

End Class

Public Class DependencyClass
    Public ok As Boolean
    Public warning As Boolean
    Public text As String

    Public Sub New()
    End Sub
End Class

Public Class ChallengeClass
    Public challengeID As Integer
    Public challengerUserName As String
    Public challengerSide As Integer
    Public firstPlayerSide As Integer
    Public gameName As String
    Public dateIssued As DateTime
    Public challengePrivate As Integer
    Public productID As Integer
    Public armyName As String
    Public armyPoints As Integer
    Public showName As Integer
    Public miscData As String

    Public Sub New()

    End Sub
End Class

Public Class Neighbours

    ''' <summary>
    ''' Six slots, indices 0 to 5, each starting at -1.
    ''' </summary>
    Public data(5) As Integer

    Public Sub New()
        For p As Integer = 0 To 5
            data(p) = -1
        Next
    End Sub

End Class

''' <summary>
''' Same six -1 slots as Neighbours, plus three flags that all start True.
''' </summary>
Public Class NeighboursExtra

    Public data(5) As Integer
    Public truck As Boolean
    Public rail As Boolean
    Public pull As Boolean

    Public Sub New()
        For p As Integer = 0 To 5
            data(p) = -1
        Next
        truck = True
        rail = True
        pull = True
    End Sub

End Class
