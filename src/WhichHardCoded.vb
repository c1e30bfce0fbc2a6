''' <summary>
''' Numbers of checkHardcodedIF.
''' </summary>
Public Enum WhichHardCoded
    ' checkHardcodedIF 13 gives the highest character id.
    HardCoded_ModSESavedNextHardCodedStringList = 13
End Enum
