''' <summary>
''' Plain data holders: one record for a dated server message with a viewed flag, and one status
''' object that gathers log and JSON lines with error and finish flags.
''' </summary>
Public Class Pbem3ServerMessageClass
    Public MessageID As Integer = 0
    Public IssueDateTime As DateTimeOffset = DateTimeOffset.MinValue
    Public ExpiryDateTime As DateTimeOffset = DateTimeOffset.MinValue
    Public Subject As String = ""
    Public MessageText As String = ""
    Public Viewed As Boolean = False
End Class

Public Class Pbem3StatusClass
    Public logList As SimpleStringList
    Public errorOccured As Boolean
    Public errorString As String = ""
    Public finishOccured As Boolean
    Public jsonList As SimpleStringList
    ''' <summary>
    ''' Creates both lists up front so a new status object never starts with Nothing in them.
    ''' </summary>
    Public Sub New()
        logList = New SimpleStringList
        errorOccured = False
        finishOccured = False
        jsonList = New SimpleStringList
    End Sub

End Class
