' Stand-in for the game's PBEM3 server: one registered user.
Public Class UserClass
    Public UserID As Integer
    Public Username As String
    Public Password As String
    Public Email As String
    ''' <summary>
    ''' The session token made at registration. Logins are refused (their serial can't be checked
    ''' here), so a test hands this token to the client itself.
    ''' </summary>
    Public Token As String
    Public Rating As Integer
    Public RatingDate As DateTimeOffset
End Class
