''' <summary>
''' The messages of the PBEM++ service. ServerClass starts a new, empty one for every command it
''' sends.
''' </summary>
Public Class MessageList
End Class
