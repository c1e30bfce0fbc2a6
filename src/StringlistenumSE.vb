''' <summary>
''' Column numbers of string lists.
''' </summary>
Public Enum StringlistenumSE
    ' Columns of the lists in StringListEnum.
    SE_RandomZoneList_InitialHomeX = 5
    SE_RandomZoneList_InitialHomeY = 6
    forestry_forestry = 3
    forestry_WithinLoc = 4
    zonemines_main_zoneId = 0
    zonemines_NeighbourZone = 1
End Enum
