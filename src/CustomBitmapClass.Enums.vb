Partial Public Class CustomBitmapClass

    ''' <summary>
    ''' Game rules the unit counter depends on.
    ''' </summary>
    Public Enum eGameVariable
        ' Rule variable numbers (DataClass.RuleVar).
        HistoricalToggle = 344
        BreakPercent = 307
        NoRangeOrCarry = 334
        HistoricalOnly = 847
        Historic_FC_Alternative_Lines_enabled = 983
    End Enum

    ''' <summary>
    ''' Historical unit variables the unit counter shows.
    ''' </summary>
    Public Enum eHistoricalVariable
        ' Historical unit variable numbers (GiveHisVarValue).
        LightEquipment = 11
        number1 = 13
        number2 = 14
        airbasesize = 55
        airoperationalrange = 56
        airstrength = 57
    End Enum

    ''' <summary>
    ''' Troop type variables the unit counter depends on.
    ''' </summary>
    Public Enum eSFTypeVariable
        ' Troop type variable numbers (SFTypeVar).
        FaceFront = 82
        UseVariableGraphic = 89
    End Enum

    ''' <summary>
    ''' Orders the unit counter marks units for.
    ''' </summary>
    Public Enum eOrderType
        ' EditClass.OrderType numbers.
        CombinedArms = 2
        DisbandTroops = 11
        TransferTroops = 12
        DisbandUnit = 13
        ReorganizeUnit = 14
        MergeUnit = 15
        SetAirStrike = 3
        Attack = 9
        AirBorneDrop = 19
        Amphibious = 33
    End Enum

    ''' <summary>
    ''' Theaters of a troop type.
    ''' </summary>
    Public Enum eTheater
        ' SFTypeClass.Theater: 0 land, 1 navy, 2 air.
        Land = 0
    End Enum

End Class
