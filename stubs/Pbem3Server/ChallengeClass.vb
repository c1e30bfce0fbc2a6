' Stand-in for the game's PBEM3 server: one challenge, open until every side has a player.
Public Class ChallengeClass
    Public ChallengeID As Integer
    Public Title As String
    Public FileData() As Byte
    Public MiscDataB64 As String
    Public Ranked As Boolean
    Public Password As String
    Public ChallengerSideNum As Integer
    ''' <summary>
    ''' 0 open, 1 started (InstanceID holds the game), 2 cancelled.
    ''' </summary>
    Public Status As Integer
    Public CreatedDateTime As DateTimeOffset
    Public NextTransactionUID As String
    Public InstanceID As Integer
    Public SidesNum As Integer
    ' Indexed by side number 1 to SidesNum; a UserID of 0 is a free side.
    Public SideUserID() As Integer
    Public SideJoinDateTime() As DateTimeOffset
    Public SideMiscDataB64() As String
End Class
