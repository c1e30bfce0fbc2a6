Partial Public Class AITheater
    ''' <summary>
    ''' The codes of the Owner matrix (DC2AIClass.SetOwnerMatrix).
    ''' </summary>
    Public Enum aiOwner
        none = 0
        own = 1
        enemy = 2
        allied = 3
    End Enum

    ''' <summary>
    ''' AIFront.Stance as the planning reads it: 1 retreat, 2 hold (grind the enemy down where the
    ''' line stands), 3 attack, 4 retreat without delay, 5 support (ambush: hold back and strike
    ''' what comes in).
    ''' </summary>
    Public Enum believeStance
        Retreat = 1
        Grind = 2
        Attack = 3
        FullRetreat = 4
        Support = 5
    End Enum
End Class
