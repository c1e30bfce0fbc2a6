''' <summary>
''' How a PBEM3 game ended. It is sent to the server as its number.
''' </summary>
Public Enum Pbem3GameEndType
    None
    Victory
    Resignation
    Draw
End Enum
