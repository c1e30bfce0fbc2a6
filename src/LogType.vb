''' <summary>
''' Kinds of zone log entries. The number is stored in column 4 of the zone log list (SE_Data 167)
''' and compared with location log types.
''' </summary>
Public Enum LogType
    ' Rows that only carry a custom key in column 5 of the zone log.
    None = 0
    PrivateEconomy = 1
    PublicEconomy = 2
    Militia = 3
    EnemyCovertOps = 4
    PopChange = 5
    WorkerChange = 6
    PopHapinessChange = 7
    WorkerHapinessChange = 8
    PopLoyaltyChange = 9
    MilitancyChange = 10
    FearChange = 11
    DangerChange = 12
    Unrestchange = 13
    TerritoryLoss = 14
    TerritoryGain = 15
    ' The last three are location log codes: 101 items a location received, 102 items it sent back, 201 items it requested.
    Request_Item = 101
    Return_Item = 102
    GLT_zoneExBudget = 201
End Enum
