''' <summary>
''' One unit in a battle: an entry of CombatClass.UList. Round fields hold the combat round in which
''' it happened, 0 while it has not happened.
''' </summary>
Public Class CombatUnitClass
    Public UNr As Integer
    ' 1 = attacking side, 0 = defending side.
    Public Uattacker As Integer
    Public URetreat As Integer
    ' 1 retreat, 2 out of action points, 5 panic.
    Public URetreatMode As Integer
    Public URetreated As Integer
    Public UBreaks As Boolean
    Public UDead As Integer
    ' Action points spent on the combat rounds so far.
    Public UApSpend As Integer
    ' HQ power percentage of the unit.
    Public UhqPow As Integer
    ' Hex the unit falls back to; onmap False when it cannot retreat.
    Public UCanRetreat As Coordinate
    ' Scratch values of the custom combat calls (cached leader lookups).
    Public Utemp1 As Integer
    Public Utemp2 As Integer
    Public Utemp3 As Integer
End Class
