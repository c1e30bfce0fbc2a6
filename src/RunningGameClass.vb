''' <summary>
''' One running PBEM++ game of the player, as ServerClass reads it from games_list.php into
''' EditObj.ServerRunningGameList. The loss flags, Viewed and lastTurnUploaded are only set for a
''' game that is over.
''' </summary>
Public Class RunningGameClass
    Public gameInstanceID As Integer
    Public pairedGameID As Integer
    Public playerToUserName As String
    Public Player1UserName As String
    Public Player2UserName As String
    Public TurnNo As Integer
    Public GameName As String
    Public DateIssued As DateTime
    Public lastUploaded As DateTime
    Public GameOver As Boolean
    Public MiscData As String
    Public Player1Losses As Integer
    Public Player2Losses As Integer
    Public Viewed As Integer
    Public lastTurnUploaded As DateTime

    Public Sub New()
    End Sub
End Class
