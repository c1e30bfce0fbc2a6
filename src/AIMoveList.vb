''' <summary>
''' The orders an AI theater plans for one front. Counter is the index of the last move, -1 when
''' the list is empty. ArtPresent and AirPresent tell that artillery or air support is part of the
''' plan.
''' </summary>
Public Class AIMoveList
    Public Counter As Integer
    Public Move() As AIMove
    Public ArtPresent As Boolean
    Public AirPresent As Boolean

    Public Sub New()
        Counter = -1
        ReDim Move(10)
    End Sub

    Public Sub AddMove(ByVal tmove As AIMove)
        Counter += 1
        If Counter > UBound(Move) Then ReDim Preserve Move(Counter + 10)
        Move(Counter) = tmove
    End Sub

    ''' <summary>
    ''' Removes move nr; later moves shift down one slot, so the order is kept.
    ''' </summary>
    Public Sub RemoveMove(ByVal nr As Integer)
        Dim i As Integer
        If nr < 0 Or nr > Counter Then Exit Sub
        For i = nr To Counter - 1
            Move(i) = Move(i + 1)
        Next
        Move(Counter) = Nothing
        Counter -= 1
    End Sub

    ''' <summary>
    ''' Every move is copied into a new AIMove, so changing the clone leaves this list unchanged.
    ''' </summary>
    Public Function Clone() As AIMoveList
        Dim i As Integer
        Dim tmove As AIMove
        Dim tlist As New AIMoveList
        For i = 0 To Counter
            tmove = New AIMove
            tmove.UnitAIid = Move(i).UnitAIid
            tmove.MoveTo = Move(i).MoveTo
            tmove.AttackOn = Move(i).AttackOn
            tmove.finalTo = Move(i).finalTo
            tmove.BridgeToo = Move(i).BridgeToo
            tmove.isMode = Move(i).isMode
            tmove.IsArt = Move(i).IsArt
            tmove.IsAir = Move(i).IsAir
            tmove.IsTransportAir = Move(i).IsTransportAir
            tlist.AddMove(tmove)
        Next
        tlist.ArtPresent = ArtPresent
        tlist.AirPresent = AirPresent
        Return tlist
    End Function
End Class
