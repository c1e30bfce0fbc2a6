''' <summary>
''' Columns of the installation setup list.
''' </summary>
Public Enum EnumStringlistSetupData
    ' Column 0 is the instance id.
    salary = 1
    day
    HoursWorkedPerWeek
    HolidayDaysPerMonth
    recruited
    LegacyRights
    MilitaryRights
    PoliticalRights
    Fired
    IsImmediate
    InstType0
    InstType1
End Enum
