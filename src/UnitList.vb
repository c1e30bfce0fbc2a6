''' <summary>
''' A list of unit numbers, each with up to three values that go with it. counter is the index of
''' the last used slot, and -1 means the list is empty.
''' </summary>
<Serializable()> _
Public Class UnitList
    Public counter As Integer
    Public unr() As Integer
    Public data() As Integer
    Public data2() As Integer
    Public data3() As Integer

    Public Sub New()
        counter = -1
        ReDim unr(10)
        ReDim data(10)
        ReDim data2(10)
        ReDim data3(10)
    End Sub

    ''' <summary>
    ''' Appends the unit with its values at the end, without looking for the same unit.
    ''' </summary>
    Public Sub add(ByVal tunr As Integer, ByVal tdata As Integer, ByVal tdata2 As Integer, ByVal tdata3 As Integer)
        counter += 1
        If counter > UBound(unr) Then
            ReDim Preserve unr(counter + 100)
            ReDim Preserve data(counter + 100)
            ReDim Preserve data2(counter + 100)
            ReDim Preserve data3(counter + 100)
        End If
        unr(counter) = tunr
        data(counter) = tdata
        data2(counter) = tdata2
        data3(counter) = tdata3
    End Sub

    ''' <summary>
    ''' Removes the first entry for unit tunr. Later entries move down one slot.
    ''' </summary>
    Public Sub remove(ByVal tunr As Integer)
        Dim i As Integer
        Dim x As Integer
        x = -1
        For i = 0 To counter
            If unr(i) = tunr Then
                x = i
                Exit For
            End If
        Next
        If x = -1 Then Exit Sub
        For i = x To counter - 1
            unr(i) = unr(i + 1)
            data(i) = data(i + 1)
            data2(i) = data2(i + 1)
            data3(i) = data3(i + 1)
        Next
        counter -= 1
    End Sub

    Public Function CheckIfPresent(ByVal tunr As Integer) As Boolean
        Dim i As Integer
        For i = 0 To counter
            If unr(i) = tunr Then Return True
        Next
        Return False
    End Function
End Class
