''' <summary>
''' Production pools of the economic AI.
''' </summary>
Public Enum Pool
    ' Pool numbers of the economic AI: 1 food, 2 metal, 3 industry, 4 oil, 6 water ...
    Food = 1
End Enum
