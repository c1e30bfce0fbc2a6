''' <summary>
''' Columns of the faction list.
''' </summary>
Public Enum EnumStringlistFactionData
    name = 1
End Enum
