''' <summary>
''' Faction posts, as character job types.
''' </summary>
Public Enum EnumFactionReputation2
    ' Job type 11 is the regime leader.
    government_supreme = 11
End Enum
