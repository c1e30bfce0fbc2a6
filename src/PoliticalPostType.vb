''' <summary>
''' Political posts, as character job types.
''' </summary>
Public Enum PoliticalPostType
    ' Character job types as stored in column 6 of the character list (SE_Data 196).
    SHQ = 2
    King = 11
End Enum
