''' <summary>
''' Text colours of the IO popup markup (see EventRelatedClass.IO_AddText, which keeps its own copy of
''' this enum with the same numbers).
''' </summary>
Public Enum IO_ColNr
    Black
    White
    Green
    Red
    GreenDarker
    GreenDark
    YellowDark
    BlueDark
    BlueCompu
    RedDark
    Yellow
    Gray
    GrayDark
End Enum
