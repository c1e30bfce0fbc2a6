''' <summary>
''' A plan of the DC2 AI: its fronts, 0 to Counter (-1 when empty).
''' </summary>
Public Class AIFrontList
    Public ai As DC2AIClass
    Public Counter As Integer
    Public Front() As AIFront

    Public Sub New(ByRef tai As DC2AIClass)
        ai = tai
        Counter = -1
        ReDim Front(10)
    End Sub

    ''' <summary>
    ''' Adds tfront and records its stance as StartStance. With atStart the front goes before the
    ''' fronts already in the plan (the single-unit escape, reserve and engineer fronts are planned
    ''' before the area fronts); otherwise it goes last.
    ''' </summary>
    Public Sub AddFront(ByVal tfront As AIFront, ByVal atStart As Boolean)
        Dim i As Integer
        Counter += 1
        If Counter > UBound(Front) Then ReDim Preserve Front(Counter + 10)
        tfront.StartStance = tfront.Stance
        If atStart Then
            For i = Counter To 1 Step -1
                Front(i) = Front(i - 1)
            Next
            Front(0) = tfront
        Else
            Front(Counter) = tfront
        End If
    End Sub

    ''' <summary>
    ''' The slot of the front with id tFrontID, or -1.
    ''' </summary>
    Public Function GetFrontNr(ByVal tFrontID As Integer) As Integer
        Dim i As Integer
        For i = 0 To Counter
            If Front(i).FrontID = tFrontID Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The front with id tFrontID, or Nothing.
    ''' </summary>
    Public Function FindFront(ByVal tFrontID As Integer) As AIFront
        Dim nr As Integer = GetFrontNr(tFrontID)
        If nr = -1 Then Return Nothing
        Return Front(nr)
    End Function

    ''' <summary>
    ''' A plan with a copy of every front, so simulating or changing it leaves this plan as it is.
    ''' </summary>
    Public Function Clone() As AIFrontList
        Dim i As Integer
        Dim tlist As New AIFrontList(ai)
        For i = 0 To Counter
            tlist.Counter += 1
            If tlist.Counter > UBound(tlist.Front) Then ReDim Preserve tlist.Front(tlist.Counter + 10)
            tlist.Front(tlist.Counter) = Front(i).Clone
        Next
        Return tlist
    End Function
End Class
