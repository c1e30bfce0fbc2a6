''' <summary>
''' Columns of the zone key list.
''' </summary>
Public Enum EnumStringlistCardEvtView
    ' Value column of the zone key list, keyed by zone (column 0) and key (column 1).
    indexes2 = 2
End Enum
