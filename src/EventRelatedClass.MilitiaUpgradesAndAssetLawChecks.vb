' Decides which subformations of a militia unit may be upgraded and how likely an upgrade is, and
' provides the asset, law and people lookups those decisions and unit creation rely on. The chance
' function combines regime feudal level, zone dynasty and a dynasty asset into a chance in
' thousandths. The two upgrade-list functions walk a unit's subformations against the d4685 and
' d4686 string lists to pick stronger replacement types. The asset checks read core, distribution
' and dynasty lists and roll random numbers, so repeated calls with the same arguments can return
' different counts. String lists are resolved through CheckStringlistID and GetStringListByID on
' every call, and the politics-dependent helpers return 0 or False when Helper_PolticsEnabled is
' off.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Returns an upgrade chance in thousandths, from 0 to 1000, for the zone in hed and optionally
    ''' the unit unr (-1 for none). The base is 10, or 20 per feudal level when a feudal level
    ''' survives the dynasty checks, plus 60 when the unit's dynasty holds the asset tested below.
    ''' The sum is tripled for older designer data, scaled by militancy below 100 and forced to 0
    ''' before minimumRounds. Example: feudal level 3 gives 60, the bonus makes 120, and militancy
    ''' 50 gives 60.
    ''' </summary>
    Function Helper_GetMilitiaUpgradeChanceForZoneInPromilage1000s(ByRef hed As HelperEconomyData, unr As Integer, minimumRounds As Integer) As Integer
        Dim currentChance As Integer, dynId As Integer, feudalLevel As Integer, polticsEnabled As Boolean
        Dim baseChance As Integer, dynastyBonus As Integer, afterdeath As Boolean
        Dim myHistUnit As Integer, ich As Integer, povId As Integer, hisAge As Integer, stage As Integer
        polticsEnabled = False
        myHistUnit = -1
        ' A unit with no historical record cannot carry the dynasty values read below, so it gets
        ' no chance at all.
        If unr > -1 Then
            myHistUnit = game.Data.UnitObj(unr).Historical
            If myHistUnit = -1 Then
                Return 0
            End If
        End If
        ' With politics off, feudalLevel and dynId keep their default 0, so the base stays at 10
        ' and no dynasty bonus is possible.
        If game.EventRelatedObj.Helper_PolticsEnabled() = True Then
            ich = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 200, 0, 0))
            feudalLevel = Val(game.Data.StringListObj(hed.slotRegimeKeys).GetData2(0, hed.regid, 1, "feudalLevel", 2))
            dynId = Val(game.Data.StringListObj(hed.slotZoneKeys).GetData2(0, hed.zoneId, 1, "dynasty", 2))
            polticsEnabled = True
        End If
        povId = 0
        hisAge = 0
        stage = 0
        ' Of the three historical variables, only povId is used below: it keeps the feudal level
        ' alive for a unit and selects the dynasty whose asset grants the bonus.
        If polticsEnabled = True And myHistUnit > -1 Then
            povId = game.Data.HistoricalUnitObj(myHistUnit).GiveHisVarValue(13)
            hisAge = game.Data.HistoricalUnitObj(myHistUnit).GiveHisVarValue(14)
            stage = game.Data.HistoricalUnitObj(myHistUnit).GiveHisVarValue(15)
        End If
        ' A unit without a positive povId loses the feudal level. Otherwise, including the
        ' zone-only case unr = -1, the feudal level stands only when the zone has a positive
        ' dynasty id.
        If povId <= 0 And unr > -1 Then
            feudalLevel = 0
        Else
            If dynId <= 0 Then
                feudalLevel = 0
            End If
        End If
        dynastyBonus = 0
        baseChance = 10
        currentChance = 0
        If feudalLevel > 0 Then
            ' Feudal levels scale the base in steps of 20: level 1 gives 20, level 2 gives 40 and
            ' level 4 gives 80.
            baseChance = feudalLevel * 2 * 10
        End If
        afterdeath = False
        If game.EventRelatedObj.Helper_PolticsEnabled() = True AndAlso (feudalLevel > 0 And dynId > 0) Then
            afterdeath = True
        End If
        ' Passing -1 as the character makes Helper_HasDynastySSFasset take the character from the
        ' dynasty row. Its count involves random rolls, so the 60 bonus can differ between calls.
        If povId > 0 Then
            Dim x As Integer
            x = Helper_HasDynastySSFasset(-1, 100935, povId)
            If x > 0 Then
                dynastyBonus = 60
            End If
        End If
        currentChance = baseChance + dynastyBonus
        ' Data whose Designer field parses below 243 gets three times the chance. The same
        ' threshold makes GetUpgradeableSFTypesForMilitia return an empty list.
        If CInt(Val(game.Data.Designer)) < 243 Then currentChance = currentChance * 3
        If hed.militancy < 100 Then
            ' The product is computed in floating point and rounded into the Integer, so 45 * 33 /
            ' 100 = 14.85 becomes 15. Militancy of 100 or more leaves the chance unscaled.
            currentChance = currentChance * hed.militancy / 100
        End If
        If currentChance > 1000 Then currentChance = 1000

        ' The cap is applied before the round check, so before minimumRounds the result is 0
        ' whatever the other factors.
        If game.Data.Round < minimumRounds Then currentChance = 0

        Return currentChance
    End Function
    ''' <summary>
    ''' Lists the unit's subformations that can move to a stronger type of the same predefined
    ''' family for regId. Each entry's id is the current SF type slot and its weight is the
    ''' subformation quantity times a random factor. The next value stored with each entry is the
    ''' chosen new type. The result is empty for designer data below 243, for predefined units and
    ''' for units without a historical record.
    ''' </summary>
    Function GetUpgradeableSFTypesForMilitia(regId As Integer, unr As Integer, feudalLevel As Integer, minimumRounds As Integer, law401 As Boolean) As SimpleList
        Dim i As Integer, j As Integer, start1 As Integer, lastRound As Integer
        Dim predefUnr As Integer, baselineHistUnr As Integer
        Dim oldSfType As Integer, newSfType As Integer
        Dim unr2 As Integer, sfslot1 As Integer, minSize As Integer
        Dim upgradeFound As Integer, tup As Integer, dtyp As String
        Dim d4686 As Integer, d4685 As Integer, d4681 As Integer
        Dim baseLine As Integer, tempWList As SimpleList, newBaseLine As Integer, sftypeSlot As Integer
        Dim tempWlist2 As SimpleList, predefSFtype As Integer, qty1 As Integer, lastRound1 As Integer, minSize1 As Integer
        Dim newList As New SimpleList
        d4686 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 225, 0, 0))
        d4685 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 228, 0, 0))
        d4681 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 236, 0, 0))
        Dim d4687 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 238, 0, 0))
        If CInt(Val(game.Data.Designer)) < 243 Then
            Return New SimpleList
        End If
        If game.Data.UnitObj(unr).PreDef = -1 Then
            baselineHistUnr = game.Data.UnitObj(unr).Historical
            If baselineHistUnr > -1 Then
                ' The loop runs from 0 to SFCount inclusive, treating SFCount as the last SFList
                ' index.
                For i = 0 To game.Data.UnitObj(unr).SFCount
                    unr2 = game.Data.UnitObj(unr).SFList(i)
                    sfslot1 = game.Data.SFObj(unr2).Type
                    ' SFTypeVar(81) is used as a row key of d4685. When a positive key's column 2
                    ' names another regime, the subformation is flagged and skipped entirely.
                    predefUnr = game.Data.SFTypeObj(sfslot1).SFTypeVar(81)
                    newBaseLine = 0
                    baseLine = 0
                    minSize = 9999
                    newSfType = -1
                    predefSFtype = -1
                    Dim unrulyFactionFlag As Boolean = False
                    If predefUnr > 0 Then
                        If CInt(Val(game.Data.StringListObj(d4685).GetData(0, predefUnr, 2))) = regId Then
                            predefSFtype = Val(game.Data.StringListObj(d4685).GetData(0, predefUnr, 1))
                            minSize = Val(game.Data.StringListObj(d4685).GetData(0, predefUnr, 4))
                            newBaseLine = Val(game.Data.StringListObj(d4685).GetData(0, predefUnr, 10))
                            newSfType = -1
                        Else
                            unrulyFactionFlag = True
                        End If
                    End If
                    If unrulyFactionFlag = False Then
                        ' A subformation without a predefined key is matched through its
                        ' reinforcement type. The first d4686 row with that value in column 9 that
                        ' also has a d4685 row for regId with column 1 equal to its column 0 sets
                        ' the family. Baseline and size thresholds are set to 0, so any row of the
                        ' family can qualify.
                        If predefUnr < 1 Then
                            sftypeSlot = game.Data.SFTypeObj(sfslot1).ReinforcementType
                            Dim not_found As Boolean = False
                            For j = 0 To game.Data.StringListObj(d4686).Length
                                If CInt(Val(game.Data.StringListObj(d4686).Data(j, 9))) = sftypeSlot Then
                                    For inz As Integer = 0 To game.Data.StringListObj(d4685).Length
                                        If CInt(Val(game.Data.StringListObj(d4685).Data(inz, 1))) = CInt(Val(game.Data.StringListObj(d4686).Data(j, 0))) AndAlso CInt(Val(game.Data.StringListObj(d4685).Data(inz, 2))) = regId Then
                                            predefSFtype = Val(game.Data.StringListObj(d4685).Data(inz, 1))
                                            newBaseLine = 0
                                            minSize = 0
                                            not_found = True
                                            Exit For
                                        End If
                                    Next
                                    ' The flag is set only on a match, so it ends the outer search
                                    ' as well; without it a later d4686 row could replace the
                                    ' family already found.
                                    If not_found = True Then
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    End If
                    If unrulyFactionFlag = False Then
                        tempWlist2 = New SimpleList
                        If predefSFtype > 0 Then
                            ' Upgrades are considered only for families whose d4686 row has a
                            ' positive column 13.
                            If CInt(Val(game.Data.StringListObj(d4686).GetData(0, predefSFtype, 13))) > 0 Then
                                For j = 0 To game.Data.StringListObj(d4685).Length
                                    ' A candidate row must belong to regId and the same family,
                                    ' and name in column 5 a positive SF type id different from
                                    ' the current type's Id. Column 10 must lie at least
                                    ' minimumRounds behind the current round and above the
                                    ' baseline, and column 4 must exceed minSize.
                                    If CInt(Val(game.Data.StringListObj(d4685).Data(j, 2))) = regId AndAlso CInt(Val(game.Data.StringListObj(d4685).Data(j, 1))) = predefSFtype And CInt(Val(game.Data.StringListObj(d4685).Data(j, 5))) > 0 And CInt(Val(game.Data.StringListObj(d4685).Data(j, 5))) <> game.Data.SFTypeObj(sfslot1).Id Then
                                        lastRound = Val(game.Data.StringListObj(d4685).Data(j, 5))
                                        lastRound1 = Val(game.Data.StringListObj(d4685).Data(j, 10))
                                        ' The column-5 id is resolved to an SF type slot so that
                                        ' its combat score can be compared with the current
                                        ' type's.
                                        baselineHistUnr = DrawMod.TGame.HandyFunctionsObj.GetSFTypeByID(lastRound)
                                        start1 = Val(game.Data.StringListObj(d4685).Data(j, 4))
                                        If game.Data.Round - lastRound1 >= minimumRounds AndAlso lastRound1 > newBaseLine AndAlso start1 > minSize Then
                                            Dim baseScore As Integer
                                            Dim baseScore1 As Integer
                                            baseScore = DrawMod.TGame.HandyFunctionsObj.GetSFTypeCombatValueScore(sfslot1)
                                            baseScore1 = DrawMod.TGame.HandyFunctionsObj.GetSFTypeCombatValueScore(baselineHistUnr)
                                            ' The current type must score under 80% of the
                                            ' candidate: a candidate scoring 100 is accepted only
                                            ' for a current score below 80.
                                            If baseScore1 * 0.8 > baseScore Then
                                                ' Raising minSize to the accepted column 4 means
                                                ' each later candidate needs a strictly larger
                                                ' column 4. The weight added is column 10 times
                                                ' column 4.
                                                minSize = start1
                                                newSfType = baselineHistUnr
                                                tempWlist2.Add(newSfType, lastRound1 * start1, 0, 0, 0, 0, 0, True, False)
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                            ' Counter is the last index and -1 when empty, so Counter + 1 is the
                            ' entry count and the division gives the average weight.
                            If tempWlist2.Counter > -1 Then
                                If feudalLevel > 0 AndAlso tempWlist2.Counter > -1 Then
                                    tempWlist2.Sort()
                                    ' The average is kept in minSize. Feudal level 1 makes all
                                    ' weights equal, level 2 uses 3 times the average plus a
                                    ' quarter of each weight, level 3 uses the average plus half
                                    ' of each weight, and level 4 or more keeps the weights.
                                    ' Example: weights 100 and 300 average 200, giving 625 and 675
                                    ' at level 2, and 250 and 350 at level 3.
                                    minSize = tempWlist2.totalWeight() / (tempWlist2.Counter + 1)
                                    For j = 0 To tempWlist2.Counter
                                        If feudalLevel = 1 Then
                                            tempWlist2.Weight(j) = minSize
                                        End If
                                        If feudalLevel = 2 Then
                                            tempWlist2.Weight(j) = minSize * 3 + tempWlist2.Weight(j) / 4
                                        End If
                                        If feudalLevel = 3 Then
                                            tempWlist2.Weight(j) = minSize * 1 + tempWlist2.Weight(j) / 2
                                        End If
                                    Next
                                Else
                                    ' Without a feudal level, law401 makes every candidate equally
                                    ' likely.
                                    If law401 = True Then
                                        tempWlist2.Sort()
                                        minSize = tempWlist2.totalWeight() / (tempWlist2.Counter + 1)
                                        For j = 0 To tempWlist2.Counter
                                            tempWlist2.Weight(j) = minSize
                                        Next
                                    Else
                                        ' Otherwise the clone is reverse-sorted and the original
                                        ' sorted, and the j-th sorted entry takes the j-th weight
                                        ' of the reversed clone. The weights are thus handed out
                                        ' in the opposite order to the sorting.
                                        tempWList = New SimpleList
                                        tempWList = tempWlist2.Clone
                                        tempWList.ReverseSort()
                                        tempWlist2.Sort()
                                        For j = 0 To tempWlist2.Counter
                                            tempWlist2.Weight(j) = tempWList.Weight(j)
                                        Next
                                    End If

                                End If

                                ' When candidates exist, the weighted random pick replaces
                                ' whatever the loop above left in newSfType.
                                newSfType = tempWlist2.GetRandomIdbasedOnWeight()
                            End If
                        End If
                    End If
                    If newSfType > -1 Then
                        upgradeFound = 1
                        newList.AddWeight(sfslot1, game.Data.SFObj(unr2).Qty, newSfType, 0, 0, 0, 0, True, False, False)
                    End If
                Next
            End If
        End If
        ' Each quantity is multiplied by RandyNumber.Next(33, 166) before sorting, so the order
        ' mixes subformation size with chance.
        For j = 0 To newList.Counter
            newList.Weight(j) = newList.Weight(j) * RandyNumber.Next(33, 166)
        Next
        newList.ReverseSortHighSpeed(False)
        Return newList
    End Function
    ''' <summary>
    ''' Household variant that picks at most one upgrade per subformation without randomness. It is
    ''' gated by experience and by a round gap that shortens with feudal level. There is no designer
    ''' check, and the list keeps the order in which subformations were visited, with quantity as
    ''' weight.
    ''' </summary>
    Function GetUpgradeableSFTypesForHouseholdMilitia(regId As Integer, unr As Integer, feudalLevel As Integer) As SimpleList
        Dim i As Integer, j As Integer, start1 As Integer, lastRound As Integer
        Dim predefUnr As Integer, baselineHistUnr As Integer
        Dim oldSfType As Integer, newSfType As Integer
        Dim unr2 As Integer, sfslot1 As Integer, minSize As Integer
        Dim upgradeFound As Integer, tup As Integer, dtyp As String
        Dim d4686 As Integer, d4685 As Integer, d4681 As Integer, d4687 As Integer
        Dim requiredRounds As Integer, predefSFtype As Integer, sftypeSlot As Integer
        Dim newList As New SimpleList
        d4686 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 225, 0, 0))
        d4685 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 228, 0, 0))
        d4681 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 236, 0, 0))
        d4687 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 238, 0, 0))
        ' Feudal level 0 keeps 9999 required rounds, so no candidate qualifies unless the round
        ' counter runs that far past column 10.
        requiredRounds = 9999
        If feudalLevel = 1 Then requiredRounds = 30
        If feudalLevel = 2 Then requiredRounds = 25
        If feudalLevel = 3 Then requiredRounds = 20
        If feudalLevel >= 4 Then requiredRounds = 15
        If game.Data.UnitObj(unr).PreDef = -1 Then
            baselineHistUnr = game.Data.UnitObj(unr).Historical
            If baselineHistUnr > -1 Then
                For i = 0 To game.Data.UnitObj(unr).SFCount
                    unr2 = game.Data.UnitObj(unr).SFList(i)
                    sfslot1 = game.Data.SFObj(unr2).Type
                    predefUnr = game.Data.SFTypeObj(sfslot1).SFTypeVar(81)
                    start1 = 0
                    minSize = 9999
                    newSfType = -1
                    predefSFtype = -1
                    ' Unlike the militia version, a predefined key of another regime is not
                    ' skipped outright. predefSFtype stays -1, and because the key is positive the
                    ' reinforcement-type search below is not tried either.
                    If predefUnr > 0 AndAlso CInt(Val(game.Data.StringListObj(d4685).GetData(0, predefUnr, 2))) = regId Then
                        predefSFtype = Val(game.Data.StringListObj(d4685).GetData(0, predefUnr, 1))
                        minSize = Val(game.Data.StringListObj(d4685).GetData(0, predefUnr, 4))
                        newSfType = -1
                    End If
                    ' Same reinforcement-type fallback as in the militia version; a match sets
                    ' minSize to 0.
                    If predefUnr < 1 Then
                        sftypeSlot = game.Data.SFTypeObj(sfslot1).ReinforcementType
                        Dim not_found As Boolean = False
                        For j = 0 To game.Data.StringListObj(d4686).Length
                            If CInt(Val(game.Data.StringListObj(d4686).Data(j, 9))) = sftypeSlot Then
                                For inz As Integer = 0 To game.Data.StringListObj(d4685).Length
                                    If CInt(Val(game.Data.StringListObj(d4685).Data(inz, 1))) = CInt(Val(game.Data.StringListObj(d4686).Data(j, 0))) AndAlso CInt(Val(game.Data.StringListObj(d4685).Data(inz, 2))) = regId Then
                                        predefSFtype = Val(game.Data.StringListObj(d4685).Data(inz, 1))
                                        minSize = 0
                                        not_found = True
                                        Exit For
                                    End If
                                Next
                                If not_found = True Then
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                    If CInt(Val(game.Data.StringListObj(d4686).GetData(0, predefSFtype, 13))) > 0 Then
                        For j = 0 To game.Data.StringListObj(d4685).Length
                            ' Same candidate filter as the militia version but without the
                            ' baseline test; column 10 must lie at least requiredRounds behind the
                            ' current round.
                            If CInt(Val(game.Data.StringListObj(d4685).Data(j, 2))) = regId AndAlso CInt(Val(game.Data.StringListObj(d4685).Data(j, 1))) = predefSFtype And CInt(Val(game.Data.StringListObj(d4685).Data(j, 5))) > 0 And CInt(Val(game.Data.StringListObj(d4685).Data(j, 5))) <> game.Data.SFTypeObj(sfslot1).Id Then
                                oldSfType = Val(game.Data.StringListObj(d4685).Data(j, 5))
                                lastRound = Val(game.Data.StringListObj(d4685).Data(j, 10))
                                baselineHistUnr = DrawMod.TGame.HandyFunctionsObj.GetSFTypeByID(oldSfType)
                                start1 = Val(game.Data.StringListObj(d4685).Data(j, 4))
                                If game.Data.Round - lastRound >= requiredRounds AndAlso start1 > minSize Then
                                    Dim baseScore As Integer
                                    Dim baseScore1 As Integer
                                    baseScore = DrawMod.TGame.HandyFunctionsObj.GetSFTypeCombatValueScore(sfslot1)
                                    baseScore1 = DrawMod.TGame.HandyFunctionsObj.GetSFTypeCombatValueScore(baselineHistUnr)
                                    ' Experience thresholds fall with feudal level. Level 1 needs
                                    ' over 60 for the 80% test and over 40 for the 60% test, level
                                    ' 3 needs over 50 and 30, and level 5 needs over 40 and 20.
                                    If game.Data.SFObj(unr2).Xp > 40 + (5 - feudalLevel) * 5 Then
                                        If baseScore1 * 0.8 > baseScore Then
                                            ' Each acceptance raises minSize. The final choice is
                                            ' therefore the first row, in list order, with the
                                            ' largest column 4 among the rows passing the round,
                                            ' experience and score tests.
                                            minSize = start1
                                            newSfType = baselineHistUnr
                                        End If
                                    Else
                                        If game.Data.SFObj(unr2).Xp > 20 + (5 - feudalLevel) * 5 Then
                                            ' Less experienced subformations need a bigger gap:
                                            ' the current score must be under 60% of the
                                            ' candidate's.
                                            If baseScore1 * 0.6 > baseScore Then
                                                minSize = start1
                                                newSfType = baselineHistUnr
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                    If newSfType > -1 Then
                        upgradeFound = 1
                        newList.AddWeight(sfslot1, game.Data.SFObj(unr2).Qty, newSfType, 0, 0, 0, 0, True, False, False)
                    End If
                Next
            End If
        End If
        Return newList
    End Function
    ''' <summary>
    ''' Creates a unit in three steps. A template unit is placed at (-1, -1) with a new PreDef
    ''' number and the troops. A historical unit then points to that template through SubParts(0).
    ''' Finally the field unit is placed at targetX, targetY, linked to the historical unit and
    ''' given the same troops, and its request items are copied in. Returns the field unit's index.
    ''' </summary>
    Function Helper_AddSpecificUnit(unitName As String, targetX As Integer, targetY As Integer, ppl As Integer, regnr As Integer,
        sftype1 As Integer, qty1 As Integer, xp1 As Integer, mor1 As Integer) As Integer

        Dim i As Integer, unitName1 As String, reg2 As Regime
        Dim newUnitNumber As Integer, k As Integer, newHist As Integer
        ' The new unit's index is read from UnitCounter right after AddUnit; the historical unit
        ' and the second unit are located the same way.
        game.Data.AddUnit(-1, -1, 0)
        newUnitNumber = game.Data.UnitCounter
        game.Data.UnitObj(newUnitNumber).PreDef = game.HandyFunctionsObj.GetNextPreDefNr()
        game.Data.UnitObj(newUnitNumber).Regime = regnr
        game.Data.UnitObj(newUnitNumber).IsHQ = False

        game.HandyFunctionsObj.AddTroops3(newUnitNumber, sftype1, ppl, qty1, xp1, 100, 100, mor1, -1, 0, 0, 0, -1, 0, 100)

        unitName1 = unitName
        game.Data.AddHistoricalUnit()
        newHist = game.Data.HistoricalUnitCounter
        game.Data.UnitObj(newUnitNumber).Name = "Predef " & unitName1
        game.Data.HistoricalUnitObj(newHist).Name = unitName1
        game.Data.HistoricalUnitObj(newHist).Model = False
        game.Data.HistoricalUnitObj(newHist).ModelMaster = -1
        game.Data.HistoricalUnitObj(newHist).People = ppl
        game.Data.HistoricalUnitObj(newHist).Type = 1

        game.Data.HistoricalUnitObj(newHist).TempRegime = regnr
        game.Data.HistoricalUnitObj(newHist).SmallGfx = 66

        game.Data.HistoricalUnitObj(newHist).CounterString = k.ToString
        ' StartSize is measured on the template, which is why the template's troops are added
        ' before this call.
        game.Data.HistoricalUnitObj(newHist).StartSize = game.HandyFunctionsObj.GetPower(newUnitNumber, regnr, False, True, True, -1, True, True)
        game.Data.HistoricalUnitObj(newHist).SubParts(0) = game.Data.UnitObj(newUnitNumber).PreDef
        game.Data.HistoricalUnitObj(newHist).SetHisVarValue(11, 1)
        game.Data.HistoricalUnitObj(newHist).SetHisVarValue(71, 50)
        game.Data.HistoricalUnitObj(newHist).SetHisVarValue(72, 10)
        ' Historical variable 12 takes the people's tv0 value, the same field Helper_GetPeople
        ' matches culture ids against.
        game.Data.HistoricalUnitObj(newHist).SetHisVarValue(12, game.Data.PeopleObj(ppl).tv0)

        game.Data.AddUnit(targetX, targetY, 0)
        newUnitNumber = game.Data.UnitCounter
        game.Data.UnitObj(newUnitNumber).Regime = regnr
        game.Data.UnitObj(newUnitNumber).Historical = newHist
        game.Data.UnitObj(newUnitNumber).SupplyConsume = 100
        game.Data.UnitObj(newUnitNumber).Name = unitName1
        game.Data.UnitObj(newUnitNumber).IsHQ = False
        game.Data.UnitObj(newUnitNumber).HQ = -1
        game.HandyFunctionsObj.AddTroops3(newUnitNumber, sftype1, ppl, qty1, xp1, 100, 100, mor1, -1, 0, 0, 0, -1, 0, 100)


        ' Runs only once the historical unit exists, because it receives that unit's ID.
        Helper_MakeListForUnitRequests("SE_Data", game.Data.HistoricalUnitObj(newHist).ID, True, False, False)

        If IsNothing(game.Data.UnitObj(newUnitNumber).tempRequestItems) = True Then
            game.Data.UnitObj(newUnitNumber).tempRequestItems = New SimpleList
        End If
        ' Each request item's id and weight is added to the unit's items list, which is created on
        ' first use. With an empty request list the items list is left untouched.
        For i1 As Integer = 0 To game.Data.UnitObj(newUnitNumber).tempRequestItems.Counter
            If IsNothing(game.Data.UnitObj(newUnitNumber).items) = True Then
                game.Data.UnitObj(newUnitNumber).items = New ItemList
            End If
            game.Data.UnitObj(newUnitNumber).items.list.AddWeight(game.Data.UnitObj(newUnitNumber).tempRequestItems.Id(i1), game.Data.UnitObj(newUnitNumber).tempRequestItems.Weight(i1), 0, 0, 0, 0, 0, True, False, False)
        Next
        Return newUnitNumber
    End Function
    ''' <summary>
    ''' Counts how often asset ssfId turns up for ZoneId, with one random roll per entry. For each
    ''' coreSlot row of the zone, column 9 gives a core id and column 11 a percent chance. Each
    ''' d3170 row whose column 2 equals that id rolls against the chance and counts if its column 1
    ''' is ssfId. Only when nothing counts is the zone's dynasty asked instead.
    ''' </summary>
    Function Helper_HasSSFasset(ZoneId As Integer, ssfId As Integer) As Integer
        If game.EventRelatedObj.Helper_PolticsEnabled() = False Then Return 0
        Dim dParty As Integer, ppl As Integer, chance As Integer
        Dim x As Integer, zId As Integer, ssft As Integer, cnt As Integer
        Dim coreId As Integer, coreSlot As Integer, distributionSlot As Integer
        Dim DynComponentSlot As Integer, hasIt As Integer
        coreSlot = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 148, 0, 0))
        distributionSlot = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 144, 0, 0))
        Dim d3170 As Integer
        Dim DistributionSlot1 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 377, 0, 0))
        d3170 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))
        Dim ssfSlot As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))
        Dim slot2, d4692, vpid As Integer
        cnt = 0

        For x = 0 To game.Data.StringListObj(coreSlot).Length
            zId = Val(game.Data.StringListObj(coreSlot).Data(x, 0))
            If zId = ZoneId Then
                coreId = Val(game.Data.StringListObj(coreSlot).Data(x, 9))
                chance = Val(game.Data.StringListObj(coreSlot).Data(x, 11))
                For y As Integer = 0 To game.Data.StringListObj(d3170).Length
                    ppl = Val(game.Data.StringListObj(d3170).Data(y, 2))
                    ' And does not short-circuit, so RandyNumber is drawn for every d3170 row,
                    ' matching or not.
                    If ppl = coreId And RandyNumber.Next(0, 100) <= chance Then
                        ssft = Val(game.Data.StringListObj(d3170).Data(y, 1))
                        If ssft = ssfId Then
                            cnt = cnt + 1
                        End If
                    End If
                Next
            End If
        Next
        If cnt = 0 Then
            vpid = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 160, 0, 0))
            ' The zone's dynasty column gives the dynasty id; a value of 0 or below leaves the
            ' count at 0.
            dParty = Val(game.Data.StringListObj(vpid).GetData2(0, ZoneId, 1, "dynasty", 2))

            If dParty > 0 Then
                hasIt = Helper_HasDynastySSFasset(-1, ssfId, dParty)
                If hasIt > 0 Then
                    cnt = hasIt
                End If
            End If
        End If
        Return cnt
    End Function
    ''' <summary>
    ''' Counts how often asset ssfId shows up for a character or dynasty, with random rolls. The
    ''' character's column-13 entry Vp must be positive, and qualifying distributionslot2 rows with
    ''' a positive column 2 roll against a coreSlot chance and count when their column 1 is ssfId.
    ''' Returns 0 when politics is off or any gating key is below 1.
    ''' </summary>
    Function Helper_HasDynastySSFasset(CharId As Integer, ssfId As Integer, Optional tDynId As Integer = -1) As Integer
        If game.EventRelatedObj.Helper_PolticsEnabled() = False Then Return 0
        Dim distributionslot2 As Integer, feudalLevel As Integer
        Dim coreSlot As Integer, distributionSlot As Integer
        Dim DynComponentSlot As Integer
        Dim ppl As Integer, chance As Integer, slot2 As Integer
        coreSlot = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 148, 0, 0))
        distributionSlot = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 144, 0, 0))
        Dim DistributionSlot1 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 377, 0, 0))
        distributionslot2 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))
        Dim ssfSlot As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))
        Dim vpDemo, mainDyn, Vp, vsystype, marketSlot As Integer
        Dim newDynId, newCharId, x1, x2 As Integer
        vpDemo = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        mainDyn = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 200, 0, 0))

        Dim hasIt = 0
        Dim dynasId As Integer = 0
        Dim d As Integer

        ' The key into vpDemo is the dynasty row's column 6 when CharId is -1 and a dynasty is
        ' given, and CharId itself otherwise; column 5 of that row becomes dynasId.
        dynasId = Val(game.Data.StringListObj(vpDemo).GetData(0, If(CharId = -1 And tDynId > -1, CInt(Val(game.Data.StringListObj(mainDyn).GetData(0, tDynId, 6))), CharId), 5))
        Dim vpListId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 210, 0, 0))
        feudalLevel = Val(game.Data.StringListObj(vpListId).GetData2(0, dynasId, 1, "feudalLevel", 2))

        ' With a dynasty given, its row needs a positive column 0, and for asset ids outside
        ' 100930 to 100937 also a positive column 16, or the result is 0.
        If tDynId > -1 Then
            newDynId = Val(game.Data.StringListObj(mainDyn).GetData(0, tDynId, 0))
            If newDynId < 1 Then Return 0
            x1 = Val(game.Data.StringListObj(mainDyn).GetData(0, tDynId, 16))

            If ssfId < 100930 Or ssfId > 100937 Then
                If x1 < 1 Then
                    Return 0
                End If
            End If
            ' The character is swapped for the dynasty's column-6 character only when column 16 is
            ' positive. The feudalLevel read above (for the dynasty's column-6 character's regime
            ' when CharId is -1) must also be positive.
            If x1 > 0 And feudalLevel > 0 Then
                newCharId = Val(game.Data.StringListObj(mainDyn).GetData(0, tDynId, 6))
                CharId = newCharId
            End If
            If CharId < 1 Then
                Return 0
            End If
        End If

        ' Vp is the character's column-13 entry. It also serves as a row key of mainDyn, whose
        ' column 16 becomes x2.
        Vp = Val(game.Data.StringListObj(vpDemo).GetData(0, CharId, 13))
        If Vp < 1 Then
            Return 0
        End If
        x2 = Val(game.Data.StringListObj(mainDyn).GetData(0, Vp, 16))

        ' The loop needs the regime read above for the original CharId, or for the dynasty's
        ' column-6 character when CharId is -1.
        If dynasId > 0 Then
            For x As Integer = 0 To game.Data.StringListObj(distributionslot2).Length
                d = Val(game.Data.StringListObj(distributionslot2).Data(x, 0))
                ' feudalLevel is re-read here from the same cell as x2, so the first test holds
                ' for every row whenever x2 is positive. With x2 of 0 or less, only rows whose
                ' column 0 equals CharId are counted.
                feudalLevel = Val(game.Data.StringListObj(mainDyn).GetData(0, Vp, 16))
                If (feudalLevel = x2 And x2 > 0) Or (d = CharId) Then
                    ppl = Val(game.Data.StringListObj(distributionslot2).Data(x, 2))
                    If ppl > 0 Then
                        ' The chance is column 11 of the coreSlot row whose column 9 equals this
                        ' row's column 2. A roll at or below it counts the row when its column 1
                        ' matches ssfId.
                        chance = Val(game.Data.StringListObj(coreSlot).GetData(9, ppl, 11))
                        If ppl > 0 And RandyNumber.Next(0, 100) <= chance Then
                            slot2 = Val(game.Data.StringListObj(distributionslot2).Data(x, 1))
                            If slot2 = ssfId Then
                                hasIt += 1
                            End If
                        End If
                    End If
                End If
            Next
        End If
        Return hasIt
    End Function
    ''' <summary>
    ''' Delegates to republicaObj when politics is on; with politics off every law reads as absent.
    ''' </summary>
    Function Helper_HasLaw(lawId As Integer, Optional regId As Integer = -1) As Boolean
        If game.EventRelatedObj.Helper_PolticsEnabled() Then
            Return game.EventRelatedObj.republicaObj.Helper_HasLaw(lawId, regId)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns the index of the first people entry whose tv0 is the culture id and whose tv1 is
    ''' ptyp, or -1 if none matches. When changeToRobotic is set and the SF type at sftypeSlot has
    ''' both SFTypeVar 61 and 82 below 1, the culture is first replaced by column 2 of row 37 in the
    ''' culture list, so the given cultureId is ignored.
    ''' </summary>
    Function Helper_GetPeople(cultureId As Integer, ptyp As PeopleType, changeToRobotic As Boolean, sftypeSlot As Integer) As Integer
        Dim replacePeople As Integer, i As Integer
        If changeToRobotic = True AndAlso sftypeSlot > -1 AndAlso (game.Data.SFTypeObj(sftypeSlot).SFTypeVar(61) < 1 And game.Data.SFTypeObj(sftypeSlot).SFTypeVar(82) < 1) Then

            Dim cultureList As Integer
            cultureList = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 156, 0, 0))
            replacePeople = Val(DrawMod.TGame.Data.StringListObj(cultureList).GetData(0, 37, 2))
            cultureId = replacePeople
        End If
        For i = 0 To game.Data.PeopleCounter
            If game.Data.PeopleObj(i).tv0 = cultureId Then
                If game.Data.PeopleObj(i).tv1 = ptyp Then Return i
            End If
        Next
        Return -1
    End Function
End Class
