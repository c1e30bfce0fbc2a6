' Creates upgraded copies of model-based SFTypes, temporarily hands hexes and units to the regime
' whose turn it is and back, draws weighted random rows from string lists, and swaps officer data
' between two historical unit records. MakeSFTypeModelUpgrade clones an SFType (and its item type
' when it has one) into a new slot, runs the model's events on the clone, renames every version
' sharing its ModelID and charges the cost to the current regime. SetUberOn and SetUberOff work as
' a pair through the TempOwner fields: On stores the real owner there and Off writes it back, so
' On must run before Off. The two random pickers share one cumulative-weight draw, the second
' adding a per-row block column. SwapOfficerOtherData works on the DataClass it is passed rather
' than on game.Data.
Partial Public Class ProcessingClass
    Sub MakeSFTypeModelUpgrade(ByVal sftypenr As Integer)
        ' The base name is read from the source before cloning and is written back at the end,
        ' after the events may have changed the clone.
        Dim newname As String = game.Data.SFTypeObj(sftypenr).ModelName
        Dim i2 As Integer

        ' AddSFType grows the list so the new entry sits at SFTypeCounter, which is then
        ' overwritten with a clone of the source; from here on SFTypeCounter always means the new
        ' upgrade.
        game.Data.AddSFType(False)
        game.Data.SFTypeObj(game.Data.SFTypeCounter) = game.Data.SFTypeObj(sftypenr).Clone
        Dim newnr As String
        Dim f2 As Integer
        Dim itnr As Integer = -1
        ' When the model carries an item type it is cloned too, so the upgrade gets its own: the
        ' copy is tied to the current regime, IsSFType points back at the new SFType, Blocks holds
        ' the old item type index, and the new SFType is repointed to the copy. itnr keeps the
        ' copy's index for the events, or -1 when there is none.
        If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType > -1 Then
            f2 = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType
            game.Data.AddItemType()
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter) = game.Data.ItemTypeObj(f2).Clone
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).RegimeSpecific = game.Data.Turn
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).IsSFType = game.Data.SFTypeCounter
            game.Data.ItemTypeObj(game.Data.ItemTypeCounter).Blocks = game.Data.SFTypeObj(sftypenr).ModelItemType
            game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelItemType = game.Data.ItemTypeCounter
            itnr = game.Data.ItemTypeCounter
        End If


        'do event that will improve the device
        '0,0,0,0,sftype1
        Dim type1 As Integer = game.Data.SFTypeCounter
        ' The model's new-version event runs against the clone, receiving its index in type1, the
        ' number of upgrade levels bought in t1 and the item type index.
        Dim t1 As Integer = game.Data.SFTypeObj(sftypenr).TempUpgradeLevels
        Dim t2 As Integer = 0
        game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(sftypenr).ModelNewEvent, 0, 0, 0, 0, type1, t1, t2, itnr, False)


        type1 = game.Data.SFTypeCounter
        t1 = 0
        t2 = 0
        ' Each research field (0 to ResearchCounter inclusive) whose improve event has not yet
        ' been applied (ModelLastState 0) runs that event when the current regime has the field,
        ' then is flagged 1 so this entry does not run it again.
        For i2 = 0 To game.Data.ResearchCounter
            If game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(i2) = 0 And game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(i2) > 0 Then
                If game.Data.RegimeObj(game.Data.Turn).ResField(i2) = True Then
                    game.EventRelatedObj.DoCheckSpecificEvent(game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelImproveEvent(i2), 0, 0, 0, 0, type1, t1, t2, itnr, False)
                    game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLastState(i2) = 1
                End If
            End If
        Next

        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelName = newname
        game.Data.SFTypeObj(game.Data.SFTypeCounter).Name = newname
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelIsBase = False
        ' Level grows by the purchased levels and the mark counts up from the source; e.g. source
        ' level 3, mark 2 and TempUpgradeLevels 2 give level 5, mark 3. Version restarts at 1 and
        ' ModelID is shared, so all marks form one family for the renaming below.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelLevel += game.Data.SFTypeObj(sftypenr).TempUpgradeLevels
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelMark = game.Data.SFTypeObj(sftypenr).ModelMark + 1
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelVersion = 1
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelRegime = game.Data.Turn
        game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID = game.Data.SFTypeObj(sftypenr).ModelID


        'adjust name for itemtype
        If itnr > -1 Then game.Data.ItemTypeObj(itnr).Name = newname


        'name the versions with roman numeral and alphabetical letter
        f2 = 1
        ' f2 ends as the highest ModelVersion among all entries sharing this ModelID, never below
        ' 1.
        For i2 = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(i2).ModelID = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID Then
                If game.Data.SFTypeObj(i2).ModelVersion > f2 Then f2 = game.Data.SFTypeObj(i2).ModelVersion
            End If
        Next
        ' Every family member, older marks included, is renamed to the base name, a space and its
        ' mark in roman numerals; the version letter is added only when some member has a version
        ' above 1. For mark 3, version 2 that is the base name, " ", GetRomanNumerical(3) and the
        ' lowercased GetAlphabetLetter(2). Each member's item type takes the same name.
        For i2 = 0 To game.Data.SFTypeCounter
            If game.Data.SFTypeObj(i2).ModelID = game.Data.SFTypeObj(game.Data.SFTypeCounter).ModelID Then

                newnr = game.HandyFunctionsObj.GetRomanNumerical(game.Data.SFTypeObj(i2).ModelMark)
                game.Data.SFTypeObj(i2).Name = newname & " " & newnr
                If f2 > 1 Then game.Data.SFTypeObj(i2).Name += LCase(game.HandyFunctionsObj.GetAlphabetLetter(game.Data.SFTypeObj(i2).ModelVersion))
                If game.Data.SFTypeObj(i2).ModelItemType > -1 Then game.Data.ItemTypeObj(game.Data.SFTypeObj(i2).ModelItemType).Name = game.Data.SFTypeObj(i2).Name
            End If
        Next


        ' Sprites are loaded only once the clone has its final data.
        game.Data.SFTypeObj(game.Data.SFTypeCounter).LoadSprites()


        'adjust the costs
        If game.Data.SFTypeObj(sftypenr).ModelCostType = -1 Then
            game.Data.RegimeObj(game.Data.Turn).ResPts -= game.Data.SFTypeObj(sftypenr).TempUpgradeCost
        Else
            game.Data.RegimeObj(game.Data.Turn).RegimeSlot(game.Data.SFTypeObj(sftypenr).ModelCostType) -= game.Data.SFTypeObj(sftypenr).TempUpgradeCost
        End If


    End Sub
    ''' <summary>
    ''' Undoes SetUberOn: every hex and unit with a stored TempOwner gets that regime back as owner,
    ''' while ones with TempOwner -1 are left as they are. TempOwner itself is not cleared here.
    ''' </summary>
    Public Sub SetUberOff()
        Dim i1 As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        For i1 = 0 To game.Data.MapCounter
            For i2 = 0 To game.Data.MapObj(i1).MapWidth
                For i3 = 0 To game.Data.MapObj(i1).MapHeight
                    If game.Data.MapObj(i1).HexObj(i2, i3).TempOwner > -1 Then
                        game.Data.MapObj(i1).HexObj(i2, i3).Regime = game.Data.MapObj(i1).HexObj(i2, i3).TempOwner
                    End If
                Next
            Next
        Next

        For i1 = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i1).TempOwner > -1 Then
                game.Data.UnitObj(i1).Regime = game.Data.UnitObj(i1).TempOwner
            End If
        Next
    End Sub
    ''' <summary>
    ''' Each hex and unit owned by a regime whose UberRegime equals the regime whose turn it is has
    ''' its real owner stored in TempOwner and is handed to that UberRegime; all others get
    ''' TempOwner -1, so a following SetUberOff leaves them alone. Map loops include MapWidth and
    ''' MapHeight.
    ''' </summary>
    Public Sub SetUberOn()
        Dim i1 As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim i4 As Integer
        Dim i5 As Integer
        For i1 = 0 To game.Data.MapCounter
            For i4 = 0 To game.Data.MapObj(i1).MapWidth
                For i5 = 0 To game.Data.MapObj(i1).MapHeight
                    ' TempOwner is reset on every hex first, so values left over from an earlier
                    ' call are never restored by SetUberOff.
                    game.Data.MapObj(i1).HexObj(i4, i5).TempOwner = -1
                    i2 = game.Data.MapObj(i1).HexObj(i4, i5).Regime
                    If i2 > -1 Then
                        If game.Data.RegimeObj(i2).UberRegime = game.Data.Turn Then
                            game.Data.MapObj(i1).HexObj(i4, i5).TempOwner = game.Data.MapObj(i1).HexObj(i4, i5).Regime
                            game.Data.MapObj(i1).HexObj(i4, i5).Regime = game.Data.RegimeObj(i2).UberRegime
                        End If
                    End If
                Next
            Next
        Next

        For i1 = 0 To game.Data.UnitCounter
            i3 = game.Data.UnitObj(i1).Regime
            game.Data.UnitObj(i1).TempOwner = -1
            If i3 > -1 Then
                ' Unlike the hex loop, units also require UberRegime > -1.
                If game.Data.RegimeObj(i3).UberRegime = game.Data.Turn And game.Data.RegimeObj(i3).UberRegime > -1 Then
                    game.Data.UnitObj(i1).TempOwner = i3
                    game.Data.UnitObj(i1).Regime = game.Data.RegimeObj(i3).UberRegime
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Picks a row of string list nr at random, weighted by the numeric value in column coluse, or
    ''' with equal weights when coluse is -1. The first pass totals the weights, a number from 1 to
    ''' the total is drawn, and the second pass returns the first row whose running total reaches
    ''' it. Example: weights 2, 0, 3 give total 5; a draw of 3 passes running totals 2 and 2, then
    ''' returns row 2 at 5, and row 1 with weight 0 can never win.
    ''' </summary>
    Public Function GetRandomFromStringList(ByVal nr As Integer, Optional ByVal coluse As Integer = 0) As Integer
        Dim i1 As Integer
        Dim i2 As Integer
        Dim f2 As Integer
        Dim f As Integer
        ' Rows run from 0 to Length inclusive. Val reads a Double from the cell (0 for text that
        ' doesn't start with a number), which is rounded into the integer total on each add.
        For i1 = 0 To game.Data.StringListObj(nr).Length
            If coluse = -1 Then
                f2 += 1
            Else
                f2 += Val(game.Data.StringListObj(nr).Data(i1, coluse))
            End If
        Next
        ' A total below 1, such as all-zero or non-numeric weights, means no row can be chosen.
        If f2 < 1 Then Return -1

        ' Rnd returns at least 0 and below 1, so f lies from 1 to f2 inclusive.
        f = 1 + Int(Rnd() * f2)

        f2 = 0
        i2 = -1
        For i1 = 0 To game.Data.StringListObj(nr).Length
            If coluse = -1 Then
                f2 += 1
            Else
                f2 += Val(game.Data.StringListObj(nr).Data(i1, coluse))
            End If
            If f <= f2 Then
                Return i1
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Same weighted draw as GetRandomFromStringList, except that when blockcoluse is 0 or more,
    ''' any row whose value in that column is 1 or more is skipped. Both passes apply the same
    ''' filter so the drawn number and the running total count the same rows.
    ''' </summary>
    Public Function GetRandomFromStringList2(ByVal nr As Integer, Optional ByVal coluse As Integer = 0, Optional ByVal blockcoluse As Integer = -1) As Integer
        Dim i1 As Integer
        Dim i2 As Integer
        Dim b1 As Boolean
        Dim f2 As Integer
        Dim f As Integer
        For i1 = 0 To game.Data.StringListObj(nr).Length
            b1 = True
            If blockcoluse > -1 Then
                If Val(game.Data.StringListObj(nr).Data(i1, blockcoluse)) >= 1 Then b1 = False
            End If
            If b1 = True Then
                If coluse = -1 Then
                    f2 += 1
                Else
                    f2 += Val(game.Data.StringListObj(nr).Data(i1, coluse))
                End If
            End If
        Next
        ' Returns -1 also when every row with weight is blocked.
        If f2 < 1 Then Return -1

        f = 1 + Int(Rnd() * f2)

        f2 = 0
        i2 = -1
        For i1 = 0 To game.Data.StringListObj(nr).Length
            b1 = True
            If blockcoluse > -1 Then
                If Val(game.Data.StringListObj(nr).Data(i1, blockcoluse)) >= 1 Then b1 = False
            End If
            If b1 = True Then
                If coluse = -1 Then
                    f2 += 1
                Else
                    f2 += Val(game.Data.StringListObj(nr).Data(i1, coluse))
                End If
                If f <= f2 Then
                    Return i1
                End If
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Swaps the commander identity and officer data between historical records his1 and his2 in
    ''' tData, after charging the regime and resetting a chosen variable. When his1 is -1, unit unr
    ''' takes his2 directly instead.
    ''' </summary>
    Public Sub SwapOfficerOtherData(ByVal regnr As Integer, ByVal his1 As Integer, ByVal his2 As Integer, ByVal unr As Integer, ByRef tData As DataClass)
        Dim i1 As Integer
        Dim namesave As String
        Dim intsave As Integer
        Dim objsave() As Object
        Dim objsave2() As Object
        Dim objsave3() As Object
        Dim objsave4() As Object
        Dim b1 As Boolean
        If his1 > -1 Then
            ' IsNothing is tested before Length so a missing name never has Length called on it;
            ' b1 is set only when his1 exists and has no commander name.
            If IsNothing(tData.HistoricalUnitObj(his1).CommanderName) = True Then b1 = True Else If tData.HistoricalUnitObj(his1).CommanderName.Length < 1 Then b1 = True
        End If

        ' Charges and resets happen only after round 0 and before the swap, so they act on each
        ' record's own pre-swap values.
        If tData.Round > 0 Then
            'adjust the PPs for the officer, if appropriate
            If (tData.RegimeObj(tData.Turn).AI = True And tData.RuleVar(914) = 1) = False And regnr > -1 Then
                tData.RegimeObj(regnr).ResPts -= tData.RuleVar(904)
                If his1 > -1 Then If tData.HistoricalUnitObj(his1).PP < 0 Then tData.RegimeObj(regnr).ResPts -= Math.Abs(tData.HistoricalUnitObj(his1).PP)
                If his2 > -1 Then If tData.HistoricalUnitObj(his2).PP > 0 Then tData.RegimeObj(regnr).ResPts -= Math.Abs(tData.HistoricalUnitObj(his2).PP)
            End If


            ' When RuleVar(907) is above 0, every HisVarValue whose type equals it is zeroed in
            ' both records.
            If tData.RuleVar(907) > 0 Then
                If his1 > -1 Then
                    For i1 = 0 To tData.HistoricalUnitObj(his1).HisVarCount
                        If tData.HistoricalUnitObj(his1).HisVarType(i1) = tData.RuleVar(907) Then
                            tData.HistoricalUnitObj(his1).HisVarValue(i1) = 0
                        End If
                    Next
                End If
                If his2 > -1 Then
                    For i1 = 0 To tData.HistoricalUnitObj(his2).HisVarCount
                        If tData.HistoricalUnitObj(his2).HisVarType(i1) = tData.RuleVar(907) Then
                            tData.HistoricalUnitObj(his2).HisVarValue(i1) = 0
                        End If
                    Next
                End If

            End If


        End If


        ' With no record to swap with, the unit takes his2, which leaves the pool; the charge
        ' above has already been made.
        If his1 = -1 Then
            tData.UnitObj(unr).Historical = his2
            tData.HistoricalUnitObj(his2).Pool = False
            Exit Sub
        End If


        ' Each scalar field is exchanged through a temporary.
        namesave = tData.HistoricalUnitObj(his1).CommanderName
        tData.HistoricalUnitObj(his1).CommanderName = tData.HistoricalUnitObj(his2).CommanderName
        tData.HistoricalUnitObj(his2).CommanderName = namesave
        namesave = tData.HistoricalUnitObj(his1).Descript
        tData.HistoricalUnitObj(his1).Descript = tData.HistoricalUnitObj(his2).Descript
        tData.HistoricalUnitObj(his2).Descript = namesave
        namesave = tData.HistoricalUnitObj(his1).CommanderFileName
        tData.HistoricalUnitObj(his1).CommanderFileName = tData.HistoricalUnitObj(his2).CommanderFileName
        tData.HistoricalUnitObj(his2).CommanderFileName = namesave
        intsave = tData.HistoricalUnitObj(his1).CommanderSpriteID
        tData.HistoricalUnitObj(his1).CommanderSpriteID = tData.HistoricalUnitObj(his2).CommanderSpriteID
        tData.HistoricalUnitObj(his2).CommanderSpriteID = intsave
        namesave = tData.HistoricalUnitObj(his1).OverdrawFileName
        tData.HistoricalUnitObj(his1).OverdrawFileName = tData.HistoricalUnitObj(his2).OverdrawFileName
        tData.HistoricalUnitObj(his2).OverdrawFileName = namesave
        intsave = tData.HistoricalUnitObj(his1).OverdrawSpriteID
        tData.HistoricalUnitObj(his1).OverdrawSpriteID = tData.HistoricalUnitObj(his2).OverdrawSpriteID
        tData.HistoricalUnitObj(his2).OverdrawSpriteID = intsave
        intsave = tData.HistoricalUnitObj(his1).StaffSize
        tData.HistoricalUnitObj(his1).StaffSize = tData.HistoricalUnitObj(his2).StaffSize
        tData.HistoricalUnitObj(his2).StaffSize = intsave
        intsave = tData.HistoricalUnitObj(his1).CombatMod
        tData.HistoricalUnitObj(his1).CombatMod = tData.HistoricalUnitObj(his2).CombatMod
        tData.HistoricalUnitObj(his2).CombatMod = intsave
        intsave = tData.HistoricalUnitObj(his1).MoraleMod
        tData.HistoricalUnitObj(his1).MoraleMod = tData.HistoricalUnitObj(his2).MoraleMod
        tData.HistoricalUnitObj(his2).MoraleMod = intsave
        intsave = tData.HistoricalUnitObj(his1).Xp
        tData.HistoricalUnitObj(his1).Xp = tData.HistoricalUnitObj(his2).Xp
        tData.HistoricalUnitObj(his2).Xp = intsave
        intsave = tData.HistoricalUnitObj(his1).TempVar1
        tData.HistoricalUnitObj(his1).TempVar1 = tData.HistoricalUnitObj(his2).TempVar1
        tData.HistoricalUnitObj(his2).TempVar1 = intsave
        intsave = tData.HistoricalUnitObj(his1).TempVar2
        tData.HistoricalUnitObj(his1).TempVar2 = tData.HistoricalUnitObj(his2).TempVar2
        tData.HistoricalUnitObj(his2).TempVar2 = intsave
        intsave = tData.HistoricalUnitObj(his1).TempVar3
        tData.HistoricalUnitObj(his1).TempVar3 = tData.HistoricalUnitObj(his2).TempVar3
        tData.HistoricalUnitObj(his2).TempVar3 = intsave
        intsave = tData.HistoricalUnitObj(his1).PP
        tData.HistoricalUnitObj(his1).PP = tData.HistoricalUnitObj(his2).PP
        tData.HistoricalUnitObj(his2).PP = intsave
        intsave = tData.HistoricalUnitObj(his1).People
        tData.HistoricalUnitObj(his1).People = tData.HistoricalUnitObj(his2).People
        tData.HistoricalUnitObj(his2).People = intsave
        intsave = tData.HistoricalUnitObj(his1).TempRegime
        tData.HistoricalUnitObj(his1).TempRegime = tData.HistoricalUnitObj(his2).TempRegime
        tData.HistoricalUnitObj(his2).TempRegime = intsave

        ' The AutoEvent lists are swapped in three steps because ReDim without Preserve wipes an
        ' array: his1's entries are saved, the counters are exchanged, his1 is resized and filled
        ' from his2's still-untouched arrays, then his2 is resized and filled from the saved copy.
        ' A counter of -1 means empty, and the arrays are then kept at one slot.
        ReDim objsave(0)
        ReDim objsave2(0)
        If tData.HistoricalUnitObj(his1).AutoEventCounter > -1 Then
            ReDim objsave(tData.HistoricalUnitObj(his1).AutoEventCounter)
            ReDim objsave2(tData.HistoricalUnitObj(his1).AutoEventCounter)
        End If
        For i1 = 0 To tData.HistoricalUnitObj(his1).AutoEventCounter
            objsave(i1) = tData.HistoricalUnitObj(his1).AutoEvent(i1)
            objsave2(i1) = tData.HistoricalUnitObj(his1).AutoChance(i1)
        Next
        intsave = tData.HistoricalUnitObj(his1).AutoEventCounter
        tData.HistoricalUnitObj(his1).AutoEventCounter = tData.HistoricalUnitObj(his2).AutoEventCounter
        tData.HistoricalUnitObj(his2).AutoEventCounter = intsave


        If tData.HistoricalUnitObj(his1).AutoEventCounter > -1 Then
            ReDim tData.HistoricalUnitObj(his1).AutoEvent(tData.HistoricalUnitObj(his1).AutoEventCounter)
            ReDim tData.HistoricalUnitObj(his1).AutoChance(tData.HistoricalUnitObj(his1).AutoEventCounter)
        Else
            ReDim tData.HistoricalUnitObj(his1).AutoEvent(0)
            ReDim tData.HistoricalUnitObj(his1).AutoChance(0)
        End If
        For i1 = 0 To tData.HistoricalUnitObj(his1).AutoEventCounter
            tData.HistoricalUnitObj(his1).AutoEvent(i1) = tData.HistoricalUnitObj(his2).AutoEvent(i1)
            tData.HistoricalUnitObj(his1).AutoChance(i1) = tData.HistoricalUnitObj(his2).AutoChance(i1)
        Next


        If tData.HistoricalUnitObj(his2).AutoEventCounter > -1 Then
            ReDim tData.HistoricalUnitObj(his2).AutoEvent(tData.HistoricalUnitObj(his2).AutoEventCounter)
            ReDim tData.HistoricalUnitObj(his2).AutoChance(tData.HistoricalUnitObj(his2).AutoEventCounter)
        Else
            ReDim tData.HistoricalUnitObj(his2).AutoEvent(0)
            ReDim tData.HistoricalUnitObj(his2).AutoChance(0)
        End If
        For i1 = 0 To tData.HistoricalUnitObj(his2).AutoEventCounter
            tData.HistoricalUnitObj(his2).AutoEvent(i1) = objsave(i1)
            tData.HistoricalUnitObj(his2).AutoChance(i1) = objsave2(i1)
        Next

        ' The deck lists use the same three-step swap, without the -1 guard.
        ReDim objsave(tData.HistoricalUnitObj(his1).DeckCardCounter)
        ReDim objsave2(tData.HistoricalUnitObj(his1).DeckCardCounter)
        For i1 = 0 To tData.HistoricalUnitObj(his1).DeckCardCounter
            objsave(i1) = tData.HistoricalUnitObj(his1).DeckCard(i1)
            objsave2(i1) = tData.HistoricalUnitObj(his1).DeckChance(i1)
        Next

        intsave = tData.HistoricalUnitObj(his1).DeckCardCounter
        tData.HistoricalUnitObj(his1).DeckCardCounter = tData.HistoricalUnitObj(his2).DeckCardCounter
        tData.HistoricalUnitObj(his2).DeckCardCounter = intsave

        ReDim tData.HistoricalUnitObj(his1).DeckCard(tData.HistoricalUnitObj(his1).DeckCardCounter)
        ReDim tData.HistoricalUnitObj(his1).DeckChance(tData.HistoricalUnitObj(his1).DeckCardCounter)
        For i1 = 0 To tData.HistoricalUnitObj(his1).DeckCardCounter
            tData.HistoricalUnitObj(his1).DeckCard(i1) = tData.HistoricalUnitObj(his2).DeckCard(i1)
            tData.HistoricalUnitObj(his1).DeckChance(i1) = tData.HistoricalUnitObj(his2).DeckChance(i1)
        Next
        ReDim tData.HistoricalUnitObj(his2).DeckCard(tData.HistoricalUnitObj(his2).DeckCardCounter)
        ReDim tData.HistoricalUnitObj(his2).DeckChance(tData.HistoricalUnitObj(his2).DeckCardCounter)
        For i1 = 0 To tData.HistoricalUnitObj(his2).DeckCardCounter
            tData.HistoricalUnitObj(his2).DeckCard(i1) = objsave(i1)
            tData.HistoricalUnitObj(his2).DeckChance(i1) = objsave2(i1)
        Next

        ' The four HisVar arrays are parallel, so they are saved, resized and refilled together to
        ' keep type, value, Nato and Small entries aligned by index.
        ReDim objsave(tData.HistoricalUnitObj(his1).HisVarCount)
        ReDim objsave2(tData.HistoricalUnitObj(his1).HisVarCount)
        ReDim objsave3(tData.HistoricalUnitObj(his1).HisVarCount)
        ReDim objsave4(tData.HistoricalUnitObj(his1).HisVarCount)
        For i1 = 0 To tData.HistoricalUnitObj(his1).HisVarCount
            objsave(i1) = tData.HistoricalUnitObj(his1).HisVarType(i1)
            objsave2(i1) = tData.HistoricalUnitObj(his1).HisVarValue(i1)
            objsave3(i1) = tData.HistoricalUnitObj(his1).HisVarNato(i1)
            objsave4(i1) = tData.HistoricalUnitObj(his1).HisVarSmall(i1)
        Next
        intsave = tData.HistoricalUnitObj(his1).HisVarCount
        tData.HistoricalUnitObj(his1).HisVarCount = tData.HistoricalUnitObj(his2).HisVarCount
        tData.HistoricalUnitObj(his2).HisVarCount = intsave

        ReDim tData.HistoricalUnitObj(his1).HisVarType(tData.HistoricalUnitObj(his1).HisVarCount)
        ReDim tData.HistoricalUnitObj(his1).HisVarValue(tData.HistoricalUnitObj(his1).HisVarCount)
        ReDim tData.HistoricalUnitObj(his1).HisVarNato(tData.HistoricalUnitObj(his1).HisVarCount)
        ReDim tData.HistoricalUnitObj(his1).HisVarSmall(tData.HistoricalUnitObj(his1).HisVarCount)
        For i1 = 0 To tData.HistoricalUnitObj(his1).HisVarCount
            tData.HistoricalUnitObj(his1).HisVarType(i1) = tData.HistoricalUnitObj(his2).HisVarType(i1)
            tData.HistoricalUnitObj(his1).HisVarValue(i1) = tData.HistoricalUnitObj(his2).HisVarValue(i1)
            tData.HistoricalUnitObj(his1).HisVarNato(i1) = tData.HistoricalUnitObj(his2).HisVarNato(i1)
            tData.HistoricalUnitObj(his1).HisVarSmall(i1) = tData.HistoricalUnitObj(his2).HisVarSmall(i1)
        Next
        ReDim tData.HistoricalUnitObj(his2).HisVarType(tData.HistoricalUnitObj(his2).HisVarCount)
        ReDim tData.HistoricalUnitObj(his2).HisVarValue(tData.HistoricalUnitObj(his2).HisVarCount)
        ReDim tData.HistoricalUnitObj(his2).HisVarNato(tData.HistoricalUnitObj(his2).HisVarCount)
        ReDim tData.HistoricalUnitObj(his2).HisVarSmall(tData.HistoricalUnitObj(his2).HisVarCount)
        For i1 = 0 To tData.HistoricalUnitObj(his2).HisVarCount
            tData.HistoricalUnitObj(his2).HisVarType(i1) = objsave(i1)
            tData.HistoricalUnitObj(his2).HisVarValue(i1) = objsave2(i1)
            tData.HistoricalUnitObj(his2).HisVarNato(i1) = objsave3(i1)
            tData.HistoricalUnitObj(his2).HisVarSmall(i1) = objsave4(i1)
        Next

        ' RuleVar(355) 0 empties both hands (counter -1, one slot), 1 swaps them in the same three
        ' steps, and any other value leaves each hand with its record.
        If tData.RuleVar(355) = 0 Then
            tData.HistoricalUnitObj(his1).HandCardCounter = -1
            ReDim tData.HistoricalUnitObj(his1).HandCard(0)
            tData.HistoricalUnitObj(his2).HandCardCounter = -1
            ReDim tData.HistoricalUnitObj(his2).HandCard(0)
        ElseIf tData.RuleVar(355) = 1 Then
            ReDim objsave(tData.HistoricalUnitObj(his1).HandCardCounter)
            For i1 = 0 To tData.HistoricalUnitObj(his1).HandCardCounter
                objsave(i1) = tData.HistoricalUnitObj(his1).HandCard(i1)
            Next
            intsave = tData.HistoricalUnitObj(his1).HandCardCounter
            tData.HistoricalUnitObj(his1).HandCardCounter = tData.HistoricalUnitObj(his2).HandCardCounter
            tData.HistoricalUnitObj(his2).HandCardCounter = intsave


            ReDim tData.HistoricalUnitObj(his1).HandCard(tData.HistoricalUnitObj(his1).HandCardCounter)
            For i1 = 0 To tData.HistoricalUnitObj(his1).HandCardCounter
                tData.HistoricalUnitObj(his1).HandCard(i1) = tData.HistoricalUnitObj(his2).HandCard(i1)
            Next
            ReDim tData.HistoricalUnitObj(his2).HandCard(tData.HistoricalUnitObj(his2).HandCardCounter)
            For i1 = 0 To tData.HistoricalUnitObj(his2).HandCardCounter
                tData.HistoricalUnitObj(his2).HandCard(i1) = objsave(i1)
            Next
        End If
        ' his1 had no commander name, so after the swap his2 holds that nameless data and is
        ' removed.
        If b1 = True Then tData.RemoveHistoricalUnit(his2)

    End Sub
End Class
