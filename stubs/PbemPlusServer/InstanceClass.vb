' Stand-in for the game's PBEM++ server: one running (or finished) game and its latest file.
Public Class InstanceClass
    Public InstanceID As Integer
    Public Player1ID As Integer
    Public Player2ID As Integer
    ''' <summary>
    ''' The player who must play (upload) the next turn.
    ''' </summary>
    Public PlayerToID As Integer
    Public TurnNo As Integer
    Public GameName As String
    Public DateIssued As Date
    Public LastUploaded As Date
    Public GameOver As Boolean
    Public Player1Losses As Integer
    Public Player2Losses As Integer
    Public Player1Viewed As Integer
    Public Player2Viewed As Integer
    Public Resigned As Integer
    Public ScorePlayer1 As Integer
    Public MiscData As String
    Public FileData() As Byte
End Class
