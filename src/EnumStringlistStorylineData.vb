''' <summary>
''' Columns of the storyline list.
''' </summary>
Public Enum EnumStringlistStorylineData
    demandId = 0
    instanceid = 1
    instancecharacterid = 2
    characterid = 3
    demand_reply = 4
End Enum
