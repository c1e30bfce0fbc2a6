''' <summary>
''' Fonts of the IO popup markup (see EventRelatedClass.IO_AddText, which keeps its own copy of this
''' enum with the same numbers).
''' </summary>
Public Enum IO_FontNr
    Regular
    Header
    SuperHeader
    RegularBigger
    Small
    VerySmall
    Digital
    RegularBold
    RegularBiggerBold
    SmallHeader
    SmallerHeader
End Enum
