' Raises a new formation for a regime from one row of the order-of-battle stats list. It finds a
' parent SHQ, either from the zone's location or from an SHQ-typed HQ in hex (x, y), and can pick
' a clearer hex nearby. It then creates one unit per TOE slot in columns 12 to 21: HQ and minDis
' slots in a first pass, the rest in a second, so that later units can be attached to the HQ just
' made. Each unit gets an ordinal name, historical variables and an off-map predefined template
' filled with troop types. Troops are then moved in one at a time, first from the parent HQ's own
' stock and then as new candidates paid for with trajectory points and training items, and the
' units are re-sorted on power after each transfer. Finally, items for the handed-out amounts are
' added to each unit, and unless freeLis is set the spent points are removed from the trajectory.
Partial Public Class EventRelatedClass


    Sub Helper_RaiseOOB(OobId As Integer, regId As Integer, zoneId As Integer, x As Integer, y As Integer, freeLis As Boolean, Optional onlyToeId As Integer = -1, Optional oobCounterId As Integer = -1, Optional differentRegimeSlot As Integer = -1, Optional clearPlacement As Boolean = False, Optional replList As SimpleList = Nothing, Optional constrList As SimpleList = Nothing, Optional peopleList As SimpleList = Nothing, Optional shqPercentage As Integer = 100, Optional highestQualityLevel As Integer = 5, Optional hisvar90 As Integer = 0)
        Dim ctr As Integer
        Dim ctr2 As Integer
        Dim ctr3 As Integer
        Dim ctr4 As Integer
        Dim j As Integer
        Dim k As Integer
        Dim f As Integer
        Dim g As Integer
        Dim tempList As SimpleList
        Dim tempLis2 As SimpleList
        Dim testCoor As Coordinate

        Dim tempInt As Integer
        Dim tempInt2 As Integer
        Dim tempInt3 As Integer
        Dim minDis As Integer
        Dim listR As Integer
        Dim formId As Integer
        Dim burnPts As Integer
        Dim parentHQ As Integer
        Dim tempUnit As Integer
        Dim tempCounter As Integer
        Dim tempCounter2 As Integer
        Dim regimeDesignation As String
        Dim newPeopleId As Integer
        Dim oobCounter As Integer = 0
        Dim validHisList As SimpleList = Nothing
        Dim validCandList As SimpleList()
        Dim singleSFtypeListt As SimpleList()
        Dim priorityLevel As Integer
        Dim prDone As Boolean
        Dim sfId As Integer
        Dim reinfTypeId As Integer
        Dim completeBurnPoints As Integer = 0
        Dim tLis As ItemList
        Dim tPot As Integer
        Dim atype As Integer
        Dim btype As Integer
        Dim toeId As Integer
        Dim newUnit As Integer
        Dim newHis As Integer
        Dim newPreDef As Integer
        Dim story As Integer
        Dim shqUnit As Integer
        Dim shqHis As Integer
        Dim shqPreDef As Integer
        Dim peopleId As Integer
        Dim potNum As Integer
        Dim slotVariableReq As Integer
        Dim tempListForTraining As SimpleList
        Dim trainingOk As Boolean
        Dim burnPhase As Integer
        Dim hqMeleeWpn As Integer
        Dim sOMeleeWpn As Integer
        Dim stringlistOOB As Integer
        Dim stringlistSOEs As Integer
        Dim stringlistSOEsCounter As Integer
        Dim stringlistTOLunitData As Integer
        Dim stringlistPeopleBasic As Integer
        Dim stringlistSFSizes As Integer
        Dim stringlistTOEdata As Integer
        Dim stringlistOOBTOE As Integer
        Dim stringlistOOBdata As Integer
        Dim stringlistOOBStats As Integer
        Dim stringlistOOBinfo As Integer
        Dim stringlistTOEsSize As Integer
        Dim stringlistSFNames As Integer
        Dim stringlistOOBCounter As Integer
        Dim stringlistCapCost As Integer
        Dim listSEs As Integer
        ' Every created unit belongs to the regime whose turn it is, unless differentRegimeSlot
        ' names another slot. The lookups by ID (costs, markers, counters, AI flag) still use
        ' regId.
        Dim targetRegime As Integer = game.Data.Turn
        If differentRegimeSlot > -1 Then targetRegime = differentRegimeSlot
        ' All string lists are resolved from their SE_Data library IDs to list indexes once,
        ' before any unit is created.
        stringlistOOB = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))
        stringlistTOLunitData = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 160, 0, 0))
        stringlistPeopleBasic = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 148, 0, 0))
        stringlistSFSizes = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 144, 0, 0))
        stringlistSFNames = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 149, 0, 0))
        stringlistSOEs = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 166, 0, 0))
        stringlistTOEdata = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 225, 0, 0))
        stringlistOOBdata = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 228, 0, 0))
        stringlistOOBStats = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 236, 0, 0))
        stringlistOOBinfo = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 238, 0, 0))
        stringlistOOBTOE = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 237, 0, 0))
        stringlistOOBCounter = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 239, 0, 0))
        stringlistSOEsCounter = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 240, 0, 0))
        stringlistTOEsSize = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0))
        stringlistCapCost = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 388, 0, 0))
        ' Both are looked up for regId in the capability cost list. A value above zero adds 15 and
        ' 10 to the story argument of every troop created below, and law 202 adds 10 more, so the
        ' story argument is at most 35.
        hqMeleeWpn = Val(game.Data.StringListObj(stringlistCapCost).FindRow2(1, 566, 0, regId))
        sOMeleeWpn = Val(game.Data.StringListObj(stringlistCapCost).FindRow2(1, 572, 0, regId))
        Dim hasMedicAbs As Integer = 0
        If game.EventRelatedObj.Helper_HasLaw(202, regId) = True Then
            hasMedicAbs = 1
        End If
        ' Column 2 of regId's row is the marker value passed to every Helper_GetPeople call in
        ' this method.
        Dim listHexMarkers As Integer = Val(game.Data.StringListObj(stringlistTOEsSize).GetData(0, regId, 2))
        ' Column 6 of the zone's row holds the location ID whose HQ normally becomes the parent of
        ' the whole formation.
        Dim zoneListIdR As Integer = Val(game.Data.StringListObj(stringlistOOB).GetData(0, zoneId, 6))
        Dim zoneListIdSNO As Integer = Val(game.Data.StringListObj(stringlistOOB).GetData(0, zoneId, 8))
        Dim locListR As Integer = game.HandyFunctionsObj.GetLocationByID(zoneListIdR)
        parentHQ = -1

        ' Without a valid location, the parent must be an HQ standing in hex (x, y) whose
        ' historical unit has SHQ type. If several qualify, the last one in the hex's unit list
        ' wins; if none does, the method ends before creating anything.
        If zoneListIdR < 1 Or locListR < 0 Then
            tempUnit = -1
            For tempCounter = 0 To game.data.mapobj(0).hexobj(x, y).unitcounter
                tempCounter2 = game.Data.MapObj(0).HexObj(x, y).UnitList(tempCounter)
                If game.Data.UnitObj(tempCounter2).Historical > -1 And game.Data.UnitObj(tempCounter2).IsHQ = True Then
                    If game.Data.HistoricalUnitObj(game.Data.UnitObj(tempCounter2).Historical).Type = tHistUnitType.SHQ Then
                        tempUnit = tempCounter2
                    End If
                End If
            Next
            If tempUnit > -1 Then
                parentHQ = tempUnit
            Else
                Exit Sub
            End If
        Else
            parentHQ = game.Data.LocObj(locListR).HQ
        End If

        ' A location whose HQ field is -1 also ends the method here, so every later step can rely
        ' on parentHQ being a real unit index.
        If parentHQ = -1 Then Exit Sub

        ' The lowest point value along the trajectory from (x, y) to the parent HQ is the budget
        ' for this call. Each candidate troop costs its type's Weight2, and a negative result is
        ' treated as zero.
        burnPts = game.ProcessingObj.LIS_GetLowestPointsOnTrajectory(x, y, game.Data.UnitObj(parentHQ).X, game.Data.UnitObj(parentHQ).Y, True, 0, 1)

        If burnPts < 0 Then burnPts = 0

        ' Gets one entry per created unit: Id is the unit, Weight its toeType, and Data1 the stats
        ' column (12 to 21) it came from. The distribution loop uses Data1 to find that slot's
        ' lists.
        Dim burnSHQsList As New SimpleList

        ' Column 2 is the formation size code that picks the name suffix, column 4 the minDis flag
        ' that decides the creation pass, and column 1 the designation used as name prefix.
        listR = game.Data.StringListObj(stringlistOOBStats).FindRow(0, OobId)
        formId = Val(game.Data.StringListObj(stringlistOOBStats).Data(listR, 2))
        minDis = Val(game.Data.StringListObj(stringlistOOBStats).Data(listR, 4))
        regimeDesignation = game.Data.StringListObj(stringlistOOBStats).Data(listR, 1)

        ' Sized 31 so they can be indexed directly by stats column numbers 12 to 21. Indexes that
        ' are never filled stay Nothing, and the clone and subtraction loops at the end skip them.
        validCandList = New SimpleList(30) {}
        singleSFtypeListt = New SimpleList(30) {}
        Dim copyPeople As Integer = -1
        newPeopleId = -1
        Dim mPo As Boolean
        Dim sPo As Boolean
        Dim co As Boolean
        Dim oca As Boolean
        ' Maps highestQualityLevel to the four flags passed to the SF type selectors: 2 enables
        ' only mPo, 3 adds sPo, and 4 adds co. Any other value, including the default 5, enables
        ' all four.
        If highestQualityLevel = 2 Then
            mPo = True
            sPo = False
            co = False
            oca = False
        ElseIf highestQualityLevel = 3 Then
            mPo = True
            sPo = True
            co = False
            oca = False
        ElseIf highestQualityLevel = 4 Then
            mPo = True
            sPo = True
            co = True
            oca = False
        Else
            mPo = True
            sPo = True
            co = True
            oca = True
        End If

        ' Index of the hex library variable holding each hex's zone, compared with zoneId in the
        ' placement scan.
        listSEs = game.Data.FindLibVar("Zones", "SE_Data")

        Dim tempList2 As New SimpleList
        Dim ctr5 As Integer = x
        Dim ctr6 As Integer = y
        Dim placeCounter As Integer = 0
        ' With clearPlacement, each target-regime hex in the same zone with MoveCost(2) of at most
        ' 50 is scored, excluding (x, y) and its direct neighbours through k > 1. The first entry
        ' after the reverse sort becomes the placement centre (ctr5, ctr6); if no hex qualifies,
        ' the centre stays at (x, y).
        If clearPlacement = True Then
            For f = 0 To game.Data.MapObj(0).MapWidth
                For g = 0 To game.Data.MapObj(0).MapHeight
                    If game.Data.MapObj(0).HexObj(f, g).Regime = targetRegime Then
                        j = game.Data.MapObj(0).HexObj(f, g).GetHexLibVarValue(listSEs)
                        If game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(f, g).LandscapeType).MoveCost(2) <= 50 AndAlso j = zoneId Then
                            k = game.HandyFunctionsObj.Distance(x, y, 0, f, g, 0, 9)
                            tempInt = 0
                            If k > 1 Then
                                ' Each off-map neighbour adds 200, and each own-regime neighbour
                                ' adds 3000 if empty or 100 if occupied. Then 1000 per hex of
                                ' distance is subtracted and 0 to 49 of noise added. Example:
                                ' distance 3 with four empty and two occupied neighbours gives
                                ' 12000 + 200 - 3000 = 9200; distance 2 with two empty neighbours
                                ' gives 6000 - 2000 = 4000.
                                For ctr = 1 To 6
                                    testCoor = game.HandyFunctionsObj.HexNeighbour(f, g, 0, ctr)
                                    If testCoor.onmap = False Then
                                        tempInt += 200
                                    ElseIf game.Data.MapObj(0).HexObj(testCoor.x, testCoor.y).Regime = targetRegime Then
                                        If game.Data.MapObj(0).HexObj(testCoor.x, testCoor.y).UnitCounter = -1 Then tempInt += 3000 Else tempInt += 100
                                    End If
                                Next
                                tempInt -= k * 1000
                                tempInt += DrawMod.RandyNumber.Next(0, 50)
                                ' The key f * 1000 + g is only an identifier; Data1 and Data2
                                ' carry the coordinates that are read back.
                                tempList2.Add(f * 1000 + g, tempInt, f, g, 0, 0, 0, True, False)
                            End If
                        End If
                    End If
                Next
            Next
            tempList2.ReverseSortHighSpeed(False)
            If tempList2.Counter > -1 Then
                ctr5 = tempList2.Data1(0)
                ctr6 = tempList2.Data2(0)
            End If
        End If

        ' Collects the SF types and amounts that earlier slots have already claimed from the
        ' parent HQ. It is passed to every later slot's request.
        Dim usedShqTypes As New SimpleList

        ' Pass 1 creates HQ slots (toeType 1), or every slot when minDis is 1. Pass 2 creates
        ' slots with toeType below 1 when minDis is below 1. Running the HQ first sets copyPeople,
        ' so pass-2 units can take it as their HQ.
        For burnPhase = 1 To 2

            ' When both a single TOE and a counter are given, oobCounter restarts at that counter
            ' in each pass.
            If oobCounterId > -1 And onlyToeId > -1 Then oobCounter = oobCounterId

            ' Column 27 is the key of the formation counter in the SOEs counter list. The counter
            ' itself is column 2 of the row matching this key and regId.
            Dim listOOBstats As Integer = Val(game.Data.StringListObj(stringlistOOBStats).Data(listR, 27))
            For ctr = 12 To 21
                toeId = Val(game.Data.StringListObj(stringlistOOBStats).Data(listR, ctr))
                Dim toeType As Integer = Val(game.Data.StringListObj(stringlistOOBTOE).GetData(0, toeId, 2))
                Dim hqName As String = game.Data.StringListObj(stringlistOOBTOE).GetData(0, toeId, 1)
                Dim duAbbrev As String = game.Data.StringListObj(stringlistOOBTOE).GetData(0, toeId, 5)
                If onlyToeId = -1 Or (onlyToeId = toeId) Then
                    ' toeId 0 marks an empty slot. onlyToeId, when set, limits creation to slots
                    ' holding that TOE.
                    If toeId > 0 And ((burnPhase = 1 And (toeType = 1 Or minDis = 1)) Or (burnPhase = 2 And (toeType < 1 And minDis < 1))) Then

                        tempCounter = 0
                        Dim capSuf As String = ""
                        Dim preString As String = ""
                        Dim nameShort As String = ""
                        Dim useRoman As Boolean = False
                        ' HQ and minDis units are named after the regime designation. For formId 2
                        ' to 4 they also get the TOE abbreviation as a suffix on the counter
                        ' string. Their number is oobCounterId when given, otherwise the stored
                        ' formation counter plus one.
                        If toeType = 1 Or minDis = 1 Then
                            preString = regimeDesignation
                            If minDis = 1 Then
                                capSuf = ""
                            ElseIf formId = 2 Then '2=corps
                                capSuf = duAbbrev
                                useRoman = False
                            ElseIf formId = 3 Then '3=army
                                capSuf = duAbbrev
                                useRoman = False
                            ElseIf formId = 4 Then '4=army group
                                capSuf = duAbbrev
                                useRoman = False
                            End If
                            If oobCounterId > -1 Then
                                tempCounter = oobCounterId
                            Else
                                tempCounter = Val(game.Data.StringListObj(stringlistSOEsCounter).GetData2(0, listOOBstats, 1, regId, 2))
                                tempCounter += 1
                            End If
                            oobCounter = tempCounter
                            ' The stored counter is only written when the new number is larger, so
                            ' an explicit oobCounterId below it leaves it as it was.
                            tempInt3 = Val(game.Data.StringListObj(stringlistSOEsCounter).GetData2(0, listOOBstats, 1, regId, 2))
                            If tempCounter > tempInt3 Then game.Data.StringListObj(stringlistSOEsCounter).SetData2(0, listOOBstats, 1, regId, 2, tempCounter, True)
                        Else
                            ' Other units are named after their TOE and numbered by a separate
                            ' counter per TOE and regime, which is incremented and saved for every
                            ' such unit.
                            preString = hqName
                            tempCounter = Val(game.Data.StringListObj(stringlistOOBCounter).GetData2(0, toeId, 1, regId, 2))
                            tempCounter += 1
                            game.Data.StringListObj(stringlistOOBCounter).SetData2(0, toeId, 1, regId, 2, tempCounter, True)
                            capSuf = ""
                        End If
                        nameShort = Trim(Str(tempCounter))
                        ' The suffix is chosen from the last one and two digits. Example: 22 gives
                        ' (22 + 10) Mod 10 = 2 and (22 + 100) Mod 100 = 22, not 12, so "22nd". For
                        ' 12 the second test fails, giving "12th"; 113 gives "113th".
                        If (tempCounter + 10) Mod 10 = 1 And (tempCounter + 100) Mod 100 <> 11 Then
                            nameShort = nameShort & "st"
                        ElseIf (tempCounter + 10) Mod 10 = 2 And (tempCounter + 100) Mod 100 <> 12 Then
                            nameShort = nameShort & "nd"
                        ElseIf (tempCounter + 10) Mod 10 = 3 And (tempCounter + 100) Mod 100 <> 13 Then
                            nameShort = nameShort & "rd"
                        Else
                            nameShort = nameShort & "th"
                        End If
                        If useRoman = True Then nameShort = game.HandyFunctionsObj.GetRomanNumerical(tempCounter)
                        nameShort = nameShort & " " & preString
                        ' With clearPlacement, HQs go on the centre and the other units rotate
                        ' through its neighbours in directions 1 to 6, with the seventh wrapping
                        ' back to 1. A neighbour that is off the map, of another regime, or has
                        ' MoveCost(2) above 50 puts that unit on the centre instead. Without
                        ' clearPlacement every unit is placed on (x, y).
                        If clearPlacement = True Then
                            If toeType > 0 Then
                                game.Data.AddUnit(ctr5, ctr6, 0)
                            Else
                                placeCounter += 1
                                If placeCounter > 6 Then placeCounter = 1
                                testCoor = game.HandyFunctionsObj.HexNeighbour(ctr5, ctr6, 0, placeCounter)
                                If testCoor.onmap = True Then
                                    If game.Data.MapObj(0).HexObj(testCoor.x, testCoor.y).Regime = targetRegime And game.Data.LandscapeTypeObj(game.Data.MapObj(0).HexObj(testCoor.x, testCoor.y).LandscapeType).MoveCost(2) <= 50 Then
                                        game.Data.AddUnit(testCoor.x, testCoor.y, 0)
                                    Else
                                        game.Data.AddUnit(ctr5, ctr6, 0)
                                    End If
                                Else
                                    game.Data.AddUnit(ctr5, ctr6, 0)
                                End If
                            End If
                        Else
                            game.Data.AddUnit(x, y, 0)
                        End If

                        ' The indexes of the new unit and its historical unit are read back from
                        ' the counters right after each add.
                        newUnit = game.Data.UnitCounter
                        game.Data.AddHistoricalUnit()
                        newHis = game.Data.HistoricalUnitCounter
                        game.Data.UnitObj(newUnit).Historical = newHis
                        ' The historical unit's own person is a green one from the marker value,
                        ' drawn without an SF type.
                        newPeopleId = Helper_GetPeople(listHexMarkers, PeopleType.Green, False, -1)
                        game.Data.HistoricalUnitObj(newHis).People = newPeopleId
                        If toeType = 1 Then game.Data.UnitObj(newUnit).IsHQ = True
                        atype = Val(game.Data.StringListObj(stringlistOOBTOE).GetData(0, toeId, 3))
                        btype = Val(game.Data.StringListObj(stringlistOOBTOE).GetData(0, toeId, 4))
                        ' Columns 3 and 4 of the TOE row set the counter graphic and, for non-HQ
                        ' units only, the small designation when btype is 2, 3 or 4. Other values
                        ' leave the defaults.
                        If btype > 0 And toeType < 1 Then
                            If btype = 2 Then game.Data.HistoricalUnitObj(newHis).DesignationSmall(0) = 41
                            If btype = 3 Then game.Data.HistoricalUnitObj(newHis).DesignationSmall(0) = 42
                            If btype = 4 Then game.Data.HistoricalUnitObj(newHis).DesignationSmall(0) = 43
                        End If
                        If atype > 0 Then game.Data.HistoricalUnitObj(newHis).SmallGfx = atype
                        If toeType = 1 Then game.Data.HistoricalUnitObj(newHis).Type = tHistUnitType.OHQ Else game.Data.HistoricalUnitObj(newHis).Type = 1
                        game.Data.UnitObj(newUnit).Name = nameShort
                        game.Data.UnitObj(newUnit).Regime = targetRegime
                        ' HQ and minDis units report to the parent HQ and are remembered in
                        ' copyPeople. Pass-2 units with toeType 0 then report to the last of them,
                        ' or to -1 if none was created in this call.
                        If toeType = 1 Or minDis = 1 Then
                            game.Data.UnitObj(newUnit).HQ = parentHQ
                            copyPeople = newUnit
                        End If
                        If toeType = 0 And minDis = 0 Then game.Data.UnitObj(newUnit).HQ = copyPeople
                        game.Data.HistoricalUnitObj(newHis).Counter = 0
                        If useRoman = True Then
                            game.Data.HistoricalUnitObj(newHis).CounterString = game.HandyFunctionsObj.GetRomanNumerical(tempCounter)
                        Else
                            game.Data.HistoricalUnitObj(newHis).CounterString = tempCounter.ToString() & capSuf
                        End If
                        game.Data.HistoricalUnitObj(newHis).Name = nameShort
                        game.Data.HistoricalUnitObj(newHis).TempRegime = targetRegime
                        game.Data.HistoricalUnitObj(newHis).SetHisVarValue(1, OobId)
                        If hisvar90 > 0 Then game.Data.HistoricalUnitObj(newHis).SetHisVarValue(90, hisvar90)
                        game.Data.HistoricalUnitObj(newHis).SetHisVarValue(2, toeId)
                        ' oobCounter is only updated in the HQ/minDis naming branch. Pass-2 units
                        ' therefore store in variable 3 the number of the last pass-1 unit of this
                        ' call, or oobCounterId when that restart applies.
                        game.Data.HistoricalUnitObj(newHis).SetHisVarValue(3, oobCounter)
                        game.Data.HistoricalUnitObj(newHis).SetHisVarValue(51, zoneId)
                        game.Data.HistoricalUnitObj(newHis).SetHisVarValue(71, 50)
                        game.Data.HistoricalUnitObj(newHis).SetHisVarValue(72, 10)
                        ' An off-map unit at (-1, -1) acts as the predefined template. Its PreDef
                        ' number is linked through the historical unit's SubParts(0) below.
                        game.Data.AddUnit(-1, -1, 0)
                        newPreDef = game.Data.UnitCounter
                        game.Data.UnitObj(newPreDef).PreDef = game.HandyFunctionsObj.GetNextPreDefNr()
                        game.Data.UnitObj(newPreDef).Regime = targetRegime
                        tempList = Helper_GetReinfListForToe(toeId)

                        Dim rId As Integer = game.HandyFunctionsObj.GetRegimeByID(regId)
                        ' For AI regimes with OobId from 1500 to 1599, template types are first
                        ' chosen with mPo, sPo and co off and only oca as given. The full flags
                        ' are used only if that returns no type. All other cases use the full
                        ' flags directly.
                        If OobId >= 1500 And OobId <= 1599 And game.data.regimeobj(rId).AI = True Then
                            'special treatment for ai player
                            tempLis2 = Helper_GetSFtypes_ForReinfList(tempList, False, False, False, oca, regId, False, True, Nothing, False)
                            If tempLis2.Counter = -1 Then
                                tempLis2 = Helper_GetSFtypes_ForReinfList(tempList, mPo, sPo, co, oca, regId, False, True, Nothing, False)
                            End If
                        Else
                            tempLis2 = Helper_GetSFtypes_ForReinfList(tempList, mPo, sPo, co, oca, regId, False, True, Nothing, False)
                        End If

                        ' Each chosen type is added to the template with its list weight as the
                        ' quantity, a fresh green person, and the story value from the melee and
                        ' medic checks.
                        For ctr3 = 0 To tempLis2.Counter
                            newPeopleId = Helper_GetPeople(listHexMarkers, PeopleType.Green, True, tempLis2.Id(ctr3))
                            story = 0
                            If hqMeleeWpn > 0 Then story += 15
                            If sOMeleeWpn > 0 Then story += 10
                            If hasMedicAbs > 0 Then story += 10
                            game.HandyFunctionsObj.AddTroops3(newPreDef, tempLis2.Id(ctr3), newPeopleId, tempLis2.Weight(ctr3), story, 0, 0, 0, -1, 0, 0, 0, -1, 0, 100)
                        Next

                        game.Data.HistoricalUnitObj(newHis).SubParts(0) = game.Data.UnitObj(newPreDef).PreDef

                        burnSHQsList.Add(newUnit, toeType, ctr, 0, 0, 0, 0, True, False)
                        If toeType = 1 And newUnit > -1 Then
                            game.Data.UnitObj(newUnit).Red = DrawMod.RandyNumber.Next(50, 255)
                            game.Data.UnitObj(newUnit).Green = DrawMod.RandyNumber.Next(50, 255)
                            game.Data.UnitObj(newUnit).Blue = DrawMod.RandyNumber.Next(50, 255)
                        End If

                        ' A fresh reinforcement list is fetched and then reduced by what the
                        ' parent HQ will supply. The candidate list chosen afterwards therefore
                        ' covers only the remainder.
                        tempList = Helper_GetReinfListForToe(toeId)


                        ' Types the parent HQ can give this slot. The distribution loop reads the
                        ' type from Id, the count from Weight, and a person from Data2, and passes
                        ' Data3 to Data5 on with each troop. replList, peopleList and
                        ' shqPercentage are passed straight through.
                        singleSFtypeListt(ctr) = Helper_GetSHQSFTypeListtForReinfList(tempList, parentHQ, mPo, sPo, co, oca, replList, peopleList, shqPercentage, usedShqTypes)

                        ' Each supplied type is subtracted from the requirement under its
                        ' reinforcement type's id. It is also added, with its Data2, to
                        ' usedShqTypes, so slots processed later see the claim.
                        For ctr4 = 0 To singleSFtypeListt(ctr).Counter
                            sfId = singleSFtypeListt(ctr).Id(ctr4)
                            reinfTypeId = game.Data.SFTypeObj(sfId).ReinforcementType
                            tempInt2 = game.Data.ReinfId(reinfTypeId)
                            tempList.RemoveWeight(tempInt2, singleSFtypeListt(ctr).Weight(ctr4), 0, 0, 0, 0, 0, True, False, True)
                            usedShqTypes.AddWeight(singleSFtypeListt(ctr).Id(ctr4), singleSFtypeListt(ctr).Weight(ctr4), singleSFtypeListt(ctr).Data2(ctr4), 0, 0, 0, 0, True, True, False)
                        Next

                        ' Candidate new troop types for the remaining requirement come from
                        ' constrList when one is given. Otherwise the same AI fallback as for the
                        ' template applies, and otherwise the full flags are used.
                        If Not IsNothing(constrList) Then
                            'load custom list
                            validCandList(ctr) = Helper_GetSFtypes_ForReinfList(tempList, mPo, sPo, co, oca, regId, False, False, constrList, False)
                        ElseIf OobId >= 1500 And OobId <= 1599 And game.data.regimeobj(rId).AI = True Then
                            'special treatment for ai player
                            validCandList(ctr) = Helper_GetSFtypes_ForReinfList(tempList, False, False, False, oca, regId, False, True, constrList, False)
                            If validCandList(ctr).Counter = -1 Then
                                validCandList(ctr) = Helper_GetSFtypes_ForReinfList(tempList, mPo, sPo, co, oca, regId, False, True, constrList, False)
                            End If
                        Else
                            validCandList(ctr) = Helper_GetSFtypes_ForReinfList(tempList, mPo, sPo, co, oca, regId, False, True, constrList, False)
                        End If

                        ' With onlyToeId set, each pass stops after the first matching slot.
                        If onlyToeId > -1 Then Exit For
                    End If
                End If
            Next
        Next

        ' ReverseSort sets the order for the first round. From then on the units are reordered by
        ' power after each round that moved a troop.
        burnSHQsList.ReverseSort()

        prDone = True
        priorityLevel = 1

        ' Copies are taken before distribution. The loop decrements the originals' weights, so
        ' removing the leftover originals from the copies at the end leaves, in each copy, what
        ' was handed out.
        Dim processedCandList(30) As SimpleList
        Dim processedHisList(30) As SimpleList
        For ctr2 = 0 To 30
            If Not IsNothing(singleSFtypeListt(ctr2)) Then processedHisList(ctr2) = singleSFtypeListt(ctr2).Clone
            If Not IsNothing(validCandList(ctr2)) Then processedCandList(ctr2) = validCandList(ctr2).Clone

        Next

        ' hisCounter sums the item-9 training cost of qualifying candidates, and
        ' poolToSendToPriorities counts random refund hits. Both are settled once priority 2 runs
        ' dry.
        Dim hisCounter As Integer = 0
        Dim poolToSendToPriorities As Integer = 0
        ' Each round hands out at most one troop: the first unit in list order with an affordable
        ' type whose count is still positive gets it, and GoTo exitLoop2 leaves both loops.
        ' Priority 1 (parent-HQ troops) repeats until a round gives nothing. Priority 2 (new
        ' candidates) then runs the same way, and its first empty round ends the loop.
        While prDone = True
            prDone = False
            For ctr2 = 0 To burnSHQsList.Counter
                shqUnit = burnSHQsList.Id(ctr2)
                shqHis = game.Data.UnitObj(shqUnit).Historical
                shqPreDef = game.HandyFunctionsObj.GetPreDef(game.Data.UnitObj(shqUnit).PreDef)
                ' Data1 holds the stats column, not a TOE id, and indexes the per-slot list
                ' arrays.
                toeId = burnSHQsList.Data1(ctr2)
                If priorityLevel = 1 Then validHisList = singleSFtypeListt(toeId)
                If priorityLevel = 2 Then validHisList = validCandList(toeId)
                For ctr = 0 To validHisList.Counter
                    peopleId = validHisList.Id(ctr)
                    potNum = validHisList.Weight(ctr)
                    ' peopleId holds an SF type id here. On priority 1, a person already stored in
                    ' Data2 is reused; otherwise a new green person of that type is drawn.
                    If validHisList.Data2(ctr) > 0 And priorityLevel = 1 Then
                        newPeopleId = validHisList.Data2(ctr)
                    Else
                        newPeopleId = Helper_GetPeople(listHexMarkers, PeopleType.Green, True, peopleId)
                    End If
                    If potNum > 0 Then
                        ' A troop costs its type's Weight2 in points. The cost is waived when the
                        ' parent HQ stands on (x, y), and with freeLis the budget is not checked.
                        slotVariableReq = game.Data.SFTypeObj(peopleId).Weight2
                        If game.Data.UnitObj(parentHQ).X = x And game.Data.UnitObj(parentHQ).Y = y Then slotVariableReq = 0
                        If burnPts >= slotVariableReq Or freeLis = True Then
                            tempListForTraining = New SimpleList
                            ' The training bill charges item ids 9, 2, 8, 13, 14, 4 and 3, in
                            ' amounts taken from SFTypeVar 61 to 67 of the type.
                            If freeLis = False Then
                                tempListForTraining.Add(9, game.Data.SFTypeObj(peopleId).SFTypeVar(61), 0, 0, 0, 0, 0, True, False)
                                tempListForTraining.Add(2, game.Data.SFTypeObj(peopleId).SFTypeVar(62), 0, 0, 0, 0, 0, True, False)
                                tempListForTraining.Add(8, game.Data.SFTypeObj(peopleId).SFTypeVar(63), 0, 0, 0, 0, 0, True, False)
                                tempListForTraining.Add(13, game.Data.SFTypeObj(peopleId).SFTypeVar(64), 0, 0, 0, 0, 0, True, False)
                                tempListForTraining.Add(14, game.Data.SFTypeObj(peopleId).SFTypeVar(65), 0, 0, 0, 0, 0, True, False)
                                tempListForTraining.Add(4, game.Data.SFTypeObj(peopleId).SFTypeVar(66), 0, 0, 0, 0, 0, True, False)
                                tempListForTraining.Add(3, game.Data.SFTypeObj(peopleId).SFTypeVar(67), 0, 0, 0, 0, 0, True, False)
                            End If
                            ' For human regimes three more items are charged. Their ids come from
                            ' SFTypeVar at offsets 5, 2 and 0 from the itemClassSetup rule
                            ' variable, and their amounts from offsets 9, 8 and 7. AddWeight
                            ' merges them with matching ids already on the bill.
                            If game.Data.RegimeObj(game.Data.UnitObj(shqUnit).Regime).AI = False Then
                                Dim pd As Integer = CInt(game.Data.RuleVar(eRuleVar.itemClassSetup))
                                Dim tpOfficerSkill As Integer = pd + 5
                                Dim tpOfficerLvl As Integer = pd + 2
                                Dim tpSpecSkill As Integer = pd + 0
                                Dim tpSpecLvl As Integer = pd + 9
                                Dim tpOfficerDegree As Integer = pd + 8
                                Dim tpSpecDegree As Integer = pd + 7
                                If tpSpecLvl > 0 Then tempListForTraining.AddWeight(game.Data.SFTypeObj(peopleId).SFTypeVar(tpOfficerSkill), game.Data.SFTypeObj(peopleId).SFTypeVar(tpSpecLvl), 0, 0, 0, 0, 0, True, False, False)
                                If tpOfficerDegree > 0 Then tempListForTraining.AddWeight(game.Data.SFTypeObj(peopleId).SFTypeVar(tpOfficerLvl), game.Data.SFTypeObj(peopleId).SFTypeVar(tpOfficerDegree), 0, 0, 0, 0, 0, True, False, False)
                                If tpSpecDegree > 0 Then tempListForTraining.AddWeight(game.Data.SFTypeObj(peopleId).SFTypeVar(tpSpecSkill), game.Data.SFTypeObj(peopleId).SFTypeVar(tpSpecDegree), 0, 0, 0, 0, 0, True, False, False)
                            End If
                            trainingOk = True
                            ' Only priority 2 checks the bill: the parent HQ must hold each item
                            ' in at least the billed amount, unless differentRegimeSlot is set.
                            ' Priority 1 needs no item check because the troop comes out of the
                            ' parent HQ itself.
                            If priorityLevel = 2 And freeLis = False Then
                                For ctr4 = 0 To tempListForTraining.Counter
                                    If game.Data.UnitObj(parentHQ).items.list.FindWeight(tempListForTraining.Id(ctr4), -1, -1, -1, -1, -1) < tempListForTraining.Weight(ctr4) AndAlso differentRegimeSlot = -1 Then
                                        trainingOk = False
                                    End If
                                Next
                            End If
                            If trainingOk = True Then
                                ' Spent points are totalled in completeBurnPoints, which is
                                ' removed from the trajectory after all transfers when freeLis is
                                ' false.
                                If freeLis = False Then
                                    burnPts -= slotVariableReq
                                    completeBurnPoints += slotVariableReq
                                End If
                                ' Priority 1 moves one troop of this type and person from the
                                ' parent HQ, carrying Data3, half of Data4 and Data5; CInt rounds
                                ' to even, so a Data4 of 5 becomes 2. Priority 2 creates a new
                                ' troop with the story value and fixed values of 50.
                                If priorityLevel = 1 Then
                                    game.HandyFunctionsObj.RemoveTroops(parentHQ, peopleId, newPeopleId, 1, -1)
                                    game.HandyFunctionsObj.AddTroops3(shqUnit, peopleId, newPeopleId, 1, validHisList.Data3(ctr), CInt(validHisList.Data4(ctr) / 2), 0, validHisList.Data5(ctr), -1, 0, 0, 0, -1, 0, 100)
                                Else
                                    story = 0
                                    If hqMeleeWpn > 0 Then story += 15
                                    If sOMeleeWpn > 0 Then story += 10
                                    If hasMedicAbs > 0 Then story += 10
                                    game.HandyFunctionsObj.AddTroops3(shqUnit, peopleId, newPeopleId, 1, story, 50, 0, 50, -1, 0, 0, 0, -1, 0, 100)
                                End If
                                ' For own-regime, charged candidates, the bill is taken from the
                                ' parent HQ's items. A type with SFTypeVar(68) above 1 and an
                                ' item-9 cost above 0 adds that cost to hisCounter. A roll from 1
                                ' to SFTypeVar(68) above 1 adds one to the pool; for a value of 4
                                ' that is a 3-in-4 chance.
                                If differentRegimeSlot = -1 And priorityLevel = 2 And freeLis = False Then
                                    game.Data.UnitObj(parentHQ).items.list.RemoveWeight(tempListForTraining)
                                    If game.Data.SFTypeObj(peopleId).SFTypeVar(68) > 1 And game.Data.SFTypeObj(peopleId).SFTypeVar(61) > 0 Then
                                        hisCounter += game.Data.SFTypeObj(peopleId).SFTypeVar(61)
                                        If DrawMod.RandyNumber.Next(1, game.Data.SFTypeObj(peopleId).SFTypeVar(68) + 1) > 1 Then poolToSendToPriorities += 1
                                    End If
                                End If
                                ' validHisList refers to the slot's own list, so this decrement is
                                ' what the final subtraction and later rounds see.
                                validHisList.Weight(ctr) -= 1
                                prDone = True
                                GoTo exitLoop2
                            End If
                        End If
                    End If
                Next
            Next
exitLoop2:

            ' When priority 2 ends for an own-regime, charged raise, the parent HQ gets back item
            ' 9 equal to the pool, capped at hisCounter - 1. Example: hisCounter 5 and pool 7
            ' return 4; hisCounter 1 returns nothing.
            If prDone = False Then
                If differentRegimeSlot = -1 And priorityLevel = 2 And freeLis = False Then
                    If hisCounter > 0 And poolToSendToPriorities > 0 Then
                        If poolToSendToPriorities >= hisCounter Then poolToSendToPriorities = hisCounter - 1
                        If poolToSendToPriorities > 0 Then
                            game.Data.UnitObj(parentHQ).items.list.AddWeight(9, poolToSendToPriorities, 0, 0, 0, 0, 0, True, False, False)
                        End If
                    End If
                End If
            End If
            If prDone = False And priorityLevel = 1 Then
                priorityLevel = 2
                prDone = True
            End If

            ' After a transfer, and when switching to priority 2, each unit's absolute power is
            ' stored in Data5 and the list is sorted on it. The next round then starts from the
            ' new order.
            If prDone = True Then
                For ctr2 = 0 To burnSHQsList.Counter
                    shqUnit = burnSHQsList.Id(ctr2)
                    burnSHQsList.Data5(ctr2) = game.HandyFunctionsObj.GetPowerPtsAbsolute(shqUnit, False, True)
                Next
                burnSHQsList.SortOnData5()
            End If

        End While

        ' Removing the leftover weights from the pre-distribution copies leaves the handed-out
        ' amounts per type.
        For ctr2 = 0 To 30
            If Not IsNothing(processedCandList(ctr2)) Then processedCandList(ctr2).RemoveWeight(validCandList(ctr2))
            If Not IsNothing(processedHisList(ctr2)) Then processedHisList(ctr2).RemoveWeight(singleSFtypeListt(ctr2))
        Next
        For ctr2 = 0 To burnSHQsList.Counter
            shqUnit = burnSHQsList.Id(ctr2)
            toeId = burnSHQsList.Data1(ctr2)
            shqHis = game.Data.UnitObj(shqUnit).Historical
            ' The candidate amounts become item requests added straight to the unit's items, with
            ' nothing taken from the parent HQ.
            tLis = Helper_MakeListForSFTypeListRequests(processedCandList(toeId))
            If tLis.list.Counter > -1 Then
                game.Data.UnitObj(shqUnit).items.list.AddWeight(tLis.list)
            End If
            ' The parent-HQ amounts are capped at what the parent HQ currently holds of each item,
            ' then added to the unit and removed from the parent. Example: a request for 5 when
            ' the parent holds 3 moves 3.
            tLis = Helper_MakeListForSFTypeListRequests(processedHisList(toeId))
            If tLis.list.Counter > -1 Then
                For ctr = 0 To tLis.list.Counter
                    tPot = game.Data.UnitObj(parentHQ).items.list.FindWeight(tLis.list.Id(ctr), -1, -1, -1, -1, -1)
                    If tPot < tLis.list.Weight(ctr) Then
                        tLis.list.Weight(ctr) = tPot
                    End If
                Next
                game.Data.UnitObj(shqUnit).items.list.AddWeight(tLis.list)
                game.Data.UnitObj(parentHQ).items.list.RemoveWeight(tLis.list)
            End If
        Next


        'remove reinforcement point from parent hq
        If Not freeLis Then game.ProcessingObj.LIS_RemovePointsFromTrajectory(x, y, completeBurnPoints, -1, 1, 1)

    End Sub


End Class
