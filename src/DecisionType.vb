''' <summary>
''' The level a decision is taken at, which decides who is involved in it.
''' </summary>
Public Enum DecisionType
    National
    Council
    Department
    Zone
    Unit
End Enum
