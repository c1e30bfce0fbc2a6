' Keeps a growable table of Long records as seven parallel arrays, where index i across Id, Weight
' and Data1 to Data5 forms one row. Add and AddWeight either update the row that FindNr locates or
' append a new row, growing every array together. Remove shifts the rows after the removed one
' down by one place. The custom serialization members let Clone make a deep copy with
' BinaryFormatter.
Imports System.Runtime.Serialization

<Serializable()> _
Public Class SimpleListLONG
    Implements ISerializable

    ''' <summary>
    ''' Index of the last used row, so the row count is Counter + 1; -1 means the list is empty.
    ''' </summary>
    Public Counter As Integer
    ''' <summary>
    ''' Upper bound shared by all seven arrays; every ReDim uses it so the arrays always keep the
    ''' same length.
    ''' </summary>
    Public MaxCounter As Integer
    Public Id(10) As Long
    Public Weight(10) As Long
    Public Data1(10) As Long
    Public Data2(10) As Long
    Public Data3(10) As Long
    Public Data4(10) As Long
    Public Data5(10) As Long

    Sub New()
        Me.Counter = -1
        Me.MaxCounter = 10
    End Sub

    ''' <summary>
    ''' An empty list gets a fresh instance; otherwise every array is copied by serializing to
    ''' memory and reading back through GetObjectData and the protected constructor.
    ''' </summary>
    Function Clone() As SimpleListLONG
        If Me.Counter = -1 Then
            Clone = New SimpleListLONG
        Else
            Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            Dim memStream As New System.IO.MemoryStream()
            formatter.Serialize(memStream, Me)

            ' The stream must be rewound after writing, or Deserialize would start reading at its
            ' end.
            memStream.Position = 0
            Return DirectCast(formatter.Deserialize(memStream), SimpleListLONG)
        End If
    End Function

    ''' <summary>
    ''' The keys written here must match the names the protected constructor reads back.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Counter", Counter)
        info.AddValue("MaxCounter", MaxCounter)
        info.AddValue("Id", Id)
        info.AddValue("Weight", Weight)
        info.AddValue("Data1", Data1)
        info.AddValue("Data2", Data2)
        info.AddValue("Data3", Data3)
        info.AddValue("Data4", Data4)
        info.AddValue("Data5", Data5)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Counter = info.GetInt32("Counter")
        MaxCounter = info.GetInt32("MaxCounter")
        ReDim Id(MaxCounter)
        ReDim Weight(MaxCounter)
        ReDim Data1(MaxCounter)
        ReDim Data2(MaxCounter)
        ReDim Data3(MaxCounter)
        ReDim Data4(MaxCounter)
        ReDim Data5(MaxCounter)
        ' GetValue returns the stored arrays, so each array keeps the length it had when
        ' serialized.
        Id = info.GetValue("Id", Id.GetType)
        Weight = info.GetValue("Weight", Weight.GetType)
        Data1 = info.GetValue("Data1", Data1.GetType)
        Data2 = info.GetValue("Data2", Data2.GetType)
        Data3 = info.GetValue("Data3", Data3.GetType)
        Data4 = info.GetValue("Data4", Data4.GetType)
        Data5 = info.GetValue("Data5", Data5.GetType)
    End Sub

    ''' <summary>
    ''' Only the first row whose Id equals tid is removed, since FindNr returns the first match; an
    ''' unknown tid leaves the list unchanged.
    ''' </summary>
    Sub Remove(ByVal tid As Long)
        Dim i, x As Integer
        x = Me.FindNr(tid)
        If x = -1 Then Exit Sub
        ' Rows after x move down one slot; removing the last row (x = Counter) only needs the
        ' decrement.
        If x < Me.Counter Then
            For i = x To (Me.Counter - 1)
                Me.Id(i) = Me.Id(i + 1)
                Me.Weight(i) = Me.Weight(i + 1)
                Me.Data1(i) = Me.Data1(i + 1)
                Me.Data2(i) = Me.Data2(i + 1)
                Me.Data3(i) = Me.Data3(i + 1)
                Me.Data4(i) = Me.Data4(i + 1)
                Me.Data5(i) = Me.Data5(i + 1)
            Next
        End If
        Me.Counter -= 1
    End Sub

    ''' <summary>
    ''' Merges into an existing row instead of replacing it. Each check flag narrows the search, and
    ''' if any stage finds no row, all flags are cleared and a new row is appended. For example, a
    ''' row with Id 5 and Weight 3 followed by AddWeight(5, 4) gives Weight 7.
    ''' </summary>
    Sub AddWeight(ByVal tid As Long, ByVal tweight As Long, Optional ByVal tdata1 As Long = 0, Optional ByVal tdata2 As Long = 0, Optional ByVal tdata3 As Long = 0, Optional ByVal tdata4 As Long = 0, Optional ByVal tdata5 As Long = 0, Optional ByVal CheckExistence As Boolean = True, Optional ByVal CheckData1Existence As Boolean = False, Optional ByVal CheckData2Existence As Boolean = False)
        Dim x As Integer

        If CheckExistence = True Then
            x = Me.FindNr(tid)
            If x = -1 Then
                CheckExistence = False
                CheckData1Existence = False
                CheckData2Existence = False
            End If
        End If
        If CheckData1Existence = True Then
            If CheckExistence = True Then
                ' Refines the Id match to a row that also has this Data1; x from the earlier
                ' lookup is replaced.
                x = Me.FindNr(tid, tdata1)
                If x = -1 Then
                    CheckExistence = False
                    CheckData1Existence = False
                    CheckData2Existence = False
                End If
            Else
                ' Without an Id check, rows are matched on Data1 alone, and a match then has its
                ' Id overwritten with tid.
                x = Me.FindNr(-1, tdata1)
                If x = -1 Then
                    CheckExistence = False
                    CheckData1Existence = False
                    CheckData2Existence = False
                End If
            End If
        End If
        If CheckData2Existence = True Then
            ' Both earlier checks still being true means earlier matches existed, so all three
            ' keys are required; otherwise only Data2 is used.
            If CheckExistence = True And CheckData1Existence = True Then
                x = Me.FindNr(tid, tdata1, tdata2)
                If x = -1 Then
                    CheckExistence = False
                    CheckData1Existence = False
                    CheckData2Existence = False
                End If
            Else
                x = Me.FindNr(-1, -1, tdata2)
                If x = -1 Then
                    CheckExistence = False
                    CheckData1Existence = False
                    CheckData2Existence = False
                End If
            End If
        End If
        '------------------------------------------------------
        'Insert 
        '------------------------------------------------------
        If CheckExistence = True Or CheckData1Existence = True Or CheckData2Existence = True Then
            Me.Id(x) = tid
            ' Weight accumulates, while data values are only overwritten when the new value is
            ' positive, so passing 0 keeps the stored one.
            Weight(x) += tweight
            If tdata1 > 0 Then Data1(x) = tdata1
            If tdata2 > 0 Then Data2(x) = tdata2
            If tdata3 > 0 Then Data3(x) = tdata3
            If tdata4 > 0 Then Data4(x) = tdata4
            If tdata5 > 0 Then Data5(x) = tdata5
        Else
            Counter += 1
            ' Arrays start with bounds 0 to 10 (11 slots); adding a 12th row makes Counter 11, so
            ' MaxCounter becomes 110.
            If Counter > MaxCounter Then
                MaxCounter += 100
                ReDim Preserve Id(MaxCounter)
                ReDim Preserve Weight(MaxCounter)
                ReDim Preserve Data1(MaxCounter)
                ReDim Preserve Data2(MaxCounter)
                ReDim Preserve Data3(MaxCounter)
                ReDim Preserve Data4(MaxCounter)
                ReDim Preserve Data5(MaxCounter)
            End If
            Id(Counter) = tid
            Weight(Counter) = tweight
            Data1(Counter) = tdata1
            Data2(Counter) = tdata2
            Data3(Counter) = tdata3
            Data4(Counter) = tdata4
            Data5(Counter) = tdata5
        End If
    End Sub

    ''' <summary>
    ''' Same lookup pattern as AddWeight but with at most two stages, and a found row is fully
    ''' replaced rather than merged.
    ''' </summary>
    Sub Add(ByVal tid As Long, ByVal tweight As Long, Optional ByVal tdata1 As Long = 0, Optional ByVal tdata2 As Long = 0, Optional ByVal tdata3 As Long = 0, Optional ByVal tdata4 As Long = 0, Optional ByVal tdata5 As Long = 0, Optional ByVal CheckExistence As Boolean = True, Optional ByVal CheckData1Existence As Boolean = False)
        Dim x As Integer

        If CheckExistence = True Then
            x = Me.FindNr(tid)
            If x = -1 Then
                CheckExistence = False
            End If
        End If
        If CheckData1Existence = True Then
            ' This lookup ignores tid, so a Data1 match takes priority over the row found by Id.
            x = Me.FindNr(-1, tdata1)
            If x = -1 Then
                CheckData1Existence = False
                CheckExistence = False
            End If
        End If

        '------------------------------------------------------
        'Insert 
        '------------------------------------------------------
        If CheckExistence = True Or CheckData1Existence = True Then
            Me.Id(x) = tid
            Weight(x) = tweight
            Data1(x) = tdata1
            Data2(x) = tdata2
            Data3(x) = tdata3
            Data4(x) = tdata4
            Data5(x) = tdata5
        Else
            Counter += 1
            If Counter > MaxCounter Then
                MaxCounter += 100
                ReDim Preserve Id(MaxCounter)
                ReDim Preserve Weight(MaxCounter)
                ReDim Preserve Data1(MaxCounter)
                ReDim Preserve Data2(MaxCounter)
                ReDim Preserve Data3(MaxCounter)
                ReDim Preserve Data4(MaxCounter)
                ReDim Preserve Data5(MaxCounter)
            End If
            Id(Counter) = tid
            Weight(Counter) = tweight
            Data1(Counter) = tdata1
            Data2(Counter) = tdata2
            Data3(Counter) = tdata3
            Data4(Counter) = tdata4
            Data5(Counter) = tdata5
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 when no row matches, which cannot be told apart from a stored weight of 0.
    ''' </summary>
    Function FindWeight(ByVal tid As Long, Optional ByVal tdata1 As Long = -1, Optional ByVal tdata2 As Long = -1, Optional ByVal tdata3 As Long = -1, Optional ByVal tdata4 As Long = -1, Optional ByVal tWeight As Long = -1) As Long
        Dim x As Integer
        ' tWeight is not passed on, so FindNr treats weight as a wildcard here.
        x = Me.FindNr(tid, tdata1, tdata2, tdata3, tdata4)
        If x > -1 Then
            Return Me.Weight(x)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Linear scan returning the index of the first row where every given criterion matches; an
    ''' argument of -1 matches any value, so a stored -1 cannot be searched for specifically.
    ''' </summary>
    Function FindNr(ByVal tid As Long, Optional ByVal tdata1 As Long = -1, Optional ByVal tdata2 As Long = -1, Optional ByVal tdata3 As Long = -1, Optional ByVal tdata4 As Long = -1, Optional ByVal tWeight As Long = -1) As Integer
        ' An empty list returns -1 before any array access.
        If Counter < 0 Then Return -1
        Dim i As Integer
        Dim j As Integer
        Dim m As Integer
        Dim n As Integer
        Dim o As Integer
        Dim p As Integer
        Dim q As Integer
        For i = 0 To Counter
            j = 0
            m = 0
            n = 0
            o = 0
            p = 0
            q = 0
            ' Each flag is set to 1 when its column matches or its argument is the -1 wildcard; a
            ' row is returned only when all six flags are 1.
            If Me.Id(i) = tid Or tid = -1 Then j = 1
            If Me.Weight(i) = tWeight Or tWeight = -1 Then q = 1
            If Me.Data1(i) = tdata1 Or tdata1 = -1 Then m = 1
            If Me.Data2(i) = tdata2 Or tdata2 = -1 Then n = 1
            If Me.Data3(i) = tdata3 Or tdata3 = -1 Then o = 1
            If Me.Data4(i) = tdata4 Or tdata4 = -1 Then p = 1
            '------------------------------
            If j = 1 And m = 1 And n = 1 And o = 1 And p = 1 And q = 1 Then Return i
        Next
        Return -1
    End Function

End Class
