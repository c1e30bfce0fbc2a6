' Stand-in for the game's PBEM++ server: one registered user.
Public Class UserClass
    Public UserID As Integer
    Public Login As String
    Public Password As String
    Public Email As String
    ''' <summary>
    ''' The session made at registration, sent back by the client as the cookie PBEMSESSION=Token;
    ''' Logins are refused (their serial can't be checked here), so a test puts this cookie in
    ''' EditObj.ServerCookieValue itself. Empty after logout.
    ''' </summary>
    Public Token As String
    Public Rating As Integer
    Public Wins As Integer
    Public Losses As Integer
    Public Draws As Integer
End Class
