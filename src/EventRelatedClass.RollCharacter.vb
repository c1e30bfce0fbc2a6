' Creates one new character row for a regime in a data-library string list and returns the new
' character id. It first resolves about twenty string lists by number and reads regime flags and
' attributes. It then rolls a capability category from 1 to 5, limited by how many high-category
' characters the regime already has, followed by sex, age, birth round, attribute columns and a
' portrait made of frame parts and, optionally, new-style portrait files. Unless only a temporary
' graphic is wanted, it goes on to link the character to a ruler or dynastic leader, pick names,
' simulate a career that writes skill XP and log lines, and assign traits. Every step writes into
' the same freshly appended row, so the order of steps matters.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Builds the character and returns its id. cultureId below 1 falls back to the regime's
    ''' default culture. fixedSex above 0 forces the sex, and minAge and finalAge steer the age
    ''' roll. finalCapCategory both raises and caps the category, and finalCareerId forces the last
    ''' career steps. fixedRandySeed above 0 reseeds the local generator. justForTempGfxUse stops
    ''' after the portrait, and a feudalFacLeaderId of 0 or more makes the character a relative of
    ''' that leader.
    ''' </summary>
    Public Function Helper_RollCharacter(cultureId As Integer, regimeNr As Integer, dataLib As String, Optional minAge As Integer = 0, Optional fixedSex As Integer = 0, Optional extraLine As String = "", Optional finalAge As Integer = -1, Optional finalCapCategory As Integer = -1, Optional finalCareerId As Integer = -1, Optional thirdparty As Boolean = False, Optional languageOverride As Integer = -1, Optional fixedRandySeed As Integer = -1, Optional justForTempGfxUse As Boolean = False, Optional feudalFacLeaderId As Integer = -1, Optional blockAdvPolCharAssign As Boolean = False) As Integer
        ' Each list id is found in two steps: the data library name and a fixed number are
        ' resolved through CheckStringlistID, and GetStringListByID then gives the index used with
        ' game.Data.StringListObj below.
        Dim CareerAllowListId As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataLib, 123, 0, 0))
        Dim FacetsListId As Integer = TGame.HandyFunctionsObj.GetStringListByID(
                TGame.EventRelatedObj.CheckStringlistID(dataLib, 143, 0, 0))

        Dim CharactersListId As Integer = TGame.HandyFunctionsObj.GetStringListByID(
                TGame.EventRelatedObj.CheckStringlistID(dataLib, 196, 0, 0))
        Dim CareerSkillXpId As Integer = TGame.HandyFunctionsObj.GetStringListByID(
                TGame.EventRelatedObj.CheckStringlistID(dataLib, 199, 0, 0))
        Dim CareerQualifiersId As Integer = TGame.HandyFunctionsObj.GetStringListByID(
                TGame.EventRelatedObj.CheckStringlistID(dataLib, 203, 0, 0))

        Dim CareerTransitionsId As Integer = TGame.HandyFunctionsObj.GetStringListByID(
            TGame.EventRelatedObj.CheckStringlistID(dataLib, 204, 0, 0))

        Dim CharacterLogId As Integer = TGame.HandyFunctionsObj.GetStringListByID(
            TGame.EventRelatedObj.CheckStringlistID(dataLib, 198, 0, 0))

        Dim DeedCategoryListId As Integer = TGame.HandyFunctionsObj.GetStringListByID(
            TGame.EventRelatedObj.CheckStringlistID(dataLib, 206, 0, 0))

        Dim DeedGroupListId As Integer = TGame.HandyFunctionsObj.GetStringListByID(
            TGame.EventRelatedObj.CheckStringlistID(dataLib, 205, 0, 0))

        Dim DeedListId As Integer = TGame.HandyFunctionsObj.GetStringListByID(
            TGame.EventRelatedObj.CheckStringlistID(dataLib, 207, 0, 0))
        Dim HeroTraitsId As Integer = TGame.HandyFunctionsObj.GetStringListByID(
            TGame.EventRelatedObj.CheckStringlistID(dataLib, 197, 0, 0))

        Dim DifferentNobleFamiliesId As Integer = TGame.HandyFunctionsObj.GetStringListByID(
                TGame.EventRelatedObj.CheckStringlistID(dataLib, 258, 0, 0))

        Dim RegimeAttributesId As Integer = TGame.HandyFunctionsObj.GetStringListByID(
                TGame.EventRelatedObj.CheckStringlistID(dataLib, 210, 0, 0))

        Dim portraitsId As Integer = TGame.HandyFunctionsObj.GetStringListByID(
            TGame.EventRelatedObj.CheckStringlistID(dataLib, 310, 0, 0))
        Dim CultureListId As Integer = TGame.HandyFunctionsObj.GetStringListByID(
            TGame.EventRelatedObj.CheckStringlistID(dataLib, 306, 0, 0))

        Dim ListOfParallelClansId As Integer = TGame.HandyFunctionsObj.GetStringListByID(
            TGame.EventRelatedObj.CheckStringlistID(dataLib, 256, 0, 0))

        Dim FemaleNamesId As Integer = TGame.HandyFunctionsObj.GetStringListByID(
            TGame.EventRelatedObj.CheckStringlistID(dataLib, 291, 0, 0))

        Dim GovernorListsId As Integer = TGame.HandyFunctionsObj.GetStringListByID(
            TGame.EventRelatedObj.CheckStringlistID(dataLib, 388, 0, 0))

        Dim RegimeCharacterDefaultsId As Integer = TGame.HandyFunctionsObj.GetStringListByID(
            TGame.EventRelatedObj.CheckStringlistID(dataLib, 437, 0, 0))

        Dim PortraitIdentifierId As Integer = TGame.HandyFunctionsObj.GetStringListByID(
            TGame.EventRelatedObj.CheckStringlistID(dataLib, 438, 0, 0))

        Dim UnitTypeAiWeightsId As Integer = TGame.HandyFunctionsObj.GetStringListByID(
            TGame.EventRelatedObj.CheckStringlistID(dataLib, 156, 0, 0))


        ' Regime rows in the string lists are keyed by the regime's id rather than by its index
        ' regimeNr, so every lookup below uses regimeLink.
        Dim regimeLink As Integer = game.Data.RegimeObj(regimeNr).id

        Dim richChanceBootst As Integer

        Dim politicsEnabled As Boolean = False
        If Helper_PolticsEnabled() Then politicsEnabled = True
        Dim generateRealisticFamilyTree As Boolean
        Dim oligarchIRClassDynamicIsOn As Boolean
        Dim commanderAbilityBaseBonus As Integer

        generateRealisticFamilyTree = False
        richChanceBootst = 0
        oligarchIRClassDynamicIsOn = False
        commanderAbilityBaseBonus = 0
        ' The family-tree linking further down runs only with politics on, no dynastic leader
        ' passed in, the game past round 0, and a character that is not third-party.
        If politicsEnabled And feudalFacLeaderId = -1 And game.Data.Round >= 1 And thirdparty = False Then
            generateRealisticFamilyTree = True
        End If

        ' These three regime feats turn on fixed modifiers. The first adds 10 to every career
        ' skill value, the second lowers attribute columns 47 and 49, and the third gives a 50%
        ' chance of one extra capability category.
        If game.EventRelatedObj.CheckHardHasRegimeFeat(regimeLink, 542) > 0 Then
            richChanceBootst = 10
        End If

        If game.EventRelatedObj.CheckHardHasRegimeFeat(regimeLink, 543) > 0 Then
            oligarchIRClassDynamicIsOn = True
        End If
        If game.EventRelatedObj.CheckHardHasRegimeFeat(regimeLink, 544) > 0 Then
            commanderAbilityBaseBonus = 50
        End If

        ' The characterCapabilityBonus attribute works as a percent chance used twice further
        ' down, each time able to raise the category by one.
        Dim capabilityBonusBase As Integer = Val(game.Data.StringListObj(RegimeAttributesId).GetData2(0, regimeLink, 1, "characterCapabilityBonus", 2))

        Dim careerGenerateNavyCharacter As Boolean = False
        Dim TownNameFallBack As Integer = 0

        'part of temp gfx generation
        If Not justForTempGfxUse Then
            ' The flag is cleared on every real generation, so it stays set only when this call
            ' produces the leader for the regime whose turn it is. Temporary graphics generation
            ' leaves it untouched.
            game.EditObj.se1_leaderGeneratedForCurrentTurn = False
        End If

        ' A navy character is rolled when navy rules are on and career 1004 is asked for. The
        ' original languageOverride is kept in TownNameFallBack as the row key for the SE_Trade
        ' lists. The normal career simulation is skipped, and age, culture and language are
        ' replaced with fixed or random values.
        If game.EventRelatedObj.Helper_NavyEnabled() AndAlso finalCareerId = 1004 Then
            finalCareerId = -1
            TownNameFallBack = languageOverride

            fixedSex = 0
            minAge = 16
            finalAge = RandyNumber.Next(18, 26)
            capabilityBonusBase = 0
            cultureId = 0
            languageOverride = RandyNumber.Next(1, 4)

            careerGenerateNavyCharacter = True
        End If

        Dim tempNumber, tempNum, tempNum2, tempNum3, tempNum4, tempNum5 As Integer

        Dim tempList As SimpleList
        Dim tempString2, tempString As String
        Dim capabilityBonusTotal As Integer
        Dim x, y, numericChance, categoryChance As Integer
        Dim regimeCount As Integer
        Dim cultureGroup, languageNr As Integer
        Dim newCharId, genderNr, age As Integer

        ' regimeCount is the number of rows in list 123 whose column 8 holds this regime. It
        ' widens the quotas for categories 4 and 5 below.
        For x = 0 To game.Data.StringListObj(CareerAllowListId).Length
            If CInt(Val(game.Data.StringListObj(CareerAllowListId).Data(x, 8))) = regimeLink Then
                regimeCount += 1
            End If
        Next

        ' A cultureId of 0 or less, including the navy case, takes column 2 of the regime's row in
        ' the facets list. The culture row then gives the culture group from column 1 and the
        ' language from column 5.
        If cultureId < 1 Then
            cultureId = Val(game.Data.StringListObj(FacetsListId).GetData(0, regimeLink, 2))
        End If
        cultureGroup = Val(game.Data.StringListObj(CultureListId).GetData(0, cultureId, 1))
        If cultureGroup = 104 Then
            x = x
        End If

        languageNr = Val(game.Data.StringListObj(CultureListId).GetData(0, cultureId, 5))

        ' A languageOverride of 0 or more replaces the culture's language. The special value -2
        ' turns into language -1, which is passed on to the name generator as it is.
        If languageOverride > -1 Then
            languageNr = languageOverride
        End If
        If languageOverride = -2 Then
            languageNr = -1
        End If


        ' Column 4 of the culture group's portrait row, when positive, forces the sex. This runs
        ' after the fixedSex argument is read, so it wins over the caller's choice, and in the
        ' navy case too.
        tempNum4 = Val(game.Data.StringListObj(portraitsId).GetData(0, cultureGroup, 4))
        If tempNum4 > 0 Then fixedSex = tempNum4

        ' The new row is appended first and every later write targets its index numericChance.
        ' Because the list's Length is used as its last row index throughout, after AddRow it
        ' points at the new row.
        game.Data.StringListObj(CharactersListId).AddRow(game.Data.StringListObj(CharactersListId).Length)


        numericChance = game.Data.StringListObj(CharactersListId).Length
        ' The new id is one more than the highest id in column 0, and at least 1. For example, a
        ' highest id of 57 gives 58, and an empty list gives 1.
        tempNumber = game.Data.StringListObj(CharactersListId).GetHighestValue(0, False)
        If tempNumber < 0 Then tempNumber = 0
        tempNumber += 1

        newCharId = tempNumber
        game.Data.StringListObj(CharactersListId).Data(numericChance, 0) = tempNumber.ToString
        game.Data.StringListObj(CharactersListId).Data(numericChance, 5) = regimeLink.ToString

        ' This tallies how many of the regime's characters already sit in each category from
        ' column 1. The new row is included with an empty category, which counts as 0 and does not
        ' affect categories 4 and 5.
        tempList = New SimpleList
        For x = 0 To game.Data.StringListObj(CharactersListId).Length
            If CInt(Val(game.Data.StringListObj(CharactersListId).Data(x, 5))) = regimeLink Then
                tempNumber = Val(game.Data.StringListObj(CharactersListId).Data(x, 1))
                tempList.AddWeight(tempNumber, 1, 0, 0, 0, 0, 0, True, False, False)
            End If
        Next


        ' Categories 1 to 3 are always allowed, so the roll loop below always ends. Categories 4
        ' and 5 are opened only while the regime is under quota.
        Dim allowedRange(6) As Boolean
        allowedRange(1) = True
        allowedRange(2) = True
        allowedRange(3) = True

        ' For category 4 the quota is the larger of one per 20 rounds and regimeCount, plus one.
        ' At round 45 with regimeCount 2 it is max(2, 2) + 1 = 3, so a fourth category-4 character
        ' is refused while three already exist.
        tempNumber = Math.Floor(game.Data.Round / 20)
        tempNum = regimeCount

        tempNum2 = Math.Max(tempNumber, tempNum) + 1
        If tempList.FindWeight(4, -1, -1, -1, -1, -1) < tempNum2 Then
            allowedRange(4) = True
        End If

        ' For category 5 the quota is the larger of one per 50 rounds and a third of regimeCount,
        ' plus one. At round 45 with regimeCount 2 it is max(0, 0) + 1 = 1, so category 5 is
        ' allowed only while the regime has none.
        tempNumber = Math.Floor(game.Data.Round / 50)
        tempNum = Math.Floor(regimeCount / 3)
        tempNum2 = Math.Max(tempNumber, tempNum) + 1
        If tempList.FindWeight(5, -1, -1, -1, -1, -1) < tempNum2 Then
            allowedRange(5) = True
        End If

        ' Every draw made through r comes from this local generator. A positive fixedRandySeed
        ' makes those draws repeat exactly. Draws through RandyNumber and Helper_RollDice do not
        ' depend on this seed.
        Dim r As Random = New Random(RandyNumber.Next(0, 1000000))
        If fixedRandySeed > 0 Then
            r = New Random(fixedRandySeed)
        End If


        ' The base roll gives categories 1, 2 and 3 a 30% chance each, category 4 7.5% and
        ' category 5 2.5%. It is repeated until the result falls in an allowed range.
        Do
            tempNumber = r.Next(0, 1000)
            If tempNumber < 300 Then
                tempNum = 1
            ElseIf tempNumber < 600 Then
                tempNum = 2
            ElseIf tempNumber < 900 Then
                tempNum = 3
            ElseIf tempNumber < 975 Then
                tempNum = 4
            Else
                tempNum = 5
            End If

            ' Governor-list entries 28 and 11 for the regime each adjust the roll with a 50%
            ' chance. Entry 28 raises categories 1 to 3 by one, and entry 11 lowers categories 3
            ' to 5 by one. Both can apply within the same pass.
            If game.Data.StringListObj(GovernorListsId).FindValue2(0, regimeLink, 1, 28) AndAlso tempNum < 4 AndAlso r.Next(0, 100) < 50 Then
                tempNum += 1
            End If
            If game.Data.StringListObj(GovernorListsId).FindValue2(0, regimeLink, 1, 11) AndAlso tempNum > 2 AndAlso r.Next(0, 100) < 50 Then
                tempNum -= 1
            End If
        Loop While Not allowedRange(tempNum)


        Dim ai As Integer


        ' Column 2 of row 42 in the AI-weights list controls an extra step for AI regimes. At 30
        ' or more they always gain one category, and from 20 to 29 they gain one 70% of the time.
        ' This step can reach 6 and skips the quota check, so it is clamped to 5 further down.
        ai = Val(game.Data.StringListObj(UnitTypeAiWeightsId).GetData(0, 42, 2))

        If game.Data.RegimeObj(regimeNr).AI Then
            If ai >= 30 Then
                tempNum += 1
            ElseIf ai >= 20 Then
                If r.Next(0, 100) < 70 Then tempNum += 1
            Else
                If ai >= 20 AndAlso r.Next(0, 100) < 40 Then tempNum += 1
            End If
        End If
        ' A dynastic relative is never below category 2.
        If feudalFacLeaderId > -1 Then
            tempNum = Math.Max(2, tempNum)
        End If

        categoryChance = tempNum
        ' A requested finalCapCategory above the roll is used if its range is open. Otherwise the
        ' code tries one step lower, then two, and if none of these checks passes the rolled value
        ' stays.
        If finalCapCategory > categoryChance Then
            If allowedRange(finalCapCategory) Then
                categoryChance = finalCapCategory
            ElseIf allowedRange(Math.Max(1, finalCapCategory - 1)) Then
                categoryChance = Math.Max(1, finalCapCategory - 1)
            ElseIf allowedRange(Math.Max(0, finalCapCategory - 2)) Then
                categoryChance = Math.Max(1, finalCapCategory - 2)
            End If
        End If

        ' With the commander feat, the category has a 50% chance to gain one step, capped at 5.
        If commanderAbilityBaseBonus > 0 Then
            If r.Next(0, 100) < commanderAbilityBaseBonus Then
                categoryChance += 1
            End If
            If categoryChance > 5 Then categoryChance = 5
        End If


        If categoryChance > 5 Then categoryChance = 5

        ' With navy rules, the mthLeaderRecruit attribute gives a chance to lower the category by
        ' one, never below 1. r.Next(0, 7) yields 0 to 6, so a value of 3 lowers it 4 times in 7.
        If game.EventRelatedObj.Helper_NavyEnabled() Then
            tempNum2 = Val(game.Data.StringListObj(RegimeAttributesId).GetData2(0, regimeLink, 1, "mthLeaderRecruit", 2))
            If tempNum2 > 0 AndAlso r.Next(0, 7) <= tempNum2 Then
                categoryChance -= 1
                If categoryChance < 1 Then categoryChance = 1
            End If
        End If


        ' Each of the two bonus checks succeeds when r.Next(0, 100) is at most the base, so a base
        ' of 20 succeeds 21 times in 100. capabilityBonusTotal is scaled down by the category
        ' reached after the first check.
        If capabilityBonusBase > 0 Then

            capabilityBonusTotal = capabilityBonusBase
            If r.Next(0, 100) <= capabilityBonusBase Then
                categoryChance += 1
                If categoryChance > 5 Then categoryChance = 5
            End If
            If categoryChance = 2 Then capabilityBonusTotal = capabilityBonusTotal * 0.75
            If categoryChance = 3 Then capabilityBonusTotal = capabilityBonusTotal * 0.5
            If categoryChance = 4 Then capabilityBonusTotal = capabilityBonusTotal * 0.25
            If r.Next(0, 100) <= capabilityBonusBase Then
                categoryChance += 1
                If categoryChance > 5 Then categoryChance = 5
            End If
        End If

        ' A positive finalCapCategory is a hard ceiling that overrides every bonus above. For
        ' example, a requested 2 turns a rolled 4 into 2.
        If categoryChance > finalCapCategory And finalCapCategory > 0 Then categoryChance = finalCapCategory

        ' A navy character gets a fresh category, and the later rolls overwrite the earlier ones.
        ' If the regime's meritocracy value is positive, category 4 comes out 5% of the time, 3
        ' about 31%, 2 about 42% and 1 about 22%. Otherwise category 3 comes out 10% of the time,
        ' 2 36% and 1 54%.
        If careerGenerateNavyCharacter Then
            Dim MthRegimesId As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 550, 0, 0))
            tempNum2 = Val(game.Data.StringListObj(MthRegimesId).GetData2(0, TownNameFallBack, 1, "meritocracy", 2))

            If tempNum2 > 0 Then
                'meritocracy
                categoryChance = 1
                If r.Next(0, 100) < 66 Then categoryChance = 2
                If r.Next(0, 100) < 33 Then categoryChance = 3
                If r.Next(0, 100) < 5 Then categoryChance = 4
            Else
                categoryChance = 1
                If r.Next(0, 100) < 40 Then categoryChance = 2
                If r.Next(0, 100) < 10 Then categoryChance = 3
            End If
        End If

        ' Column 1 stores the final category. This is the same column the quota tally above reads
        ' for later characters.
        game.Data.StringListObj(CharactersListId).Data(numericChance, 1) = categoryChance.ToString
        ' Third-party characters get 12 in column 6 and 1 in column 27, while all others get 1 in
        ' column 6.
        If thirdparty = False Then
            game.Data.StringListObj(CharactersListId).Data(numericChance, 6) = 1.ToString
        Else
            game.Data.StringListObj(CharactersListId).Data(numericChance, 6) = 12.ToString
            game.Data.StringListObj(CharactersListId).Data(numericChance, 27) = 1.ToString
        End If

        tempNumber = 1

        ' Without a forced sex, r.Next(0, 100) above 66 gives sex 2, which happens 33 times in
        ' 100. Otherwise the sex is 1.
        If r.Next(0, 100) > 66 Then
            tempNumber = 2
        End If

        If fixedSex > 0 Then
            tempNumber = fixedSex
        End If
        game.Data.StringListObj(CharactersListId).Data(numericChance, 15) = tempNumber.ToString
        genderNr = tempNumber
        tempNumber = 0
        ' The age starts at 17 to 34 and can gain 17 three times, with chances of 39%, 24% and 9%,
        ' so it tops out at 85. The roll is repeated while it is below minAge. After 100 tries
        ' minAge is cleared so the loop must end.
        Do
            tempNumber += 1
            age = r.Next(17, 35)
            If r.Next(0, 100) > 60 Then age += 17
            If r.Next(0, 100) > 75 Then age += 17
            If r.Next(0, 100) > 90 Then age += 17


            If tempNumber > 99 Then
                minAge = 0
            End If
        Loop While minAge > 0 And age < minAge

        ' A positive finalAge replaces the rolled age with finalAge minus 5 up to finalAge plus 4,
        ' never under 17.
        If finalAge > 0 Then
            age = finalAge + r.Next(0, 10) - 5
            If age < 17 Then age = 17
        End If

        ' The birth round in column 16 is the current round minus six rounds per year of age, with
        ' a jitter of -3 to +3. At round 12 and age 30 it lands between -171 and -165.
        tempNumber = game.Data.Round - (age * 6)
        tempNumber += 3 - r.Next(0, 7)
        game.Data.StringListObj(CharactersListId).Data(numericChance, 16) = tempNumber.ToString

        ' The second argument to Helper_RollDice for columns 35 to 39 grows with category: 4 for
        ' category 1, 5 for category 2, 6 for 3, 7 for 4 and 9 for 5.
        Dim extrarerollmodifier(6) As Integer
        extrarerollmodifier(1) = -1
        extrarerollmodifier(3) = 1
        extrarerollmodifier(4) = 2
        extrarerollmodifier(5) = 4

        For x = 35 To 39
            tempNumber = Helper_RollDice(10, 5 + extrarerollmodifier(categoryChance))
            game.Data.StringListObj(CharactersListId).Data(numericChance, x) = tempNumber.ToString

        Next

        Dim minimumCharisma As Integer = 0

        ' Columns 45 to 52 are processed in ascending order. Column 47 is fixed before column 49
        ' reads minimumCharisma, so the two depend on that order.
        For x = 45 To 52
            tempNumber = Helper_RollDice(50, 2)
            ' Two times in three, column 46 is pulled halfway toward 25.
            If x = 46 AndAlso r.Next(0, 100) < 66 Then tempNumber = (25 + tempNumber) / 2
            ' One time in three, column 47 is pulled halfway toward 80. Categories above 1 then
            ' add five points per category, capped at 100. The result is saved as the floor
            ' reference for column 49.
            If x = 47 Then
                If r.Next(0, 100) < 33 Then
                    tempNumber = (80 + tempNumber) / 2
                End If
                If categoryChance > 1 Then
                    tempNumber += categoryChance * 5
                    If tempNumber > 100 Then tempNumber = 100
                End If
                minimumCharisma = tempNumber
            End If


            ' A column-49 value more than 30 below column 47 is pulled halfway up. For example, 30
            ' against 75 becomes 52.5, which the Integer assignment rounds to 52.
            If x = 49 AndAlso tempNumber < minimumCharisma - 30 Then tempNumber = (minimumCharisma + tempNumber) / 2
            ' For a dynastic relative, column 49 is halved, column 51 is pulled halfway toward
            ' 100, and column 47 toward 50. The column-47 change comes after minimumCharisma was
            ' taken, so column 49 still compares against the unadjusted value.
            If feudalFacLeaderId > -1 Then

                If x = 49 Then
                    tempNumber = tempNumber / 2
                End If
                If x = 51 Then
                    tempNumber = (100 + tempNumber) / 2
                End If

                If x = 47 Then
                    tempNumber = (50 + tempNumber) / 2
                End If
            End If


            ' The oligarch feat subtracts a Helper_RollDice(20, 3) result from columns 47 and 49.
            ' The result never drops below a tenth of the value before the cut, rounded up, so 70
            ' can fall no lower than 7.
            If oligarchIRClassDynamicIsOn AndAlso (x = 47 Or x = 49) Then
                Dim tempoNumber As Integer = Math.Ceiling(tempNumber * 0.1)
                tempNumber = tempNumber - Helper_RollDice(20, 3)
                If tempoNumber > tempNumber Then
                    tempNumber = tempoNumber
                End If
                If tempNumber < 0 Then tempNumber = 0
            End If

            game.Data.StringListObj(CharactersListId).Data(numericChance, x) = tempNumber.ToString
        Next

        ' Columns 30 to 33 get independent rolls. Columns 31 to 33 may be overwritten at the end
        ' by the character's best skill values per group.
        For x = 30 To 33
            tempNumber = Helper_RollDice(100, 1)

            game.Data.StringListObj(CharactersListId).Data(numericChance, x) = tempNumber.ToString
        Next

        game.Data.StringListObj(CharactersListId).Data(numericChance, 34) = 0.ToString
        tempList = New SimpleList

        ' Each row of the character-defaults list is a candidate portrait frame group. The row
        ' gives the weight in column 3, up to two attribute ranges the new row must meet, an
        ' optional required language, and culture tags in column 1.
        For x = 0 To game.Data.StringListObj(RegimeCharacterDefaultsId).Length
            Dim frameId As Integer = Val(game.Data.StringListObj(RegimeCharacterDefaultsId).Data(x, 0))
            tempString = game.Data.StringListObj(RegimeCharacterDefaultsId).Data(x, 1)
            tempNumber = Val(game.Data.StringListObj(RegimeCharacterDefaultsId).Data(x, 3))

            Dim attr1Col As Integer = Val(game.Data.StringListObj(RegimeCharacterDefaultsId).Data(x, 4))
            Dim attr1Min As Integer = Val(game.Data.StringListObj(RegimeCharacterDefaultsId).Data(x, 5))
            Dim attr1Max As Integer = Val(game.Data.StringListObj(RegimeCharacterDefaultsId).Data(x, 6))
            Dim attr2Col As Integer = Val(game.Data.StringListObj(RegimeCharacterDefaultsId).Data(x, 7))
            Dim attr2Min As Integer = Val(game.Data.StringListObj(RegimeCharacterDefaultsId).Data(x, 8))
            Dim attr2Max As Integer = Val(game.Data.StringListObj(RegimeCharacterDefaultsId).Data(x, 9))
            Dim languageReq As Integer = Val(game.Data.StringListObj(RegimeCharacterDefaultsId).Data(x, 10))

            If InStr(tempString, "[all]") > 0 Then
                frameId = frameId
            End If
            ' A failed attribute range or a language mismatch sets the weight to zero. Such a row
            ' is dropped even when its culture tag matches.
            If attr1Col > 0 Then
                tempNum = Val(game.Data.StringListObj(CharactersListId).Data(numericChance, attr1Col))
                If Not (tempNum >= attr1Min And tempNum <= attr1Max) Then tempNumber = 0
            End If

            If attr2Col > 0 Then
                tempNum = Val(game.Data.StringListObj(CharactersListId).Data(numericChance, attr2Col))
                If Not (tempNum >= attr2Min And tempNum <= attr2Max) Then tempNumber = 0
            End If
            If languageReq > 0 AndAlso languageNr <> languageReq Then
                tempNumber = 0
            End If

            ' A row qualifies through a culture group of -1, an [all] tag, or a bracketed tag
            ' equal to the group. For example, group 3 matches a tag text of [2][3]. InStr does a
            ' plain substring search.
            If tempNumber > 0 AndAlso (cultureGroup = -1 Or InStr(tempString, "[all]") > 0 Or InStr(tempString, "[" & cultureGroup.ToString & "]") > 0) Then
                tempList.Add(frameId, tempNumber, 0, 0, 0, 0, 0, True, False)
            End If

        Next
        ' When no frame group qualifies, a message box is shown and none of the remaining steps
        ' run, including the name, career and trait steps.
        If tempList.Counter = -1 Then
            MsgBox("Portrait problem")
        Else
            Dim newDynastyPortraitFrameId As Integer

            ' The weighted pick takes fixedRandySeed when it is given and otherwise the new
            ' character id, so the frame group does not depend on r.
            If fixedRandySeed > 0 Then
                newDynastyPortraitFrameId = tempList.GetRandomIdbasedOnWeightWithSeed(fixedRandySeed)
            Else
                newDynastyPortraitFrameId = tempList.GetRandomIdbasedOnWeightWithSeed(newCharId)
            End If
            Dim tempSimpleList As SimpleList
            Dim tempSimpleList2 As SimpleList
            Dim frameSlot As Integer
            Dim frameRowId, frameGroupId, frameSlotNr, eventPicId, frameExtra, frameRows As Integer
            Dim returnTarget As Integer

            tempSimpleList = New SimpleList
            ' For each of the five frame parts, one encoded part variant is chosen. Parts used by
            ' other characters are made less likely, and use within the same regime weighs ten
            ' times as much as use elsewhere.
            For frameSlot = 1 To 5
                tempSimpleList2 = New SimpleList
                For x = 0 To game.Data.StringListObj(CharactersListId).Length
                    ' Stored parts are encoded as row id times 1000 plus variant, taken from
                    ' columns 51+2×slot and 52+2×slot. For example, row 12 with variant 3 gives
                    ' 12003. A value of 0 in the row column means no part is stored.
                    tempNumber = CInt(Val(game.Data.StringListObj(CharactersListId).Data(x, 51 + frameSlot * 2))) * 1000
                    If tempNumber > 0 Then
                        tempNum5 = Val(game.Data.StringListObj(CharactersListId).Data(x, 5))
                        tempNum = Val(game.Data.StringListObj(CharactersListId).Data(x, 52 + frameSlot * 2))
                        If tempNumber > 0 Then
                            If tempNum5 = regimeLink Then
                                tempSimpleList2.AddWeight(tempNumber + tempNum, 10, 0, 0, 0, 0, 0, True, False, False)
                            Else
                                tempSimpleList2.AddWeight(tempNumber + tempNum, 1, 0, 0, 0, 0, 0, True, False, False)
                            End If
                        End If
                    End If
                Next

                tempSimpleList = New SimpleList
                ' Candidate rows are those of the portrait-identifier list whose slot matches and
                ' whose group column equals the chosen frame group.
                For x = 0 To game.Data.StringListObj(PortraitIdentifierId).Length
                    frameRowId = Val(game.Data.StringListObj(PortraitIdentifierId).Data(x, 0))
                    frameGroupId = Val(game.Data.StringListObj(PortraitIdentifierId).Data(x, 1))
                    frameSlotNr = Val(game.Data.StringListObj(PortraitIdentifierId).Data(x, 2))
                    If frameSlotNr = frameSlot Then
                        eventPicId = Val(game.Data.StringListObj(PortraitIdentifierId).Data(x, 3))
                        frameExtra = Val(game.Data.StringListObj(PortraitIdentifierId).Data(x, 4))

                        frameRows = Val(game.Data.StringListObj(PortraitIdentifierId).Data(x, 5))
                        If frameGroupId = newDynastyPortraitFrameId Then

                            tempNumber = game.Data.EventPicNr(eventPicId)
                            tempNum = BitmapStore.Getheight(tempNumber, 0)
                            ' The number of variants in a row is the event picture's height, as
                            ' reported by BitmapStore, divided by frameRows+1 and rounded down. A
                            ' 600-pixel picture with frameRows 2 yields 200 variants, each given a
                            ' random weight from 500 to 999.
                            tempNum2 = Math.Floor(tempNum / (frameRows + 1))

                            For y = 1 To tempNum2
                                tempNum3 = frameRowId * 1000
                                tempNum3 += y - 1
                                tempSimpleList.Add(tempNum3, r.Next(500, 1000), 0, 0, 0, 0, 0, True, False)
                            Next
                        End If
                    End If
                Next


                ' Each candidate's random weight is divided by its usage tally plus one. A variant
                ' tallied at 10 keeps about a tenth of its weight.
                For x = 0 To tempSimpleList.Counter

                    tempNumber = tempSimpleList2.FindWeight(tempSimpleList.Id(x), -1, -1, -1, -1, -1)
                    If tempNumber > 0 Then
                        tempSimpleList.Weight(x) = tempSimpleList.Weight(x) / (tempNumber + 1)
                    End If
                Next

                ' After ReverseSort the entry at position 0 is taken as the chosen variant.
                tempSimpleList.ReverseSort()

                tempNumber = tempSimpleList.Id(0)
                ' The encoded id is split back into a row id and a variant. For example, 12003
                ' gives row 12 and variant 3.
                tempNum = Math.Floor(tempSimpleList.Id(0) / 1000)

                tempNum2 = tempSimpleList.Id(0) - (tempNum * 1000)

                frameSlotNr = Val(game.Data.StringListObj(PortraitIdentifierId).GetData(0, tempNum, 2))

                ' The slot order is reversed when storing. Slot 1 goes to columns 61 and 62, and
                ' slot 5 to columns 53 and 54.
                If frameSlot = 1 Then returnTarget = 5
                If frameSlot = 2 Then returnTarget = 4
                If frameSlot = 3 Then returnTarget = 3
                If frameSlot = 4 Then returnTarget = 2
                If frameSlot = 5 Then returnTarget = 1
                game.Data.StringListObj(CharactersListId).Data(numericChance, 51 + returnTarget * 2) = tempNum.ToString
                game.Data.StringListObj(CharactersListId).Data(numericChance, 52 + returnTarget * 2) = tempNum2.ToString
            Next

            ' New-style portrait files are added only when the game allows them and the designer
            ' version read from game.Data.Designer is at least 192.
            If game.allowNewGfxPortrait And CInt(Val(game.Data.Designer)) >= 192 Then


                Dim selectedGfx As Integer
                Dim portraitTechLevel As Integer
                tempNum2 = Val(game.Data.StringListObj(RegimeAttributesId).GetData2(0, regimeLink, 1, "techLevel", 2))
                portraitTechLevel = tempNum2

                Dim portraitLastingTurn As Integer = Val(game.Data.StringListObj(UnitTypeAiWeightsId).GetData(0, 15, 2))
                ' For culture groups up to 4, the portrait tech level is raised to at least 3, 4
                ' or 5 when row 15 of the AI-weights list holds 0, 1 or 2. All other groups use
                ' level 2.
                If cultureGroup <= 4 Then
                    If portraitLastingTurn = 0 And portraitTechLevel < 3 Then portraitTechLevel = 3
                    If portraitLastingTurn = 1 And portraitTechLevel < 4 Then portraitTechLevel = 4
                    If portraitLastingTurn = 2 And portraitTechLevel < 5 Then portraitTechLevel = 5

                Else
                    portraitTechLevel = 2
                End If

                ' Column 78 stores the regime's raw techLevel, raised to at least 1, not the
                ' adjusted portrait level. Column 79 stores the culture group.
                If tempNum2 < 1 Then tempNum2 = 1
                game.Data.StringListObj(CharactersListId).Data(numericChance, 78) = tempNum2.ToString
                game.Data.StringListObj(CharactersListId).Data(numericChance, 79) = cultureGroup.ToString

                selectedGfx = newDynastyPortraitFrameId
                ' r2 is seeded with the game id, so its first and second draws are the same on
                ' every call within one game. Frame groups 11, 12 and 15 therefore map to the same
                ' graphics set for every character in that game.
                Dim r2 As Random = New Random(game.Data.GameID)

                If r2.Next(0, 100) < 50 Then
                    If selectedGfx = 11 Then selectedGfx = 5
                    If selectedGfx = 12 Then selectedGfx = 6
                Else
                    If selectedGfx = 11 Then selectedGfx = 7
                    If selectedGfx = 12 Then selectedGfx = 8
                End If

                If selectedGfx = 15 Then
                    If r2.Next(0, 100) < 50 Then
                        selectedGfx = 7
                    Else
                        selectedGfx = 9
                    End If
                End If


                Dim portraitForceShort As Boolean = False

                Dim tempSelPair As Coordinate
                ' GetPortraitObj can return Nothing, and GetRandomCollection can return an empty
                ' string. In either case no portrait file columns are written.
                Dim tempportraitgrouping As SeNewGfxPortraitClass = game.CustomBitmapObj.GetPortraitObj(selectedGfx)

                ' This single roll from 1 to 99 decides, once for all layers, between the cut/long
                ' file pair and the short/cut-both pair.
                tempNumber = RandyNumber.Next(1, 100)

                If Not IsNothing(tempportraitgrouping) Then
                    Dim randomCollectionNr As String = tempportraitgrouping.GetRandomCollection()



                    If randomCollectionNr.Length >= 1 Then
                        game.Data.StringListObj(CharactersListId).Data(numericChance, 63) = tempportraitgrouping.portraitGroup.ToString
                        game.Data.StringListObj(CharactersListId).Data(numericChance, 64) = randomCollectionNr

                        ' Each of the eleven layers maps to a file-type code and a target column
                        ' in 65 to 77. Columns 72 and 76 are left free for the secondary files
                        ' returned with codes 6000 and 6200.
                        For frameSlot = 1 To 11
                            tempNum = -1
                            If frameSlot = 1 Then
                                tempNum = 0
                                tempNum2 = 65
                            End If
                            If frameSlot = 2 Then
                                tempNum = 1000
                                tempNum2 = 66
                            End If
                            If frameSlot = 3 Then
                                tempNum = 2000
                                tempNum2 = 67
                            End If
                            If frameSlot = 4 Then
                                tempNum = 3000
                                tempNum2 = 68
                            End If
                            If frameSlot = 5 Then
                                tempNum = 4000
                                tempNum2 = 69
                            End If
                            If frameSlot = 6 Then
                                tempNum = 5000
                                tempNum2 = 70
                            End If
                            If frameSlot = 7 Then
                                tempNum = 6000
                                tempNum2 = 71
                            End If
                            If frameSlot = 8 Then
                                tempNum = 7000
                                tempNum2 = 73
                            End If
                            If frameSlot = 9 Then
                                tempNum = 8000
                                tempNum2 = 74
                            End If
                            If frameSlot = 10 Then
                                tempNum = 6200
                                tempNum2 = 75
                            End If
                            If frameSlot = 11 Then
                                tempNum = 4500
                                tempNum2 = 77
                            End If

                            ' sel is three quarters of the share of cut/long pairs in percent.
                            ' With 4 short, 2 cut-both, 3 cut and 6 long files, the short/cut-both
                            ' share is 40 and sel is 45. Rolls of 45 and above then use the
                            ' short/cut-both layers. With no cut or no long files, sel is 0 and
                            ' those are always used.
                            Dim [short] As Integer = tempportraitgrouping.CountFileType(3000)
                            Dim [long] As Integer = tempportraitgrouping.CountFileType(2000)
                            Dim cut As Integer = tempportraitgrouping.CountFileType(1000)
                            Dim cutboth As Integer = tempportraitgrouping.CountFileType(4000)

                            Dim cutP As Integer = Math.Min([short], cutboth)
                            Dim lcP As Integer = Math.Min(cut, [long])
                            Dim cutboth2 As Integer = CInt(cutP / Math.Max(1, (lcP + cutP)) * 100.0)
                            If cut < 1 Or [long] < 1 Then cutboth2 = 100

                            Dim sel As Integer = 100 - cutboth2
                            sel = CInt(sel * 0.75)
                            ' In each branch exactly one pair of layer codes is dropped, so a
                            ' character never gets both the 1000/2000 layers and the 3000/4000
                            ' layers.
                            If tempNumber >= sel Or sel = 0 Then
                                If tempNum = 1000 Then tempNum = -1
                                If tempNum = 2000 Then tempNum = -1
                            Else
                                If tempNum = 3000 Then tempNum = -1
                                If tempNum = 4000 Then tempNum = -1
                            End If

                            If tempNum > -1 Then
                                ' Once a 3000-type file is placed, the later 6000 layer asks for a
                                ' short variant. This depends on slot 4 running before slot 7.
                                If tempNum = 6000 And portraitForceShort Then
                                    tempSelPair = tempportraitgrouping.GetRandomPortraitFile(tempNum, randomCollectionNr, "short", 1, cultureGroup, portraitTechLevel)
                                Else
                                    tempSelPair = tempportraitgrouping.GetRandomPortraitFile(tempNum, randomCollectionNr, "", 0, cultureGroup, portraitTechLevel)
                                End If

                                ' A negative x means no file was found, and the layer's column is
                                ' left unchanged. A y of 0 or more carries a second file only for
                                ' codes 6000 and 6200.
                                If tempSelPair.x > -1 Then
                                    If tempNum = 3000 Then
                                        portraitForceShort = True
                                    End If
                                    game.Data.StringListObj(CharactersListId).Data(numericChance, tempNum2) = tempportraitgrouping.fileName(tempSelPair.x)
                                    If tempSelPair.y > -1 And tempNum = 6000 Then
                                        game.Data.StringListObj(CharactersListId).Data(numericChance, 72) = tempportraitgrouping.fileName(tempSelPair.y)
                                    End If
                                    If tempSelPair.y > -1 And tempNum = 6200 Then
                                        game.Data.StringListObj(CharactersListId).Data(numericChance, 76) = tempportraitgrouping.fileName(tempSelPair.y)
                                    End If
                                End If
                            End If

                        Next

                    End If
                End If
            End If

            'form a realistic familytree
            Dim linkedRulerId As Integer = -1
            Dim linkedLeaderId As Integer = -1
            ' The linking below draws from RandyNumber instead of r, so fixedRandySeed does not
            ' make it repeat.
            If generateRealisticFamilyTree And justForTempGfxUse = False Then
                Dim oligarchyScore As Integer = Val(game.Data.StringListObj(RegimeAttributesId).GetData2(0, regimeLink, 1, "oligarchyScore", 2))
                Dim feudalLevel As Integer = Val(game.Data.StringListObj(RegimeAttributesId).GetData2(0, regimeLink, 1, "feudalLevel", 2))

                Dim PlayerRulersFormId As Integer = TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 200, 0, 0))
                Dim LawParameterId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 376, 0, 0))

                ' For feudal regimes, the chance of linking is 20% plus 20% per feudal level, so
                ' level 4 always links. A random ruler of this regime with a positive column 16 is
                ' picked. Its column-6 leader becomes feudalFacLeaderId, which turns on the
                ' relative naming further down. A law-parameter row with code 100938 is recorded
                ' for the new character.
                If feudalLevel > 0 And feudalFacLeaderId < 0 And RandyNumber.Next(0, 100) < 20 + (feudalLevel * 20) Then
                    tempList = New SimpleList
                    For x = 0 To game.Data.StringListObj(PlayerRulersFormId).Length
                        If CInt(Val(game.Data.StringListObj(PlayerRulersFormId).Data(x, 3))) = regimeLink AndAlso CInt(Val(game.Data.StringListObj(PlayerRulersFormId).Data(x, 16))) > 0 Then
                            tempList.AddWeight(CInt(Val(game.Data.StringListObj(PlayerRulersFormId).Data(x, 0))), 10, 0, 0, 0, 0, 0, True, False, False)
                        End If
                    Next
                    If tempList.Counter > -1 Then
                        tempNumber = tempList.GetRandomIdbasedOnWeight()
                        feudalFacLeaderId = Val(game.Data.StringListObj(PlayerRulersFormId).GetData(0, tempNumber, 6))
                        linkedRulerId = tempNumber
                        game.Data.StringListObj(LawParameterId).AddRowWithData(game.Data.StringListObj(CharactersListId).Data(numericChance, 0), "100938", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    End If
                ElseIf oligarchyScore > 0 And RandyNumber.Next(0, 100) < oligarchyScore * 2 Then
                    ' This branch is reached whenever the feudal condition fails, including a
                    ' failed feudal roll. With an oligarchy score it links with a chance of twice
                    ' the score in percent. Only rulers whose leader already has a 100902
                    ' law-parameter row are eligible, and the new character receives the same
                    ' code.
                    tempList = New SimpleList
                    For x = 0 To game.Data.StringListObj(PlayerRulersFormId).Length
                        If CInt(Val(game.Data.StringListObj(PlayerRulersFormId).Data(x, 3))) = regimeLink AndAlso CInt(Val(game.Data.StringListObj(PlayerRulersFormId).Data(x, 16))) > 0 Then
                            tempNumber = Val(game.Data.StringListObj(PlayerRulersFormId).Data(x, 6))
                            If tempNumber > 0 Then
                                ' FindRow2 returns -1 when no row has the leader id in column 0
                                ' together with 100902 in column 1.
                                tempNum = game.Data.StringListObj(LawParameterId).FindRow2(0, tempNumber, 1, 100902)
                                If tempNum > -1 Then
                                    tempList.AddWeight(CInt(Val(game.Data.StringListObj(PlayerRulersFormId).Data(x, 0))), 10, 0, 0, 0, 0, 0, True, False, False)
                                End If
                            End If
                        End If
                    Next
                    If tempList.Counter > -1 Then
                        tempNumber = tempList.GetRandomIdbasedOnWeight()
                        linkedRulerId = tempNumber
                        game.Data.StringListObj(LawParameterId).AddRowWithData(game.Data.StringListObj(CharactersListId).Data(numericChance, 0), "100902", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    End If

                End If
            End If

            ' The linked ruler's column 6 gives the leader whose traits are later copied, with
            ' small changes, instead of being rolled.
            If linkedRulerId > -1 Then
                Dim PlayerPeopleFormId As Integer = TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(dataLib, 200, 0, 0))
                tempNumber = Val(game.Data.StringListObj(PlayerPeopleFormId).GetData(0, linkedRulerId, 6))
                If tempNumber > 0 Then
                    linkedLeaderId = tempNumber
                End If
            End If

            ' Temporary graphics generation stops here. The row keeps its stats and portrait but
            ' gets no names, career, log lines or traits.
            If justForTempGfxUse Then Return newCharId

            ' This marks the character for the regime whose turn it is, together with the flag
            ' cleared near the start.
            If regimeNr = game.Data.Turn And Not justForTempGfxUse Then
                game.EditObj.se1_leaderGeneratedForCurrentTurn = True
                game.EditObj.se1_leaderGeneratedId = newCharId
            End If


            Dim feudalLordLastName As String = ""
            Dim feudalLordFirstName As String = ""
            Dim cloneName As String
            Dim previousLastName As String
            Dim firstName As String

            ' The dynastic leader's columns 3 and 4 are read here. Column 3 is kept out of the new
            ' character's column 3, and column 4 is later copied into the new character's column
            ' 4.
            If politicsEnabled And feudalFacLeaderId > -1 Then
                feudalLordLastName = game.Data.StringListObj(CharactersListId).GetData(0, feudalFacLeaderId, 3)
                feudalLordFirstName = game.Data.StringListObj(CharactersListId).GetData(0, feudalFacLeaderId, 4)
            End If
            'names
            For x = 0 To 19
                ' Up to 20 tries are made to find a column-3 name that no other character of this
                ' regime has and that differs from the leader's column 3. If every try fails, the
                ' last name generated is kept.
                cloneName = Helper_GetLinguisticsName("SE_Linguistic", 3, languageNr, genderNr, 196, 3, 0)
                Dim unique As Boolean
                unique = True
                For y = 0 To game.Data.StringListObj(CharactersListId).Length
                    If CInt(Val(game.Data.StringListObj(CharactersListId).Data(y, 5))) = regimeLink AndAlso game.Data.StringListObj(CharactersListId).Data(y, 3) = cloneName Then
                        unique = False
                        Exit For
                    End If
                Next
                If feudalLordLastName.Length > 0 AndAlso cloneName = feudalLordLastName Then
                    unique = False
                End If

                ' Setting x to 99 ends the For loop after the current pass.
                If unique Then x = 99
            Next
            previousLastName = cloneName
            game.Data.StringListObj(CharactersListId).Data(numericChance, 3) = cloneName


            For x = 0 To 19
                ' The column-4 name gets the same 20-try uniqueness check within the regime. It is
                ' drawn with gender argument 0 and has no check against the dynastic leader.
                cloneName = Helper_GetLinguisticsName("SE_Linguistic", 4, languageNr, 0, 196, 3, 0)

                Dim unique As Boolean
                unique = True

                For y = 0 To game.Data.StringListObj(CharactersListId).Length
                    If CInt(Val(game.Data.StringListObj(CharactersListId).Data(y, 5))) = regimeLink AndAlso game.Data.StringListObj(CharactersListId).Data(y, 4) = cloneName Then
                        unique = False
                        Exit For
                    End If
                Next
                If unique Then x = 99
            Next

            ' The relation label and its weight depend on the birth-round gap in years between the
            ' new character and the leader. Negative gaps mean the new character is older.
            If feudalFacLeaderId > -1 Then
                Dim indentationcheck As Integer
                indentationcheck = RandyNumber.Next(0, 100)

                Dim distancebetween As Integer
                ' Birth rounds are six per year of age, so dividing the round difference by 6
                ' turns it back into years. A leader born at round -200 and a relative born at -80
                ' are 20 years apart.
                distancebetween = CInt(Val(game.Data.StringListObj(CharactersListId).Data(numericChance, 16))) - CInt(Val(game.Data.StringListObj(CharactersListId).GetData(0, feudalFacLeaderId, 16)))
                distancebetween = distancebetween / 6


                Dim weightA As Integer = 1500
                Dim genderdescription As String
                genderdescription = ""
                ' A gap of -40 years or less makes a grandparent with weight 2000. Between -40 and
                ' 18 years it is a niece or nephew, either close (1000) or distant (500). From 19
                ' to 40 years it is two-to-one a child (5000) over a favorite relative (2000).
                ' From 41 to 60 years it is one-to-two a child over a grandchild (3000), and
                ' beyond 60 always a grandchild. Sex numbers other than 1 and 2 leave the label
                ' empty.
                If distancebetween <= -40 Then
                    If genderNr = 1 Then genderdescription = "a grandfather"
                    If genderNr = 2 Then genderdescription = "a grandmother"
                    weightA = 2000
                ElseIf distancebetween <= -20 Then
                    If indentationcheck < 50 Then
                        If genderNr = 1 Then genderdescription = "a nefue"
                        If genderNr = 2 Then genderdescription = "a niece"
                        weightA = 1000
                    Else
                        If genderNr = 1 Then genderdescription = "a distant nefue"
                        If genderNr = 2 Then genderdescription = "a distant niece"
                        weightA = 500
                    End If

                ElseIf distancebetween <= 18 Then
                    If indentationcheck < 50 Then
                        If genderNr = 1 Then genderdescription = "a nefue"
                        If genderNr = 2 Then genderdescription = "a niece"
                        weightA = 1000
                    Else
                        If genderNr = 1 Then genderdescription = "a distant nefue"
                        If genderNr = 2 Then genderdescription = "a distant niece"
                        weightA = 500
                    End If
                ElseIf distancebetween <= 40 Then
                    If indentationcheck < 66 Then
                        If genderNr = 1 Then genderdescription = "a son"
                        If genderNr = 2 Then genderdescription = "a daughter"
                        weightA = 5000
                    Else
                        If genderNr = 1 Then genderdescription = "a favorite nefue"
                        If genderNr = 2 Then genderdescription = "a favorite niece"
                        weightA = 2000
                    End If
                ElseIf distancebetween <= 60 Then
                    If indentationcheck < 33 Then
                        If genderNr = 1 Then
                            genderdescription = "a son"
                            weightA = 5000
                        End If
                        If genderNr = 2 Then
                            genderdescription = "a daughter"
                            weightA = 5000
                        End If
                    Else
                        If genderNr = 1 Then genderdescription = "a grandson"
                        If genderNr = 2 Then genderdescription = "a granddaughter"
                        weightA = 3000
                    End If
                Else
                    If genderNr = 1 Then genderdescription = "a grandson"
                    If genderNr = 2 Then genderdescription = "a granddaughter"
                    weightA = 3000
                End If


                ' The relation line is logged at round 0, like the career history, so it reads as
                ' backstory.
                tempString = "Is " & genderdescription & " to the Dynastic Leader " & feudalLordLastName & " " & feudalLordFirstName & "."
                game.Data.StringListObj(CharacterLogId).AddRowWithData(newCharId.ToString, 0.ToString, 1.ToString,
                                                                            1.ToString,
                                                                            tempString)
                ' Overwriting cloneName gives a dynastic relative the leader's column-4 value in
                ' place of the name generated just above.
                cloneName = feudalLordFirstName

                ' The SE_Politics list 593 receives the leader id, the new id, 0 and the relation
                ' weight, so a closer relation carries a larger weight.
                tempNumber = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 593, 0, 0))

                game.Data.StringListObj(tempNumber).AddRowWithData(feudalFacLeaderId.ToString, newCharId.ToString, "0", weightA.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If

            firstName = cloneName

            game.Data.StringListObj(CharactersListId).Data(numericChance, 4) = cloneName

            ' Column 13 links the character to the ruler picked during family-tree linking.
            If linkedRulerId > -1 Then
                game.Data.StringListObj(CharactersListId).Data(numericChance, 13) = linkedRulerId.ToString
            End If


            Dim careerSteps As Integer = 0
            Dim totaltnXp As Integer

            ' The career simulation runs only for non-navy characters. Navy characters get fixed
            ' background entries further down.
            If careerGenerateNavyCharacter = False Then
                Dim minAgeForRow, facetMod1, facetMod2, facetMod3, facetMod4 As Integer
                For x = 0 To game.Data.StringListObj(DeedGroupListId).Length

                    minAgeForRow = Val(game.Data.StringListObj(DeedGroupListId).Data(x, 0))

                    ' Deed-group rows apply when the age reaches column 0, and the first row
                    ' always applies. Each applying row overwrites careerSteps and multiplies
                    ' columns 35 to 39 by its percent modifiers, so several rows stack. A value of
                    ' 30 with a +10 modifier becomes 33.
                    If age >= minAgeForRow Or x = 0 Then
                        careerSteps = Val(game.Data.StringListObj(DeedGroupListId).Data(x, 1))
                        facetMod1 = Val(game.Data.StringListObj(DeedGroupListId).Data(x, 2))
                        facetMod2 = Val(game.Data.StringListObj(DeedGroupListId).Data(x, 3))
                        facetMod3 = Val(game.Data.StringListObj(DeedGroupListId).Data(x, 4))
                        facetMod4 = Val(game.Data.StringListObj(DeedGroupListId).Data(x, 5))

                        tempNumber = Val(game.Data.StringListObj(CharactersListId).Data(numericChance, 35))
                        tempNumber = tempNumber * (100 + facetMod1) / 100
                        game.Data.StringListObj(CharactersListId).Data(numericChance, 35) = tempNumber.ToString
                        tempNumber = Val(game.Data.StringListObj(CharactersListId).Data(numericChance, 36))
                        tempNumber = tempNumber * (100 + facetMod2) / 100
                        game.Data.StringListObj(CharactersListId).Data(numericChance, 36) = tempNumber.ToString

                        tempNumber = Val(game.Data.StringListObj(CharactersListId).Data(numericChance, 37))
                        tempNumber = tempNumber * (100 + facetMod2) / 100
                        game.Data.StringListObj(CharactersListId).Data(numericChance, 37) = tempNumber.ToString

                        tempNumber = Val(game.Data.StringListObj(CharactersListId).Data(numericChance, 38))
                        tempNumber = tempNumber * (100 + facetMod3) / 100
                        game.Data.StringListObj(CharactersListId).Data(numericChance, 38) = tempNumber.ToString

                        tempNumber = Val(game.Data.StringListObj(CharactersListId).Data(numericChance, 39))
                        tempNumber = tempNumber * (100 + facetMod4) / 100
                        game.Data.StringListObj(CharactersListId).Data(numericChance, 39) = tempNumber.ToString
                    End If
                Next
                Dim lastCareer As Integer = -1
                Dim careerLength As Integer = 0
                Dim leaderPath As New SimpleList
                Dim careerStep As Integer
                Dim nextCareer1, nextCareer2, nextCareer3, nextCareer4, careerCulture As Integer
                Dim specialization As String

                tempList = New SimpleList
                ' Each step picks the next career. Staying in the current one is weighted 1 plus
                ' the step number, and each listed successor is weighted 1. At step 3 staying
                ' weighs 3 against 1 per successor.
                For careerStep = 1 To careerSteps
                    tempList = New SimpleList
                    If lastCareer > 0 Then tempList.Add(lastCareer, 1 + careerStep, 0, 0, 0, 0, 0, True, False)

                    For x = 0 To game.Data.StringListObj(DeedCategoryListId).Length

                        tempNumber = Val(game.Data.StringListObj(DeedCategoryListId).Data(x, 0))
                        tempString = game.Data.StringListObj(DeedCategoryListId).Data(x, 1)
                        nextCareer1 = Val(game.Data.StringListObj(DeedCategoryListId).Data(x, 2))
                        nextCareer2 = Val(game.Data.StringListObj(DeedCategoryListId).Data(x, 3))
                        nextCareer3 = Val(game.Data.StringListObj(DeedCategoryListId).Data(x, 4))
                        nextCareer4 = Val(game.Data.StringListObj(DeedCategoryListId).Data(x, 5))
                        careerCulture = Val(game.Data.StringListObj(DeedCategoryListId).Data(x, 6))

                        ' Careers with a culture in column 6 are offered only to that culture. At
                        ' step 1 every entry career with a positive first successor is a
                        ' candidate. Later steps offer the successors of the current career.
                        If careerCulture < 1 Or careerCulture = cultureId Then
                            If careerStep = 1 Then
                                If nextCareer1 >= 1 Then
                                    tempList.Add(tempNumber, 1, 0, 0, 0, 0, 0, True, False)
                                End If
                            Else
                                If tempNumber = lastCareer Then

                                    If nextCareer1 > 0 Then
                                        tempList.Add(nextCareer1, 1, 0, 0, 0, 0, 0, True, False)
                                    End If

                                    If nextCareer2 > 0 Then
                                        tempList.Add(nextCareer2, 1, 0, 0, 0, 0, 0, True, False)
                                    End If

                                    If nextCareer3 > 0 Then
                                        tempList.Add(nextCareer3, 1, 0, 0, 0, 0, 0, True, False)
                                    End If

                                    If nextCareer4 > 0 Then
                                        tempList.Add(nextCareer4, 1, 0, 0, 0, 0, 0, True, False)
                                    End If

                                End If

                            End If
                        End If

                    Next

                    ' finalCareerId replaces all candidates on the last two steps. On the
                    ' third-last step it does so with a 50% chance, and on the fourth-last with a
                    ' 25% chance. With 5 steps, steps 4 and 5 are forced, step 3 is a coin flip
                    ' and step 2 has a one-in-four chance.
                    If finalCareerId > 0 Then

                        If careerStep >= careerSteps - 1 Then
                            tempList = New SimpleList
                            tempList.Add(finalCareerId, 1, 0, 0, 0, 0, 0, True, False)
                        ElseIf careerStep >= careerSteps - 2 Then
                            If r.Next(0, 100) < 50 Then
                                tempList = New SimpleList
                                tempList.Add(finalCareerId, 1, 0, 0, 0, 0, 0, True, False)
                            End If
                        ElseIf careerStep >= careerSteps - 3 Then
                            If r.Next(0, 100) < 25 Then
                                tempList = New SimpleList
                                tempList.Add(finalCareerId, 1, 0, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    End If


                    ' The chosen career's column-1 name goes into the log text, lowercased.
                    tempNumber = tempList.GetRandomIdbasedOnWeight()
                    tempString2 = ""
                    tempString = game.Data.StringListObj(DeedCategoryListId).GetData(0, tempNumber, 1)

                    If careerStep = 1 Then
                        tempString2 = firstName & " started career as a " & LCase(tempString) & "."
                    End If
                    ' careerLength is updated only after this block, so the phrase describes how
                    ' long the previous career lasted. Three steps as one career followed by a
                    ' change gives the quite-some-time phrase. The top skill gathered during that
                    ' career is logged as its specialization.
                    If careerStep > 1 And Not (tempNumber = lastCareer) Then
                        If leaderPath.Counter > -1 Then

                            specialization = game.Data.StringListObj(CareerQualifiersId).GetData(0, leaderPath.Id(0), 1)
                            tempString2 = tempString2 & "Specialized in " & specialization.ToLower() & ". "
                            leaderPath = New SimpleList
                        End If

                        If careerLength >= 3 Then
                            tempString2 = tempString2 & "Staid this for a very long time before finally changing career to become a " & LCase(tempString) & "."
                        End If

                        If careerLength = 2 Then
                            tempString2 = tempString2 & "Staid this for quite some time, but eventually advanced to become a " & LCase(tempString) & "."
                        End If

                        If careerLength = 1 Then
                            tempString2 = tempString2 & "After a solid period in this career become a " & LCase(tempString) & "."
                        End If

                        If careerLength = 0 Then
                            tempString2 = tempString2 & "Did this for a short time to move on and become a " &
                                        LCase(tempString) & "."
                        End If

                    End If

                    ' careerLength counts repeated steps in the same career. A change resets it,
                    ' and leaderPath with it, so each specialization covers one career only.
                    If lastCareer = tempNumber Then
                        careerLength += 1
                    Else
                        careerLength = 0
                        leaderPath = New SimpleList
                    End If
                    lastCareer = tempNumber

                    'calculate xp gains
                    Dim tnList As New SimpleList
                    ' Higher categories make more skill picks per step, one per category level.
                    ' Each pick takes the first skill after sorting the career's deed rows by
                    ' random weights, and then adds a Helper_RollDice(3, 4) result to that skill's
                    ' tally.
                    For x = 1 To categoryChance
                        Dim xpLel As SimpleList
                        xpLel = New SimpleList

                        For y = 0 To game.Data.StringListObj(DeedListId).Length
                            tempNum = Val(game.Data.StringListObj(DeedListId).Data(y, 0))
                            tempNum2 = Val(game.Data.StringListObj(DeedListId).Data(y, 1))
                            If tempNum = lastCareer Then
                                xpLel.Add(tempNum2, r.Next(0, 100), 0, 0, 0, 0, 0, True, False)
                                ' With politics on, a row for skill 21 also offers skill 61, whose
                                ' random weight reaches 199 instead of 99.
                                If tempNum2 = 21 And politicsEnabled Then
                                    xpLel.Add(61, r.Next(0, 200), 0, 0, 0, 0, 0, True, False)
                                End If
                            End If
                        Next

                        xpLel.Sort()
                        tempNumber = xpLel.Id(0)
                        tempNum = Helper_RollDice(3, 4)
                        tnList.AddWeight(tempNumber, tempNum, 0, 0, 0, 0, 0, True, False, False)

                    Next

                    ' Under law 101 the first step adds education XP to skills 14, 20, 22 and 25,
                    ' scaled by averageEducation capped at 100%. At 50%, a roll of 10 adds 5.
                    If careerStep = 1 AndAlso game.EventRelatedObj.Helper_HasLaw(101, regimeLink) Then
                        Dim educationPct As Integer = Val(game.Data.StringListObj(RegimeAttributesId).GetData2(0, regimeLink, 1, "averageEducation", 2))
                        tnList.AddWeight(14, CInt(r.Next(4, 14) * Math.Min(100, educationPct) / 100), 0, 0, 0, 0, 0, True, False, False)
                        tnList.AddWeight(20, CInt(r.Next(4, 14) * Math.Min(100, educationPct) / 100), 0, 0, 0, 0, 0, True, False, False)
                        tnList.AddWeight(22, CInt(r.Next(2, 5) * r.Next(1, 3) * r.Next(1, 3) * Math.Min(100, educationPct) / 100), 0, 0, 0, 0, 0, True, False, False)
                        tnList.AddWeight(25, CInt(r.Next(2, 5) * r.Next(1, 3) * r.Next(1, 3) * Math.Min(100, educationPct) / 100), 0, 0, 0, 0, 0, True, False, False)

                    End If

                    ' leaderPath adds up this career's tallies step by step. Its top entry after
                    ' ReverseSort names the specialization.
                    leaderPath.AddWeight(tnList)
                    leaderPath.ReverseSort()
                    tnList.ReverseSort()

                    Dim techLevel As Integer = Val(game.Data.StringListObj(RegimeAttributesId).GetData2(0, regimeLink, 1, "techLevel", 2))
                    Dim cultureLevel As Integer = Val(game.Data.StringListObj(RegimeAttributesId).GetData2(0, regimeLink, 1, "cultureLevel", 2))
                    Dim adminLevel As Integer = Val(game.Data.StringListObj(RegimeAttributesId).GetData2(0, regimeLink, 1, "adminLevel", 2))

                    If tnList.Counter > -1 Then
                        For x = 0 To tnList.Counter

                            ' Each point of tally raises the stored skill by one while it is under
                            ' 50, and adds the value before the raise to totaltnXp. A skill at 10
                            ' with a tally of 3 becomes 13 and adds 10+11+12 = 33.
                            tempNumber = Val(game.Data.StringListObj(CareerSkillXpId).GetData2(0, newCharId, 1, tnList.Id(x), 2))

                            For y = 1 To tnList.Weight(x)
                                If tempNumber < 50 Then
                                    totaltnXp += tempNumber
                                    tempNumber += 1
                                End If
                            Next

                            Dim skillGroup As Integer = Val(game.Data.StringListObj(CareerQualifiersId).GetData(0, tnList.Id(x), 12))

                            ' Skill groups 1, 2 and 3 then grow by a tenth of their value per
                            ' culture, tech or admin level. A value of 13 at tech level 3 gains
                            ' CInt(3.9) = 4 and becomes 17.
                            If skillGroup = 1 Then
                                tempNumber += CInt(tempNumber * cultureLevel / 10)
                            End If
                            If skillGroup = 2 Then
                                tempNumber += CInt(tempNumber * techLevel / 10)
                            End If
                            If skillGroup = 3 Then
                                tempNumber += CInt(tempNumber * adminLevel / 10)
                            End If

                            tempNum = 0
                            tempNum2 = 0

                            ' The skill is capped at twice the rounded average of up to three
                            ' attribute columns named by the qualifier row. Averages of 20, 30 and
                            ' 40 give a cap of 60.
                            Dim attrCol1 As Integer = Val(game.Data.StringListObj(CareerQualifiersId).GetData(0, tnList.Id(x), 2))
                            Dim attrCol2 As Integer = Val(game.Data.StringListObj(CareerQualifiersId).GetData(0, tnList.Id(x), 3))
                            Dim attrCol3 As Integer = Val(game.Data.StringListObj(CareerQualifiersId).GetData(0, tnList.Id(x), 4))
                            If attrCol1 > 0 Then
                                tempNum += CInt(Val(game.Data.StringListObj(CharactersListId).GetData(0, newCharId, attrCol1)))
                                tempNum2 += 1
                            End If
                            If attrCol2 > 0 Then
                                tempNum += CInt(Val(game.Data.StringListObj(CharactersListId).GetData(0, newCharId, attrCol2)))
                                tempNum2 += 1
                            End If
                            If attrCol3 > 0 Then
                                tempNum += CInt(Val(game.Data.StringListObj(CharactersListId).GetData(0, newCharId, attrCol3)))
                                tempNum2 += 1
                            End If

                            tempNum = CInt(tempNum / tempNum2)

                            If tempNumber > tempNum * 2 Then
                                tempNumber = tempNum * 2
                            End If

                            ' The wealth feat's 10-point bonus is added after the average cap, but
                            ' the first-attribute cap that follows can still cut it back.
                            If richChanceBootst > 0 Then
                                tempNumber += richChanceBootst
                            End If

                            ' A final cap of twice the first attribute column is applied. The
                            ' result is written back, and the next step's growth starts from it.
                            If attrCol1 > 0 Then
                                tempNum3 = Val(game.Data.StringListObj(CharactersListId).GetData(0, newCharId, attrCol1))
                                If tempNum3 * 2 < tempNumber Then tempNumber = tempNum3 * 2
                            End If


                            game.Data.StringListObj(CareerSkillXpId).
                                SetData2(0, newCharId, 1, tnList.Id(x), 2, tempNumber, True)
                        Next

                    End If


                    If tempString2.Length > 1 Then
                        game.Data.StringListObj(CharacterLogId).AddRowWithData(newCharId.ToString, 0.ToString,
                                                                               1.ToString,
                                                                               1.ToString,
                                                                               tempString2)
                    End If
                Next
                If leaderPath.Counter > -1 Then

                    specialization = game.Data.StringListObj(CareerQualifiersId).GetData(0, leaderPath.Id(0), 1)
                    tempString2 = "Specialized in " & specialization.ToLower() & ". "

                    game.Data.StringListObj(CharacterLogId).AddRowWithData(newCharId.ToString, 0.ToString,
                                                                           1.ToString,
                                                                           1.ToString,
                                                                           tempString2)
                End If
                ' Column 18 holds the sum collected in the growth loop, not the final skill
                ' values.
                game.Data.StringListObj(CharactersListId).Data(numericChance, 18) = totaltnXp.ToString


                ' A caller-supplied line longer than one character is logged at the current round,
                ' after the backstory entries logged at round 0.
                If extraLine.Length > 1 Then
                    game.Data.StringListObj(CharacterLogId).AddRowWithData(newCharId.ToString,
                                                                           game.Data.Round.ToString, 1.ToString,
                                                                           1.ToString,
                                                                           extraLine)

                End If

            End If


            ' A navy character's family background sets skill 5, 3 or 6, with equal chances, to a
            ' value of 5 to 9, raised by 10 at category 3 or by 20 at category 4. Column 3 of the
            ' SE_Trade list 252 row provides the place text used in the log line.
            If careerGenerateNavyCharacter Then
                Dim mthRegimeMemberId As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 252, 0, 0))
                tempString = game.Data.StringListObj(mthRegimeMemberId).GetData(0, TownNameFallBack, 3)
                tempNumber = r.Next(0, 100)
                tempNum = r.Next(5, 10)

                If categoryChance = 3 Then
                    tempNum += 10
                End If
                If categoryChance = 4 Then
                    tempNum += 20
                End If

                If tempNumber < 33 Then
                    tempString2 = "Grew up in a " & tempString & " MTH sailor's family."
                    game.Data.StringListObj(CareerSkillXpId).SetData2(0, newCharId, 1, 5, 2, tempNum, True)
                ElseIf tempNumber < 66 Then
                    tempString2 = "Grew up in a " & tempString & " MTH captain's family."
                    game.Data.StringListObj(CareerSkillXpId).SetData2(0, newCharId, 1, 3, 2, tempNum, True)
                Else
                    tempString2 = "Grew up in a " & tempString & " MTH ruling class family."
                    game.Data.StringListObj(CareerSkillXpId).SetData2(0, newCharId, 1, 6, 2, tempNum, True)
                End If
                game.Data.StringListObj(CharacterLogId).AddRowWithData(newCharId.ToString, 0.ToString,
                                                                     1.ToString,
                                                                     1.ToString,
                                                                     tempString2)


                ' The training background sets skill 10, 21 or 20 to a value of 1 to 14, doubled
                ' at category 3 and quadrupled at category 4. Both backgrounds write their values
                ' directly, without the growth caps used in the career loop.
                tempNumber = r.Next(0, 100)
                tempNum = r.Next(1, 15)
                If categoryChance = 3 Then
                    tempNum = tempNum * 2
                End If
                If categoryChance = 4 Then
                    tempNum = tempNum * 4
                End If

                If tempNumber < 33 Then
                    tempString2 = "Served for a few years with one of the MTH Security Detachments."
                    game.Data.StringListObj(CareerSkillXpId).SetData2(0, newCharId, 1, 10, 2, tempNum, True)
                ElseIf tempNumber < 66 Then
                    tempString2 = "Since adolescence received training to become a mechanic at the MTH secret shipwarf location."
                    game.Data.StringListObj(CareerSkillXpId).SetData2(0, newCharId, 1, 21, 2, tempNum, True)
                Else
                    tempString2 = "Was in training with the Imports department for some years."
                    game.Data.StringListObj(CareerSkillXpId).SetData2(0, newCharId, 1, 20, 2, tempNum, True)
                End If
                game.Data.StringListObj(CharacterLogId).AddRowWithData(newCharId.ToString, 0.ToString,
                                                                     1.ToString,
                                                                     1.ToString,
                                                                     tempString2)

                tempString2 = "Got choosen by the MTH to serve under your command."
                game.Data.StringListObj(CharacterLogId).AddRowWithData(newCharId.ToString, 0.ToString,
                                                                     1.ToString,
                                                                     1.ToString,
                                                                     tempString2)

                ' Column 14 stores 100000 plus the key kept in TownNameFallBack.
                game.Data.StringListObj(CharactersListId).Data(numericChance, 14) = (100000 + TownNameFallBack).ToString

            End If

            ' Column 19 gets a value from 50 to 74, and column 20 gets that value plus 10 to 19,
            ' so column 20 always ends up higher.
            tempNumber = r.Next(50, 75)
            game.Data.StringListObj(CharactersListId).Data(numericChance, 19) = tempNumber.ToString
            tempNumber += r.Next(10, 20)
            game.Data.StringListObj(CharactersListId).Data(numericChance, 20) = tempNumber.ToString

            If careerGenerateNavyCharacter = False Then

                ' Characters without a linked leader roll their traits. Characters with one copy
                ' that leader's traits.
                If linkedLeaderId = -1 Then
                    Dim smthString As New SimpleStringList
                    Dim smthString2 As New SimpleStringList
                    Dim traitName, pairA, pairB As String
                    Dim traitLevel, traitCount As Integer

                    Dim deedMode As Integer = Val(game.Data.StringListObj(FacetsListId).GetData(0, regimeLink, 1))
                    For x = 0 To game.Data.StringListObj(DifferentNobleFamiliesId).Length

                        traitName = game.Data.StringListObj(DifferentNobleFamiliesId).Data(x, 0)
                        tempNum = Val(game.Data.StringListObj(DifferentNobleFamiliesId).Data(x, 1))
                        tempNumber = Val(game.Data.StringListObj(DifferentNobleFamiliesId).Data(x, 2))
                        tempNum2 = Val(game.Data.StringListObj(DifferentNobleFamiliesId).Data(x, 3))
                        ' A trait is a candidate only if column 2 of its row is 1, its name is not
                        ' empty, and column 5 of its entry in the female-names list, looked up by
                        ' trait name, is below 1.
                        tempNum3 = Val(game.Data.StringListObj(FemaleNamesId).GetData(0, traitName, 5))
                        If traitName.Length > 0 And tempNumber = 1 And tempNum3 < 1 Then
                            Dim sumOfAllChancesToSteal As Integer = 1000

                            tempNum4 = Val(game.Data.StringListObj(RegimeAttributesId).GetData2(0, regimeLink, 1, traitName, 2))
                            If tempNum4 > 99 Then tempNum4 = 99
                            ' A regime value above 99 is capped at 99. A value of 0 or less
                            ' defaults to 33 for deed mode 1 in rounds up to 1, and to a random 20
                            ' to 79 in every other mode. In deed mode 1 after round 1 the value
                            ' stays at 0 or below, and only an exact 0 remains a candidate.
                            If tempNum4 <= 0 And deedMode = 1 And game.Data.Round <= 1 Then tempNum4 = 33
                            If tempNum4 <= 0 And Not deedMode = 1 Then tempNum4 = r.Next(20, 80)
                            ' Each trait enters a high-level list with a random weight below 10
                            ' times the value, and a low-level list with a random weight below 10
                            ' times 100 minus the value. A value of 70 draws from 700 for high and
                            ' 300 for low.
                            If tempNum4 >= 0 Then
                                sumOfAllChancesToSteal = sumOfAllChancesToSteal * tempNum4 / 100

                                ' AI regimes square the range, which widens the gap. The ranges of
                                ' 700 and 300 become 490000 and 90000.
                                If game.Data.RegimeObj(regimeNr).AI Then
                                    sumOfAllChancesToSteal *= sumOfAllChancesToSteal
                                End If

                                smthString.Add(traitName, r.Next(0, sumOfAllChancesToSteal), 0, 0, 0, 0, 0, True, False)

                                sumOfAllChancesToSteal = 1000
                                sumOfAllChancesToSteal = sumOfAllChancesToSteal * (100 - tempNum4) / 100
                                If game.Data.RegimeObj(regimeNr).AI Then
                                    sumOfAllChancesToSteal *= sumOfAllChancesToSteal
                                End If
                                smthString2.Add(traitName, r.Next(0, sumOfAllChancesToSteal), 0, 0, 0, 0, 0, True, False)
                            End If

                        End If
                    Next
                    smthString.ReverseSortHighSpeed(False)
                    smthString2.ReverseSortHighSpeed(False)

                    ' Each character gets between one and three rolled traits.
                    traitCount = r.Next(1, 4)

                    For x = 0 To traitCount - 1
                        ' The level roll gives level 1 3% of the time, level 2 6%, level 3 11%,
                        ' level 4 39%, level 5 36% and level 6 5%.
                        tempNum4 = r.Next(0, 100)
                        traitLevel = 3
                        If tempNum4 <= 2 Then
                            traitLevel = 1
                        ElseIf tempNum4 <= 8 Then
                            traitLevel = 2
                        ElseIf tempNum4 < 20 Then
                            traitLevel = 3
                        ElseIf tempNum4 <= 58 Then
                            traitLevel = 4
                        ElseIf tempNum4 < 95 Then
                            traitLevel = 5
                        Else
                            traitLevel = 6
                        End If

                        ' Levels 1 to 3 take the entry at position x of the low-level list, and
                        ' levels 4 to 6 take it from the high-level list. The chosen name is
                        ' removed from both lists.
                        If traitLevel <= 3 Then
                            traitName = smthString2.Id(x)
                            smthString.Remove(traitName)
                            smthString2.Remove(traitName)
                        Else
                            traitName = smthString.Id(x)
                            smthString2.Remove(traitName)
                            smthString.Remove(traitName)
                        End If

                        ' For each active pair in the parallel-clans list, the partner of the
                        ' chosen trait is removed from the list of the same direction. The pair
                        ' names are lowercased before the comparison and traitName is not, so a
                        ' pair matches only a lowercase trait name.
                        For y = 0 To game.Data.StringListObj(ListOfParallelClansId).Length

                            pairA = game.Data.StringListObj(ListOfParallelClansId).Data(y, 0)
                            pairB = game.Data.StringListObj(ListOfParallelClansId).Data(y, 1)

                            tempNum3 = Val(game.Data.StringListObj(ListOfParallelClansId).Data(y, 2))
                            If tempNum3 = 1 Then
                                If LCase(pairA) = traitName Then
                                    If traitLevel >= 4 Then smthString.Remove(pairB)
                                    If traitLevel <= 3 Then smthString2.Remove(pairB)
                                End If
                                If LCase(pairB) = traitName Then
                                    If traitLevel >= 4 Then smthString.Remove(pairA)
                                    If traitLevel <= 3 Then smthString2.Remove(pairA)
                                End If

                            End If
                        Next
                        ' Each rolled trait is stored as a row of character id, trait name and
                        ' level.
                        game.Data.StringListObj(HeroTraitsId).AddRowWithData(newCharId.ToString, traitName, traitLevel.ToString)
                    Next
                Else
                    ' Each copied trait has a one-in-three chance to drop a level when above 2,
                    ' and then a one-in-three chance to gain a level when below 5. Both can
                    ' happen, so level 3 can end at 2, 3 or 4.
                    For x = 0 To game.Data.StringListObj(HeroTraitsId).Length
                        tempNumber = Val(game.Data.StringListObj(HeroTraitsId).Data(x, 0))
                        If tempNumber = linkedLeaderId Then
                            tempString2 = game.Data.StringListObj(HeroTraitsId).Data(x, 1)
                            tempNum2 = Val(game.Data.StringListObj(HeroTraitsId).Data(x, 2))
                            If tempNum2 > 2 And RandyNumber.Next(0, 100) < 33 Then tempNum2 -= 1
                            If tempNum2 < 5 And RandyNumber.Next(0, 100) < 33 Then tempNum2 += 1
                            game.Data.StringListObj(HeroTraitsId).AddRowWithData(newCharId.ToString, tempString2, tempNum2.ToString)
                        End If
                    Next
                End If
            End If

            ' From round 2, a non-navy character with a militia trait of level 4 or more gets feat
            ' 9001 with a chance of the level minus 3 in ten. Level 6 gives 30%.
            If game.Data.Round >= 2 And careerGenerateNavyCharacter = False Then
                tempNumber = Val(game.Data.StringListObj(HeroTraitsId).GetData2(0, newCharId, 1, "militia", 2))
                If tempNumber >= 4 AndAlso tempNumber - 3 >= RandyNumber.Next(1, 11) Then
                    ExecHardcoded_GiveFeat(newCharId, 9001)
                End If
            End If

            ' For navy characters, each of the nine value names set positively in the SE_Trade
            ' list 550 row becomes a trait. Its level is 6 about 66% of the time, 5 about 17% and
            ' 4 about 17%.
            If careerGenerateNavyCharacter Then
                Dim MthRegimesId As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Trade", 550, 0, 0))
                For y = 1 To 9
                    tempString = ""
                    If y = 1 Then tempString = "democracy" : tempNum += 1
                    If y = 2 Then tempString = "autocracy" : tempNum += 1
                    If y = 3 Then tempString = "meritocracy" : tempNum += 1
                    If y = 4 Then tempString = "enforcement" : tempNum += 1
                    If y = 5 Then tempString = "commerce" : tempNum += 1
                    If y = 6 Then tempString = "government" : tempNum += 1
                    If y = 7 Then tempString = "fist" : tempNum += 1
                    If y = 8 Then tempString = "mind" : tempNum += 1
                    If y = 9 Then tempString = "heart" : tempNum += 1

                    tempNum2 = Val(game.Data.StringListObj(MthRegimesId).GetData2(0, TownNameFallBack, 1, tempString, 2))
                    If tempNum2 > 0 Then
                        tempNum3 = r.Next(0, 100)
                        tempNum5 = 4
                        If tempNum3 > 50 Then tempNum5 = 5
                        tempNum3 = r.Next(0, 100)
                        If tempNum3 > 33 Then tempNum5 = 6

                        game.Data.StringListObj(HeroTraitsId).AddRowWithData(newCharId.ToString, tempString, tempNum5.ToString)
                    End If
                Next
            End If

            Dim tempSimpleIntArray(9) As Integer

            ' When the qualifier list has at least 12 columns, the character's highest skill value
            ' in each group from 1 to 9 is found through qualifier column 12.
            If game.Data.StringListObj(CareerQualifiersId).Width >= 12 Then

                For y = 0 To game.Data.StringListObj(CareerSkillXpId).Length
                    tempNumber = Val(game.Data.StringListObj(CareerSkillXpId).Data(y, 0))
                    If tempNumber = newCharId Then
                        tempNum = Val(game.Data.StringListObj(CareerSkillXpId).Data(y, 1))
                        tempNum2 = Val(game.Data.StringListObj(CareerSkillXpId).Data(y, 2))

                        tempNum3 = Val(game.Data.StringListObj(CareerQualifiersId).GetData(0, tempNum, 12))
                        If tempNum3 > 0 AndAlso tempNum2 > tempSimpleIntArray(tempNum3) Then
                            tempSimpleIntArray(tempNum3) = tempNum2
                        End If
                    End If
                Next
                ' Columns 31 to 33 receive the best values for skill groups 1 to 3, which replaces
                ' the random values rolled earlier. Groups with no skills store 0.
                For y = 1 To 3
                    game.Data.StringListObj(CharactersListId).SetData(0, newCharId, 30 + y, tempSimpleIntArray(y), False)
                Next

            End If
            ' The id returned is the one written to column 0, which every other list used here
            ' refers to.
            Return newCharId

        End If

    End Function
End Class
