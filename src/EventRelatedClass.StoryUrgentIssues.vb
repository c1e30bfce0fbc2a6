' Builds the Urgent Issues report page for the regime whose turn it is: a title from
' Helper_TextIntro, then eight headed sections (general, military formations, leader relations,
' faction relations, diplomacy, SHQ logistics, zone economy, zone social), then the closing text
' from Helper_TextExtro. Most sections follow one pattern: scan unit, map or string-list data,
' score each problem source into tempList1 (an id plus a weight), keep per-issue detail rows in
' tempList2 under the same id, sort, describe at most ten entries and then count the rest.
' returnHeight is the running vertical position shared by every IO_AddTextAndReturnHeight call, so
' the sections must be emitted in order, each adding its own height plus a fixed gap. tempList1,
' tempList2 and the scratch integers credits0, credits1, number and cost are shared by all
' sections, which is why each section recreates the lists and reassigns the scratch values before
' using them.
Partial Public Class EventRelatedClass
    ''' <summary>
    ''' Nothing is returned; all output goes through the IO_ helpers, which place text on the page
    ''' at the y positions carried in returnHeight.
    ''' </summary>
    Public Sub ExecHardcodedStory_UrgentIssues(storyID As Integer, instance1ID As Integer, instance2ID As Integer)
        Dim textID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ' regID is the regime's ID value and is the key used in string-list lookups, while
        ' game.Data.Turn is the regime's index into RegimeObj and is what unit, hex and RegimeRel
        ' data are compared against; the sections below rely on keeping the two apart.
        Dim regID As Integer = game.Data.RegimeObj(game.Data.Turn).ID

        ' Each CheckStringlistID call turns a data-set code into a string list ID, and
        ' GetStringListByID turns that into an index into game.Data.StringListObj; every later
        ' lookup goes through these indexes.
        Dim simpleListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 191, 0, 0))
        Dim personListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        Dim factionListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 200, 0, 0))
        Dim regimeListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 204, 0, 0))
        simpleListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 191, 0, 0))
        personListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        Dim itemObjListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))
        Dim hexObjListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 160, 0, 0))
        Dim regObjListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 289, 0, 0))
        Dim zoneObjListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 148, 0, 0))
        Dim smallUnitObjListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 144, 0, 0))
        Dim unitLeaderObjListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 184, 0, 0))
        Dim motherUnitObjListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 188, 0, 0))
        hexObjListID = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 160, 0, 0))
        factionListID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 200, 0, 0))
        Dim eventListObjListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 398, 0, 0))
        Dim globalListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 210, 0, 0))
        Dim relObjListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 143, 0, 0))
        Dim dipObjListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 275, 0, 0))
        Dim activeTutListID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 255, 0, 0))

        ' The story ID and first instance ID are stored on the page as hidden values under fixed
        ' keys before any visible text is added.
        IO_AddHidden("STORYID", storyID)
        IO_AddHidden("INSTANCE1ID", instance1ID)
        Dim text As String
        Dim returnHeight As Integer
        Dim tempX As Integer
        Dim tempY As Integer
        Dim i As Integer

        text = "Overview of Urgent Issues"
        ' Helper_TextIntro draws the title and returns the height it used, which becomes the
        ' starting y position for everything below.
        returnHeight = Helper_TextIntro(text, 0, -1, 1)
        returnHeight += 5

        text = "General urgent issues"
        ' Every heading and body block is placed at the current returnHeight with width 800, and
        ' the height it reports is added back so the next block starts below it.
        returnHeight += IO_AddTextAndReturnHeight(text, 0, returnHeight, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
        returnHeight += 6
        text = ""
        ' foundOne records whether a text-only warning (Stratagems, Virtus, Fist, Mind) was
        ' written, because those never enter tempList1 and the 'No issues.' test below must still
        ' see them.
        Dim foundOne As Boolean = False
        Dim tempList1 As New SimpleList
        Dim credits0 As Integer, credits1 As Integer
        Dim number As Integer, cost As Integer
        ' All general checks are skipped before round 2, so in round 1 this section always reads
        ' 'No issues.'.
        If game.Data.Round >= 2 Then
            '1. Negative Cashflow
            credits0 = Val(game.Data.StringListObj(globalListID).GetData2(0, regID, 1, "startCredits", 2))
            ' The startCredits value from the global list is compared with the Credits value from
            ' the second list; when Credits is larger the difference becomes a code 1 entry with
            ' that difference as weight, e.g. 1000 and 1250 produce a 250 Credits negative
            ' cashflow line.
            credits1 = Val(game.Data.StringListObj(activeTutListID).GetData2(0, regID, 1, "Credits", 2))
            If credits1 > credits0 Then
                number = credits1 - credits0
                tempList1.Add(1, number, 0, 0, 0, 0, 0, False, False)
            End If
            '2. Action Card warning
            Dim maxActionCard As Integer = Helper_MaxActionCards()
            ' The warning triggers within 100 of the maximum, e.g. with a maximum of 500 a counter
            ' of 401 or more is reported; the inner test keeps it from printing when the counter
            ' is not positive.
            If game.Data.RegimeObj(game.Data.Turn).ActionCardCounter > maxActionCard - 100 Then
                credits0 = game.Data.RegimeObj(game.Data.Turn).ActionCardCounter
                credits1 = game.Data.RegimeObj(game.Data.Turn).ActionCardCounter - maxActionCard
                If credits0 > 0 Then
                    text = text & "• You have " & credits0.ToString & " Stratagems currently (maximum allowed is " & maxActionCard.ToString & ")" & vbNewLine
                    foundOne = True
                End If
            End If
            ' Virtus, Fist and Mind warnings exist only when politics are enabled; they write text
            ' directly and set foundOne instead of going through tempList1.
            If game.EventRelatedObj.Helper_PolticsEnabled = True Then
                '4. Very low or decreasing Virtus
                credits0 = Val(game.Data.StringListObj(globalListID).GetData2(0, regID, 1, "virtus", 2))
                ' Virtus is displayed divided by ten, so 350 prints as 35. The bands are checked
                ' from the lowest up and are exclusive, so at most one Virtus line appears; the
                ' 'decreasing' line needs 600 to 799 and a second-list value above the current
                ' one.
                credits1 = Val(game.Data.StringListObj(activeTutListID).GetData2(0, regID, 1, "virtus", 2))
                If credits0 < 200 Then
                    text = text & "• Your Virtus (" & (System.Math.Round(CDbl(credits0 / 10)).ToString) & ") is extremely low." & vbNewLine
                    foundOne = True
                ElseIf credits0 < 400 Then
                    text = text & "• Your Virtus (" & (System.Math.Round(CDbl(credits0 / 10)).ToString) & ") is very low." & vbNewLine
                    foundOne = True
                ElseIf credits0 < 600 Then
                    text = text & "• Your Virtus (" & (System.Math.Round(CDbl(credits0 / 10)).ToString) & ") is low." & vbNewLine
                    foundOne = True
                ElseIf credits0 < 800 And credits1 > credits0 Then
                    text = text & "• Your Virtus (" & (System.Math.Round(CDbl(credits0 / 10)).ToString) & ") is decreasing." & vbNewLine
                    foundOne = True
                End If
                '5. Low Mind or Fist
                credits0 = Val(game.Data.StringListObj(globalListID).GetData2(0, regID, 1, "fist", 2))
                ' number keeps the raw Fist value for the message, because credits0 is overwritten
                ' with the halfway-to-20 value used for the penalty.
                number = credits0
                If credits0 < 30 Then
                    credits0 = System.Math.Floor((20 + credits0) / 2)
                    ' The penalty is in tenths of a percent: (30 - adjusted)^2 * 2, capped at 500,
                    ' then divided by 10 on assignment to an Integer. Fist 10 gives adjusted 15
                    ' and 450, shown as 45%; Fist 0 gives adjusted 10 and 800, capped to 500,
                    ' shown as 50%; Fist 29 gives adjusted 24 and 72, shown as 7%.
                    credits1 = ((30 - credits0) ^ 2) * 10 / 5
                    If credits1 > 500 Then credits1 = 500
                    credits1 = credits1 / 10
                    text = text & "• Low Fist (Fist-" & number.ToString & " < 30) causes Combat Penalties: -" & credits1.ToString & "%." & vbNewLine
                    foundOne = True
                End If

                credits0 = Val(game.Data.StringListObj(globalListID).GetData2(0, regID, 1, "mind", 2))
                number = credits0
                If credits0 < 30 Then
                    ' Same formula and cap as Fist, reported as a BP production penalty; Mind 20
                    ' gives adjusted 20, then 100 * 2 = 200, shown as 20%.
                    credits0 = System.Math.Floor((20 + credits0) / 2)
                    credits1 = ((30 - credits0) ^ 2) * 10 / 5
                    If credits1 > 500 Then credits1 = 500
                    credits1 = credits1 / 10
                    text = text & "• Low Mind (Mind-" & number.ToString & " < 30) causes BP Production Penalties: -" & credits1.ToString & "%." & vbNewLine
                    foundOne = True
                End If
            End If
        End If
        ' Counter is the last used index, so -1 means the list is empty; in this section the list
        ' can only hold the cashflow entry, code 1.
        If tempList1.Counter > -1 Then
            ' After ReverseSortHighSpeed, every entry is printed here, because this section has no
            ' ten-entry cutoff.
            tempList1.ReverseSortHighSpeed(False)
            For i = 0 To tempList1.Counter
                If tempList1.Id(i) = 1 Then
                    credits0 = tempList1.Weight(i)
                    text = text & "• You have " & credits0.ToString & " Credits negative cashflow (see treasury)." & vbNewLine
                End If
            Next
            ' The tail count only applies with eleven or more entries (Counter 10) and reports
            ' Counter - 9 extra, e.g. Counter 12 reports 3; the later sections close the same way.
            If tempList1.Counter >= 10 Then
                i = tempList1.Counter - 9
                text = text & "And " & i.ToString & " other general issues as well." & vbNewLine
            End If
        ElseIf tempList1.Counter = -1 And foundOne = False Then
            text = "No issues."
        End If
        returnHeight += IO_AddTextAndReturnHeight(text, 0, returnHeight, 800, IO_ColNr.Black, IO_FontNr.Regular)
        returnHeight += 10

        text = "Military Formation issues"
        returnHeight += IO_AddTextAndReturnHeight(text, 0, returnHeight, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
        returnHeight += 6
        text = ""
        ' Formation section: tempList1 gets one score per HQ unit index, and tempList2 one row per
        ' HQ and issue code 1 to 5, with Data1 holding the code and Weight the number of
        ' subordinate units affected.
        tempList1 = New SimpleList
        ' tempList2 is declared here and recreated by the later sections that need detail rows.
        Dim tempList2 As New SimpleList
        Dim hisID As Integer
        For i = 0 To game.Data.UnitCounter
            hisID = game.Data.UnitObj(i).Historical
            ' Only units of the current regime with a historical record and PreDef -1 are
            ' considered, both for HQs here and for subordinates in the inner loop.
            If hisID > -1 And game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).Regime = game.Data.Turn Then
                If game.Data.UnitObj(i).IsHQ = True Then
                    Dim isSHQ As Boolean = False
                    If game.Data.HistoricalUnitObj(hisID).Type = tHistUnitType.SHQ Then isSHQ = True
                    Dim foundPoints As Integer = 0
                    Dim actualValue As Integer
                    Dim tempID As Integer = -1
                    ' Every unit is scanned again for each HQ to find those whose HQ field equals
                    ' this HQ's index, so the work grows with the number of HQs times the number
                    ' of units.
                    For i2 As Integer = 0 To game.Data.UnitCounter
                        Dim hisID2 As Integer = game.Data.UnitObj(i2).Historical
                        If hisID2 > -1 And game.Data.UnitObj(i2).PreDef = -1 And game.Data.UnitObj(i2).Regime = game.Data.Turn Then
                            If game.Data.UnitObj(i2).HQ = i Then
                                'found a Division/IndieUnit of this HQ or Brigades+IndieUnits of this AIHQ
                                'Supply
                                If game.Data.UnitObj(i2).SupplyInReq > 0 Then
                                    ' Supply shortfall in percent: SupplyIn 30 against SupplyInReq
                                    ' 120 gives 25 and adds 75 points; units with no requirement
                                    ' are skipped by the test above, which also keeps this from
                                    ' dividing by zero.
                                    number = game.Data.UnitObj(i2).SupplyIn * 100 / game.Data.UnitObj(i2).SupplyInReq
                                    If number < 100 Then
                                        foundPoints += 100 - number
                                        ' FindNr locates the existing row for this HQ and issue
                                        ' code, so each further affected unit raises that row's
                                        ' count instead of adding a duplicate row.
                                        tempID = tempList2.FindNr(i, 1, -1, -1, -1, -1)
                                        If tempID = -1 Then
                                            tempList2.Add(i, 1, 1, 0, 0, 0, 0, False, False)
                                        Else
                                            tempList2.Weight(tempID) += 1
                                        End If
                                    End If
                                End If
                                'Hunger
                                cost = game.Data.HistoricalUnitObj(hisID2).GiveHisVarValue(81)
                                ' Any positive hunger value is added to the score unchanged and
                                ' counts the unit under code 2.
                                If cost > 0 Then
                                    foundPoints += cost
                                    tempID = tempList2.FindNr(i, 2, -1, -1, -1, -1)
                                    If tempID = -1 Then
                                        tempList2.Add(i, 1, 2, 0, 0, 0, 0, False, False)
                                    Else
                                        tempList2.Weight(tempID) += 1
                                    End If
                                End If
                                'Morale
                                number = game.HandyFunctionsObj.GetAverageMor(i2)
                                ' Morale below 40 scores its shortfall, e.g. an average morale of
                                ' 25 adds 15 points under code 3.
                                If number < 40 Then
                                    foundPoints += 40 - number
                                    tempID = tempList2.FindNr(i, 3, -1, -1, -1, -1)
                                    If tempID = -1 Then
                                        tempList2.Add(i, 1, 3, 0, 0, 0, 0, False, False)
                                    Else
                                        tempList2.Weight(tempID) += 1
                                    End If
                                End If
                                ' SHQs skip the HQ Power check, so code 4 only appears for other
                                ' HQs.
                                If isSHQ = False Then
                                    'HQ Power
                                    cost = game.HandyFunctionsObj.Gethqpow(i2, False)
                                    If cost < 100 Then
                                        ' HQ Power below 100 scores a third of the gap plus one:
                                        ' power 70 gives CInt(10) + 1 = 11 points, and power 99
                                        ' gives CInt(0.33) + 1 = 1, so any shortfall scores at
                                        ' least 1.
                                        foundPoints += CInt((100 - cost) / 3) + 1
                                        tempID = tempList2.FindNr(i, 4, -1, -1, -1, -1)
                                        If tempID = -1 Then
                                            tempList2.Add(i, 1, 4, 0, 0, 0, 0, False, False)
                                        Else
                                            tempList2.Weight(tempID) += 1
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                    'no Commander
                    If isSHQ = True Then
                        ' The commander lookup searches the person list by this HQ's historical
                        ' ID, using the value 4 for SHQs and 3 for other HQs; a result below 1
                        ' counts as no commander.
                        actualValue = Val(game.Data.StringListObj(personListID).GetData2(6, 4, 7, game.Data.HistoricalUnitObj(hisID).ID, 0))
                    End If
                    If isSHQ = False Then
                        actualValue = Val(game.Data.StringListObj(personListID).GetData2(6, 3, 7, game.Data.HistoricalUnitObj(hisID).ID, 0))
                    End If
                    ' A missing commander adds a flat 100 points and is stored under code 5, which
                    ' the text builder handles apart from the unit-count issues.
                    If actualValue < 1 Then
                        foundPoints += 100
                        tempID = tempList2.FindNr(i, 5, -1, -1, -1, -1)
                        If tempID = -1 Then
                            tempList2.Add(i, 1, 5, 0, 0, 0, 0, False, False)
                        Else
                            tempList2.Weight(tempID) += 1
                        End If
                    End If
                    ' Only HQs with a positive score enter tempList1, so an HQ with no affected
                    ' units and a commander is not listed.
                    If foundPoints > 0 Then
                        tempList1.AddWeight(i, foundPoints, 0, 0, 0, 0, 0, True, False, False)
                    End If
                End If
            End If
        Next
        If tempList1.Counter > -1 Then
            ' HQs are ordered by ReverseSortHighSpeed before printing; the first ten are described
            ' and the rest are only counted.
            tempList1.ReverseSortHighSpeed(False)
            For i = 0 To tempList1.Counter
                ' Entries past the first ten are still looped over but add no text.
                If i < 10 Then
                    Dim tempText1 As String = "", tempText2 As String = ""
                    Dim tempID As Integer = -1
                    ' tempID ends on the last non-commander entry for this HQ. That entry is joined
                    ' with " and ", and the earlier ones with ", ".
                    For i2 As Integer = 0 To tempList2.Counter
                        If tempList2.Id(i2) = tempList1.Id(i) And tempList2.Data1(i2) <> 5 Then
                            tempID = i2
                        End If
                    Next
                    ' Builds the unit issues into tempText1 with their counts, e.g. 'bad supply(2
                    ' units), hunger(1 unit) and low morale(3 units)', while code 5 only sets
                    ' tempText2.
                    For i2 As Integer = 0 To tempList2.Counter
                        If tempList2.Id(i2) = tempList1.Id(i) Then
                            credits0 = tempList2.Weight(i2)
                            credits1 = tempList2.Data1(i2)
                            ' Code 5 rows never add a separator, so the commander flag does not
                            ' shift where the commas and the final 'and' fall.
                            If tempText1.Length > 0 And tempID <> i2 And credits1 <> 5 Then
                                tempText1 = tempText1 & ", "
                            End If
                            If tempText1.Length > 0 And tempID = i2 And credits1 <> 5 Then
                                tempText1 = tempText1 & " and "
                            End If
                            If credits1 = 1 Then tempText1 = tempText1 & "bad supply"
                            If credits1 = 2 Then tempText1 = tempText1 & "hunger"
                            If credits1 = 3 Then tempText1 = tempText1 & "low morale"
                            If credits1 = 4 Then tempText1 = tempText1 & "low HQ Power on them"
                            If credits1 = 5 Then tempText2 = "is missing a Commander"
                            If credits1 <> 5 Then
                                If credits0 = 1 Then tempText1 = tempText1 & "(" & credits0.ToString & " unit)"
                                If credits0 > 1 Then tempText1 = tempText1 & "(" & credits0.ToString & " units)"
                            End If
                        End If
                    Next
                    If tempText1.Length > 0 Or tempText2.Length > 0 Then
                        ' tempList1 ids are unit indexes in this section, so the HQ name is read
                        ' straight from UnitObj.
                        text = text & "• " & game.Data.UnitObj(tempList1.Id(i)).Name
                    End If
                    ' With both parts the line reads '• Name is missing a Commander and has units
                    ' with ...'; with only the commander part it ends right after it.
                    If tempText2.Length > 0 Then
                        text = text & " " & tempText2
                        If tempText1.Length > 0 Then
                            text = text & " and"
                        Else
                            text = text & "." & vbNewLine
                        End If
                    End If
                    If tempText1.Length > 0 Then
                        text = text & " has units with " & tempText1 & "." & vbNewLine
                    End If
                End If
            Next
            If tempList1.Counter >= 10 Then
                i = tempList1.Counter - 9
                text = text & "And " & i.ToString & " other HQs have formation issues as well." & vbNewLine
            End If
        ElseIf tempList1.Counter = -1 Then
            text = "No issues."
        End If
        returnHeight += IO_AddTextAndReturnHeight(text, 0, returnHeight, 800, IO_ColNr.Black, IO_FontNr.Regular)
        returnHeight += 10


        text = "Leader Relation issues"
        returnHeight += IO_AddTextAndReturnHeight(text, 0, returnHeight, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
        returnHeight += 6
        text = ""
        ' Leader section: tempList1 holds person IDs with their column 20 value as weight.
        tempList1 = New SimpleList
        Dim regID2 As Integer
        Dim persID As Integer
        ' Every row of the person list from index 0 through Length is scanned, and only rows whose
        ' column 5 equals regID are kept.
        For i = 0 To game.Data.StringListObj(personListID).Length
            regID2 = Val(game.Data.StringListObj(personListID).Data(i, 5))
            If regID2 = regID Then
                tempX = Val(game.Data.StringListObj(personListID).Data(i, 6))
                ' Column 6 must be positive and not 1, 8 or 12 for the person to be checked.
                If tempX > 0 And tempX <> 8 And tempX <> 1 And tempX <> 12 Then
                    persID = Val(game.Data.StringListObj(personListID).Data(i, 0))
                    number = Val(game.Data.StringListObj(personListID).Data(i, 20))
                    tempY = Val(game.Data.StringListObj(personListID).Data(i, 27))
                    ' A person qualifies when column 20 is under 60 and column 27 is under 1;
                    ' column 20 is both the sort weight and the number shown.
                    If number < 60 And tempY < 1 Then
                        tempList1.AddWeight(persID, number, 0, 0, 0, 0, 0, True, False, False)
                    End If
                End If
            End If
        Next
        If tempList1.Counter > -1 Then
            ' The relation sections use SortHighSpeed rather than the reverse sort, because their
            ' weight is the relation value itself instead of a severity score.
            tempList1.SortHighSpeed()
            For i = 0 To tempList1.Counter
                If i < 10 Then
                    ' Leaders are named through GetLeaderName using the person ID from column 0.
                    text = text & "• " & GetLeaderName(tempList1.Id(i), True) & " has low relation (" & tempList1.Weight(i).ToString & ")." & vbNewLine
                End If
            Next
            If tempList1.Counter >= 10 Then
                i = tempList1.Counter - 9
                text = text & "And " & i.ToString & " Leaders have low relation as well." & vbNewLine
            End If
        ElseIf tempList1.Counter = -1 Then
            text = "No issues."
        End If
        returnHeight += IO_AddTextAndReturnHeight(text, 0, returnHeight, 800, IO_ColNr.Black, IO_FontNr.Regular)
        returnHeight += 10

        text = "Faction Relation issues"
        returnHeight += IO_AddTextAndReturnHeight(text, 0, returnHeight, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
        returnHeight += 6
        text = ""
        tempList1 = New SimpleList
        ' Faction rows are kept when column 3 equals regID and column 5 is below 50, keyed by the
        ' faction ID in column 0 with column 5 as weight.
        For i = 0 To game.Data.StringListObj(factionListID).Length
            persID = Val(game.Data.StringListObj(factionListID).Data(i, 0))
            tempX = Val(game.Data.StringListObj(factionListID).Data(i, 3))
            If tempX = regID Then
                number = Val(game.Data.StringListObj(factionListID).Data(i, 5))
                If number < 50 Then
                    tempList1.AddWeight(persID, number, 0, 0, 0, 0, 0, True, False, False)
                End If
            End If
        Next
        If tempList1.Counter > -1 Then
            tempList1.SortHighSpeed()
            For i = 0 To tempList1.Counter
                If i < 10 Then
                    ' The display name joins columns 4 and 10 of the row found by faction ID, as
                    ' 'Name(Extra)' with no space.
                    Dim tempText1 As String = game.Data.StringListObj(factionListID).GetData(0, tempList1.Id(i), 4)
                    Dim tempText2 As String = game.Data.StringListObj(factionListID).GetData(0, tempList1.Id(i), 10)
                    tempText1 = tempText1 & "(" & tempText2 & ")"
                    text = text & "• " & tempText1 & " has low relation (" & tempList1.Weight(i).ToString & ")." & vbNewLine
                End If
            Next
            If tempList1.Counter >= 10 Then
                i = tempList1.Counter - 9
                text = text & "And " & i.ToString & " others Factions have low relation as well." & vbNewLine
            End If
        ElseIf tempList1.Counter = -1 Then
            text = "No issues."
        End If
        returnHeight += IO_AddTextAndReturnHeight(text, 0, returnHeight, 800, IO_ColNr.Black, IO_FontNr.Regular)
        returnHeight += 10

        text = "Diplomatic issues"
        returnHeight += IO_AddTextAndReturnHeight(text, 0, returnHeight, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
        returnHeight += 6
        text = ""
        tempList1 = New SimpleList
        ' tempArray has a slot for each regime index plus spares and is set to 1 for each regime
        ' that owns at least one hex on map 0 with MaxRecon above 0; only those regimes are
        ' checked below.
        Dim tempArray(game.Data.RegimeCounter + 3) As Integer
        ' Both loops run inclusive of MapWidth and MapHeight.
        For i = 0 To game.Data.MapObj(0).MapWidth
            For i2 As Integer = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(i, i2).MaxRecon > 0 Then
                    If game.Data.MapObj(0).HexObj(i, i2).Regime > -1 Then
                        tempArray(game.Data.MapObj(0).HexObj(i, i2).Regime) = 1
                    End If
                End If
            Next
        Next
        Dim regID3 As Integer
        For i = 0 To game.Data.RegimeCounter
            ' The regime whose turn it is is excluded; the index i is turned into the regime's ID
            ' for list lookups but stays the list id for printing.
            If tempArray(i) = 1 And i <> game.Data.Turn Then
                regID3 = game.Data.RegimeObj(i).ID
                Dim size As Integer = Val(game.Data.StringListObj(relObjListID).GetData(0, regID3, 1))
                Dim cooldown As Integer = Val(game.Data.StringListObj(dipObjListID).GetData3(0, regID3, 1, regID, 2, "dipClear", 3))
                ' Only regimes whose column 1 value in the relation list is 2 or less are checked.
                If size <= 2 Then
                    Dim number2 As Integer = Val(game.Data.StringListObj(dipObjListID).GetData3(0, regID, 1, regID3, 2, "relation", 3))
                    ' A regime is listed when the relation from regID towards it is under 25 and
                    ' either RegimeRel with it is 1, or its column 1 value is 2 and the dipClear
                    ' value keyed from it towards regID is 0.
                    If ((game.Data.RegimeObj(game.Data.Turn).RegimeRel(i) = 1) Or (size = 2 And cooldown = 0)) AndAlso number2 < 25 Then
                        ' The regime index is stored with the relation as weight, so the name can
                        ' be read from RegimeObj by that index when printing.
                        tempList1.Add(i, number2, 0, 0, 0, 0, 0, True, False)
                    End If
                End If
            End If
        Next
        If tempList1.Counter > -1 Then
            tempList1.SortHighSpeed()
            For i = 0 To tempList1.Counter
                If i < 10 Then
                    ' tempList1 ids are regime indexes here, so RegimeObj is indexed directly and
                    ' the ID is fetched for list lookups.
                    Dim regID4 As Integer = game.Data.RegimeObj(tempList1.Id(i)).ID
                    Dim number3 As Integer = Val(game.Data.StringListObj(relObjListID).GetData(0, regID4, 1))
                    Dim recon As Integer = Val(game.Data.StringListObj(dipObjListID).GetData3(0, regID, 1, regID4, 2, "recon", 3))
                    Dim rel1 As Integer = Val(game.Data.StringListObj(dipObjListID).GetData3(0, regID, 1, regID4, 2, "relation", 3))
                    Dim rec As Integer = Val(game.Data.StringListObj(dipObjListID).GetData3(0, regID4, 1, regID, 2, "dipClear", 3))
                    text = text & "• "
                    ' A column 1 value of 1 prints as Major, and 2 or more as Minor.
                    If number3 = 1 Then text = text & "Relation with Major Regime '"
                    If number3 >= 2 Then text = text & "Relation with Minor Regime '"
                    text = text & game.Data.RegimeObj(tempList1.Id(i)).Name & "' is low (" & tempList1.Weight(i).ToString & ")." & vbNewLine
                End If
            Next
            If tempList1.Counter >= 10 Then
                i = tempList1.Counter - 9
                text = text & "And also low relations with " & i.ToString & " other Regimes." & vbNewLine
            End If
        ElseIf tempList1.Counter = -1 Then
            text = "No issues."
        End If
        returnHeight += IO_AddTextAndReturnHeight(text, 0, returnHeight, 800, IO_ColNr.Black, IO_FontNr.Regular)
        returnHeight += 10

        text = "SHQ Logistical issues"
        returnHeight += IO_AddTextAndReturnHeight(text, 0, returnHeight, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
        returnHeight += 6
        text = ""
        tempList1 = New SimpleList
        tempList2 = New SimpleList
        ' Same unit filter as the formation section, but only SHQs are scored here.
        For i = 0 To game.Data.UnitCounter
            hisID = game.Data.UnitObj(i).Historical
            If hisID > -1 And game.Data.UnitObj(i).PreDef = -1 And game.Data.UnitObj(i).Regime = game.Data.Turn Then
                If game.Data.UnitObj(i).IsHQ = True Then
                    Dim isSHQ As Boolean = False
                    If game.Data.HistoricalUnitObj(hisID).Type = tHistUnitType.SHQ Then isSHQ = True
                    If isSHQ = True Then
                        Dim foundPoints As Integer = 0
                        Dim fromZoneSent As Integer = 0, fromZone As Integer = 0
                        Dim fromUnitSent As Integer = 0, fromUnit As Integer = 0
                        Dim fromItemSent As Integer = 0
                        Dim toZoneSent As Integer = 0, toZone As Integer = 0
                        Dim toUnitSent As Integer = 0, toUnit As Integer = 0
                        Dim toItemSent As Integer = 0
                        Dim artSent As Integer = 0, artPicked As Integer = 0
                        Dim reciSent As Integer = 0, reciPicked As Integer = 0
                        Dim personSent As Integer = 0, personPicked As Integer = 0
                        Dim foodSent As Integer = 0, foodPicked As Integer = 0
                        Dim Id As Integer
                        Id = i
                        For i2 As Integer = 0 To game.Data.UnitObj(Id).LogCounter
                            ' Log entries whose LogData1 lies from 16 to 22 inclusive are ignored;
                            ' every other entry adds its LogData3 to the total for its LogType.
                            If game.Data.UnitObj(Id).LogData1(i2) < 16 OrElse game.Data.UnitObj(Id).LogData1(i2) > 22 Then
                                If game.Data.UnitObj(Id).LogType(i2) = 211 Then fromZone = fromZone + game.Data.UnitObj(Id).LogData3(i2)
                                If game.Data.UnitObj(Id).LogType(i2) = 102 Then fromZoneSent = fromZoneSent + game.Data.UnitObj(Id).LogData3(i2)
                                If game.Data.UnitObj(Id).LogType(i2) = 202 Then fromUnit = fromUnit + game.Data.UnitObj(Id).LogData3(i2)
                                If game.Data.UnitObj(Id).LogType(i2) = 103 Then fromUnitSent = fromUnitSent + game.Data.UnitObj(Id).LogData3(i2)
                                If game.Data.UnitObj(Id).LogType(i2) = 212 Then toZone = toZone + game.Data.UnitObj(Id).LogData3(i2)
                                If game.Data.UnitObj(Id).LogType(i2) = 101 Then toZoneSent = toZoneSent + game.Data.UnitObj(Id).LogData3(i2)
                                If game.Data.UnitObj(Id).LogType(i2) = 11 Then toUnit = toUnit + game.Data.UnitObj(Id).LogData3(i2)
                                If game.Data.UnitObj(Id).LogType(i2) = 12 Then toUnitSent = toUnitSent + game.Data.UnitObj(Id).LogData3(i2)
                                If game.Data.UnitObj(Id).LogType(i2) = 18 Then personPicked = personPicked + game.Data.UnitObj(Id).LogData3(i2)
                                If game.Data.UnitObj(Id).LogType(i2) = 8 Then personSent = personSent + game.Data.UnitObj(Id).LogData3(i2)
                                If game.Data.UnitObj(Id).LogType(i2) = 502 Then fromItemSent = fromItemSent + game.Data.UnitObj(Id).LogData3(i2)
                                If game.Data.UnitObj(Id).LogType(i2) = 602 Then toItemSent = toItemSent + game.Data.UnitObj(Id).LogData3(i2)
                                If game.Data.UnitObj(Id).LogType(i2) = 503 Then foodSent = foodSent + game.Data.UnitObj(Id).LogData3(i2)
                                If game.Data.UnitObj(Id).LogType(i2) = 603 Then foodPicked = foodPicked + game.Data.UnitObj(Id).LogData3(i2)
                                If game.Data.UnitObj(Id).LogType(i2) = 505 Then artSent = artSent + game.Data.UnitObj(Id).LogData3(i2)
                                If game.Data.UnitObj(Id).LogType(i2) = 605 Then artPicked = artPicked + game.Data.UnitObj(Id).LogData3(i2)
                                If game.Data.UnitObj(Id).LogType(i2) = 506 Then reciSent = reciSent + game.Data.UnitObj(Id).LogData3(i2)
                                If game.Data.UnitObj(Id).LogType(i2) = 606 Then reciPicked = reciPicked + game.Data.UnitObj(Id).LogData3(i2)
                            End If
                        Next
                        ' Five pairs of totals are compared, the first of each pair against the
                        ' second: when the first is positive and the second is smaller, the gap
                        ' adds to the SHQ's score and a row is stored with Data1 as the pair
                        ' number, Data2 as the first total and Data3 as the second.
                        For i2 As Integer = 1 To 5
                            Dim value2 As Integer, value3 As Integer
                            If i2 = 1 Then
                                value2 = fromZone
                                value3 = fromZoneSent
                            End If
                            If i2 = 2 Then
                                value2 = fromUnit
                                value3 = fromUnitSent
                            End If
                            If i2 = 3 Then
                                value2 = toZone
                                value3 = toZoneSent
                            End If
                            If i2 = 4 Then
                                value2 = toUnit
                                value3 = toUnitSent
                            End If
                            If i2 = 5 Then
                                value2 = personPicked
                                value3 = personSent
                            End If
                            If value2 > 0 Then
                                If value3 < value2 Then
                                    foundPoints += value2 - value3
                                    tempList2.Add(i, 1, i2, value2, value3, 0, 0, True, False)
                                End If
                            End If
                        Next
                        If foundPoints > 0 Then
                            tempList1.AddWeight(i, foundPoints, 0, 0, 0, 0, 0, True, False, False)
                        End If
                    End If
                End If
            End If
        Next
        If tempList1.Counter > -1 Then
            ' SHQs are ordered by their summed gaps, and the first ten are described.
            tempList1.ReverseSortHighSpeed(False)
            For i = 0 To tempList1.Counter
                If i < 10 Then
                    Dim tempText1 As String = "", tempText2 As String = ""
                    Dim tempID As Integer = -1
                    For i2 As Integer = 0 To tempList2.Counter
                        If tempList2.Id(i2) = tempList1.Id(i) Then
                            tempID = i2
                        End If
                    Next
                    For i2 As Integer = 0 To tempList2.Counter
                        If tempList2.Id(i2) = tempList1.Id(i) Then
                            credits0 = tempList2.Weight(i2)
                            credits1 = tempList2.Data1(i2)
                            number = tempList2.Data2(i2)
                            cost = tempList2.Data3(i2)
                            ' Percentage of the first total reached by the second: 200 and 150
                            ' give 75%, which is reported, while 200 and 195 give 98%, which is
                            ' dropped, because only rows under 96% produce text. Data2 is always
                            ' positive here, since rows are only stored when it is.
                            Dim percentage As Integer = System.Math.Round(100 * cost / number)
                            If percentage < 96 Then
                                If tempText1.Length > 0 And tempID <> i2 Then tempText1 = tempText1 & ", "
                                If tempText1.Length > 0 And tempID = i2 Then tempText1 = tempText1 & " and "
                                If credits1 = 1 Then tempText1 = tempText1 & "sending Items to Zones"
                                If credits1 = 2 Then tempText1 = tempText1 & "sending Supplies to Units"
                                If credits1 = 3 Then tempText1 = tempText1 & "picking up Items from Zones"
                                If credits1 = 4 Then tempText1 = tempText1 & "sending Replacements to Units"
                                If credits1 = 5 Then tempText1 = tempText1 & "picking up excess Troops from Units"
                                If credits1 = 1 Then tempText1 = tempText1 & "(only " & percentage.ToString & "% sent)"
                                If credits1 = 2 Then tempText1 = tempText1 & "(only " & percentage.ToString & "% sent)"
                                If credits1 = 3 Then tempText1 = tempText1 & "(only " & percentage.ToString & "% picked up)"
                                If credits1 = 4 Then tempText1 = tempText1 & "(only " & percentage.ToString & "% sent)"
                                If credits1 = 5 Then tempText1 = tempText1 & "(only " & percentage.ToString & "% picked up)"
                            End If
                        End If
                    Next
                    ' An SHQ whose rows are all at 96% or more still counts in the ranking and the
                    ' tail count but prints no line.
                    If tempText1.Length > 0 Then text = text & "• " & game.Data.UnitObj(tempList1.Id(i)).Name & " has problems " & tempText1 & "." & vbNewLine
                End If
            Next
            If tempList1.Counter >= 10 Then
                i = tempList1.Counter - 9
                text = text & "And " & i.ToString & " others SHQs have issues as well." & vbNewLine
            End If
        ElseIf tempList1.Counter = -1 Then
            text = "No issues."
        End If
        returnHeight += IO_AddTextAndReturnHeight(text, 0, returnHeight, 800, IO_ColNr.Black, IO_FontNr.Regular)
        returnHeight += 10


        text = "Zone economic issues"
        returnHeight += IO_AddTextAndReturnHeight(text, 0, returnHeight, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
        returnHeight += 6
        text = ""
        tempList1 = New SimpleList
        tempList2 = New SimpleList
        ' Economic section: each item-list row owned by regID (column 8) is matched by its column
        ' 0 ID against column 1 of every zone-list row.
        For i = 0 To game.Data.StringListObj(itemObjListID).Length
            persID = Val(game.Data.StringListObj(itemObjListID).Data(i, 0))
            regID2 = Val(game.Data.StringListObj(itemObjListID).Data(i, 8))
            If regID2 = regID Then
                credits0 = 0
                For i2 As Integer = 0 To game.Data.StringListObj(zoneObjListID).Length
                    credits1 = Val(game.Data.StringListObj(zoneObjListID).Data(i2, 1))
                    If credits1 = persID Then
                        Dim hexID As Integer = Val(game.Data.StringListObj(zoneObjListID).Data(i2, 0))
                        Dim totalAssetItems As Integer = Val(game.Data.StringListObj(zoneObjListID).Data(i2, 11))
                        Dim obNum As Integer = Val(game.Data.StringListObj(zoneObjListID).Data(i2, 15))
                        ' In VB And binds tighter than Or, so a row counts when it has no target
                        ' (column 15 is 0) and under 100 in column 11, or has a positive target
                        ' that column 11 falls short of.
                        If obNum = 0 And totalAssetItems < 100 Or (totalAssetItems < obNum And obNum > 0) Then
                            If obNum = 0 Then obNum = 100
                            ' Missing share in percent, with a zero target treated as 100: 60
                            ' against a target of 80 gives 100 - 75 = 25, and 40 with no target
                            ' gives 60.
                            number = 100 - CInt(totalAssetItems * 100 / obNum)
                            ' The small-unit list's column 5 value for this row's column 0 ID
                            ' picks the category: 1 files it under code 1 (Public), anything else
                            ' under code 0 (Private).
                            Dim actualValue As Integer = Val(game.Data.StringListObj(smallUnitObjListID).GetData(0, hexID, 5))
                            Dim tempID As Integer
                            ' The zone's score is the sum of the missing percentages over all of
                            ' its short rows.
                            credits0 = credits0 + number
                            If actualValue = 1 Then
                                tempID = tempList2.FindNr(persID, 1, -1, -1, -1, -1)
                                If tempID = -1 Then
                                    tempList2.Add(persID, 1, 1, 0, 0, 0, 0, False, False)
                                Else
                                    tempList2.Weight(tempID) += 1
                                End If
                                ' The row is looked up again after the add so that Data2 keeps the
                                ' largest missing percentage seen, which is printed as the worst
                                ' case.
                                tempY = tempList2.FindNr(persID, 1, -1, -1, -1, -1)
                                If tempY > -1 Then
                                    If number > tempList2.Data2(tempY) Then
                                        tempList2.Data2(tempY) = number
                                    End If
                                End If
                            Else
                                tempID = tempList2.FindNr(persID, 0, -1, -1, -1, -1)
                                If tempID = -1 Then
                                    tempList2.Add(persID, 1, 0, 0, 0, 0, 0, False, False)
                                Else
                                    tempList2.Weight(tempID) += 1
                                End If
                                tempY = tempList2.FindNr(persID, 0, -1, -1, -1, -1)
                                If tempY > -1 Then
                                    If number > tempList2.Data2(tempY) Then
                                        tempList2.Data2(tempY) = number
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                If credits0 > 0 Then
                    tempList1.AddWeight(persID, credits0, 0, 0, 0, 0, 0, True, False, False)
                End If
            End If
        Next
        If tempList1.Counter > -1 Then
            ' Zones are ordered by their summed missing percentages, and the first ten are
            ' described.
            tempList1.ReverseSortHighSpeed(False)
            For i = 0 To tempList1.Counter
                If i < 10 Then
                    Dim tempText1 As String = ""
                    Dim tempID As Integer = -1
                    For i2 As Integer = 0 To tempList2.Counter
                        If tempList2.Id(i2) = tempList1.Id(i) Then
                            tempID = i2
                        End If
                    Next
                    For i2 As Integer = 0 To tempList2.Counter
                        If tempList2.Id(i2) = tempList1.Id(i) Then
                            credits0 = tempList2.Weight(i2)
                            credits1 = tempList2.Data1(i2)
                            number = tempList2.Data2(i2)
                            If tempText1.Length > 0 And tempID <> i2 Then tempText1 = tempText1 & ", "
                            If tempText1.Length > 0 And tempID = i2 Then tempText1 = tempText1 & " and "
                            ' Sample result: '2 Private Assets missing Items(worst case missing
                            ' 25%) and 1 Public Assets missing Items(worst case missing 60%)'.
                            If credits1 = 0 Then tempText1 = tempText1 & credits0.ToString & " Private Assets missing Items"
                            If credits1 = 1 Then tempText1 = tempText1 & credits0.ToString & " Public Assets missing Items"
                            tempText1 = tempText1 & "(worst case missing " & number.ToString & "%)"
                        End If
                    Next
                    If tempText1.Length > 0 Then
                        ' The zone name is column 7 of the item-list row with this ID.
                        text = text & "• " & game.Data.StringListObj(itemObjListID).GetData(0, tempList1.Id(i), 7) & " has " & tempText1 & "." & vbNewLine
                    End If
                End If
            Next
            If tempList1.Counter >= 10 Then
                i = tempList1.Counter - 9
                text = text & "And " & i.ToString & " others Zones have economic issues as well." & vbNewLine
            End If
        ElseIf tempList1.Counter = -1 Then
            text = "No issues."
        End If
        returnHeight += IO_AddTextAndReturnHeight(text, 0, returnHeight, 800, IO_ColNr.Black, IO_FontNr.Regular)
        returnHeight += 10

        text = "Zone social issues"
        returnHeight += IO_AddTextAndReturnHeight(text, 0, returnHeight, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
        returnHeight += 6
        text = ""
        tempList1 = New SimpleList
        tempList2 = New SimpleList
        ' Social section: the same owned item-list rows are used, each looked up in the hex list
        ' by its ID with a named key such as 'pop'.
        For i = 0 To game.Data.StringListObj(itemObjListID).Length
            persID = Val(game.Data.StringListObj(itemObjListID).Data(i, 0))
            regID2 = Val(game.Data.StringListObj(itemObjListID).Data(i, 8))
            If regID2 = regID Then

                Dim pop As Integer = Val(game.Data.StringListObj(hexObjListID).GetData2(0, persID, 1, "pop", 2))
                Dim totalNegative As Integer = 0
                ' Population hunger and happiness are only checked with at least 5 population;
                ' hunger adds its value, and happiness below 60 adds its gap, so happiness 45 adds
                ' 15.
                If pop >= 5 Then
                    number = Val(game.Data.StringListObj(hexObjListID).GetData2(0, persID, 1, "popHunger", 2))
                    If number > 0 Then
                        totalNegative += number
                        tempList2.Add(persID, number, 1, 0, 0, 0, 0, False, False)
                    End If
                    credits0 = Val(game.Data.StringListObj(hexObjListID).GetData2(0, persID, 1, "popHapiness", 2))
                    If credits0 < 60 Then
                        totalNegative += 60 - credits0
                        ' The stored weight is the happiness itself (45), not the gap, so the
                        ' printed number differs from what it added to the score.
                        tempList2.Add(persID, credits0, 2, 0, 0, 0, 0, False, False)
                    End If
                End If
                Dim worker As Integer = Val(game.Data.StringListObj(hexObjListID).GetData2(0, persID, 1, "worker", 2))
                ' Workers follow the same rules as population, with their own threshold of 5 and
                ' codes 3 and 4.
                If worker >= 5 Then
                    cost = Val(game.Data.StringListObj(hexObjListID).GetData2(0, persID, 1, "workerHunger", 2))
                    If cost > 0 Then
                        totalNegative += cost
                        tempList2.Add(persID, cost, 3, 0, 0, 0, 0, False, False)
                    End If
                    credits1 = Val(game.Data.StringListObj(hexObjListID).GetData2(0, persID, 1, "workerHapiness", 2))
                    If credits1 < 60 Then
                        totalNegative += 60 - credits1
                        tempList2.Add(persID, credits1, 4, 0, 0, 0, 0, False, False)
                    End If
                End If
                ' Unrest, danger and administrative strain count from 10 and fear from 20, each
                ' adding its full value; these need at least 5 people across both groups, so a
                ' zone with 3 population and 3 workers gets them but none of the group-specific
                ' checks.
                If pop + worker >= 5 Then
                    'general stuff
                    Dim actualValue As Integer = Val(game.Data.StringListObj(hexObjListID).GetData2(0, persID, 1, "unrest", 2))
                    If actualValue >= 10 Then
                        totalNegative += actualValue
                        tempList2.Add(persID, actualValue, 5, 0, 0, 0, 0, False, False)
                    End If
                    actualValue = Val(game.Data.StringListObj(hexObjListID).GetData2(0, persID, 1, "danger", 2))
                    If actualValue >= 10 Then
                        totalNegative += actualValue
                        tempList2.Add(persID, actualValue, 6, 0, 0, 0, 0, False, False)
                    End If
                    actualValue = Val(game.Data.StringListObj(hexObjListID).GetData2(0, persID, 1, "fear", 2))
                    If actualValue >= 20 Then
                        totalNegative += actualValue
                        tempList2.Add(persID, actualValue, 7, 0, 0, 0, 0, False, False)
                    End If
                    actualValue = Val(game.Data.StringListObj(hexObjListID).GetData2(0, persID, 1, "administrativeStrain", 2))
                    If actualValue >= 10 Then
                        totalNegative += actualValue
                        tempList2.Add(persID, actualValue, 8, 0, 0, 0, 0, False, False)
                    End If
                End If

                ' Example: hunger 5, happiness 45 and unrest 12 give a score of 5 + 15 + 12 = 32.
                If totalNegative > 0 Then tempList1.AddWeight(persID, totalNegative, 0, 0, 0, 0, 0, True, False, False)
            End If
        Next
        If tempList1.Counter > -1 Then
            tempList1.ReverseSortHighSpeed(False)
            For i = 0 To tempList1.Counter
                If i < 10 Then
                    Dim tempText1 As String = ""
                    Dim tempID As Integer = -1
                    For i2 As Integer = 0 To tempList2.Counter
                        If tempList2.Id(i2) = tempList1.Id(i) Then
                            tempID = i2
                        End If
                    Next
                    For i2 As Integer = 0 To tempList2.Counter
                        If tempList2.Id(i2) = tempList1.Id(i) Then
                            credits0 = tempList2.Weight(i2)
                            credits1 = tempList2.Data1(i2)
                            If tempText1.Length > 0 And tempID <> i2 Then tempText1 = tempText1 & ", "
                            If tempText1.Length > 0 And tempID = i2 Then tempText1 = tempText1 & " and "
                            If credits1 = 1 Then tempText1 = tempText1 & "hungry population"
                            If credits1 = 2 Then tempText1 = tempText1 & "low population happiness"
                            If credits1 = 3 Then tempText1 = tempText1 & "hungry workers"
                            If credits1 = 4 Then tempText1 = tempText1 & "low worker happiness"
                            If credits1 = 5 Then tempText1 = tempText1 & "high unrest"
                            If credits1 = 6 Then tempText1 = tempText1 & "high danger"
                            If credits1 = 7 Then tempText1 = tempText1 & "high fear"
                            If credits1 = 8 Then tempText1 = tempText1 & "high administrative strain"
                            ' Each issue prints its stored value in brackets, e.g. 'hungry
                            ' population(5), low population happiness(45) and high unrest(12)'.
                            tempText1 = tempText1 & "(" & credits0.ToString & ")"
                        End If
                    Next
                    If tempText1.Length > 0 Then
                        text = text & "• " & game.Data.StringListObj(itemObjListID).GetData(0, tempList1.Id(i), 7) & " has " & tempText1 & "." & vbNewLine
                    End If
                End If
            Next
            If tempList1.Counter >= 10 Then
                i = tempList1.Counter - 9
                text = text & "And " & i.ToString & " others Zones have social issues as well." & vbNewLine
            End If
        ElseIf tempList1.Counter = -1 Then
            text = "No issues."
        End If
        returnHeight += IO_AddTextAndReturnHeight(text, 0, returnHeight, 800, IO_ColNr.Black, IO_FontNr.Regular)
        returnHeight += 10


        ' Helper_TextExtro supplies the closing text, placed at the final returnHeight; its height
        ' is not added because nothing follows it.
        text = Helper_TextExtro(0, -1)
        IO_AddText(text, 0, returnHeight, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
    End Sub
End Class
