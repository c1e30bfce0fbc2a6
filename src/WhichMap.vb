''' <summary>
''' Event pictures of the map library.
''' </summary>
Public Enum WhichMap
    map_SmallPic
End Enum
