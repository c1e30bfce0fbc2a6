''' <summary>
''' Enums of the character data.
''' </summary>
Public Module Enums
    ''' <summary>
    ''' Roles a character holds in a regime.
    ''' </summary>
    Public Enum CharacterRegimeRole
        ' Character job types as in column 6 of the character list (SE_Data 196): 3 commander of a corps HQ,
        Commander = 3
        ' 4 commander of a higher HQ, 5 director, 8 secretary, 9 head of a department.
        FleetAdmiral = 4
        OrganisationDirector = 5
        Secretary = 8
        ColonyDirector = 9
    End Enum
End Module
