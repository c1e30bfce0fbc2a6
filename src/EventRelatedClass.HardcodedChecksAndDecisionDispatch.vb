' Answers numeric questions for event scripts about zone neighbours, factions, units in a zone,
' held cards and skill holders, and sends story decisions to their handler methods. Most checks
' find a table in the SE_Data library through CheckStringlistID and GetStringListByID, then read
' its cells with Val, which turns non-numeric text into 0. The neighbour checks take rows from
' helper_GetZoneNeighbourSlots and compare a row's column 8 with the id of the regime whose turn
' it is. The zone-unit checks scan each hex of map 0 held by the regime whose Zones library
' variable equals the zone. execHardcodedDecision reads the current story through the STORYID key
' and calls the handler for its storyline number.
Partial Public Class EventRelatedClass

    Public Function CheckCultureZoneNeighbour(zoneId As Integer, cultureGroupId As Integer) As Integer
        Dim i As Integer
        Dim TempList As SimpleList
        Dim RegimeId As Integer
        Dim CultureGroupId_nr As Integer


        ' Table read for neighbour rows: column 8 is compared with regime ids and column 9 is used
        ' as a row number into the second table.
        Dim stringlistId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))
        Dim stringlistId_Culture As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 306, 0, 0))

        Dim tempRegimeId As Integer = -1
        TempList = New SimpleList
        TempList = helper_GetZoneNeighbourSlots(zoneId)
        ' Walks the neighbour rows from last to first and stops at the first match. With no
        ' neighbours, Counter is -1, the loop never runs and the result is 0.
        For i = TempList.Counter To 0 Step -1
            tempRegimeId = Val(game.Data.StringListObj(stringlistId).Data(TempList.Id(i), 8))
            ' Neighbours held by the regime whose turn it is are skipped, so only rows naming
            ' another regime are tested.
            If tempRegimeId <> game.Data.RegimeObj(game.Data.Turn).id Then
                CultureGroupId_nr = Val(game.Data.StringListObj(stringlistId).Data(TempList.Id(i), 9))
                ' Column 9 of the neighbour row picks a row in the second table, and column 1 of
                ' that row is compared with cultureGroupId. A match on any neighbour returns 1.
                RegimeId = Val(game.Data.StringListObj(stringlistId_Culture).GetData(0, CultureGroupId_nr, 1))
                If RegimeId = cultureGroupId Then
                    Return 1
                End If
            End If
        Next i

        Return 0
    End Function
    Public Function CheckRandomZoneNeighbour(zoneId As Integer, mode As Integer) As Integer
        '=======================================
        'mode = 1 : counter zone
        'mode = 2 : non counter zone

        Dim i As Integer
        Dim TempList As SimpleList
        Dim ZoneNeighbourId As Integer


        Dim stringlistId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))

        Dim tempRegimeId As Integer = -1
        TempList = New SimpleList
        TempList = helper_GetZoneNeighbourSlots(zoneId)
        ' Mode 1 keeps only neighbours held by the current regime. Mode 2 keeps those held by
        ' another regime with an id of at least 1. Any other positive mode removes nothing, and
        ' mode 0 or below skips the filter.
        If mode > 0 Then
            ' Runs backwards so that RemoveNr(i) does not shift the entries still to be visited.
            For i = TempList.Counter To 0 Step -1
                tempRegimeId = Val(game.Data.StringListObj(stringlistId).Data(TempList.Id(i), 8))
                If mode = 1 Then
                    If tempRegimeId <> game.Data.RegimeObj(game.Data.Turn).id Then
                        TempList.RemoveNr(i)
                    End If
                ElseIf mode = 2 Then
                    If tempRegimeId = game.Data.RegimeObj(game.Data.Turn).id Or tempRegimeId < 1 Then
                        TempList.RemoveNr(i)
                    End If
                End If
            Next
        End If

        ' If filtering emptied the list, 0 is returned instead of drawing from an empty list.
        If TempList.Counter < 0 Then
            Return 0
        End If


        ' tempRegimeId now holds the drawn neighbour row, not a regime id. Its column 0 is
        ' returned as the neighbour zone.
        tempRegimeId = TempList.GetRandomIdbasedOnWeight()
        ZoneNeighbourId = Val(game.Data.StringListObj(stringlistId).Data(tempRegimeId, 0))

        Return ZoneNeighbourId
    End Function

    Public Function CheckHardcoded_FactionId(regId As Integer, sizeRank As Integer) As Integer
        'sizeRank 1 = largest
        Dim i As Integer
        Dim TempList As SimpleList

        Dim stringlistId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 200, 0, 0))

        TempList = New SimpleList

        ' The bound is inclusive, so rows 0 through Length are read. Rows whose column 3 equals
        ' regId are gathered, with column 0 as the id and column 11 as the size weight.
        For i = 0 To game.Data.StringListObj(stringlistId).Length
            If Val(game.Data.StringListObj(stringlistId).Data(i, 3)) = regId Then
                Dim factionRegId As Integer = Val(game.Data.StringListObj(stringlistId).Data(i, 0))
                Dim RegSize As Integer = Val(game.Data.StringListObj(stringlistId).Data(i, 11))
                TempList.Add(factionRegId, RegSize, 0, 0, 0, 0, 0, True, False)
            End If
        Next i
        ' Ranks are read from the sorted list, with rank 1 as the largest according to the note
        ' above. This relies on ReverseSort putting the largest weight first.
        TempList.ReverseSort()

        If sizeRank < 1 Then
            Return -1
        End If
        ' Example: three matching rows give Counter 2. sizeRank 3 returns Id(2), while sizeRank 4
        ' or 0 returns -1.
        If sizeRank > TempList.Counter + 1 Then
            Return -1
        End If

        Return TempList.Id(sizeRank - 1)
    End Function
    Public Sub execHardcodedDecision(dat1 As Integer, dat2 As Integer, dat3 As Integer, dat4 As Integer, datastring As String)
        Dim libVarstring1 As String = "SE_Data"
        Dim regimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim curStoryLine As Integer
        Dim curStoryNr As Integer
        'Find curStoryLine
        Dim stringlistId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libVarstring1, 191, 0, 0)) 'character_record
        ' The story number comes from the STORYID key, and column 10 of that row in the character
        ' table gives the storyline code tested below.
        curStoryNr = Val(CheckUDSKey("STORYID", "", 0, 0))
        curStoryLine = Val(game.Data.StringListObj(stringlistId).GetData(0, curStoryNr, 10))
        'This system begins at 100, existing story lines in SE use lower numbers

        If curStoryLine = 101 Then
            ExecHardcodedDecision_NewOrg(curStoryNr)
        End If
        If curStoryLine = 102 Then
            ExecHardcodedDecision_AppointDirector(curStoryNr)
        End If
        If curStoryLine = 103 Then
            ExecHardcodedDecision_ChangeTaskPriorities(curStoryNr)
        End If
        If curStoryLine = 104 Then
            ExecHardcodedDecision_SetResearchObjective(curStoryNr)
        End If
        If curStoryLine = 105 Then
            ExecHardcodedDecision_SetOobObjective(curStoryNr)
        End If
        If curStoryLine = 106 Then
            ExecHardcodedDecision_SetModelObjective(curStoryNr)
        End If
        If curStoryLine = 107 Then
            ExecHardcodedDecision_SetBudget(curStoryNr)
        End If

        If curStoryLine = 501 Then
            ExecHardcodedDecision_BasicStory(curStoryNr, False)
        End If

        If curStoryLine = 601 Then
            ExecHardcodedDecision_AppointCommander(curStoryNr)
        End If
        If curStoryLine = 602 Then
            ExecHardcodedDecision_AppointGov(curStoryNr)
        End If
        If curStoryLine = 603 Then
            ExecHardcodedDecision_SetBudgetCouncil(curStoryNr)
        End If
        If curStoryLine = 604 Then
            ExecHardcodedDecision_ZoneOrders(curStoryNr)
        End If
        If curStoryLine = 605 Then
            ExecHardcodedDecision_AppointAdvisor(curStoryNr)
        End If
        If curStoryLine = 606 Then
            ExecHardcodedDecision_MergeZone(curStoryNr)
        End If
        If curStoryLine = 701 Then
            ExecHardcodedDecision_SetModelEval(curStoryNr)
        End If
        If curStoryLine = 702 Then
            ExecHardcodedDecision_SetSalaries(curStoryNr)
        End If
        If curStoryLine = 801 Then
            ExecHardcodedDecision_Demand_Make(curStoryNr, False)
        End If
        If curStoryLine = 831 Then
            ExecHardcodedDecision_Faction_Job(curStoryNr, False)
        End If
        If curStoryLine = 910 Then
            ExecHardcodedDecision_Speech_Make(curStoryNr, False)
        End If
        If curStoryLine = 916 Then
            ExecHardcodedDecision_SetCreateCustomOOB(curStoryNr)
        End If
        If curStoryLine = 917 Then
            ExecHardcodedDecision_TradeContractMaritime(curStoryNr)
        End If
        If curStoryLine = 918 Then
            ExecHardcodedDecision_TradeContractMaritime(curStoryNr)
        End If
        If curStoryLine = 919 Then
            ExecHardcodedDecision_TradeContractMaritime(curStoryNr)
        End If
        If curStoryLine = 920 Then
            ExecHardcodedDecision_MTH_Auction(curStoryNr)
        End If
        If curStoryLine = 921 Then
            ExecHardcodedDecision_MTH_Policy(curStoryNr)
        End If
        If curStoryLine = 924 Then
            ExecHardcodedDecision_ZoneInv(curStoryNr)
        End If
        If curStoryLine = 925 Then
            ExecHardcodedDecision_TradeContractMaritime(curStoryNr)
        End If

        If curStoryLine = 931 Then
            ExecHardcodedDecision_SetDiscoveryFocus(curStoryNr)
        End If
        If curStoryLine = 932 Then
            ExecHardcodedDecision_SetExtendMine(curStoryNr)
        End If
        If curStoryLine = 933 Then
            ExecHardcodedDecision_LawVote(curStoryNr)
        End If

    End Sub
    Public Function CheckHardcoded_PowerPointsInZone(zoneId As Integer, regimeId As Integer, mode As Integer, Optional onlyOHQunr As Integer = -1) As Integer
        'mode  1 =only in hex of capital
        Dim i As Integer
        Dim j As Integer
        Dim n As Integer
        Dim count As Integer
        Dim stringlistId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))
        Dim tempX As Integer = -1
        Dim tempY As Integer = -1
        ' In mode 1 the scan is narrowed to the zone's capital hex, taken from column 6 of the
        ' zone row and mapped to a location.
        If mode = 1 Then
            'Get position of capital hex
            tempX = 9999
            Dim tempCapitalHexId As Integer = Val(game.Data.StringListObj(stringlistId).GetData(0, zoneId, 6))
            If tempCapitalHexId > 0 Then
                Dim tempLoc As Integer = game.HandyFunctionsObj.GetLocationByID(tempCapitalHexId)
                If tempLoc > -1 Then
                    tempX = game.Data.LocObj(tempLoc).X
                    tempY = game.Data.LocObj(tempLoc).Y
                End If
            End If
        End If


        count = 0

        Dim libvarList As Integer = game.Data.FindLibVar("Zones", "SE_Data")
        Dim hexVar As Integer
        Dim owner As Integer

        ' Hex ownership is compared with the regime index from GetRegimeByID, not with the regime
        ' id passed in.
        Dim tempRegId As Integer = game.HandyFunctionsObj.GetRegimeByID(regimeId)
        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                ' A hex counts when the regime holds it and either mode 1 is off or the hex is the
                ' capital position.
                If game.Data.MapObj(0).HexObj(i, j).Regime = tempRegId AndAlso (tempX = -1 Or (tempX = i And tempY = j)) Then
                    hexVar = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(libvarList)
                    If hexVar = zoneId Then
                        If game.Data.MapObj(0).HexObj(i, j).UnitCounter > -1 Then
                            For n = 0 To game.Data.MapObj(0).HexObj(i, j).UnitCounter
                                owner = game.Data.MapObj(0).HexObj(i, j).UnitList(n)
                                ' With onlyOHQunr at -1 every unit counts. Otherwise only that
                                ' unit itself, or units whose HQ is that unit, count.
                                If onlyOHQunr = -1 Or onlyOHQunr = owner Or game.Data.UnitObj(owner).HQ = onlyOHQunr Then
                                    ' hexVar is reused to hold this unit's power, which is added
                                    ' to the total.
                                    hexVar = game.HandyFunctionsObj.GetPower(owner, tempRegId, False, False, True, -1, False, True)
                                    count += hexVar
                                End If
                            Next n
                        End If
                    End If
                End If
            Next j
        Next i
        Return count
    End Function
    Public Function CheckHardcoded_UnitFeatsInZone(zoneId As Integer, regimeId As Integer, mode As Integer, unitFeatTypeId As Integer) As Integer
        'mode  1 =only in hex of capital
        Dim i As Integer
        Dim j As Integer
        Dim m As Integer
        Dim n As Integer
        Dim count As Integer
        Dim stringlistId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))
        Dim tempX As Integer = -1
        Dim tempY As Integer = -1
        ' Capital-hex narrowing works as in CheckHardcoded_PowerPointsInZone, including the 9999
        ' value that keeps an unresolved capital from matching the whole zone.
        If mode = 1 Then
            'Get position of capital hex
            tempX = 9999
            Dim tempCapitalHexId As Integer = Val(game.Data.StringListObj(stringlistId).GetData(0, zoneId, 6))
            If tempCapitalHexId > 0 Then
                Dim tempLoc As Integer = game.HandyFunctionsObj.GetLocationByID(tempCapitalHexId)
                If tempLoc > -1 Then
                    tempX = game.Data.LocObj(tempLoc).X
                    tempY = game.Data.LocObj(tempLoc).Y
                End If
            End If
        End If


        count = 0
        Dim libvarList As Integer = game.Data.FindLibVar("Zones", "SE_Data")
        Dim hexVar As Integer
        Dim owner As Integer
        Dim hisrecId As Integer
        Dim hisval As Integer
        Dim tempRegId As Integer = game.HandyFunctionsObj.GetRegimeByID(regimeId)
        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(i, j).Regime = tempRegId AndAlso (tempX = -1 Or (tempX = i And tempY = j)) Then
                    hexVar = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(libvarList)
                    If hexVar = zoneId Then
                        If game.Data.MapObj(0).HexObj(i, j).UnitCounter > -1 Then
                            For n = 0 To game.Data.MapObj(0).HexObj(i, j).UnitCounter
                                owner = game.Data.MapObj(0).HexObj(i, j).UnitList(n)
                                hisrecId = game.Data.UnitObj(owner).Historical
                                ' Units with no historical record (-1) add nothing. For the
                                ' others, the feat values on the record are summed.
                                If hisrecId > -1 Then
                                    hexVar = 0
                                    For m = 0 To game.Data.HistoricalUnitObj(hisrecId).HisVarCount
                                        hisval = game.Data.HistoricalUnitObj(hisrecId).HisVarType(m)
                                        ' Var types from 100 to 999999 are feats whose type is the
                                        ' var type minus 100. For example, type 105 counts for
                                        ' unitFeatTypeId 5 or for -1, which counts all feats.
                                        If hisval >= 100 And hisval <= 999999 Then
                                            hisval -= 100
                                            If hisval = unitFeatTypeId Or unitFeatTypeId = -1 Then
                                                ' Negative feat values are clamped to 0, so they
                                                ' never lower the total.
                                                hexVar += Math.Max(0, game.Data.HistoricalUnitObj(hisrecId).HisVarValue(m))
                                            End If
                                        End If
                                    Next
                                    count += hexVar
                                End If
                            Next n
                        End If
                    End If
                End If
            Next j
        Next i
        Return count
    End Function

    Public Function CheckHardcoded_CardIdCount(cardId As Integer, skillId As Integer) As Integer
        ' for each card


        Dim i As Integer
        Dim j As Integer
        Dim count As Integer
        count = 0

        Dim stringlistId As Integer
        stringlistId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 276, 0, 0))

        ' Counts the action cards held by the regime whose turn it is whose TempVar0 equals
        ' cardId. Duplicates each count.
        For i = 0 To game.Data.RegimeObj(game.Data.Turn).ActionCardCounter
            j = game.Data.RegimeObj(game.Data.Turn).ActionCard(i)
            If game.Data.ActionCardObj(j).TempVar0 = cardId Then
                count += 1
            End If
        Next

        ' A stored base value, looked up by the regime's id and cardId, acts as a floor. For
        ' example, with 2 matching cards held and a base of 3, the result is 3.
        Dim basicValue As Integer = Val(game.Data.StringListObj(stringlistId).GetData2(0, game.Data.RegimeObj(game.Data.Turn).id, 1, cardId, 2))
        If basicValue > count Then
            count = basicValue
        End If

        Return count
    End Function
    Public Function CheckHardcoded_SkillRoll_WhoMadeRoll(charId As Integer, skillId As Integer) As Integer
        ' Hardcoded SAI_6_6_7 = skill input required, otherwise this function fails
        '====================================================
        Dim customStringlistId_Skill As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        Dim customStringlistId_SkillsRoll As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 199, 0, 0))
        Dim customStringlistBloodlineList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 203, 0, 0))

        Dim tempCharId As Integer = -1

        ' Finds the character currently recorded in the skill table for this charId. A result of 0
        ' or less means no holder, and charId is returned.
        tempCharId = Val(game.Data.StringListObj(customStringlistId_Skill).GetData2(6, 6, 7, charId, 0))

        If tempCharId > 0 Then
            'Existing skill holder found
            Dim newCharSkill As Integer = CheckHardcoded_SkillRoll(charId, skillId, False, 0, False, True, False, False, False, False)
            Dim OldCharSkill As Integer = CheckHardcoded_SkillRoll(tempCharId, skillId, False, 0, False, True, False, False, False, False)
            ' Ties go to the new character. For example, 4 against 4 returns charId, and 3 against
            ' 4 returns the existing holder.
            If newCharSkill >= OldCharSkill Then
                Return charId
            Else
                Return tempCharId
            End If
        End If

        Return charId
    End Function

End Class
