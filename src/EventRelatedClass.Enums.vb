Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Text colours of IO_AddText, with the same numbers as the top-level IO_ColNr that other classes
    ''' pass in.
    ''' </summary>
    Public Enum IO_ColNr
        Black
        White
        Green
        Red
        GreenDarker
        GreenDark
        YellowDark
        BlueDark
        BlueCompu
        RedDark
        Yellow
        Gray
        GrayDark
    End Enum

    ''' <summary>
    ''' Fonts of IO_AddText, with the same numbers as the top-level IO_FontNr that other classes pass
    ''' in.
    ''' </summary>
    Public Enum IO_FontNr
        Regular
        Header
        SuperHeader
        RegularBigger
        Small
        VerySmall
        Digital
        RegularBold
        RegularBiggerBold
        SmallHeader
        SmallerHeader
    End Enum

    ''' <summary>
    ''' Rule variable numbers (DataClass.RuleVar).
    ''' </summary>
    Public Enum eRuleVar
        ' Base SFTypeVar slot of the fuel, ammo and upkeep items of a troop type.
        itemClassSetup = 407
    End Enum

    ''' <summary>
    ''' Rule variable numbers (DataClass.RuleVar) of the event engine.
    ''' </summary>
    Public Enum eInt
        ' Event debugging.
        LogWriteDuringGame = 948
        EnableProfiling = 445
        ' Only events of this group run (0 all).
        EventsFilterCategory = 815
        ' Intercept and ranged fire list.
        DynamicInterceptValues = 485
    End Enum

    ''' <summary>
    ''' Moments at which DoCheckEvents runs events.
    ''' </summary>
    Public Enum gSubPhase
        ' Event check modes (EventClass.CheckMode): 4 start of a turn, 6 AI turn.
        NewTurn = 4
        MapScreenPush = 7
    End Enum

    ''' <summary>
    ''' Historical unit types (HistoricalUnitObj.Type).
    ''' </summary>
    Public Enum tHistUnitType
        ' Historical types: an HQ is 5 plus the HQ levels below it, 8 the top HQ.
        OHQ = 5
        SHQ = 8
    End Enum

    ''' <summary>
    ''' Military posts, as character job types.
    ''' </summary>
    Public Enum tCharT
        ' Character job types: 2 commander of a historical unit, 4 commander of a higher HQ.
        General = 2
        ChiefofArmy = 4
    End Enum

    ''' <summary>
    ''' String list ids of the setup libraries.
    ''' </summary>
    Public Enum stl
        locations = 123
        itemgroup
        itemgrouplinks
        itemgrouprequirements
        structuregroups
        structuregrouplinks
        unitgroups
        unitgrouplinks
        buildinggroups
        locationreturns
        culturesubtype
        culturegroups
        peopleChanges
        individualpeoples
        rulers
        peoplelinks
        cultureaddchange2
        misc = 156
    End Enum

End Class
