''' <summary>
''' Holds the outcome of an order: success flag, error and info text, a number, coordinates, and
''' battle details starting at -1 or False.
''' </summary>
Public Class OrderResult
    Public OK As Boolean
    Public ErrorString As String
    Public InfoString As String
    Public Data As Int32

    Public CList As New CoordList
    Public BattleUnit As Int32 = -1
    Public BattleX As Int32 = -1
    Public BattleY As Int32 = -1
    Public BattleMap As Int32
    Public BattleIntercept As Boolean = False
    Public BattleBreakContact As Boolean = False
End Class
