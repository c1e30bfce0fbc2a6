''' <summary>
''' Transport kinds of a movement type.
''' </summary>
Public Enum MovementTypeEnum
    ' DataClass.transportMovementType: 0 normal, 1 river, 2 both.
    Air = 3
End Enum
