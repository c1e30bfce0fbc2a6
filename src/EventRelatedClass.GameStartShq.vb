Option Strict Off
Option Explicit On

Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Sets up one regime zone at game start. It places the SHQ, stockpiles, mines, farms and
    ''' buildings, grants techs and models, creates characters, councils and relations, and raises
    ''' the first OOBs. hed carries the regime and zone and returns the adjusted pop, worker, food,
    ''' water and recruits.
    ''' </summary>
    Public Sub GameStart_SHQ(ByRef hed As HelperEconomyData, datalib As String)
        ' Cleared first so temporary data from an earlier call does not carry into this setup.
        TempDissolutionData = Nothing
        ' TempInitialData is reset together with TempDissolutionData, and nothing later in this
        ' method assigns either field again. Any code that reads them after this call finds
        ' Nothing unless a helper called below fills them.
        TempInitialData = Nothing
        ' Every list index in this method comes from the same two steps. CheckStringlistID maps a
        ' library name and a list number to a list ID, and GetStringListByID turns that ID into
        ' the index used with game.Data.StringListObj.
        Dim lisi As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Random", 86, 0, 0))
        ' Each index below is a string list resolved by its library number in datalib. The numbers
        ' are list keys, not counts.
        Dim unitlib As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datalib, 228, 0, 0))
        ' OOB list. Rows appended here start with the regime ID in column 0. Only the human-regime
        ' branch of the main setup adds rows to it, and those rows are the regime's starting OOBs.
        Dim oobIndex As Integer
        oobIndex = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datalib, 276, 0, 0))

        Dim jobAgendaIndex As Integer
        jobAgendaIndex = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datalib, 387, 0, 0))
        ' Only this second agenda list is written in this method. An AI regime's first zone
        ' appends one row to it: the regime ID followed by the agenda number chosen from the
        ' democracy, meritocracy and autocracy keys.
        Dim jobAgendaIndex2 As Integer
        jobAgendaIndex2 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datalib, 388, 0, 0))


        Dim weaponIndex As Integer
        weaponIndex = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 144, 0, 0))
        ' Looked up near the end of the main setup by each regime key name in lower case. Column 5
        ' of the matching row decides whether that key is raised to at least 33 or forced to 0.
        Dim weaponupgradeIndex As Integer
        weaponupgradeIndex = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 291, 0, 0))
        ' Matched on the zone ID in column 0 and an asset number in column 1 through FindRow2. The
        ' GR branches use it to remove the zone's row for 103 and to check whether a row for 206
        ' already exists.
        Dim AggregateIndex As Integer
        AggregateIndex = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 148, 0, 0))

        ' Resolved from the fixed "SE_Data" library, not from the datalib argument. The SHQ
        ' commander's prestige is read from this list by character ID and then written back to it.
        Dim datalibIndex As Integer
        datalibIndex = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 199, 0, 0))

        ' Column 0 of each row is a key name. The loop at the end of the main setup visits every
        ' row and sets that key on this regime in the regime key store.
        Dim regimeIndex As Integer
        regimeIndex = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datalib, 258, 0, 0))

        ' Read by the regime's culture group in column 0. Columns 1 to 6 hold the names of the
        ' needs that an AI regime scores for itself.
        Dim needIndex As Integer
        needIndex = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datalib, 405, 0, 0))
        ' Rows pair a culture group in column 0 with a faction setting in column 1, and AI faction
        ' creation passes that setting on. The agenda step also finds a row by its column 1 and
        ' reads a key name from column 2.
        Dim overrideIndex As Integer
        overrideIndex = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datalib, 406, 0, 0))
        ' Only column 6 is read here. The row is found by the ID stored in column 13 of the zone
        ' list, and the value becomes the aiStoryMode set toward human regimes.
        Dim cultureGroupIndex As Integer
        cultureGroupIndex = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datalib, 408, 0, 0))
        ' Rows are looked up by regime ID. Column 1 flags regimes for the GR SF type rows, column
        ' 2 gives the government type, column 12 the start location ID and column 13 an ID used by
        ' the override and culture group lists.
        Dim zoneIndex As Integer
        zoneIndex = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datalib, 143, 0, 0))
        ' Character rows. Column 0 is the character ID, 5 the owning regime ID and 6 the job.
        ' Column 7 is the ID the job points at: a historical unit, a council, a zone or a regime.
        ' Column 13 holds the faction.
        Dim characterIndex As Integer
        characterIndex = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datalib, 196, 0, 0))
        ' Maps a government type ID to its column 1. That value is stored as factionType and is
        ' also the key used to look up the job group in the ruler step at the end.
        Dim zonetypeIndex As Integer
        zonetypeIndex = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datalib, 306, 0, 0))
        ' Job group rows. Only column 6 is read: a positive value there lets an AI regime above
        ' index 0 get a ruler character at the end of the setup.
        Dim jobgroupIndex As Integer
        jobgroupIndex = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datalib, 310, 0, 0))
        ' Named keys stored per character. In this method only the "militia" key of the human
        ' militia leader is read and written.
        Dim culturetypeIndex As Integer
        culturetypeIndex = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datalib, 197, 0, 0))
        ' Receives a single row per human regime, marking the militia leader as "militiaMember"
        ' with the value 2.
        Dim decreeIndex As Integer
        decreeIndex = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datalib, 340, 0, 0))

        ' Regime key store. SetData2 and GetData2 address a row by regime ID in column 0 and key
        ' name in column 1, with the value in column 2. Most per-regime settings of this setup
        ' land here, and the row for regime 0's ID holds the once-per-game grOk flag.
        Dim regtypeIndex As Integer
        regtypeIndex = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datalib, 210, 0, 0))

        ' Written with SetData3 by this regime's ID, the other regime's ID and a key name. Only
        ' the aiStoryMode key is set, once toward each human regime.
        Dim relationIndex As Integer
        relationIndex = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datalib, 275, 0, 0))
        ' Written in the main setup per culture row ID and regime ID, with either 100 or 0
        ' depending on columns 5 and 6 of that culture row.
        Dim orgtypeIndex As Integer
        orgtypeIndex = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datalib, 187, 0, 0))

        ' Biography lines. Each row holds a character ID, the fixed values 0, 1 and 1, and a text
        ' stored exactly as written, including the <REGIMENAME> token.
        Dim oathIndex As Integer
        oathIndex = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(datalib, 198, 0, 0))

        ' Council rows. Column 0 is the council ID, column 1 a council type number and column 2
        ' the regime ID. Column 3 is 100, or 40 with GR, for the supreme council and 30 for the
        ' others; column 4 is 0.
        Dim langIndex As Integer
        langIndex = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 184, 0, 0))
        ' Read in three loops: for the once-per-game free techs, for the 100 or 0 values per
        ' regime, and for the IW tech grants. Column 0 is the ID handed to Helper_AddFreeTech and
        ' to the list written with 100 or 0.
        Dim cultureIndex As Integer
        cultureIndex = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 190, 0, 0))
        Dim jobIndex As Integer
        jobIndex = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 187, 0, 0))
        ' Per-council keys such as confirmBudget, lastRound, confirmResearch and confirmOob,
        ' addressed by council ID in column 0 and key name in column 1.
        Dim orgpositionIndex As Integer
        orgpositionIndex = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 186, 0, 0))
        ' Regime settings are read from column 2 of this list by row number: 11, 15, 17, 18, 41,
        ' 42, 48, 77 and 80. Row 80 is the only one written back.
        Dim regimeAIIndex As Integer
        regimeAIIndex = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 156, 0, 0))
        ' Holds game-wide switches in column 2. Rows 76, 105, 109 and 110 are read below and
        ' decide instantSHQ and the three start bonuses.
        Dim SE_RandomStringlistID As Integer
        SE_RandomStringlistID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))
        ' The main setup adds six rows to this list for each regime that reaches it.
        Dim leutnantsIndex As Integer
        leutnantsIndex = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 364, 0, 0))


        Dim govType As Integer
        ' govType is read from row 0, column 2 of the AI list and steers most branches below. It
        ' is compared both as ranges (<= 10, >= 20) and as exact values (10, 20, 30).
        govType = Val(game.Data.StringListObj(regimeAIIndex).GetData(0, 42, 2))
        ' Read after govType because its fallback copies govType. In this method it steers only
        ' the starting virtus value in the politics step.
        Dim overNationGovType As Integer
        overNationGovType = Val(game.Data.StringListObj(regimeAIIndex).GetData(0, 80, 2))
        ' -1 means unset. The value falls back to govType and is written back, so later readers
        ' see a real value.
        If overNationGovType = -1 Then
            overNationGovType = govType
            game.Data.StringListObj(regimeAIIndex).SetData(0, 80, 2, overNationGovType, True) 'set if -1
        End If


        ' Rows of this list are treated as factions further down. Column 0 is the faction ID,
        ' column 3 the regime ID, column 4 the faction name and column 6 the leader's character
        ' ID.
        Dim slotCultureLanguagesIndex As Integer
        slotCultureLanguagesIndex = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 200, 0, 0))
        Dim slotCultureValuesIndex As Integer
        slotCultureValuesIndex = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 201, 0, 0))
        Dim slotCulturePreferencesIndex As Integer
        slotCulturePreferencesIndex = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 202, 0, 0))
        Dim panToneIndex As Integer
        panToneIndex = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 236, 0, 0))
        Dim slotPanthonTechsIndex As Integer
        slotPanthonTechsIndex = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 238, 0, 0))
        Dim PanthonTechAdoptIndex As Integer
        PanthonTechAdoptIndex = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 237, 0, 0))
        Dim PanthonNicheIndex As Integer
        PanthonNicheIndex = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 239, 0, 0))
        Dim PanthonMainTenetIndex As Integer
        PanthonMainTenetIndex = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 240, 0, 0))
        ' Local copy. The regtype-1 bonuses may raise it, and from then on it picks the
        ' stockpiles, assets, techs, models and OOBs. The values 1, 2 and 3 each have their own
        ' branches, and several tests use >= so that 3 also passes them.
        Dim GR_Allowed As Integer
        GR_Allowed = Val(game.Data.StringListObj(regimeAIIndex).GetData(0, 15, 2))
        ' Extra councils for human regimes. A value of 1 or more adds four councils, and exactly 2
        ' adds four more on top of those.
        Dim argenantEngineering As Integer
        argenantEngineering = Val(game.Data.StringListObj(regimeAIIndex).GetData(0, 48, 2))
        ' Local copy that the bonuses can raise to at most 3. It multiplies many starting
        ' stockpiles, and the OOB sets further down raise units only for the values 2 and 3.
        Dim bioDeviation As Integer
        bioDeviation = Val(game.Data.StringListObj(regimeAIIndex).GetData(0, 41, 2))
        ' Read only as the fallback for instantSHQ when the stored SE_Random value is below 1.
        Dim ASF_Allowed As Integer
        ASF_Allowed = Val(game.Data.StringListObj(regimeAIIndex).GetData(0, 11, 2))
        Dim instantSHQ As Integer
        instantSHQ = Val(game.Data.StringListObj(SE_RandomStringlistID).GetData(0, 76, 2))
        ' A stored value below 1 lets ASF_Allowed decide; any positive stored value turns the
        ' feature off. Example: stored 0 with ASF_Allowed 2 gives 2, and stored 1 gives 0. The
        ' type-1 mine below needs 2 or more.
        If instantSHQ < 1 Then
            instantSHQ = ASF_Allowed
        Else : instantSHQ = 0
        End If
        ' Only the exact value 1 triggers the free tech grant over all culture rows.
        Dim IW_Allowed As Integer
        IW_Allowed = Val(game.Data.StringListObj(regimeAIIndex).GetData(0, 17, 2))
        ' 0 and 1 pick different model sets for the regime. Any value above 0 also adds the ICBM
        ' model in the once-per-game GR block.
        Dim ATK_Allowed As Integer
        ATK_Allowed = Val(game.Data.StringListObj(regimeAIIndex).GetData(0, 18, 2))
        ' Any positive value switches off all three pull options for human regimes, whatever the
        ' game options say.
        Dim megaResources As Integer
        megaResources = Val(game.Data.StringListObj(regimeAIIndex).GetData(0, 77, 2))

        Dim b As Integer
        Dim i As Integer
        Dim i2 As Integer
        Dim j As Integer
        Dim k As Integer
        Dim zoneOwnerID As Integer
        Dim zoneID As Integer
        Dim zonePop As Integer
        Dim zoneWorker As Integer
        ' Starts at 0 and sums pop plus workers over every zone this regime owns. The fleet tests
        ' further down compare their thresholds against this total.
        Dim zoneTotalPop As Integer = 0
        ' Starts at 0 through the default value of a VB Integer local, so it ends up as the exact
        ' number of owned zones.
        Dim regCapAmount As Integer
        Dim computerCityLevel As Integer
        Dim workerBonus As Integer
        Dim corpsBonus As Integer
        Dim aRCorpsBonus As Integer
        Dim conscriptionBonus As Integer
        Dim supplyRegID As Integer
        ' Reused for unrelated values: the new historical unit index, a 0/1 pull flag, a culture
        ' row ID and tech ID, an SF type ID, and a farm asset type. Read it only right after the
        ' line that assigns it.
        Dim SFID As Integer
        Dim SFTypeID As Integer
        Dim SFTypeIndex As Integer
        Dim AddCount As Integer
        ' Holds regime 0's ID, not a count. The grOk flag row, the free techs and the GR models
        ' are keyed by it, and the debug spawn matches unitlib rows against it.
        Dim factionCount As Integer
        ' General scratch value, reused from row indices and flags to stock amounts and council
        ' IDs. None of these uses carries over from one step to the next.
        Dim calcIndex As Integer
        Dim calcIndex2 As Integer
        Dim calcIndex3 As Integer
        Dim calcIndex4 As Integer
        Dim calcIndex5 As Integer
        Dim calcIndex6 As Integer
        Dim calcIndex7 As Integer
        Dim calcIndex8 As Integer
        Dim techValue As Integer
        Dim techNr As Integer
        Dim techType As Integer
        Dim modType As Integer
        Dim warLevel2 As Integer
        Dim warLevel3 As Integer
        Dim TempStrung1 As String
        Dim TempString2 As String
        Dim calcName As String
        Dim zoneTypeID As Integer
        Dim LocValue As Integer
        Dim LocValue2 As Integer
        Dim LocValue3 As Integer
        Dim Location_Lakes As Integer
        Dim myMatrix1 As AIMatrix
        Dim myMatrix2 As AIMatrix
        Dim myMatrix3 As AIMatrix
        Dim quest As Integer
        Dim quest2 As Integer
        Dim quest3 As Integer
        Dim rainVar As Integer
        Dim mapwidth As Integer
        Dim mapheight As Integer
        Dim averagejson As Integer
        Dim shqUnit As Integer
        Dim UnitHis As Integer
        Dim governmentType As Integer
        Dim factionType As Integer
        Dim zoneValue As Coordinate
        Dim CoordVar1 As Coordinate
        Dim zoneValue2 As Integer
        Dim libVar As Integer
        Dim megaote As Boolean = False
        Dim semimegaote As Boolean = False
        Dim workerNeed As Integer
        Dim workerDemand As Integer
        Dim countTypeID As Integer
        Dim workerNeedID As Integer
        Dim rangeGroupID As Integer
        Dim scavengeValue As Integer
        ' Holds the ID of the character most recently returned by Helper_RollCharacter, not a
        ' number of units. Each oath line that follows a roll is written with it.
        Dim UnitCounter As Integer
        Dim prestigeJobLevel As Integer
        Dim refValue As Integer
        ' Reused as the coldest temperature, as the highest job prestige during faction leader
        ' selection, and as a location index for the HQ link.
        Dim newT As Integer
        Dim modelLevel As Integer
        Dim presentationIndex As Integer
        Dim pointSum As Integer
        Dim CalcList As SimpleList
        Dim charID As Integer
        Dim OtherCarrierResourcesPresent As Integer
        Dim ownPowerPoints As Integer
        Dim temporder As Integer
        Dim hisIndex As Integer
        Dim FleetNeedWorkerID As Integer
        Dim FleetNeedBool As Boolean
        ' Reused first as regime index 2's ID and, in the debug spawn, as a regime number that
        ' then becomes the new unit's index.
        Dim leutnantssID As Integer
        Dim minerals As Integer
        Dim supplyList As SimpleList
        Dim itemlist As SimpleList
        Dim zoneDataIndex As Integer
        Dim cultureTypeID As Integer
        Dim militiaManpower As Integer
        ' Counts the zones this regime owns and sums their pop and worker keys. regCapAmount is
        ' that zone count, and most bonuses below multiply by it.
        For b = 0 To game.Data.StringListObj(hed.slotZones).Length
            ' Column 8 of the zone list is the owning regime's ID and column 0 the zone ID. The
            ' pop and worker keys are then read from the zone key list by that zone ID.
            zoneOwnerID = Val(game.Data.StringListObj(hed.slotZones).Data(b, 8))
            If zoneOwnerID = hed.regid Then
                zoneID = Val(game.Data.StringListObj(hed.slotZones).Data(b, 0))
                zonePop = Val(game.Data.StringListObj(hed.slotZoneKeys).GetData2(0, zoneID, 1, "pop", 2))
                zoneWorker = Val(game.Data.StringListObj(hed.slotZoneKeys).GetData2(0, zoneID, 1, "worker", 2))
                zoneTotalPop += zonePop
                zoneTotalPop += zoneWorker
                regCapAmount += 1
            End If
        Next
        ' Game key 40. Only the extra city asset step reads it, and there it must be above 1.
        computerCityLevel = Val(game.Data.StringListObj(hed.slotGameKeys).GetData(0, 40, 2))

        workerBonus = CInt(zoneTotalPop / 8)
        ' Regimes below biology level 2 get no worker bonus.
        If bioDeviation < 2 Then : workerBonus = 0
        End If
        ' Game-wide switches. The corps and conscription bonuses count only at exactly 1, while
        ' aRCorpsBonus counts whenever it is above 0.
        corpsBonus = Val(game.Data.StringListObj(SE_RandomStringlistID).GetData(0, 105, 2))
        aRCorpsBonus = Val(game.Data.StringListObj(SE_RandomStringlistID).GetData(0, 109, 2))
        conscriptionBonus = Val(game.Data.StringListObj(SE_RandomStringlistID).GetData(0, 110, 2))
        ' Start bonuses for regtype 1. These raise the local copies of bioDeviation and
        ' GR_Allowed, so every later branch in this call sees the raised level. The stored regime
        ' settings are not changed.
        If hed.regtype = 1 Then
            If corpsBonus = 1 Then
                supplyRegID = -1
                ' The first AI regime, searching from index 2 upward, is the only one that
                ' receives the corps bonus. supplyRegID stays -1 when no AI regime exists.
                For i = 2 To game.Data.RegimeCounter
                    If game.Data.RegimeObj(i).AI = True Then
                        supplyRegID = i
                        Exit For
                    End If
                Next
                ' hed.reg is a regime index, so it is compared with the loop index i, not with a
                ' regime ID.
                If supplyRegID = hed.reg Then
                    bioDeviation += 1
                    ' bioDeviation is capped at 3 after each increase. With both bonuses a level-1
                    ' regime reaches 3.
                    If bioDeviation > 3 Then : bioDeviation = 3
                    End If
                    GR_Allowed += 1
                    ' GR_Allowed is capped at 2 after each increase. A stored 3 plus a bonus also
                    ' ends at 2, so the GR_Allowed = 3 branches below run only when no bonus
                    ' applies.
                    If GR_Allowed > 2 Then : GR_Allowed = 2
                    End If
                End If
            End If
            ' The conscription bonus applies to every AI regime, not only the first one. The corps
            ' bonus can add a second step for the first AI regime.
            If conscriptionBonus = 1 Then
                If game.Data.RegimeObj(hed.reg).AI = True Then
                    bioDeviation += 1
                    If bioDeviation > 3 Then : bioDeviation = 3
                    End If
                    GR_Allowed += 1
                    If GR_Allowed > 2 Then : GR_Allowed = 2
                    End If
                End If
            End If
        End If
        ' Rule variables are written on every call, so the last call's values apply game-wide.
        game.Data.RuleVar(475) = 1
        game.Data.RuleVar(476) = 3
        game.Data.RuleVar(477) = 50
        game.Data.RuleVar(478) = 0
        game.Data.RuleVar(479) = 0
        ' Adds the "Battlegroup" historical unit model for this regime. The new entry is read at
        ' HistoricalUnitCounter, so AddHistoricalUnit must append there.
        If hed.regtype = 1 Then
            game.Data.AddHistoricalUnit()
            ' SFID now holds the index of the new historical unit. The lines below set its name,
            ' PP, owner, counter text and graphic.
            SFID = game.Data.HistoricalUnitCounter
            game.Data.HistoricalUnitObj(SFID).Name = "Battlegroup"
            game.Data.HistoricalUnitObj(SFID).PP = 2
            ' TempRegime takes a regime index, which GetRegimeByID resolves from this regime's ID.
            game.Data.HistoricalUnitObj(SFID).TempRegime = game.HandyFunctionsObj.GetRegimeByID(hed.regid)
            game.Data.HistoricalUnitObj(SFID).CounterString = "BG"
            game.Data.HistoricalUnitObj(SFID).BattleGroup = 1
            game.Data.HistoricalUnitObj(SFID).Model = True
            game.Data.HistoricalUnitObj(SFID).SmallGfx = 69
        End If
        If hed.regtype = 1 Then
            ' The pull flags are written only for human regimes. AI regimes get no pullAssetsOff,
            ' pullUnitsOff or pullCitiesOff keys from this step.
            If game.Data.RegimeObj(hed.reg).AI = False Then


                ' SFID is reused as a 0/1 flag. A value of 1 turns the pull option off when the
                ' game option is disabled or mega resources are on.
                SFID = 0
                If game.EditObj.usePullAssets = False Then : SFID = 1
                End If
                If megaResources > 0 Then : SFID = 1
                End If
                ' Each of the three keys is written from its own reset of SFID to 0, so one option
                ' being off does not switch off the others.
                game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, "pullAssetsOff", 2, SFID, True)
                SFID = 0
                If game.EditObj.usePullUnits = False Then : SFID = 1
                End If
                If megaResources > 0 Then : SFID = 1
                End If
                game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, "pullUnitsOff", 2, SFID, True)
                SFID = 0
                If game.EditObj.usePullCities = False Then : SFID = 1
                End If
                If megaResources > 0 Then : SFID = 1
                End If
                game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, "pullCitiesOff", 2, SFID, True)
            End If
        End If

        ' Regime 0's ID keys this block. The "grOk" flag on that row makes the GR model and tech
        ' grants run once per game, not once per regime.
        factionCount = game.Data.RegimeObj(0).id
        ' The grOk value is read from the row keyed by regime 0's ID. Any value below 1 lets this
        ' call run the once-per-game block.
        calcIndex = Val(game.Data.StringListObj(regtypeIndex).GetData2(0, factionCount, 1, "grOk", 2))
        If calcIndex < 1 Then
            ' The flag is set before the grants, so a later call finds it at 1 and skips the whole
            ' block.
            game.Data.StringListObj(regtypeIndex).SetData2(0, factionCount, 1, "grOk", 2, 1, True)
            ' Column 0 is the tech ID to grant, column 2 the type, column 5 a cutoff and column 16
            ' the tier.
            For i = 0 To game.Data.StringListObj(cultureIndex).Length
                SFID = Val(game.Data.StringListObj(cultureIndex).Data(i, 0))
                techValue = Val(game.Data.StringListObj(cultureIndex).Data(i, 2))
                warLevel2 = Val(game.Data.StringListObj(cultureIndex).Data(i, 5))
                techNr = Val(game.Data.StringListObj(cultureIndex).Data(i, 16))
                ' A missing or zero tier in column 16 counts as tier 8, the lowest free share.
                If techNr < 1 Then
                    techNr = 8
                End If

                ' Reset for every row, so a row that matches none of the rules grants nothing.
                calcIndex = 0

                ' Rows with column 5 at 9999 or higher get no free tech. A type of 1 gets 100. A
                ' type of 2 gets 10, 15, 20, 25, 30, 40, 50 or 60 for tiers 8 down to 1, and 100
                ' for any other tier. Example: tier 3 gives 40. Other types get nothing.
                If warLevel2 < 9999 Then
                    If techValue = 1 Then
                        calcIndex = 100
                    ElseIf techValue = 2 Then
                        calcIndex = 100
                        If techNr = 8 Then
                            calcIndex = 10
                        End If
                        If techNr = 7 Then
                            calcIndex = 15
                        End If
                        If techNr = 6 Then
                            calcIndex = 20
                        End If
                        If techNr = 5 Then
                            calcIndex = 25
                        End If
                        If techNr = 4 Then
                            calcIndex = 30
                        End If
                        If techNr = 3 Then
                            calcIndex = 40
                        End If

                        If techNr = 2 Then
                            calcIndex = 50
                        End If
                        If techNr = 1 Then
                            calcIndex = 60
                        End If
                    End If
                End If

                If calcIndex > 0 Then
                    ' These free techs are keyed to regime 0's ID (factionCount), not to the
                    ' regime being set up.
                    Helper_AddFreeTech(factionCount, SFID, calcIndex)
                End If

            Next
            ' Every GR model below is created by Helper_AddFreeModel. Each following line reads
            ' the last row of unitlib (index Length) as that new model, so nothing may add a
            ' unitlib row between the call and those reads. AddCount marks the first SF type
            ' created here for the loop at the end of this block.
            AddCount = game.Data.SFTypeCounter + 1
            ' TempStrung1 goes in front of every GR description. TempString2 is appended only for
            ' the single-use models.
            TempStrung1 = "Ancient Galactic Republic (GR) equipment taken into our service."
            TempString2 = "Due to lack of correct munitions this GR equipment can only be used in a single attack before being rendered inoperable."
            ' List 299 gets one row for each SF type created here and each flagged regime, in the
            ' loop that closes this block.
            SFTypeIndex = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 299, 0, 0))
            ' Every GR call passes factionCount as the owner, so these models are keyed to regime
            ' 0's ID. The debug spawn near the end finds them again by that key.
            Helper_AddFreeModel(1, factionCount, 17, 26, 0, 0, 0, 0, 0, 0)
            ' Column 3 holds the display name and column 5 the SF type ID. The name is written to
            ' the row first, then copied to the SF type, and the stock description gets the GR
            ' text in front of it.
            game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3) = "GR Grade Inf."
            ' Val of column 5 gives the SF type ID, and GetSFTypeByID turns it into the index used
            ' with SFTypeObj.
            SFID = Val(game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 5))
            SFTypeID = game.HandyFunctionsObj.GetSFTypeByID(SFID)
            game.Data.SFTypeObj(SFTypeID).Name = game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3)
            ' The stock description is kept after the GR text. Because grOk stops the block from
            ' running again, the prefix is added only once.
            game.Data.SFTypeObj(SFTypeID).Description = TempStrung1 & " " & game.Data.SFTypeObj(SFTypeID).Description

            ' Same five steps as above: add the model, rename the new unitlib row, read its SF
            ' type ID, copy the name to the SF type, and put the GR text in front of the
            ' description.
            Helper_AddFreeModel(2, factionCount, 47, 25, 0, 0, 0, 0, 0, 0)
            game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3) = "GR Grade MG"
            SFID = Val(game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 5))
            SFTypeID = game.HandyFunctionsObj.GetSFTypeByID(SFID)
            game.Data.SFTypeObj(SFTypeID).Name = game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3)
            game.Data.SFTypeObj(SFTypeID).Description = TempStrung1 & " " & game.Data.SFTypeObj(SFTypeID).Description

            Helper_AddFreeModel(5, factionCount, 16, 24, 0, 0, 0, 0, 0, 0)
            game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3) = "GR Jetpack"
            SFID = Val(game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 5))
            SFTypeID = game.HandyFunctionsObj.GetSFTypeByID(SFID)
            game.Data.SFTypeObj(SFTypeID).Name = game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3)
            game.Data.SFTypeObj(SFTypeID).Description = TempStrung1 & " " & game.Data.SFTypeObj(SFTypeID).Description

            ' From here several calls pass a third number as well. The numbers are handed to
            ' Helper_AddFreeModel unchanged, and this method reads nothing back from them.
            Helper_AddFreeModel(32, factionCount, 101, 221, 261, 0, 0, 0, 0, 0)
            game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3) = "GR Velicoraptor"
            SFID = Val(game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 5))
            SFTypeID = game.HandyFunctionsObj.GetSFTypeByID(SFID)
            game.Data.SFTypeObj(SFTypeID).Name = game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3)
            game.Data.SFTypeObj(SFTypeID).Description = TempStrung1 & " " & game.Data.SFTypeObj(SFTypeID).Description

            Helper_AddFreeModel(33, factionCount, 121, 212, 261, 0, 0, 0, 0, 0)
            game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3) = "GR Romulus"
            SFID = Val(game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 5))
            SFTypeID = game.HandyFunctionsObj.GetSFTypeByID(SFID)
            game.Data.SFTypeObj(SFTypeID).Name = game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3)
            game.Data.SFTypeObj(SFTypeID).Description = TempStrung1 & " " & game.Data.SFTypeObj(SFTypeID).Description

            Helper_AddFreeModel(36, factionCount, 111, 204, 261, 0, 0, 0, 0, 0)
            game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3) = "GR Cataphract"
            SFID = Val(game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 5))
            SFTypeID = game.HandyFunctionsObj.GetSFTypeByID(SFID)
            game.Data.SFTypeObj(SFTypeID).Name = game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3)
            game.Data.SFTypeObj(SFTypeID).Description = TempStrung1 & " " & game.Data.SFTypeObj(SFTypeID).Description

            Helper_AddFreeModel(51, factionCount, 54, 211, 261, 0, 0, 0, 0, 0)
            game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3) = "GR Gladius"
            SFID = Val(game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 5))
            SFTypeID = game.HandyFunctionsObj.GetSFTypeByID(SFID)
            game.Data.SFTypeObj(SFTypeID).Name = game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3)
            game.Data.SFTypeObj(SFTypeID).Description = TempStrung1 & " " & game.Data.SFTypeObj(SFTypeID).Description


            Helper_AddFreeModel(62, factionCount, 181, 211, 261, 0, 0, 0, 0, 0)
            game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3) = "GR Hellraiser"
            SFID = Val(game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 5))
            SFTypeID = game.HandyFunctionsObj.GetSFTypeByID(SFID)
            game.Data.SFTypeObj(SFTypeID).Name = game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3)
            ' Hellraiser and ICBM Platform also get the single-use text and AutoDestroy. No other
            ' GR model here sets AutoDestroy.
            game.Data.SFTypeObj(SFTypeID).Description = TempStrung1 & " " & game.Data.SFTypeObj(SFTypeID).Description & " " & TempString2
            game.Data.SFTypeObj(SFTypeID).AutoDestroy = True

            ' The block runs once per game, so the ATK_Allowed read in the call that runs it
            ' decides whether the ICBM model exists at all.
            If ATK_Allowed > 0 Then
                Helper_AddFreeModel(64, factionCount, 191, 211, 0, 0, 0, 0, 0, 0)
                game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3) = "GR ICBM Platform"
                SFID = Val(game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 5))
                SFTypeID = game.HandyFunctionsObj.GetSFTypeByID(SFID)
                game.Data.SFTypeObj(SFTypeID).Name = game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3)
                game.Data.SFTypeObj(SFTypeID).Description = TempStrung1 & " " & game.Data.SFTypeObj(SFTypeID).Description & " " & TempString2
                game.Data.SFTypeObj(SFTypeID).AutoDestroy = True
            End If

            Helper_AddFreeModel(91, factionCount, 231, 261, 0, 0, 0, 0, 0, 0)
            game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3) = "GR Mobile Shield"
            SFID = Val(game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 5))
            SFTypeID = game.HandyFunctionsObj.GetSFTypeByID(SFID)
            game.Data.SFTypeObj(SFTypeID).Name = game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3)
            game.Data.SFTypeObj(SFTypeID).Description = TempStrung1 & " " & game.Data.SFTypeObj(SFTypeID).Description

            Helper_AddFreeModel(73, factionCount, 46, 205, 0, 0, 0, 0, 0, 0)
            game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3) = "GR Automatus"
            SFID = Val(game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 5))
            SFTypeID = game.HandyFunctionsObj.GetSFTypeByID(SFID)
            game.Data.SFTypeObj(SFTypeID).Name = game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3)
            game.Data.SFTypeObj(SFTypeID).Description = TempStrung1 & " " & game.Data.SFTypeObj(SFTypeID).Description

            ' Added only when the running game has SuperAdminRights set. It passes the same first
            ' argument, 36, as the Cataphract.
            If game.SuperAdminRights = True Then
                Helper_AddFreeModel(36, factionCount, 131, 204, 261, 0, 0, 0, 0, 0)
                game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3) = "GR Test Model"
                SFID = Val(game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 5))
                SFTypeID = game.HandyFunctionsObj.GetSFTypeByID(SFID)
                game.Data.SFTypeObj(SFTypeID).Name = game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3)
                game.Data.SFTypeObj(SFTypeID).Description = TempStrung1 & " " & game.Data.SFTypeObj(SFTypeID).Description
            End If

            ' The last argument runs 1, 2, 3 and 4 over Phantasma, Vortex, Thunderous and
            ' Gargantuous. Every other GR call passes 0 there.
            Helper_AddFreeModel(41, factionCount, 47, 222, 261, 0, 0, 0, 0, 1)
            game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3) = "GR Phantasma"
            SFID = Val(game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 5))
            SFTypeID = game.HandyFunctionsObj.GetSFTypeByID(SFID)
            game.Data.SFTypeObj(SFTypeID).Name = game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3)
            game.Data.SFTypeObj(SFTypeID).Description = TempStrung1 & " " & game.Data.SFTypeObj(SFTypeID).Description

            Helper_AddFreeModel(32, factionCount, 132, 224, 261, 0, 0, 0, 0, 2)
            game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3) = "GR Vortex"
            SFID = Val(game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 5))
            SFTypeID = game.HandyFunctionsObj.GetSFTypeByID(SFID)
            game.Data.SFTypeObj(SFTypeID).Name = game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3)
            game.Data.SFTypeObj(SFTypeID).Description = TempStrung1 & " " & game.Data.SFTypeObj(SFTypeID).Description

            Helper_AddFreeModel(23, factionCount, 89, 215, 261, 0, 0, 0, 0, 3)
            game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3) = "GR Thunderous"
            SFID = Val(game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 5))
            SFTypeID = game.HandyFunctionsObj.GetSFTypeByID(SFID)
            game.Data.SFTypeObj(SFTypeID).Name = game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3)
            game.Data.SFTypeObj(SFTypeID).Description = TempStrung1 & " " & game.Data.SFTypeObj(SFTypeID).Description

            Helper_AddFreeModel(36, factionCount, 124, 216, 261, 0, 0, 0, 0, 4)
            game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3) = "GR Gargantuous"
            SFID = Val(game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 5))
            SFTypeID = game.HandyFunctionsObj.GetSFTypeByID(SFID)
            game.Data.SFTypeObj(SFTypeID).Name = game.Data.StringListObj(unitlib).Data(game.Data.StringListObj(unitlib).Length, 3)
            game.Data.SFTypeObj(SFTypeID).Description = TempStrung1 & " " & game.Data.SFTypeObj(SFTypeID).Description


            ' Visits only the SF types created since AddCount. Each one gets a row in list 299 for
            ' every regime from index 2 whose column 1 in the zone list is 1.
            For SFTypeID = AddCount To game.Data.SFTypeCounter

                For b = 2 To game.Data.RegimeCounter
                    calcIndex = Val(game.Data.StringListObj(zoneIndex).GetData(0, game.Data.RegimeObj(b).id, 1))
                    If calcIndex = 1 Then
                        ' Each row holds the SF type's ID, the regime's ID and the text "5".
                        game.Data.StringListObj(SFTypeIndex).AddRowWithData(game.Data.SFTypeObj(SFTypeID).Id.ToString, game.Data.RegimeObj(b).id.ToString, "5")
                    End If
                Next
            Next
        End If

        If hed.regtype = 1 Then
            zoneTypeID = Val(game.Data.StringListObj(zoneIndex).GetData(0, hed.regid, 12))
            ' The main setup runs only for the location recorded in column 12 of the zone list for
            ' this regime. Other zones skip to the shared HQ and OOB steps.
            If zoneTypeID = hed.locId Then
                LocValue = 0
                LocValue2 = 0
                Location_Lakes = 0
                ' Three scratch matrices hold the winter, base and summer rain of each hex. Only
                ' hexes of this zone are filled, and only those are read back.
                myMatrix1 = New AIMatrix(game.DC2AIObj)
                myMatrix3 = New AIMatrix(game.DC2AIObj)
                myMatrix2 = New AIMatrix(game.DC2AIObj)
                ' Rain average for the start zone, later used as Location_Lakes. Each hex's value
                ' is (winter + summer + 2 × base) / 4, so the base rain map counts twice. It is
                ' then scaled by the hex's water modifier in percent.
                quest = game.Data.FindLibVar("RainMapWinter", "SE_Random")
                quest2 = game.Data.FindLibVar("RainMap", "SE_Random")
                quest3 = game.Data.FindLibVar("RainMapSummer", "SE_Random")
                rainVar = game.Data.FindLibVar("Rain", "SE_Data")
                ' The loops run to MapWidth and MapHeight inclusive, so both values are used as
                ' the last valid hex index.
                mapwidth = game.Data.MapObj(0).MapWidth
                mapheight = game.Data.MapObj(0).MapHeight
                For j = 0 To mapwidth
                    For k = 0 To mapheight
                        ' hed.zones gives the zone ID of each hex. Only hexes equal to this zone's
                        ' ID add to the sum and to the hex count.
                        If hed.zones.Value(j, k) = hed.zoneId Then
                            myMatrix3.Value(j, k) = game.Data.MapObj(0).HexObj(j, k).GetHexLibVarValue(quest)
                            myMatrix1.Value(j, k) = game.Data.MapObj(0).HexObj(j, k).GetHexLibVarValue(quest2)
                            myMatrix2.Value(j, k) = game.Data.MapObj(0).HexObj(j, k).GetHexLibVarValue(quest3)
                            ' Example: winter 100, base 200, summer 300 give (100 + 300 + 200 +
                            ' 200) / 4 = 200. A modifier of 50 then gives 100.
                            averagejson = CInt((myMatrix3.Value(j, k) + myMatrix2.Value(j, k) + myMatrix1.Value(j, k) + myMatrix1.Value(j, k)) / 4)
                            ' moddy is used as a percentage. CInt rounds the scaled value half to
                            ' even: 201 × 50 / 100 = 100.5 becomes 100.
                            averagejson = CInt(averagejson * GetHexRainWaterMod(j, k).moddy / 100)
                            LocValue += averagejson
                            LocValue2 += 1
                        End If
                    Next
                Next
                ' Mean over all hexes of the zone. With no matching hex the figure stays 0, which
                ' passes every later "below 100" and "below 300" lake test.
                If LocValue2 > 0 Then
                    ' CInt rounds half to even here as well. A sum of 410 over 4 hexes is 102.5,
                    ' which becomes 102.
                    Location_Lakes = CInt(LocValue / LocValue2)
                End If
                ' The SHQ's historical unit is kept in UnitHis so its commander can be linked to
                ' it below.
                shqUnit = Helper_AddShq(hed.reg, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y)
                game.Data.LocObj(hed.locNr).HQ = shqUnit
                UnitHis = game.Data.UnitObj(shqUnit).Historical
                ' Starting OOB rows and the 20 income tax go only to human regimes. govType 10 or
                ' below gets three rows, and 11 to 20 gets one.
                If game.Data.RegimeObj(hed.currentRegimeNr).AI = False Then
                    If govType <= 10 Then
                        game.Data.StringListObj(oobIndex).AddRowWithData(hed.regid.ToString, "551", "2", "0", "2")
                        game.Data.StringListObj(oobIndex).AddRowWithData(hed.regid.ToString, "302", "1", "0", "2")
                        game.Data.StringListObj(oobIndex).AddRowWithData(hed.regid.ToString, "304", "1", "0", "2")
                        ' Human regimes at govType 10 or below get incomeTax 20 here. GR regimes
                        ' get the same 20 below, so both paths write the same value.
                        game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, "incomeTax", 2, 20, True)
                    ElseIf govType <= 20 Then
                        game.Data.StringListObj(oobIndex).AddRowWithData(hed.regid.ToString, "551", "1", "0", "2")
                    End If

                    ' GR regimes get income tax 20 whatever their govType.
                    If GR_Allowed > 0 Then
                        game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, "incomeTax", 2, 20, True)
                    End If

                    If game.EventRelatedObj.Helper_NavyEnabled() Then
                        ' Naval OOB rows are for human regimes only. govType 0 or below gets four
                        ' rows, and 1 to 10 gets two.
                        If govType <= 0 Then
                            game.Data.StringListObj(oobIndex).AddRowWithData(hed.regid.ToString, "49", "1", "0", "2")
                            game.Data.StringListObj(oobIndex).AddRowWithData(hed.regid.ToString, "100402", "1", "0", "2")
                            game.Data.StringListObj(oobIndex).AddRowWithData(hed.regid.ToString, "100403", "1", "0", "2")
                            game.Data.StringListObj(oobIndex).AddRowWithData(hed.regid.ToString, "100404", "1", "0", "2")
                        ElseIf govType <= 10 Then
                            game.Data.StringListObj(oobIndex).AddRowWithData(hed.regid.ToString, "49", "1", "0", "2")
                            game.Data.StringListObj(oobIndex).AddRowWithData(hed.regid.ToString, "100403", "1", "0", "2")
                        End If
                    End If
                End If
                ' Starting stock goes into the location's item list by item number. In this method
                ' item 5 is paired with hed.water and item 7 with hed.food.
                game.Data.LocObj(hed.locNr).items.list.AddWeight(2, 50, 0, 0, 0, 0, 0, True, False, False)
                game.Data.LocObj(hed.locNr).items.list.AddWeight(5, 600, 0, 0, 0, 0, 0, True, False, False)
                ' hed.water is assigned here, not added, so 600 is its starting point. The GR,
                ' corps and conscription amounts below add to it.
                hed.water = 600
                game.Data.LocObj(hed.locNr).items.list.AddWeight(15, 200, 0, 0, 0, 0, 0, True, False, False)
                game.Data.LocObj(hed.locNr).items.list.AddWeight(10, 2000, 0, 0, 0, 0, 0, True, False, False)
                ' Scales with both biology level and zone count. Example: bioDeviation 2 with 3
                ' zones adds 600.
                game.Data.LocObj(hed.locNr).items.list.AddWeight(10, 100 * (bioDeviation * regCapAmount), 0, 0, 0, 0, 0, True, False, False)
                game.Data.LocObj(hed.locNr).items.list.AddWeight(1, 50, 0, 0, 0, 0, 0, True, False, False)
                game.Data.LocObj(hed.locNr).items.list.AddWeight(8, 50, 0, 0, 0, 0, 0, True, False, False)
                ' The GR 2 and GR 1 stockpiles are exclusive, because GR_Allowed is a single
                ' value. The GR 3 branches further down get no stockpile here.
                If GR_Allowed = 2 Then
                    hed.water += 400
                    ' Example: GR 2, bioDeviation 2 and 3 zones give 800 × 6 = 4800 of item 10 and
                    ' 300 × 2 × 3 = 1800 of item 1.
                    game.Data.LocObj(hed.locNr).items.list.AddWeight(10, 800 * (bioDeviation * regCapAmount), 0, 0, 0, 0, 0, True, False, False)
                    game.Data.LocObj(hed.locNr).items.list.AddWeight(5, 200, 0, 0, 0, 0, 0, True, False, False)
                    game.Data.LocObj(hed.locNr).items.list.AddWeight(3, 50, 0, 0, 0, 0, 0, True, False, False)
                    game.Data.LocObj(hed.locNr).items.list.AddWeight(15, 900, 0, 0, 0, 0, 0, True, False, False)
                    game.Data.LocObj(hed.locNr).items.list.AddWeight(1, 300 * bioDeviation * regCapAmount, 0, 0, 0, 0, 0, True, False, False)

                End If
                If GR_Allowed = 1 Then
                    hed.water += 200
                    ' Example: GR 1, bioDeviation 2 and 3 zones give 400 × 6 = 2400 of item 10 and
                    ' 100 × 2 × 3 = 600 of item 1.
                    game.Data.LocObj(hed.locNr).items.list.AddWeight(10, 400 * (bioDeviation * regCapAmount), 0, 0, 0, 0, 0, True, False, False)
                    game.Data.LocObj(hed.locNr).items.list.AddWeight(5, 100, 0, 0, 0, 0, 0, True, False, False)
                    game.Data.LocObj(hed.locNr).items.list.AddWeight(3, 20, 0, 0, 0, 0, 0, True, False, False)
                    game.Data.LocObj(hed.locNr).items.list.AddWeight(15, 600, 0, 0, 0, 0, 0, True, False, False)
                    game.Data.LocObj(hed.locNr).items.list.AddWeight(1, 100 * bioDeviation * regCapAmount, 0, 0, 0, 0, 0, True, False, False)
                End If

                ' Water stockpile for the relocation-corps bonus. The base is 3000; a govType of
                ' exactly 10, 20 or 30 lowers it to 2000, 1200 or 800. It is then scaled by
                ' biology level, by half the zone count when there is more than one zone, and by
                ' GR level. calcIndex is an Integer, so each product is rounded back to a whole
                ' number before the next step. Example: govType 20, bioDeviation 2, three zones,
                ' GR_Allowed 1 gives 1200 × 1.33 = 1596, then 1596 × 3 / 2 = 2394, then 2394 ×
                ' 1.25 = 2992.5, which rounds to 2992.
                If aRCorpsBonus > 0 Then
                    calcIndex = 3000
                    If govType = 10 Then
                        calcIndex = 2000
                    End If
                    If govType = 20 Then
                        calcIndex = 1200
                    End If
                    If govType = 30 Then
                        calcIndex = 800
                    End If
                    If bioDeviation = 2 Then
                        calcIndex = calcIndex * 1.33
                    End If
                    If bioDeviation = 3 Then
                        calcIndex = calcIndex * 1.66
                    End If
                    If regCapAmount > 1 Then
                        calcIndex = calcIndex * regCapAmount / 2
                    End If
                    If GR_Allowed = 1 Then
                        calcIndex = calcIndex * 1.25
                    End If

                    If GR_Allowed = 2 Then
                        calcIndex = calcIndex * 1.5
                    End If

                    ' The same rounded calcIndex goes into the stock and into hed.water, so both
                    ' agree.
                    game.Data.LocObj(hed.locNr).items.list.AddWeight(5, calcIndex, 0, 0, 0, 0, 0, True, False, False)
                    hed.water += calcIndex
                End If

                If hed.regtype = 1 Then
                    ' AI regimes with the conscription bonus get 1000 water and 500 food per owned
                    ' zone.
                    If conscriptionBonus = 1 And game.Data.RegimeObj(hed.reg).AI = True Then
                        If zoneTypeID = hed.locId Then
                            ' Example: 3 zones add 3000 water and 1500 food. hed.food is assigned
                            ' afresh at the food step below, which then adds the same regCapAmount
                            ' × 500 again, so the food counted stays equal to the stock added.
                            hed.water += regCapAmount * 1000
                            game.Data.LocObj(hed.locNr).items.list.AddWeight(5, regCapAmount * 1000, 0, 0, 0, 0, 0, True, False, False)
                            hed.food += regCapAmount * 500
                            game.Data.LocObj(hed.locNr).items.list.AddWeight(7, regCapAmount * 500, 0, 0, 0, 0, 0, True, False, False)
                        End If
                    End If
                End If

                ' Debug only. Gives extra stock to air-enabled regimes with GR and biology level 2
                ' or higher.
                If Helper_IsDebug() = True Then
                    If game.EventRelatedObj.Helper_AirEnabled() And GR_Allowed >= 1 And bioDeviation >= 2 Then
                        game.Data.LocObj(hed.locNr).items.list.AddWeight(1, 200 * regCapAmount, 0, 0, 0, 0, 0, True, False, False)
                        game.Data.LocObj(hed.locNr).items.list.AddWeight(7, 200 * regCapAmount, 0, 0, 0, 0, 0, True, False, False)
                        game.Data.LocObj(hed.locNr).items.list.AddWeight(10, 100 * regCapAmount, 0, 0, 0, 0, 0, True, False, False)
                    End If
                End If
                ' Example: pop 450 gives 5 + 15 = 20 recruits.
                hed.recruits = 5 + CInt(hed.pop / 30)

                ' Food starts at pop plus twice the workers. Example: pop 400 and 150 workers give
                ' 700.
                game.Data.LocObj(hed.locNr).items.list.AddWeight(7, hed.pop + hed.worker + hed.worker, 0, 0, 0, 0, 0, True, False, False)
                hed.food = hed.pop + hed.worker + hed.worker
                If conscriptionBonus = 1 And game.Data.RegimeObj(hed.reg).AI = True Then
                    hed.food += regCapAmount * 500
                End If
                If bioDeviation > 0 Then
                    ' Example: bioDeviation 2 with 3 zones adds 1200 food to both the stock and
                    ' hed.food.
                    game.Data.LocObj(hed.locNr).items.list.AddWeight(7, 200 * (bioDeviation * regCapAmount), 0, 0, 0, 0, 0, True, False, False)
                    hed.food += 200 * (bioDeviation * regCapAmount)
                End If
                ' AI food multiplier: × 2.5 from govType 20 and × 1.5 from 10. Example: 700
                ' becomes 1750 at govType 20.
                If game.Data.RegimeObj(hed.reg).AI = True Then
                    If govType >= 20 Then
                        ' Only hed.food is scaled. The item 7 stock already added to the location
                        ' is not changed.
                        hed.food = CInt(hed.food * 2.5)
                    ElseIf govType >= 10 Then
                        hed.food = CInt(hed.food * 1.5)
                    End If
                End If

                ' governmentType has not been assigned before this point, so it is always read
                ' here from column 2 of the zone list.
                If governmentType < 1 Then
                    governmentType = Val(game.Data.StringListObj(zoneIndex).GetData(0, hed.regid, 2))
                End If
                factionType = Val(game.Data.StringListObj(zonetypeIndex).GetData(0, governmentType, 1))

                ' Set only in the start location's block. It later gates the type-1 mine and the
                ' choice among the mine-hex, 342 and 341 assets.
                Dim initialFleet As Boolean = False

                If zoneTypeID = hed.locId Then
                    ' A starting fleet needs biology level 3, or level 2 together with GR.
                    If bioDeviation >= 3 Or (GR_Allowed > 0 And bioDeviation >= 2) Then
                        initialFleet = True
                    End If

                    ' The returned Coordinate's onmap flag tells whether a hex was found. Every
                    ' placement below tests it before writing to that hex.
                    zoneValue = Helper_GetBestFarm("SE_Data", hed.zoneId, True, -1, -1, 4, , False)
                    CoordVar1 = zoneValue
                    ' The main mine is placed for every AI regime. Human regimes get it only
                    ' without the corps bonus. CoordVar1 keeps this hex even when no mine was
                    ' placed, and the second-mine test compares against it.
                    If zoneValue.onmap = True And (aRCorpsBonus < 1 Or game.Data.RegimeObj(hed.reg).AI = True) Then

                        ' A mine is four hex variables: miningType, miningReserve, miningEase and
                        ' miningDiscovery. The last one always starts at 0.
                        libVar = game.Data.FindLibVar("miningType", datalib)
                        game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, 5)
                        libVar = game.Data.FindLibVar("miningReserve", datalib)
                        ' Reserve and ease depend on AI status and the corps bonus. AI regimes
                        ' without the bonus get the largest reserve, and the corps bonus always
                        ' means smaller, harder deposits.
                        If game.Data.RegimeObj(hed.reg).AI = True Then
                            If aRCorpsBonus < 1 Then
                                ' The reserve is drawn between 140000 and 265000 for AI regimes
                                ' without the corps bonus, and between 32000 and 48000 with it.
                                game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, DrawMod.RandyNumber.Next(140000, 265000))
                            Else
                                game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, DrawMod.RandyNumber.Next(32000, 48000))
                            End If
                        Else
                            ' Human regimes reach this line only without the corps bonus, because
                            ' the test above requires that, so their reserve is always drawn
                            ' between 40000 and 165000.
                            game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, DrawMod.RandyNumber.Next(40000, 165000))
                        End If
                        libVar = game.Data.FindLibVar("miningEase", datalib)
                        If aRCorpsBonus < 1 Then
                            ' Ease is drawn between 7 and 9 without the corps bonus and between 4
                            ' and 8 with it.
                            game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, DrawMod.RandyNumber.Next(7, 9))
                        Else
                            game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, DrawMod.RandyNumber.Next(4, 8))
                        End If
                        libVar = game.Data.FindLibVar("miningDiscovery", datalib)
                        game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, 0)
                    End If
                    ' The second mine is placed for govType 0 or below without the corps bonus. AI
                    ' regimes with govType 10 or more get it by chance, govType × 5 percent.
                    ' Example: govType 10 passes on a roll of 50 or below.
                    If (govType <= 0 And aRCorpsBonus < 1) Or (govType >= 10 And game.Data.RegimeObj(hed.reg).AI = True And DrawMod.RandyNumber.Next(0, 100) <= (govType * 5)) Then
                        zoneValue = Helper_GetBestFarm("SE_Data", hed.zoneId, True, -1, -1, 5, , False)
                        zoneValue2 = 0
                        ' The second mine must not reuse the first mine's hex. It redraws with the
                        ' wider search (999) while the hex matches, at most 10 more times.
                        Do While CoordVar1.x = zoneValue.x And CoordVar1.y = zoneValue.y
                            zoneValue2 += 1
                            zoneValue = Helper_GetBestFarm("SE_Data", hed.zoneId, True, -1, -1, 999, , False)
                            If zoneValue2 > 9 Then
                                Exit Do
                            End If
                        Loop

                        ' If every redraw still returned the first hex, the second mine is
                        ' dropped.
                        If CoordVar1.x = zoneValue.x And CoordVar1.y = zoneValue.y Then
                            zoneValue.onmap = False
                        End If

                        If zoneValue.onmap = True Then
                            libVar = game.Data.FindLibVar("miningType", datalib)
                            ' The second mine is type 2, with a smaller reserve than the main
                            ' type-5 mine: between 24000 and 48000, or between 6000 and 12000 with
                            ' the corps bonus.
                            game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, 2)
                            libVar = game.Data.FindLibVar("miningReserve", datalib)
                            If aRCorpsBonus < 1 Then
                                game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, DrawMod.RandyNumber.Next(24000, 48000))
                            Else
                                game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, DrawMod.RandyNumber.Next(6000, 12000))
                            End If
                            libVar = game.Data.FindLibVar("miningEase", datalib)
                            If aRCorpsBonus < 1 Then
                                game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, DrawMod.RandyNumber.Next(7, 9))
                            Else
                                game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, DrawMod.RandyNumber.Next(5, 7))
                            End If
                            libVar = game.Data.FindLibVar("miningDiscovery", datalib)
                            game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, 0)
                        End If
                    End If


                    ' megaote and semimegaote start False in this call, so both GR mines are tried
                    ' once each.
                    If megaote = False And GR_Allowed > 0 Then
                        ' The first GR mine is type 2. Its reserve is drawn between 12000 and
                        ' 24000, or between 4000 and 8000 with the corps bonus.
                        zoneValue = Helper_GetBestFarm("SE_Data", hed.zoneId, True, -1, -1, 5, , False)
                        If zoneValue.onmap = True Then
                            megaote = True
                            libVar = game.Data.FindLibVar("miningType", datalib)
                            game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, 2)
                            libVar = game.Data.FindLibVar("miningReserve", datalib)
                            If aRCorpsBonus < 1 Then
                                game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, DrawMod.RandyNumber.Next(12000, 24000))
                            Else
                                game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, DrawMod.RandyNumber.Next(4000, 8000))
                            End If
                            libVar = game.Data.FindLibVar("miningEase", datalib)
                            If aRCorpsBonus < 1 Then
                                game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, DrawMod.RandyNumber.Next(5, 8))
                            Else
                                game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, DrawMod.RandyNumber.Next(3, 6))
                            End If
                            libVar = game.Data.FindLibVar("miningDiscovery", datalib)
                            game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, 0)
                        End If
                    End If
                    If semimegaote = False And GR_Allowed > 0 Then
                        zoneValue = Helper_GetBestFarm("SE_Data", hed.zoneId, True, -1, -1, 5, , False)
                        If zoneValue.onmap = True Then
                            semimegaote = True
                            libVar = game.Data.FindLibVar("miningType", datalib)
                            ' The second GR mine is type 3. Its reserve is drawn between 6000 and
                            ' 12000, or between 2000 and 5000 with the corps bonus.
                            game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, 3)
                            libVar = game.Data.FindLibVar("miningReserve", datalib)
                            If aRCorpsBonus < 1 Then
                                game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, DrawMod.RandyNumber.Next(6000, 12000))
                            Else
                                game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, DrawMod.RandyNumber.Next(2000, 5000))
                            End If
                            libVar = game.Data.FindLibVar("miningEase", datalib)
                            If aRCorpsBonus < 1 Then
                                game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, DrawMod.RandyNumber.Next(5, 8))
                            Else
                                game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, DrawMod.RandyNumber.Next(3, 7))
                            End If
                            libVar = game.Data.FindLibVar("miningDiscovery", datalib)
                            game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, 0)
                        End If
                    End If
                    ' The type-1 mine needs both a starting fleet and instantSHQ of 2 or more.
                    If initialFleet = True And instantSHQ >= 2 Then
                        zoneValue = Helper_GetBestFarm("SE_Data", hed.zoneId, True, -1, -1, 5, , False)
                        If zoneValue.onmap = True Then
                            libVar = game.Data.FindLibVar("miningType", datalib)
                            ' The type-1 mine's reserve is drawn between 15000 and 30000, or
                            ' between 5000 and 12000 with the corps bonus.
                            game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, 1)
                            libVar = game.Data.FindLibVar("miningReserve", datalib)
                            If aRCorpsBonus < 1 Then
                                game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, DrawMod.RandyNumber.Next(15000, 30000))
                            Else
                                game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, DrawMod.RandyNumber.Next(5000, 12000))
                            End If
                            libVar = game.Data.FindLibVar("miningEase", datalib)
                            If aRCorpsBonus < 1 Then
                                game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, DrawMod.RandyNumber.Next(5, 8))
                            Else
                                game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, DrawMod.RandyNumber.Next(3, 7))
                            End If
                            libVar = game.Data.FindLibVar("miningDiscovery", datalib)
                            game.Data.MapObj(0).HexObj(zoneValue.x, zoneValue.y).SetHexLibVarValue(libVar, 0)
                        End If
                    End If
                End If

                workerNeed = 0
                ' The first match wins. A mine hex gets asset 231. Otherwise the zone count times
                ' biology level above 1 picks 342 (6 or more, worker need 600) or 341 (3 or more,
                ' need 200). Example: bioDeviation 3 with 3 zones gives 6, which picks 342.
                If initialFleet = True And zoneTypeID = hed.locId Then
                    ' Example: bioDeviation 2, 2 zones, GR 2 and no mine hex found. (2 − 1) × 2 =
                    ' 2 is below 3, so the last branch applies and asset 341 is placed with
                    ' workerNeed 200.
                    zoneValue = Helper_GetBestMine("SE_Data", "SE_Random", hed.zoneId, 1, -1, -1, 999, , True)
                    If zoneValue.onmap = True And GR_Allowed > 0 Then
                        Helper_AddAsset(hed.zoneId, zoneValue.x, zoneValue.y, 231, False)
                    ElseIf (bioDeviation - 1) * regCapAmount >= 6 And GR_Allowed > 0 Then
                        Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 342, False)
                        workerNeed = 600
                    ElseIf (bioDeviation - 1) * regCapAmount >= 3 And GR_Allowed > 0 Then
                        Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 341, False)
                        workerNeed = 200
                    ElseIf bioDeviation >= 2 And GR_Allowed >= 2 Then
                        Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 341, False)
                        workerNeed = 200
                    End If
                End If
                If zoneTypeID = hed.locId And GR_Allowed >= 1 Then
                    ' The extra city asset goes only to single-zone human regimes when game key 40
                    ' is above 1. Its size follows biology level.
                    If computerCityLevel > 1 And regCapAmount <= 1 AndAlso game.Data.RegimeObj(hed.reg).AI = False Then
                        If bioDeviation >= 3 Then
                            Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 943, False)
                        ElseIf bioDeviation >= 2 Then
                            Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 942, False)
                        Else
                            Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 941, False)
                        End If
                    End If
                    ' With the corps bonus, asset 721 adds 1250 of item 20 and raises maxWater by
                    ' the same amount.
                    If aRCorpsBonus > 0 And (GR_Allowed >= 1 Or regCapAmount * (1 + bioDeviation) >= 3) Then
                        Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 721, False)
                        game.Data.LocObj(hed.locNr).items.list.AddWeight(20, 1250, 0, 0, 0, 0, 0, True, False, False)
                        hed.maxWater += 1250
                    End If
                End If
                If zoneTypeID = hed.locId Then


                    ' Worker demand that sets the size of the starting farm. It is 90 per zone per
                    ' biology level above 1, plus the workers above 200, plus the workerNeed left
                    ' by the asset chosen above. Example: bioDeviation 2, 2 zones, 350 workers and
                    ' workerNeed 200 give 180 + 150 + 200 = 530. At bioDeviation 0 the first term
                    ' is negative and can pull the total to 0 or below, which skips the farm.
                    workerDemand = (bioDeviation - 1) * regCapAmount
                    workerDemand *= 90
                    If hed.worker > 200 Then
                        workerDemand += hed.worker - 200
                    End If
                    workerDemand += workerNeed

                    If workerDemand > 0 Then
                        zoneValue = Helper_GetBestFarm("SE_Data", hed.zoneId, True, -1, -1, 4, , False)
                        If zoneValue.onmap = True Then
                            countTypeID = GetFarmingType(zoneValue.x, zoneValue.y)

                            ' Defaults before the tiers: size 1, asset 204 and one farm.
                            workerNeedID = 1
                            SFID = 204
                            rangeGroupID = 1

                            ' Tiers: below 100 is size 1, below 300 size 2, below 600 size 3,
                            ' below 800 size 2 on two farms, and anything higher size 3 on two
                            ' farms. The example total of 530 gives one size-3 farm.
                            If workerDemand < 100 Then
                                workerNeedID = 1
                            ElseIf workerDemand < 300 Then
                                workerNeedID = 2
                            ElseIf workerDemand < 600 Then
                                workerNeedID = 3
                            ElseIf workerDemand < 800 Then
                                workerNeedID = 2
                                rangeGroupID = 2
                            Else
                                workerNeedID = 3
                                rangeGroupID = 2
                            End If

                            ' The farming type of the chosen hex picks the asset family, and the
                            ' tier picks the size within it. A farming type other than 1, 2 or 3
                            ' keeps the default 204 for every tier.
                            If countTypeID = 1 Then
                                ' Example: farming type 3 with a demand of 530 gives size 3 and
                                ' asset 2033.
                                If workerNeedID = 1 Then
                                    SFID = 202
                                End If
                                If workerNeedID = 2 Then
                                    SFID = 2022
                                End If
                                If workerNeedID = 3 Then
                                    SFID = 2023
                                End If
                            ElseIf countTypeID = 2 Then

                                If workerNeedID = 1 Then
                                    SFID = 204
                                End If
                                If workerNeedID = 2 Then
                                    SFID = 2042
                                End If
                                If workerNeedID = 3 Then
                                    SFID = 2043
                                End If
                            ElseIf countTypeID = 3 Then

                                If workerNeedID = 1 Then
                                    SFID = 203
                                End If
                                If workerNeedID = 2 Then
                                    SFID = 2032
                                End If
                                If workerNeedID = 3 Then
                                    SFID = 2033
                                End If
                            End If

                            Helper_AddAsset(hed.zoneId, zoneValue.x, zoneValue.y, SFID, False)
                            ' The second farm takes the next best hex from a fresh search. If that
                            ' search finds nothing on the map, only one farm is built.
                            If rangeGroupID > 1 Then
                                zoneValue = Helper_GetBestFarm("SE_Data", hed.zoneId, True, -1, -1, 5, , False)
                                If zoneValue.onmap = True Then
                                    Helper_AddAsset(hed.zoneId, zoneValue.x, zoneValue.y, SFID, False)
                                End If
                            End If

                            ' An extra water asset, only for farming type 2 without GR and with an
                            ' average rain figure below 300.
                            If countTypeID = 2 And GR_Allowed < 1 And Location_Lakes < 300 Then
                                zoneValue = Helper_GetBestMine("SE_Data", "SE_Random", hed.zoneId, 5, -1, -1, 999, , True)
                                If zoneValue.onmap = True Then
                                    Helper_AddAsset(hed.zoneId, zoneValue.x, zoneValue.y, 241, False)
                                End If
                            End If
                        End If
                    End If
                End If


                If GR_Allowed = 2 Then
                    ' GR 2 and GR 1 are exclusive here, so a zone gets one of these two asset sets
                    ' or neither.
                    Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 402, False)
                    ' Row 103 in the aggregate list is removed, and 206 is added only when the
                    ' zone has no such row, so it is never added twice.
                    calcIndex = Val(game.Data.StringListObj(AggregateIndex).FindRow2(0, hed.zoneId, 1, 103))
                    If calcIndex > -1 Then
                        game.Data.StringListObj(AggregateIndex).RemoveRow(calcIndex)
                    End If


                    calcIndex = Val(game.Data.StringListObj(AggregateIndex).FindRow2(0, hed.zoneId, 1, 206))
                    If calcIndex = -1 Then
                        Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 206, False)
                    End If


                    libVar = game.Data.FindLibVar("scavenge", datalib)
                    scavengeValue = game.Data.MapObj(0).HexObj(game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y).GetHexLibVarValue(libVar)
                    ' Scavenge stock below 6000 is rerolled into 4000 plus a roll of up to 4000.
                    ' Higher values are kept.
                    If scavengeValue < 6000 Then
                        ' The reroll lands between 4000 and 8000.
                        scavengeValue = 4000 + DrawMod.RandyNumber.Next(0, 4000)
                    End If
                    game.Data.MapObj(0).HexObj(game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y).SetHexLibVarValue(libVar, scavengeValue)

                    ' All of these fixed assets are placed on the location's own hex.
                    Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 811, False)
                    Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 841, False)
                    Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 881, False)
                    Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 911, False)
                    Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 3242, False)
                    Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 363, False)
                    Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 371, False)

                    ' A second copy of asset 201 goes to regimes with more than one zone.
                    If regCapAmount > 1 Then
                        Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 201, False)
                    End If

                    ' Mine searches with 2, 3 and 5 each place at most one asset, on the hex the
                    ' search finds.
                    zoneValue = Helper_GetBestMine("SE_Data", "SE_Random", hed.zoneId, 2, -1, -1, 999, , True)
                    If zoneValue.onmap = True Then
                        Helper_AddAsset(hed.zoneId, zoneValue.x, zoneValue.y, 205, False)
                    End If
                    zoneValue = Helper_GetBestMine("SE_Data", "SE_Random", hed.zoneId, 3, -1, -1, 999, , True)
                    If zoneValue.onmap = True Then
                        Helper_AddAsset(hed.zoneId, zoneValue.x, zoneValue.y, 211, False)
                    End If
                    If Location_Lakes < 100 Then
                        zoneValue = Helper_GetBestMine("SE_Data", "SE_Random", hed.zoneId, 5, -1, -1, 999, , True)
                        If zoneValue.onmap = True Then
                            Helper_AddAsset(hed.zoneId, zoneValue.x, zoneValue.y, 241, False)
                        End If
                    End If
                    ' Starting service levels for GR 2. GR 1 below gets lower ones.
                    hed.culture = 10
                    hed.education = 15
                    hed.security = 15
                    hed.entertainment = 15
                    hed.health = 15
                    hed.qol = 15
                End If
                If GR_Allowed = 1 Then
                    ' Same pattern as GR 2 with a smaller set. It places 401, 881, 911 and 3241,
                    ' and has no 211 mine.
                    Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 401, False)
                    calcIndex = Val(game.Data.StringListObj(AggregateIndex).FindRow2(0, hed.zoneId, 1, 103))
                    If calcIndex > -1 Then
                        game.Data.StringListObj(AggregateIndex).RemoveRow(calcIndex)
                    End If

                    calcIndex = Val(game.Data.StringListObj(AggregateIndex).FindRow2(0, hed.zoneId, 1, 206))
                    If calcIndex = -1 Then
                        Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 206, False)
                    End If

                    libVar = game.Data.FindLibVar("scavenge", datalib)
                    scavengeValue = game.Data.MapObj(0).HexObj(game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y).GetHexLibVarValue(libVar)
                    If scavengeValue < 6000 Then
                        scavengeValue = 4000 + DrawMod.RandyNumber.Next(0, 4000)
                    End If
                    game.Data.MapObj(0).HexObj(game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y).SetHexLibVarValue(libVar, scavengeValue)

                    Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 881, False)
                    Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 911, False)
                    Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 3241, False)
                    If regCapAmount > 1 Then
                        Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 201, False)
                    End If

                    zoneValue = Helper_GetBestMine("SE_Data", "SE_Random", hed.zoneId, 2, -1, -1, 999, , True)
                    If zoneValue.onmap = True Then
                        Helper_AddAsset(hed.zoneId, zoneValue.x, zoneValue.y, 205, False)
                    End If
                    If Location_Lakes < 100 Then
                        zoneValue = Helper_GetBestMine("SE_Data", "SE_Random", hed.zoneId, 5, -1, -1, 999, , True)
                        If zoneValue.onmap = True Then
                            Helper_AddAsset(hed.zoneId, zoneValue.x, zoneValue.y, 241, False)
                        End If
                    End If
                    ' Lower service levels than GR 2. Entertainment and health start at 0.
                    hed.culture = 5
                    hed.education = 15
                    hed.security = 15
                    hed.entertainment = 0
                    hed.health = 0
                    hed.qol = 4

                End If

                ' Column 6 of 0 or below sets 100 for this regime. Otherwise, column 5 of 0 or
                ' below sets 0. Rows with both positive are left as they are.
                For i2 = 0 To game.Data.StringListObj(cultureIndex).Length
                    SFID = Val(game.Data.StringListObj(cultureIndex).Data(i2, 0))
                    warLevel2 = Val(game.Data.StringListObj(cultureIndex).Data(i2, 5))
                    warLevel3 = Val(game.Data.StringListObj(cultureIndex).Data(i2, 6))
                    If warLevel3 <= 0 Then
                        ' SetData2 addresses the row by the culture row ID in column 0 and the
                        ' regime ID in column 1.
                        game.Data.StringListObj(orgtypeIndex).SetData2(0, SFID, 1, hed.regid, 2, 100, True)
                    ElseIf warLevel2 <= 0 Then
                        game.Data.StringListObj(orgtypeIndex).SetData2(0, SFID, 1, hed.regid, 2, 0, True)
                    End If
                Next

                ' Free OOBs 300, 310 and 400 go to every regime that reaches the main setup. GR
                ' adds more below.
                Helper_AddFreeOob(300, hed.regid)
                Helper_AddFreeOob(310, hed.regid)
                Helper_AddFreeOob(400, hed.regid)

                ' A GR of 3 also passes this test and the other >= 2 tests, so it gets OOBs 340
                ' and 800 and the twelve full techs, but not the grants tested with = 2.
                If GR_Allowed >= 2 Then
                    Helper_AddFreeOob(340, hed.regid)
                    Helper_AddFreeOob(800, hed.regid)
                End If
                If GR_Allowed = 1 Then
                    Helper_AddFreeOob(330, hed.regid)
                End If

                If GR_Allowed >= 1 AndAlso Helper_AirEnabled() Then
                    Helper_AddFreeOob(1500, hed.regid)
                    Helper_AddFreeOob(1511, hed.regid)
                    Helper_AddFreeOob(1521, hed.regid)
                    Helper_AddFreeOob(1531, hed.regid)
                    Helper_AddFreeOob(1541, hed.regid)
                    Helper_AddFreeOob(1551, hed.regid)
                    Helper_AddFreeOob(1611, hed.regid)
                End If

                ' Twelve techs granted in full at GR 2 or more.
                If GR_Allowed >= 2 Then
                    Helper_AddFreeTech(hed.regid, 7, 100)
                    Helper_AddFreeTech(hed.regid, 308, 100)
                    Helper_AddFreeTech(hed.regid, 307, 100)
                    Helper_AddFreeTech(hed.regid, 102, 100)
                    Helper_AddFreeTech(hed.regid, 42, 100)
                    Helper_AddFreeTech(hed.regid, 47, 100)
                    Helper_AddFreeTech(hed.regid, 311, 100)
                    Helper_AddFreeTech(hed.regid, 312, 100)
                    Helper_AddFreeTech(hed.regid, 313, 100)
                    Helper_AddFreeTech(hed.regid, 8, 100)
                    Helper_AddFreeTech(hed.regid, 4, 100)
                    Helper_AddFreeTech(hed.regid, 24, 100)
                End If

                ' Nine techs granted in full at GR 1 or more, plus the conditional 126 and the air
                ' techs.
                If GR_Allowed >= 1 Then
                    Helper_AddFreeTech(hed.regid, 95, 100)
                    Helper_AddFreeTech(hed.regid, 302, 100)
                    Helper_AddFreeTech(hed.regid, 303, 100)
                    Helper_AddFreeTech(hed.regid, 30, 100)
                    Helper_AddFreeTech(hed.regid, 32, 100)
                    Helper_AddFreeTech(hed.regid, 43, 100)
                    Helper_AddFreeTech(hed.regid, 304, 100)
                    Helper_AddFreeTech(hed.regid, 21, 100)
                    Helper_AddFreeTech(hed.regid, 112, 100)
                    ' Tech 126 is granted only when the game's Designer value reads as 186 or
                    ' more.
                    If CInt(Val(game.Data.Designer)) >= 186 Then
                        Helper_AddFreeTech(hed.regid, 126, 100)
                    End If
                    If Helper_AirEnabled() = True Then
                        Helper_AddFreeTech(hed.regid, 350, 100)
                        ' Air techs at GR 2 or more. 365 and 366 are granted at 20 only.
                        If GR_Allowed >= 2 Then
                            Helper_AddFreeTech(hed.regid, 351, 100)
                            Helper_AddFreeTech(hed.regid, 352, 100)
                            Helper_AddFreeTech(hed.regid, 355, 100)
                            Helper_AddFreeTech(hed.regid, 356, 100)
                            Helper_AddFreeTech(hed.regid, 359, 100)
                            Helper_AddFreeTech(hed.regid, 365, 20)
                            Helper_AddFreeTech(hed.regid, 366, 20)
                        End If
                    End If
                End If

                If GR_Allowed >= 2 Then
                    ' Partial techs: 10 × GR_Allowed percent, so 20 at GR 2.
                    Helper_AddFreeTech(hed.regid, 54, 10 * GR_Allowed)
                    Helper_AddFreeTech(hed.regid, 116, 10 * GR_Allowed)
                    Helper_AddFreeTech(hed.regid, 75, 10 * GR_Allowed)
                End If
                ' Exactly GR 2, so a GR of 3 gets none of these partial techs.
                If GR_Allowed = 2 Then
                    Helper_AddFreeTech(hed.regid, 117, 10 * GR_Allowed)
                    Helper_AddFreeTech(hed.regid, 125, 10 * GR_Allowed)
                    Helper_AddFreeTech(hed.regid, 118, 10)
                    Helper_AddFreeTech(hed.regid, 119, 10)
                    Helper_AddFreeTech(hed.regid, 120, 10)
                    Helper_AddFreeTech(hed.regid, 121, 10)
                    Helper_AddFreeTech(hed.regid, 53, 10)
                    Helper_AddFreeTech(hed.regid, 62, 10)
                End If

                ' Lieutenant rows as pairs of (column 1, column 2) for this regime.
                game.Data.StringListObj(leutnantsIndex).AddRowWithData(hed.regid.ToString, 6.ToString, 4.ToString)
                game.Data.StringListObj(leutnantsIndex).AddRowWithData(hed.regid.ToString, 4.ToString, 3.ToString)
                game.Data.StringListObj(leutnantsIndex).AddRowWithData(hed.regid.ToString, 5.ToString, 3.ToString)
                game.Data.StringListObj(leutnantsIndex).AddRowWithData(hed.regid.ToString, 10.ToString, 2.ToString)
                game.Data.StringListObj(leutnantsIndex).AddRowWithData(hed.regid.ToString, 3.ToString, 2.ToString)
                game.Data.StringListObj(leutnantsIndex).AddRowWithData(hed.regid.ToString, 1.ToString, 1.ToString)
                ' confirmSalaries is set to 9999 for every regime here.
                game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, "confirmSalaries", 2, 9999, True)
                If game.Data.RegimeObj(hed.reg).AI = True Then
                    ' AI regimes score up to six needs from their culture group's row. Names of 0
                    ' or 1 characters are skipped. The first need gets the higher roll.
                    For i = 1 To 6
                        ' Column i of the culture group's row in the need list. Each non-empty
                        ' name is used directly as a regime key.
                        TempString2 = game.Data.StringListObj(needIndex).GetData(0, hed.regCultureGroup, i)

                        If TempString2.Length > 1 Then

                            ' The roll is 33 plus a draw between 10 and 25. The first need instead
                            ' gets 33 plus a draw between 25 and 35.
                            calcIndex = 33 + DrawMod.RandyNumber.Next(10, 25)
                            If i = 1 Then
                                calcIndex = 33 + DrawMod.RandyNumber.Next(25, 35)
                            End If
                            game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, TempString2, 2, calcIndex, True)
                        End If
                    Next
                End If

                ' The SHQ commander is linked both ways. Historical variable 61 holds the
                ' character, and character column 7 holds the SHQ's historical ID.
                UnitCounter = Helper_RollCharacter(hed.regCulture, hed.reg, datalib, 0, 1, "", -1, -1, 13, False, -1, -1, False, -1, False)
                game.Data.HistoricalUnitObj(UnitHis).SetHisVarValue(61, UnitCounter)

                ' Job 4 marks the SHQ commander. Column 34 gets 50 here, where other commanders
                ' and governors get 30.
                game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 6, 4, False)
                game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 34, 50, False)
                game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 7, game.Data.HistoricalUnitObj(UnitHis).ID, False)

                TempString2 = "Then became the commanding officer of the first SHQ."


                prestigeJobLevel = Val(game.Data.StringListObj(datalibIndex).GetData2(0, UnitCounter, 1, 18, 2))
                ' A stored prestige below 20 is replaced by 14 plus one six-sided roll.
                If prestigeJobLevel < 20 Then
                    prestigeJobLevel = 14 + Helper_RollDice(6, 1)
                End If
                game.Data.StringListObj(datalibIndex).SetData2(0, UnitCounter, 1, 18, 2, prestigeJobLevel, True)
                ' Every biography line in this method uses the same fixed 0, 1, 1 before its text.
                game.Data.StringListObj(oathIndex).AddRowWithData(UnitCounter.ToString, 0.ToString, 1.ToString, 1.ToString, TempString2)

                If game.Data.RegimeObj(hed.reg).AI = False Then

                    UnitCounter = Helper_RollCharacter(hed.regCulture, hed.reg, datalib, 50, 1, "", -1, -1, -1, False, -1, -1, False, -1, False)
                    ' Job 6 with a link of 0 in column 7.
                    game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 6, 6, False)
                    game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 7, 0, False)
                    TempString2 = "Worked his way in to the local militia and later became the advisor of the previous supreme leader of <REGIMENAME>."
                    game.Data.StringListObj(oathIndex).AddRowWithData(UnitCounter.ToString, 0.ToString, 1.ToString, 1.ToString, TempString2)

                    game.Data.StringListObj(decreeIndex).AddRowWithData(UnitCounter.ToString, "militiaMember", 2.ToString)
                    calcIndex = Val(game.Data.StringListObj(culturetypeIndex).GetData2(0, UnitCounter, 1, "militia", 2))
                    ' The militia leader's militia value is raised to at least 5. Higher values
                    ' stay.
                    If calcIndex < 5 Then
                        calcIndex = 5
                    End If
                    game.Data.StringListObj(culturetypeIndex).SetData2(0, UnitCounter, 1, "militia", 2, calcIndex, True)
                    ' The regime's militia key becomes 50, and militiaLeader points at the new
                    ' character's ID.
                    game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, "militia", 2, 50, True)
                    game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, "militiaLeader", 2, UnitCounter, True)
                    ExecHardcoded_GiveFeat(UnitCounter, 9001)
                End If

                If game.Data.RegimeObj(hed.reg).AI = False Then
                    UnitCounter = Helper_RollCharacter(hed.regCulture, hed.reg, datalib, 0, 0, "", -1, -1, -1, False, -1, -1, False, -1, False)
                    ' Job 8 keeps this secretary out of the faction leader search below, which
                    ' skips characters with job 8.
                    game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 6, 8, False)
                    game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 7, 0, False)
                    TempString2 = "Then became secretary for <REGIMENAME>."
                    game.Data.StringListObj(oathIndex).AddRowWithData(UnitCounter.ToString, 0.ToString, 1.ToString, 1.ToString, TempString2)

                End If

                If game.Data.RegimeObj(hed.reg).AI = False Then
                    ' Runs exactly once. The oath line after the loop uses the last character
                    ' rolled.
                    For i2 = 0 To 0

                        UnitCounter = Helper_RollCharacter(hed.regCulture, hed.reg, datalib, 0, 0, "", -1, -1, -1, False, -1, -1, False, -1, False)
                        ' Job 1 with a link of 0 in column 7.
                        game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 6, 1, False)
                        game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 7, 0, False)
                    Next
                    TempString2 = "Then accepted to accepted to work for <REGIMENAME>."
                    game.Data.StringListObj(oathIndex).AddRowWithData(UnitCounter.ToString, 0.ToString, 1.ToString, 1.ToString, TempString2)
                End If


                ' With IW allowed, every culture row except type 221 in column 10 becomes a free
                ' tech. Type 2 rows get 30 plus a roll, and the rest get 100.
                If IW_Allowed = 1 Then
                    For i = 0 To game.Data.StringListObj(cultureIndex).Length
                        SFID = Val(game.Data.StringListObj(cultureIndex).Data(i, 0))
                        techValue = Val(game.Data.StringListObj(cultureIndex).Data(i, 2))
                        modType = 100
                        techType = Val(game.Data.StringListObj(cultureIndex).Data(i, 10))
                        If techType <> 221 Then

                            If techValue = 2 Then
                                ' Type-2 rows get 30 plus a draw between 0 and 30.
                                modType = 30 + DrawMod.RandyNumber.Next(0, 30)
                            End If

                            Helper_AddFreeTech(hed.regid, SFID, modType)
                        End If
                    Next
                End If

                modelLevel = 0
                LocValue2 = Val(game.Data.StringListObj(hed.slotGameKeys).GetData(0, 1, 2))
                refValue = Val(game.Data.StringListObj(hed.slotGameKeys).GetData(0, 2, 2))

                newT = Helper_GetMinimumTemperature()
                modelLevel = 0
                ' Base model level from game keys 1 and 2 and the coldest temperature. If either
                ' key is 2 or above, or it is colder than -66, the level is 24. If either key is
                ' 1, the level is 23 when colder than -40 and 21 otherwise. With both keys at 0,
                ' below -40 gives 22, else 0.
                If LocValue2 >= 2 Or refValue >= 2 Or newT < -66 Then
                    modelLevel = 24
                ElseIf LocValue2 >= 1 Or refValue >= 1 Then
                    If newT < -40 Then
                        modelLevel = 23
                    Else : modelLevel = 21
                    End If
                Else : If newT < -40 Then
                        modelLevel = 22
                    End If
                End If

                ' AI regimes replace that level by govType and GR level. 30 or more gives 24, 25
                ' or 26 for GR 0, 1 or 2. 20 to 29 gives 24 or 25. 10 to 19 gives 24 or 25 only
                ' with GR, and otherwise keeps the base level.
                If game.Data.RegimeObj(hed.reg).AI = True Then
                    ' Example: an AI regime with govType 20 and GR 2 gets model level 25, whatever
                    ' the game keys and temperature gave.
                    If govType >= 30 Then
                        If GR_Allowed = 0 Then
                            modelLevel = 24
                        End If
                        If GR_Allowed = 1 Then
                            modelLevel = 25
                        End If
                        If GR_Allowed = 2 Then
                            modelLevel = 26
                        End If
                    ElseIf govType >= 20 Then
                        If GR_Allowed = 0 Then
                            modelLevel = 24
                        End If
                        If GR_Allowed = 1 Then
                            modelLevel = 25
                        End If
                        If GR_Allowed = 2 Then
                            modelLevel = 25
                        End If
                    Else
                        If govType >= 10 Then
                            If GR_Allowed = 2 Then
                                modelLevel = 25
                            End If
                            If GR_Allowed = 1 Then
                                modelLevel = 24
                            End If
                        End If
                    End If
                End If

                ' Model grants depend on ATK_Allowed. With 0 they follow GR level, and 1 gives the
                ' full ATK set. Other values grant no models here.
                If ATK_Allowed = 0 Then
                    If GR_Allowed < 1 Then
                        ' Models here go to hed.currentRegimeId. The once-per-game GR models went
                        ' to regime 0's ID.
                        Helper_AddFreeModel(1, hed.currentRegimeId, 11, modelLevel, 0, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(2, hed.currentRegimeId, 40, modelLevel, 0, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(11, hed.currentRegimeId, 241, 0, 0, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(41, hed.currentRegimeId, 40, 200, 242, 0, 0, 0, 0, 0)
                    End If

                    ' GR 2 set. The last three calls pass an extra number, as some GR calls above
                    ' do.
                    If GR_Allowed = 2 Then
                        Helper_AddFreeModel(1, hed.currentRegimeId, 13, modelLevel, 0, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(2, hed.currentRegimeId, 42, modelLevel, 0, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(11, hed.currentRegimeId, 241, 0, 0, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(41, hed.currentRegimeId, 42, 200, 242, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(21, hed.currentRegimeId, 93, modelLevel, 0, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(3, hed.currentRegimeId, 60, modelLevel, 0, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(22, hed.currentRegimeId, 85, modelLevel, 0, 0, 0, 0, 0, 0)

                        Helper_AddFreeModel(23, hed.currentRegimeId, 85, 202, 244, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(31, hed.currentRegimeId, 82, 201, 243, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(61, hed.currentRegimeId, 151, 201, 244, 0, 0, 0, 0, 0)
                    End If

                    ' Air models for GR 1 or more. GR 1 gets 101 and 102, GR 2 or more gets four,
                    ' and both get 132.
                    If GR_Allowed >= 1 AndAlso Helper_AirEnabled() Then

                        If GR_Allowed = 1 Then
                            Helper_AddFreeModel(101, hed.currentRegimeId, 281, 301, 403, 424, 502, 0, 0, 0)
                            Helper_AddFreeModel(102, hed.currentRegimeId, 282, 303, 404, 427, 502, 0, 0, 0)
                        ElseIf GR_Allowed >= 2 Then
                            Helper_AddFreeModel(101, hed.currentRegimeId, 281, 301, 403, 424, 502, 0, 0, 0)
                            Helper_AddFreeModel(102, hed.currentRegimeId, 282, 323, 404, 427, 502, 0, 0, 0)
                            Helper_AddFreeModel(103, hed.currentRegimeId, 284, 323, 404, 428, 502, 603, 0, 0)
                            Helper_AddFreeModel(111, hed.currentRegimeId, 286, 363, 427, 502, 0, 707, 0, 0)
                        End If

                        Helper_AddFreeModel(132, hed.currentRegimeId, 761, modelLevel, 0, 0, 0, 0, 0, 0)

                    End If

                    If GR_Allowed = 1 Then
                        Helper_AddFreeModel(1, hed.currentRegimeId, 13, modelLevel, 0, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(2, hed.currentRegimeId, 41, modelLevel, 0, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(11, hed.currentRegimeId, 241, 0, 0, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(41, hed.currentRegimeId, 41, 200, 242, 0, 0, 0, 0, 0)
                        If Helper_AirEnabled() = True Then
                            Helper_AddFreeModel(21, hed.currentRegimeId, 93, modelLevel, 0, 0, 0, 0, 0, 0)
                        End If

                        Helper_AddFreeModel(22, hed.currentRegimeId, 85, modelLevel, 0, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(31, hed.currentRegimeId, 82, 201, 241, 0, 0, 0, 0, 0)
                    End If

                    ' GR 3 set. It is reached only when the stored GR was 3 and no bonus lowered
                    ' it to 2.
                    If GR_Allowed = 3 Then
                        Helper_AddFreeModel(1, hed.currentRegimeId, 17, modelLevel, 0, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(2, hed.currentRegimeId, 46, modelLevel, 0, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(11, hed.currentRegimeId, 241, 0, 0, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(41, hed.currentRegimeId, 46, 200, 242, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(21, hed.currentRegimeId, 96, modelLevel, 0, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(3, hed.currentRegimeId, 63, modelLevel, 0, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(22, hed.currentRegimeId, 87, modelLevel, 0, 0, 0, 0, 0, 0)


                        Helper_AddFreeModel(31, hed.currentRegimeId, 101, 201, 241, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(61, hed.currentRegimeId, 152, 202, 241, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(32, hed.currentRegimeId, 102, 203, 242, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(33, hed.currentRegimeId, 103, 204, 243, 0, 0, 0, 0, 0)

                        Helper_AddFreeModel(12, hed.currentRegimeId, 42, 202, 241, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(62, hed.currentRegimeId, 161, 201, 243, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(51, hed.currentRegimeId, 146, 203, 243, 0, 0, 0, 0, 0)


                        Helper_AddFreeModel(91, hed.currentRegimeId, 232, 244, 0, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(92, hed.currentRegimeId, 234, 0, 0, 0, 0, 0, 0, 0)

                        Helper_AddFreeModel(63, hed.currentRegimeId, 181, 202, 243, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(64, hed.currentRegimeId, 191, 201, 0, 0, 0, 0, 0, 0)
                    End If


                ElseIf ATK_Allowed = 1 Then
                    ' The full ATK set. It is granted whatever the GR level.
                    Helper_AddFreeModel(71, hed.currentRegimeId, 17, 26, 0, 0, 0, 0, 0, 0)

                    Helper_AddFreeModel(1, hed.currentRegimeId, 17, modelLevel, 0, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(1, hed.currentRegimeId, 11, 30, 0, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(2, hed.currentRegimeId, 40, modelLevel, 0, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(3, hed.currentRegimeId, 60, modelLevel, 0, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(11, hed.currentRegimeId, 241, 0, 0, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(22, hed.currentRegimeId, 85, modelLevel, 0, 0, 0, 0, 0, 0)

                    Helper_AddFreeModel(31, hed.currentRegimeId, 83, 201, 241, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(12, hed.currentRegimeId, 43, 212, 242, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(21, hed.currentRegimeId, 93, modelLevel, 0, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(32, hed.currentRegimeId, 84, 221, 241, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(33, hed.currentRegimeId, 86, 221, 241, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(34, hed.currentRegimeId, 102, 212, 241, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(41, hed.currentRegimeId, 44, 211, 251, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(35, hed.currentRegimeId, 97, 212, 241, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(23, hed.currentRegimeId, 85, 201, 242, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(51, hed.currentRegimeId, 101, 212, 261, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(52, hed.currentRegimeId, 97, 224, 261, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(61, hed.currentRegimeId, 151, 201, 241, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(62, hed.currentRegimeId, 162, 201, 242, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(72, hed.currentRegimeId, 84, 201, 0, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(73, hed.currentRegimeId, 46, 201, 0, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(91, hed.currentRegimeId, 231, 243, 0, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(92, hed.currentRegimeId, 234, 0, 0, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(36, hed.currentRegimeId, 131, 214, 245, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(13, hed.currentRegimeId, 12, 25, 0, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(63, hed.currentRegimeId, 181, 213, 243, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(64, hed.currentRegimeId, 192, 207, 0, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(81, hed.currentRegimeId, 52, 212, 241, 0, 0, 0, 0, 0)
                    Helper_AddFreeModel(4, hed.currentRegimeId, 52, modelLevel, 0, 0, 0, 0, 0, 0)
                    ' Air part of the ATK set, with several variants of the same first argument.
                    If game.EventRelatedObj.Helper_AirEnabled() = True Then
                        Helper_AddFreeModel(101, hed.currentRegimeId, 281, 302, 404, 423, 502, 0, 0, 0)
                        Helper_AddFreeModel(101, hed.currentRegimeId, 281, 302, 404, 424, 502, 0, 0, 0)
                        Helper_AddFreeModel(101, hed.currentRegimeId, 281, 302, 404, 425, 502, 0, 0, 0)

                        Helper_AddFreeModel(102, hed.currentRegimeId, 286, 371, 401, 427, 502, 0, 707, 0)
                        Helper_AddFreeModel(102, hed.currentRegimeId, 282, 372, 404, 427, 502, 0, 705, 0)
                        Helper_AddFreeModel(102, hed.currentRegimeId, 282, 333, 404, 428, 502, 0, 0, 0)
                        Helper_AddFreeModel(102, hed.currentRegimeId, 282, 373, 404, 428, 502, 0, 0, 0)
                        Helper_AddFreeModel(132, hed.currentRegimeId, 761, modelLevel, 0, 0, 0, 0, 0, 0)

                        Helper_AddFreeModel(104, hed.currentRegimeId, 284, 842, 406, 429, 501, 621, 708, 0)
                        Helper_AddFreeModel(105, hed.currentRegimeId, 285, 843, 407, 431, 532, 0, 710, 0)
                        Helper_AddFreeModel(106, hed.currentRegimeId, 285, 904, 408, 433, 533, 0, 711, 0)
                        Helper_AddFreeModel(107, hed.currentRegimeId, 285, 906, 408, 433, 533, 0, 711, 0)
                        Helper_AddFreeModel(108, hed.currentRegimeId, 285, 1005, 408, 434, 534, 0, 712, 0)

                        Helper_AddFreeModel(111, hed.currentRegimeId, 281, 361, 424, 503, 0, 703, 0, 0)
                        Helper_AddFreeModel(112, hed.currentRegimeId, 283, 364, 424, 503, 0, 705, 0, 0)
                        Helper_AddFreeModel(113, hed.currentRegimeId, 283, 864, 424, 503, 0, 707, 0, 0)
                        Helper_AddFreeModel(121, hed.currentRegimeId, 282, 332, 427, 504, 632, 703, 0, 0)
                        Helper_AddFreeModel(122, hed.currentRegimeId, 282, 833, 427, 504, 635, 707, 0, 0)
                        Helper_AddFreeModel(123, hed.currentRegimeId, 285, 934, 427, 533, 622, 709, 0, 0)
                        Helper_AddFreeModel(133, hed.currentRegimeId, 771, modelLevel, 0, 0, 0, 0, 0, 0)
                        Helper_AddFreeModel(131, hed.currentRegimeId, 751, 201, 242, 0, 0, 0, 0, 0)
                    End If
                End If


                ' ExecDoubleKeyAdd adds to the regime's existing key values.
                ExecDoubleKeyAdd(game.Data.StringListObj(regtypeIndex).ID, hed.regid, "credits", 500.ToString, "")
                ExecDoubleKeyAdd(game.Data.StringListObj(regtypeIndex).ID, hed.regid, "word", 50.ToString, "")
                ExecDoubleKeyAdd(game.Data.StringListObj(regtypeIndex).ID, hed.regid, "war", 50.ToString, "")
                ' Because ExecDoubleKeyAdd adds, a regime that already held these keys ends above
                ' the listed amounts.
                ExecDoubleKeyAdd(game.Data.StringListObj(regtypeIndex).ID, hed.regid, "techLevel", 3.ToString, "")
                ExecDoubleKeyAdd(game.Data.StringListObj(regtypeIndex).ID, hed.regid, "cultureLevel", 2.ToString, "")
                ExecDoubleKeyAdd(game.Data.StringListObj(regtypeIndex).ID, hed.regid, "adminLevel", 1.ToString, "")


                ' Starting bp: 120 for GR 2, 80 for GR 1, 50 otherwise. A GR of 3 also gets 50.
                If GR_Allowed = 2 Then
                    ExecDoubleKeyAdd(game.Data.StringListObj(regtypeIndex).ID, hed.regid, "bp", 120.ToString, "")
                ElseIf GR_Allowed = 1 Then
                    ExecDoubleKeyAdd(game.Data.StringListObj(regtypeIndex).ID, hed.regid, "bp", 80.ToString, "")
                Else : ExecDoubleKeyAdd(game.Data.StringListObj(regtypeIndex).ID, hed.regid, "bp", 50.ToString, "")
                End If

                If game.EventRelatedObj.Helper_PolticsEnabled() = True Then
                    ' virtus starts at 900 and falls with overNationGovType: 850 at 10, 800 at 20,
                    ' 750 at 30 or more.
                    calcIndex = 900
                    If overNationGovType = 10 Then
                        calcIndex = 850
                    End If
                    If overNationGovType = 20 Then
                        calcIndex = 800
                    End If
                    If overNationGovType >= 30 Then
                        calcIndex = 750
                    End If
                    ExecDoubleKeyAdd(game.Data.StringListObj(regtypeIndex).ID, hed.regid, "virtus", calcIndex.ToString, "")
                    calcIndex = 0
                    ExecDoubleKeyAdd(game.Data.StringListObj(regtypeIndex).ID, hed.regid, "apparatchik", calcIndex.ToString, "")
                End If
                ' The next model evaluation is due 12 rounds from now.
                game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, "confirmModelEval", 2, game.Data.Round + 12, True)
                If game.Data.RegimeObj(hed.reg).AI = False Then
                    ' A new council ID is one above the highest ID in column 0 of the language
                    ' list, and 1 when the list is empty or the highest value is below 0. Later
                    ' councils in this call increment from there, so the IDs stay unique while no
                    ' other row is added between these steps.
                    calcIndex = game.Data.StringListObj(langIndex).GetHighestValue(0, False)
                    If calcIndex < 0 Then
                        calcIndex = 0
                    End If
                    calcIndex += 1
                    calcIndex2 = 100
                    ' With GR the supreme council starts at 40 in column 3 instead of 100.
                    If GR_Allowed > 0 Then
                        calcIndex2 = 40
                    End If
                    ' Supreme council row. Column 1 is 32 and column 2 the regime ID.
                    game.Data.StringListObj(langIndex).AddRowWithData(calcIndex.ToString, 32.ToString, hed.regid.ToString, calcIndex2.ToString, 0.ToString)
                    UnitCounter = Helper_RollCharacter(hed.regCulture, hed.reg, datalib, 0, 0, "", -1, -1, -1, False, -1, -1, False, -1, False)
                    game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 6, 5, False)
                    game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 7, calcIndex, False)
                    TempString2 = "Then became director of the Supreme Command Council."
                    game.Data.StringListObj(oathIndex).AddRowWithData(UnitCounter.ToString, 0.ToString, 1.ToString, 1.ToString, TempString2)

                    ' The supreme council starts with confirmBudget 0, where the councils added
                    ' below start with 1. orgCount becomes 1.
                    game.Data.StringListObj(orgpositionIndex).SetData2(0, calcIndex, 1, "confirmBudget", 2, 0, True)
                    game.Data.StringListObj(orgpositionIndex).SetData2(0, calcIndex, 1, "lastRound", 2, 1, True)
                    game.Data.StringListObj(orgpositionIndex).SetData2(0, calcIndex, 1, "confirmResearch", 2, 1, True)
                    game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, "orgCount", 2, 1, True)
                End If

                ' Level 1 adds four councils and level 2 adds four more. Each council gets a new
                ' ID, a director with job 5 pointing at that ID, and its own confirm flags.
                If argenantEngineering >= 1 AndAlso game.Data.RegimeObj(hed.reg).AI = False Then
                    ' The highest ID is read again here, so the new councils follow whatever row
                    ' is now highest, including the supreme council added above.
                    calcIndex = game.Data.StringListObj(langIndex).GetHighestValue(0, False)
                    If calcIndex < 0 Then
                        calcIndex = 0
                    End If
                    calcIndex += 1
                    ' Council types at level 1 are 1, 2, 13 and 30. Each gets its own director and
                    ' flags.
                    game.Data.StringListObj(langIndex).AddRowWithData(calcIndex.ToString, 1.ToString, hed.regid.ToString, 30.ToString, 0.ToString)
                    UnitCounter = Helper_RollCharacter(hed.regCulture, hed.reg, datalib, 0, 0, "", -1, -1, 12, False, -1, -1, False, -1, False)
                    game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 6, 5, False)
                    game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 7, calcIndex, False)
                    TempString2 = "Then became director of the Economic Council."
                    game.Data.StringListObj(oathIndex).AddRowWithData(UnitCounter.ToString, 0.ToString, 1.ToString, 1.ToString, TempString2)


                    game.Data.StringListObj(orgpositionIndex).SetData2(0, calcIndex, 1, "confirmBudget", 2, 1, True)
                    game.Data.StringListObj(orgpositionIndex).SetData2(0, calcIndex, 1, "lastRound", 2, 1, True)
                    game.Data.StringListObj(orgpositionIndex).SetData2(0, calcIndex, 1, "confirmResearch", 2, 1, True)

                    calcIndex += 1
                    game.Data.StringListObj(langIndex).AddRowWithData(calcIndex.ToString, 2.ToString, hed.regid.ToString, 30.ToString, 0.ToString)
                    UnitCounter = Helper_RollCharacter(hed.regCulture, hed.reg, datalib, 0, 0, "", -1, -1, 14, False, -1, -1, False, -1, False)
                    game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 6, 5, False)
                    game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 7, calcIndex, False)
                    TempString2 = "Then became director of the Military Research Council."
                    game.Data.StringListObj(oathIndex).AddRowWithData(UnitCounter.ToString, 0.ToString, 1.ToString, 1.ToString, TempString2)

                    game.Data.StringListObj(orgpositionIndex).SetData2(0, calcIndex, 1, "confirmBudget", 2, 1, True)
                    game.Data.StringListObj(orgpositionIndex).SetData2(0, calcIndex, 1, "lastRound", 2, 1, True)
                    game.Data.StringListObj(orgpositionIndex).SetData2(0, calcIndex, 1, "confirmResearch", 2, 1, True)


                    calcIndex += 1
                    game.Data.StringListObj(langIndex).AddRowWithData(calcIndex.ToString, 13.ToString, hed.regid.ToString, 30.ToString, 0.ToString)
                    UnitCounter = Helper_RollCharacter(hed.regCulture, hed.reg, datalib, 0, 0, "", -1, -1, 14, False, -1, -1, False, -1, False)
                    game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 6, 5, False)
                    game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 7, calcIndex, False)
                    TempString2 = "Then became director of the Model Design Council."
                    game.Data.StringListObj(oathIndex).AddRowWithData(UnitCounter.ToString, 0.ToString, 1.ToString, 1.ToString, TempString2)
                    ' The Model Design Council gets only lastRound, with no budget or research
                    ' flags.
                    game.Data.StringListObj(orgpositionIndex).SetData2(0, calcIndex, 1, "lastRound", 2, 1, True)

                    calcIndex += 1
                    game.Data.StringListObj(langIndex).AddRowWithData(calcIndex.ToString, 30.ToString, hed.regid.ToString, 30.ToString, 0.ToString)
                    UnitCounter = Helper_RollCharacter(hed.regCulture, hed.reg, datalib, 0, 0, "", -1, -1, 12, False, -1, -1, False, -1, False)
                    game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 6, 5, False)
                    game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 7, calcIndex, False)
                    TempString2 = "Then became director of the Foreign Affairs Council."
                    game.Data.StringListObj(oathIndex).AddRowWithData(UnitCounter.ToString, 0.ToString, 1.ToString, 1.ToString, TempString2)

                    ' orgCount is overwritten with 4 at this level and with 5 at level 2.
                    game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, "orgCount", 2, 4, True)
                    game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, "confirmBudget", 2, 1, True)
                    game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, "newOrgConfirm", 2, 1, True)
                    game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, "confirmModelEval", 2, 12, True)
                End If

                If argenantEngineering = 2 AndAlso game.Data.RegimeObj(hed.reg).AI = False Then
                    calcIndex = game.Data.StringListObj(langIndex).GetHighestValue(0, False)
                    If calcIndex < 0 Then
                        calcIndex = 0
                    End If
                    calcIndex += 1
                    game.Data.StringListObj(langIndex).AddRowWithData(calcIndex.ToString, 14.ToString, hed.regid.ToString, 30.ToString, 0.ToString)
                    UnitCounter = Helper_RollCharacter(hed.regCulture, hed.reg, datalib, 0, 0, "", -1, -1, 13, False, -1, -1, False, -1, False)
                    game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 6, 5, False)
                    game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 7, calcIndex, False)
                    TempString2 = "Then became director of the Staff Council."
                    game.Data.StringListObj(oathIndex).AddRowWithData(UnitCounter.ToString, 0.ToString, 1.ToString, 1.ToString, TempString2)

                    game.Data.StringListObj(orgpositionIndex).SetData2(0, calcIndex, 1, "lastRound", 2, 1, True)
                    ' Only the Staff Council gets confirmOob.
                    game.Data.StringListObj(orgpositionIndex).SetData2(0, calcIndex, 1, "confirmOob", 2, 1, True)


                    calcIndex += 1
                    game.Data.StringListObj(langIndex).AddRowWithData(calcIndex.ToString, 33.ToString, hed.regid.ToString, 30.ToString, 0.ToString)
                    UnitCounter = Helper_RollCharacter(hed.regCulture, hed.reg, datalib, 0, 0, "", -1, -1, 14, False, -1, -1, False, -1, False)
                    game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 6, 5, False)
                    game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 7, calcIndex, False)
                    TempString2 = "Then became director of the Applied Science Council."
                    game.Data.StringListObj(oathIndex).AddRowWithData(UnitCounter.ToString, 0.ToString, 1.ToString, 1.ToString, TempString2)

                    game.Data.StringListObj(orgpositionIndex).SetData2(0, calcIndex, 1, "lastRound", 2, 1, True)

                    calcIndex += 1
                    game.Data.StringListObj(langIndex).AddRowWithData(calcIndex.ToString, 18.ToString, hed.regid.ToString, 30.ToString, 0.ToString)
                    UnitCounter = Helper_RollCharacter(hed.regCulture, hed.reg, datalib, 0, 0, "", -1, -1, 2, False, -1, -1, False, -1, False)
                    game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 6, 5, False)
                    game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 7, calcIndex, False)
                    TempString2 = "Then became director of the Secret Service Council."
                    game.Data.StringListObj(oathIndex).AddRowWithData(UnitCounter.ToString, 0.ToString, 1.ToString, 1.ToString, TempString2)

                    game.Data.StringListObj(orgpositionIndex).SetData2(0, calcIndex, 1, "lastRound", 2, 1, True)


                    calcIndex += 1
                    game.Data.StringListObj(langIndex).AddRowWithData(calcIndex.ToString, 31.ToString, hed.regid.ToString, 30.ToString, 0.ToString)
                    UnitCounter = Helper_RollCharacter(hed.regCulture, hed.reg, datalib, 0, 0, "", -1, -1, 12, False, -1, -1, False, -1, False)
                    game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 6, 5, False)
                    game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 7, calcIndex, False)
                    TempString2 = "Then became director of the Interior Council."
                    game.Data.StringListObj(oathIndex).AddRowWithData(UnitCounter.ToString, 0.ToString, 1.ToString, 1.ToString, TempString2)

                    game.Data.StringListObj(orgpositionIndex).SetData2(0, calcIndex, 1, "lastRound", 2, 1, True)


                    game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, "orgCount", 2, 5, True)
                    game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, "confirmBudget", 2, 1, True)
                    game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, "newOrgConfirm", 2, 1, True)
                    game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, "confirmModelEval", 2, 12, True)
                End If
                ' Runs after all assets above are placed. It rebuilds the zone's asset
                ' presentation list, and the point sums below are read from that list.
                presentationIndex = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(datalib, 166, 0, 0))
                game.EventRelatedObj.ExecMakeAssetPresentation(datalib, 0, -1, hed.zoneId, "", False, False, False, False, False, False, False, Nothing, Nothing, False, False, False)

                pointSum = 0
                For b = 0 To game.Data.StringListObj(presentationIndex).Length
                    ' Only rows whose column 1 is "popPoints" count, and column 3 holds their
                    ' points. Example: 120 and 80 give 250, so a pop of 230 becomes 250.
                    If game.Data.StringListObj(presentationIndex).Data(b, 1) = "popPoints" Then
                        pointSum += CInt(Val(game.Data.StringListObj(presentationIndex).Data(b, 3)))
                    End If
                Next
                ' Population is raised to at least the summed popPoints plus 50. Workers are
                ' raised to at least the summed workerPoints. Neither is ever lowered here.
                pointSum += 50
                If pointSum > hed.pop Then : hed.pop = pointSum
                End If
                pointSum = 0
                For b = 0 To game.Data.StringListObj(presentationIndex).Length
                    ' Same sum for "workerPoints". Workers below the sum are raised to it.
                    If game.Data.StringListObj(presentationIndex).Data(b, 1) = "workerPoints" Then
                        pointSum += CInt(Val(game.Data.StringListObj(presentationIndex).Data(b, 3)))
                    End If
                Next
                If pointSum > hed.worker Then : hed.worker = pointSum
                End If
                ' AI regimes start with aiHawk and aiFear at 100.
                If game.Data.RegimeObj(hed.reg).AI = True Then
                    calcIndex = 100
                    game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, "aiHawk", 2, calcIndex, True)
                    calcIndex = 100
                    game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, "aiFear", 2, calcIndex, True)
                End If
                ' Relations with every other regime from index 1. Regime 0 is skipped, and so is
                ' this regime itself.
                For i = 1 To game.Data.RegimeCounter
                    If i <> hed.reg Then
                        If game.Data.RegimeObj(hed.reg).AI = True Then
                            calcIndex = DrawMod.RandyNumber.Next(40, 60)
                            ' aiIntention is drawn between 40 and 60. It is written only for AI
                            ' regimes, and only from this regime toward the other one.
                            game.Data.StringListObj(hed.slotRegReg).AddRowWithData(hed.regid.ToString, game.Data.RegimeObj(i).id.ToString, "aiIntention", calcIndex.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If

                        ' LocValue2 is reused as a roll between 0 and 100. A roll of 50 or below
                        ' picks the lower range of each pair.
                        LocValue2 = DrawMod.RandyNumber.Next(0, 100)

                        ' The starting relation is a random value, higher for govType 10 or below
                        ' than for larger govTypes. The same value is written in both directions,
                        ' so the pair starts symmetric.
                        If govType <= 10 Then

                            If LocValue2 <= 50 Then
                                ' govType 10 or below draws between 30 and 34 or between 35 and
                                ' 40. Larger govTypes draw between 20 and 30 or between 25 and 34.
                                LocValue = DrawMod.RandyNumber.Next(30, 34)
                            Else
                                LocValue = DrawMod.RandyNumber.Next(35, 40)
                            End If
                        Else
                            If LocValue2 <= 50 Then
                                LocValue = DrawMod.RandyNumber.Next(20, 30)
                            Else
                                LocValue = DrawMod.RandyNumber.Next(25, 34)
                            End If
                        End If

                        ' The trade, pact and diplomacy keys start at 0 for this direction only.
                        game.Data.StringListObj(hed.slotRegReg).AddRowWithData(hed.regid.ToString, game.Data.RegimeObj(i).id.ToString, "dipRel", 0.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        game.Data.StringListObj(hed.slotRegReg).AddRowWithData(hed.regid.ToString, game.Data.RegimeObj(i).id.ToString, "dipTrade", 0.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        game.Data.StringListObj(hed.slotRegReg).AddRowWithData(hed.regid.ToString, game.Data.RegimeObj(i).id.ToString, "dipPact", 0.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        game.Data.StringListObj(hed.slotRegReg).AddRowWithData(hed.regid.ToString, game.Data.RegimeObj(i).id.ToString, "dipRes", 0.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        game.Data.StringListObj(hed.slotRegReg).AddRowWithData(hed.regid.ToString, game.Data.RegimeObj(i).id.ToString, "relation", LocValue.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        game.Data.StringListObj(hed.slotRegReg).AddRowWithData(game.Data.RegimeObj(i).id.ToString, hed.regid.ToString, "relation", LocValue.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

                        calcIndex = Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData(0, game.Data.RegimeObj(i).id, 1))
                        ' For a human regime, a regime marked 2 in the regimes list has its
                        ' relation set to 0 on both sides.
                        If game.Data.RegimeObj(hed.reg).AI = False Then
                            ' Column 1 of the regimes list, read by the other regime's ID.
                            ' RegimeRel is indexed by regime number on both sides.
                            LocValue = Val(game.Data.StringListObj(hed.slotRegimes).GetData(0, game.Data.RegimeObj(i).id, 1))
                            If LocValue = 2 Then
                                game.Data.RegimeObj(i).RegimeRel(hed.reg) = 0
                                game.Data.RegimeObj(hed.reg).RegimeRel(i) = 0
                            End If
                        End If
                    End If
                Next

                ' A human regime gets two default factions. An AI regime gets one faction per
                ' override row of its culture group, each with a new character.
                If game.Data.RegimeObj(hed.reg).AI = False Then
                    Helper_AddFaction(hed.regid, "", -1)
                    Helper_AddFaction(hed.regid, "", -1)
                Else
                    For b = 0 To game.Data.StringListObj(overrideIndex).Length
                        LocValue = Val(game.Data.StringListObj(overrideIndex).Data(b, 0))
                        LocValue2 = Val(game.Data.StringListObj(overrideIndex).Data(b, 1))
                        If LocValue = hed.regCultureGroup Then
                            ' The faction setting from column 1 is passed to Helper_AddFaction. A
                            ' character rolled from SE_Data follows each faction, and its ID is
                            ' not kept here.
                            Helper_AddFaction(hed.regid, "", LocValue2)
                            Helper_RollCharacter(hed.regCulture, hed.reg, "SE_Data", 0, 0, "", -1, -1, -1, False, -1, -1, False, -1, False)
                        End If
                    Next
                End If

                ' For each faction of this regime, the leader is the character with the highest
                ' similarity score among this regime's characters. Only characters with no faction
                ' yet (column 13 below 1) and not job 8 are eligible.
                For b = 0 To game.Data.StringListObj(slotCultureLanguagesIndex).Length
                    LocValue3 = Val(game.Data.StringListObj(slotCultureLanguagesIndex).Data(b, 3))
                    If LocValue3 = hed.regid Then
                        LocValue = Val(game.Data.StringListObj(slotCultureLanguagesIndex).Data(b, 0))
                        CalcList = New SimpleList
                        For i = 0 To game.Data.StringListObj(characterIndex).Length
                            ' Column 5 is the regime ID, 6 the job and 13 the faction.
                            calcIndex = Val(game.Data.StringListObj(characterIndex).Data(i, 5))
                            calcIndex2 = Val(game.Data.StringListObj(characterIndex).Data(i, 6))
                            calcIndex3 = Val(game.Data.StringListObj(characterIndex).Data(i, 13))
                            If calcIndex = hed.regid And calcIndex3 < 1 And calcIndex2 <> 8 Then
                                charID = Val(game.Data.StringListObj(characterIndex).Data(i, 0))
                                ' The score is stored as the list weight, so sorting orders the
                                ' candidates by similarity.
                                calcIndex = Helper_GetSimilarityWithFaction(charID, LocValue)
                                CalcList.Add(charID, calcIndex, 0, 0, 0, 0, 0, True, False)
                            End If
                        Next
                        ' After ReverseSort, index 0 is taken as the leader and index 1 as the
                        ' member.
                        CalcList.ReverseSort()


                        ' newT starts at -1, so any prestige of 0 or more from the leader replaces
                        ' it.
                        newT = -1
                        ' Counter is -1 when no character qualifies. The faction then gets no
                        ' leader.
                        If CalcList.Counter > -1 Then
                            charID = CalcList.Id(0)
                            ' The leader's job from column 6 feeds Helper_Get_Job_Prestige.
                            calcIndex = Val(game.Data.StringListObj(characterIndex).GetData(0, charID, 6))

                            calcIndex2 = Helper_Get_Job_Prestige(calcIndex, charID, -1)
                            If calcIndex2 > newT Then : newT = calcIndex2
                            End If
                            ' Column 13 is written in this loop, so a character placed in one
                            ' faction is no longer eligible for the next one.
                            game.Data.StringListObj(characterIndex).SetData(0, charID, 13, LocValue, False)
                            ' Column 6 of the faction row records the leader's character ID.
                            game.Data.StringListObj(slotCultureLanguagesIndex).Data(b, 6) = charID.ToString
                            calcName = game.Data.StringListObj(slotCultureLanguagesIndex).Data(b, 4)

                            game.Data.StringListObj(oathIndex).AddRowWithData(charID.ToString, 0.ToString, 1.ToString, 1.ToString, "Became the leader of " & calcName & ".")
                        End If

                        ' Human regimes also get a second member. If that member's job prestige
                        ' beats the leader's, the member replaces the leader in column 6 of the
                        ' faction row. Both keep the faction in column 13.
                        If CalcList.Counter > 0 And game.Data.RegimeObj(hed.reg).AI = False Then

                            charID = CalcList.Id(1)
                            calcIndex = Val(game.Data.StringListObj(characterIndex).GetData(0, charID, 6))

                            calcIndex2 = Helper_Get_Job_Prestige(calcIndex, charID, -1)
                            ' Only a strictly higher prestige swaps the member in as leader. On a
                            ' tie the first-ranked character stays.
                            If calcIndex2 > newT Then : newT = calcIndex2
                                game.Data.StringListObj(slotCultureLanguagesIndex).Data(b, 6) = charID.ToString
                            End If

                            game.Data.StringListObj(characterIndex).SetData(0, charID, 13, LocValue, False)
                            calcName = game.Data.StringListObj(slotCultureLanguagesIndex).Data(b, 4)

                            game.Data.StringListObj(oathIndex).AddRowWithData(charID.ToString, 0.ToString, 1.ToString, 1.ToString, "Became member of " & calcName & ".")

                        End If
                    End If
                Next

                ' Every key in the regime list is set on this regime. If column 5 of the matching
                ' weapon upgrade row, looked up in lower case, is below 1, the key is raised to at
                ' least 33. Otherwise it is forced to 0, whatever it held.
                For b = 0 To game.Data.StringListObj(regimeIndex).Length
                    TempString2 = game.Data.StringListObj(regimeIndex).Data(b, 0)
                    calcIndex = Val(game.Data.StringListObj(regtypeIndex).GetData2(0, hed.regid, 1, TempString2, 2))
                    ' The key is matched in lower case against the weapon upgrade list, and only
                    ' its column 5 is read.
                    calcIndex2 = Val(game.Data.StringListObj(weaponupgradeIndex).GetData(0, TempString2.ToLower, 5))
                    If calcIndex2 < 1 Then
                        If calcIndex < 33 Then
                            game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, TempString2, 2, 33, True)
                        End If
                    Else
                        game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, TempString2, 2, 0, True)
                    End If
                Next

            End If

            ' newT is reused here as a location index. Every zone of the regime takes the HQ of
            ' the location recorded in column 12, so later zones link to the SHQ placed for the
            ' first one.
            newT = game.HandyFunctionsObj.GetLocationByID(zoneTypeID)
            ' The HQ is taken from the start location's record, so the SHQ created in the main
            ' setup must already exist when later zones run.
            shqUnit = game.Data.LocObj(newT).HQ
            game.Data.LocObj(hed.locNr).HQ = shqUnit
            ' Carrier assets are built only if this regime already owns a model in unitlib
            ' category 101 to 129 with an SF type in column 5.
            OtherCarrierResourcesPresent = 0
            If Helper_AirEnabled() = True Then
                For b = 0 To game.Data.StringListObj(unitlib).Length
                    If CInt(Val(game.Data.StringListObj(unitlib).Data(b, 2))) = hed.regid Then
                        If CInt(Val(game.Data.StringListObj(unitlib).Data(b, 1))) >= 101 Then
                            If CInt(Val(game.Data.StringListObj(unitlib).Data(b, 1))) <= 129 Then
                                If CInt(Val(game.Data.StringListObj(unitlib).Data(b, 5))) > 0 Then
                                    ' One matching row is enough, and the flag stays 1 for the
                                    ' rest of the loop.
                                    OtherCarrierResourcesPresent = 1
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            ' The carrier asset size follows GR level on the first location, and other locations
            ' get 551.
            If Helper_AirEnabled() = True And GR_Allowed >= 1 Then
                If OtherCarrierResourcesPresent > 0 Then
                    If hed.locId = zoneTypeID Then
                        If GR_Allowed >= 2 Then
                            ' At the start location GR 2 or more gets 553 and GR 1 gets 552.
                            Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 553, False)
                        Else
                            Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 552, False)
                        End If
                    Else
                        Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 551, False)
                    End If
                End If
            End If
            ' Reset before the count, so only units present at this point add to it.
            ownPowerPoints = 0


            ' Counts the power points of this regime's non-predefined units whose historical
            ' variable 11 is below 1. The fleet tests below use this total.
            For temporder = 0 To game.Data.UnitCounter
                ' Only units of this regime whose PreDef is -1 are counted.
                If game.Data.UnitObj(temporder).Regime = hed.reg And game.Data.UnitObj(temporder).PreDef = -1 Then
                    hisIndex = game.Data.UnitObj(temporder).Historical
                    calcIndex = game.Data.HistoricalUnitObj(hisIndex).GiveHisVarValue(11)
                    If calcIndex < 1 Then
                        ownPowerPoints += game.HandyFunctionsObj.GetPowerPtsAbsolute(temporder, False, True)
                    End If
                End If
            Next
            ' FleetNeedWorkerID is an offset added to the OOB numbers raised below. 0 picks the
            ' smallest variant, 2 the middle and 4 the largest. The smaller variants are chosen
            ' when the regime's population is large compared with its expected strength.
            FleetNeedWorkerID = 2
            FleetNeedBool = False
            ' First test with 400 per zone per biology level above 1. Example: 2 zones at
            ' bioDeviation 2 give 800, and a population total above 6400 selects offset 0. At
            ' bioDeviation 1 the product is 0, so any population above 0 selects offset 0 here.
            workerBonus = regCapAmount * (bioDeviation - 1) * 400
            If workerBonus * 8 < zoneTotalPop Then
                FleetNeedBool = True
                FleetNeedWorkerID = 0
            ElseIf workerBonus * 3 < zoneTotalPop And ((ownPowerPoints + 400) * 8 < zoneTotalPop) Then
                FleetNeedBool = True
                FleetNeedWorkerID = 0
            End If
            ' Second test with 150 per zone per level. It runs only when the first test did not
            ' match and gives offset 2. Example: 2 zones at bioDeviation 2 give 300, so a
            ' population total above 2400 selects it.
            workerBonus = regCapAmount * (bioDeviation - 1) * 150
            If FleetNeedBool = False Then
                If workerBonus * 8 < zoneTotalPop Then
                    FleetNeedBool = True
                    FleetNeedWorkerID = 2
                ElseIf workerBonus * 3 < zoneTotalPop And ((ownPowerPoints + 150) * 8 < zoneTotalPop) Then
                    FleetNeedBool = True
                    FleetNeedWorkerID = 2
                End If
            End If
            ' Fallback when neither test matched: the largest variant.
            If FleetNeedBool = False Then
                FleetNeedBool = True
                FleetNeedWorkerID = 4
            End If

            ' With more than one human player every regime gets the largest variant, whatever the
            ' population tests returned.
            If game.HandyFunctionsObj.GetHumanPlayers() > 1 Then
                FleetNeedWorkerID = 4
            End If

            ' OOB sets by GR level and biology level. Levels below 2 raise nothing here. The first
            ' location gets the larger set, and other zones get a 300-series OOB plus random
            ' extras.
            If GR_Allowed = 0 Then
                If bioDeviation = 2 Then
                    If hed.locId = zoneTypeID Then
                        ' Example: offset 4 raises 314 at the start location and 304 in other
                        ' zones.
                        Helper_RaiseOOB(310 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                    Else
                        Helper_RaiseOOB(300 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                    End If
                End If

                If bioDeviation = 3 Then
                    If hed.locId = zoneTypeID Then
                        Helper_RaiseOOB(310 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        If aRCorpsBonus > 0 Then
                            Helper_RaiseOOB(300 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Else
                            Helper_RaiseOOB(400 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        End If
                    Else
                        Helper_RaiseOOB(300 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        ' Other zones at bioDeviation 3 get a second 300-series OOB, which is 300
                        ' or 310 plus the offset depending on the roll.
                        If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                            Helper_RaiseOOB(300 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Else
                            Helper_RaiseOOB(310 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        End If
                    End If
                End If
            End If

            If GR_Allowed = 2 Then
                If bioDeviation = 2 Then
                    If hed.locId = zoneTypeID Then
                        ' Halving the offset maps 0, 2 and 4 to 0, 1 and 2, because these OOB
                        ' numbers step by 1 where the 300-series steps by 2.
                        Helper_RaiseOOB(130 + CInt(FleetNeedWorkerID / 2), hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Helper_RaiseOOB(340 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                    Else
                        Helper_RaiseOOB(300 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                    End If
                End If

                If bioDeviation = 3 Then
                    If hed.locId = zoneTypeID Then
                        Helper_RaiseOOB(130 + CInt(FleetNeedWorkerID / 2), hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Helper_RaiseOOB(130 + CInt(FleetNeedWorkerID / 2), hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Helper_RaiseOOB(340 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        ' 800 plus the offset is raised only at bioDeviation 3 on the start
                        ' location.
                        Helper_RaiseOOB(800 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                    Else
                        Helper_RaiseOOB(300 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        ' One in three rolls gives 340. Of the rest, about half give 330 and half
                        ' 310, each plus the offset.
                        If DrawMod.RandyNumber.Next(0, 100) < 33 Then
                            Helper_RaiseOOB(340 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Else
                            If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                                Helper_RaiseOOB(330 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                            Else

                                Helper_RaiseOOB(310 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                            End If
                        End If
                    End If
                End If
            End If

            ' The air OOBs need air enabled, biology level 2 or higher and an existing carrier
            ' model. 1613 is raised in every zone, and the others only on the first location.
            If Helper_AirEnabled() = True And bioDeviation >= 2 And OtherCarrierResourcesPresent > 0 Then
                If hed.locId = zoneTypeID Then
                    If GR_Allowed >= 1 Then
                        ' At the start location, 1502 needs GR 1 or more, 1513 needs GR 2 or more,
                        ' and 1533 also needs bioDeviation 3.
                        Helper_RaiseOOB(1502, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, False, Nothing, Nothing, Nothing, 100, 5, 0)
                    End If
                    If GR_Allowed >= 2 Then
                        Helper_RaiseOOB(1513, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, False, Nothing, Nothing, Nothing, 100, 5, 0)
                        If bioDeviation >= 3 Then
                            Helper_RaiseOOB(1533, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, False, Nothing, Nothing, Nothing, 100, 5, 0)
                        End If
                    End If
                End If
                If GR_Allowed >= 1 Then
                    Helper_RaiseOOB(1613, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, False, Nothing, Nothing, Nothing, 100, 5, 0)
                End If
            End If

            If GR_Allowed = 1 Then
                If bioDeviation = 2 Then
                    If hed.locId = zoneTypeID Then
                        ' Example: offset 2 raises 41 and then 312.
                        Helper_RaiseOOB(40 + CInt(FleetNeedWorkerID / 2), hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Helper_RaiseOOB(310 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                    Else
                        Helper_RaiseOOB(300 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                    End If
                End If

                If bioDeviation = 3 Then
                    If hed.locId = zoneTypeID Then
                        Helper_RaiseOOB(40 + CInt(FleetNeedWorkerID / 2), hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Helper_RaiseOOB(40 + CInt(FleetNeedWorkerID / 2), hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Helper_RaiseOOB(310 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Helper_RaiseOOB(300 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                    Else
                        Helper_RaiseOOB(300 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        If DrawMod.RandyNumber.Next(0, 100) < 33 Then
                            Helper_RaiseOOB(310 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Else
                            If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                                Helper_RaiseOOB(300 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                            Else
                                Helper_RaiseOOB(310 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                            End If
                        End If
                    End If
                End If
            End If

            If GR_Allowed = 3 Then
                If bioDeviation = 2 Then
                    If hed.locId = zoneTypeID Then
                        ' GR 3 at bioDeviation 2 raises six OOBs at the start location. Two of
                        ' them, 1232 and 340 plus the offset, are not halved.
                        Helper_RaiseOOB(110 + CInt(FleetNeedWorkerID / 2), hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Helper_RaiseOOB(140 + CInt(FleetNeedWorkerID / 2), hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Helper_RaiseOOB(340 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Helper_RaiseOOB(190 + CInt(FleetNeedWorkerID / 2), hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Helper_RaiseOOB(1232, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Helper_RaiseOOB(1240 + CInt(FleetNeedWorkerID / 2), hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                    Else
                        Helper_RaiseOOB(300 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                    End If
                End If

                If bioDeviation = 3 Then
                    If hed.locId = zoneTypeID Then
                        Helper_RaiseOOB(110 + CInt(FleetNeedWorkerID / 2), hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Helper_RaiseOOB(340 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Helper_RaiseOOB(850 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Helper_RaiseOOB(190 + CInt(FleetNeedWorkerID / 2), hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Helper_RaiseOOB(1232, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Helper_RaiseOOB(1240 + CInt(FleetNeedWorkerID / 2), hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Helper_RaiseOOB(1240 + CInt(FleetNeedWorkerID / 2), hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                    Else
                        ' Other zones at GR 3 and bioDeviation 3 get a 110-series OOB, then 130 or
                        ' 140 by roll, then 300, then one more chosen as in the GR 2 case.
                        Helper_RaiseOOB(110 + CInt(FleetNeedWorkerID / 2), hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                            Helper_RaiseOOB(130 + CInt(FleetNeedWorkerID / 2), hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Else
                            Helper_RaiseOOB(140 + CInt(FleetNeedWorkerID / 2), hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        End If
                        Helper_RaiseOOB(300 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        If DrawMod.RandyNumber.Next(0, 100) < 33 Then
                            Helper_RaiseOOB(340 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                        Else
                            If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                                Helper_RaiseOOB(330 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                            Else
                                Helper_RaiseOOB(310 + FleetNeedWorkerID, hed.regid, hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, True, -1, -1, hed.reg, True, Nothing, Nothing, Nothing, 100, 5, 0)
                            End If
                        End If
                    End If
                End If
            End If

            ' Extra food of 5 per land power point, counted after all OOBs above were raised.
            If bioDeviation > 0 Then
                If hed.locId = zoneTypeID Then
                    ' Only hed.food grows. Example: 120 land power points add 600, and no item 7
                    ' stock is added for it.
                    calcIndex = game.HandyFunctionsObj.GetPowerPtsAbsoluteLandForRegime(hed.currentRegimeNr)


                    hed.food += 5 * calcIndex
                End If
            End If
            ' Debug only. Spawns one unit for each unitlib row keyed to regime 0's ID, which are
            ' the GR models granted once above. Each unit is built from the regime's battlegroup
            ' template.
            If ATK_Allowed = 1 And Helper_IsDebug() And (hed.locId = zoneTypeID) And hed.regtype = 1 And factionCount > 0 Then
                For b = 0 To game.Data.StringListObj(unitlib).Length
                    charID = Val(game.Data.StringListObj(unitlib).Data(b, 2))
                    If charID = factionCount Then
                        ' GetRegimeByID turns this regime's ID into its number, and
                        ' GetBattlegroupTemplate reads the template for that number.
                        leutnantssID = game.HandyFunctionsObj.GetRegimeByID(hed.regid)
                        minerals = game.HandyFunctionsObj.GetBattlegroupTemplate(leutnantssID)
                        newT = Val(game.Data.StringListObj(unitlib).Data(b, 5))

                        ' The new unit is taken as the last unit (UnitCounter). leutnantssID
                        ' changes from a regime number to that unit number here.
                        game.ProcessingObj.AddNewUnitBasedOnHistorical(game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 0, leutnantssID, minerals, -1, -1, True, False, False)
                        leutnantssID = game.Data.UnitCounter
                        UnitHis = game.Data.UnitObj(leutnantssID).Historical
                        game.Data.HistoricalUnitObj(UnitHis).SmallGfx = 68
                        game.Data.HistoricalUnitObj(UnitHis).SetHisVarValue(71, 50)
                        game.Data.HistoricalUnitObj(UnitHis).SetHisVarValue(72, 10)
                        game.Data.UnitObj(leutnantssID).HQ = game.Data.LocObj(hed.locNr).HQ
                        calcIndex = 1
                        SFTypeID = game.HandyFunctionsObj.GetSFTypeByID(newT)
                        ' governmentType was set in the main setup. That setup always ran when
                        ' this block runs, because both require the start location.
                        calcIndex2 = Helper_GetPeople(governmentType, PeopleType.Regular, True, SFTypeID)
                        calcIndex3 = 10
                        calcIndex4 = 100
                        calcIndex5 = 50
                        calcIndex6 = 100
                        calcIndex7 = 0
                        calcIndex8 = 0

                        ' One subformation of the model's type, then the supplies computed for
                        ' that single subformation. Entries of weight 0 or below are dropped
                        ' first.
                        game.HandyFunctionsObj.AddTroops3(leutnantssID, SFTypeID, calcIndex2, calcIndex, calcIndex3, calcIndex4, 0, calcIndex5, calcIndex6, 0, calcIndex7, calcIndex8, -1, 0, 100)
                        supplyList = New SimpleList
                        supplyList.Add(SFTypeID, calcIndex, 0, 0, 0, 0, 0, True, False)
                        itemlist = Helper_SupplyItemList_ForSFTypeList(supplyList)
                        itemlist.removeWeight0orLower()
                        game.Data.UnitObj(game.Data.UnitCounter).items.list.AddWeight(itemlist)
                        game.Data.UnitObj(game.Data.UnitCounter).Name = game.Data.SFTypeObj(SFTypeID).Name

                    End If
                Next
            End If
            ' Every non-predefined HQ of this regime with a historical ID and type below 8 gets a
            ' commander, unless a character with job 3 already points at that ID.
            For i = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(i).Regime = hed.reg And game.Data.UnitObj(i).IsHQ = True And game.Data.UnitObj(i).PreDef = -1 Then
                    hisIndex = game.Data.UnitObj(i).Historical
                    calcIndex = game.Data.HistoricalUnitObj(hisIndex).ID
                    If calcIndex > 0 And game.Data.HistoricalUnitObj(hisIndex).Type < tHistUnitType.SHQ Then

                        ' GetData2 finds a row with job 3 in column 6 and this historical ID in
                        ' column 7, and reads its ID from column 0. A value below 1 means no
                        ' commander is linked yet.
                        calcIndex2 = Val(game.Data.StringListObj(characterIndex).GetData2(6, 3, 7, calcIndex, 0))
                        If calcIndex2 < 1 Then

                            ' 20 percent of these commanders are rolled with variant 2, the rest
                            ' with variant 1.
                            If DrawMod.RandyNumber.Next(0, 100) < 20 Then
                                UnitCounter = Helper_RollCharacter(hed.regCulture, hed.reg, datalib, 0, 2, "", -1, -1, 13, False, -1, -1, False, -1, False)
                            Else
                                UnitCounter = Helper_RollCharacter(hed.regCulture, hed.reg, datalib, 0, 1, "", -1, -1, 13, False, -1, -1, False, -1, False)
                            End If
                            game.Data.HistoricalUnitObj(hisIndex).SetHisVarValue(61, UnitCounter)
                            ' Job 3 marks a unit commander. Column 34 gets 30, and column 7 links
                            ' the character back to the unit's historical ID.
                            game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 6, 3, False)

                            game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 34, 30, False)
                            game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 7, calcIndex, False)
                            TempString2 = "Then became the commanding officer of the " & game.Data.UnitObj(i).Name & "."
                            game.Data.StringListObj(oathIndex).AddRowWithData(UnitCounter.ToString, 0.ToString, 1.ToString, 1.ToString, TempString2)

                        End If
                    End If
                End If
            Next

            ' Zone data values for the started zone. levelAsk is set to match column 1.
            zoneDataIndex = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(datalib, 289, 0, 0))
            ' Columns 1, 2, 7 and 3 of the zone data list get 6, 5, 5 and 15.
            game.Data.StringListObj(zoneDataIndex).SetData(0, hed.zoneId, 1, 6, True)
            game.Data.StringListObj(zoneDataIndex).SetData(0, hed.zoneId, 2, 5, True)
            game.Data.StringListObj(hed.slotZoneKeys).SetData2(0, hed.zoneId, 1, "levelAsk", 2, 6, False)
            game.Data.StringListObj(zoneDataIndex).SetData(0, hed.zoneId, 7, 5, True)
            game.Data.StringListObj(zoneDataIndex).SetData(0, hed.zoneId, 3, 15, True)
            cultureTypeID = 1

            ' City tier from pop + worker. Thresholds are 250, 500, 1000, 2000, 3250 and 5500 for
            ' tiers 2 to 7, and tier 1 below 250. Example: 1200 gives tier 4.
            If (hed.pop + hed.worker) >= 5500 Then
                cultureTypeID = 7
            ElseIf (hed.pop + hed.worker) >= 3250 Then
                cultureTypeID = 6
            ElseIf (hed.pop + hed.worker) >= 2000 Then
                cultureTypeID = 5
            ElseIf (hed.pop + hed.worker) >= 1000 Then
                cultureTypeID = 4
            ElseIf (hed.pop + hed.worker) >= 500 Then
                cultureTypeID = 3
            ElseIf (hed.pop + hed.worker) >= 250 Then
                cultureTypeID = 2
            End If
            ' Example: pop 900 and 300 workers give 1200, so the city key becomes 4.
            game.Data.StringListObj(hed.slotZoneKeys).SetData2(0, hed.zoneId, 1, "city", 2, cultureTypeID, True)

            ' Each started zone gets a governor, job 10, linked to the zone ID.
            UnitCounter = Helper_RollCharacter(hed.regCulture, hed.reg, datalib, 0, 0, "", -1, -1, 12, False, -1, -1, False, -1, False)
            ' Job 10 marks the governor. Column 7 holds the zone ID and column 34 gets 30.
            game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 6, 10, False)

            game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 7, hed.zoneId, False)
            game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 34, 30, False)
            TempString2 = "Then became governor of " & hed.zoneName & "."
            game.Data.StringListObj(oathIndex).AddRowWithData(UnitCounter.ToString, 0.ToString, 1.ToString, 1.ToString, TempString2)

            ' Human regimes below govType 5 get one pair of units 15 and 16. AI regimes get one
            ' pair at govType 10 and a second pair from 20.
            If govType < 5 Then
                ' govType 5 to 9 places no units for either kind of regime. An AI regime at
                ' govType 30 gets two pairs, from the >= 10 and >= 20 tests.
                If game.Data.RegimeObj(hed.reg).AI = False Then
                    game.EventRelatedObj.Helper_PlaceUnit(hed.zoneId, hed.regid, 15, hed.regCulture, 1, -1, -1, "")
                    game.EventRelatedObj.Helper_PlaceUnit(hed.zoneId, hed.regid, 16, hed.regCulture, 1, -1, -1, "")
                End If
            End If
            If govType >= 10 Then
                If game.Data.RegimeObj(hed.reg).AI = True And hed.regtype = 1 Then
                    game.EventRelatedObj.Helper_PlaceUnit(hed.zoneId, hed.regid, 15, hed.regCulture, 1, -1, -1, "")
                    game.EventRelatedObj.Helper_PlaceUnit(hed.zoneId, hed.regid, 16, hed.regCulture, 1, -1, -1, "")
                End If
            End If
            If govType >= 20 Then
                If game.Data.RegimeObj(hed.reg).AI = True And hed.regtype = 1 Then
                    game.EventRelatedObj.Helper_PlaceUnit(hed.zoneId, hed.regid, 15, hed.regCulture, 1, -1, -1, "")
                    game.EventRelatedObj.Helper_PlaceUnit(hed.zoneId, hed.regid, 16, hed.regCulture, 1, -1, -1, "")
                End If
            End If
            ' Catch-up militia for AI regimes above index 2. The size depends on how far this
            ' regime's population falls short of regime index 2's population.
            If govType >= 0 AndAlso game.Data.RegimeObj(hed.reg).AI = True AndAlso hed.reg > 2 Then

                ' leutnantssID is reused here for the ID of regime index 2.
                leutnantssID = game.Data.RegimeObj(2).id
                calcIndex = 0
                calcIndex3 = 0
                ' Sums only the "pop" key of every zone, not workers, for both regimes in one pass
                ' over the zone list.
                For b = 0 To game.Data.StringListObj(hed.slotZones).Length
                    zoneID = Val(game.Data.StringListObj(hed.slotZones).Data(b, 0))
                    zoneOwnerID = Val(game.Data.StringListObj(hed.slotZones).Data(b, 8))
                    calcIndex4 = Val(game.Data.StringListObj(hed.slotZoneKeys).GetData2(0, zoneID, 1, "pop", 2))
                    If zoneOwnerID = leutnantssID Then
                        calcIndex3 += calcIndex4
                    End If
                    If zoneOwnerID = hed.regid Then
                        calcIndex += calcIndex4
                    End If
                Next
                ' A negative gap, where this regime is larger, counts as no gap.
                calcIndex2 = calcIndex3 - calcIndex
                If calcIndex2 < 0 Then : calcIndex2 = 0
                End If
                ' One step per 25 population of gap, plus one for any gap at all. Example: regime
                ' 2 holds 300 and this regime 120, so the gap is 180 and floor(180 / 25) + 1 = 8
                ' steps. A gap of 0 gives 0 steps.
                calcIndex3 = CInt(Math.Floor(calcIndex2 / 25)) + 1
                If calcIndex2 = 0 Then : calcIndex3 = 0
                End If
                ' govType 30 and 20 add 6 and 3 steps even when the gap is 0, then cap at 12 and
                ' 9. govType 10 caps at 6, and any other govType caps at 3. Example: 8 steps at
                ' govType 10 become 6.
                If govType = 30 Then
                    calcIndex3 += 6
                    If calcIndex3 > 12 Then : calcIndex3 = 12
                    End If
                ElseIf govType = 20 Then
                    calcIndex3 += 3
                    If calcIndex3 > 9 Then : calcIndex3 = 9
                    End If
                ElseIf govType = 10 Then
                    If calcIndex3 > 6 Then : calcIndex3 = 6
                    End If
                Else : If calcIndex3 > 3 Then : calcIndex3 = 3
                    End If
                End If
                ' Each step adds 10 militia manpower and 5 militia equipment to the zone's
                ' existing keys. Example: 6 steps add 60 and 30.
                If calcIndex3 > 0 Then
                    workerNeed = calcIndex3 * 10
                    workerNeedID = calcIndex3 * 5

                    militiaManpower = Val(game.Data.StringListObj(hed.slotZoneKeys).GetData2(0, hed.zoneId, 1, "militiaManpower", 2))
                    calcIndex = Val(game.Data.StringListObj(hed.slotZoneKeys).GetData2(0, hed.zoneId, 1, "militiaEquipment", 2))
                    militiaManpower += workerNeed
                    calcIndex += workerNeedID
                    game.Data.StringListObj(hed.slotZoneKeys).SetData2(0, hed.zoneId, 1, "militiaManpower", 2, militiaManpower, False)
                    game.Data.StringListObj(hed.slotZoneKeys).SetData2(0, hed.zoneId, 1, "militiaEquipment", 2, calcIndex, False)
                End If
            End If
        End If

        ' Only in the regime's first zone: the zone whose column 6 matches the location from
        ' column 12.
        If hed.regtype = 1 And game.Data.RegimeObj(hed.reg).AI = True Then
            zoneID = Val(game.Data.StringListObj(hed.slotZones).GetData(6, zoneTypeID, 0))
            If hed.zoneId = zoneID Then
                ' The three regime keys are compared only among themselves. Example: democracy 20,
                ' meritocracy 30 and autocracy 30 tie at the top, so the agenda stays 11.
                calcIndex = Val(game.Data.StringListObj(regtypeIndex).GetData2(0, hed.regid, 1, "democracy", 2))
                calcIndex2 = Val(game.Data.StringListObj(regtypeIndex).GetData2(0, hed.regid, 1, "meritocracy", 2))
                calcIndex3 = Val(game.Data.StringListObj(regtypeIndex).GetData2(0, hed.regid, 1, "autocracy", 2))
                ' The agenda is 28 when meritocracy is strictly the largest and 29 when autocracy
                ' is strictly the largest. Otherwise it is 11, including any tie.
                calcIndex4 = 11
                If calcIndex2 > calcIndex And calcIndex2 > calcIndex3 Then
                    calcIndex4 = 28
                End If
                If calcIndex3 > calcIndex And calcIndex3 > calcIndex2 Then
                    calcIndex4 = 29
                End If

                game.Data.StringListObj(jobAgendaIndex2).AddRowWithData(hed.regid.ToString, calcIndex4.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                ' The political rules run after the agenda row is added, so they can see it.
                ExecPoliticalRules(hed.reg)
                calcIndex = Val(game.Data.StringListObj(zoneIndex).GetData(0, hed.regid, 13))

                TempString2 = ""
                If calcIndex > 0 Then
                    ' The override row is found by its column 1, and its column 2 names the regime
                    ' key to raise. Example: a key at 20 ends between 50 and 65.
                    TempString2 = game.Data.StringListObj(overrideIndex).GetData(1, calcIndex, 2)
                    calcIndex2 = Val(game.Data.StringListObj(regtypeIndex).GetData2(0, hed.regid, 1, TempString2, 2))
                    ' The culture group's own key gets 30 to 44 more on top of its current value.
                    calcIndex2 += DrawMod.RandyNumber.Next(30, 45)
                    game.Data.StringListObj(regtypeIndex).SetData2(0, hed.regid, 1, TempString2, 2, calcIndex2, False)
                End If

                calcIndex = Val(game.Data.StringListObj(zoneIndex).GetData(0, hed.regid, 13))
                ' Column 6 of the culture group row becomes the aiStoryMode value written toward
                ' human regimes.
                calcIndex2 = Val(game.Data.StringListObj(cultureGroupIndex).GetData(0, calcIndex, 6))

                ' Story mode is set toward every human regime, including index 0.
                For i = 0 To game.Data.RegimeCounter
                    If game.Data.RegimeObj(i).AI = False Then

                        game.Data.StringListObj(relationIndex).SetData3(0, hed.regid, 1, game.Data.RegimeObj(i).id, 2, "aiStoryMode", 3, calcIndex2, True)

                    End If
                Next
            End If
        End If
        ' Regtype 2 gets asset 941 only when it has a start location. A negative locNr means no
        ' location.
        If hed.regtype = 2 Then
            If hed.locNr > -1 Then
                Helper_AddAsset(hed.zoneId, game.Data.LocObj(hed.locNr).X, game.Data.LocObj(hed.locNr).Y, 941, False)
            End If
        End If
        ' zoneTypeID is read only in the regtype-1 branch and stays 0 for other regtypes. For
        ' those the regtype test alone lets them into the ruler step.
        zoneID = Val(game.Data.StringListObj(hed.slotZones).GetData(6, zoneTypeID, 0))
        If hed.zoneId = zoneID Or hed.regtype <> 1 Then
            ' Column 2 of the zone list gives the government type. It is chained through the zone
            ' type list to the job group row whose column 6 is tested.
            calcIndex = Val(game.Data.StringListObj(zoneIndex).GetData(0, hed.regid, 2))
            If calcIndex > 0 Then
                calcIndex2 = Val(game.Data.StringListObj(zonetypeIndex).GetData(0, calcIndex, 1))
                calcIndex3 = Val(game.Data.StringListObj(jobgroupIndex).GetData(0, calcIndex2, 6))
                If calcIndex3 > 0 Then
                    ' Rulers are rolled only for AI regimes above index 0, and only when the job
                    ' group's column 6 is positive.
                    If game.Data.RegimeObj(hed.reg).AI = True And hed.reg > 0 Then
                        UnitCounter = Helper_RollCharacter(hed.regCulture, hed.reg, datalib, 0, 0, "", -1, -1, -1, False, -1, -1, False, -1, False)
                        ' Job 11 marks the ruler, and column 7 holds the regime ID rather than a
                        ' unit or zone ID.
                        game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 6, 11, False)
                        game.Data.StringListObj(characterIndex).SetData(0, UnitCounter, 7, hed.regid, False)
                        TempString2 = "Then became the ruler of " & game.Data.RegimeObj(hed.reg).Name & "."
                        game.Data.StringListObj(oathIndex).AddRowWithData(UnitCounter.ToString, 0.ToString, 1.ToString, 1.ToString, TempString2)
                    End If
                End If
            End If
        End If

    End Sub
End Class
