' Registers accounts and serials and logs in, posting JSON to paths under "/authentication/",
' which the shared POST helper logs with request and response bodies shown as "[hidden]".
Imports Newtonsoft.Json

Partial Public Class Pbem3Class

    Public Async Function RegisterAsync(login As String, password As String, email As String) As Task(Of String)
        Dim url As String = "/authentication/register"
        Dim payload = New With {.Login = login, .Password = password, .Email = email}
        Dim json As String = JsonConvert.SerializeObject(payload)
        Return Await PostJsonStringAsync(url, json).ConfigureAwait(False)
    End Function


    Public Async Function RegisterSerialAsync(serialNum As String) As Task(Of String)
        Dim url As String = "/authentication/serials"
        ' The endpoint receives a JSON array holding one object, e.g.
        ' [{"SerialNum":"...","GameID":5}], not a bare object.
        Dim serials As Object() = New Object() {New With {.SerialNum = serialNum, .GameID = _gameId}}
        Dim json As String = JsonConvert.SerializeObject(serials)
        Return Await PostJsonStringAsync(url, json).ConfigureAwait(False)
    End Function


    Public Async Function LoginAsync(login As String, password As String, serialNum As String) As Task(Of String)
        Dim url As String = "/authentication/login"
        ' The current _gameId is always sent, and OverrideGameID is fixed at 0.
        Dim payload = New With {.Login = login, .Password = password, .SerialNum = serialNum, .GameID = _gameId, .OverrideGameID = 0}
        Dim json As String = JsonConvert.SerializeObject(payload)
        Return Await PostJsonStringAsync(url, json).ConfigureAwait(False)
    End Function

End Class
