''' <summary>
''' One planned order of an AI theater for one unit: a move to MoveTo (and on to finalTo when that
''' is on the map), an attack on AttackOn, or both. Coordinates are real map coordinates; a
''' Coordinate with onmap False means "not used".
''' </summary>
Public Class AIMove
    Public UnitAIid As Integer
    Public MoveTo As Coordinate
    Public AttackOn As Coordinate
    Public finalTo As Coordinate
    ''' <summary>
    ''' The hexside (0-5) of the target hex on which the engineer also builds a bridge, -1 for none.
    ''' </summary>
    Public BridgeToo As Integer
    ''' <summary>
    ''' The move mode the unit uses for this order (0 = its normal mode).
    ''' </summary>
    Public isMode As Integer
    Public IsArt As Boolean
    Public IsAir As Boolean
    Public IsTransportAir As Boolean

    Public Sub New()
        UnitAIid = -1
        BridgeToo = -1
        isMode = 0
    End Sub
End Class
