' Resolves one clash between our troops and a group drawn from a zone's population, and writes its
' consequences back into the shared game data. Helper_UnitFightsVariable first turns typeId into a
' set of tuning values. It then reads troop counts, population and happiness from the zone's
' string lists to build a randomised attacker power and a randomised defender power. Their ratio
' sets the losses on both sides, which are written to the population columns, to our troops
' through ExecHardcodedSet and to weighted random Security Asset levels. The power comparison then
' decides success or failure, which moves fear and unrest and triggers per-type extras such as
' pillage, theft, deportation or rebel recruitment. The outcome text, the success flag and both
' loss counts are left in the class fields localTempText, localTempVariableBoolean1,
' localTempVariableInt1 and localTempVariableInt2, which each call clears before filling them.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' typeId selects one of the tuning blocks below, and zoneId is the row key in the zone and
    ''' population lists. percentageOverrule replaces the defender modifier when it is 0 or more.
    ''' extraSoldierMultiplier scales our troop multiplier before the zone feats and martial law
    ''' adjustments are applied.
    ''' </summary>
    Sub Helper_UnitFightsVariable(ByVal typeId As Integer, ByVal zoneId As Integer, ByVal data1 As Integer, ByVal data2 As Integer, Optional ByVal percentageOverrule As Integer = -1, Optional ByVal extraSoldierMultiplier As Single = 1)

        'Local function for executing combat mechanic for against protestors and other popupation types
        '
        ' USES:
        ' DATA1 = % of our troops that got involved in this incident (0 = all)
        ' DATA2 = "" / 0

        'VARIABES
        '  Attacker (our troops): kills part of the defenders, depending on the power ratio
        '  Defender: kills part of our troops, which can cost Security Assets levels
        '  Fear: Each incident raises FEAR and changes UNREST with "failure points" and "success points"

        'standards
        Dim checkPath As String = "SE_Data"

        ' Each id is resolved through CheckStringlistID and GetStringListByID into the index of a
        ' live list in game.Data.StringListObj. tempID, cSEDatRef and cSEPoliti below hold those
        ' indexes for the zone, population and polity lists.
        Const cIDSE_ZoneData As Integer = 123
        Const cIDSE_PopupationData As Integer = 160
        Const cIDSE_Polities As Integer = 210

        'get ids
        Dim tempID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(checkPath, cIDSE_ZoneData, 0, 0))
        Dim cSEDatRef As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(checkPath, cIDSE_PopupationData, 0, 0))
        Dim cSEPoliti As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(checkPath, cIDSE_Polities, 0, 0))

        ' Column 8 of the zone row holds the polity id. It keys the polity list for income tax,
        ' oligarchy score, credits and morality, and it is passed to the troop count, feat and
        ' troop loss helpers.
        Dim tempPoliID As Integer = Val(game.Data.StringListObj(tempID).GetData(0, zoneId, 8))

        Dim bottomLineUnitIsMilitary As Boolean = False
        ' Law 213 on the polity sets this flag, which later triples warriorMultiplier2 after the
        ' feat bonus.
        If game.EventRelatedObj.Helper_HasLaw(213, tempPoliID) = True Then bottomLineUnitIsMilitary = True

        ' data1 limits our power to this percentage after randomisation; 0 or less leaves the full
        ' force engaged.
        Dim cZonePercentage As Integer = data1
        ' Each ...Hero flag selects a population column that adds to defender power and later
        ' takes the populace losses: protestorsHero uses pop, warriorsHero worker, freeFolkHero
        ' freefolk and crewHero syndicate_crew. Several flags may be set together, and their
        ' contributions add up.
        Dim warriorsHero As Boolean = False
        Dim protestorsHero As Boolean = False
        Dim freeFolkHero As Boolean = False
        Dim modifierPercentage As Integer = 0
        Dim crewHero As Boolean = False
        ' wholeZoneFight switches troop counting, feat counting, troop losses and asset selection
        ' from the zone's location to the whole zone.
        Dim wholeZoneFight As Boolean = False

        ' dProtestorsDie divides our losses and dProtestorShootsBack divides populace losses, so a
        ' larger value means fewer deaths on that side.
        Dim dProtestorsDie As Integer = 0
        Dim changeFearAndUnrest As Boolean = False
        ' warriorMultiplier2 scales our troop count into warriorPower. It also sets how many
        ' populace deaths each of our losses must at least be matched by.
        Dim warriorMultiplier2 As Integer = 1
        ' The contained values apply when our power is at least the defender's, the failed values
        ' when it is below.
        Dim containedFear As Integer = 0
        Dim containedUnrest As Integer = 0
        Dim failedFear As Integer = 0

        'zone location
        Dim zoneLocationId As Integer = Val(game.Data.StringListObj(tempID).GetData(0, zoneId, 6))
        Dim zoneLocationNr As Integer = -1
        If zoneLocationId > 0 Then zoneLocationNr = game.HandyFunctionsObj.GetLocationByID(zoneLocationId)

        Dim failedUnrest As Integer = 0
        ' Share of the unrest that is removed after a successful containment; it is applied after
        ' containedUnrest has been added.
        Dim unrestDropPercentage As Integer = 0
        Dim populaceName As String = ""

        ' Fear and unrest are read once here, before this fight changes them. The typeId formulas
        ' and the deportation count use these old values, while the fear and unrest update further
        ' down reads the columns again.
        Dim oldUnrest As Integer = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "unrest", 2))
        Dim oldFear As Integer = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "fear", 2))
        ' Income tax of the polity, used only by typeId 11.
        Dim incomeTax As Integer = Val(game.Data.StringListObj(cSEPoliti).GetData2(0, tempPoliID, 1, "incomeTax", 2))
        Dim attackEffectivenessModifier As Integer = 0
        Dim dProtestorShootsBack As Integer = 0

        Dim tempInt As Integer

        'activating confrontation
        If typeId = 1 Then 'Protestors
            ' Each block sets the full tuning for one typeId, and the values are distinct, so at
            ' most one block runs. modifierPercentage scales defender power.
            ' attackEffectivenessModifier is the morality change at the end: a positive value
            ' lowers morality and a negative one raises it.
            protestorsHero = True
            modifierPercentage = 15
            warriorMultiplier2 = 10
            containedFear = 20
            failedFear = 10
            failedUnrest = 20
            populaceName = "protestors"
            dProtestorsDie = 40
            dProtestorShootsBack = 10
            changeFearAndUnrest = True
            attackEffectivenessModifier = 20
        End If

        ' Thieves have a negative morality modifier, so fighting them raises morality. A failed
        ' containment also triggers the theft step near the end.
        If typeId = 2 Then 'Thieves
            protestorsHero = True
            modifierPercentage = 5
            warriorMultiplier2 = 3
            containedFear = 20
            failedFear = 10
            failedUnrest = 40
            populaceName = "thieves"
            dProtestorsDie = 40
            dProtestorShootsBack = 10
            changeFearAndUnrest = True
            attackEffectivenessModifier = -3
        End If

        ' On failure, typeId 3 also cuts worker happiness in the militants step near the end.
        If typeId = 3 Then 'Militants
            protestorsHero = True
            modifierPercentage = 15
            warriorMultiplier2 = 3
            containedFear = 20
            failedFear = 10
            failedUnrest = 40
            populaceName = "militants"
            dProtestorsDie = 40
            dProtestorShootsBack = 10
            changeFearAndUnrest = True
            attackEffectivenessModifier = 10
        End If

        If typeId = 4 Then 'Rioters
            protestorsHero = True
            modifierPercentage = 2
            warriorMultiplier2 = 3
            containedFear = 20
            failedFear = 10
            failedUnrest = 50
            populaceName = "rioters"
            dProtestorsDie = 40
            dProtestorShootsBack = 10
            changeFearAndUnrest = True
            attackEffectivenessModifier = 5
        End If

        If typeId = 5 Then 'Plunderers
            protestorsHero = True
            modifierPercentage = 10
            warriorMultiplier2 = 3
            containedFear = 20
            failedFear = 10
            failedUnrest = 50
            populaceName = "plunderers"
            dProtestorsDie = 40
            dProtestorShootsBack = 10
            changeFearAndUnrest = True
            attackEffectivenessModifier = -2
        End If

        ' Agitators and the militants of typeId 7 recruit rebel manpower on failure, further down.
        If typeId = 6 Then 'Agitators
            protestorsHero = True
            modifierPercentage = 5
            warriorMultiplier2 = 3
            containedFear = 20
            failedFear = 10
            failedUnrest = 50
            populaceName = "agitators"
            dProtestorsDie = 40
            dProtestorShootsBack = 10
            changeFearAndUnrest = True
            attackEffectivenessModifier = 10
        End If

        If typeId = 7 Then 'Militants
            protestorsHero = True
            modifierPercentage = 15
            warriorMultiplier2 = 3
            containedFear = 20
            failedFear = 10
            failedUnrest = 50
            populaceName = "militants"
            dProtestorsDie = 40
            dProtestorShootsBack = 10
            changeFearAndUnrest = True
            attackEffectivenessModifier = 10
        End If

        ' typeId 8 sets both protestorsHero and warriorsHero, so defender power counts pop and
        ' worker, and losses are split between both columns.
        If typeId = 8 Then 'Militants "democratic"
            protestorsHero = True
            warriorsHero = True
            modifierPercentage = 20
            warriorMultiplier2 = 3
            containedFear = 20
            failedFear = 10
            failedUnrest = 40
            populaceName = "democratic militants"
            dProtestorsDie = 40
            dProtestorShootsBack = 10
            changeFearAndUnrest = True
            attackEffectivenessModifier = 15
        End If

        ' typeId 11 starts from the typeId 1 values and then raises defender strength with the
        ' polity's income tax; below a tax of 20 the base values stay.
        If typeId = 11 Then 'Protestors, depending on the income tax
            protestorsHero = True
            modifierPercentage = 15
            warriorMultiplier2 = 10
            containedFear = 20
            failedFear = 10
            failedUnrest = 20
            populaceName = "protestors"
            dProtestorsDie = 40
            dProtestorShootsBack = 10
            changeFearAndUnrest = True
            attackEffectivenessModifier = 20

            'Increase Modifier
            If incomeTax >= 50 Then
                failedUnrest = 40
                ' From a tax of 50 up, the modifier grows by a third of a point per tax point: tax
                ' 62 gives 35 + CInt(12 / 3) = 39. Each lower band uses a fixed modifier and a
                ' random multiplier range that rises as tax falls.
                modifierPercentage = 35 + CInt((incomeTax - 50) / 3)
                warriorMultiplier2 = DrawMod.RandyNumber.Next(4, 10)
            Else
                If incomeTax >= 40 Then
                    failedUnrest = 35
                    modifierPercentage = 30
                    warriorMultiplier2 = DrawMod.RandyNumber.Next(5, 11)
                Else
                    If incomeTax >= 30 Then
                        failedUnrest = 30
                        modifierPercentage = 25
                        warriorMultiplier2 = DrawMod.RandyNumber.Next(6, 12)
                    Else
                        If incomeTax >= 20 Then
                            failedUnrest = 25
                            modifierPercentage = 20
                            warriorMultiplier2 = DrawMod.RandyNumber.Next(7, 13)
                        End If
                    End If
                End If
            End If
        End If

        ' Militant workers set only warriorsHero, so only the worker column feeds defender power
        ' and takes losses; on failure they add to publicProdPenalty.
        If typeId = 51 Then 'militant workers
            warriorsHero = True
            modifierPercentage = 10
            warriorMultiplier2 = 5
            containedFear = 20
            failedFear = 10
            failedUnrest = 20
            populaceName = "militant workers"
            dProtestorsDie = 40
            dProtestorShootsBack = 10
            changeFearAndUnrest = True
            attackEffectivenessModifier = 10
        End If

        If typeId = 52 Then 'militant workers
            warriorsHero = True
            modifierPercentage = 25
            warriorMultiplier2 = 5
            containedFear = 20
            failedFear = 10
            failedUnrest = 30
            populaceName = "militant workers"
            dProtestorsDie = 40
            dProtestorShootsBack = 10
            changeFearAndUnrest = True
            attackEffectivenessModifier = 10
        End If

        If typeId = 71 Then 'resisting populace
            protestorsHero = True
            warriorsHero = True
            ' Lower fear makes the populace stronger: the bonus falls linearly from 10 at fear 0
            ' to 0 at fear 60 and above, so fear 30 gives 10 + CInt(10 * 30 / 60) = 15.
            modifierPercentage = 10 + CInt(10 * (System.Math.Max(0, 60 - oldFear) / 60))
            warriorMultiplier2 = 3
            containedFear = 15
            failedUnrest = 20
            unrestDropPercentage = 50
            populaceName = "resisting Populace"
            dProtestorsDie = 40
            dProtestorShootsBack = 10
            changeFearAndUnrest = True
            attackEffectivenessModifier = 15
        End If

        ' typeIds 73 and 74 fight the whole zone and are linked to an uprising unit looked up
        ' below. Their unrestDropPercentage of 100 clears all unrest on success.
        If typeId = 73 Then 'agitated populace
            protestorsHero = True
            warriorsHero = True
            modifierPercentage = 10 + CInt(10 * (System.Math.Max(0, 60 - oldFear) / 60))
            warriorMultiplier2 = 3
            containedFear = 15
            failedUnrest = 20
            unrestDropPercentage = 100
            populaceName = "agitated Populace"
            dProtestorsDie = 40
            dProtestorShootsBack = 5
            changeFearAndUnrest = True
            wholeZoneFight = True
            attackEffectivenessModifier = 10
        End If

        If typeId = 74 Then 'agitated populace
            protestorsHero = True
            warriorsHero = True
            modifierPercentage = 10 + CInt(10 * (System.Math.Max(0, 60 - oldFear) / 60))
            warriorMultiplier2 = 5
            containedFear = 20
            failedUnrest = 25
            unrestDropPercentage = 100
            populaceName = "agitated Populace"
            dProtestorsDie = 50
            dProtestorShootsBack = 5
            changeFearAndUnrest = True
            wholeZoneFight = True
            attackEffectivenessModifier = 10
        End If

        ' Peace protestors use a dProtestorsDie of 60, so our losses are two thirds of the default
        ' 40 case for the same powers, and morality drops by 20.
        If typeId = 81 Then 'Peace Protestors
            protestorsHero = True
            warriorsHero = True
            modifierPercentage = 15
            warriorMultiplier2 = 10
            containedFear = 20
            failedFear = 10
            failedUnrest = 25
            populaceName = "peace protestors"
            dProtestorsDie = 60
            dProtestorShootsBack = 5
            changeFearAndUnrest = True
            attackEffectivenessModifier = 20
        End If

        If typeId = 82 Then 'Agitated Populace
            protestorsHero = True
            warriorsHero = True
            ' Old unrest drives strength here: unrest 50 gives 5 + 25 = 30. On success,
            ' containedUnrest of -50 lowers unrest by 50, and dProtestorsDie of 100 keeps our
            ' losses low.
            modifierPercentage = 5 + CInt(oldUnrest / 2)
            warriorMultiplier2 = 10
            containedFear = 10
            failedFear = 5
            failedUnrest = 10
            containedUnrest = -50
            populaceName = "agitated Populace"
            dProtestorsDie = 100
            dProtestorShootsBack = 25
            changeFearAndUnrest = True
            attackEffectivenessModifier = 10
        End If

        'get the unit of the character leading the uprising
        Dim uprisingEventPresentKey As Integer = -1
        ' For the uprising types, the key of the leading character's unit is handed to the troop
        ' count and troop loss helpers, and it sets the civilian security count to 0; -1 means no
        ' such unit.
        If typeId = 73 Or typeId = 74 Then
            Dim tempListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(checkPath, 169, 0, 0))
            Dim uprisingListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
            ' The character id comes from the CHARID row of list 169. Column 7 of that character's
            ' row in list 196 gives a historical id, and the two lookups below resolve it to a
            ' unit key.
            Dim charId As Integer = Val(game.Data.StringListObj(tempListId).GetData(0, "CHARID", 1))
            Dim historicalId As Integer = Val(game.Data.StringListObj(uprisingListId).GetData(0, charId, 7))
            Dim historicalNr As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(historicalId)
            uprisingEventPresentKey = game.HandyFunctionsObj.GetUnitByHistorical(historicalNr)
        End If

        If typeId = 525 Then 'militants
            protestorsHero = True
            warriorsHero = True
            ' Unrest 60 gives CInt(15) + 5 = 20. On success, a third of the remaining unrest is
            ' removed.
            modifierPercentage = CInt(oldUnrest / 4) + 5
            warriorMultiplier2 = 4
            containedFear = 10
            failedUnrest = 10
            unrestDropPercentage = 33
            populaceName = "militants"
            dProtestorsDie = 40
            dProtestorShootsBack = 10
            changeFearAndUnrest = True
            attackEffectivenessModifier = 10
        End If

        ' typeIds 528 and 529 get the asset destruction and pillage steps on success; 529 doubles
        ' the levels and triples the pillage.
        If typeId = 528 Then 'resisting populace
            protestorsHero = True
            warriorsHero = True
            ' Here the fear bonus runs from 20 at fear 0 down to 0 at fear 60: fear 15 gives 5 +
            ' CInt(20 * 45 / 60) = 20.
            modifierPercentage = 5 + CInt(20 * (System.Math.Max(0, 60 - oldFear) / 60))
            warriorMultiplier2 = 3
            containedFear = 15
            failedUnrest = 20
            unrestDropPercentage = 0
            populaceName = "resisting Populace"
            dProtestorsDie = 40
            dProtestorShootsBack = 10
            changeFearAndUnrest = True
            attackEffectivenessModifier = 10
        End If

        ' typeId 530 has no warriorsHero, so only pop fights and dies. Success deports part of the
        ' population into freefolk.
        If typeId = 530 Then 'resisting population
            protestorsHero = True
            warriorsHero = False
            modifierPercentage = 5 + CInt(20 * (System.Math.Max(0, 60 - oldFear) / 60))
            warriorMultiplier2 = 2
            containedFear = 20
            failedUnrest = 30
            unrestDropPercentage = 90
            populaceName = "resisting Population"
            dProtestorsDie = 40
            dProtestorShootsBack = 10
            changeFearAndUnrest = True
            attackEffectivenessModifier = 10
        End If

        If typeId = 526 Then 'resisting populace
            protestorsHero = True
            warriorsHero = True
            modifierPercentage = 5 + CInt(20 * (System.Math.Max(0, 60 - oldFear) / 60))
            warriorMultiplier2 = 2
            containedFear = 40
            failedUnrest = 30
            unrestDropPercentage = 0
            populaceName = "resisting Populace"
            dProtestorsDie = 40
            dProtestorShootsBack = 10
            changeFearAndUnrest = True
            attackEffectivenessModifier = 10
        End If

        ' Free folk fight the whole zone with no fear or unrest amounts set, so the outcome
        ' changes only morality and, on success, moves free folk into pop.
        If typeId = 527 Then 'resisting free folk
            freeFolkHero = True
            modifierPercentage = 5 + CInt(20 * (System.Math.Max(0, 60 - oldFear) / 60))
            warriorMultiplier2 = 2
            populaceName = "resisting Free Folk"
            dProtestorsDie = 10
            dProtestorShootsBack = 5
            changeFearAndUnrest = True
            wholeZoneFight = True
            attackEffectivenessModifier = 10
        End If

        If typeId = 529 Then 'resisting populace
            protestorsHero = True
            warriorsHero = True
            modifierPercentage = 10 + CInt(20 * (System.Math.Max(0, 60 - oldFear) / 60))
            warriorMultiplier2 = 3
            containedFear = 20
            failedUnrest = 30
            unrestDropPercentage = 0
            populaceName = "resisting Populace"
            dProtestorsDie = 40
            dProtestorShootsBack = 10
            changeFearAndUnrest = True
            attackEffectivenessModifier = 10
        End If

        If typeId = 801 Then 'critics
            protestorsHero = True
            warriorsHero = True
            modifierPercentage = 5
            warriorMultiplier2 = 10
            containedFear = 20
            failedFear = 20
            failedUnrest = 40
            containedUnrest = 10
            populaceName = "critics"
            dProtestorsDie = 20
            dProtestorShootsBack = 5
            changeFearAndUnrest = True
            attackEffectivenessModifier = 4

            'Modify
            If game.EventRelatedObj.Helper_PolticsEnabled = True Then
                ' With politics enabled, an oligarchy score above 20 strengthens critics and
                ' weakens our multiplier. Score 80 gives a modifier of 5 + CInt(5 * 60 / 60) = 10
                ' and a multiplier of 10 - CInt(10 * 60 / 100) = 4.
                tempInt = Val(game.Data.StringListObj(cSEPoliti).GetData2(0, tempPoliID, 1, "oligarchyScore", 2))
                If tempInt > 20 Then modifierPercentage += CInt((modifierPercentage * (tempInt - 20)) / 60)
                If tempInt > 20 Then warriorMultiplier2 -= CInt((warriorMultiplier2 * (tempInt - 20)) / 100)
            End If
        End If

        If typeId = 803 Then 'critics
            protestorsHero = True
            warriorsHero = True
            modifierPercentage = 5
            warriorMultiplier2 = 40
            containedFear = 10
            failedFear = 10
            failedUnrest = 20
            containedUnrest = 0
            populaceName = "critics"
            dProtestorsDie = 40
            dProtestorShootsBack = 10
            changeFearAndUnrest = True
            attackEffectivenessModifier = 0
        End If

        If typeId = 802 Then 'revolutionaries
            protestorsHero = True
            warriorsHero = False
            modifierPercentage = 20
            warriorMultiplier2 = 5
            containedFear = 0
            failedFear = 40
            failedUnrest = 30
            containedUnrest = 10
            populaceName = "revolutionaries"
            dProtestorsDie = 20
            dProtestorShootsBack = 5
            changeFearAndUnrest = True
            attackEffectivenessModifier = 2

            'Modify
            If game.EventRelatedObj.Helper_PolticsEnabled = True Then

                tempInt = Val(game.Data.StringListObj(cSEPoliti).GetData2(0, tempPoliID, 1, "uprisingPDL", 2))
                ' A PDL above 1000 multiplies the modifier: PDL 1500 gives 20 + CInt(20 * 500 /
                ' 100) = 120.
                If tempInt > 1000 Then modifierPercentage += CInt((modifierPercentage * (tempInt - 1000)) / 100)

                'Revolutionaries in the CONTROL range are stronger
                If modifierPercentage > 40 Then modifierPercentage = 40 + CInt((modifierPercentage - 40) * 0.5)
                ' The bands apply in sequence to the value already compressed by the line before.
                ' 120 becomes 40 + 40 = 80 first, then 50 + CInt(30 * 0.3) = 59 here, which stays
                ' below 60; 70 is the hard ceiling.
                If modifierPercentage > 50 Then modifierPercentage = 50 + CInt((modifierPercentage - 50) * 0.3)
                If modifierPercentage > 60 Then modifierPercentage = 60 + CInt((modifierPercentage - 60) * 0.1)
                If modifierPercentage > 70 Then modifierPercentage = 70

                'Revolutionaries LOSE A LOT if their PDL goes above 1000
                If tempInt > 1000 Then warriorMultiplier2 -= CInt((warriorMultiplier2 * modifierPercentage) / 100)
                ' With a PDL above 1000, the multiplier also shrinks by the final modifier taken
                ' as a percentage: 5 - CInt(5 * 59 / 100) = 2. The floor here keeps it at 1 or
                ' more.
                If warriorMultiplier2 < 1 Then warriorMultiplier2 = 1
            End If

        End If

        ' Syndicate crews are counted directly from the syndicate_crew column, with no happiness
        ' scaling and no randomisation of defender power. Their numbers are shown and killed
        ' without the x100 display factor used for other groups.
        If typeId = 100105 Then 'syndicate crews
            crewHero = True
            modifierPercentage = 30
            warriorMultiplier2 = 5
            populaceName = "Syndicate Crews"
            dProtestorsDie = 4
            dProtestorShootsBack = 2
            changeFearAndUnrest = True
            containedUnrest = -5
            failedUnrest = 10
            attackEffectivenessModifier = -3
        End If

        ' A modifier of 100 keeps the full crew count as defender power.
        If typeId = 100106 Then 'syndicate crews
            crewHero = True
            modifierPercentage = 100
            warriorMultiplier2 = 5
            populaceName = "Syndicate Crews"
            dProtestorsDie = 2
            dProtestorShootsBack = 1
            changeFearAndUnrest = True
            containedUnrest = -10
            failedUnrest = 20
            attackEffectivenessModifier = -3
        End If

        ' Cult members leave fear and unrest unchanged, since all contained and failed amounts are
        ' 0. Their high loss divisors make both sides lose few.
        If typeId = 100380 Then 'cult members
            protestorsHero = True
            warriorsHero = True
            modifierPercentage = 100
            warriorMultiplier2 = 5
            populaceName = "Cult Members"
            dProtestorsDie = 80
            dProtestorShootsBack = 40
            changeFearAndUnrest = True
            containedUnrest = 0
            failedUnrest = 0
            attackEffectivenessModifier = 5
        End If

        'apply multiplier
        warriorMultiplier2 = warriorMultiplier2 * extraSoldierMultiplier
        ' The product is rounded back to an Integer, so 3 * 0.3 = 0.9 becomes 1, and 3 * 0.1 = 0.3
        ' becomes 0 and is lifted to 1 here.
        If warriorMultiplier2 < 1 Then warriorMultiplier2 = 1

        'percentage overrule
        If percentageOverrule > -1 Then modifierPercentage = percentageOverrule

        ' The overrule just above replaces the modifier after all type and politics adjustments,
        ' and an overrule of 0 leaves no defender power at all. The result fields are cleared here
        ' so a caller reads only this fight's outcome.
        localTempText = ""
        localTempVariableInt1 = 0
        localTempVariableInt2 = 0
        localTempVariableBoolean1 = False

        'Get "Civilian" troops of the Zone
        'Get the "Security personnel"
        Dim populaceCivilianSoldiers As Integer = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "qol_security", 2))

        'hardcoded if :-(
        If uprisingEventPresentKey > -1 Then populaceCivilianSoldiers = 0

        ' qol_security is the zone's security personnel count, zeroed above for the uprising
        ' types. checkHardcodedIF(4, ...) gives the count stored as populaceTotalSoldiers, with
        ' flag 0 for the whole zone and flag 1 for the fight's location.
        Dim populaceTotalSoldiers As Integer
        If wholeZoneFight = True Then
            populaceTotalSoldiers = checkHardcodedIF(4, zoneId, tempPoliID, 0, uprisingEventPresentKey)
        Else
            populaceTotalSoldiers = checkHardcodedIF(4, zoneId, tempPoliID, 1, uprisingEventPresentKey)
        End If

        'increase the soldier multiplier by the effectiveness of the unit feats in the zone
        Dim tempInt2 As Integer
        ' With politics enabled, feat 173 on units in the zone, or at the location when the whole
        ' zone is not fighting, multiplies warriorMultiplier2 in steps. A result of 4 falls in the
        ' 3 band and triples it, and 15 or more gives five times. Fractional steps are rounded, so
        ' 3 * 2.5 = 7.5 becomes 8.
        If game.EventRelatedObj.Helper_PolticsEnabled = True Then
            tempInt2 = 0

            If wholeZoneFight = True Then
                tempInt2 = CheckHardcoded_UnitFeatsInZone(zoneId, tempPoliID, 0, 173)
            Else
                tempInt2 = CheckHardcoded_UnitFeatsInZone(zoneId, tempPoliID, 1, 173)
            End If

            If tempInt2 > 0 Then

                If tempInt2 >= 15 Then
                    warriorMultiplier2 = warriorMultiplier2 * 5
                Else
                    If tempInt2 >= 10 Then
                        warriorMultiplier2 = CInt(warriorMultiplier2 * 4.5)
                    Else
                        If tempInt2 >= 7 Then
                            warriorMultiplier2 = warriorMultiplier2 * 4
                        Else
                            If tempInt2 >= 5 Then
                                warriorMultiplier2 = CInt(warriorMultiplier2 * 3.5)
                            Else
                                If tempInt2 >= 3 Then
                                    warriorMultiplier2 = warriorMultiplier2 * 3
                                Else
                                    If tempInt2 >= 2 Then
                                        warriorMultiplier2 = CInt(warriorMultiplier2 * 2.5)
                                    Else
                                        If tempInt2 >= 1 Then
                                            warriorMultiplier2 = warriorMultiplier2 * 2
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

            End If
        End If

        'if we have a military law, the soldiers fight harder
        If bottomLineUnitIsMilitary = True Then

            'increase defending power a LOT by having martial law
            warriorMultiplier2 = warriorMultiplier2 * 3

        End If

        ' Civilians count at a fifth of a soldier: 10 soldiers and 20 personnel at multiplier 3
        ' give 30 + 12 = 42. The order above matters: a base of 3, a feat result of 4 and martial
        ' law give 3 * 3 * 3 = 27.
        Dim warriorPower As Integer = populaceTotalSoldiers * warriorMultiplier2 + populaceCivilianSoldiers * warriorMultiplier2 / 5

        ' Our power is redrawn between a third of its computed value and double it, so a weaker
        ' force can still win: 42 gives a draw from 14 up to 84.
        warriorPower = DrawMod.RandyNumber.Next(warriorPower / 3, warriorPower * 2)

        're-modifiers
        If cZonePercentage > 0 Then
            ' A data1 of 30 keeps 30% of the drawn power: 84 becomes 25.2, stored as 25.
            warriorPower = warriorPower * cZonePercentage / 100
        End If

        'before we alter it, we save a version without the civilians in it
        Dim populaceTotalSoldiersOnly As Integer = populaceTotalSoldiers

        ' From here on, populaceTotalSoldiers includes the civilians at a fifth, for example 10 +
        ' CInt(20 / 5) = 14. It caps our losses and splits them between troops and personnel. The
        ' text shows a soldier as 100 and a qol_security unit as 20, matching that fifth.
        populaceTotalSoldiers += CInt(populaceCivilianSoldiers / 5)

        'Now, we create a "defender number"
        Dim defenderPower As Integer = 0
        Dim pTotal As Integer = 0
        Dim pHappiness As Integer = 0

        'now we should check how many different Popups are involved in this rising
        If protestorsHero = True Then

            'get population TOTAL & calculate protestors
            pTotal = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "pop", 2))
            ' Defender strength is population times 50 over happiness, with happiness floored at
            ' 25. Pop 200 at happiness 40 gives 250, and any happiness below 25 counts as 25,
            ' which gives 400. The one-person fallback only covers small but non-empty
            ' populations.
            pHappiness = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "popHapiness", 2))

            'correct for small values
            If pHappiness < 25 Then pHappiness = 25

            'calculate
            defenderPower += CInt((pTotal * 50) / pHappiness)

            'add one young idiot for small Zones at least
            If defenderPower = 0 And pTotal > 0 Then defenderPower = defenderPower + 1
        End If

        If warriorsHero = True Then

            'get population TOTAL & calculate protestors
            pTotal = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "worker", 2))
            ' Workers add by the same formula, so a type with both flags counts pop and worker
            ' together.
            pHappiness = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "workerHapiness", 2))

            'correct for small values
            If pHappiness < 25 Then pHappiness = 25

            'calculate
            defenderPower += CInt((pTotal * 50) / pHappiness)
        End If

        ' Free folk scale by 120 minus pop happiness, over 100: 100 free folk at happiness 70 add
        ' 50.
        If freeFolkHero = True Then

            'get population TOTAL & calculate protestors
            pHappiness = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "popHapiness", 2))

            'The more unhappy, the stronger
            pTotal = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "freefolk", 2))

            'calculate
            defenderPower += CInt((pTotal * (120 - pHappiness)) / 100)
        End If

        ' Crews count one for one from syndicate_crew, which is read into pHappiness.
        If crewHero = True Then

            'get the syndicate crews
            pHappiness = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "syndicate_crew", 2))

            'calculate
            defenderPower += pHappiness

        End If

        'change defences with defence multiplier
        defenderPower = defenderPower * modifierPercentage / 100

        'randomise the defence
        If crewHero = False Then
            ' The modifier turns the group into its fighting share: 250 at 15% becomes 37.5,
            ' stored as 38. Groups other than crews then draw between a third of that and 1.75
            ' times it, so 100 draws from 33 up to 175.
            defenderPower = DrawMod.RandyNumber.Next(defenderPower * 0.33, defenderPower * 1.75)
        End If

        'out + internal text
        If populaceCivilianSoldiers > 0 Then
            ' Soldiers are shown times 100 and personnel times 20, while the combat values stay at
            ' the internal scale.
            localTempText = (populaceTotalSoldiersOnly * 100).ToString & " soldiers and " & (populaceCivilianSoldiers * 20).ToString & " security personnel are confronting "
        Else
            localTempText = (populaceTotalSoldiersOnly * 100).ToString & " soldiers are confronting "
        End If

        If crewHero = True Then
            localTempText = localTempText & defenderPower.ToString & " " & populaceName & ". "
        Else
            localTempText = localTempText & (defenderPower * 100).ToString & " " & populaceName & ". "
        End If

        Dim ratioAttackSuccess As Single = 1

        'Difference between attacker and defender strength
        If warriorPower > defenderPower Then
            ' This divides our power by the defenders' power, so the result is above 1 when
            ' we are stronger and at most 1 otherwise. A zero defender power counts as 1, and
            ' a ratio of 0 is raised to 0.25 by the floor below.
            ratioAttackSuccess = warriorPower / System.Math.Max(1, defenderPower)
        Else
            ratioAttackSuccess = warriorPower / System.Math.Max(1, defenderPower)
        End If

        '(Small increases but getting slower)
        If ratioAttackSuccess > 2 Then ratioAttackSuccess = 2 + (ratioAttackSuccess - 2) * 0.5
        ' The ratio is compressed in bands, each working on the running value. 3 becomes 2.5, and
        ' 8 becomes 5 at the line before, then 3.8 here. The 0.25 floor raises the ratio of a much
        ' weaker force.
        If ratioAttackSuccess > 3 Then ratioAttackSuccess = 3 + (ratioAttackSuccess - 3) * 0.4
        If ratioAttackSuccess > 4 Then ratioAttackSuccess = 4 + (ratioAttackSuccess - 4) * 0.3
        If ratioAttackSuccess > 5 Then ratioAttackSuccess = 5

        ' The ratio also feeds the pillage percentage of typeIds 528 and 529, so this compression
        ' limits pillage as well.
        If ratioAttackSuccess < 0.25 Then ratioAttackSuccess = 0.25

        'now we should calculate how many of our troops die
        Dim numberDefenderDie As Integer = defenderPower * (1 / System.Math.Max(1, ratioAttackSuccess)) / dProtestorsDie

        'and how many of the populace die
        Dim numberAttackerDie As Integer = warriorPower * ratioAttackSuccess / dProtestorShootsBack + 0.5

        ' Our losses are defender power, divided by the ratio when it is above 1, then by
        ' dProtestorsDie: 100 at ratio 2 with 40 gives 1.25, stored as 1. Populace losses are our
        ' power times the ratio, over dProtestorShootsBack, plus 0.5: 150 at 1.5 with 10 gives 23.
        ' Each side's losses are then capped at the other figure over dProtestorShootsBack plus
        ' one, so defender power 100 caps populace losses at 11.
        If numberAttackerDie > CInt(defenderPower / dProtestorShootsBack + 1) Then numberAttackerDie = CInt(defenderPower / dProtestorShootsBack + 1)
        If numberDefenderDie > CInt(populaceTotalSoldiers / dProtestorShootsBack + 1) Then numberDefenderDie = CInt(populaceTotalSoldiers / dProtestorShootsBack + 1)

        'the populace always loses at least in proportion to our losses
        If numberAttackerDie * warriorMultiplier2 < numberDefenderDie Then
            ' When populace losses times the multiplier fall below ours, the populace loss is
            ' reset to ours times the multiplier and redrawn between half and double, but no
            ' higher than defender power. Our 2 losses at multiplier 3 give 6, then a draw from 3
            ' up to 12.
            numberAttackerDie = numberDefenderDie * warriorMultiplier2
            numberAttackerDie = DrawMod.RandyNumber.Next(numberAttackerDie / 2, numberAttackerDie * 2)
            If numberAttackerDie > defenderPower Then numberAttackerDie = defenderPower
        End If

        ' The caps are applied again because the redraw above can exceed them.
        If numberAttackerDie > CInt(defenderPower / dProtestorShootsBack + 1) Then numberAttackerDie = CInt(defenderPower / dProtestorShootsBack + 1)
        If numberDefenderDie > CInt(populaceTotalSoldiers / dProtestorShootsBack + 1) Then numberDefenderDie = CInt(populaceTotalSoldiers / dProtestorShootsBack + 1)

        'Makes sure attackers and Defenders DO NOT exceed absolute limits
        If numberAttackerDie > defenderPower Then numberAttackerDie = defenderPower
        ' Neither side loses more than it fielded. So numberDefenderDie is positive only when
        ' populaceTotalSoldiers is at least 1, which keeps the troop share division below away
        ' from zero.
        If numberDefenderDie > populaceTotalSoldiers Then numberDefenderDie = populaceTotalSoldiers

        ' deadAssets is the troop share of our losses and deadCivilians the security personnel
        ' share. assetLevelsToLose is five Security Asset levels per personnel unit lost.
        Dim deadAssets As Integer = 0
        Dim deadCivilians As Integer = 0
        Dim assetLevelsToLose As Integer = 0
        Dim assetDeathText As String = ""

        Dim ratioAssetsAgainstCivilianSoldiers As Single

        'now, for the Populace Good
        If numberDefenderDie > 0 Then

            'ratio of soldiers against all troops, to calculate the relative loss of soldiers
            ratioAssetsAgainstCivilianSoldiers = populaceTotalSoldiersOnly / populaceTotalSoldiers
            'Convert it to losses
            deadAssets = numberDefenderDie * ratioAssetsAgainstCivilianSoldiers
            ' Losses are split by the troop share of the combined total. 10 soldiers and 20
            ' personnel give 10 / 14, so 3 losses make 2.14, stored as 2 troop losses and 1
            ' personnel loss, which costs 5 asset levels. With fewer than 3 personnel their added
            ' share rounds to 0, so all losses fall on troops.
            deadCivilians = numberDefenderDie - deadAssets
            If deadCivilians < 0 Then deadCivilians = 0

            'security personnel losses in asset levels
            assetLevelsToLose = System.Math.Ceiling(deadCivilians * 5)
        End If

        'random loss of Security Asset levels
        If assetLevelsToLose > 0 Then
            ' Candidate assets are collected for this zone: in a whole-zone fight any asset of the
            ' zone is involved, otherwise only those at the fight location's coordinates. Only
            ' asset types with a positive qol_security in list 147 are added. Their security,
            ' divided by the type's divisor from list 144 and rounded up, becomes the asset's
            ' weight.
            Dim assetList As New SimpleList
            Dim zoneAssetList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(checkPath, 148, 0, 0))
            Dim assetPopupatList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(checkPath, 147, 0, 0))
            Dim assetTypeList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(checkPath, 144, 0, 0))

            ' In the zone asset rows, column 0 is the zone id, 1 the asset type, 3 and 4 the
            ' coordinates and 9 the asset id.
            For row As Integer = 0 To game.Data.StringListObj(zoneAssetList).Length
                Dim assetZoneId As Integer = Val(game.Data.StringListObj(zoneAssetList).Data(row, 0))
                If assetZoneId = zoneId Then
                    Dim assetTypeId As Integer = Val(game.Data.StringListObj(zoneAssetList).Data(row, 1))
                    Dim assetX As Integer = Val(game.Data.StringListObj(zoneAssetList).Data(row, 3))
                    Dim assetY As Integer = Val(game.Data.StringListObj(zoneAssetList).Data(row, 4))

                    Dim assetInvolved As Boolean = False
                    If wholeZoneFight = True Then
                        assetInvolved = True
                    Else
                        If zoneLocationNr > -1 AndAlso (game.Data.LocObj(zoneLocationNr).X = assetX And game.Data.LocObj(zoneLocationNr).Y = assetY) Then assetInvolved = True
                    End If

                    If assetInvolved = True Then
                        Dim assetSecurity As Integer = Val(game.Data.StringListObj(assetPopupatList).GetData3(0, assetTypeId, 2, 3, 3, "qol_security", 4))
                        If assetSecurity > 0 Then
                            Dim assetId As Integer = Val(game.Data.StringListObj(zoneAssetList).Data(row, 9))
                            Dim assetDivider As Integer = Val(game.Data.StringListObj(assetTypeList).GetData(0, assetTypeId, 2))
                            If assetDivider > 0 Then assetSecurity = System.Math.Ceiling(assetSecurity / assetDivider)
                            ' Going by the read-back below, Data1 to Data4 hold the type id, x, y
                            ' and the levels deducted from levelsLeft. The random draw from 1 to
                            ' the weight follows them.
                            assetList.Add(assetId, assetSecurity, assetTypeId, assetX, assetY, assetSecurity, DrawMod.RandyNumber.Next(1, assetSecurity), False, False)
                        End If
                    End If
                End If
            Next

            ' Counter holds the last index, so -1 means an empty list. A zero total weight is
            ' excluded because it is the divisor of the chance below.
            If assetList.Counter > -1 And assetList.totalWeight() > 0 Then
                assetList.SortOnData5()
                Dim assetWeightTotal As Integer = assetList.totalWeight()
                Dim levelsLeft As Integer = assetLevelsToLose

                For nr As Integer = 0 To assetList.Counter
                    If levelsLeft > 0 Then
                        ' Each asset gets one roll, scaled by its share of the weight and by the
                        ' levels lost per personnel unit. Weight 4 of a total of 10, with 5 levels
                        ' lost and 20 personnel, gives 4 * 1000 * 0.25 / 10 = 100, about a
                        ' one-in-ten hit. Levels are lost only when at least 3 personnel took
                        ' part, so the personnel divisor is not zero. Each hit deducts the asset's
                        ' weight from levelsLeft and removes one level through
                        ' ExecHardcodedSet(48, ...).
                        Dim chance As Integer = assetList.Weight(nr) * 1000 * (assetLevelsToLose / populaceCivilianSoldiers) / assetWeightTotal
                        If DrawMod.RandyNumber.Next(0, 1000) <= chance Then
                            levelsLeft -= assetList.Data4(nr)
                            Dim assetName As String = game.Data.StringListObj(assetTypeList).GetData(0, assetList.Data1(nr), 1)
                            assetDeathText = assetDeathText & "Security Asset '" & assetName & "' (" & assetList.Data2(nr).ToString & "," & assetList.Data3(nr).ToString & ") lost a level. "
                            ExecHardcodedSet(48, zoneId, assetList.Id(nr), 1, "", -1)
                        End If
                    End If
                Next
            End If
        End If

        'remove the killed populace
        If numberAttackerDie > 0 Then
            ' When both pop and worker fought, losses are split by their current sizes: pop 300,
            ' worker 100 and 40 losses take 30 and 10. Each column is clamped at 0. Otherwise the
            ' first set flag, in the order below, picks the single column that loses.
            If protestorsHero = True And warriorsHero = True Then
                Dim popTotal As Integer = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "pop", 2))
                Dim workerTotal As Integer = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "worker", 2))
                Dim popShare As Integer = popTotal
                Dim workerShare As Integer = workerTotal
                If popShare + workerShare > 0 Then
                    popTotal -= CInt(numberAttackerDie * (popShare / (popShare + workerShare)))
                    If popTotal < 0 Then popTotal = 0
                    game.Data.StringListObj(cSEDatRef).SetData2(0, zoneId, 1, "pop", 2, popTotal, False)
                    workerTotal -= CInt(numberAttackerDie * (workerShare / (popShare + workerShare)))
                    If workerTotal < 0 Then workerTotal = 0
                    game.Data.StringListObj(cSEDatRef).SetData2(0, zoneId, 1, "worker", 2, workerTotal, False)
                End If
            ElseIf protestorsHero = True Then
                Dim remaining As Integer = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "pop", 2))
                remaining -= numberAttackerDie
                If remaining < 0 Then remaining = 0
                game.Data.StringListObj(cSEDatRef).SetData2(0, zoneId, 1, "pop", 2, remaining, False)
            ElseIf warriorsHero = True Then
                Dim remaining As Integer = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "worker", 2))
                remaining -= numberAttackerDie
                If remaining < 0 Then remaining = 0
                game.Data.StringListObj(cSEDatRef).SetData2(0, zoneId, 1, "worker", 2, remaining, False)
            ElseIf freeFolkHero = True Then
                Dim remaining As Integer = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "freefolk", 2))
                remaining -= numberAttackerDie
                If remaining < 0 Then remaining = 0
                game.Data.StringListObj(cSEDatRef).SetData2(0, zoneId, 1, "freefolk", 2, remaining, False)
                ' After free folk change, Helper_ZoneKeyToFreeFolk is called for the zone, as in
                ' the deportation and relocation steps below.
                Helper_ZoneKeyToFreeFolk(zoneId)
            ElseIf crewHero = True Then
                Dim remaining As Integer = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "syndicate_crew", 2))
                remaining -= numberAttackerDie
                If remaining < 0 Then remaining = 0
                game.Data.StringListObj(cSEDatRef).SetData2(0, zoneId, 1, "syndicate_crew", 2, remaining, False)
            End If
        End If

        'remove our killed troops
        If deadAssets > 0 Then
            ' Troop losses go through ExecHardcodedSet 7 for the whole zone or 32 for the
            ' location, with the uprising unit key passed along.
            If wholeZoneFight = True Then
                ExecHardcodedSet(7, zoneId, tempPoliID, deadAssets, "", uprisingEventPresentKey)
            Else
                ExecHardcodedSet(32, zoneId, tempPoliID, deadAssets, "", uprisingEventPresentKey)
            End If
        End If

        Dim troopsSucceeded As Boolean = False
        Dim troopsFailed As Boolean = False

        'FEAR and UNREST are hardcoded based on failure and success in containing the populace
        If changeFearAndUnrest = True Then

            Dim newFear As Integer = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "fear", 2))
            Dim newUnrest As Integer = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "unrest", 2))

            ' Success is decided on the randomised, percentage-adjusted powers, and a tie counts
            ' as success.
            If warriorPower >= defenderPower Then
                troopsSucceeded = True
                newFear = newFear + containedFear

                If containedUnrest > 0 Then localTempText = localTempText & "+" & containedUnrest.ToString & " Unrest. "
                If containedUnrest <= 0 Then localTempText = localTempText & containedUnrest.ToString & " Unrest. "
                newUnrest = newUnrest + containedUnrest

                'check what percentage of the unrest drops as a result of the containment
                If CInt(newUnrest * unrestDropPercentage / 100) > 0 Then localTempText = localTempText & "-" & CInt(newUnrest * unrestDropPercentage / 100).ToString & " Unrest. "

                ' The drop applies to unrest after containedUnrest: 40 + 10 = 50, and at 50% it
                ' loses 25, leaving 25; the text shows +10 and then -25. The same rounded amount
                ' is used for the text and the value.
                newUnrest -= CInt(newUnrest * unrestDropPercentage / 100)
                localTempText = localTempText & "Our troops SUCCEEDED in containing the " & populaceName & ". "
                If containedFear > 0 Then localTempText = localTempText & "+" & containedFear.ToString & " Fear. "

            Else
                troopsFailed = True
                newFear = newFear + failedFear
                newUnrest = newUnrest + failedUnrest

                localTempText = localTempText & "Our troops FAILED in containing the " & populaceName & ". "
                If failedUnrest > 0 Then localTempText = localTempText & "+" & failedUnrest.ToString & " Unrest. "
                If failedFear > 0 Then localTempText = localTempText & "+" & failedFear.ToString & " Fear. "

            End If

            ' Both values are clamped to 0..100 before they are stored.
            If newFear > 100 Then newFear = 100
            If newUnrest > 100 Then newUnrest = 100
            If newUnrest < 0 Then newUnrest = 0
            If newFear < 0 Then newFear = 0

            game.Data.StringListObj(cSEDatRef).SetData2(0, zoneId, 1, "fear", 2, newFear, False)
            game.Data.StringListObj(cSEDatRef).SetData2(0, zoneId, 1, "unrest", 2, newUnrest, False)

        End If

        If deadAssets > 0 Then
            ' Troop losses are shown times 100. The asset text is added only when security
            ' personnel took part, with a fallback line when no asset lost a level.
            localTempText = localTempText & "We lost " & (deadAssets * 100).ToString & " troops. "

            'get Asset deaths text
            If populaceCivilianSoldiers > 0 Then
                If assetDeathText.Length > 0 Then
                    localTempText = localTempText & assetDeathText
                Else
                    localTempText = localTempText & "Security Assets managed to avoid losing levels. "
                End If
            End If

        End If

        If numberAttackerDie > 0 Then
            If crewHero = True Then
                localTempText = localTempText & numberAttackerDie.ToString & " " & populaceName & " were killed. "
            Else
                localTempText = localTempText & (numberAttackerDie * 100).ToString & " " & populaceName & " were killed. "
            End If
        End If

        'hardcoded section for this event - destroying Asset levels
        If typeId = 529 Or typeId = 528 Then

            'Remove "levels" of assets, depends on the success
            If troopsSucceeded = True Then

                ' The levels come from a draw between a fortieth and a tenth of our combined
                ' total, so 60 gives a draw from 2 up to 6. The halving bands below apply in turn,
                ' so 12 becomes 8 and then 7, and 14 is the cap. checkHardcodedIF(25, ...) returns
                ' the count reported as levelsDestroyed.
                Dim assetLevels As Integer = DrawMod.RandyNumber.Next(populaceTotalSoldiers / 40, populaceTotalSoldiers / 10)

                'The more violent, the more levels of asset levels destroyed
                If typeId = 529 Then assetLevels = assetLevels * 2

                'new = less asset losses
                If assetLevels >= 4 Then assetLevels = 4 + ((assetLevels - 4) / 2)
                If assetLevels >= 6 Then assetLevels = 6 + ((assetLevels - 6) / 2)
                If assetLevels >= 8 Then assetLevels = 8 + ((assetLevels - 8) / 2)
                If assetLevels >= 10 Then assetLevels = 10 + ((assetLevels - 10) / 2)
                If assetLevels >= 12 Then assetLevels = 12 + ((assetLevels - 12) / 2)

                'max point
                If assetLevels > 14 Then assetLevels = 14

                Dim levelsDestroyed As Integer = 0
                If assetLevels > 0 Then
                    levelsDestroyed = checkHardcodedIF(25, zoneId, 0, assetLevels, -1)
                End If

                If levelsDestroyed > 0 Then
                    localTempText = localTempText & levelsDestroyed.ToString & " levels of Assets were destroyed. "
                End If

            End If

        End If

        If typeId = 529 Or typeId = 528 Then

            'Create PILLAGE

            'Did we have a success ?
            If troopsSucceeded = True Then

                'pillage % based on the power ratio
                Dim oldPopulaceCredits As Integer = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "popCredits", 2))
                ' Pillage takes a share of the zone's private credits and food, and the credits
                ' are added to the polity. The percentage starts at 15 times the compressed ratio
                ' and is tripled for 529: ratio 2.5 gives 38, or 114 for 529, which the bands
                ' below bring down step by step to 74. 90 is the cap.
                Dim oldPopulaceFood As Integer = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "privateFood", 2))

                Dim potentialPillage As Integer = Val(game.Data.StringListObj(cSEPoliti).GetData2(0, tempPoliID, 1, "credits", 2))

                Dim potentialPillageTotalSize As Integer = Val(game.Data.StringListObj(cSEPoliti).GetData2(0, tempPoliID, 1, "size", 2))

                'Pillage base percentage
                Dim pillagePercentage As Integer = 15 * ratioAttackSuccess

                'The more violent, the more pillage
                If typeId = 529 Then pillagePercentage = pillagePercentage * 3

                'Use a different curve now
                If pillagePercentage >= 40 Then pillagePercentage = 40 + (pillagePercentage - 40) * 0.9
                If pillagePercentage >= 50 Then pillagePercentage = 50 + (pillagePercentage - 50) * 0.8
                If pillagePercentage >= 60 Then pillagePercentage = 60 + (pillagePercentage - 60) * 0.6
                If pillagePercentage >= 70 Then pillagePercentage = 70 + (pillagePercentage - 70) * 0.35
                If pillagePercentage >= 80 Then pillagePercentage = 80 + (pillagePercentage - 80) * 0.1

                'max point
                If pillagePercentage > 90 Then pillagePercentage = 90

                'Pillaged credits
                Dim pillagedCredits As Integer = oldPopulaceCredits * pillagePercentage / 100

                'Pillaged food
                Dim pillagedFood As Integer = oldPopulaceFood * pillagePercentage / 100

                ' Nothing moves when no credits would be taken, even if some food would be. The
                ' pillaged food is also passed to ExecHardcodedSet(11, ...).
                If pillagedCredits > 0 Then

                    'Do it !
                    localTempText = localTempText & pillagedCredits.ToString & " Credits and " & pillagedFood.ToString & " Food was pillaged. "

                    oldPopulaceCredits = oldPopulaceCredits - pillagedCredits
                    oldPopulaceFood = oldPopulaceFood - pillagedFood

                    'Get credits
                    potentialPillage = potentialPillage + pillagedCredits

                    'Save new credit levels of the private people
                    game.Data.StringListObj(cSEDatRef).SetData2(0, zoneId, 1, "popCredits", 2, oldPopulaceCredits, False)
                    game.Data.StringListObj(cSEDatRef).SetData2(0, zoneId, 1, "privateFood", 2, oldPopulaceFood, False)

                    'Add to political zone
                    game.Data.StringListObj(cSEPoliti).SetData2(0, tempPoliID, 1, "credits", 2, potentialPillage, False)

                    'Assets
                    ExecHardcodedSet(11, zoneId, 7, pillagedFood, "", -1)

                End If

            End If

        End If

        'Thieves steal credits when we fail
        If typeId = 2 Then

            If troopsFailed = True Then

                ' On failure, thieves move polity credits into the zone's private credits. The
                ' base is polity credits per size unit, scaled up only when defender power exceeds
                ' 200. 5000 credits, size 9 and defender power 100 give 500, then +20 and +10 make
                ' 530, which is redrawn between 132 and 530 and capped at the polity's credits.
                Dim oldPopulaceCredits As Integer = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "popCredits", 2))

                Dim potentialPillage As Integer = Val(game.Data.StringListObj(cSEPoliti).GetData2(0, tempPoliID, 1, "credits", 2))

                Dim potentialPillageTotalSize As Integer = Val(game.Data.StringListObj(cSEPoliti).GetData2(0, tempPoliID, 1, "size", 2))

                'Pillage base amount
                Dim pillagePercentage As Integer = (System.Math.Max(200, defenderPower) / 200) * (potentialPillage / (potentialPillageTotalSize + 1))
                pillagePercentage = pillagePercentage + 20
                If pillagePercentage > 1000 Then pillagePercentage = 1000 + CInt((pillagePercentage - 1000) * 0.8)
                If pillagePercentage > 2000 Then pillagePercentage = 2000 + CInt((pillagePercentage - 2000) * 0.6)
                If pillagePercentage > 4000 Then pillagePercentage = 4000 + CInt((pillagePercentage - 4000) * 0.4)
                If pillagePercentage > 8000 Then pillagePercentage = 8000 + CInt((pillagePercentage - 8000) * 0.2)

                'add bonus
                pillagePercentage = pillagePercentage + 10

                'randomise
                pillagePercentage = DrawMod.RandyNumber.Next(pillagePercentage / 4, pillagePercentage)
                If pillagePercentage > potentialPillage Then pillagePercentage = potentialPillage

                If pillagePercentage > 0 Then

                    'Do it !
                    localTempText = localTempText & pillagePercentage.ToString & " Credits got stolen by the thieves. "

                    potentialPillage = potentialPillage - pillagePercentage
                    oldPopulaceCredits = oldPopulaceCredits + pillagePercentage

                    'Save new credit levels of the private people
                    game.Data.StringListObj(cSEDatRef).SetData2(0, zoneId, 1, "popCredits", 2, oldPopulaceCredits, False)

                    'Take from political zone
                    game.Data.StringListObj(cSEPoliti).SetData2(0, tempPoliID, 1, "credits", 2, potentialPillage, False)

                End If

            End If

        End If

        'Militants lower worker happiness
        If typeId = 3 Then

            If troopsFailed = True Then

                Dim happiness As Integer = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "workerHapiness", 2))

                Dim oldHappiness As Integer = happiness
                ' Failure cuts worker happiness by a random 10 to 25 percent of its value: 60 at
                ' 20% loses 12.
                Dim lossPercentage As Integer = DrawMod.RandyNumber.Next(10, 25)

                happiness -= CInt(happiness * lossPercentage / 100)
                Dim happinessLoss As Integer = oldHappiness - happiness

                'Save data
                If happinessLoss > 0 Then
                    localTempText = localTempText & "Worker Happiness decreased with -" & happinessLoss.ToString & ". "
                    game.Data.StringListObj(cSEDatRef).SetData2(0, zoneId, 1, "workerHapiness", 2, happiness, False)
                End If

            End If
        End If

        'Agitators and militants recruit rebels
        If typeId = 6 Or typeId = 7 Then
            If troopsFailed = True Then

                Dim rebelManpower As Integer = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "rebelManpower", 2))
                Dim popTotal As Integer = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "pop", 2))

                Dim manpowerGain As Integer = 0

                ' Failure moves a random percentage of pop into rebelManpower, using the ranges
                ' below. Pop 500 at 4 percent moves 20, which the text shows as +2000 by appending
                ' 00.
                If typeId = 6 Then manpowerGain = DrawMod.RandyNumber.Next(2, 5)
                If typeId = 7 Then manpowerGain = DrawMod.RandyNumber.Next(4, 10)

                'calculate
                manpowerGain = (popTotal * manpowerGain) / 100

                'Save data
                If manpowerGain > 0 Then

                    rebelManpower = rebelManpower + manpowerGain
                    popTotal = popTotal - manpowerGain
                    If 0 > popTotal Then popTotal = 0
                    localTempText = localTempText & "Rebel Manpower went up with +" & manpowerGain.ToString & "00. "

                    game.Data.StringListObj(cSEDatRef).SetData2(0, zoneId, 1, "rebelManpower", 2, rebelManpower, False)
                    game.Data.StringListObj(cSEDatRef).SetData2(0, zoneId, 1, "pop", 2, popTotal, False)

                End If

            End If
        End If

        'Workers lower their efficiency as permanent penalty
        If typeId = 51 Or typeId = 52 Then
            If troopsFailed = True Then

                'get total penalty pp
                Dim prodPenalty As Integer = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "publicProdPenalty", 2))

                Dim penaltyGain As Integer = 0

                ' Failure raises publicProdPenalty by a random draw: 20 to 40 for typeId 51, and
                ' 60 plus a 10 to 30 draw for 52. The total is capped at 100.
                If typeId = 51 Then penaltyGain = DrawMod.RandyNumber.Next(20, 40)
                If typeId = 52 Then penaltyGain = DrawMod.RandyNumber.Next(10, 30) + 60

                'Save data
                If penaltyGain > 0 Then

                    prodPenalty = prodPenalty + penaltyGain
                    If prodPenalty > 100 Then prodPenalty = 100
                    localTempText = localTempText & "Public Production Penalty went up with +" & penaltyGain.ToString & ". "

                    game.Data.StringListObj(cSEDatRef).SetData2(0, zoneId, 1, "publicProdPenalty", 2, prodPenalty, False)

                End If

            End If
        End If

        If typeId = 530 Then
            If troopsSucceeded = True Then

                'MOVE POPULATION OUT OF THE CITY INTO THE WASTELANDS
                Dim freeFolkTotal As Integer = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "freefolk", 2))
                ' Success deports part of pop into freefolk. The base is pop times 5 plus the
                ' unrest from before the fight, over 100; it is compressed by the bands and capped
                ' at 90, then a tenth of it plus 2 leave. Pop 400 at unrest 45 gives 200, the
                ' bands bring it to 81, so CInt(8.1) + 2 = 10 leave, shown as 1000.
                Dim popTotal As Integer = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "pop", 2))

                'calculate
                Dim deported As Integer = popTotal * ((5 + oldUnrest) / 100)

                If deported >= 40 Then deported = 40 + ((deported - 40) * 0.9)
                If deported >= 50 Then deported = 50 + ((deported - 50) * 0.8)
                If deported >= 60 Then deported = 60 + ((deported - 60) * 0.6)
                If deported >= 70 Then deported = 70 + ((deported - 70) * 0.35)
                If deported >= 80 Then deported = 80 + ((deported - 80) * 0.1)

                'max point
                If deported > 90 Then deported = 90

                'how many leave
                deported = CInt(deported / 10) + 2

                popTotal = popTotal - deported
                If 0 > popTotal Then popTotal = 0
                freeFolkTotal = freeFolkTotal + deported

                game.Data.StringListObj(cSEDatRef).SetData2(0, zoneId, 1, "pop", 2, popTotal, False)
                game.Data.StringListObj(cSEDatRef).SetData2(0, zoneId, 1, "freefolk", 2, freeFolkTotal, False)
                Helper_ZoneKeyToFreeFolk(zoneId)

                localTempText = localTempText & (deported * 100).ToString & " Population were deported to the wastelands. "

            End If
        End If

        If typeId = 527 Then
            If troopsSucceeded = True Then

                'MOVE FREE FOLKS OUT OF WASTELAND
                Dim freeFolkTotal As Integer = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "freefolk", 2))
                ' Success moves free folk into pop. The free folk count is compressed by the same
                ' bands, capped at 90 and divided by a random draw from Next(3, 6): 30 free folk
                ' divided by 3 move 10.
                Dim popTotal As Integer = Val(game.Data.StringListObj(cSEDatRef).GetData2(0, zoneId, 1, "pop", 2))

                Dim relocated As Integer = freeFolkTotal

                If relocated >= 40 Then relocated = 40 + ((relocated - 40) * 0.9)
                If relocated >= 50 Then relocated = 50 + ((relocated - 50) * 0.8)
                If relocated >= 60 Then relocated = 60 + ((relocated - 60) * 0.6)
                If relocated >= 70 Then relocated = 70 + ((relocated - 70) * 0.35)
                If relocated >= 80 Then relocated = 80 + ((relocated - 80) * 0.1)

                'max point
                If relocated > 90 Then relocated = 90

                relocated = relocated / DrawMod.RandyNumber.Next(3, 6)

                popTotal = popTotal + relocated
                freeFolkTotal = freeFolkTotal - relocated
                If 0 > freeFolkTotal Then freeFolkTotal = 0

                'Relocate freefolks
                game.Data.StringListObj(cSEDatRef).SetData2(0, zoneId, 1, "pop", 2, popTotal, False)
                game.Data.StringListObj(cSEDatRef).SetData2(0, zoneId, 1, "freefolk", 2, freeFolkTotal, False)
                Helper_ZoneKeyToFreeFolk(zoneId)

                localTempText = localTempText & (relocated * 100).ToString & " Free Folk were relocated into the Zone's City. "

            End If
        End If

        If typeId = 73 Or typeId = 74 Then
            'notify the outcome
            Dim tempListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(checkPath, 169, 0, 0))
            If troopsSucceeded = True Then
                game.Data.StringListObj(tempListId).SetData(0, "TEMP20", 1, "1", False)
            Else
                game.Data.StringListObj(tempListId).SetData(0, "TEMP20", 1, "0", False)
            End If
        End If

        ''''''''''''''''''''''''''''''''''''''''
        ''Morality''
        ''''''''''''''''''''''''''''''''''''''''
        'Perform violent attack of security forces: -X morality
        If game.EventRelatedObj.Helper_PolticsEnabled = True And attackEffectivenessModifier > 0 Then
            ' With politics enabled, a positive attackEffectivenessModifier lowers the polity's
            ' morality by that amount and a negative one raises it by its size. 0 leaves morality
            ' unchanged.
            localTempText = localTempText & "Violent use of security and/or military troops against 'civilians' results in -" & attackEffectivenessModifier.ToString & " morality. "

            'get old value
            Dim morality As Integer = Val(game.Data.StringListObj(cSEPoliti).GetData2(0, tempPoliID, 1, "morality", 2))

            'calculate
            morality = morality - attackEffectivenessModifier

            game.Data.StringListObj(cSEPoliti).SetData2(0, tempPoliID, 1, "morality", 2, morality, True)
        Else
            If game.EventRelatedObj.Helper_PolticsEnabled = True And attackEffectivenessModifier < 0 Then
                localTempText = localTempText & "Violent use of security and/or military troops against 'non-civilians' results in +" & System.Math.Abs(attackEffectivenessModifier).ToString & " morality. "

                'get old value
                Dim morality As Integer = Val(game.Data.StringListObj(cSEPoliti).GetData2(0, tempPoliID, 1, "morality", 2))

                'calculate
                morality = morality + System.Math.Abs(attackEffectivenessModifier)

                game.Data.StringListObj(cSEPoliti).SetData2(0, tempPoliID, 1, "morality", 2, morality, True)
            End If
        End If

        ' Results for the caller, alongside localTempText: the success flag, our losses and the
        ' populace losses.
        localTempVariableBoolean1 = troopsSucceeded
        localTempVariableInt1 = numberDefenderDie
        localTempVariableInt2 = numberAttackerDie

    End Sub

End Class
