''' <summary>
''' Stance of an AI front.
''' </summary>
Public Enum Stance
    ' AIFront.Stance numbers: 1 retreat, 2 hold, 3 attack, 4 retreat without delay.
    Hold = 2
    Attack = 3
    Ambush = 5
End Enum
