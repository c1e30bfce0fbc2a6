''' <summary>
''' Historical unit types (HistoricalUnitObj.Type).
''' </summary>
Public Enum DiceUnitType
    ' Historical type 8 is the top HQ.
    FactionLeader = 8
End Enum
