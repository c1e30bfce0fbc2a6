''' <summary>
''' The units of an AI front by their AI id. counter is the index of the last used slot, and -1
''' means the list is empty. unr holds the unit number that goes with each AI id; it is set when a
''' unit is added and refreshed by the theater (GetUnitByAIid) when units may have moved in
''' UnitObj.
''' </summary>
Public Class AIUnitList
    Public counter As Integer
    Public AIid() As Integer
    Public unr() As Integer

    Public Sub New()
        counter = -1
        ReDim AIid(10)
        ReDim unr(10)
    End Sub

    ''' <summary>
    ''' Adds unit number tunr with its AI id tAIid; a unit already listed is not added twice.
    ''' </summary>
    Public Sub AddUnit(ByVal tunr As Integer, ByVal tAIid As Integer)
        If FindAiIDSlot(tAIid) > -1 Then Exit Sub
        counter += 1
        If counter > UBound(AIid) Then
            ReDim Preserve AIid(counter + 10)
            ReDim Preserve unr(counter + 10)
        End If
        AIid(counter) = tAIid
        unr(counter) = tunr
    End Sub

    ''' <summary>
    ''' The slot of the unit with AI id tAIid, or -1.
    ''' </summary>
    Public Function FindAiIDSlot(ByVal tAIid As Integer) As Integer
        Dim i As Integer
        For i = 0 To counter
            If AIid(i) = tAIid Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Removes the unit with AI id tAIid; later slots move down one, so the order is kept.
    ''' </summary>
    Public Sub removeAiId(ByVal tAIid As Integer)
        Dim i As Integer
        Dim slot As Integer
        slot = FindAiIDSlot(tAIid)
        If slot = -1 Then Exit Sub
        For i = slot To counter - 1
            AIid(i) = AIid(i + 1)
            unr(i) = unr(i + 1)
        Next
        counter -= 1
    End Sub

    Public Function Clone() As AIUnitList
        Dim i As Integer
        Dim tlist As New AIUnitList
        ReDim tlist.AIid(UBound(AIid))
        ReDim tlist.unr(UBound(unr))
        tlist.counter = counter
        For i = 0 To counter
            tlist.AIid(i) = AIid(i)
            tlist.unr(i) = unr(i)
        Next
        Return tlist
    End Function
End Class
