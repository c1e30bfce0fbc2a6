''' <summary>
''' Special AI front types (AIFront.FrontType).
''' </summary>
Public Enum AIFrontType
    ' The AI code numbers its other front types 1 to 13, so these follow them.
    DefendCoordinates = 14
    IsolateRegionPocket = 15
    AttackMajorCityDefenceRegionOutsideSupply = 16
End Enum
