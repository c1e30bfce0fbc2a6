''' <summary>
''' String list ids used by the demand handling.
''' </summary>
Public Enum EnumStringlistData
    ' String list ids in SE_Data.
    card_character = 196
    card_evt_view = 160
    data_regime = 143
    card_insttype = 1
    card_evt = 2
    data_dialogreply = 3
    data_installation = 4
    data_president = 5
    data_news = 6
    temp_integers = 7
    data_faction_attitude_sums = 8
    data_happiness = 9
    data_happiness_log = 10
    data_factions = 11
    data_demands = 12
    data_storyline = 13
    data_profiles = 14
    data_faction_members = 15
    data_zoneinventory_files = 16
End Enum
