''' <summary>
''' Item ids of the item classes a troop type needs.
''' </summary>
Public Enum ItemClassEnum
    ' The item each of SFTypeVar 61 to 67 counts, in that order (see the cost icons in Classes.EventRelated).
    supplies = 9
    fuel = 2
    rations = 8
    spare11 = 13
    spare12 = 14
    artilleryAmmo = 4
    airAmmo = 3
End Enum
