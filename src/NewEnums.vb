''' <summary>
''' Enums of library variables and string list columns, and of the product and job codes. They
''' are reachable as NewEnums.X and, being members of a module, as X.
''' </summary>
Public Module NewEnums
    ''' <summary>
    ''' What the value of a library variable or a string list column holds.
    ''' </summary>
    Public Enum LibVarValueType
        Number
        Text
        YesNo
        RegimeId
        HistoricalUnitId
        HistoricalUnitModelId
        OfficerId
        SFTypeId
        LandscapeId
        LocationTypeId
        PeopleId
        RoadId
        RiverId
        ActionCardId
        EventPicId
        SmallGfxId
    End Enum

    ''' <summary>
    ''' What a library variable belongs to.
    ''' </summary>
    Public Enum LibVarType
        General
        Hex
        Regime
        HistoricalUnit
        HistoricalUnitModel
        Officer
        SFtype
        Landscape
        LocationType
        People
        Road
        River
    End Enum

    ''' <summary>
    ''' Products (DataClass.Product).
    ''' </summary>
    Public Enum Prods
        ' DataClass.Product of this game.
        Cmd_Ants = 7
    End Enum

    ''' <summary>
    ''' Character jobs.
    ''' </summary>
    Public Enum JobType
        ' Character job types as in column 6 of the character list (SE_Data 196).
        Secretary = 8
    End Enum
End Module
