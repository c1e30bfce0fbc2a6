''' <summary>
''' The value a function returns together with the text that explains it.
''' </summary>
Public Structure FunctionFeedback
    Public value As Integer
    Public texty As String
End Structure
