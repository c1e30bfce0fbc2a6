''' <summary>
''' A percentage modifier (100 is no change) with the text that explains it.
''' </summary>
Public Structure ModifierPlusText
    Public moddy As Integer
    Public texty As String
End Structure
