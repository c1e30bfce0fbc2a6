''' <summary>
''' String list ids used by the zone placement helpers.
''' </summary>
Public Enum StringListEnum
    ' String list ids: zones (SE_Data), random zone list (SE_Random), landscape types, asset types, assets.
    zone_data = 123
    ZoneList = 132
    landscapetypes = 362
    SE_Forestry = 362
    landflags = 144
    SE_FullZoneLoc = 148
    zonemines = 157
End Enum
