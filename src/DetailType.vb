''' <summary>
''' Kinds of detailed report rows, stored as a number in column 0 of the report list (SE_Data 211).
''' </summary>
Public Enum DetailType
    ' 0 is left for custom reports (Helper_AddDetailedCustomReport).
    RegularTaskReport = 1
    RegularZoneEconomy
    RegimeNews
    RegimeNewsWithoutCinematic
    RegimeRevolutionWithoutCinematic
    CharacterNews
    CharacterNewsWithoutCinematic
    CharacterDeath
    Faction
    ForeignAffairs
    DeclareWar
    DecisionMade
    Defection
    Combat
    Nuke
    TerritoryGain
    TerritoryLoss
    Treasure
    Artifact
    FateCard
    PoliticalPack
    AdvPoliticsLawCost
    GREAT_POSITIVE
    NewAssetType
    ModelDeveloped
    ModelTypeDiscovered
    TechFieldDiscovered
    Reached100Tech
    OOBDiscovered
    OOBOperationalised
End Enum
