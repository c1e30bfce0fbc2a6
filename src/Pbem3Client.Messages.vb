' Reads public or private server message lists for the current game and marks a message as viewed
' or not, all through the shared GET and POST helpers.
Imports Newtonsoft.Json

Partial Public Class Pbem3Class

    Friend Const API_GetMessages As String = "/servermessages/list/public/"

    Friend Const API_SetMessagesAsViewed As String = "/servermessages/viewed"


    Public Async Function GetMyPublicServerMessages() As Task(Of String)
        ' The game id is appended directly to the constant, which already ends in "/".
        Dim url As String = API_GetMessages & _gameId.ToString
        Return Await GetJsonStringAsync(url).ConfigureAwait(False)
    End Function


    Public Async Function GetMyPrivateServerMessages() As Task(Of String)
        ' Differs from the public list only in the "private" path segment.
        Dim url As String = "/servermessages/list/private/" & _gameId.ToString
        Return Await GetJsonStringAsync(url).ConfigureAwait(False)
    End Function


    Public Async Function SetMessageAsViewed(ByVal ID As Integer, ByVal viewed As Boolean) As Task(Of String)
        Dim url As String = API_SetMessagesAsViewed
        ' The flag is sent as given, so False records the message as not viewed.
        Dim payload = New With {.MessageID = ID, .Viewed = viewed}
        Dim json As String = JsonConvert.SerializeObject(payload)
        Return Await PostJsonStringAsync(url, json).ConfigureAwait(False)
    End Function


End Class
