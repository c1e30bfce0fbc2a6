''' <summary>
''' Columns of the zone inventory list.
''' </summary>
Public Enum EnumStringlistZoneInventoryFiles
    ' Column 0 is the zone.
    dataitemid = 1
    amount = 2
    capacity = 3
End Enum
