''' <summary>
''' Element types of UDS markup ([type]...[/type] in an [element]). None is an unknown type.
''' </summary>
Public Enum UDSType
    None
    Text
    Line
    Layout
    Hidden
    Button
End Enum
