''' <summary>
''' Columns of the happiness list.
''' </summary>
Public Enum EnumStringlistHappinessData
    name = 1
    value = 2
End Enum
