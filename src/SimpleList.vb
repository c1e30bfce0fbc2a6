Imports System.Runtime.Serialization

<Serializable()> _
Public Class SimpleList
    Implements ISerializable

    ''' <summary>
    ''' Counter is the index of the last used slot, and -1 means the list is empty.
    ''' </summary>
    Public Counter As Integer
    ''' <summary>
    ''' MaxCounter is the upper bound of every array, so each array holds MaxCounter + 1 slots.
    ''' </summary>
    Public MaxCounter As Integer
    Public Id(10) As Integer
    Public Weight(10) As Integer
    Public Data1(10) As Integer
    Public Data2(10) As Integer
    Public Data3(10) As Integer
    Public Data4(10) As Integer
    Public Data5(10) As Integer

    Sub New()
        Me.Counter = -1
        Me.MaxCounter = 10
    End Sub

    Function Clone() As SimpleList
        ' An empty list is returned as a new instance without going through serialization.
        If Me.Counter = -1 Then
            Clone = New SimpleList
        Else
            Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            Dim memStream As New System.IO.MemoryStream()
            formatter.Serialize(memStream, Me)
            memStream.Position = 0
            Return DirectCast(formatter.Deserialize(memStream), SimpleList)
        End If
    End Function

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
        Id = info.GetValue("Id", Id.GetType)
        Weight = info.GetValue("Weight", Weight.GetType)
        Data1 = info.GetValue("Data1", Data1.GetType)
        Data2 = info.GetValue("Data2", Data2.GetType)
        Data3 = info.GetValue("Data3", Data3.GetType)
        Data4 = info.GetValue("Data4", Data4.GetType)
        Data5 = info.GetValue("Data5", Data5.GetType)
    End Sub

    ''' <summary>
    ''' Accumulates weight into an existing record or appends a new one. The checks narrow from
    ''' id, to id plus Data1, to id plus Data1 plus Data2, as in SimpleListLONG: a match adds the
    ''' weight and overwrites only data values above 0.
    ''' </summary>
    Sub AddWeight(ByVal tid As Integer, ByVal tweight As Integer, Optional ByVal tdata1 As Integer = 0, Optional ByVal tdata2 As Integer = 0, Optional ByVal tdata3 As Integer = 0, Optional ByVal tdata4 As Integer = 0, Optional ByVal tdata5 As Integer = 0, Optional ByVal CheckExistence As Boolean = True, Optional ByVal CheckData1Existence As Boolean = False, Optional ByVal CheckData2Existence As Boolean = False)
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
                x = Me.FindNr(tid, tdata1)
            Else
                x = Me.FindNr(-1, tdata1)
            End If
            If x = -1 Then
                CheckExistence = False
                CheckData1Existence = False
                CheckData2Existence = False
            End If
        End If
        If CheckData2Existence = True Then
            If CheckExistence = True And CheckData1Existence = True Then
                x = Me.FindNr(tid, tdata1, tdata2)
            Else
                x = Me.FindNr(-1, -1, tdata2)
            End If
            If x = -1 Then
                CheckExistence = False
                CheckData1Existence = False
                CheckData2Existence = False
            End If
        End If

        If CheckExistence = True Or CheckData1Existence = True Or CheckData2Existence = True Then
            ' Id is overwritten because the match may have come from data values alone.
            Me.Id(x) = tid
            Weight(x) += tweight
            If tdata1 > 0 Then Data1(x) = tdata1
            If tdata2 > 0 Then Data2(x) = tdata2
            If tdata3 > 0 Then Data3(x) = tdata3
            If tdata4 > 0 Then Data4(x) = tdata4
            If tdata5 > 0 Then Data5(x) = tdata5
        Else
            Me.AddBlind(tid, tweight, tdata1, tdata2, tdata3, tdata4, tdata5)
        End If
    End Sub

    ''' <summary>
    ''' Adds every record of tlist by id, so equal ids add up their weights.
    ''' </summary>
    Sub AddWeight(ByVal tlist As SimpleList)
        Dim i As Integer
        If IsNothing(tlist) Then Exit Sub
        For i = 0 To tlist.Counter
            Me.AddWeight(tlist.Id(i), tlist.Weight(i), tlist.Data1(i), tlist.Data2(i), tlist.Data3(i), tlist.Data4(i), tlist.Data5(i), True, False, False)
        Next
    End Sub

    ''' <summary>
    ''' Appends every record of tlist as a new record, without looking for existing ids.
    ''' </summary>
    Sub AddWeightBlind(ByVal tlist As SimpleList)
        Dim i As Integer
        If IsNothing(tlist) Then Exit Sub
        For i = 0 To tlist.Counter
            Me.AddBlind(tlist.Id(i), tlist.Weight(i), tlist.Data1(i), tlist.Data2(i), tlist.Data3(i), tlist.Data4(i), tlist.Data5(i))
        Next
    End Sub

    ''' <summary>
    ''' Appends a record at Counter + 1 without looking for an existing one. Growth is in steps of
    ''' 100.
    ''' </summary>
    Sub AddBlind(ByVal tid As Integer, ByVal tweight As Integer, Optional ByVal tdata1 As Integer = 0, Optional ByVal tdata2 As Integer = 0, Optional ByVal tdata3 As Integer = 0, Optional ByVal tdata4 As Integer = 0, Optional ByVal tdata5 As Integer = 0)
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
    End Sub

    ''' <summary>
    ''' Unlike AddWeight, a match overwrites every field, including zero data values.
    ''' </summary>
    Sub Add(ByVal tid As Integer, Optional ByVal tweight As Integer = 0, Optional ByVal tdata1 As Integer = 0, Optional ByVal tdata2 As Integer = 0, Optional ByVal tdata3 As Integer = 0, Optional ByVal tdata4 As Integer = 0, Optional ByVal tdata5 As Integer = 0, Optional ByVal CheckExistence As Boolean = True, Optional ByVal CheckData1Existence As Boolean = False)
        Dim x As Integer

        If CheckExistence = True Then
            x = Me.FindNr(tid)
            If x = -1 Then
                CheckExistence = False
            End If
        End If
        If CheckData1Existence = True Then
            ' This search ignores the id, and its result replaces any index found by id.
            x = Me.FindNr(-1, tdata1)
            If x = -1 Then
                CheckData1Existence = False
                CheckExistence = False
            End If
        End If

        If CheckExistence = True Or CheckData1Existence = True Then
            Me.Id(x) = tid
            Weight(x) = tweight
            Data1(x) = tdata1
            Data2(x) = tdata2
            Data3(x) = tdata3
            Data4(x) = tdata4
            Data5(x) = tdata5
        Else
            Me.AddBlind(tid, tweight, tdata1, tdata2, tdata3, tdata4, tdata5)
        End If
    End Sub

    ''' <summary>
    ''' Sets Data1 to Data5 (dataNr 1 to 5) of the record with id tid, appending a record of
    ''' weight 0 when there is none.
    ''' </summary>
    Sub AddData(ByVal tid As Integer, ByVal dataNr As Integer, ByVal tvalue As Integer)
        Dim x As Integer
        x = Me.FindNr(tid)
        If x = -1 Then
            Me.AddBlind(tid, 0)
            x = Me.Counter
        End If
        If dataNr = 1 Then Data1(x) = tvalue
        If dataNr = 2 Then Data2(x) = tvalue
        If dataNr = 3 Then Data3(x) = tvalue
        If dataNr = 4 Then Data4(x) = tvalue
        If dataNr = 5 Then Data5(x) = tvalue
    End Sub

    ''' <summary>
    ''' Takes weight off the record with id tid (and Data1 tdata1 when CheckData1Existence is
    ''' set). A record that is not found is appended with the negative weight. With ZeroIsMinimum
    ''' the weight stops at 0 and nothing is appended for a missing record.
    ''' </summary>
    Sub RemoveWeight(ByVal tid As Integer, ByVal tweight As Integer, Optional ByVal tdata1 As Integer = 0, Optional ByVal tdata2 As Integer = 0, Optional ByVal tdata3 As Integer = 0, Optional ByVal tdata4 As Integer = 0, Optional ByVal tdata5 As Integer = 0, Optional ByVal CheckExistence As Boolean = True, Optional ByVal CheckData1Existence As Boolean = False, Optional ByVal ZeroIsMinimum As Boolean = False)
        Dim x As Integer
        x = -1
        If CheckExistence = True And CheckData1Existence = True Then
            x = Me.FindNr(tid, tdata1)
        ElseIf CheckExistence = True Then
            x = Me.FindNr(tid)
        ElseIf CheckData1Existence = True Then
            x = Me.FindNr(-1, tdata1)
        End If
        If x > -1 Then
            Weight(x) -= tweight
            If ZeroIsMinimum = True And Weight(x) < 0 Then Weight(x) = 0
        ElseIf ZeroIsMinimum = False Then
            Me.AddBlind(tid, -tweight, tdata1, tdata2, tdata3, tdata4, tdata5)
        End If
    End Sub

    ''' <summary>
    ''' Takes the weight of every record of tlist off the record with the same id.
    ''' </summary>
    Sub RemoveWeight(ByVal tlist As SimpleList)
        Dim i As Integer
        If IsNothing(tlist) Then Exit Sub
        For i = 0 To tlist.Counter
            Me.RemoveWeight(tlist.Id(i), tlist.Weight(i), tlist.Data1(i), tlist.Data2(i), tlist.Data3(i), tlist.Data4(i), tlist.Data5(i), True, False, False)
        Next
    End Sub

    ''' <summary>
    ''' True when every record of tlist with a positive weight is covered by at least as much
    ''' weight under the same id here.
    ''' </summary>
    Function CanRemoveWeight(ByVal tlist As SimpleList) As Boolean
        Dim i As Integer
        If IsNothing(tlist) Then Return True
        For i = 0 To tlist.Counter
            If tlist.Weight(i) > 0 Then
                If Me.FindWeight(tlist.Id(i)) < tlist.Weight(i) Then Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Removes the first record with id tid. Later records move down one slot.
    ''' </summary>
    Sub Remove(ByVal tid As Integer)
        Dim x As Integer
        x = Me.FindNr(tid)
        If x = -1 Then Exit Sub
        Me.RemoveNr(x)
    End Sub

    ''' <summary>
    ''' Removes the record in slot nr. Later records move down one slot, so order is kept.
    ''' </summary>
    Sub RemoveNr(ByVal nr As Integer)
        Dim i As Integer
        If nr < 0 Or nr > Me.Counter Then Exit Sub
        For i = nr To Me.Counter - 1
            Me.Id(i) = Me.Id(i + 1)
            Me.Weight(i) = Me.Weight(i + 1)
            Me.Data1(i) = Me.Data1(i + 1)
            Me.Data2(i) = Me.Data2(i + 1)
            Me.Data3(i) = Me.Data3(i + 1)
            Me.Data4(i) = Me.Data4(i + 1)
            Me.Data5(i) = Me.Data5(i + 1)
        Next
        Me.Counter -= 1
    End Sub

    ''' <summary>
    ''' Drops every record whose weight is 0 or below. The others keep their order.
    ''' </summary>
    Sub removeWeight0orLower()
        Dim i As Integer
        Dim j As Integer
        j = -1
        For i = 0 To Me.Counter
            If Weight(i) > 0 Then
                j += 1
                Me.Id(j) = Me.Id(i)
                Me.Weight(j) = Me.Weight(i)
                Me.Data1(j) = Me.Data1(i)
                Me.Data2(j) = Me.Data2(i)
                Me.Data3(j) = Me.Data3(i)
                Me.Data4(j) = Me.Data4(i)
                Me.Data5(j) = Me.Data5(i)
            End If
        Next
        Me.Counter = j
    End Sub

    ''' <summary>
    ''' Returns the weight of the first record matching the arguments as in FindNr, or 0 when
    ''' nothing matches.
    ''' </summary>
    Function FindWeight(ByVal tid As Integer, Optional ByVal tdata1 As Integer = -1, Optional ByVal tdata2 As Integer = -1, Optional ByVal tdata3 As Integer = -1, Optional ByVal tdata4 As Integer = -1, Optional ByVal tWeight As Integer = -1) As Integer
        Dim x As Integer
        x = Me.FindNr(tid, tdata1, tdata2, tdata3, tdata4, tWeight)
        If x > -1 Then
            Return Me.Weight(x)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns Data1 to Data5 (dataNr 1 to 5) of the first record with id tid, or -1 when there
    ''' is no such record.
    ''' </summary>
    Function FindData(ByVal tid As Integer, ByVal dataNr As Integer) As Integer
        Dim x As Integer
        x = Me.FindNr(tid)
        If x = -1 Then Return -1
        If dataNr = 1 Then Return Data1(x)
        If dataNr = 2 Then Return Data2(x)
        If dataNr = 3 Then Return Data3(x)
        If dataNr = 4 Then Return Data4(x)
        If dataNr = 5 Then Return Data5(x)
        Return -1
    End Function

    ''' <summary>
    ''' Returns the index of the first record, in slot order, that matches every argument not
    ''' equal to -1. Because -1 is the wildcard, a stored -1 cannot be searched for with this
    ''' form. Data5 is never compared.
    ''' </summary>
    Function FindNr(ByVal tid As Integer, Optional ByVal tdata1 As Integer = -1, Optional ByVal tdata2 As Integer = -1, Optional ByVal tdata3 As Integer = -1, Optional ByVal tdata4 As Integer = -1, Optional ByVal tWeight As Integer = -1) As Integer
        Dim i As Integer
        For i = 0 To Counter
            If (Me.Id(i) = tid Or tid = -1) And _
               (Me.Weight(i) = tWeight Or tWeight = -1) And _
               (Me.Data1(i) = tdata1 Or tdata1 = -1) And _
               (Me.Data2(i) = tdata2 Or tdata2 = -1) And _
               (Me.Data3(i) = tdata3 Or tdata3 = -1) And _
               (Me.Data4(i) = tdata4 Or tdata4 = -1) Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' As FindNr, but Data1 and Data3 are always compared, so a stored -1 is found with -1.
    ''' </summary>
    Function FindNrIncludingData1AndData3Minus1(ByVal tid As Integer, ByVal tdata1 As Integer, ByVal tdata2 As Integer, ByVal tdata3 As Integer, Optional ByVal tdata4 As Integer = -1, Optional ByVal tWeight As Integer = -1) As Integer
        Dim i As Integer
        For i = 0 To Counter
            If (Me.Id(i) = tid Or tid = -1) And _
               (Me.Weight(i) = tWeight Or tWeight = -1) And _
               Me.Data1(i) = tdata1 And _
               (Me.Data2(i) = tdata2 Or tdata2 = -1) And _
               Me.Data3(i) = tdata3 And _
               (Me.Data4(i) = tdata4 Or tdata4 = -1) Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' As FindNr, but Id and Data1 are always compared, so a stored -1 is found with -1.
    ''' </summary>
    Function FindNrIncludingIdAndData1Minus1(ByVal tid As Integer, ByVal tdata1 As Integer, Optional ByVal tdata2 As Integer = -1, Optional ByVal tdata3 As Integer = -1, Optional ByVal tdata4 As Integer = -1, Optional ByVal tWeight As Integer = -1) As Integer
        Dim i As Integer
        For i = 0 To Counter
            If Me.Id(i) = tid And _
               (Me.Weight(i) = tWeight Or tWeight = -1) And _
               Me.Data1(i) = tdata1 And _
               (Me.Data2(i) = tdata2 Or tdata2 = -1) And _
               (Me.Data3(i) = tdata3 Or tdata3 = -1) And _
               (Me.Data4(i) = tdata4 Or tdata4 = -1) Then
                Return i
            End If
        Next
        Return -1
    End Function

    Function totalWeight() As Integer
        Dim i As Integer
        Dim tot As Integer
        For i = 0 To Counter
            tot += Weight(i)
        Next
        Return tot
    End Function

    ''' <summary>
    ''' Returns the highest weight in the list, or 0 for an empty list.
    ''' </summary>
    Function getHighestWeight() As Integer
        Dim i As Integer
        Dim highest As Integer
        If Counter < 0 Then Return 0
        highest = Weight(0)
        For i = 1 To Counter
            If Weight(i) > highest Then highest = Weight(i)
        Next
        Return highest
    End Function

    Sub MultiplyWeight(ByVal multiplier As Integer)
        Dim i As Integer
        For i = 0 To Counter
            Weight(i) = Weight(i) * multiplier
        Next
    End Sub

    ''' <summary>
    ''' Divides every weight, rounding to the nearest whole number. A divider of 0 changes nothing.
    ''' </summary>
    Sub DivideWeight(ByVal divider As Integer)
        Dim i As Integer
        If divider = 0 Then Exit Sub
        For i = 0 To Counter
            Weight(i) = CInt(Weight(i) / divider)
        Next
    End Sub

    ''' <summary>
    ''' Weights become percentages of the total weight, rounded. Example: 1 and 3 give 25 and 75.
    ''' A total of 0 changes nothing.
    ''' </summary>
    Sub Percentify()
        Dim i As Integer
        Dim tot As Double
        For i = 0 To Counter
            tot += Weight(i)
        Next
        If tot = 0 Then Exit Sub
        For i = 0 To Counter
            Weight(i) = CInt(100 * Weight(i) / tot)
        Next
    End Sub

    ''' <summary>
    ''' Weights become shares of the total weight in 1000ths. Example: 1 and 3 give 250 and 750.
    ''' </summary>
    Sub PercentifyReal1000s()
        Dim i As Integer
        Dim tot As Double
        For i = 0 To Counter
            tot += Weight(i)
        Next
        If tot = 0 Then Exit Sub
        For i = 0 To Counter
            Weight(i) = CInt(1000 * Weight(i) / tot)
        Next
    End Sub

    ''' <summary>
    ''' Weights become shares of the total weight in 100000ths.
    ''' </summary>
    Sub PercentifyHighPrecision100thousands()
        Dim i As Integer
        Dim tot As Double
        For i = 0 To Counter
            tot += Weight(i)
        Next
        If tot = 0 Then Exit Sub
        For i = 0 To Counter
            Weight(i) = CInt(100000.0 * Weight(i) / tot)
        Next
    End Sub

    ''' <summary>
    ''' Mirrors the weights between the lowest and the highest, so the highest becomes the lowest
    ''' and the other way round. Example: 10, 30 and 50 become 50, 30 and 10.
    ''' </summary>
    Sub ReverseWeights()
        Dim i As Integer
        Dim lowest As Integer
        Dim highest As Integer
        If Counter < 0 Then Exit Sub
        lowest = Weight(0)
        highest = Weight(0)
        For i = 1 To Counter
            If Weight(i) < lowest Then lowest = Weight(i)
            If Weight(i) > highest Then highest = Weight(i)
        Next
        For i = 0 To Counter
            Weight(i) = highest + lowest - Weight(i)
        Next
    End Sub

    ''' <summary>
    ''' Lowest weight first, with Array.Sort, which may reorder records of equal weight unless
    ''' keepOrderOfEqual is set.
    ''' </summary>
    Sub SortHighSpeed(Optional ByVal keepOrderOfEqual As Boolean = False)
        Dim i As Integer
        Dim keys(Counter), order(Counter) As Integer
        Dim tId(Counter), tWeight(Counter), tData1(Counter), tData2(Counter), tData3(Counter), tData4(Counter), tData5(Counter) As Integer
        If Counter < 1 Then Exit Sub
        For i = 0 To Counter
            keys(i) = Weight(i)
            order(i) = i
        Next
        If keepOrderOfEqual = True Then
            ' The slot number breaks ties, so equal weights stay in their old order.
            Array.Sort(order, Function(a As Integer, b As Integer) If(keys(a) = keys(b), a.CompareTo(b), keys(a).CompareTo(keys(b))))
        Else
            Array.Sort(keys, order)
        End If
        For i = 0 To Counter
            tId(i) = Id(order(i))
            tWeight(i) = Weight(order(i))
            tData1(i) = Data1(order(i))
            tData2(i) = Data2(order(i))
            tData3(i) = Data3(order(i))
            tData4(i) = Data4(order(i))
            tData5(i) = Data5(order(i))
        Next
        For i = 0 To Counter
            Id(i) = tId(i)
            Weight(i) = tWeight(i)
            Data1(i) = tData1(i)
            Data2(i) = tData2(i)
            Data3(i) = tData3(i)
            Data4(i) = tData4(i)
            Data5(i) = tData5(i)
        Next
    End Sub

    ''' <summary>
    ''' Highest weight first, with Array.Sort, which may reorder records of equal weight unless
    ''' keepOrderOfEqual is set.
    ''' </summary>
    Sub ReverseSortHighSpeed(Optional ByVal keepOrderOfEqual As Boolean = False)
        Dim i As Integer
        ' Sorting the negated weights from low to high gives the high to low order.
        For i = 0 To Counter
            Weight(i) = -Weight(i)
        Next
        Me.SortHighSpeed(keepOrderOfEqual)
        For i = 0 To Counter
            Weight(i) = -Weight(i)
        Next
    End Sub

    ''' <summary>
    ''' Lowest weight first. Records with equal weight keep their order.
    ''' </summary>
    Sub Sort()
        Me.SortHighSpeed(True)
    End Sub

    ''' <summary>
    ''' Highest weight first. Records with equal weight keep their order.
    ''' </summary>
    Sub ReverseSort()
        Me.ReverseSortHighSpeed(True)
    End Sub

    ''' <summary>
    ''' Lowest Data5 first. Records with equal Data5 keep their order.
    ''' </summary>
    Sub SortOnData5()
        Dim swap() As Integer
        ' Weight and Data5 trade places for the sort and are traded back after it.
        swap = Weight
        Weight = Data5
        Data5 = swap
        Me.SortHighSpeed(True)
        swap = Weight
        Weight = Data5
        Data5 = swap
    End Sub

    ''' <summary>
    ''' Sorts from highest to lowest weight, then drops the highest topPercent and the lowest
    ''' bottomPercent of the records, rounded down. Example: 25 records with (10, 10) lose the 2
    ''' highest and the 2 lowest.
    ''' </summary>
    Sub TakeOutExtremesAndSort(ByVal topPercent As Integer, ByVal bottomPercent As Integer)
        Dim i As Integer
        Dim topCount As Integer
        Dim bottomCount As Integer
        Me.ReverseSort()
        topCount = CInt(Math.Floor((Counter + 1) * topPercent / 100))
        bottomCount = CInt(Math.Floor((Counter + 1) * bottomPercent / 100))
        If topCount + bottomCount >= Counter + 1 Then Exit Sub
        For i = 0 To topCount - 1
            Me.RemoveNr(0)
        Next
        Counter -= bottomCount
    End Sub

    ''' <summary>
    ''' Picks a slot with a chance in proportion to its weight, from a random source made from the
    ''' seed, so the same seed and list always give the same slot. Records with weight 0 or below
    ''' are never picked. Returns -1 when no record has a positive weight.
    ''' </summary>
    Function GetRandomSlotbasedOnWeightWithSeed(ByVal seed As Integer) As Integer
        Dim i As Integer
        Dim tot As Long
        Dim roll As Long
        Dim rand As New Random(seed)
        For i = 0 To Counter
            If Weight(i) > 0 Then tot += Weight(i)
        Next
        If tot <= 0 Then Return -1
        roll = CLng(Math.Floor(rand.NextDouble() * tot))
        For i = 0 To Counter
            If Weight(i) > 0 Then
                If roll < Weight(i) Then Return i
                roll -= Weight(i)
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' As GetRandomSlotbasedOnWeightWithSeed, but returns the id of the slot, or -1.
    ''' </summary>
    Function GetRandomIdbasedOnWeightWithSeed(ByVal seed As Integer) As Integer
        Dim x As Integer
        x = Me.GetRandomSlotbasedOnWeightWithSeed(seed)
        If x = -1 Then Return -1
        Return Id(x)
    End Function

    ''' <summary>
    ''' Draws an id with a chance in proportion to its weight. The seed comes from
    ''' DrawMod.RandyNumber, so the draw follows the game's shared random source. Returns -1 when
    ''' no record has a positive weight.
    ''' </summary>
    Function GetRandomIdbasedOnWeight() As Integer
        Return Me.GetRandomIdbasedOnWeightWithSeed(DrawMod.RandyNumber.Next())
    End Function

    ''' <summary>
    ''' As GetRandomIdbasedOnWeight, but only records with the given Data1 take part.
    ''' </summary>
    Function GetRandomIdbasedOnWeightWithSpecificData1(ByVal tdata1 As Integer) As Integer
        Dim i As Integer
        Dim part As New SimpleList
        For i = 0 To Counter
            If Data1(i) = tdata1 Then part.AddBlind(Id(i), Weight(i), Data1(i))
        Next
        Return part.GetRandomIdbasedOnWeight()
    End Function

End Class
