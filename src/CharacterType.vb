''' <summary>
''' Professions a character is looked up by (as job type in Helper_GetCharacterId).
''' </summary>
Public Enum CharacterType
    General_Prof
    Spokesperson_Prof
    Miner_Prof
End Enum
