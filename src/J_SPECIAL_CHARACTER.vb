''' <summary>
''' Special characters, as character job types.
''' </summary>
Public Enum J_SPECIAL_CHARACTER
    ' Job type 8 is the secretary.
    TheSecretary = 8
End Enum
