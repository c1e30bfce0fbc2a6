''' <summary>
''' Element types of dynamic message markup. None is an unknown type.
''' </summary>
Public Enum DynamicType
    None
    TextField
    PictureField
    OptionField
    PageBreak
End Enum
