''' <summary>
''' Group of an IO flag: flags of a radio group switch each other off.
''' </summary>
Public Enum IO_FlagT
    ' 0 is a flag on its own.
    Radio = 1
End Enum
