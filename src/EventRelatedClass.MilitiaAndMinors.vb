' Runs one zone's militia economy for a single call and, in rebel mode, raises one rebel unit.
' Every step works through the ByRef HelperEconomyData hed, which carries population, militancy,
' the militia manpower and equipment pools and the slot numbers of the string lists involved.
' Outside rebel mode the order is fixed. Militancy is adjusted, the pools grow, the pools are
' spent to refill under-strength militia through the HQ or the unit itself, and new militia units
' are raised while templates stay affordable. Units that can be reached are then supplied.
' Finally, household membership and troop upgrades are decided for the zone's militia. The shared
' flag-instruction list is pointed at this zone and regime so that troop logic strings evaluate
' against it, and its ZONEID and REGIMEID are put back near the end.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' unitCode above zero switches the whole routine into rebel mode, and only templates whose
    ''' rebel code equals unitCode are used. targetX/targetY and rebelRegimeId give where and for
    ''' whom a rebel unit appears. alternateCultureId replaces the culture used to pick templates. A
    ''' unitNameOverrule longer than one character replaces the generated name, and
    ''' "*TEMPLATENAMEONLY*" keeps the bare template name. hed is changed in place: pools,
    ''' militancy, pop, food and zoneName.
    ''' </summary>
    Public Sub ZoneEconomy_Militia_and_Minors(ByRef hed As HelperEconomyData, ByVal datalib As String, Optional ByVal unitCode As Integer = -1, Optional ByVal targetX As Integer = -1, Optional ByVal targetY As Integer = -1, Optional ByVal rebelRegimeId As Integer = -1, Optional ByVal alternateCultureId As Integer = -1, Optional ByVal unitNameOverrule As String = "")
        ' Per-category counts of this zone's assets that pass the asset roll. They start at zero
        ' as Integer locals and feed the pool-growth formulas.
        Dim assetsType1 As Integer
        Dim assetsType2 As Integer
        Dim assetsType3 As Integer
        ' t and s become this call's additions to the manpower and equipment pools, each counted
        ' in hundreds of people.
        Dim s As Integer
        Dim t As Integer
        Dim z As Integer
        Dim ai As Integer
        Dim aj As Integer
        Dim ss As Integer
        Dim k As Integer
        Dim pass As Integer
        Dim n As Integer
        ' Cap on zone militia power that is derived from population and militancy. It throttles
        ' pool growth and sets the wanted size of new units.
        Dim maxMilitiaSize As Integer
        Dim militiaUnitCount As Integer
        Dim troopsVal As Integer
        Dim rebels As Boolean
        Dim alliedHex As Boolean
        Dim usedAi As Boolean
        Dim z1 As Integer
        Dim z2 As Integer
        Dim manpowerReplacementsTaken As Integer
        Dim defeatsN As Integer
        Dim temperature As Integer
        ' Level code that is compared against SFTypeVar(42) of troop types. It controls which
        ' troop level is preferred when recruiting and which models are old enough to use.
        Dim dynastyCase As Integer
        Dim chance As Integer
        Dim cultureGroup As Integer
        Dim cultureId As Integer
        Dim cultureSlot As Integer
        Dim zeroPop As Integer
        Dim killIsGrowth As Integer
        Dim militiaPercentage As Integer
        Dim militiaGrowth As Integer
        Dim militiaPower As Integer
        Dim regularPower As Integer
        Dim zoneDynasty As Integer
        Dim feudalLevel As Integer
        Dim hisUnit As Integer
        Dim hqNr As Integer
        Dim x As Integer
        Dim y As Integer
        Dim unit1val As Integer
        Dim zoneType As Integer
        Dim loopCount As Integer
        Dim targetedByNavyX As Integer
        Dim targetedByNavyY As Integer
        Dim hasFleetInSeaZone As Boolean
        ' True when the culture's dynasty is between 10 and 20. Troop and template rows then need
        ' that exact dynasty, and generic culture -1 rows stop qualifying.
        Dim normalDynastyLimit As Boolean
        Dim tryAgain As Boolean
        Dim equipment As Integer
        Dim availableManpower As Integer
        ' Snapshot of population on entry. At the end it is compared with hed.pop to log how many
        ' people deployment removed.
        Dim farmerPop As Integer
        Dim peopleNr As Integer
        Dim availableMilitiaPoolSlot As Integer
        Dim dynastySlot As Integer
        Dim dynasty As Integer
        Dim x1 As Integer
        Dim x2 As Integer
        Dim regimeCulture As Integer
        Dim navyX As Integer
        Dim navyY As Integer
        Dim sfType As Integer
        Dim delta As Integer
        Dim casLimit As Integer
        Dim choiceId As Integer
        Dim choiceType As Integer
        Dim militiaCulture As Integer
        Dim cond As Integer
        Dim val1 As Integer
        Dim troopSlot As Integer
        Dim oldMilitancy As Integer
        Dim sfTypeId As Integer
        Dim militancyBefore As Integer
        Dim peopleSlot As Integer
        Dim commonIndex As Integer
        Dim replacements As Integer
        Dim unitNr As Integer
        Dim regimeNr As Integer
        Dim regimeId As Integer
        Dim troopId As Integer
        Dim modelId As Integer
        Dim timeRound As Integer
        Dim troopGroup As Integer
        Dim modelOwner As Integer
        Dim troopCulture As Integer
        Dim troopWeight As Integer
        Dim modelValue As Integer
        Dim modelSfId As Integer
        Dim modelSfType As Integer
        Dim troopDynasty As Integer
        Dim condMet As Boolean
        Dim troopName As String
        Dim choiceName As String
        Dim logicString As String
        Dim logicResult As Integer
        Dim unitName As String
        Dim templateName As String
        Dim unitInfo4 As String
        Dim unitInfo5 As String
        Dim ordinal As String
        Dim householdName As String
        Dim newName As String
        Dim militiaUnitId As Integer
        Dim unitCultureGroup As Integer
        Dim unitWeight As Integer
        Dim nameSlotId As Integer
        Dim unitRebelCode As Integer
        Dim unitDynasty As Integer
        Dim unitSize As Integer
        Dim smallGfx As Integer
        Dim needManpower As Integer
        Dim needEquipment1 As Integer
        Dim needEquipment2 As Integer
        Dim needEquipment3 As Integer
        Dim unitChoices As SimpleList
        Dim modelList As SimpleList
        Dim politicsOn As Boolean

        ' XP argument passed to AddTroops3 for HQ refills and for new units. Regime feat 574
        ' raises it from 20 to 30. Refills placed straight into a non-HQ unit pass a literal 20
        ' instead.
        Dim maxXpForTroop As Integer = 20
        If game.EventRelatedObj.CheckHardHasRegimeFeat(hed.regid, 574) > 0 Then
            maxXpForTroop = maxXpForTroop + 10
        End If

        ' Law flags are read once here. Law 401 (masterRegime) later cuts 15 rounds from every
        ' model age limit and flattens model weights. Laws 402 and 403 (protectorRegime,
        ' protectorRegimeBonus) each double maxMilitiaSize.
        Dim masterRegime As Boolean = False
        Dim protectorRegime As Boolean = False
        Dim protectorRegimeBonus As Boolean = False
        Dim masterRegimeBonus As Boolean = False
        If game.EventRelatedObj.Helper_HasLaw(401, hed.regid) Then
            masterRegime = True
        End If
        If game.EventRelatedObj.Helper_HasLaw(402, hed.regid) Then
            protectorRegime = True
        End If
        If game.EventRelatedObj.Helper_HasLaw(403, hed.regid) Then
            protectorRegimeBonus = True
        End If
        If game.EventRelatedObj.Helper_HasLaw(404, hed.regid) Then
            masterRegimeBonus = True
        End If

        ' Pads older lists with a column so that later reads of the extra troop and template
        ' columns find one.
        If game.Data.StringListObj(hed.slotMilitiaTroops).Width < 7 Then
            game.Data.StringListObj(hed.slotMilitiaTroops).AddCol(6, "New Col")
        End If
        If game.Data.StringListObj(hed.slotMilitiaUnits).Width < 14 Then
            game.Data.StringListObj(hed.slotMilitiaUnits).AddCol(13, "New Col")
        End If
        farmerPop = hed.pop
        ' A positive unitCode marks rebel mode. Pool growth, militancy changes and refilling are
        ' skipped, and the unit-raising loop stops after one pass.
        If unitCode > 0 Then
            rebels = True
        End If

        availableMilitiaPoolSlot = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(datalib, 196, 0, 0))

        ' The current ZONEID and REGIMEID instructions are saved so they can be written back once
        ' every logic string in this call has been evaluated against this zone and regime.
        z1 = CInt(Val(game.Data.StringListObj(hed.slotFlagInstructions).GetData(0, "ZONEID", 1)))
        z2 = CInt(Val(game.Data.StringListObj(hed.slotFlagInstructions).GetData(0, "REGIMEID", 1)))
        game.Data.StringListObj(hed.slotFlagInstructions).SetData(0, "ZONEID", 1, hed.zoneId, False)
        game.Data.StringListObj(hed.slotFlagInstructions).SetData(0, "REGIMEID", 1, hed.regid, False)

        usedAi = False
        ' For a rebel spawn with an alternate culture whose group is 121–129, REGIMEID is pointed
        ' at the regime found for that culture in slotRegimes. usedAi then makes the column-6
        ' logic strings of troop rows apply, as they do for regime types 2 and up.
        If rebels And unitCode > 0 And alternateCultureId > 0 Then
            x1 = CInt(Val(game.Data.StringListObj(hed.slotCulture).GetData(0, alternateCultureId, 1)))
            If x1 >= 121 And x1 <= 129 Then
                x2 = CInt(Val(game.Data.StringListObj(hed.slotRegimes).GetData(2, alternateCultureId, 0)))
                If x2 > 0 Then
                    game.Data.StringListObj(hed.slotFlagInstructions).SetData(0, "REGIMEID", 1, x2, False)
                    usedAi = True
                End If
            End If
        End If

        game.Data.StringListObj(hed.slotFlagInstructions).SetData(0, "ROUND", 1, game.Data.Round, False)

        ' x2 is the culture id taken from column 2 of this regime's row, and regimeCulture is that
        ' culture's group from column 1. Both are exposed to logic strings as CULTURE and
        ' CULTUREID.
        x2 = CInt(Val(game.Data.StringListObj(hed.slotRegimes).GetData(0, hed.regid, 2)))
        regimeCulture = CInt(Val(game.Data.StringListObj(hed.slotCulture).GetData(0, x2, 1)))
        game.Data.StringListObj(hed.slotFlagInstructions).SetData(0, "CULTURE", 1, regimeCulture, True)
        game.Data.StringListObj(hed.slotFlagInstructions).SetData(0, "CULTUREID", 1, x2, True)

        hasFleetInSeaZone = False
        targetedByNavyX = 0
        targetedByNavyY = 0
        ' With navies enabled, a stored mthTarget together with a non-zero mthX or mthY is copied
        ' into targetedByNavyX/Y. Otherwise both stay 0.
        If game.EventRelatedObj.Helper_NavyEnabled() Then
            x2 = CInt(Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, hed.regid, 1, "mthTarget", 2)))
            navyX = CInt(Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, hed.regid, 1, "mthX", 2)))
            navyY = CInt(Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, hed.regid, 1, "mthY", 2)))

            If x2 > 0 And (navyX > 0 Or navyY > 0) Then
                targetedByNavyX = navyX
                targetedByNavyY = navyY
            End If
        End If
        ' Without a location, the hex comes from the zone row (columns 10 and 11), or from
        ' targetX/targetY for a rebel spawn with no zone. The routine exits when the zone has no
        ' hex, when column 8 is below 1, when the zone type is 2, or when a non-rebel regime of
        ' type above 1 does not hold the hex after round 1.
        If hed.locId < 1 Or hed.locNr < 0 Then
            If hed.zoneId < 1 And targetX >= 0 And targetY >= 0 And rebels Then
                x = targetX
                y = targetY
                unit1val = rebelRegimeId
            Else
                zoneType = CInt(Val(game.Data.StringListObj(hed.slotZones).GetData(0, hed.zoneId, 1)))
                unit1val = CInt(Val(game.Data.StringListObj(hed.slotZones).GetData(0, hed.zoneId, 8)))
                x = CInt(Val(game.Data.StringListObj(hed.slotZones).GetData(0, hed.zoneId, 10)))
                y = CInt(Val(game.Data.StringListObj(hed.slotZones).GetData(0, hed.zoneId, 11)))
                If x > -1 And y > -1 Then
                    ' Regime type 1 is not stopped by foreign ownership of the zone hex. It
                    ' continues, and only the supply phase later requires ownership.
                    If Not (game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn) And game.Data.Round > 1 Then
                        If Not rebels Then
                            If hed.regtype > 1 Then
                                'zone not in direct control
                                Exit Sub
                            End If
                        End If
                    End If

                    If unit1val < 1 Then
                        Exit Sub
                    End If

                    If zoneType = 2 Then
                        'water
                        Exit Sub
                    End If
                Else
                    Exit Sub
                End If
            End If
        Else
            ' With a location, its hex is used. A stack of 15 or more units there, or a hex held
            ' by another regime after round 1, sets hasFleetInSeaZone for non-rebel regimes of
            ' type above 1. That flag later prevents any new unit from being raised.
            x = game.Data.LocObj(hed.locNr).X
            y = game.Data.LocObj(hed.locNr).Y
            If game.Data.MapObj(0).HexObj(x, y).UnitCounter >= 15 Then
                If Not rebels Then
                    If hed.regtype > 1 Then
                        hasFleetInSeaZone = True
                    End If
                End If
            ElseIf Not (game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn) And game.Data.Round > 1 Then
                If Not rebels Then
                    If hed.regtype > 1 Then
                        hasFleetInSeaZone = True
                    End If
                End If
            End If
        End If

        dynastyCase = 0

        ' Game-key rows 1 and 2 hold a defeat count and a count of manpower replacements taken.
        ' Together with the minimum temperature they choose dynastyCase.
        defeatsN = CInt(Val(game.Data.StringListObj(hed.slotGameKeys).GetData(0, 1, 2)))
        manpowerReplacementsTaken = CInt(Val(game.Data.StringListObj(hed.slotGameKeys).GetData(0, 2, 2)))
        temperature = Helper_GetMinimumTemperature()

        dynastyCase = 0
        ' Codes are checked from the harshest case down. Two or more defeats or replacements, or a
        ' temperature below -55, give 24. One of either gives 23 below -35 and 21 otherwise. With
        ' neither, a temperature below -20 gives 22. Example: defeatsN 1,
        ' manpowerReplacementsTaken 0 and temperature -40 give 23. Anything milder leaves 0.
        If defeatsN >= 2 Or manpowerReplacementsTaken >= 2 Or temperature < -55 Then
            dynastyCase = 24
        ElseIf defeatsN >= 1 Or manpowerReplacementsTaken >= 1 Then
            If temperature < -35 Then
                dynastyCase = 23
            Else
                dynastyCase = 21
            End If
        ElseIf temperature < -20 Then
            dynastyCase = 22
        End If
        cultureGroup = -1
        cultureId = -1
        cultureSlot = -1
        unitChoices = New SimpleList
        ' The culture starts as the zone's. A rebel spawn uses the rebel regime's culture (column
        ' 2) instead. If that is missing too and there is no alternate culture, nothing can be
        ' built, so the routine exits.
        cultureId = hed.zoneCultureId
        'reb branch
        If rebels Then
            cultureId = CInt(Val(game.Data.StringListObj(hed.slotRegimes).GetData(0, rebelRegimeId, 2)))
        End If

        If cultureId < 1 And alternateCultureId < 1 Then
            Exit Sub
        End If

        If cultureId < 1 Then
            cultureId = alternateCultureId
        End If
        ' cultureSlot is read before the alternate culture takes over. Example: zone culture 5
        ' with alternate 9 reads cultureSlot from culture 5, but cultureId and cultureGroup from
        ' culture 9.
        cultureSlot = CInt(Val(game.Data.StringListObj(hed.slotCulture).GetData(0, cultureId, 2)))

        If alternateCultureId > 0 Then
            cultureId = alternateCultureId
        End If
        cultureGroup = CInt(Val(game.Data.StringListObj(hed.slotCulture).GetData(0, cultureId, 1)))

        dynasty = 0

        ' Dynasty matching applies only when Designer parses to 199 or more. Otherwise dynasty
        ' stays 0, and only dynasty-0 troop and template rows match.
        If CInt(Val(game.Data.Designer)) >= 199 Then
            dynasty = CInt(Val(game.Data.StringListObj(hed.slotCulture).GetData(0, cultureId, 6)))
            If dynasty < 1 Then dynasty = 0
        End If

        normalDynastyLimit = False

        If dynasty >= 10 And dynasty <= 20 Then
            normalDynastyLimit = True
        End If

        peopleNr = -1
        militiaPower = 0

        Dim zoneMilitiaPower As Integer = 0
        Dim regularMilitiaPower As Integer = 0
        ' ZeroPop from the culture keys decides later whether the reachability grid from the move
        ' prediction is replaced through RedimTempValue.
        zeroPop = CInt(Val(game.Data.StringListObj(hed.slotCultureKeys).GetData2(0, cultureId, 1, "ZeroPop", 2)))
        killIsGrowth = CInt(Val(game.Data.StringListObj(hed.slotCultureKeys).GetData2(0, cultureId, 1, "KillIsGrowth", 2)))
        militiaPercentage = CInt(Val(game.Data.StringListObj(hed.slotCultureKeys).GetData2(0, cultureId, 1, "MilitiaPercentage", 2)))
        militiaGrowth = CInt(Val(game.Data.StringListObj(hed.slotCultureKeys).GetData2(0, cultureId, 1, "MilitiaGrowth", 2)))
        ' These two locals start from the pools as they were on entry. Outside rebel mode they are
        ' refreshed after pool growth.
        availableManpower = hed.militiaManpower
        equipment = hed.militiaEquipment
        modelList = New SimpleList

        ' Everything in this block is skipped for rebels. It covers the militia power tallies,
        ' militancy changes, pool growth and the refilling of existing militia.
        If Not rebels Then
            Dim hasForeignTroops As Boolean
            Dim lawBonus As Integer
            Dim r1 As Integer
            Dim r2 As Integer
            Dim assetZone As Integer
            Dim assetType As Integer
            Dim assetChance As Integer
            Dim assetLevel As Integer
            Dim assetCategory As Integer
            Dim hqUnit As Integer
            Dim sfNr As Integer
            Dim hqSfType As Integer
            Dim reinfType As Integer
            Dim qtyLeft As Integer
            Dim peopleCulture As Integer
            Dim hqPeopleType As Integer
            Dim libId As Integer
            Dim libName As String
            Dim hqTroopSlot As Integer
            Dim addedAi As Boolean
            Dim unitCulture As Integer
            Dim maxMainSize As Integer
            Dim foundFeudal As Boolean
            Dim protectorId As Integer
            Dim masterId As Integer
            Dim modelRegime As Integer
            Dim modelType As Integer
            Dim logFirst As Boolean
            Dim keepFilling As Boolean
            Dim unitGroup As Integer
            Dim exactLevel() As Boolean
            Dim maxLevel() As Integer
            Dim exactLevel2() As Boolean
            Dim maxLevel2() As Integer
            Dim militiaUnitDynasty As Integer
            Dim militiaUnitDynasty2 As Integer
            Dim troopChoices As SimpleList
            Dim troopChoices2 As SimpleList
            Dim upgradeChance As Integer

            militiaPower = 0
            regularPower = 0

            ' Refill queues. progressbarUnitCalc holds one entry per unit and shortfall, with the
            ' unit number as Id, the missing quantity as Weight, the reinforcement type in Data1
            ' and the subformation type in Data2. The others are pruned and walked the same way
            ' during refilling.
            Dim progressbarUnitCalc2(4) As SimpleList
            progressbarUnitCalc2(2) = New SimpleList
            progressbarUnitCalc2(3) = New SimpleList
            progressbarUnitCalc2(4) = New SimpleList
            Dim cadetUnitsProgress As New SimpleList()
            Dim progressbarUnitCalc As New SimpleList()

            ' Tallies power over this regime's live units (PreDef -1). Units with his var 11 set
            ' count as militia and all others as regular. Units whose his var 51 equals this zone
            ' also add to zoneMilitiaPower, which drives the pool throttle.
            For ai = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(ai).PreDef = -1 And game.Data.UnitObj(ai).Regime = hed.reg Then
                    hisUnit = game.Data.UnitObj(ai).Historical

                    If hisUnit > -1 Then
                        ' A unit with his var 16 set and homed here counts in both zone totals.
                        ' regularMilitiaPower is later subtracted when currentMilitiaSize is
                        ' stored, so such units raise the throttle without showing as militia.
                        If game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(16) > 0 AndAlso game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(51) = hed.zoneId Then
                            If game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(51) = hed.zoneId Then
                                zoneMilitiaPower = zoneMilitiaPower + game.HandyFunctionsObj.GetPowerPtsAbsolute(ai, False, True)
                                regularMilitiaPower = regularMilitiaPower + game.HandyFunctionsObj.GetPowerPtsAbsolute(ai, False, True)
                            End If
                        End If

                        If game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(11) > 0 Then
                            militiaPower = militiaPower + game.HandyFunctionsObj.GetPowerPtsAbsolute(ai, False, True)
                            hasForeignTroops = False
                            If game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(51) = hed.zoneId Then
                                If game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(51) = hed.zoneId Then
                                    zoneMilitiaPower = zoneMilitiaPower + game.HandyFunctionsObj.GetPowerPtsAbsolute(ai, False, True)
                                End If

                                ' A unit homed here counts as foreign when any of its
                                ' subformations belongs to people whose tv0 differs from
                                ' cultureId. Foreign units get no shortfall entry, so they are
                                ' never refilled from the pools.
                                For ss = 0 To game.Data.UnitObj(ai).SFCount
                                    sfType = game.Data.SFObj(game.Data.UnitObj(ai).SFList(ss)).Type
                                    peopleSlot = game.Data.SFObj(game.Data.UnitObj(ai).SFList(ss)).People
                                    If game.Data.PeopleObj(peopleSlot).tv0 <> cultureId Then
                                        hasForeignTroops = True
                                    End If
                                Next
                            End If

                            If game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(51) = hed.zoneId And Not hasForeignTroops Then
                                ' Slots 1–4 stand for manpower and the three equipment slots. cond
                                ' starts from the template's requirement in columns 6–9 of this
                                ' unit's template row and is reduced by the matching troops.
                                For aj = 1 To 4
                                    cond = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).GetData(0, game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(11), 5 + aj)))
                                    If aj = 1 Then
                                        ' The shortfall is computed once per unit, in slot 1. The
                                        ' predef unit that the historical unit points to
                                        ' (SubParts(0)) serves as the full-strength template. Its
                                        ' quantities are added with the reinforcement type in
                                        ' Data1, and the live unit's quantities are then removed
                                        ' with the same reinforcement type. Example: template 10
                                        ' of type R against 7 alive leaves weight 3, so
                                        ' progressbarUnitCalc gets an entry for this unit with
                                        ' weight 3 and Data1 R.
                                        Dim dict As New SimpleList
                                        Dim predefUnit As Integer

                                        predefUnit = game.Data.HistoricalUnitObj(hisUnit).SubParts(0)
                                        predefUnit = game.HandyFunctionsObj.GetPreDef(predefUnit)
                                        For ss = 0 To game.Data.UnitObj(predefUnit).SFCount
                                            sfType = game.Data.SFObj(game.Data.UnitObj(predefUnit).SFList(ss)).Type
                                            peopleSlot = game.Data.SFObj(game.Data.UnitObj(predefUnit).SFList(ss)).People
                                            val1 = game.Data.SFObj(game.Data.UnitObj(predefUnit).SFList(ss)).Qty
                                            commonIndex = game.Data.SFTypeObj(sfType).ReinforcementType
                                            dict.AddWeight(ai, val1, commonIndex, sfType, 0, 0, 0, True, True, True)
                                        Next

                                        For ss = 0 To game.Data.UnitObj(ai).SFCount
                                            sfType = game.Data.SFObj(game.Data.UnitObj(ai).SFList(ss)).Type
                                            peopleSlot = game.Data.SFObj(game.Data.UnitObj(ai).SFList(ss)).People
                                            val1 = game.Data.SFObj(game.Data.UnitObj(ai).SFList(ss)).Qty
                                            commonIndex = game.Data.SFTypeObj(sfType).ReinforcementType

                                            dict.RemoveWeight(ai, val1, commonIndex, 0, 0, 0, 0, True, True, False)
                                        Next
                                        If dict.Counter > -1 And dict.totalWeight() > 0 Then
                                            For ss = 0 To dict.Counter
                                                If dict.Weight(ss) > 0 Then
                                                    progressbarUnitCalc.AddWeight(dict.Id(ss), dict.Weight(ss), dict.Data1(ss), dict.Data2(ss), 0, 0, 0, True, True, False)
                                                End If
                                            Next
                                        End If
                                    End If
                                    ' Each own-culture subformation is assigned to a slot. The
                                    ' slot comes from the troop list row found by library id and
                                    ' name, or from UnitGroup when the type has no library: group
                                    ' 0→1, 2→2, 1→3 and 3→4. The HQ matching later uses the same
                                    ' mapping.
                                    For ss = 0 To game.Data.UnitObj(ai).SFCount
                                        sfType = game.Data.SFObj(game.Data.UnitObj(ai).SFList(ss)).Type
                                        peopleSlot = game.Data.SFObj(game.Data.UnitObj(ai).SFList(ss)).People

                                        If game.Data.PeopleObj(peopleSlot).tv0 = cultureId Then
                                            If game.Data.SFTypeObj(sfType).LibId.libSlot > -1 Then
                                                sfTypeId = game.Data.SFTypeObj(sfType).Id
                                                troopSlot = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).GetData2(0, game.Data.SFTypeObj(sfType).LibId.id, 1, game.Data.LibraryObj(game.Data.SFTypeObj(sfType).LibId.libSlot).name, 2)))
                                                val1 = game.Data.SFObj(game.Data.UnitObj(ai).SFList(ss)).Qty
                                                If troopSlot = aj Then
                                                    cond = cond - val1
                                                End If
                                            Else
                                                condMet = False
                                                If aj = 1 And game.Data.SFTypeObj(sfType).UnitGroup = 0 Then
                                                    condMet = True
                                                End If
                                                If aj = 2 And game.Data.SFTypeObj(sfType).UnitGroup = 2 Then
                                                    condMet = True
                                                End If
                                                If aj = 3 And game.Data.SFTypeObj(sfType).UnitGroup = 1 Then
                                                    condMet = True
                                                End If
                                                If aj = 4 And game.Data.SFTypeObj(sfType).UnitGroup = 3 Then
                                                    condMet = True
                                                End If
                                                If condMet Then
                                                    val1 = game.Data.SFObj(game.Data.UnitObj(ai).SFList(ss)).Qty
                                                    cond = cond - val1
                                                End If
                                            End If
                                        Else
                                            cond = 0
                                        End If
                                    Next
                                Next
                            End If
                        Else
                            regularPower = regularPower + game.HandyFunctionsObj.GetPowerPtsAbsolute(ai, False, True)
                        End If
                    End If
                End If
            Next

            ' Loyalty only moves militancy for regime type 1 during a real turn. Below 25,
            ' militancy drops by ceil(10·(25−L)/25), so L 10 gives −6. Above 50 it rises by
            ' ceil(5·(L−50)/50), so L 80 gives +3. Militancy is clamped to 0–100 after each
            ' change. The log reports the clamped difference, so nothing is logged when militancy
            ' is already at a bound.
            If hed.regtype = 1 And game.Data.Turn > -1 Then
                militancyBefore = hed.militancy
                delta = 0
                If hed.popLoyalty < 25 Then
                    cond = CInt(Math.Ceiling(10 * (25 - hed.popLoyalty) / 25))
                    delta = delta - cond
                End If
                If hed.popLoyalty > 50 Then
                    cond = CInt(Math.Ceiling(5 * (hed.popLoyalty - 50) / 50))
                    delta = delta + cond
                End If
                hed.militancy = hed.militancy + delta
                If hed.militancy > 100 Then
                    hed.militancy = 100
                End If
                If 0 > hed.militancy Then
                    hed.militancy = 0
                End If
                militancyBefore = militancyBefore - hed.militancy
                If militancyBefore > 0 Then
                    Helper_ZoneLog(hed.zoneId, "Militancy decreased with " + militancyBefore.ToString + " points due to low loyalty. ", LogType.Militia, LogType.MilitancyChange, -1, 0)
                End If
                If militancyBefore < 0 Then
                    Helper_ZoneLog(hed.zoneId, "Militancy increased with " + Math.Abs(militancyBefore).ToString + " points due to high loyalty. ", LogType.Militia, LogType.MilitancyChange, -1, 0)
                End If
                ' Regime feat 574 adds a flat 2 militancy each call, subject to the same 0–100
                ' clamp.
                If game.EventRelatedObj.CheckHardHasRegimeFeat(hed.regid, 574) > 0 Then
                    militancyBefore = hed.militancy
                    delta = 2
                    hed.militancy = hed.militancy + delta
                    If hed.militancy > 100 Then
                        hed.militancy = 100
                    End If
                    If 0 > hed.militancy Then
                        hed.militancy = 0
                    End If
                    militancyBefore = militancyBefore - hed.militancy
                    If militancyBefore < 0 Then
                        Helper_ZoneLog(hed.zoneId, "Militancy increased with " + Math.Abs(militancyBefore).ToString + " points due to Regime Feat Paramilitary. ", LogType.Militia, LogType.MilitancyChange, -1, 0)
                    End If
                End If
                ' A morality score above 300 with politics on can remove 5 militancy. Both rolls
                ' must pass, so a score of 650 gives 350/700 × 90/100 = 45 percent per call.
                If hed.moralityScore > 300 And Helper_PolticsEnabled() Then
                    If RandyNumber.Next(0, 700) < hed.moralityScore - 300 And RandyNumber.Next(0, 100) < 90 Then
                        militancyBefore = hed.militancy
                        delta = 5
                        hed.militancy = hed.militancy - 5
                        If 0 > hed.militancy Then
                            hed.militancy = 0
                        End If
                        militancyBefore = militancyBefore - hed.militancy
                        If militancyBefore > 0 Then
                            Helper_ZoneLog(hed.zoneId, "Militancy decreased with -" + Math.Abs(militancyBefore).ToString + " points due to Morality Score (moralityScore>30). ", LogType.Militia, LogType.MilitancyChange, -1, 0)
                        End If
                    End If
                End If
            End If
            ' Skipped by regimes with feat 525 and by zones with a dynasty. Regular forces push
            ' militancy down by CInt(5·regular/militia), or by 5 when there is no militia power at
            ' all, and the drop is capped at 5. The result is then scaled by cas/100 when cas is
            ' below 100. Example: regular 400 against militia 500 gives −4, and cas 50 turns that
            ' into −2.
            If game.EventRelatedObj.CheckHardHasRegimeFeat(hed.regid, 525) < 1 Then
                If hed.regtype = 1 And game.Data.Turn > -1 And hed.dynasty < 1 Then
                    militancyBefore = hed.militancy
                    delta = 0
                    If militiaPower > 0 Then
                        cond = CInt(5 * regularPower / militiaPower)
                        delta = delta - cond
                    ElseIf regularPower > 0 Then
                        delta = delta - 5
                    End If
                    If delta < -5 Then
                        delta = -5
                    End If
                    If hed.cas < 100 Then
                        delta = CInt(delta * hed.cas / 100)
                    End If
                    hed.militancy = hed.militancy + delta
                    If hed.militancy > 100 Then
                        hed.militancy = 100
                    End If
                    If 0 > hed.militancy Then
                        hed.militancy = 0
                    End If
                    militancyBefore = militancyBefore - hed.militancy
                    If militancyBefore > 0 Then
                        Helper_ZoneLog(hed.zoneId, "Militancy decreased with " + militancyBefore.ToString + " points due to existence of regular military forces. ", LogType.Militia, LogType.MilitancyChange, -1, 0)
                    End If
                End If
            End If

            ' A Civilization Score above 10 lowers militancy by ceil(20·(c−10)/90), halved once
            ' for each of laws 403 and 404 through CInt. Example: c 55 gives −10, then −5 with one
            ' law and CInt(−2.5) = −2 with both. At 10 or below delta stays 0, so only the clamp
            ' can change militancy.
            If hed.regtype = 1 And game.Data.Turn > -1 And hed.dynasty < 1 Then
                militancyBefore = hed.militancy
                delta = 0
                If hed.culture > 10 Then
                    cond = CInt(Math.Ceiling(20 * (hed.culture - 10) / 90))
                    delta = delta - cond
                    If game.EventRelatedObj.Helper_HasLaw(403, hed.regid) Then
                        delta = CInt(delta / 2)
                    End If
                    If game.EventRelatedObj.Helper_HasLaw(404, hed.regid) Then
                        delta = CInt(delta / 2)
                    End If
                End If
                hed.militancy = hed.militancy + delta
                If hed.militancy > 100 Then
                    hed.militancy = 100
                End If
                If 0 > hed.militancy Then
                    hed.militancy = 0
                End If
                militancyBefore = militancyBefore - hed.militancy
                If militancyBefore > 0 Then
                    Helper_ZoneLog(hed.zoneId, "Militancy decreased with " + militancyBefore.ToString + " points due to Civilization Score above 10 points. ", LogType.Militia, LogType.MilitancyChange, -1, 0)
                End If
                If militancyBefore < 0 Then
                    Helper_ZoneLog(hed.zoneId, "Militancy increased with " + Math.Abs(militancyBefore).ToString + " points due to low Civilization Score. ", LogType.Militia, LogType.MilitancyChange, -1, 0)
                End If
            End If

            ' When the zone culture differs from the regime culture, militancy is capped at 100 −
            ' cas. Example: cas 70 cuts militancy 45 down to 30. It is never raised here.
            If hed.regtype = 1 And game.Data.Turn > -1 Then
                If hed.regCulture <> hed.zoneCultureId Then
                    militancyBefore = hed.militancy
                    oldMilitancy = militancyBefore
                    casLimit = 100 - hed.cas
                    If militancyBefore > casLimit Then
                        militancyBefore = casLimit
                    End If
                    hed.militancy = militancyBefore
                    If 0 > hed.militancy Then
                        hed.militancy = 0
                    End If
                    oldMilitancy = oldMilitancy - hed.militancy
                    If oldMilitancy > 0 Then
                        Helper_ZoneLog(hed.zoneId, "Militancy decreased with " + oldMilitancy.ToString + " points due to high CAS score of Zone. ", LogType.Militia, LogType.MilitancyChange, -1, 0)
                    End If
                End If
            End If

            ' With politics on, each of laws 401–404 adds 2 militancy, up to 8 per call before the
            ' clamp.
            If Me.Helper_PolticsEnabled() Then
                lawBonus = 0
                If game.EventRelatedObj.Helper_HasLaw(401, hed.regid) Then
                    lawBonus = lawBonus + 2
                End If
                If game.EventRelatedObj.Helper_HasLaw(402, hed.regid) Then
                    lawBonus = lawBonus + 2
                End If
                If game.EventRelatedObj.Helper_HasLaw(403, hed.regid) Then
                    lawBonus = lawBonus + 2
                End If
                If game.EventRelatedObj.Helper_HasLaw(404, hed.regid) Then
                    lawBonus = lawBonus + 2
                End If
                If lawBonus > 0 Then
                    militancyBefore = hed.militancy
                    hed.militancy = hed.militancy + lawBonus
                    If hed.militancy > 100 Then
                        hed.militancy = 100
                    End If
                    If 0 > hed.militancy Then
                        hed.militancy = 0
                    End If
                    militancyBefore = militancyBefore - hed.militancy
                    If militancyBefore < 0 Then
                        Helper_ZoneLog(hed.zoneId, "Militancy increased with " + Math.Abs(militancyBefore).ToString + " points due to Militia Laws. ", LogType.Militia, LogType.MilitancyChange, -1, 0)
                    End If
                End If
            End If

            ' Counts this zone's assets by category (column 7 of the asset type row). Because And
            ' binds tighter than Or, regime types 2 and 3 count every asset in the zone. Other
            ' types count an asset only at level 100 or more and when a 0–99 roll is at most its
            ' chance column.
            For ai = 0 To game.Data.StringListObj(hed.slotAssets).Length
                assetZone = CInt(Val(game.Data.StringListObj(hed.slotAssets).Data(ai, 0)))
                If assetZone = hed.zoneId Then
                    assetChance = CInt(Val(game.Data.StringListObj(hed.slotAssets).Data(ai, 11)))
                    assetLevel = CInt(Val(game.Data.StringListObj(hed.slotAssets).Data(ai, 13)))
                    If assetLevel >= 100 And RandyNumber.Next(0, 100) <= assetChance Or (hed.regtype = 2 Or hed.regtype = 3) Then
                        assetType = CInt(Val(game.Data.StringListObj(hed.slotAssets).Data(ai, 1)))
                        assetCategory = CInt(Val(game.Data.StringListObj(hed.slotAssetTypes).GetData(0, assetType, 7)))
                        If assetCategory = 1 Then
                            assetsType1 = assetsType1 + 1
                        End If
                        If assetCategory = 2 Then
                            assetsType2 = assetsType2 + 1
                        End If
                        If assetCategory = 3 Then
                            assetsType3 = assetsType3 + 1
                        End If
                    End If
                End If
            Next

            ' Pool growth for regime type 1. One category-1 asset is granted for free, so a zone
            ' without assets still grows. Manpower weight r1 is 3·cat1 + 2·cat3 + cat2 and
            ' equipment weight r2 is cat1 + 2·cat3 + 3·cat2.
            If hed.regtype = 1 Then
                r1 = 0
                r2 = 0
                assetsType1 = assetsType1 + 1
                r1 = r1 + (assetsType1 * 3) + (z * 4) + (assetsType3 * 2) + (assetsType2 * 1)
                r2 = r2 + (assetsType1 * 1) + (z * 0) + (assetsType3 * 2) + (assetsType2 * 3)

                ' The weights are taken ×100 and scaled by loyalty above 25 (over 75), by
                ' militancy/100 and by min(100, happiness+25)/100. Example with only the free
                ' asset: r1 300 at loyalty 100 and militancy 50 becomes 150, and happiness 75
                ' keeps it at 150. r2 follows the same steps to 50.
                r1 = r1 * 100
                r1 = CInt(r1 * (Math.Max(0, hed.popLoyalty - 25) / 75))
                r1 = CInt(r1 * (hed.militancy / 100))
                r1 = CInt(r1 * (Math.Min(100, hed.popHapiness + 25) / 100))

                r2 = r2 * 100
                r2 = CInt(r2 * (Math.Max(0, hed.popLoyalty - 25) / 75))
                r2 = CInt(r2 * (hed.militancy / 100))
                r2 = CInt(r2 * (Math.Min(100, hed.popHapiness + 25) / 100))

                ' Hundreds become whole pool points, and the remainder is the percent chance of
                ' one more. r1 150 gives t = 1 plus a 50 percent chance of 2. r2 50 gives s = 0
                ' plus a 50 percent chance of 1.
                t = CInt(Math.Floor(r1 / 100))
                If RandyNumber.Next(0, 100) < r1 - (t * 100) Then
                    t = t + 1
                End If

                s = CInt(Math.Floor(r2 / 100))
                If RandyNumber.Next(0, 100) < r2 - (s * 100) Then
                    s = s + 1
                End If

                ' The militia cap is pop·militancy/100/20, floored. Example: pop 1000 at militancy
                ' 40 gives 20.
                maxMilitiaSize = CInt(Math.Floor(hed.pop * hed.militancy / 100 / 20))

                'feudal discount. enlist is less than needed
                feudalLevel = CInt(Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, hed.regid, 1, "feudalLevel", 2)))
                ' Feudal regimes with a dynasty zone multiply the cap by (4+feudalLevel)/3,
                ' rounded up, and limit it to a quarter of pop. Level 2 turns 20 into 40. Each
                ' protector law then doubles it, and the final cap is a third of pop.
                If feudalLevel > 0 And hed.dynasty > 0 Then
                    maxMilitiaSize = CInt(Math.Ceiling(maxMilitiaSize * (4 + feudalLevel) / 3))
                    If maxMilitiaSize > hed.pop / 4 Then
                        maxMilitiaSize = CInt(hed.pop / 4)
                    End If
                End If
                If protectorRegime Then
                    maxMilitiaSize = maxMilitiaSize * 2
                End If
                If protectorRegimeBonus Then
                    maxMilitiaSize = maxMilitiaSize * 2
                End If
                If maxMilitiaSize > hed.pop / 3 Then
                    maxMilitiaSize = CInt(hed.pop / 3)
                End If

                ' Growth is throttled by how far current zone militia power already exceeds the
                ' cap. Up to the cap nothing changes. Below 1.25×, 1.5×, 1.75×, 2× and 2.25× the
                ' cap, t and s are divided by 2, 3, 5, 7 and 10 and rounded up. Beyond that, or
                ' with a cap of 0, they become zero. Example: cap 20 and power 28 divide by 3.
                If zoneMilitiaPower <= maxMilitiaSize And maxMilitiaSize > 0 Then
                    'do nothing
                ElseIf zoneMilitiaPower < maxMilitiaSize * 1.25 Then
                    t = CInt(Math.Ceiling(t / 2))
                    s = CInt(Math.Ceiling(s / 2))
                ElseIf zoneMilitiaPower < maxMilitiaSize * 1.5 Then
                    t = CInt(Math.Ceiling(t / 3))
                    s = CInt(Math.Ceiling(s / 3))
                ElseIf zoneMilitiaPower < maxMilitiaSize * 1.75 Then
                    t = CInt(Math.Ceiling(t / 5))
                    s = CInt(Math.Ceiling(s / 5))
                ElseIf zoneMilitiaPower < maxMilitiaSize * 2 Then
                    t = CInt(Math.Ceiling(t / 7))
                    s = CInt(Math.Ceiling(s / 7))
                ElseIf zoneMilitiaPower < maxMilitiaSize * 2.25 Then
                    t = CInt(Math.Ceiling(t / 10))
                    s = CInt(Math.Ceiling(s / 10))
                Else
                    t = 0
                    s = 0
                End If
                hed.militiaManpower = hed.militiaManpower + t
                hed.militiaEquipment = hed.militiaEquipment + s

                ' Both pools together may not exceed half of pop. Each step trims one from each
                ' pool, never below 0. Example: pop 20 with pools 8 and 6 ends at 6 and 4.
                If hed.militiaManpower + hed.militiaEquipment > Math.Max(0, hed.pop / 2) Then
                    Do While hed.militiaManpower + hed.militiaEquipment > Math.Max(0, hed.pop / 2)
                        hed.militiaManpower = hed.militiaManpower - 1
                        hed.militiaEquipment = hed.militiaEquipment - 1
                        If 0 > hed.militiaManpower Then
                            hed.militiaManpower = 0
                        End If
                        If 0 > hed.militiaEquipment Then
                            hed.militiaEquipment = 0
                        End If
                    Loop
                End If

                ' The pools count as militia power for the stored currentMilitiaSize. Units
                ' counted as regular militia are subtracted. zoneMilitiaPowerFromRegular is
                ' written only when positive.
                zoneMilitiaPower = zoneMilitiaPower + hed.militiaManpower
                zoneMilitiaPower = zoneMilitiaPower + hed.militiaEquipment
                game.Data.StringListObj(hed.slotZoneKeys).SetData2(0, hed.zoneId, 1, "maxMilitiaSize", 2, maxMilitiaSize, True)
                game.Data.StringListObj(hed.slotZoneKeys).SetData2(0, hed.zoneId, 1, "currentMilitiaSize", 2, zoneMilitiaPower - regularMilitiaPower, True)
                If regularMilitiaPower > 0 Then
                    game.Data.StringListObj(hed.slotZoneKeys).SetData2(0, hed.zoneId, 1, "zoneMilitiaPowerFromRegular", 2, regularMilitiaPower, True)
                End If

                If hed.regtype = 1 And game.Data.Turn > -1 Then
                    If t + s > 0 Then
                        ' Pool points are hundreds of people, so "00" is appended to the count in
                        ' the log. A t+s of 3 reads as 300.
                        Helper_ZoneLog(hed.zoneId, "Militia pool received " + (t + s).ToString + "00 new members. ", LogType.PrivateEconomy, -1, 1)
                    End If
                End If
            End If

            peopleNr = -1

            ' Replacement counters restart at 0 on every call. Each troop added afterwards adds
            ' its SF type Ratio to the manpower or equipment counter.
            availableManpower = hed.militiaManpower
            equipment = hed.militiaEquipment
            game.Data.StringListObj(hed.slotZoneKeys).SetData2(0, hed.zoneId, 1, "manpowerReplacements", 2, 0, True)
            game.Data.StringListObj(hed.slotZoneKeys).SetData2(0, hed.zoneId, 1, "equipmentReplacements", 2, 0, True)

            ' For regime type 1 with a location, militia-type troops already in the location HQ
            ' (people type 11–19) cancel shortfall one for one. They count against entries with
            ' the same reinforcement type whose unit culture matches the troop's people culture.
            ' Each sweep takes at most one from every matching entry, and sweeping continues while
            ' anything was taken. Example: 3 in the HQ against shortfalls 2 and 1 use two sweeps
            ' and clear both.
            hqUnit = -1
            If hed.regtype = 1 Then
                If hed.locNr > -1 Then
                    hqUnit = game.Data.LocObj(hed.locNr).HQ
                    If hqUnit > -1 Then
                        For ai = 0 To game.Data.UnitObj(hqUnit).SFCount
                            sfNr = game.Data.UnitObj(hqUnit).SFList(ai)
                            hqSfType = game.Data.SFObj(sfNr).Type
                            reinfType = game.Data.SFTypeObj(hqSfType).ReinforcementType
                            qtyLeft = game.Data.SFObj(sfNr).Qty
                            peopleNr = game.Data.SFObj(sfNr).People
                            peopleCulture = game.Data.PeopleObj(peopleNr).tv0
                            hqPeopleType = game.Data.PeopleObj(peopleNr).tv1
                            If hqPeopleType >= 11 And hqPeopleType <= 19 Then
                                libId = game.Data.SFTypeObj(hqSfType).LibId.id
                                libName = ""
                                hqTroopSlot = 0
                                If game.Data.SFTypeObj(hqSfType).LibId.libSlot > -1 Then
                                    libName = game.Data.LibraryObj(game.Data.SFTypeObj(hqSfType).LibId.libSlot).name
                                    hqTroopSlot = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).GetData2(0, libId, 1, libName, 2)))
                                End If
                                ' A troop type without a library row falls back to its UnitGroup
                                ' for its slot, using the same mapping as the shortfall pass.
                                If hqTroopSlot <= 0 Then
                                    If game.Data.SFTypeObj(hqSfType).UnitGroup = 0 Then hqTroopSlot = 1
                                    If game.Data.SFTypeObj(hqSfType).UnitGroup = 2 Then hqTroopSlot = 2
                                    If game.Data.SFTypeObj(hqSfType).UnitGroup = 1 Then hqTroopSlot = 3
                                    If game.Data.SFTypeObj(hqSfType).UnitGroup = 3 Then hqTroopSlot = 4
                                End If

                                addedAi = True
                                Do While addedAi And qtyLeft > 0
                                    addedAi = False
                                    If hqTroopSlot > 0 And reinfType > -1 Then
                                        For ss = 0 To progressbarUnitCalc.Counter
                                            unitNr = progressbarUnitCalc.Id(ss)
                                            hisUnit = game.Data.UnitObj(unitNr).Historical

                                            If hisUnit > -1 And progressbarUnitCalc.Weight(ss) > 0 And qtyLeft > 0 AndAlso progressbarUnitCalc.Data1(ss) = reinfType Then
                                                ' The unit's culture comes from his var 12. When
                                                ' that is unset, the people of its first
                                                ' subformation are used.
                                                unitCulture = game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(12)
                                                If game.Data.UnitObj(unitNr).SFCount > -1 And unitCulture < 1 Then
                                                    unitCulture = game.Data.PeopleObj(game.Data.SFObj(game.Data.UnitObj(unitNr).SFList(0)).People).tv0
                                                End If
                                                If unitCulture = peopleCulture Then
                                                    qtyLeft = qtyLeft - 1
                                                    progressbarUnitCalc.Weight(ss) = progressbarUnitCalc.Weight(ss) - 1
                                                    addedAi = True
                                                End If
                                            End If
                                        Next
                                    End If
                                Loop
                            End If
                        Next
                    End If
                End If
            End If

            ' Entries whose weight the HQ stock cancelled are removed, so that only real shortfall
            ' reaches refilling.
            progressbarUnitCalc.removeWeight0orLower()
            cadetUnitsProgress.removeWeight0orLower()
            progressbarUnitCalc2(2).removeWeight0orLower()
            progressbarUnitCalc2(3).removeWeight0orLower()
            progressbarUnitCalc2(4).removeWeight0orLower()

            ' maxMainSize is the minimum model age in rounds. Politics with a feudal regime and a
            ' dynasty zone lowers it to 30, 25, 20 or 15 for feudal levels 1, 2, 3 and 4 or more.
            ' Law 401 subtracts another 15, floored at 0. The same value is passed to the
            ' upgrade-chance helper.
            maxMainSize = 30

            feudalLevel = CInt(Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, hed.regid, 1, "feudalLevel", 2)))
            zoneDynasty = CInt(Val(game.Data.StringListObj(hed.slotZoneKeys).GetData2(0, hed.zoneId, 1, "dynasty", 2)))

            foundFeudal = False
            If game.EventRelatedObj.Helper_PolticsEnabled() Then
                If feudalLevel > 0 And zoneDynasty > 0 Then
                    If feudalLevel = 1 Then
                        maxMainSize = 30
                    End If
                    If feudalLevel = 2 Then
                        maxMainSize = 25
                    End If
                    If feudalLevel = 3 Then
                        maxMainSize = 20
                    End If
                    If feudalLevel >= 4 Then
                        maxMainSize = 15
                    End If
                    foundFeudal = True
                End If
            End If

            If masterRegime Then
                maxMainSize = maxMainSize - 15
            End If
            If 0 > maxMainSize Then
                maxMainSize = 0
            End If
            modelList = New SimpleList
            ' Refilling needs some shortfall. For regime type 1 it also needs the location HQ,
            ' because refills are placed into that HQ.
            If (progressbarUnitCalc.Counter > -1 Or progressbarUnitCalc2(2).Counter > -1 Or progressbarUnitCalc2(3).Counter > -1 Or progressbarUnitCalc2(4).Counter > -1) And (Not (hed.regtype = 1) Or hqUnit > -1) Then
                ' Culture group 105 and groups 121–129 never build a model list, so their refills
                ' always draw from troop rows.
                If Not (cultureGroup = 105) And Not (cultureGroup >= 121 And cultureGroup <= 129) Then
                    protectorId = CInt(Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, hed.regid, 1, "protector", 2)))
                    masterId = CInt(Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, hed.regid, 1, "master", 2)))

                    ' Models are taken from this regime when it has type 1, otherwise from its
                    ' master, otherwise from its protector. With none of these the owner filter is
                    ' -1.
                    modelRegime = -1
                    If hed.regtype = 1 Then
                        modelRegime = hed.regid
                    ElseIf masterId > 0 Then
                        modelRegime = masterId
                    ElseIf protectorId > 0 Then
                        modelRegime = protectorId
                    End If
                    For aj = 0 To game.Data.StringListObj(hed.slotModels).Length
                        modelOwner = CInt(Val(game.Data.StringListObj(hed.slotModels).Data(aj, 2)))
                        If modelOwner = modelRegime Then
                            modelSfId = CInt(Val(game.Data.StringListObj(hed.slotModels).Data(aj, 5)))
                            If modelSfId > 0 Then
                                modelId = CInt(Val(game.Data.StringListObj(hed.slotModels).Data(aj, 0)))
                                modelType = CInt(Val(game.Data.StringListObj(hed.slotModels).Data(aj, 1)))
                                ' Model types 23, 33, 35 and 51 or higher are left out, except 132
                                ' and 133.
                                If Not (modelType = 33 Or modelType = 35 Or modelType = 23 Or modelType >= 51) Or (modelType = 132 Or modelType = 133) Then
                                    timeRound = CInt(Val(game.Data.StringListObj(hed.slotModels).Data(aj, 10)))
                                    If timeRound < 1 Then timeRound = 1
                                    modelValue = CInt(Val(game.Data.StringListObj(hed.slotModels).Data(aj, 4)))
                                    modelSfType = game.HandyFunctionsObj.GetSFTypeByID(modelSfId)
                                    ' A model needs at least maxMainSize rounds since its round
                                    ' column (read as at least 1). Its SF type must also reach
                                    ' dynastyCase, or belong to a UnitGroup above 1. Infantry
                                    ' (group 0) additionally needs MoveType 1. The weight is value
                                    ' × round, so value 5 from round 10 weighs 50. Data1 carries
                                    ' the reinforcement type.
                                    If game.Data.Round - timeRound >= maxMainSize AndAlso (game.Data.SFTypeObj(modelSfType).SFTypeVar(42) >= dynastyCase Or game.Data.SFTypeObj(modelSfType).UnitGroup > 1) Then
                                        condMet = False
                                        If game.Data.SFTypeObj(modelSfType).UnitGroup = 0 And game.Data.SFTypeObj(modelSfType).MoveType = 1 Then
                                            condMet = True
                                        End If
                                        If game.Data.SFTypeObj(modelSfType).UnitGroup = 2 Then
                                            condMet = True
                                        End If
                                        If game.Data.SFTypeObj(modelSfType).UnitGroup = 1 Then
                                            condMet = True
                                        End If
                                        If game.Data.SFTypeObj(modelSfType).UnitGroup = 3 Then
                                            condMet = True
                                        End If
                                        If condMet Then
                                            x2 = modelValue * timeRound
                                            modelList.Add(modelSfType, x2, game.Data.SFTypeObj(modelSfType).ReinforcementType, 0, 0, 0, 0, True, False)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next

                    ' Weights are reshaped after Sort. Feudal level 1 gives every model the
                    ' average weight. Level 2 gives three times the average plus a quarter of its
                    ' own weight, so average 40 and own 20 give 125. Level 3 gives the average
                    ' plus half its own. Level 4 or higher keeps the weights. Law 401 alone
                    ' flattens all weights to the average.
                    If foundFeudal And modelList.Counter > -1 Then
                        modelList.Sort()
                        x2 = CInt(modelList.totalWeight() / (modelList.Counter + 1))
                        For aj = 0 To modelList.Counter
                            If feudalLevel = 1 Then
                                modelList.Weight(aj) = x2
                            End If
                            If feudalLevel = 2 Then
                                modelList.Weight(aj) = CInt(x2 * 3 + modelList.Weight(aj) / 4)
                            End If
                            If feudalLevel = 3 Then
                                modelList.Weight(aj) = CInt(x2 * 1 + modelList.Weight(aj) / 2)
                            End If
                        Next
                    ElseIf masterRegime Then
                        modelList.Sort()
                        x2 = CInt(modelList.totalWeight() / Math.Max(1, modelList.Counter + 1))
                        For aj = 0 To modelList.Counter
                            modelList.Weight(aj) = x2
                        Next
                    Else
                        ' Without a feudal or master rule, each position of the sorted modelList
                        ' takes the weight found at that same position in a clone ordered by
                        ' ReverseSort.
                        Dim cadetUnitsProgress2 As New SimpleList
                        cadetUnitsProgress2 = modelList.Clone()
                        cadetUnitsProgress2.ReverseSort()
                        modelList.Sort()
                        For aj = 0 To modelList.Counter
                            modelList.Weight(aj) = cadetUnitsProgress2.Weight(aj)
                        Next
                    End If
                End If

                'this marks the moveprediction time in tempvalue with 9999 when it can't be reached.
                game.HandyFunctionsObj.MakeMovePrediction2(hed.reg, 10, 0, 9000, x, y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
                ' With ZeroPop set, the grid that the checks below read is redimensioned right
                ' after the prediction is made.
                If zeroPop > 0 Then
                    game.HandyFunctionsObj.RedimTempValue(0, Nothing)
                End If

                logFirst = True
                keepFilling = True
                If hed.regtype = 1 Then
                    ' For regime type 1 every refill lands in the HQ. If the HQ hex cannot be
                    ' reached from the zone hex, no refilling happens at all.
                    If game.EditObj.TempValue(0).Value(game.Data.UnitObj(hqUnit).X, game.Data.UnitObj(hqUnit).Y) >= 9999 Then
                        keepFilling = False
                    End If
                End If
                ' Each pass adds at most one troop per shortfall entry and runs again only while
                ' some troop was added. The loop therefore ends once the pools run dry, the
                ' shortfall is covered, or no troop type qualifies. logFirst limits the shortfall
                ' log to the first pass.
                Do While keepFilling
                    keepFilling = False
                    cadetUnitsProgress.removeWeight0orLower()
                    progressbarUnitCalc.removeWeight0orLower()
                    progressbarUnitCalc2(2).removeWeight0orLower()
                    progressbarUnitCalc2(3).removeWeight0orLower()
                    progressbarUnitCalc2(4).removeWeight0orLower()
                    If hed.militiaManpower > 0 Or hed.militiaEquipment > 0 Then
                        For ai = 0 To progressbarUnitCalc.Counter
                            unitNr = progressbarUnitCalc.Id(ai)
                            ' A unit the prediction marks 9999 cannot be reached from the zone hex
                            ' and is left unrefilled.
                            If game.EditObj.TempValue(0).Value(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y) < 9999 Then
                                hisUnit = game.Data.UnitObj(unitNr).Historical
                                unitGroup = game.Data.SFTypeObj(progressbarUnitCalc.Data2(ai)).UnitGroup
                                ' Infantry shortfalls (UnitGroup 0) draw on the manpower pool and
                                ' all other groups draw on equipment, so each entry needs stock in
                                ' its own pool.
                                If progressbarUnitCalc.Weight(ai) > 0 And ((unitGroup = 0 And hed.militiaManpower > 0) Or (unitGroup > 0 And hed.militiaEquipment > 0)) Then
                                    ' For each reinforcement type, notes whether some qualifying
                                    ' troop row has level equal to dynastyCase (exactLevel) and
                                    ' which level is highest (maxLevel). Rows must match the
                                    ' culture group and dynasty, or be generic when dynasty limits
                                    ' are off. They must also share this entry's reinforcement
                                    ' type and pass their logic strings.
                                    ReDim exactLevel(game.Data.ReinfCounter + 2)
                                    ReDim maxLevel(game.Data.ReinfCounter + 2)
                                    For aj = 0 To game.Data.ReinfCounter
                                        exactLevel(aj) = False
                                    Next
                                    For aj = 0 To game.Data.StringListObj(hed.slotMilitiaTroops).Length
                                        troopId = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 0)))
                                        troopGroup = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 2)))
                                        troopCulture = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 3)))
                                        troopWeight = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 4)))
                                        If CInt(Val(game.Data.Designer)) >= 199 Then
                                            troopDynasty = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 7)))
                                        Else
                                            troopDynasty = 0
                                        End If
                                        If troopDynasty = 0 And normalDynastyLimit Then
                                            troopDynasty = -1
                                        End If
                                        troopName = game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 1)
                                        If troopName = "" Then
                                            troopName = "Shadow Troops"
                                        End If
                                        x2 = game.Data.FindSFType(troopName, troopId)
                                        If (True Or troopGroup = 1 Or troopGroup = -1) AndAlso ((troopCulture = cultureGroup And ((troopDynasty > 0 And troopDynasty = dynasty) Or (dynasty = 0 And troopDynasty = 0))) Or (troopCulture = -1 And Not normalDynastyLimit)) AndAlso game.Data.SFTypeObj(x2).ReinforcementType = progressbarUnitCalc.Data1(ai) Then
                                            logicResult = 1
                                            logicString = game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 5)
                                            ' Column 5 logic is checked for regime type 1, and
                                            ' column 6 for regime types 2 and up or when usedAi is
                                            ' set. When both apply, column 6 decides. A string of
                                            ' one character or less counts as passed. Only a
                                            ' result of 1 accepts the row.
                                            If logicString.Length > 1 And hed.regtype = 1 Then
                                                logicResult = Me.CheckLogicStringStart(game.Data.StringListObj(hed.slotFlags).ID, game.Data.StringListObj(hed.slotFlagInstructions).ID, logicString, 0, Nothing)
                                            End If
                                            If game.Data.StringListObj(hed.slotMilitiaTroops).Width >= 6 Then
                                                logicString = game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 6)
                                                If logicString.Length > 1 And (usedAi Or hed.regtype >= 2) Then
                                                    logicResult = Me.CheckLogicStringStart(game.Data.StringListObj(hed.slotFlags).ID, game.Data.StringListObj(hed.slotFlagInstructions).ID, logicString, 0, Nothing)
                                                End If
                                            End If
                                            If logicResult = 1 Then
                                                If game.Data.SFTypeObj(x2).SFTypeVar(42) = dynastyCase Then
                                                    exactLevel(game.Data.SFTypeObj(x2).ReinforcementType) = True
                                                End If
                                                If game.Data.SFTypeObj(x2).SFTypeVar(42) > maxLevel(game.Data.SFTypeObj(x2).ReinforcementType) Then
                                                    maxLevel(game.Data.SFTypeObj(x2).ReinforcementType) = game.Data.SFTypeObj(x2).SFTypeVar(42)
                                                End If
                                            End If
                                        End If
                                    Next
                                    ' x2 here is the culture group from column 10 of the unit's
                                    ' own template row, and militiaUnitDynasty comes from column
                                    ' 14. Troop rows are matched to the unit being refilled, not
                                    ' to the zone culture.
                                    x2 = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).GetData(0, game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(11), 10)))
                                    militiaUnitDynasty = 0
                                    If CInt(Val(game.Data.Designer)) >= 199 Then
                                        militiaUnitDynasty = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).GetData(0, game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(11), 14)))
                                    End If
                                    troopChoices = New SimpleList
                                    For ss = 0 To game.Data.StringListObj(hed.slotMilitiaTroops).Length
                                        ' Troop rows with a positive group are accepted when they
                                        ' are generic (culture -1) or match the unit's template
                                        ' group and dynasty. A row also needs the entry's
                                        ' reinforcement type and a level equal to dynastyCase.
                                        ' When no row has that exact level, the row must have the
                                        ' highest level found. Example: dynastyCase 22 with levels
                                        ' 0 and 21 available accepts only the level-21 rows.
                                        If CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(ss, 2))) > 0 AndAlso (CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(ss, 3))) = -1 Or (CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(ss, 3))) = x2 And ((CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(ss, 7))) = 0 And militiaUnitDynasty = 0) Or (militiaUnitDynasty > 0 And militiaUnitDynasty = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(ss, 7))))))) Then
                                            logicResult = 1
                                            logicString = game.Data.StringListObj(hed.slotMilitiaTroops).Data(ss, 5)
                                            If logicString.Length > 1 And hed.regtype = 1 Then
                                                logicResult = Me.CheckLogicStringStart(game.Data.StringListObj(hed.slotFlags).ID, game.Data.StringListObj(hed.slotFlagInstructions).ID, logicString, 0, Nothing)
                                            End If
                                            If game.Data.StringListObj(hed.slotMilitiaTroops).Width >= 6 Then
                                                logicString = game.Data.StringListObj(hed.slotMilitiaTroops).Data(ss, 6)
                                                If logicString.Length > 1 And (usedAi Or hed.regtype >= 2) Then
                                                    logicResult = Me.CheckLogicStringStart(game.Data.StringListObj(hed.slotFlags).ID, game.Data.StringListObj(hed.slotFlagInstructions).ID, logicString, 0, Nothing)
                                                End If
                                            End If
                                            If logicResult = 1 Then
                                                choiceId = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(ss, 0)))
                                                choiceName = game.Data.StringListObj(hed.slotMilitiaTroops).Data(ss, 1)
                                                If choiceName = "" Then
                                                    choiceName = "Shadow Troops"
                                                End If
                                                choiceType = game.Data.FindSFType(choiceName, choiceId)
                                                If game.Data.SFTypeObj(choiceType).ReinforcementType = progressbarUnitCalc.Data1(ai) AndAlso (game.Data.SFTypeObj(choiceType).SFTypeVar(42) = dynastyCase Or (maxLevel(game.Data.SFTypeObj(choiceType).ReinforcementType) = game.Data.SFTypeObj(choiceType).SFTypeVar(42) And Not exactLevel(game.Data.SFTypeObj(choiceType).ReinforcementType))) Then
                                                    troopChoices.AddWeight(choiceType, CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(ss, 4))), 0, 0, 0, 0, 0, True, False, False)
                                                End If
                                            End If
                                        End If
                                    Next
                                    ' Without models, the troop row is picked by weight. With
                                    ' models, an upgrade roll of upgradeChance·5 per mille chooses
                                    ' a model of the same reinforcement type instead. Chance 40
                                    ' gives 20 percent. A miss, or no model of that type, falls
                                    ' back to the troop rows.
                                    If troopChoices.Counter > -1 Then
                                        If modelList.Counter = -1 Then
                                            x2 = troopChoices.GetRandomIdbasedOnWeight()
                                        Else
                                            upgradeChance = Helper_GetMilitiaUpgradeChanceForZoneInPromilage1000s(hed, unitNr, maxMainSize)
                                            If upgradeChance * 5 > RandyNumber.Next(0, 1000) Then
                                                x2 = modelList.GetRandomIdbasedOnWeightWithSpecificData1(progressbarUnitCalc.Data1(ai))
                                                If x2 = -1 Then
                                                    x2 = troopChoices.GetRandomIdbasedOnWeight()
                                                End If
                                            Else
                                                x2 = troopChoices.GetRandomIdbasedOnWeight()
                                            End If
                                        End If
                                        If logFirst Then
                                            game.Data.UnitObj(unitNr).AddLog(1, game.Data.SFTypeObj(x2).ReinforcementType, 0, progressbarUnitCalc.Weight(ai))
                                        End If
                                        peopleNr = Helper_GetPeople(cultureId, PeopleType.Militia, True, x2)
                                        ' Regime type 1 puts the new troop into the location HQ
                                        ' with maxXpForTroop. Other types put it straight into the
                                        ' unit with XP argument 20 and log it there.
                                        If hed.regtype = 1 Then
                                            game.HandyFunctionsObj.AddTroops3(hqUnit, x2, peopleNr, 1, maxXpForTroop, 100, 100, 50, -1, 0, 0, 0, -1, 0, 100)
                                        Else
                                            game.HandyFunctionsObj.AddTroops3(unitNr, x2, peopleNr, 1, 20, 100, 100, 50, -1, 0, 0, 0, -1, 0, 100)
                                            game.Data.UnitObj(unitNr).AddLog(2, game.Data.SFTypeObj(x2).ReinforcementType, 0, 1)
                                        End If
                                        replacements = CInt(Val(game.Data.StringListObj(hed.slotZoneKeys).GetData2(0, hed.zoneId, 1, "manpowerReplacements", 2)))
                                        replacements = replacements + game.Data.SFTypeObj(x2).Ratio
                                        game.Data.StringListObj(hed.slotZoneKeys).SetData2(0, hed.zoneId, 1, "manpowerReplacements", 2, replacements, True)
                                        ' One troop is added per pick. It costs one pool point
                                        ' from the pool matching the unit group and removes one
                                        ' from the entry's remaining shortfall.
                                        keepFilling = True
                                        If unitGroup = 0 Then
                                            hed.militiaManpower = hed.militiaManpower - 1
                                        Else
                                            hed.militiaEquipment = hed.militiaEquipment - 1
                                        End If
                                        ' Population drops only for human-controlled regimes on a
                                        ' human turn, in a real zone and after round 0. AI regimes
                                        ' recruit without losing population.
                                        If game.Data.Turn > -1 AndAlso (Not game.Data.RegimeObj(hed.reg).AI And hed.zoneId > 0 And Not game.Data.RegimeObj(game.Data.Turn).AI And game.Data.Round > 0) Then
                                            hed.pop = hed.pop - 1
                                        End If
                                        progressbarUnitCalc.Weight(ai) = progressbarUnitCalc.Weight(ai) - 1
                                    End If
                                End If
                            End If
                        Next
                        ' Equipment slots 2–4 are refilled from progressbarUnitCalc2, one list per
                        ' slot. Troop rows must be in that slot or generic. When models exist one
                        ' is always used, chosen only by weight with no roll and no reinforcement
                        ' type check. A troop is added only while the entry's Data4 stays
                        ' positive, and Data4 is lowered along with Weight.
                        For aj = 2 To 4
                            For ai = 0 To progressbarUnitCalc2(aj).Counter
                                unitNr = progressbarUnitCalc2(aj).Id(ai)
                                If game.EditObj.TempValue(0).Value(game.Data.UnitObj(unitNr).X, game.Data.UnitObj(unitNr).Y) < 9999 Then
                                    hisUnit = game.Data.UnitObj(unitNr).Historical
                                    If progressbarUnitCalc2(aj).Weight(ai) > 0 And hed.militiaEquipment > 0 Then
                                        ReDim exactLevel2(game.Data.ReinfCounter + 2)
                                        ReDim maxLevel2(game.Data.ReinfCounter + 2)
                                        For k = 0 To game.Data.ReinfCounter
                                            exactLevel2(k) = False
                                        Next
                                        For k = 0 To game.Data.StringListObj(hed.slotMilitiaTroops).Length
                                            troopId = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(k, 0)))
                                            troopGroup = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(k, 2)))
                                            troopCulture = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(k, 3)))
                                            troopWeight = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(k, 4)))
                                            If CInt(Val(game.Data.Designer)) >= 199 Then
                                                troopDynasty = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(k, 7)))
                                            Else
                                                troopDynasty = 0
                                            End If
                                            If troopDynasty = 0 And normalDynastyLimit Then
                                                troopDynasty = -1
                                            End If
                                            troopName = game.Data.StringListObj(hed.slotMilitiaTroops).Data(k, 1)
                                            If troopName = "" Then
                                                troopName = "Shadow Troops"
                                            End If
                                            x2 = game.Data.FindSFType(troopName, troopId)
                                            If (troopGroup = aj Or troopGroup = -1) AndAlso ((troopCulture = cultureGroup And ((troopDynasty > 0 And troopDynasty = dynasty) Or (dynasty = 0 And troopDynasty = 0))) Or (troopCulture = -1 And Not normalDynastyLimit)) Then
                                                logicResult = 1
                                                logicString = game.Data.StringListObj(hed.slotMilitiaTroops).Data(k, 5)
                                                If logicString.Length > 1 And hed.regtype = 1 Then
                                                    logicResult = Me.CheckLogicStringStart(game.Data.StringListObj(hed.slotFlags).ID, game.Data.StringListObj(hed.slotFlagInstructions).ID, logicString, 0, Nothing)
                                                End If
                                                If game.Data.StringListObj(hed.slotMilitiaTroops).Width >= 6 Then
                                                    logicString = game.Data.StringListObj(hed.slotMilitiaTroops).Data(k, 6)
                                                    If logicString.Length > 1 And (usedAi Or hed.regtype >= 2) Then
                                                        logicResult = Me.CheckLogicStringStart(game.Data.StringListObj(hed.slotFlags).ID, game.Data.StringListObj(hed.slotFlagInstructions).ID, logicString, 0, Nothing)
                                                    End If
                                                End If
                                                If logicResult = 1 Then
                                                    If game.Data.SFTypeObj(x2).SFTypeVar(42) = dynastyCase Then
                                                        exactLevel2(game.Data.SFTypeObj(x2).ReinforcementType) = True
                                                    End If
                                                    If game.Data.SFTypeObj(x2).SFTypeVar(42) > maxLevel2(game.Data.SFTypeObj(x2).ReinforcementType) Then
                                                        maxLevel2(game.Data.SFTypeObj(x2).ReinforcementType) = game.Data.SFTypeObj(x2).SFTypeVar(42)
                                                    End If
                                                End If
                                            End If
                                        Next
                                        ' x2 and militiaUnitDynasty2 again come from the unit's
                                        ' template row, columns 10 and 14.
                                        x2 = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).GetData(0, game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(11), 10)))
                                        militiaUnitDynasty2 = 0
                                        If CInt(Val(game.Data.Designer)) >= 199 Then
                                            militiaUnitDynasty2 = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).GetData(0, game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(11), 14)))
                                        End If
                                        troopChoices2 = New SimpleList
                                        For ss = 0 To game.Data.StringListObj(hed.slotMilitiaTroops).Length
                                            If CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(ss, 2))) = aj AndAlso (CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(ss, 3))) = -1 Or (CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(ss, 3))) = x2 And ((CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(ss, 7))) = 0 And militiaUnitDynasty2 = 0) Or (militiaUnitDynasty2 > 0 And militiaUnitDynasty2 = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(ss, 7))))))) Then
                                                logicResult = 1
                                                logicString = game.Data.StringListObj(hed.slotMilitiaTroops).Data(ss, 5)
                                                If logicString.Length > 1 And hed.regtype = 1 Then
                                                    logicResult = Me.CheckLogicStringStart(game.Data.StringListObj(hed.slotFlags).ID, game.Data.StringListObj(hed.slotFlagInstructions).ID, logicString, 0, Nothing)
                                                End If
                                                If game.Data.StringListObj(hed.slotMilitiaTroops).Width >= 6 Then
                                                    logicString = game.Data.StringListObj(hed.slotMilitiaTroops).Data(ss, 6)
                                                    If logicString.Length > 1 And (usedAi Or hed.regtype >= 2) Then
                                                        logicResult = Me.CheckLogicStringStart(game.Data.StringListObj(hed.slotFlags).ID, game.Data.StringListObj(hed.slotFlagInstructions).ID, logicString, 0, Nothing)
                                                    End If
                                                End If
                                                If logicResult = 1 Then
                                                    choiceId = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(ss, 0)))
                                                    choiceName = game.Data.StringListObj(hed.slotMilitiaTroops).Data(ss, 1)
                                                    If choiceName = "" Then
                                                        choiceName = "Shadow Troops"
                                                    End If
                                                    choiceType = game.Data.FindSFType(choiceName, choiceId)
                                                    If game.Data.SFTypeObj(choiceType).SFTypeVar(42) = dynastyCase Or (maxLevel2(game.Data.SFTypeObj(choiceType).ReinforcementType) = game.Data.SFTypeObj(choiceType).SFTypeVar(42) And Not exactLevel2(game.Data.SFTypeObj(choiceType).ReinforcementType)) Then
                                                        troopChoices2.AddWeight(choiceType, CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(ss, 4))), 0, 0, 0, 0, 0, True, False, False)
                                                    End If
                                                End If
                                            End If
                                        Next
                                        If troopChoices2.Counter > -1 Then
                                            If modelList.Counter > -1 Then
                                                x2 = modelList.GetRandomIdbasedOnWeight()
                                            Else
                                                x2 = troopChoices2.GetRandomIdbasedOnWeight()
                                            End If
                                            ' People for these refills come from the template's
                                            ' culture group column when Designer is 199 or more,
                                            ' and otherwise from culture 0.
                                            If CInt(Val(game.Data.Designer)) >= 199 Then
                                                militiaCulture = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).GetData(0, game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(11), 10)))
                                            Else
                                                militiaCulture = 0
                                            End If
                                            peopleNr = Helper_GetPeople(militiaCulture, PeopleType.Militia, True, x2)
                                            If logFirst Then
                                                game.Data.UnitObj(unitNr).AddLog(1, game.Data.SFTypeObj(x2).ReinforcementType, 0, progressbarUnitCalc2(aj).Data4(ai))
                                            End If
                                            If progressbarUnitCalc2(aj).Data4(ai) > 0 Then
                                                If hed.regtype = 1 Then
                                                    game.HandyFunctionsObj.AddTroops3(hqUnit, x2, peopleNr, 1, maxXpForTroop, 100, 100, 50, -1, 0, 0, 0, -1, 0, 100)
                                                Else
                                                    game.HandyFunctionsObj.AddTroops3(unitNr, x2, peopleNr, 1, 20, 100, 100, 50, -1, 0, 0, 0, -1, 0, 100)
                                                    game.Data.UnitObj(unitNr).AddLog(2, game.Data.SFTypeObj(x2).ReinforcementType, 0, 1)
                                                End If
                                                replacements = CInt(Val(game.Data.StringListObj(hed.slotZoneKeys).GetData2(0, hed.zoneId, 1, "equipmentReplacements", 2)))
                                                replacements = replacements + game.Data.SFTypeObj(x2).Ratio
                                                game.Data.StringListObj(hed.slotZoneKeys).SetData2(0, hed.zoneId, 1, "equipmentReplacements", 2, replacements, True)
                                                keepFilling = True
                                                hed.militiaEquipment = hed.militiaEquipment - 1
                                                If game.Data.Turn > -1 AndAlso (Not game.Data.RegimeObj(hed.reg).AI And hed.zoneId > 0 And Not game.Data.RegimeObj(game.Data.Turn).AI And game.Data.Round > 0) Then
                                                    hed.pop = hed.pop - 1
                                                End If
                                                progressbarUnitCalc2(aj).Weight(ai) = progressbarUnitCalc2(aj).Weight(ai) - 1
                                                progressbarUnitCalc2(aj).Data4(ai) = progressbarUnitCalc2(aj).Data4(ai) - 1
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Next
                    End If
                    ' Only the first pass logs shortfall, since later passes see lists already
                    ' reduced by the troops just added.
                    logFirst = False
                Loop
            End If
        End If

        Dim wantedSize As Integer
        Dim sizeAvailable As Boolean
        Dim allChoices As SimpleList
        Dim unitTroops As SimpleList
        Dim troopList As SimpleList
        Dim reversedModels As SimpleList
        Dim maxMainSize2 As Integer
        Dim foundFeudal2 As Boolean
        Dim logicResult2 As Integer
        Dim logicString2 As String
        Dim exactLevel3() As Boolean
        Dim maxLevel3() As Integer
        Dim protectorId2 As Integer
        Dim masterId2 As Integer
        Dim modelRegime2 As Integer
        Dim modelType2 As Integer
        Dim upgradeChance2 As Integer
        Dim rebelCulture As Integer
        Dim extraSet1 As Integer
        Dim extraSet2 As Integer
        Dim extraSet3 As Integer
        Dim extraSet4 As Integer
        Dim popBefore As Integer
        Dim tr As Coordinate

        ' Each pass may raise one unit. Non-rebels keep looping while a unit was raised, so they
        ' stop once nothing affordable remains. Rebels stop after one pass. hasFleetInSeaZone
        ' prevents any unit from being raised.
        tryAgain = True
        regimeId = hed.regid
        If rebels Then
            regimeId = rebelRegimeId
        End If
        regimeNr = game.HandyFunctionsObj.GetRegimeByID(regimeId)
        loopCount = 0
        If hasFleetInSeaZone Then
            tryAgain = False
        End If
        Do While tryAgain
            tryAgain = False
            loopCount = loopCount + 1
            wantedSize = 3
            militiaUnitCount = 0
            ' Militia units already homed in this zone, counted for the unit's regime. The count
            ' shapes template size and seeds the template pick, and it grows by one per unit
            ' raised in earlier passes.
            For ai = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(ai).PreDef = -1 And game.Data.UnitObj(ai).Regime = regimeNr Then
                    hisUnit = game.Data.UnitObj(ai).Historical
                    If hisUnit > -1 AndAlso game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(11) > 0 AndAlso game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(51) = hed.zoneId Then
                        militiaUnitCount = militiaUnitCount + 1
                    End If
                End If
            Next
            If militiaUnitCount > 0 And t = 0 And s = 0 Then
                t = 1
            End If
            If Not rebels Then
                ' The wanted template size comes from the average of current militia power and the
                ' cap: up to 100 gives 2, up to 300 gives 3, beyond that 4. More than 4 units push
                ' size 2 up to 3, more than 10 push 3 up to 4, and 2 or fewer pull 4 down to 3.
                ' Example: power 150 and cap 90 average 120, giving 3. With 11 units that becomes
                ' 4. Rebels keep the preset 3.
                x2 = CInt((zoneMilitiaPower + maxMilitiaSize) / 2)
                If x2 <= 100 Then
                    wantedSize = 2
                ElseIf x2 <= 300 Then
                    wantedSize = 3
                Else
                    wantedSize = 4
                End If
                If militiaUnitCount > 4 And wantedSize = 2 Then
                    wantedSize = 3
                End If
                If militiaUnitCount > 10 And wantedSize = 3 Then
                    wantedSize = 4
                End If
                If militiaUnitCount <= 2 And wantedSize = 4 Then
                    wantedSize = 3
                End If
            End If
            ' Records whether any non-rebel template of this culture group and dynasty has the
            ' wanted size. When none exists, off-size templates may be chosen freely.
            sizeAvailable = False
            If cultureGroup > -1 Then
                For ai = 0 To game.Data.StringListObj(hed.slotMilitiaUnits).Length
                    unitSize = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 2)))
                    needManpower = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 6)))
                    needEquipment1 = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 7)))
                    needEquipment2 = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 8)))
                    needEquipment3 = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 9)))
                    unitCultureGroup = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 10)))
                    unitWeight = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 11)))
                    unitRebelCode = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 13)))
                    If CInt(Val(game.Data.Designer)) >= 199 Then
                        unitDynasty = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 14)))
                    Else
                        unitDynasty = 0
                    End If
                    If unitDynasty = 0 And normalDynastyLimit Then
                        unitDynasty = -1
                    End If
                    If (unitCultureGroup = cultureGroup And unitRebelCode < 1) AndAlso (unitSize = wantedSize And ((unitDynasty = 0 And dynasty = 0) Or (unitDynasty > 0 And unitDynasty = dynasty))) Then
                        sizeAvailable = True
                    End If
                Next
            End If
            unitChoices = New SimpleList
            allChoices = New SimpleList
            If cultureGroup > -1 Then
                For ai = 0 To game.Data.StringListObj(hed.slotMilitiaUnits).Length
                    unitSize = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 2)))
                    needManpower = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 6)))
                    needEquipment1 = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 7)))
                    needEquipment2 = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 8)))
                    needEquipment3 = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 9)))
                    unitCultureGroup = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 10)))
                    unitWeight = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 11)))
                    unitRebelCode = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 13)))
                    If CInt(Val(game.Data.Designer)) >= 199 Then
                        unitDynasty = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 14)))
                    Else
                        unitDynasty = 0
                    End If
                    If unitDynasty = 0 And normalDynastyLimit Then
                        unitDynasty = -1
                    End If
                    ' Rebel templates match on rebel code, with no pool check. Culture group 202
                    ' takes the group of the first matching template, and later templates must
                    ' share that group.
                    If rebels Then
                        If unitRebelCode = unitCode Then
                            If cultureGroup = 202 Then
                                cultureGroup = unitCultureGroup
                            End If
                            If unitCultureGroup = cultureGroup Then
                                unitChoices.Add(ai, unitWeight * 1000, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    ElseIf unitCultureGroup = cultureGroup AndAlso (unitRebelCode < 1 And ((unitDynasty = 0 And dynasty = 0) Or (unitDynasty > 0 And unitDynasty = dynasty))) Then
                        If unitSize = wantedSize Then
                            allChoices.Add(ai, unitWeight * 1000, 0, 0, 0, 0, 0, True, False)
                        ElseIf militiaUnitCount < 3 Then
                            allChoices.Add(ai, unitWeight, 0, 0, 0, 0, 0, True, False)
                        ElseIf Not sizeAvailable Then
                            allChoices.Add(ai, unitWeight, 0, 0, 0, 0, 0, True, False)
                        End If
                        If needManpower <= hed.militiaManpower And needEquipment1 + needEquipment2 + needEquipment3 <= hed.militiaEquipment Then
                            If unitSize = wantedSize Then
                                unitChoices.Add(ai, unitWeight * 1000, 0, 0, 0, 0, 0, True, False)
                            ElseIf militiaUnitCount < 3 Then
                                unitChoices.Add(ai, unitWeight, 0, 0, 0, 0, 0, True, False)
                            ElseIf Not sizeAvailable Then
                                unitChoices.Add(ai, unitWeight, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    End If
                Next
            End If
            ' Stores the template id that would come next, written on the first pass only and 0
            ' when nothing is listed. The seed combines the unit count, the current regime id and
            ' GameID, and the actual pick below uses the same seed.
            If Not rebels Then
                ai = 0
                If allChoices.Counter > -1 And game.Data.Turn > -1 Then
                    ai = allChoices.GetRandomIdbasedOnWeightWithSeed(militiaUnitCount * game.Data.RegimeObj(game.Data.Turn).id + game.Data.GameID)
                    ai = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 0)))
                End If
                If loopCount = 1 Then
                    game.Data.StringListObj(hed.slotZoneKeys).SetData2(0, hed.zoneId, 1, "nextMilitaUnitId", 2, ai, True)
                End If
            End If
            ' The age limit for models is recomputed, with the same feudal and law 401 rules as
            ' the refill limit.
            If unitChoices.Counter > -1 Then
                maxMainSize2 = 30
                feudalLevel = CInt(Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, hed.regid, 1, "feudalLevel", 2)))
                zoneDynasty = CInt(Val(game.Data.StringListObj(hed.slotZoneKeys).GetData2(0, hed.zoneId, 1, "dynasty", 2)))
                foundFeudal2 = False
                If game.EventRelatedObj.Helper_PolticsEnabled() AndAlso (feudalLevel > 0 And zoneDynasty > 0) Then
                    If feudalLevel = 1 Then
                        maxMainSize2 = 30
                    End If
                    If feudalLevel = 2 Then
                        maxMainSize2 = 25
                    End If
                    If feudalLevel = 3 Then
                        maxMainSize2 = 20
                    End If
                    If feudalLevel >= 4 Then
                        maxMainSize2 = 15
                    End If
                    foundFeudal2 = True
                End If
                If masterRegime Then
                    maxMainSize2 = maxMainSize2 - 15
                End If
                If 0 > maxMainSize2 Then
                    maxMainSize2 = 0
                End If
                ' During a turn the pick is seeded, so an equal unit count gives the same choice
                ' from equal lists. Before the first turn it is plain random. ai then holds the
                ' chosen template's row.
                If game.Data.Turn > -1 Then
                    ai = unitChoices.GetRandomIdbasedOnWeightWithSeed(militiaUnitCount * game.Data.RegimeObj(game.Data.Turn).id + game.Data.GameID)
                Else
                    ai = unitChoices.GetRandomIdbasedOnWeight()
                End If
                militiaUnitId = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 0)))
                templateName = game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 1)
                unitSize = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 2)))
                smallGfx = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 3)))
                unitInfo4 = game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 4)
                unitInfo5 = game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 5)
                needManpower = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 6)))
                needEquipment1 = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 7)))
                needEquipment2 = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 8)))
                needEquipment3 = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 9)))
                unitCultureGroup = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 10)))
                unitWeight = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 11)))
                nameSlotId = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 12)))
                unitRebelCode = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).Data(ai, 13)))
                unitTroops = New SimpleList
                ' The template asks for four troop quantities: manpower and three equipment slots.
                ' Each slot is filled by its own draws.
                For ss = 1 To 4
                    If ss = 1 Then
                        troopsVal = needManpower
                    End If
                    If ss = 2 Then
                        troopsVal = needEquipment1
                    End If
                    If ss = 3 Then
                        troopsVal = needEquipment2
                    End If
                    If ss = 4 Then
                        troopsVal = needEquipment3
                    End If
                    troopList = New SimpleList
                    ' Level tallies for this slot. Troop rows of this slot or of any slot (-1)
                    ' that pass culture, dynasty and logic checks are counted, regardless of
                    ' reinforcement type.
                    ReDim exactLevel3(game.Data.ReinfCounter + 2)
                    ReDim maxLevel3(game.Data.ReinfCounter + 2)
                    For aj = 0 To game.Data.ReinfCounter
                        exactLevel3(aj) = False
                    Next
                    For aj = 0 To game.Data.StringListObj(hed.slotMilitiaTroops).Length
                        troopId = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 0)))
                        troopGroup = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 2)))
                        troopCulture = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 3)))
                        troopWeight = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 4)))
                        If CInt(Val(game.Data.Designer)) >= 199 Then
                            troopDynasty = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 7)))
                        Else
                            troopDynasty = 0
                        End If
                        If troopDynasty = 0 And normalDynastyLimit Then
                            troopDynasty = -1
                        End If
                        troopName = game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 1)
                        If troopName = "" Then
                            troopName = "Shadow Troops"
                        End If
                        x2 = game.Data.FindSFType(troopName, troopId)
                        If (troopGroup = ss Or troopGroup = -1) AndAlso ((troopCulture = cultureGroup And ((troopDynasty = 0 And dynasty = 0) Or (troopDynasty > 0 And dynasty = troopDynasty))) Or (troopCulture = -1 And Not normalDynastyLimit)) Then
                            logicResult2 = 1
                            logicString2 = game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 5)
                            If logicString2.Length > 1 And hed.regtype = 1 Then
                                logicResult2 = Me.CheckLogicStringStart(game.Data.StringListObj(hed.slotFlags).ID, game.Data.StringListObj(hed.slotFlagInstructions).ID, logicString2, 0, Nothing)
                            End If
                            If game.Data.StringListObj(hed.slotMilitiaTroops).Width >= 6 Then
                                logicString2 = game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 6)
                                If logicString2.Length > 1 And (usedAi Or hed.regtype >= 2) Then
                                    logicResult2 = Me.CheckLogicStringStart(game.Data.StringListObj(hed.slotFlags).ID, game.Data.StringListObj(hed.slotFlagInstructions).ID, logicString2, 0, Nothing)
                                End If
                            End If
                            If logicResult2 = 1 Then
                                If game.Data.SFTypeObj(x2).SFTypeVar(42) = dynastyCase Then
                                    exactLevel3(game.Data.SFTypeObj(x2).ReinforcementType) = True
                                End If
                                If game.Data.SFTypeObj(x2).SFTypeVar(42) > maxLevel3(game.Data.SFTypeObj(x2).ReinforcementType) Then
                                    maxLevel3(game.Data.SFTypeObj(x2).ReinforcementType) = game.Data.SFTypeObj(x2).SFTypeVar(42)
                                End If
                            End If
                        End If
                    Next
                    ' The first pass lists culture-specific rows of the preferred level. The
                    ' second pass adds generic rows only when the first found none, so generic
                    ' troops serve as a fallback.
                    For pass = 1 To 2
                        For aj = 0 To game.Data.StringListObj(hed.slotMilitiaTroops).Length
                            troopId = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 0)))
                            troopName = game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 1)
                            troopGroup = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 2)))
                            troopCulture = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 3)))
                            If CInt(Val(game.Data.Designer)) >= 199 Then
                                troopDynasty = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 7)))
                            Else
                                troopDynasty = 0
                            End If
                            If troopDynasty = 0 And normalDynastyLimit Then
                                troopDynasty = -1
                            End If
                            troopWeight = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 4)))
                            troopName = game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 1)
                            If troopName = "" Then
                                troopName = "Shadow Troops"
                            End If
                            x2 = game.Data.FindSFType(troopName, troopId)
                            If (troopGroup = ss Or troopGroup = -1) AndAlso ((troopCulture = cultureGroup And ((troopDynasty = 0 And dynasty = 0) Or (troopDynasty > 0 And dynasty = troopDynasty))) Or (troopCulture = -1 And Not normalDynastyLimit)) AndAlso (game.Data.SFTypeObj(x2).SFTypeVar(42) = dynastyCase Or (maxLevel3(game.Data.SFTypeObj(x2).ReinforcementType) = game.Data.SFTypeObj(x2).SFTypeVar(42) And Not exactLevel3(game.Data.SFTypeObj(x2).ReinforcementType))) Then
                                logicResult2 = 1
                                logicString2 = game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 5)
                                If logicString2.Length > 1 And hed.regtype = 1 Then
                                    logicResult2 = Me.CheckLogicStringStart(game.Data.StringListObj(hed.slotFlags).ID, game.Data.StringListObj(hed.slotFlagInstructions).ID, logicString2, 0, Nothing)
                                End If
                                If game.Data.StringListObj(hed.slotMilitiaTroops).Width >= 6 Then
                                    logicString2 = game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 6)
                                    If logicString2.Length > 1 And (usedAi Or hed.regtype >= 2) Then
                                        logicResult2 = Me.CheckLogicStringStart(game.Data.StringListObj(hed.slotFlags).ID, game.Data.StringListObj(hed.slotFlagInstructions).ID, logicString2, 0, Nothing)
                                    End If
                                End If
                                If logicResult2 = 1 Then
                                    If pass = 1 Then
                                        If troopCulture <> -1 Then
                                            troopList.Add(aj, troopWeight, 0, 0, 0, 0, 0, True, False)
                                        End If
                                    ElseIf troopCulture = -1 And troopList.Counter = -1 Then
                                        troopList.Add(aj, troopWeight, 0, 0, 0, 0, 0, True, False)
                                    End If
                                End If
                            End If
                        Next
                    Next
                    ' Builds a model list for the slot, filtered like the refill models but with
                    ' the slot's own group mapping and the regime that will own the unit.
                    modelList = New SimpleList
                    If Not (cultureGroup = 105) And Not (cultureGroup >= 121 And cultureGroup <= 129) Then
                        protectorId2 = CInt(Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, regimeId, 1, "protector", 2)))
                        masterId2 = CInt(Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, regimeId, 1, "master", 2)))
                        modelRegime2 = -1
                        If hed.regtype = 1 Then
                            modelRegime2 = regimeId
                        ElseIf masterId2 > 0 Then
                            modelRegime2 = masterId2
                        ElseIf protectorId2 > 0 Then
                            modelRegime2 = protectorId2
                        End If
                        For aj = 0 To game.Data.StringListObj(hed.slotModels).Length
                            modelOwner = CInt(Val(game.Data.StringListObj(hed.slotModels).Data(aj, 2)))
                            If modelOwner = modelRegime2 Then
                                modelSfId = CInt(Val(game.Data.StringListObj(hed.slotModels).Data(aj, 5)))
                                If modelSfId > 0 Then
                                    modelId = CInt(Val(game.Data.StringListObj(hed.slotModels).Data(aj, 0)))
                                    modelType2 = CInt(Val(game.Data.StringListObj(hed.slotModels).Data(aj, 1)))
                                    If Not (modelType2 = 33 Or modelType2 = 35 Or modelType2 = 23 Or modelType2 >= 51) Or (modelType2 = 132 Or modelType2 = 133) Then
                                        timeRound = CInt(Val(game.Data.StringListObj(hed.slotModels).Data(aj, 10)))
                                        If timeRound < 1 Then
                                            timeRound = 1
                                        End If
                                        modelValue = CInt(Val(game.Data.StringListObj(hed.slotModels).Data(aj, 4)))
                                        modelSfType = game.HandyFunctionsObj.GetSFTypeByID(modelSfId)
                                        If game.Data.Round - timeRound >= maxMainSize2 AndAlso (game.Data.SFTypeObj(modelSfType).SFTypeVar(42) >= dynastyCase Or game.Data.SFTypeObj(modelSfType).UnitGroup > 1) Then
                                            condMet = False
                                            If ss = 1 And game.Data.SFTypeObj(modelSfType).UnitGroup = 0 And game.Data.SFTypeObj(modelSfType).MoveType = 1 Then
                                                condMet = True
                                            End If
                                            If ss = 2 And game.Data.SFTypeObj(modelSfType).UnitGroup = 2 Then
                                                condMet = True
                                            End If
                                            If ss = 3 And game.Data.SFTypeObj(modelSfType).UnitGroup = 1 Then
                                                condMet = True
                                            End If
                                            If ss = 4 And game.Data.SFTypeObj(modelSfType).UnitGroup = 3 Then
                                                condMet = True
                                            End If
                                            If condMet Then
                                                x2 = modelValue * timeRound
                                                modelList.Add(modelSfType, x2, game.Data.SFTypeObj(modelSfType).ReinforcementType, 0, 0, 0, 0, True, False)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        If foundFeudal2 And modelList.Counter > -1 Then
                            modelList.Sort()
                            x2 = CInt(modelList.totalWeight() / (modelList.Counter + 1))
                            For aj = 0 To modelList.Counter
                                If feudalLevel = 1 Then
                                    modelList.Weight(aj) = x2
                                End If
                                If feudalLevel = 2 Then
                                    modelList.Weight(aj) = CInt(x2 * 3 + modelList.Weight(aj) / 4)
                                End If
                                If feudalLevel = 3 Then
                                    modelList.Weight(aj) = CInt(x2 * 1 + modelList.Weight(aj) / 2)
                                End If
                            Next
                        ElseIf masterRegime Then
                            modelList.Sort()
                            x2 = CInt(modelList.totalWeight() / Math.Max(1, modelList.Counter + 1))
                            For aj = 0 To modelList.Counter
                                modelList.Weight(aj) = x2
                            Next
                        Else
                            reversedModels = New SimpleList
                            reversedModels = modelList.Clone()
                            reversedModels.ReverseSort()
                            modelList.Sort()
                            For aj = 0 To modelList.Counter
                                modelList.Weight(aj) = reversedModels.Weight(aj)
                            Next
                        End If
                    End If
                    If troopList.Counter > -1 Then
                        ' One draw per required troop. With models present, an upgradeChance2·10
                        ' per mille roll takes a model SF type directly, so chance 30 gives 30
                        ' percent. Otherwise a troop row is drawn and resolved through FindSFType.
                        ' Draws of the same type pile up as one entry with a summed weight.
                        For n = 1 To troopsVal
                            If modelList.Counter = -1 Then
                                aj = troopList.GetRandomIdbasedOnWeight()
                                troopId = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 0)))
                                troopName = game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 1)
                                If troopName = "" Then
                                    troopName = "Shadow Troops"
                                End If
                                x2 = game.Data.FindSFType(troopName, troopId)
                            Else
                                upgradeChance2 = Helper_GetMilitiaUpgradeChanceForZoneInPromilage1000s(hed, -1, maxMainSize2)
                                If upgradeChance2 * 10 > RandyNumber.Next(0, 1000) Then
                                    x2 = modelList.GetRandomIdbasedOnWeight()
                                Else
                                    aj = troopList.GetRandomIdbasedOnWeight()
                                    troopId = CInt(Val(game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 0)))
                                    troopName = game.Data.StringListObj(hed.slotMilitiaTroops).Data(aj, 1)
                                    If troopName = "" Then
                                        troopName = "Shadow Troops"
                                    End If
                                    x2 = game.Data.FindSFType(troopName, troopId)
                                End If
                            End If
                            If x2 > -1 Then
                                unitTroops.AddWeight(x2, 1, 0, 0, 0, 0, 0, True, False, False)
                            End If
                        Next
                    End If
                Next
                If unitTroops.Counter > -1 Then
                    ' A predef unit off the map is created first. The historical unit keeps its
                    ' number in SubParts(0), and later shortfall checks compare the live unit
                    ' against it.
                    game.Data.AddUnit(-1, -1, 0)
                    unitNr = game.Data.UnitCounter
                    ' People lookup falls back from militia to regular people of the culture, and
                    ' then to militia of the rebel regime's culture.
                    peopleNr = Helper_GetPeople(cultureId, PeopleType.Militia, True, unitTroops.Id(0))
                    If peopleNr = -1 Then
                        peopleNr = Helper_GetPeople(cultureId, PeopleType.Regular, True, unitTroops.Id(0))
                    End If
                    If peopleNr = -1 Then
                        rebelCulture = CInt(Val(game.Data.StringListObj(hed.slotRegimes).GetData(0, rebelRegimeId, 2)))
                        peopleNr = Helper_GetPeople(rebelCulture, PeopleType.Militia, True, unitTroops.Id(0))
                    End If
                    game.Data.UnitObj(unitNr).PreDef = game.HandyFunctionsObj.GetNextPreDefNr()
                    game.Data.UnitObj(unitNr).Regime = regimeNr
                    game.Data.UnitObj(unitNr).IsHQ = False
                    For ss = 0 To unitTroops.Counter
                        peopleNr = Helper_GetPeople(cultureId, PeopleType.Militia, True, unitTroops.Id(ss))
                        If peopleNr = -1 Then
                            peopleNr = Helper_GetPeople(cultureId, PeopleType.Regular, True, unitTroops.Id(ss))
                        End If
                        game.HandyFunctionsObj.AddTroops3(unitNr, unitTroops.Id(ss), peopleNr, unitTroops.Weight(ss), maxXpForTroop, 100, 100, 50, -1, 0, 0, 0, -1, 0, 100)
                    Next
                    ' A running count per name slot and zone gives the number, with -1 meaning
                    ' none stored yet. Suffixes follow English ordinals, so 1 gives 1st, 2 gives
                    ' 2nd, 3 gives 3rd, 11 to 13 give th, 21 gives 21st and 112 gives 112th.
                    If nameSlotId > 0 Then
                        x2 = CInt(Val(game.Data.StringListObj(hed.slotMilitiaNames).GetData2(0, nameSlotId, 1, hed.zoneId, 2)))
                        If x2 = -1 Then
                            x2 = 1
                        Else
                            x2 = x2 + 1
                        End If
                        game.Data.StringListObj(hed.slotMilitiaNames).SetData2(0, nameSlotId, 1, hed.zoneId, 2, x2, True)
                        ordinal = Trim(Str(x2))
                        If (x2 + 10) Mod 10 = 1 And Not ((x2 + 100) Mod 100 = 11) Then
                            ordinal = ordinal + "st"
                        ElseIf (x2 + 10) Mod 10 = 2 And Not ((x2 + 100) Mod 100 = 12) Then
                            ordinal = ordinal + "nd"
                        ElseIf (x2 + 10) Mod 10 = 3 And Not ((x2 + 100) Mod 100 = 13) Then
                            ordinal = ordinal + "rd"
                        Else
                            ordinal = ordinal + "th"
                        End If
                        ' The name is the ordinal, then the location or zone name, then the
                        ' template name. Without a place or name slot it is the template name
                        ' alone.
                        If hed.locNr > -1 And hed.locId > 0 Then
                            unitName = ordinal + " " + game.Data.LocObj(hed.locNr).Name + " " + templateName
                        ElseIf hed.zoneId > 0 Then
                            If IsNothing(hed.zoneName) Then
                                hed.zoneName = game.Data.StringListObj(hed.slotZones).GetData(0, hed.zoneId, 7)
                            End If
                            unitName = ordinal + " " + hed.zoneName + " " + templateName
                        Else
                            unitName = templateName
                        End If
                    Else
                        unitName = templateName
                    End If
                    If unitNameOverrule.Length > 1 Then
                        If unitNameOverrule = "*TEMPLATENAMEONLY*" Then
                            unitName = templateName
                        Else
                            unitName = unitNameOverrule
                        End If
                    End If
                    ' The historical unit gets its name, people, owner, graphic and a size
                    ' designation of 41, 42 or 43 for sizes 2, 3 and 4. His vars record zone 51,
                    ' template 11, culture 12 and creation round 15. Later passes and calls read
                    ' these to recognise and refill militia.
                    game.Data.AddHistoricalUnit()
                    hisUnit = game.Data.HistoricalUnitCounter
                    game.Data.UnitObj(unitNr).Name = "Predef " + unitName
                    game.Data.HistoricalUnitObj(hisUnit).Name = unitName
                    game.Data.HistoricalUnitObj(hisUnit).Model = False
                    game.Data.HistoricalUnitObj(hisUnit).ModelMaster = -1
                    game.Data.HistoricalUnitObj(hisUnit).People = peopleNr
                    game.Data.HistoricalUnitObj(hisUnit).Type = 1
                    game.Data.HistoricalUnitObj(hisUnit).TempRegime = regimeNr
                    game.Data.HistoricalUnitObj(hisUnit).SmallGfx = smallGfx
                    If unitSize = 2 Then
                        game.Data.HistoricalUnitObj(hisUnit).DesignationSmall(0) = 41
                    End If
                    If unitSize = 3 Then
                        game.Data.HistoricalUnitObj(hisUnit).DesignationSmall(0) = 42
                    End If
                    If unitSize = 4 Then
                        game.Data.HistoricalUnitObj(hisUnit).DesignationSmall(0) = 43
                    End If
                    ' When a name slot was used, x2 still holds the name counter at this point.
                    game.Data.HistoricalUnitObj(hisUnit).CounterString = x2.ToString()
                    ' StartSize is measured on the predef unit, which holds the full troop set.
                    game.Data.HistoricalUnitObj(hisUnit).StartSize = game.HandyFunctionsObj.GetPower(unitNr, regimeNr, False, True, True, -1, True, True)
                    game.Data.HistoricalUnitObj(hisUnit).SubParts(0) = game.Data.UnitObj(unitNr).PreDef
                    game.Data.HistoricalUnitObj(hisUnit).Red = -45
                    game.Data.HistoricalUnitObj(hisUnit).Green = -45
                    game.Data.HistoricalUnitObj(hisUnit).Blue = -45
                    game.Data.HistoricalUnitObj(hisUnit).SetHisVarValue(71, 50)
                    game.Data.HistoricalUnitObj(hisUnit).SetHisVarValue(72, 10)
                    game.Data.HistoricalUnitObj(hisUnit).SetHisVarValue(51, hed.zoneId)
                    game.Data.HistoricalUnitObj(hisUnit).SetHisVarValue(11, militiaUnitId)
                    game.Data.HistoricalUnitObj(hisUnit).SetHisVarValue(12, cultureId)
                    game.Data.HistoricalUnitObj(hisUnit).SetHisVarValue(15, game.Data.Round)
                    ' Non-rebel units appear on the zone or location hex. Rebel units use the
                    ' target passed in.
                    If Not rebels Then
                        targetX = x
                        targetY = y
                    End If
                    game.Data.AddUnit(targetX, targetY, 0)
                    unitNr = game.Data.UnitCounter
                    game.Data.UnitObj(unitNr).Regime = regimeNr
                    game.Data.UnitObj(unitNr).Historical = hisUnit
                    game.Data.UnitObj(unitNr).Name = unitName
                    game.Data.UnitObj(unitNr).IsHQ = False
                    game.Data.UnitObj(unitNr).SupplyConsume = 100
                    ' Template columns 15–18 may each name a hardcoded set, run as set 25 on the
                    ' new historical unit.
                    If CInt(Val(game.Data.Designer)) >= 199 Then
                        extraSet1 = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).GetData(0, militiaUnitId, 15)))
                        extraSet2 = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).GetData(0, militiaUnitId, 16)))
                        extraSet3 = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).GetData(0, militiaUnitId, 17)))
                        extraSet4 = CInt(Val(game.Data.StringListObj(hed.slotMilitiaUnits).GetData(0, militiaUnitId, 18)))
                        If extraSet1 > 0 Then
                            game.EventRelatedObj.ExecHardcodedSet(25, game.Data.HistoricalUnitObj(hisUnit).ID, extraSet1, 1, "", -1)
                        End If
                        If extraSet2 > 0 Then
                            game.EventRelatedObj.ExecHardcodedSet(25, game.Data.HistoricalUnitObj(hisUnit).ID, extraSet2, 1, "", -1)
                        End If
                        If extraSet3 > 0 Then
                            game.EventRelatedObj.ExecHardcodedSet(25, game.Data.HistoricalUnitObj(hisUnit).ID, extraSet3, 1, "", -1)
                        End If
                        If extraSet4 > 0 Then
                            game.EventRelatedObj.ExecHardcodedSet(25, game.Data.HistoricalUnitObj(hisUnit).ID, extraSet4, 1, "", -1)
                        End If
                    End If
                    ' A non-rebel unit raised at a location is attached to that location's HQ.
                    If Not rebels And hed.locNr > -1 And hed.locId > 0 Then
                        hqNr = game.Data.LocObj(hed.locNr).HQ
                        game.Data.UnitObj(unitNr).HQ = hqNr
                    End If
                    ' The live unit receives the same drawn troops as the predef, so the two start
                    ' out identical and show no shortfall.
                    For ss = 0 To unitTroops.Counter
                        peopleNr = Helper_GetPeople(cultureId, PeopleType.Militia, True, unitTroops.Id(ss))
                        If peopleNr = -1 Then
                            peopleNr = Helper_GetPeople(cultureId, PeopleType.Regular, True, unitTroops.Id(ss))
                        End If
                        game.HandyFunctionsObj.AddTroops3(unitNr, unitTroops.Id(ss), peopleNr, unitTroops.Weight(ss), maxXpForTroop, 100, 100, 50, -1, 0, 0, 0, -1, 0, 100)
                    Next
                    tryAgain = True
                    ' Non-rebels pay the template's needs from both pools. Population drops by the
                    ' same amounts under the human-turn rule and is floored at 0.
                    If Not rebels Then
                        hed.militiaManpower = hed.militiaManpower - needManpower
                        hed.militiaEquipment = hed.militiaEquipment - (needEquipment1 + needEquipment2 + needEquipment3)
                        If game.Data.Turn > -1 Then
                            If Not game.Data.RegimeObj(hed.reg).AI And hed.zoneId > 0 And Not game.Data.RegimeObj(game.Data.Turn).AI And game.Data.Round > 0 Then
                                hed.pop = hed.pop - needManpower
                            End If
                            If Not game.Data.RegimeObj(hed.reg).AI And hed.zoneId > 0 And Not game.Data.RegimeObj(game.Data.Turn).AI And game.Data.Round > 0 Then
                                hed.pop = hed.pop - (needEquipment1 + needEquipment2 + needEquipment3)
                            End If
                        End If
                        If hed.pop < 0 Then
                            hed.pop = 0
                        End If
                    Else
                        ' Rebels do not touch the pools. When the population loss would leave less
                        ' than a quarter of popBefore, a flat quarter is removed instead. Example:
                        ' pop 40 with needs 35 would leave 5, so pop becomes 30.
                        popBefore = hed.pop
                        If game.Data.Turn > -1 Then
                            If Not game.Data.RegimeObj(hed.reg).AI And hed.zoneId > 0 And Not game.Data.RegimeObj(game.Data.Turn).AI And game.Data.Round > 0 Then
                                hed.pop = hed.pop - needManpower
                            End If
                            If Not game.Data.RegimeObj(hed.reg).AI And hed.zoneId > 0 And Not game.Data.RegimeObj(game.Data.Turn).AI And game.Data.Round > 0 Then
                                hed.pop = hed.pop - (needEquipment1 + needEquipment2 + needEquipment3)
                            End If
                        End If
                        If hed.pop < popBefore / 4 Then
                            hed.pop = popBefore - CInt(popBefore / 4)
                        End If
                        If hed.pop < 0 Then
                            hed.pop = 0
                        End If
                    End If
                    ' The unit's request list is built, and every requested item is copied into
                    ' the new unit's items, creating the list when needed.
                    Helper_MakeListForUnitRequests(datalib, game.Data.HistoricalUnitObj(hisUnit).ID, True, False, False)
                    If IsNothing(game.Data.UnitObj(unitNr).tempRequestItems) Then
                        game.Data.UnitObj(unitNr).tempRequestItems = New SimpleList
                    End If
                    For ai = 0 To game.Data.UnitObj(unitNr).tempRequestItems.Counter
                        If IsNothing(game.Data.UnitObj(unitNr).items) Then
                            game.Data.UnitObj(unitNr).items = New ItemList
                        End If
                        game.Data.UnitObj(unitNr).items.list.AddWeight(game.Data.UnitObj(unitNr).tempRequestItems.Id(ai), game.Data.UnitObj(unitNr).tempRequestItems.Weight(ai), 0, 0, 0, 0, 0, True, False, False)
                    Next
                    ' When the rebel unit belongs to the regime whose turn it is, the spawn hex
                    ' gets recon and last-seen values, so the hex and the unit show at once.
                    If rebels AndAlso game.Data.UnitObj(unitNr).Regime = game.Data.Turn Then
                        If game.Data.MapObj(0).HexObj(targetX, targetY).MaxRecon < 1 Then
                            game.Data.MapObj(0).HexObj(targetX, targetY).MaxRecon = 1
                        End If
                        If game.Data.MapObj(0).HexObj(targetX, targetY).ReconPts(game.Data.Turn) < 1 Then
                            game.Data.MapObj(0).HexObj(targetX, targetY).ReconPts(game.Data.Turn) = 1
                        End If
                        If game.Data.MapObj(0).HexObj(targetX, targetY).LastLT(game.Data.Turn) = -1 Then
                            game.Data.MapObj(0).HexObj(targetX, targetY).LastLT(game.Data.Turn) = game.Data.MapObj(0).HexObj(targetX, targetY).LandscapeType
                            game.Data.MapObj(0).HexObj(targetX, targetY).LastSpr(game.Data.Turn) = game.Data.MapObj(0).HexObj(targetX, targetY).SpriteNr
                        End If
                        If game.Data.MapObj(0).HexObj(targetX, targetY).LastReg(game.Data.Turn) = -1 Then
                            game.Data.MapObj(0).HexObj(targetX, targetY).LastReg(game.Data.Turn) = game.Data.MapObj(0).HexObj(targetX, targetY).Regime
                        End If
                        game.HandyFunctionsObj.SetHexReconAndZOC(targetX, targetY, 0, game.Data.Turn)
                    End If
                    ' A rebel unit on a hex that is neither its own nor allied (relation 2) fights
                    ' at once when visible enemies are there. Otherwise it takes the hex, unless
                    ' the hex is sea, and records a history step.
                    If rebels Then
                        If game.Data.MapObj(game.EditObj.EventMap).HexObj(targetX, targetY).Regime > -1 AndAlso game.Data.RegimeObj(regimeNr).RegimeRel(game.Data.MapObj(game.EditObj.EventMap).HexObj(targetX, targetY).Regime) = 2 Then
                            alliedHex = True
                        End If
                        If Not (game.Data.MapObj(game.EditObj.EventMap).HexObj(targetX, targetY).Regime = regimeNr Or alliedHex) Then
                            If game.HandyFunctionsObj.VisibleEnemyUnitsInHex(targetX, targetY, game.EditObj.EventMap, regimeNr, True, False, False) Then
                                game.TempCombat = New CombatClass(game, False)
                                tr = New Coordinate
                                tr.x = targetX
                                tr.y = targetY
                                game.EditObj.TempUnitList = New UnitList
                                game.EditObj.TempUnitList.add(unitNr, -1, -1, -1)
                                game.TempCombat.Init(tr, 1, game.EditObj.TempUnitList, 31, False, False, False)
                                game.TempCombat.DoBattle()
                                game.TempCombat.EndBattle()
                            Else
                                If Not game.Data.LandscapeTypeObj(game.Data.MapObj(game.EditObj.EventMap).HexObj(targetX, targetY).LandscapeType).IsSea Then
                                    game.Data.MapObj(game.EditObj.EventMap).HexObj(targetX, targetY).Regime = regimeNr
                                End If
                                game.Data.StepNr = game.Data.StepNr + 1
                                game.HandyFunctionsObj.HistoryAddHex(targetX, targetY, game.EditObj.EventMap, -1, -1, -1, -1, Nothing, -1, "Unit appears", -1, -1, False, "", "", -1)
                            End If
                        End If
                    End If
                End If
            End If
            If rebels Then
                tryAgain = False
            End If
        Loop

        Dim homeZone As Integer
        Dim hexZone As Integer
        ' Supply phase for non-rebels. It runs only after round 1 on a hex held by the current
        ' turn's regime, and for regime type 1 only with a location. Reachability is predicted
        ' from the zone hex for the regime whose turn it is.
        If Not rebels AndAlso (game.Data.Round > 1 And game.Data.MapObj(0).HexObj(x, y).Regime = game.Data.Turn) AndAlso (Not (hed.regtype = 1) Or (hed.regtype = 1 And hed.locNr > -1)) Then
            If zeroPop > 0 Then
                game.HandyFunctionsObj.RedimTempValue(0, Nothing)
            Else
                game.HandyFunctionsObj.MakeMovePrediction2(game.Data.Turn, 10, 0, 9000, x, y, 0, True, True, False, True, False, False, False, False, False, False, False, 0, False, False, False, False, -1, -1, -1, -1, 0, 9999, -1, 0, False, False, False, False, False, 0, 1.0F, 0, 0, False, 0, -1)
            End If
            For ai = 0 To game.Data.UnitCounter
                If game.Data.UnitObj(ai).PreDef = -1 And game.Data.UnitObj(ai).Regime = hed.reg Then
                    hisUnit = game.Data.UnitObj(ai).Historical
                    ' Militia units below the OHQ type qualify when homed here or standing in this
                    ' zone's hexes.
                    If hisUnit > -1 AndAlso game.Data.HistoricalUnitObj(hisUnit).Type < tHistUnitType.OHQ AndAlso game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(11) > 0 Then
                        homeZone = game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(51)
                        hexZone = hed.zones.Value(game.Data.UnitObj(ai).X, game.Data.UnitObj(ai).Y)
                        If homeZone = hed.zoneId Or (hexZone = hed.zoneId And hexZone > 0) Then
                            Helper_MakeListForUnitRequests(datalib, game.Data.HistoricalUnitObj(hisUnit).ID, True, True, False)
                            ' Regime types other than 1 add the request to SupplyInReq only when
                            ' nothing is requested yet, so repeated calls do not stack it.
                            If game.Data.UnitObj(ai).SupplyInReq < 1 Then
                                For ss = 0 To game.Data.UnitObj(ai).tempRequestItems.Counter
                                    If hed.regtype <> 1 Then
                                        game.Data.UnitObj(ai).SupplyInReq = game.Data.UnitObj(ai).SupplyInReq + game.Data.UnitObj(ai).tempRequestItems.Weight(ss)
                                        game.Data.UnitObj(ai).AddLog(202, game.Data.UnitObj(ai).tempRequestItems.Id(ss), 0, game.Data.UnitObj(ai).tempRequestItems.Weight(ss))
                                    End If
                                Next
                            End If
                            ' Reachable units are supplied. Regime type 1 moves the requested
                            ' items into the location's stock, and item 7 also adds to hed.food.
                            ' Other types put the items straight into the unit and add them to
                            ' SupplyIn.
                            If game.EditObj.TempValue(0).Value(game.Data.UnitObj(ai).X, game.Data.UnitObj(ai).Y) < 9999 Then
                                For ss = 0 To game.Data.UnitObj(ai).tempRequestItems.Counter
                                    x2 = game.Data.UnitObj(ai).tempRequestItems.Weight(ss)
                                    If hed.regtype = 1 Then
                                        game.Data.LocObj(hed.locNr).items.list.AddWeight(game.Data.UnitObj(ai).tempRequestItems.Id(ss), x2, 0, 0, 0, 0, 0, True, False, False)
                                        game.Data.LocObj(hed.locNr).AddLog(121, game.Data.UnitObj(ai).tempRequestItems.Id(ss), 0, x2)
                                        If game.Data.UnitObj(ai).tempRequestItems.Id(ss) = 7 Then
                                            hed.food = hed.food + x2
                                        End If
                                        game.Data.LocObj(hed.locNr).items.list.removeWeight0orLower()
                                    Else
                                        game.Data.UnitObj(ai).items.list.AddWeight(game.Data.UnitObj(ai).tempRequestItems.Id(ss), x2, 0, 0, 0, 0, 0, True, False, False)
                                        game.Data.UnitObj(ai).AddLog(105, game.Data.UnitObj(ai).tempRequestItems.Id(ss), 0, x2)
                                        game.Data.UnitObj(ai).items.list.removeWeight0orLower()
                                        game.Data.UnitObj(ai).SupplyIn = game.Data.UnitObj(ai).SupplyIn + x2
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' Restores the flag instructions saved on entry, now that every logic string in this call
        ' has been evaluated.
        game.Data.StringListObj(hed.slotFlagInstructions).SetData(0, "ZONEID", 1, z1, False)
        game.Data.StringListObj(hed.slotFlagInstructions).SetData(0, "REGIMEID", 1, z2, False)
        If hed.pop < 0 Then
            hed.pop = 0
        End If
        ' Population lost during this call is logged in hundreds, with "00" appended, for human
        ' regimes after round 0. 50 down to 47 logs 300.
        If (Not game.Data.RegimeObj(hed.reg).AI And game.Data.Round > 0) AndAlso hed.pop < farmerPop Then
            x2 = farmerPop - hed.pop
            If Not rebels Then
                Helper_ZoneLog(hed.zoneId, "Population decreased with " + x2.ToString + "00 due to Militia Pool deployment. ", LogType.PrivateEconomy, LogType.PopChange, -1, 0)
            Else
                Helper_ZoneLog(hed.zoneId, "Population decreased with " + x2.ToString + "00 due to Rebel Unit(s) deployment. ", LogType.PrivateEconomy, LogType.PopChange, -1, 0)
            End If
        End If

        Dim homeZone2 As Integer
        Dim hexZone2 As Integer
        Dim household As Integer
        Dim householdFlag As Integer
        Dim createdRound As Integer
        Dim loyaltyScore As Integer
        Dim loyalFlag As Integer
        Dim upgradeRandom As Random
        Dim maxMainSize3 As Integer
        Dim feudalForUnit As Integer
        Dim upgradeTypes As SimpleList
        Dim sfNr2 As Integer
        Dim bestSf As Integer
        Dim bestQty As Integer
        Dim bestRoll As Integer
        Dim totalQty As Integer
        Dim upgradeRoll As Integer

        dynastySlot = 0
        feudalLevel = 0
        zoneDynasty = 0
        politicsOn = False
        ' Household handling needs politics. Without it dynastySlot, feudalLevel and zoneDynasty
        ' stay 0, so no unit joins or keeps a household.
        If game.EventRelatedObj.Helper_PolticsEnabled() Then
            dynastySlot = TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 200, 0, 0))
            feudalLevel = CInt(Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, hed.regid, 1, "feudalLevel", 2)))
            zoneDynasty = CInt(Val(game.Data.StringListObj(hed.slotZoneKeys).GetData2(0, hed.zoneId, 1, "dynasty", 2)))
            politicsOn = True
        End If
        For ai = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(ai).PreDef = -1 And game.Data.UnitObj(ai).Regime = hed.reg Then
                hisUnit = game.Data.UnitObj(ai).Historical
                unitNr = ai
                If hisUnit > -1 AndAlso game.Data.HistoricalUnitObj(hisUnit).Type < tHistUnitType.OHQ AndAlso game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(11) > 0 Then
                    homeZone2 = game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(51)
                    hexZone2 = hed.zones.Value(game.Data.UnitObj(ai).X, game.Data.UnitObj(ai).Y)
                    If homeZone2 = hed.zoneId Then
                        household = 0
                        householdFlag = 0
                        createdRound = 0
                        If politicsOn Then
                            household = game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(13)
                            householdFlag = game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(14)
                            createdRound = game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(15)
                        End If
                        ' In a feudal regime's dynasty zone, a unit outside the zone dynasty's
                        ' household joins it with a chance of feudalLevel·10 percent. The chance
                        ' is 100 percent when the unit was created this round. The old name is
                        ' saved in Descript before renaming.
                        If feudalLevel > 0 And zoneDynasty > 0 Then
                            chance = feudalLevel * 10
                            If createdRound = game.Data.Round Then
                                chance = 100
                            End If
                            If household < 1 Or (household > 0 And Not (household = zoneDynasty)) Then
                                If RandyNumber.Next(0, 100) <= chance Then
                                    game.Data.HistoricalUnitObj(hisUnit).SetHisVarValue(13, zoneDynasty)
                                    game.Data.HistoricalUnitObj(game.Data.UnitObj(ai).Historical).Descript = game.Data.HistoricalUnitObj(game.Data.UnitObj(ai).Historical).Name
                                    ' The household name comes from column 10 of the dynasty list,
                                    ' with its first character dropped when it is longer than two.
                                    householdName = game.Data.StringListObj(dynastySlot).GetData(0, zoneDynasty, 10)
                                    x2 = InStr(game.Data.UnitObj(ai).Name, " ")
                                    If householdName.Length > 2 Then
                                        householdName = Mid(householdName, 2)
                                    End If
                                    newName = ""
                                    ' When the name starts with a number, that leading word is
                                    ' kept: "3rd River Militia" with household "#Ash" becomes "3rd
                                    ' Ash Household Militia". Otherwise the household is put in
                                    ' front of the full name.
                                    If x2 > 0 Then
                                        newName = Left(game.Data.UnitObj(ai).Name, x2) + householdName + " Household Militia"
                                        If CInt(Val(newName)) < 1 Then
                                            newName = householdName + " Household " + game.Data.UnitObj(ai).Name
                                        End If
                                    Else
                                        newName = householdName + " Household " + game.Data.UnitObj(ai).Name
                                    End If
                                    game.Data.UnitObj(ai).Name = newName
                                    game.Data.HistoricalUnitObj(game.Data.UnitObj(ai).Historical).Name = newName
                                End If
                            End If
                        ElseIf household > 0 Then
                            game.Data.HistoricalUnitObj(hisUnit).SetHisVarValue(13, 0)
                            game.Data.HistoricalUnitObj(hisUnit).SetHisVarValue(14, 0)
                            game.Data.HistoricalUnitObj(game.Data.UnitObj(ai).Historical).Name = game.Data.HistoricalUnitObj(game.Data.UnitObj(ai).Historical).Descript
                            game.Data.UnitObj(ai).Name = game.Data.HistoricalUnitObj(game.Data.UnitObj(ai).Historical).Descript
                            game.Data.HistoricalUnitObj(game.Data.UnitObj(ai).Historical).Descript = ""
                        End If
                        If politicsOn Then
                            household = game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(13)
                            householdFlag = game.Data.HistoricalUnitObj(hisUnit).GiveHisVarValue(14)
                        End If
                        ' Household loyalty sets his var 14. A score of 40 or below gives 1 and 80
                        ' or above gives 0. In between, a Random seeded by 233·unit ID decides, so
                        ' one unit gets the same result on every call: score 60 gives 1 for rolls
                        ' 21–39, that is 19 in 40. On an AI turn the flag is 0.
                        If household > 0 Then
                            loyaltyScore = CInt(Val(game.Data.StringListObj(dynastySlot).GetData(0, household, 5)))
                            loyalFlag = 0
                            upgradeRandom = New Random(233 * game.Data.HistoricalUnitObj(hisUnit).ID)
                            If loyaltyScore <= 40 Then
                                loyalFlag = 1
                            ElseIf loyaltyScore >= 80 Then
                                loyalFlag = 0
                            ElseIf upgradeRandom.Next(0, 40) > loyaltyScore - 40 Then
                                loyalFlag = 1
                            Else
                                loyalFlag = 0
                            End If
                            If game.Data.Turn > -1 AndAlso game.Data.RegimeObj(game.Data.Turn).AI Then
                                loyalFlag = 0
                            End If
                            game.Data.HistoricalUnitObj(hisUnit).SetHisVarValue(14, loyalFlag)
                        End If
                        ' The age limit for upgrade models is set per unit, and feudal levels
                        ' count only for units in a household.
                        maxMainSize3 = 30
                        feudalForUnit = feudalLevel
                        If household <= 0 Then
                            feudalForUnit = 0
                        End If
                        If game.EventRelatedObj.Helper_PolticsEnabled() AndAlso (feudalForUnit > 0 And zoneDynasty > 0) Then
                            If feudalForUnit = 1 Then
                                maxMainSize3 = 30
                            End If
                            If feudalForUnit = 2 Then
                                maxMainSize3 = 25
                            End If
                            If feudalForUnit = 3 Then
                                maxMainSize3 = 20
                            End If
                            If feudalForUnit >= 4 Then
                                maxMainSize3 = 15
                            End If
                        End If
                        If masterRegime Then
                            maxMainSize3 = maxMainSize3 - 15
                        End If
                        If 0 > maxMainSize3 Then
                            maxMainSize3 = 0
                        End If
                        ' A chance above zero is needed before upgradeable types are looked up.
                        ' The helper returns types whose Data1 is the upgrade choice passed on.
                        chance = Helper_GetMilitiaUpgradeChanceForZoneInPromilage1000s(hed, unitNr, maxMainSize3)
                        If chance > 0 Then
                            upgradeTypes = GetUpgradeableSFTypesForMilitia(hed.regid, unitNr, feudalForUnit, maxMainSize3, masterRegime)
                            If upgradeTypes.Counter > -1 Then
                                For ss = 0 To upgradeTypes.Counter
                                    bestSf = -1
                                    bestQty = 0
                                    bestRoll = 0
                                    totalQty = 0
                                    ' Among this unit's subformations of the type, the one with
                                    ' the highest 0–99 roll is taken as the candidate. totalQty
                                    ' sums their quantities.
                                    For aj = 0 To game.Data.UnitObj(unitNr).SFCount
                                        sfNr2 = game.Data.UnitObj(unitNr).SFList(aj)
                                        If game.Data.SFObj(sfNr2).Type = upgradeTypes.Id(ss) Then
                                            totalQty = totalQty + game.Data.SFObj(sfNr2).Qty
                                            x2 = RandyNumber.Next(0, 100)
                                            If x2 > bestRoll Then
                                                bestSf = sfNr2
                                                bestQty = 1
                                                bestRoll = x2
                                            End If
                                        End If
                                    Next
                                    If bestSf > -1 Then
                                        upgradeRoll = chance
                                        ' XP above 15 + (5−feudalLevel)·5 adds to the roll one
                                        ' point per XP over that line. With feudalLevel 2 the line
                                        ' is 30, so XP 45 adds 15. The upgrade then succeeds with
                                        ' odds roll·totalQty per mille: 20 with 10 troops gives 20
                                        ' percent.
                                        If game.Data.SFObj(bestSf).Xp > 15 + (5 - feudalLevel) * 5 Then
                                            upgradeRoll = upgradeRoll + CInt(Math.Ceiling((game.Data.SFObj(bestSf).Xp - (15 + (5 - feudalLevel) * 5)) / 1))
                                        End If
                                        If RandyNumber.Next(0, 1000) < upgradeRoll * totalQty Then
                                            ' The upgrade runs through the UDS input channel with
                                            ' one troop of the chosen subformation. Exit For then
                                            ' ends the type loop, so each unit gets at most one
                                            ' upgrade per call.
                                            TGame.EditObj.UDSClearInput()
                                            TGame.EditObj.UDSAddInput("SFNR", bestSf)
                                            TGame.EditObj.UDSAddInput("UNR", unitNr)
                                            TGame.EditObj.UDSAddInput("CHOICE", upgradeTypes.Data1(ss))
                                            TGame.EditObj.UDSAddInput("QTY", bestQty)
                                            TGame.EventRelatedObj.Hardcoded_Gui_Upgrade_Commence(0)
                                            TGame.EventRelatedObj.IO_AddClear()
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Sub

End Class
