''' <summary>
''' Stages of a diplomatic pact.
''' </summary>
Public Enum J_DIPPACT_STAGE
    ' "dippact" values: 0 none, 1 non-aggression, 2 friendship, 3 victory.
    Victory_Pact = 3
End Enum
