''' <summary>
''' Item ids.
''' </summary>
Public Enum Item
    ' Item ids of the item list (SE_Data). 1 to 5 are also the mined resources.
    Oil = 1
    Metal = 2
    Rare = 3
    Radio = 4
    Water = 5
    Food = 7
    Ammo = 10
    Machines = 13
    HiTech = 14
    Energy = 15
End Enum
