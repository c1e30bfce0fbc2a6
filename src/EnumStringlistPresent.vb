''' <summary>
''' Demand list of SE_Present: its id and columns.
''' </summary>
Public Enum EnumStringlistPresent
    ' Columns of the demand list.
    storyid = 0
    instancecharacterid = 1
    ' The demand list id in SE_Present.
    demand = 2
End Enum
