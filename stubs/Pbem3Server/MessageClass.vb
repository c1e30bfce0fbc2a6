' Stand-in for the game's PBEM3 server: a server message, public (UserID 0) or for one user.
Public Class MessageClass
    Public MessageID As Integer
    Public UserID As Integer
    Public IssueDateTime As DateTimeOffset
    ''' <summary>
    ''' MinValue means the message does not expire.
    ''' </summary>
    Public ExpiryDateTime As DateTimeOffset
    Public Subject As String
    Public MessageText As String
    Public Viewed As Boolean
End Class
