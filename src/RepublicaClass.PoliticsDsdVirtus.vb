' Builds at most one new DSD decision event for a non-AI regime from its Virtus society score and
' appends it to the DSD string lists. It first resolves string-list indexes and reads regime and
' zone values. It then fills a weighted SimpleList of candidates from overlapping Virtus bands.
' Two seeded weighted draws pick first a type-and-level and then one target. A roll against the
' candidate's influence limit can still cancel it. Otherwise the chosen type's texts and scripts
' become linked rows across the event, text, picture, option, stat, effect, comment and cost
' lists.
Partial Public Class RepublicaClass

    ''' <summary>
    ''' RegId is a regime ID, not an index. The index from GetRegimeByID is used only for the AI and
    ''' Sleep checks; regime rows in the lists below are matched by RegId itself. Nothing is written
    ''' when the regime is missing, AI-controlled or asleep, before round 5, when no candidate was
    ''' gathered, or when the influence roll clears the chosen type.
    ''' </summary>
    Sub MakePoliticsDSD_Virtus(ByVal RegId As Integer)
        '--------This sub generates new DSD Issues based on Virtus ---------

        Dim zone_id As Integer
        Dim loc_regime As Integer
        Dim i As Integer
        Dim unrest As Integer
        Dim cas As Integer
        Dim danger As Integer
        Dim pop As Integer
        Dim worker As Integer
        Dim militancy As Integer
        Dim pop_credits As Integer
        Dim char_regime As Integer
        Dim char_populism As Integer
        Dim char_id As Integer
        Dim char_owner As Integer
        Dim char_role As Integer
        Dim char_stat_47 As Integer
        Dim char_stat_49 As Integer
        Dim dice As Integer
        Dim ao As Integer
        Dim slot_nr As Integer
        Dim dsd_type As Integer
        Dim dsd_level As Integer
        Dim dsd_target As Integer
        Dim dsd_value As Integer
        Dim dsd_weight As Integer
        Dim stat_value As Integer
        Dim stat_name As String
        Dim effect_line As String

        ' Keys passed to CheckStringlistID together with a number to locate each string list; some
        ' lookups below spell the same key out literally instead of using these variables.
        Dim data_key As String = "SE_Data"
        Dim politics_key As String = "SE_Politics"

        Dim stlist_char_populism_id As Integer
        Dim stlist_special_resources_id As Integer
        Dim stlist_corruption_id As Integer
        Dim stlist_society_id As Integer
        Dim stlist_arti_flags_id As Integer
        Dim stlist_loyalism_id As Integer
        Dim stlist_cohesion_id As Integer
        Dim stlist_region_militancy_id As Integer
        Dim stlist_region_amphibious_id As Integer
        Dim stlist_region_politics_ints_id As Integer
        Dim stlist_populism_id As Integer
        Dim stlist_tribesmen_id As Integer
        Dim stlist_faction_stats_id As Integer
        Dim stlist_char_opinions_id As Integer
        Dim stlist_char_stats_id As Integer
        Dim stlist_region_aquaticbonuses_id As Integer
        Dim stlist_region_epidemics_id As Integer
        Dim stlist_characters_id As Integer
        Dim stlist_region_cohesion_id As Integer
        Dim stlist_region_volcanicdanger_id As Integer
        Dim stlist_region_expeditionary_id As Integer
        Dim stlist_faction_data_id As Integer
        Dim stlist_char_traits_id As Integer
        Dim stlist_dsd_events_id As Integer
        Dim stlist_dsd_texts_id As Integer
        Dim stlist_dsd_pictures_id As Integer
        Dim stlist_dsd_options_id As Integer
        Dim stlist_dsd_option_costs_id As Integer
        Dim stlist_dsd_option_stats_id As Integer
        Dim stlist_dsd_option_effects_id As Integer
        Dim stlist_dsd_option_texts_id As Integer
        Dim stlist_dsd_flags_id As Integer
        Dim stlist_regime_special_resources_id As Integer
        Dim stlist_region_ideology_id As Integer

        ' GetRegimeByID maps the ID to a RegimeObj index, and a negative result is treated as no
        ' such regime.
        Dim regime_nr As Integer = game.HandyFunctionsObj.GetRegimeByID(RegId)
        If regime_nr < 0 Then Exit Sub

        ' Only non-AI, awake regimes get these events, and none are made before round 5.
        If game.Data.RegimeObj(regime_nr).AI = True Then Exit Sub
        If game.Data.RegimeObj(regime_nr).Sleep = True Then Exit Sub
        If game.Data.Round < 5 Then Exit Sub

        ' Each list is located in two steps: CheckStringlistID turns a key and number into a list
        ' ID, and GetStringListByID turns that ID into the index used with StringListObj. Every
        ' later Data, GetData and AddRowWithData call relies on these indexes, so changing a
        ' number here redirects reads or writes to a different table.
        stlist_char_populism_id = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(data_key, 200, 0, 0))
        stlist_special_resources_id = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(data_key, 202, 0, 0))
        stlist_corruption_id = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(data_key, 143, 0, 0))
        stlist_society_id = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(data_key, 210, 0, 0))
        stlist_arti_flags_id = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(data_key, 306, 0, 0))
        stlist_loyalism_id = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(politics_key, 572, 0, 0))
        stlist_cohesion_id = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(politics_key, 573, 0, 0))

        ' Zone-side lists. The populism list supplies zone ownership and IDs, and the tribesmen
        ' list supplies per-zone values read by key name.
        stlist_region_militancy_id = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(data_key, 169, 0, 0))
        stlist_region_amphibious_id = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(data_key, 168, 0, 0))
        stlist_region_politics_ints_id = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(data_key, 372, 0, 0))
        stlist_populism_id = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(data_key, 123, 0, 0))
        stlist_tribesmen_id = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(data_key, 160, 0, 0))
        stlist_faction_stats_id = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(data_key, 255, 0, 0))
        stlist_char_opinions_id = TGame.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(data_key, 197, 0, 0))
        stlist_char_stats_id = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(data_key, 189, 0, 0))
        stlist_region_aquaticbonuses_id = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(data_key, 184, 0, 0))
        stlist_region_epidemics_id = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(data_key, 185, 0, 0))
        ' The characters list supplies owner, role and stats 47 and 49 for types 7 and 15, plus
        ' the column 15 value that chooses their picture.
        stlist_characters_id = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        stlist_region_cohesion_id = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))
        stlist_region_volcanicdanger_id = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 199, 0, 0))
        stlist_region_expeditionary_id = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 198, 0, 0))

        stlist_faction_data_id = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 288, 0, 0))
        stlist_char_traits_id = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(data_key, 292, 0, 0))
        ' The lists from here through 265 receive the new event's rows at the end. The events,
        ' texts and pictures lists are keyed by event ID; the options, option stats, option
        ' effects, option texts and option costs lists are keyed by option ID.
        stlist_dsd_events_id = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(data_key, 191, 0, 0))
        stlist_dsd_texts_id = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(data_key, 260, 0, 0))
        stlist_dsd_pictures_id = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(data_key, 359, 0, 0))

        stlist_dsd_options_id = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(data_key, 261, 0, 0))
        stlist_dsd_option_costs_id = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(data_key, 262, 0, 0))
        stlist_dsd_option_stats_id = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(data_key, 263, 0, 0))
        stlist_dsd_option_effects_id = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(data_key, 264, 0, 0))
        stlist_dsd_option_texts_id = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(data_key, 265, 0, 0))
        stlist_dsd_flags_id = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(data_key, 300, 0, 0))

        stlist_regime_special_resources_id = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(data_key, 388, 0, 0))
        stlist_region_ideology_id = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(data_key, 340, 0, 0))

        ' Default chance cap. Each Virtus band below overwrites it before adding candidates, and
        ' the final roll uses the copy stored inside the chosen candidate.
        Dim influence_limit As Integer = 10

        ' Looks up this regime's rows for the values 11, 28 and 29 in the regime special resources
        ' list. A result above -1 counts as a match and sets the matching flag below.
        Dim oligarchs_row As Integer = Val(game.Data.StringListObj(stlist_regime_special_resources_id).FindRow2(1, 11, 0, RegId))
        Dim nomenclatura_row As Integer = Val(game.Data.StringListObj(stlist_regime_special_resources_id).FindRow2(1, 28, 0, RegId))
        Dim aulics_row As Integer = Val(game.Data.StringListObj(stlist_regime_special_resources_id).FindRow2(1, 29, 0, RegId))

        Dim reg_has_oligarchs As Boolean
        Dim reg_has_aulics As Boolean
        Dim reg_has_nomenclatura As Boolean

        If oligarchs_row > -1 Then reg_has_oligarchs = True
        If nomenclatura_row > -1 Then reg_has_nomenclatura = True
        If aulics_row > -1 Then reg_has_aulics = True

        ' Society values are read from this regime's rows by key name. Virtus alone decides which
        ' candidate bands run below.
        Dim virtus As Integer = Val(game.Data.StringListObj(stlist_society_id).GetData2(0, RegId, 1, "virtus", 2))
        Dim apparatchik As Integer = Val(game.Data.StringListObj(stlist_society_id).GetData2(0, RegId, 1, "apparatchik", 2))
        Dim feudal_level As Integer = Val(game.Data.StringListObj(stlist_society_id).GetData2(0, RegId, 1, "feudalLevel", 2))
        Dim compu_level As Integer = Val(game.Data.StringListObj(stlist_society_id).GetData2(0, RegId, 1, "compuLevel", 2))
        Dim fanatic_level As Integer = Val(game.Data.StringListObj(stlist_society_id).GetData2(0, RegId, 1, "fanaticLevel", 2))
        Dim oligarchy_score As Integer = Val(game.Data.StringListObj(stlist_society_id).GetData2(0, RegId, 1, "oligarchyScore", 2))
        Dim tyranny_score As Integer = Val(game.Data.StringListObj(stlist_society_id).GetData2(0, RegId, 1, "tyrannyScore", 2))

        ' These three scores are clamped at zero with Math.Max, so a negative stored score reads
        ' as 0.
        Dim morality_score As Integer = Math.Max(0, CInt(Val(TGame.Data.StringListObj(stlist_society_id).GetData2(0, RegId, 1, "moralityScore", 2))))
        Dim wellbeing_score As Integer = Math.Max(0, CInt(Val(TGame.Data.StringListObj(stlist_society_id).GetData2(0, RegId, 1, "wellbeingScore", 2))))
        Dim ascendency_score As Integer = Math.Max(0, CInt(Val(TGame.Data.StringListObj(stlist_society_id).GetData2(0, RegId, 1, "ascendencyScore", 2))))
        Dim inequality_score As Integer = Val(game.Data.StringListObj(stlist_society_id).GetData2(0, RegId, 1, "inequalityScore", 2))
        Dim technocracy_score As Integer = Val(game.Data.StringListObj(stlist_society_id).GetData2(0, RegId, 1, "technocracyScore", 2))
        Dim violency_score As Integer = Val(game.Data.StringListObj(stlist_society_id).GetData2(0, RegId, 1, "violencyScore", 2))

        ' The capital is found in two hops. Column 12 of this regime's corruption-list row gives a
        ' location ID, and the populism-list row whose column 6 holds that location gives the zone
        ' ID in column 0. Types 8 and 12 are only offered for the zone equal to capital_zone_id.
        Dim capital_location_id As Integer = Val(game.Data.StringListObj(stlist_corruption_id).GetData(0, RegId, 12))
        Dim capital_zone_id As Integer = Val(game.Data.StringListObj(stlist_populism_id).GetData(6, capital_location_id, 0))

        ' Candidate pool. Each Add stores Id = event type, Weight = pick weight, Data1 = level,
        ' Data2 = influence limit, Data3 = target zone or character, and Data4 = rolled value; the
        ' selection near the end reads them back in that order. Entries with weight 0 are also
        ' added, but the first draw only counts positive weights.
        Dim sl As New SimpleList


        ' The bands are not exclusive. Virtus 850 runs this block and the >= 600 block, 650 runs
        ' the >= 600 and 400-699 blocks, and 500 runs the 400-699 and <= 550 blocks. One pool can
        ' therefore mix types from several bands, each carrying the limit computed in its own
        ' block.
        If virtus >= 800 Then
            ' The limit rises from 5 at virtus 800 to 10 at 1000. At 900, Ceiling(100 / 40) = 3,
            ' so the limit is 5 - 3 + 5 = 7.
            influence_limit = 5 - CInt(Math.Ceiling((1000 - virtus) / 40)) + 5
            ' Walks every row of the populism list (column 8 = owning regime, column 0 = zone ID)
            ' and scores only this regime's zones from their tribesmen-list values.
            For i = 0 To game.Data.StringListObj(stlist_populism_id).Length
                loc_regime = Val(game.Data.StringListObj(stlist_populism_id).Data(i, 8))
                If loc_regime = RegId Then
                    zone_id = Val(game.Data.StringListObj(stlist_populism_id).Data(i, 0))
                    ' Tribesmen rows are matched by zone ID and key name. A zone with no row reads
                    ' these values as 0, which leaves its thresholded weights at 0.
                    unrest = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "unrest", 2))
                    cas = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "cas", 2))
                    danger = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "danger", 2))
                    pop = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "pop", 2))
                    worker = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "worker", 2))
                    militancy = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "militancy", 2))

                    ' Type 1 weight is zone size times unrest, and only above unrest 5. With pop
                    ' 20, worker 10 and unrest 8 the weight is 30 * 8 = 240. Unrest of 5 or less
                    ' gives weight 0, which the first draw ignores.
                    ao = 0
                    If unrest > 5 Then ao = (pop + worker) * unrest
                    sl.Add(1, ao, 1, influence_limit, zone_id, 0, 0, False, False)
                    ao = 0
                    ' Type 2 favours zones with low CAS that is neither 0 nor 100. With pop +
                    ' worker = 30 and CAS 40, the weight is 30 * 60 = 1800.
                    If cas < 100 And cas > 0 Then ao = (pop + worker) * (100 - cas)
                    sl.Add(2, ao, 1, influence_limit, zone_id, 0, 0, False, False)
                    ao = 0
                    ' Type 3 likewise needs danger above 5, weighted by zone size times danger.
                    If danger > 5 Then ao = (pop + worker) * danger

                    sl.Add(3, ao, 1, influence_limit, zone_id, 0, 0, False, False)
                    ' Type 5 has no threshold in this loop. Every own zone is added with weight
                    ' ten times its pop + worker.
                    sl.Add(5, (pop + worker) * 10, 1, influence_limit, zone_id, 0, 0, True, False)
                    ao = 0
                    ' Type 6 needs militancy below 95. Militancy 80 in a zone of size 30 gives 30
                    ' * 20 = 600.
                    If militancy < 95 Then ao = (pop + worker) * (100 - militancy)
                    sl.Add(6, ao, 1, influence_limit, zone_id, 0, 0, False, False)

                End If
            Next
            ' Characters in the character-populism list that belong to this regime (column 3) may
            ' trigger type 4. Column 15 is read as their populism and column 6 as their ID.
            For i = 0 To game.Data.StringListObj(stlist_char_populism_id).Length
                char_regime = Val(game.Data.StringListObj(stlist_char_populism_id).Data(i, 3))
                If char_regime = RegId Then
                    char_populism = Val(game.Data.StringListObj(stlist_char_populism_id).Data(i, 15))
                    char_id = Val(game.Data.StringListObj(stlist_char_populism_id).Data(i, 6))

                    ' The weight 100 + 2 * populism is positive only for populism above -50.
                    ' Populism 10 gives 120; populism -50 gives 0, and the character is skipped.
                    ao = 100 + (char_populism * 2)
                    If char_id > 0 And ao > 0 Then
                        ' The roll becomes the candidate's Data4 and, if chosen, the TEMP1 value
                        ' in the type 4 event script. Each threshold passed (below -20, -30 and
                        ' -40) halves it and adds 1. Assigning the Double result to an Integer
                        ' rounds half to even, so a roll of 11 becomes 7 at populism -25, and goes
                        ' 11 -> 7 -> 5 -> 3 at populism -45.
                        dice = game.EventRelatedObj.Helper_RollDice(10, 2)
                        If char_populism < -20 Then
                            dice = dice / 2
                            dice += 1
                        End If
                        If char_populism < -30 Then
                            dice = dice / 2
                            dice += 1
                        End If
                        If char_populism < -40 Then
                            dice = dice / 2
                            dice += 1
                        End If
                        ' The character ID goes into Data3, the slot the type 4 CHARID condition
                        ' reads as dsd_target.
                        sl.Add(4, ao, 1, influence_limit, char_id, dice, 0, False, False)
                    End If
                End If
            Next
        End If
        ' From 600 upward, including the >= 800 range, the limit peaks at 10 for virtus 800 and
        ' falls toward 5 on either side. Virtus 900 gives Ceiling(2.5) + 5 = 8, 700 gives 5 - 3 +
        ' 5 = 7, and 600 and 1000 both give 5.
        If virtus >= 600 Then
            If virtus > 800 Then
                influence_limit = CInt(Math.Ceiling((1000 - virtus) / 40)) + 5
            Else
                influence_limit = 5 - CInt(Math.Ceiling((800 - virtus) / 40)) + 5
            End If
            ' Same zone walk as above, but types 1 to 3 are added at level 2.
            For i = 0 To game.Data.StringListObj(stlist_populism_id).Length
                loc_regime = Val(game.Data.StringListObj(stlist_populism_id).Data(i, 8))
                If loc_regime = RegId Then
                    zone_id = Val(game.Data.StringListObj(stlist_populism_id).Data(i, 0))

                    unrest = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "unrest", 2))
                    cas = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "cas", 2))
                    danger = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "danger", 2))
                    pop = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "pop", 2))
                    worker = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "worker", 2))
                    militancy = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "militancy", 2))

                    ao = 0
                    If unrest > 5 Then ao = (pop + worker) * unrest
                    ' Level 2 selects the milder unrest and danger reductions for types 1 and 3
                    ' and the level 2 TEMP1 script for type 2. A zone under virtus >= 800
                    ' therefore holds both a level 1 and a level 2 entry per type, and the first
                    ' draw chooses between them.
                    sl.Add(1, ao, 2, influence_limit, zone_id, 0, 0, False, False)
                    ao = 0
                    If cas < 100 And cas > 0 Then ao = (pop + worker) * (100 - cas)
                    sl.Add(2, ao, 2, influence_limit, zone_id, 0, 0, False, False)
                    ao = 0
                    If danger > 5 Then ao = (pop + worker) * danger

                    sl.Add(3, ao, 2, influence_limit, zone_id, 0, 0, False, False)
                    ' Type 8 is offered only for the capital zone, weighted at 15 times its size.
                    If capital_zone_id = zone_id Then sl.Add(8, (pop + worker) * 15, 1, influence_limit, zone_id, 0, 0, False, False)

                End If
            Next
            ' Owned characters with role 1 to 10 (columns 5 and 6) may trigger type 7.
            For i = 0 To game.Data.StringListObj(stlist_characters_id).Length
                char_owner = Val(game.Data.StringListObj(stlist_characters_id).Data(i, 5))
                char_role = Val(game.Data.StringListObj(stlist_characters_id).Data(i, 6))
                If char_owner = RegId And char_role >= 1 And char_role <= 10 Then

                    ' Column 0 is read into zone_id, but type 7 uses that value as CHARID and
                    ' looks it up in this same list. Here it acts as the character's key.
                    zone_id = Val(game.Data.StringListObj(stlist_characters_id).Data(i, 0))
                    char_stat_47 = Val(game.Data.StringListObj(stlist_characters_id).Data(i, 47))
                    char_stat_49 = Val(game.Data.StringListObj(stlist_characters_id).Data(i, 49))
                    ' The weight is the squared sum of stats 47 and 49 minus 6400, so only sums
                    ' above 80 qualify. Stats 50 and 40 give 90 * 90 - 6400 = 1700.
                    ao = (char_stat_47 + char_stat_49) * (char_stat_47 + char_stat_49)
                    ao -= 100 * 64
                    If zone_id > 0 And ao > 0 Then sl.Add(7, ao, 1, influence_limit, zone_id, 0, 0, False, False)
                End If
            Next

        End If
        ' The limit grows as virtus drops within 400-699. Virtus 650 gives Ceiling(50 / 60) + 5 =
        ' 6, and 400 gives 5 + 5 = 10.
        If virtus >= 400 And virtus <= 699 Then
            influence_limit = CInt(Math.Ceiling((700 - virtus) / 60)) + 5
            For i = 0 To game.Data.StringListObj(stlist_populism_id).Length
                loc_regime = Val(game.Data.StringListObj(stlist_populism_id).Data(i, 8))
                If loc_regime = RegId Then
                    zone_id = Val(game.Data.StringListObj(stlist_populism_id).Data(i, 0))

                    unrest = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "unrest", 2))
                    cas = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "cas", 2))
                    danger = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "danger", 2))
                    pop = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "pop", 2))
                    worker = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "worker", 2))
                    militancy = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "militancy", 2))
                    ' popCredits is needed only for the type 12 capital check below.
                    pop_credits = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "popCredits", 2))

                    ' Types 9, 10 and 13 weigh each zone only by its size; type 10 still needs CAS
                    ' between 1 and 99.
                    ao = pop + worker
                    sl.Add(9, ao, 1, influence_limit, zone_id, 0, 0, False, False)
                    ao = pop + worker
                    If cas > 0 And cas < 100 Then sl.Add(10, ao, 1, influence_limit, zone_id, 0, 0, False, False)
                    ao = pop + worker
                    sl.Add(13, ao, 1, influence_limit, zone_id, 0, 0, False, False)
                    ' Type 12 needs the capital zone to hold more than 500 popCredits, so capital
                    ' flight has something to take.
                    If capital_zone_id = zone_id And pop_credits > 500 Then sl.Add(12, pop + worker, 1, influence_limit, zone_id, 0, 0, False, False)

                End If
            Next
            ' Mirror of the type 4 pass, now adding type 11.
            For i = 0 To game.Data.StringListObj(stlist_char_populism_id).Length
                char_regime = Val(game.Data.StringListObj(stlist_char_populism_id).Data(i, 3))
                If char_regime = RegId Then
                    char_populism = Val(game.Data.StringListObj(stlist_char_populism_id).Data(i, 15))
                    char_id = Val(game.Data.StringListObj(stlist_char_populism_id).Data(i, 6))

                    ' The weight 100 - 2 * populism is positive only for populism below 50.
                    ' Populism 10 gives 80 and -20 gives 140. The dice halving keeps the same
                    ' thresholds as type 4.
                    ao = 100 - (char_populism * 2)
                    If char_id > 0 And ao > 0 Then
                        dice = game.EventRelatedObj.Helper_RollDice(10, 2)
                        If char_populism < -20 Then
                            dice = dice / 2
                            dice += 1
                        End If
                        If char_populism < -30 Then
                            dice = dice / 2
                            dice += 1
                        End If
                        If char_populism < -40 Then
                            dice = dice / 2
                            dice += 1
                        End If
                        ' As with type 4, the halved roll rides in Data4 and becomes TEMP1 in the
                        ' type 11 script.
                        sl.Add(11, ao, 1, influence_limit, char_id, dice, 0, False, False)
                    End If
                End If
            Next
        End If

        ' The limit is 5 at virtus 550, rises to 10 just above 300, then falls back toward 5 at 0.
        ' Virtus 500 gives 1 + 5 = 6, 301 gives Ceiling(4.98) + 5 = 10, 300 gives 10, and 0 gives
        ' 5 - 5 + 5 = 5.
        If virtus <= 550 Then
            If virtus > 300 Then
                influence_limit = CInt(Math.Ceiling((550 - virtus) / 50)) + 5
            Else
                influence_limit = 5 - CInt(Math.Ceiling((300 - virtus) / 60)) + 5

            End If
            For i = 0 To game.Data.StringListObj(stlist_populism_id).Length
                loc_regime = Val(game.Data.StringListObj(stlist_populism_id).Data(i, 8))
                If loc_regime = RegId Then
                    zone_id = Val(game.Data.StringListObj(stlist_populism_id).Data(i, 0))

                    unrest = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "unrest", 2))
                    cas = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "cas", 2))
                    danger = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "danger", 2))
                    pop = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "pop", 2))
                    worker = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "worker", 2))
                    militancy = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "militancy", 2))
                    pop_credits = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "popCredits", 2))

                    ao = pop + worker
                    ' Types 9 and 10 again, now at level 2, which selects their level 2 TEMP1
                    ' scripts. Type 14 is offered for every own zone.
                    sl.Add(9, ao, 2, influence_limit, zone_id, 0, 0, False, False)
                    ao = pop + worker
                    If cas > 0 And cas < 100 Then sl.Add(10, ao, 2, influence_limit, zone_id, 0, 0, False, False)
                    ao = pop + worker
                    sl.Add(14, ao, 1, influence_limit, zone_id, 0, 0, False, False)

                End If
            Next

            ' Inverse of the type 7 pass: the type 15 weight grows as stats 47 and 49 fall.
            For i = 0 To game.Data.StringListObj(stlist_characters_id).Length
                char_owner = Val(game.Data.StringListObj(stlist_characters_id).Data(i, 5))
                char_role = Val(game.Data.StringListObj(stlist_characters_id).Data(i, 6))
                If char_owner = RegId And char_role >= 1 And char_role <= 10 Then

                    zone_id = Val(game.Data.StringListObj(stlist_characters_id).Data(i, 0))
                    char_stat_47 = Val(game.Data.StringListObj(stlist_characters_id).Data(i, 47))
                    char_stat_49 = Val(game.Data.StringListObj(stlist_characters_id).Data(i, 49))
                    ' Uses the complements to 100, squared, minus 10000, so only stat sums below
                    ' 100 qualify. Stats 30 and 20 give (70 + 80)^2 - 10000 = 12500.
                    ao = (100 - char_stat_47 + (100 - char_stat_49)) * (100 - char_stat_47 + (100 - char_stat_49))
                    ao -= 100 * 100
                    If zone_id > 0 And ao > 0 Then sl.Add(15, ao, 1, influence_limit, zone_id, 0, 0, False, False)
                End If
            Next

        End If

        ' The limit is 9 at virtus 399 and falls toward 7 at 200: virtus 300 gives 5 - 2 + 5 = 8,
        ' and 200 gives 5 - 3 + 5 = 7. Below 200 it is forced back to 10.
        If virtus < 400 Then
            influence_limit = 5 - CInt(Math.Ceiling((400 - virtus) / 80)) + 5
            If virtus < 200 Then influence_limit = 10
            For i = 0 To game.Data.StringListObj(stlist_populism_id).Length
                loc_regime = Val(game.Data.StringListObj(stlist_populism_id).Data(i, 8))
                If loc_regime = RegId Then
                    zone_id = Val(game.Data.StringListObj(stlist_populism_id).Data(i, 0))

                    unrest = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "unrest", 2))
                    cas = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "cas", 2))
                    danger = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "danger", 2))
                    pop = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "pop", 2))
                    worker = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "worker", 2))
                    militancy = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "militancy", 2))
                    pop_credits = Val(game.Data.StringListObj(stlist_tribesmen_id).GetData2(0, zone_id, 1, "popCredits", 2))

                    ao = pop + worker
                    ' The lowest band adds type 9 and type 10 at level 3 and type 13 at level 2,
                    ' both sharing the zone-size weight. It also adds type 16 for every own zone.
                    sl.Add(9, ao, 3, influence_limit, zone_id, 0, 0, False, False)
                    sl.Add(13, ao, 2, influence_limit, zone_id, 0, 0, False, False)
                    ao = pop + worker
                    If cas > 0 And cas < 100 Then sl.Add(10, ao, 3, influence_limit, zone_id, 0, 0, False, False)
                    ao = pop + worker
                    sl.Add(16, ao, 1, influence_limit, zone_id, 0, 0, False, False)

                End If
            Next

        End If

        ' With test_mode False, the two-stage draw below runs and the test overrides further down
        ' are skipped.
        Dim test_mode As Boolean = False
        If test_mode = False Then
            ' sl2 holds one entry per positive-weight candidate, keyed 1000 * type + level,
            ' weighted by ten times that candidate's influence limit, with type and level in Data1
            ' and Data2. A type-and-level with more qualifying targets therefore gets more total
            ' weight, however large each target's own weight is.
            Dim sl2 As New SimpleList

            For i = 0 To sl.Counter
                If sl.Weight(i) > 0 Then
                    sl2.Add(1000 * sl.Id(i) + sl.Data1(i), sl.Data2(i) * 10, sl.Id(i), sl.Data1(i), 0, 0, 0, True, False)
                End If
            Next

            ' The draw is seeded by Round * Turn * GameID / 4200, so the same game state repeats
            ' the same pick. For example, round 10, turn 2 and GameID 8400 give seed 40.
            ao = sl2.GetRandomSlotbasedOnWeightWithSeed(CInt(game.Data.Round * game.Data.Turn * (game.Data.GameID / 4200)))
            ' A result of -1 means nothing was picked; sl then keeps every candidate.
            If ao > -1 Then
                ' Iterates backwards so that RemoveNr does not shift entries not yet checked.
                ' Afterwards sl holds only candidates of the picked type and level.
                For i = sl.Counter To 0 Step -1
                    If Not (sl.Id(i) = sl2.Data1(ao) And sl.Data1(i) = sl2.Data2(ao)) Then
                        sl.RemoveNr(i)
                    End If
                Next
            End If
        End If

        ' A second draw, with a different seed divisor, picks one target among the survivors by
        ' their own weights. Of two equal-size zones, one with unrest 40 is four times as likely
        ' as one with unrest 10.
        slot_nr = sl.GetRandomSlotbasedOnWeightWithSeed(CInt(game.Data.Round * game.Data.Turn * (game.Data.GameID / 600)))


        ' In test mode the candidate whose type equals the round number is forced, so successive
        ' rounds step through the types.
        If True = test_mode Then
            For i = 0 To sl.Counter
                If sl.Id(i) = game.Data.Round Then slot_nr = i
            Next
        End If

        ' An empty pool means there is nothing to write.
        If sl.Counter = -1 Then Exit Sub

        ' Reads back the winner's fields. influence_limit is replaced by the limit stored with
        ' that candidate rather than the last band's value.
        dsd_type = sl.Id(slot_nr)
        dsd_level = sl.Data1(slot_nr)
        dsd_target = sl.Data3(slot_nr)
        dsd_value = sl.Data4(slot_nr)
        influence_limit = sl.Data2(slot_nr)
        If True = test_mode Then influence_limit = 100
        ' A roll above the candidate's limit sets the type to 0, which skips every type block and
        ' the write block. With a limit of 7, rolls of 8 and up cancel the event.
        If DrawMod.RandyNumber.Next(1, 101) > influence_limit Then dsd_type = 0

        '----------------- general parameters for DSD ------------
        Dim dsd_title As String = ""
        Dim dsd_text As String = ""
        Dim dsd_script As String = ""
        Dim dsd_question As String = ""
        Dim option1_text As String = ""
        Dim option2_text As String = ""
        Dim option3_text As String = ""
        Dim option1_pp As Integer = 0
        Dim option2_pp As Integer = 0
        Dim option3_pp As Integer = 0
        Dim random_value As Integer = 0

        Dim stlist_dsd_id As Integer
        ' The new event ID is one past the highest ID in the events list. The three option IDs
        ' likewise follow the highest option ID; they are all computed before any row is added, so
        ' they are consecutive and distinct.
        stlist_dsd_id = game.Data.StringListObj(stlist_dsd_events_id).GetHighestValue(0, False) + 1
        Dim highest_option_row As Integer
        highest_option_row = game.Data.StringListObj(stlist_dsd_options_id).GetHighestValue(0, False) + 1
        Dim highest_option_row2 As Integer
        highest_option_row2 = game.Data.StringListObj(stlist_dsd_options_id).GetHighestValue(0, False) + 2
        Dim highest_option_row3 As Integer
        highest_option_row3 = game.Data.StringListObj(stlist_dsd_options_id).GetHighestValue(0, False) + 3
        Dim option1_vote As Integer = 0
        Dim option2_vote As Integer = 0
        Dim option3_vote As Integer = 0
        Dim option1_script As String = ""
        Dim option2_script As String = ""
        Dim option3_script As String = ""
        Dim option1_result As String = ""
        Dim option2_result As String = ""
        Dim option3_result As String = ""
        Dim option1_stat As String = ""
        Dim option2_stat As String = ""
        Dim option3_stat As String = ""
        Dim option1_stat_value As Integer = 0
        Dim option2_stat_value As Integer = 0
        Dim option3_stat_value As Integer = 0
        ' -1 means no type block matched; the write block requires a category above -1.
        Dim dsd_category As Integer = -1
        Dim dsd_condition As String = ""
        Dim dsd_extra As String = ""
        Dim picture_title As String = ""
        Dim picture_text As String = ""
        ' Every type block fills only options 1 and 2, leaving the option 3 fields at their
        ' defaults.
        Dim number_of_options As Integer = 3
        Dim picture_file As String = ""
        Dim option1_comment As String = ""
        Dim option2_comment As String = ""
        Dim option3_comment As String = ""

        ' Type 1 targets a zone through its ZONEID condition. Option 1 costs 10 PP and cuts unrest
        ' harder than option 2. Level 1 scales unrest to 33 or 66 percent and level 2 to 66 or 83
        ' percent, so unrest 60 becomes about 20 (option 1) or 40 (option 2) at level 1.
        If dsd_type = 1 Then
            '--option 1 Ruler decides --
            dsd_category = 3
            dsd_title = "Citizens diffuse anger"
            dsd_condition = "ZONEID==" & dsd_target.ToString & ";"
            random_value = DrawMod.RandyNumber.Next(10, 50)
            dsd_script = ""
            dsd_text = "Groups of altruisitic citizens of our great <NATION>, are actively intervening in <ZONENAME> to diffuse tensions."
            dsd_question = "Will we react?"
            option1_text = "Yes put our full support behind them"
            option1_stat = "government"
            option1_stat_value = 5

            option1_comment = "Lets make the most out of this!"
            option1_pp = 10
            If dsd_level = 1 Then
                option1_script = "ZONEKEY.unrest=(ZONEKEY.unrest*33/100);"
                option1_result = "Unrest was reduced a lot. It's good seeing everybody collectively working together to make our <NATION> a better place."
            End If
            If dsd_level = 2 Then
                option1_script = "ZONEKEY.unrest=(ZONEKEY.unrest*66/100);"
                option1_result = "Unrest was reduced a lot. It's good seeing everybody collectively working together to make our <NATION> a better place."
            End If

            option2_text = "Tell them we are proud"
            option2_stat = "heart"
            option2_stat_value = 5
            option2_vote = 1
            option2_comment = "Problems are fixing themselves, sir."
            If dsd_level = 1 Then
                option2_script = "ZONEKEY.unrest=(ZONEKEY.unrest*66/100);"
                option2_result = "Unrest was reduced. It's good seeing the Citizens bringing solutions to us instead of problems. Very good, sir."
            End If
            If dsd_level = 2 Then
                option2_script = "ZONEKEY.unrest=(ZONEKEY.unrest*83/100);"
                option2_result = "Unrest was reduced. It's good seeing the Citizens bringing solutions to us instead of problems. Very good, sir."
            End If

            ' Picture files are named from the type number, for example virtusFx1.jpg for type 1.
            picture_file = "virtusFx" & dsd_type.ToString & ".jpg"
            picture_title = "High Virtus Effect"
            picture_text = dsd_text
        End If

        ' The type 2 event script sets TEMP1, with different dth arguments at level 2. Option 1
        ' adds all of TEMP1 to CAS and option 2 adds half; both cap CAS at 100.
        If dsd_type = 2 Then
            '--option 2 Ruler decides --
            dsd_category = 3
            dsd_title = "Cultural adaptation"
            dsd_condition = "ZONEID==" & dsd_target.ToString & ";"
            dsd_script = "TEMP1=dth(3,20);"
            If dsd_level = 2 Then
                dsd_script = "TEMP1=dth(2,10);"
            End If
            dsd_text = "Impressed with the dynamic cultural strength of our <NATION>, locals of <ZONENAME> are eager to adapt their ways to ours."
            dsd_question = "Do we applaud this"

            option1_text = "Of course"

            option1_stat = "commerce"

            option1_stat_value = 5

            option1_vote = 1
            option1_comment = "They feel we are the future!"
            option1_script = "ZONEKEY.cas=ZONEKEY.cas+TEMP1; ZONEKEY.cas=min(100,ZONEKEY.cas);"
            option1_result = "Their CAS Score went up! Its good seeing our <NATION> be this admired by conquered Zones."

            option2_text = "No"

            option2_stat = "mind"
            option2_stat_value = 3

            option2_comment = "We need these people to keep their own identity."

            option2_script = "ZONEKEY.cas=ZONEKEY.cas+(TEMP1/2); ZONEKEY.cas=min(100,ZONEKEY.cas);"
            option2_result = "Their CAS Score went up! Its hard to completely stop processes like this, sir."


            picture_file = "virtusFx" & dsd_type.ToString & ".jpg"
            picture_title = "High Virtus Effect"
            picture_text = dsd_text
        End If

        ' Same structure and percentages as type 1, applied to danger instead of unrest.
        If dsd_type = 3 Then
            '--option 3 Ruler decides --
            dsd_category = 3
            dsd_title = "Exemplary security forces"
            dsd_condition = "ZONEID==" & dsd_target.ToString & ";"
            random_value = DrawMod.RandyNumber.Next(10, 50)
            dsd_script = ""
            dsd_text = "Local Militias, security forces and citizens of our great <NATION> all work together. They are pro-actively intervening in <ZONENAME> to reduce Danger levels."
            dsd_question = "Will we react?"

            option1_text = "Yes put our full support behind them"

            option1_stat = "enforcement"

            option1_stat_value = 5

            option1_comment = "Lets make the most out of this!"
            option1_pp = 10
            If dsd_level = 1 Then
                option1_script = "ZONEKEY.danger=(ZONEKEY.danger*33/100);"
                option1_result = "Danger was reduced a lot. It's good seeing everybody collectively working together to make our <NATION> a better place."
            End If
            If dsd_level = 2 Then
                option1_script = "ZONEKEY.danger=(ZONEKEY.danger*66/100);"
                option1_result = "Danger was reduced a lot. It's good seeing everybody collectively working together to make our <NATION> a better place."
            End If

            option2_text = "Tell them we are proud"

            option2_stat = "heart"

            option2_stat_value = 5
            option2_vote = 1
            option2_comment = "Problems are fixing themselves, sir."
            If dsd_level = 1 Then
                option2_script = "ZONEKEY.danger=(ZONEKEY.danger*66/100);"
                option2_result = "Danger was reduced. It's good seeing the Citizens bringing solutions to us instead of problems. Very good, sir."
            End If
            If dsd_level = 2 Then
                option2_script = "ZONEKEY.danger=(ZONEKEY.danger*83/100);"
                option2_result = "Danger was reduced. It's good seeing the Citizens bringing solutions to us instead of problems. Very good, sir."
            End If

            picture_file = "virtusFx" & dsd_type.ToString & ".jpg"
            picture_title = "High Virtus Effect"
            picture_text = dsd_text
        End If


        ' Type 4 targets a character. The roll stored as dsd_value is baked into the event script
        ' as TEMP1. Option 1 resolves the character's faction with chk(249,66,CHARID) and lowers
        ' faction stat 15 by TEMP1; option 2 has an empty script.
        If dsd_type = 4 Then
            '--option 4 Ruler decides --
            dsd_category = 4
            dsd_title = "Reducing Populism"
            dsd_condition = "CHARID==" & dsd_target.ToString & ";"
            dsd_script = "TEMP1=" & dsd_value.ToString & ";"
            dsd_text = "I, <CHARNAME>, am actively pushing my Faction to be less Populist. Our great <NATION> doesn't need to play the masses. The masses are wise! they need truth, not propaganda or short term solutions."
            dsd_question = "Applaud him/her?"
            option1_text = "Yes!"
            option1_stat = "mind"

            option1_stat_value = 5
            option1_vote = 1
            option1_comment = "The future is bright indeed..."
            option1_script = "FACTIONID=chk(249,66,CHARID); FACTIONSTAT.15=FACTIONSTAT.15-TEMP1;"
            option1_result = "My Faction now has reduced Populism. Its good seeing our <NATION> becoming this wise."

            option2_text = "No"

            option2_stat = "fist"

            option2_stat_value = 5

            option2_comment = "Democracy needs some populism, sir."

            option2_script = ""
            option2_result = "I agree to postpone the reforms, sir."

            picture_file = "virtusFx" & dsd_type.ToString & ".jpg"
            picture_title = "High Virtus Effect"
            picture_text = dsd_text
        End If

        ' Option 1 adds TEMP1 to the zone's pop, and the texts print it as <TEMP1>00. Option 2 has
        ' no script, only a result text, but its effect row is still written because that text is
        ' longer than one character.
        If dsd_type = 5 Then
            '--option 5 Ruler decides --
            dsd_category = 3
            dsd_title = "Free Folk knocking on the gates"
            dsd_condition = "ZONEID==" & dsd_target.ToString & ";"
            random_value = DrawMod.RandyNumber.Next(10, 50)
            dsd_script = "TEMP1=dth(5,10);"
            dsd_text = "Attracted by the energy of our <NATION>, Free Folk have been travelling from far to join us. <TEMP1>00 are knocking at the gates of <ZONENAME>."
            dsd_question = "Will we let them in?"

            option1_text = "Open the gates!"

            option1_stat = "heart"

            option1_stat_value = 5

            option1_vote = 1
            option1_comment = "They feel we are the future!"
            option1_script = "ZONEKEY.pop=ZONEKEY.pop+TEMP1;"
            option1_result = "<TEMP1>00 Free Folk made <ZONENAME> their new home, sir. Its good seeing our <NATION> be this admired."

            option2_text = "No"

            option2_stat = "enforcement"

            option2_stat_value = 3

            option2_comment = "Lets not mix with the Barbarians, sir."
            option2_result = "We kept the gates closed, sir. Dissapointment was huge, but the Free Folk eventually moved on, to other horizons."

            picture_file = "virtusFx" & dsd_type.ToString & ".jpg"
            picture_title = "High Virtus Effect"
            ' This picture text drops the <TEMP1> count, unlike dsd_text.
            picture_text = "Attracted by the energy of our <NATION>, Free Folk have been travelling from far to join us at <ZONENAME>."
        End If

        ' Militancy grows by TEMP1 (option 1, 10 PP) or by half of it (option 2), capped at 100
        ' either way.
        If dsd_type = 6 Then
            '--option 6 Ruler decides --
            dsd_category = 3
            dsd_title = "Patriotism is increasing Militancy"
            dsd_condition = "ZONEID==" & dsd_target.ToString & ";"
            dsd_script = "TEMP1=dth(3,20);"
            dsd_text = "Inspired by the <NATIONAL> life force, the Militia of <ZONENAME> is seeing increased popularity. People are eager to show they can do something for their <NATION>."
            dsd_question = "Will we react?"

            option1_text = "Yes put our full support behind them"

            option1_stat = "militia"

            option1_stat_value = 5

            option1_comment = "Lets make the most out of this!"
            option1_pp = 10
            option1_script = "ZONEKEY.militancy=ZONEKEY.militancy+TEMP1; ZONEKEY.militancy=min(ZONEKEY.militancy,100);"
            option1_result = "Militancy went up a lot, sir! It's good seeing everybody collectively working together to make our <NATION> a better place."

            option2_text = "Tell them we are proud"

            option2_stat = "government"

            option2_stat_value = 5
            option2_vote = 1
            option2_comment = "I think they'll manage without us, sir."
            option2_script = "ZONEKEY.militancy=ZONEKEY.militancy+(TEMP1/2); ZONEKEY.militancy=min(ZONEKEY.militancy,100);"
            option2_result = "Militancy went up! It's good seeing the Citizens bringing solutions to us instead of problems. Very good, sir."

            picture_file = "virtusFx" & dsd_type.ToString & ".jpg"
            picture_title = "High Virtus Effect"
            picture_text = dsd_text
        End If

        ' Option 1 halves stat 49 and option 2 halves stat 47, the two stats whose sum made the
        ' character a candidate. Stats 50 and 40 become 50 and 20, or 25 and 40.
        If dsd_type = 7 Then
            '--option 7 Ruler decides --
            dsd_category = 4
            dsd_title = "Self Improvement"
            dsd_condition = "CHARID==" & dsd_target.ToString & ";"

            dsd_text = "I, <CHARNAME>, want to be a better person! Our great <NATION> doesn't need ambitious bastards or egocentrics. To serve is the greatest reward possible. But what is most important?"
            dsd_question = "Advise him to?"
            option1_text = "Be more altruistic"
            option1_stat = "heart"

            option1_stat_value = 5
            option1_vote = 1
            option1_comment = "Sacrifice is the greatest virtue of them all."
            option1_script = "CHARSTAT.49=CHARSTAT.49/2;"
            option1_result = "I am trying to become less egoistic and more concerned with the <NATION> as a whole, sir."

            option2_text = "Be less ambitious"

            option2_stat = "mind"
            option2_stat_value = 5
            option2_comment = "Ask what you can do for your country, sir."
            option2_script = "CHARSTAT.47=CHARSTAT.47/2;"
            option2_result = "I am trying to become less ambitious, and will endeavour to be more loyal, sir."
            Dim char_gender As Integer

            ' Column 15 of the character's row chooses the picture: a value of 1 selects the file
            ' with the b suffix.
            char_gender = Val(game.Data.StringListObj(stlist_characters_id).GetData(0, dsd_target, 15))
            If char_gender = 1 Then
                picture_file = "virtusFx" & dsd_type.ToString & "b.jpg"
                picture_title = "High Virtus Effect"
                picture_text = dsd_text
            Else
                picture_file = "virtusFx" & dsd_type.ToString & ".jpg"
                picture_title = "High Virtus Effect"
                picture_text = dsd_text
            End If
        End If

        ' Capital investment: popCredits grows by TEMP1 (option 1, 10 PP) or by half of it (option
        ' 2).
        If dsd_type = 8 Then
            '--option 8 Ruler decides --
            dsd_category = 3
            dsd_title = "Investments flow into Capital"
            dsd_condition = "ZONEID==" & dsd_target.ToString & ";"
            dsd_script = "TEMP1=dth(5,400);"
            dsd_text = "Inspired by the <NATIONAL> dynamism and energy of our capital, <ZONENAME>, investors flock together and cash flows in."
            dsd_question = "Will we react?"

            option1_text = "Yes, try to attract maximum investment"

            option1_stat = "commerce"

            option1_stat_value = 5

            option1_comment = "Lets make the most out of this!"
            option1_pp = 10
            option1_script = "ZONEKEY.popCredits=ZONEKEY.popCredits+TEMP1;"
            option1_result = "Private Credits are swamping the Capital. Expect some construction activity really soon."

            option2_text = "Applaud the investors"

            option2_stat = "government"
            option2_stat_value = 5
            option2_vote = 1
            option2_comment = "No need to stimulate the Private Economy further, sir."
            option2_script = "ZONEKEY.popCredits=ZONEKEY.popCredits+(TEMP1/2);"
            option2_result = "A lot of Private Credits are being invested in the Capital, sir."

            picture_file = "virtusFx" & dsd_type.ToString & ".jpg"
            picture_title = "High Virtus Effect"
            picture_text = dsd_text
        End If

        ' Type 9 raises unrest by TEMP1 (option 2) or by half of it (option 1), capped at 100. The
        ' level, which is 1, 2 or 3 depending on the band, chooses the TEMP1 formula in the event
        ' script.
        If dsd_type = 9 Then
            '--option 9 Ruler decides --
            dsd_category = 3
            dsd_title = "Decreased social cohesion"
            dsd_condition = "ZONEID==" & dsd_target.ToString & ";"
            If dsd_level = 1 Then
                dsd_script = "TEMP1=dth(1,8)+1;"
            End If
            If dsd_level = 2 Then
                dsd_script = "TEMP1=dth(2,8)+1;"
            End If
            If dsd_level = 3 Then
                dsd_script = "TEMP1=dth(4,8)+1;"
            End If

            dsd_text = "Decreasing social cohesion in our <NATION>, starts to cause more and more problems. <ZONENAME> is seeing increasing Unrest."
            dsd_question = "Will we react?"
            option1_text = "Yes, do the utmost to improve security"

            option1_stat = "enforcement"

            option1_stat_value = 5

            option1_comment = "We have to do what we can, sir."
            option1_pp = 10
            option1_script = "ZONEKEY.unrest=ZONEKEY.unrest+(TEMP1/2); ZONEKEY.unrest=min(100,ZONEKEY.unrest);"
            option1_result = "Unrest has increased, but not as much as expected. It's sad to see the increasing chaos, sir."

            option2_text = "No, I cannot spare the time"

            option2_stat = "heart"
            option2_stat_value = 5
            option2_vote = 1
            option2_comment = "Problems will be fixing themselves, sir."
            option2_script = "ZONEKEY.unrest=ZONEKEY.unrest+TEMP1; ZONEKEY.unrest=min(100,ZONEKEY.unrest);"
            option2_result = "Unrest has increased a lot. It's sad to see our <NATION> lose hope sir..."

            picture_file = "virtusFx" & dsd_type.ToString & ".jpg"
            picture_title = "Low Virtus Effect"
            picture_text = dsd_text
        End If

        ' Type 10 lowers CAS by TEMP1 (option 2) or by half of it (option 1), floored at 0 by max.
        ' Its level is set per band in the same way as type 9.
        If dsd_type = 10 Then
            '--option 10 Ruler decides --
            dsd_category = 3
            dsd_title = "We do not inspire anymore"
            dsd_condition = "ZONEID==" & dsd_target.ToString & ";"
            If dsd_level = 1 Then
                dsd_script = "TEMP1=dth(1,10)+1;"
            End If
            If dsd_level = 2 Then
                dsd_script = "TEMP1=dth(2,10)+1;"
            End If
            If dsd_level = 3 Then
                dsd_script = "TEMP1=dth(3,20)+1;"
            End If

            dsd_text = "The reduced life force of our <NATION>, doesn't inspire the other Cultures anymore. Au contraire, sir, <ZONENAME>'s people start to see us as stagnant."
            dsd_question = "Will we react?"
            option1_text = "Yes, do the utmost to avoid CAS loss"

            option1_stat = "heart"

            option1_stat_value = 5

            option1_comment = "We have to do what we can, sir."
            option1_pp = 10
            option1_script = "ZONEKEY.cas=ZONEKEY.cas-(TEMP1/2); ZONEKEY.cas=max(0,ZONEKEY.cas);"
            option1_result = "CAS has decreased, but not as much as expected. It's sad to see these other people look at us and consider us 'stagnant'."

            option2_text = "It is as it is"

            option2_stat = "fist"
            option2_stat_value = 5
            option2_vote = 1
            option2_comment = "Its their choice, sir."
            option2_script = "ZONEKEY.cas=ZONEKEY.cas-TEMP1; ZONEKEY.cas=max(0,ZONEKEY.cas);"
            option2_result = "CAS has decreased. It's sad to see our <NATION> lose hope sir..."

            picture_file = "virtusFx" & dsd_type.ToString & ".jpg"
            picture_title = "Low Virtus Effect"
            picture_text = dsd_text
        End If

        ' Mirror of type 4: faction stat 15 rises by TEMP1, or by half of it if the player asks
        ' for moderation.
        If dsd_type = 11 Then
            '--option 11 Ruler decides --
            dsd_category = 4
            dsd_title = "Increasing Populism"
            dsd_condition = "CHARID==" & dsd_target.ToString & ";"
            dsd_script = "TEMP1=" & dsd_value.ToString & ";"
            dsd_text = "I, <CHARNAME>, admit it, I am actively pushing my Faction to be more Populist. Sometimes, to win, one has to be a bit more theatric, sir."
            dsd_question = "Ask him not to do this?"

            option1_text = "Yes, moderate please"

            option1_stat = "meritocracy"

            option1_stat_value = 5
            option1_vote = 1
            option1_comment = "We need wisdom, not more chaos."
            option1_script = "FACTIONID=chk(249,66,CHARID); FACTIONSTAT.15=FACTIONSTAT.15+(TEMP1/2);"
            option1_result = "I moderated a bit, but I have still pushed for more Populism, the times are like this, sir."

            option2_text = "No, let it pass"

            option2_stat = "democracy"

            option2_stat_value = 5

            option2_comment = "How can it be wrong to listen more to the people, sir."

            option2_script = "FACTIONID=chk(249,66,CHARID); FACTIONSTAT.15=FACTIONSTAT.15+TEMP1;"
            option2_result = "I have pushed for more Populism, the times require it, sir."
            picture_file = "virtusFx" & dsd_type.ToString & ".jpg"
            picture_title = "Low Virtus Effect"
            picture_text = dsd_text
        End If

        ' TEMP1 is capped at the current popCredits before either option subtracts it, so even
        ' option 2 cannot remove more than the zone holds.
        If dsd_type = 12 Then
            '--option 12 Ruler decides --
            dsd_category = 3
            dsd_title = "Private Capital flows out of Capital"
            dsd_condition = "ZONEID==" & dsd_target.ToString & ";"
            dsd_script = "TEMP1=dth(5,400); TEMP1=min(TEMP1,ZONEKEY.popCredits);"

            dsd_text = "There is strong dissapointment with a sense of <NATIONAL> stagnation in our Capital, <ZONENAME>. Investor cash is flowing to greener pastures beyond our horizons."
            dsd_question = "Will we react?"

            option1_text = "Yes, try to limit capital flight"

            option1_stat = "government"

            option1_stat_value = 5

            option1_comment = "We have to stop this, sir!"
            option1_pp = 10
            option1_script = "ZONEKEY.popCredits=ZONEKEY.popCredits-(TEMP1/2);"
            option1_result = "We managed to convince some wealthy citizens to keep their Credits invested in the Capital. But outflows are still taking place."

            option2_text = "Let it be"

            option2_stat = "commerce"
            option2_stat_value = 5
            option2_vote = 1
            option2_comment = "The markets know best, sir."
            option2_script = "ZONEKEY.popCredits=ZONEKEY.popCredits-TEMP1;"
            option2_result = "A lot of Private Credits are fleeing the capital, sir."

            picture_file = "virtusFx" & dsd_type.ToString & ".jpg"
            picture_title = "Low Virtus Effect"
            picture_text = dsd_text
        End If

        ' Danger rises by TEMP1 (option 2) or by half of it (option 1), capped at 100. Level 1
        ' comes from the 400-699 band and level 2 from the < 400 band.
        If dsd_type = 13 Then
            '--option 13 Ruler decides --
            dsd_category = 3
            dsd_title = "Increased petty crime and chaos"
            dsd_condition = "ZONEID==" & dsd_target.ToString & ";"
            If dsd_level = 1 Then
                dsd_script = "TEMP1=dth(2,8)+4;"
            End If
            If dsd_level = 2 Then
                dsd_script = "TEMP1=dth(4,8)+4;"
            End If

            dsd_text = "There is increased chaos in the streets, sir. Petty crime, armed renegades. Increasing numbers of violent accidents are increasing Danger levels in <ZONENAME>."
            dsd_question = "Will we react?"
            option1_text = "Yes, do the utmost to improve security"

            option1_stat = "enforcement"

            option1_stat_value = 5

            option1_comment = "We have to do what we can, sir."
            option1_pp = 10
            option1_script = "ZONEKEY.danger=ZONEKEY.danger+(TEMP1/2); ZONEKEY.danger=min(100,ZONEKEY.danger);"
            option1_result = "Danger has increased, but not as much as expected. It's sad to see the increasing chaos, sir."

            option2_text = "No, wish them luck!"

            option2_stat = "heart"
            option2_stat_value = 5
            option2_vote = 1
            option2_comment = "Problems can fix themselves, sir."
            option2_script = "ZONEKEY.danger=ZONEKEY.danger+TEMP1; ZONEKEY.danger=min(100,ZONEKEY.danger);"
            option2_result = "Danger has increased a lot. It's sad to see our <NATION> lose hope sir..."

            picture_file = "virtusFx" & dsd_type.ToString & ".jpg"
            picture_title = "Low Virtus Effect"
            picture_text = dsd_text
        End If

        ' TEMP1 is capped at the current pop. Option 1 moves that amount from pop to freeFolk.
        ' Option 2 keeps the people but raises unrest instead, capped at 100.
        If dsd_type = 14 Then
            '--option 14 Ruler decides --
            dsd_category = 3
            dsd_title = "Population is leaving <ZONENAME>"
            dsd_condition = "ZONEID==" & dsd_target.ToString & ";"
            random_value = DrawMod.RandyNumber.Next(10, 50)
            dsd_script = "TEMP1=dth(5,10); TEMP1=min(TEMP1,ZONEKEY.pop);"
            dsd_text = "Disgusted by the stagnation of our <NATION>, <TEMP1>00 Population is packing up and attempting to leaving <ZONENAME>."
            dsd_question = "Will we let them?"
            option1_text = "Open the gates! freedom for all"

            option1_stat = "heart"

            option1_stat_value = 5

            option1_vote = 1
            option1_comment = "Got to respect their freedom."
            option1_script = "ZONEKEY.pop=ZONEKEY.pop-TEMP1; ZONEKEY.freeFolk=ZONEKEY.freeFolk+TEMP1;"
            option1_result = "<TEMP1>00 Population left for the Wastelands, sir. Its a sad day indeed."

            option2_text = "No bar the gates!"

            option2_stat = "fist"

            option2_stat_value = 3

            option2_comment = "Its our lifeblood, sir."

            option2_script = "ZONEKEY.unrest=ZONEKEY.unrest+dth(3,10); ZONEKEY.unrest=min(100,ZONEKEY.unrest);"
            option2_result = "We kept the gates closed, sir. Dissapointment was huge and quickly turned to anger. Unrest has increased sir."
            picture_file = "virtusFx" & dsd_type.ToString & ".jpg"
            picture_title = "Low Virtus Effect"
            picture_text = "Disgusted by the stagnation of our <NATION>, Population is packing up and attempting to leaving <ZONENAME>."
        End If

        ' The opposite of type 7: the options raise stat 49 or stat 47, capped at 100. The picture
        ' choice repeats the column 15 check.
        If dsd_type = 15 Then
            '--option 15 Ruler decides --
            dsd_category = 4
            dsd_title = "And what about me?"
            dsd_condition = "CHARID==" & dsd_target.ToString & ";"

            dsd_text = "I, <CHARNAME>, want to be tougher! Altruism and thinking about the good of the <NATION> are no longer bringing me any respect. Others think I am a fool. Its time to become more like them."
            dsd_question = "Advise him/her to?"
            option1_text = "Dont become ambitious please"
            option1_stat = "heart"

            option1_stat_value = 5
            option1_vote = 1
            option1_comment = "Ask what you can do for your country, sir."

            option1_script = "CHARSTAT.49=CHARSTAT.49+dth(3,20); CHARSTAT.49=min(CHARSTAT.49,100);"
            option1_result = "I am trying to think more of myself, and less of others, sir. The times call for it..."

            option2_text = "Dont become egoistic please"
            option2_stat = "mind"


            option2_stat_value = 5

            option2_comment = "Sacrifice is the greatest virtue of them all."

            option2_script = "CHARSTAT.47=CHARSTAT.47+dth(3,20); CHARSTAT.47=min(CHARSTAT.47,100);"
            option2_result = "I am trying to develop a sense of ambition, sir. The times call for it..."
            Dim char_gender As Integer

            char_gender = Val(game.Data.StringListObj(stlist_characters_id).GetData(0, dsd_target, 15))
            If char_gender = 1 Then
                picture_file = "virtusFx" & dsd_type.ToString & "b.jpg"
                picture_title = "Low Virtus Effect"
                picture_text = dsd_text
            Else
                picture_file = "virtusFx" & dsd_type.ToString & ".jpg"
                picture_title = "Low Virtus Effect"
                picture_text = dsd_text
            End If
        End If

        ' Type 16 has no event script. Militancy drops to three quarters (option 1, 10 PP) or to
        ' half (option 2): 80 becomes 60 or 40.
        If dsd_type = 16 Then
            '--option 16 Ruler decides --
            dsd_category = 3
            dsd_title = "Militancy collapse in <ZONENAME>"
            dsd_condition = "ZONEID==" & dsd_target.ToString & ";"
            dsd_text = "Dissapointment with the <NATIONAL> life force, the Militia of <ZONENAME> is going through a crisis of faith. Groups of Militia men are gathering to lay down their weapons."
            dsd_question = "Will we react?"

            option1_text = "Yes, convince them to keep hope"

            option1_stat = "militia"

            option1_stat_value = 5
            option1_comment = "Lets do what we can to stop this, sir."
            option1_pp = 10
            option1_script = "ZONEKEY.militancy=ZONEKEY.militancy*3/4;"
            option1_result = "Militancy went down, sir! Though we managed to convince quite a few companies to stay, it is still a sad day for <ZONENAME> and our <NATION>."

            option2_text = "No"

            option2_stat = "commerce"
            option2_stat_value = 5
            option2_vote = 1
            option2_comment = "If they want to get a real job, sir, why not?"
            option2_script = "ZONEKEY.militancy=ZONEKEY.militancy/2;"
            option2_result = "Militancy went down a lot, sir! It's a truly sad day for <ZONENAME> and our <NATION>."


            picture_file = "virtusFx" & dsd_type.ToString & ".jpg"
            picture_title = "Low Virtus Effect"
            picture_text = dsd_text
        End If

        ' The block runs only when a known type survived the roll. Every type block sets category
        ' 3 (ZONEID events) or category 4 (CHARID events), which maps to a weight of 60 or 40.
        If dsd_category > -1 And dsd_type > 0 Then

            If dsd_category = 1 Then dsd_weight = 50
            If dsd_category = 0 Then dsd_weight = 40
            If dsd_category = 2 Then dsd_weight = 40
            If dsd_category = 3 Then dsd_weight = 60
            If dsd_category = 4 Then dsd_weight = 40

            ' The events row carries the new ID, title, category, condition, weight and question.
            ' Once it is written, the next call's GetHighestValue returns a higher ID.
            game.Data.StringListObj(stlist_dsd_events_id).AddRowWithData(stlist_dsd_id.ToString, "1", dsd_title, dsd_category.ToString, "0", "0", dsd_condition, "", "", "DSD", "501", "1", _
                           dsd_weight.ToString, "", dsd_question, "1", "299", "299", "4", "", "1", dsd_extra, "0", "", "", "", "", "", "")

            ' Body text plus the event script; the option scripts refer to TEMP1, which is
            ' assigned only in this script.
            game.Data.StringListObj(stlist_dsd_texts_id).AddRowWithData(stlist_dsd_id.ToString, "1", "", "1", dsd_text, dsd_script, _
                           "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

            ' Character events write 17 and zone events write 3 in the picture row. The image path
            ' is the shared folder followed by the type-based file name.
            If dsd_category = 4 Then
                game.Data.StringListObj(stlist_dsd_pictures_id).AddRowWithData(stlist_dsd_id.ToString, "", "", picture_title, picture_text, "", "shadow/complex1/" & picture_file, "17", _
                           "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            Else
                game.Data.StringListObj(stlist_dsd_pictures_id).AddRowWithData(stlist_dsd_id.ToString, "", "", picture_title, picture_text, "", "shadow/complex1/" & picture_file, "3", _
                           "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If

            ' Each option row links its option ID to the event ID and stores the vote flag. No
            ' type sets option3_text, so each event gets two options.
            game.Data.StringListObj(stlist_dsd_options_id).AddRowWithData(highest_option_row.ToString, stlist_dsd_id.ToString, "", option1_text, option1_vote.ToString)
            game.Data.StringListObj(stlist_dsd_options_id).AddRowWithData(highest_option_row2.ToString, stlist_dsd_id.ToString, "", option2_text, option2_vote.ToString)
            If option3_text.Length > 1 Then
                game.Data.StringListObj(stlist_dsd_options_id).AddRowWithData(highest_option_row3.ToString, stlist_dsd_id.ToString, "", option3_text, option3_vote.ToString)
            End If

            ' One stat row per option that names a regime stat, keyed by that option's ID.
            If option1_stat.Length > 1 Then
                game.Data.StringListObj(stlist_dsd_option_stats_id).AddRowWithData(highest_option_row.ToString, option1_stat, "1", option1_stat_value.ToString, _
                           "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If
            If option2_stat.Length > 1 Then
                game.Data.StringListObj(stlist_dsd_option_stats_id).AddRowWithData(highest_option_row2.ToString, option2_stat, "1", option2_stat_value.ToString, _
                           "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If
            If option3_stat.Length > 1 Then
                game.Data.StringListObj(stlist_dsd_option_stats_id).AddRowWithData(highest_option_row3.ToString, option3_stat, "1", option3_stat_value.ToString, _
                           "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If

            ' For each option, builds a regime-stat effect line. Positive values use inv(stat,
            ' value); option 1 with heart and 5 yields "REGKEY.heart = REGKEY.heart +
            ' inv(REGKEY.heart,5)".
            If option1_stat.Length > 0 Then
                stat_value = option1_stat_value
                stat_name = option1_stat
                effect_line = ""
                If stat_value > 0 Then
                    effect_line = "REGKEY." & stat_name & " = REGKEY." & stat_name & " + inv(REGKEY." & stat_name & "," & Math.Abs(stat_value).ToString & ")"
                End If
                ' Negative values would instead subtract that percentage of the stat. Every type
                ' here sets 3 or 5, so only the inv form is produced.
                If stat_value < 0 Then
                    effect_line = "REGKEY." & stat_name & " = REGKEY." & stat_name & "  - (REGKEY." & stat_name & " * " & Math.Abs(stat_value).ToString & "/100)"
                End If
                If effect_line.Length > 0 Then
                    game.Data.StringListObj(stlist_dsd_option_effects_id).AddRowWithData(highest_option_row.ToString, "", "", effect_line, "")
                End If
            End If
            If option2_stat.Length > 0 Then
                stat_value = option2_stat_value
                stat_name = option2_stat
                effect_line = ""
                If stat_value > 0 Then
                    effect_line = "REGKEY." & stat_name & " = REGKEY." & stat_name & " + inv(REGKEY." & stat_name & "," & Math.Abs(stat_value).ToString & ")"
                End If
                If stat_value < 0 Then
                    effect_line = "REGKEY." & stat_name & " = REGKEY." & stat_name & "  - (REGKEY." & stat_name & " * " & Math.Abs(stat_value).ToString & "/100)"
                End If
                If effect_line.Length > 0 Then
                    game.Data.StringListObj(stlist_dsd_option_effects_id).AddRowWithData(highest_option_row2.ToString, "", "", effect_line, "")
                End If
            End If
            If option3_stat.Length > 0 Then
                stat_value = option3_stat_value
                stat_name = option3_stat
                effect_line = ""
                If stat_value > 0 Then
                    effect_line = "REGKEY." & stat_name & " = REGKEY." & stat_name & " + inv(REGKEY." & stat_name & "," & Math.Abs(stat_value).ToString & ")"
                End If
                If stat_value < 0 Then
                    effect_line = "REGKEY." & stat_name & " = REGKEY." & stat_name & "  - (REGKEY." & stat_name & " * " & Math.Abs(stat_value).ToString & "/100)"
                End If
                If effect_line.Length > 0 Then
                    game.Data.StringListObj(stlist_dsd_option_effects_id).AddRowWithData(highest_option_row3.ToString, "", "", effect_line, "")
                End If
            End If

            ' Option 1's script-and-result row is always written, even with an empty script.
            ' Options 2 and 3 need a result text longer than one character.
            game.Data.StringListObj(stlist_dsd_option_effects_id).AddRowWithData(highest_option_row.ToString, "0", "", option1_script, option1_result)
            If option2_result.Length > 1 Then
                game.Data.StringListObj(stlist_dsd_option_effects_id).AddRowWithData(highest_option_row2.ToString, "0", "", option2_script, option2_result)
            End If
            If option3_result.Length > 1 Then
                game.Data.StringListObj(stlist_dsd_option_effects_id).AddRowWithData(highest_option_row3.ToString, "0", "", option3_script, option3_result)
            End If

            ' Advisor comment rows, keyed by option ID, are written only for text longer than one
            ' character.
            If option1_comment.Length > 1 Then
                game.Data.StringListObj(stlist_dsd_option_texts_id).AddRowWithData(highest_option_row.ToString, "0", "1", option1_comment, "0")
            End If
            If option2_comment.Length > 1 Then
                game.Data.StringListObj(stlist_dsd_option_texts_id).AddRowWithData(highest_option_row2.ToString, "0", "1", option2_comment, "0")
            End If
            If option3_comment.Length > 1 Then
                game.Data.StringListObj(stlist_dsd_option_texts_id).AddRowWithData(highest_option_row3.ToString, "0", "1", option3_comment, "0")
            End If


            ' Option 1 costs PP when option1_pp is set; types 1, 3, 6, 8, 9, 10, 12, 13 and 16 set
            ' it to 10. option2_pp and option3_pp stay 0 in every type, so the next two blocks do
            ' not run.
            If option1_pp > 0 Then
                game.Data.StringListObj(stlist_dsd_option_costs_id).AddRowWithData(highest_option_row.ToString, "1", "PP", option1_pp.ToString, _
                           "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If
            If option2_pp > 0 Then
                game.Data.StringListObj(stlist_dsd_option_costs_id).AddRowWithData(highest_option_row.ToString, "1", "PP", option1_pp.ToString, _
                           "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If
            If option3_pp > 0 Then
                game.Data.StringListObj(stlist_dsd_option_costs_id).AddRowWithData(highest_option_row.ToString, "1", "PP", option1_pp.ToString, _
                           "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If

        End If

    End Sub


End Class
