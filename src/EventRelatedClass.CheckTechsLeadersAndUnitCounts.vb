' Script-callable checks that read tables loaded through CheckStringlistID and GetStringListByID
' from the "SE_Data" library, plus per-hex library variables such as "Zones", and reduce them to a
' single Integer. The tech and zone pickers build a weighted SimpleList and draw from it with a
' seed of GameID + Round * (Turn + 1), so repeated calls in the same round and turn on unchanged
' data return the same pick. The other checks map characters and historical units to zones and sum
' subformation quantities, feats, zone hexes, perks and mine candidates. The profile roll instead
' draws from the shared DrawMod.RandyNumber, so its outcome varies per call.
' CheckHardcoded_RandomDiscoveryTech writes REGIMEID and ROUND into the regime list before it
' evaluates logic strings, and CheckHardcoded_3rdPartyCharRecruit relies on Helper_RollCharacter
' having added a row to the character list.
Option Strict Off
Option Explicit On

Partial Public Class EventRelatedClass

#Region "CustomHardcodedScripts"

    ''' <summary>
    ''' Picks a weighted random tech for regimeId from the tech table fl, or returns 0 when no row
    ''' qualifies. A row needs column 2 = 1, column 3 &gt; 0 and a column 6 weight &gt; 0. Any
    ''' prerequisite tech in column 10 must be known, either directly or through an alternative
    ''' listed in nume. With mustBeDiscovered &lt; 1 the regime may have no row for the tech or a
    ''' row valued 0. With mustBeDiscovered &gt; 0 it must have a row valued exactly 0.
    ''' </summary>
    Public Function CheckHardcoded_RandomBinaryTech(ByVal regimeId As Integer, ByVal mustBeDiscovered As Integer) As Integer

        Dim i As Integer
        Dim v1 As Integer
        Dim eTechInfo As String
        Dim num As Integer
        Dim numb As Integer
        Dim numd As Integer
        Dim nume As Integer
        Dim sliKnownTechBase As Integer
        Dim fl As Integer
        Dim logicString As String
        Dim logicStringr As String
        Dim simpleList As SimpleList
        Dim highest As Integer
        Dim id As Integer
        Dim iRow As Integer
        Dim backwards As Integer
        Dim currentTechLevel As Integer
        Dim weight As Integer
        Dim sliRegimeBase As Integer
        Dim sliDBase As Integer
        Dim designer As Integer
        Dim result As Integer

        ' Each call resolves the list ids to StringListObj indices, so nothing is cached between
        ' calls.
        fl = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 190, 0, 0))
        nume = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 443, 0, 0))
        sliKnownTechBase = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 187, 0, 0))
        sliRegimeBase = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 169, 0, 0))
        sliDBase = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 168, 0, 0))
        simpleList = New SimpleList

        '1. Get a random tech that is not discovered from the db
        For i = 0 To game.Data.StringListObj(fl).Length
            ' Row layout used below: column 0 is the tech id, column 2 must equal 1, column 3 must
            ' be positive, column 6 is the base weight, column 7 is the requirement logic string
            ' and column 10 is the prerequisite tech id (0 means none).
            v1 = Val(game.Data.StringListObj(fl).Data(i, 0))
            eTechInfo = game.Data.StringListObj(fl).Data(i, 1)
            logicStringr = game.Data.StringListObj(fl).Data(i, 7)
            num = Val(game.Data.StringListObj(fl).Data(i, 2))
            backwards = Val(game.Data.StringListObj(fl).Data(i, 3))
            numb = Val(game.Data.StringListObj(fl).Data(i, 6))
            currentTechLevel = Val(game.Data.StringListObj(fl).Data(i, 10))
            designer = 0
            If game.Data.StringListObj(fl).Width >= 22 Then
                'IsEnhancedScience & coding for being a designer's own tech
                designer = Val(game.Data.StringListObj(fl).Data(i, 22))
            End If

            result = 1
            ' The column 20 gate is evaluated only when the Designer value parses above 41.
            ' Strings of length 0 or 1 are ignored, so result keeps its default of 1 and the row
            ' passes.
            If CInt(Val(game.Data.Designer)) > 41 Then
                logicString = game.Data.StringListObj(fl).Data(i, 20)

                If logicString.Length > 1 Then
                    result = CheckLogicStringStart(game.Data.StringListObj(sliDBase).ID, game.Data.StringListObj(sliRegimeBase).ID,
                                                    logicString, 0, Nothing)
                End If
            End If

            If result = 1 Then
                id = 1
                If currentTechLevel > 0 Then
                    ' GetData2 finds the row whose column 0 is the prerequisite and whose column 1
                    ' is the regime, and returns column 2. A missing row or a value below 1 counts
                    ' as not known.
                    id = Val(game.Data.StringListObj(sliKnownTechBase).GetData2(0, currentTechLevel, 1, regimeId, 2))
                    If id < 1 Then
                        'altList can contain various alternative tech books instead of the regime own list
                        For iRow = 2 To 5
                            ' Columns 2 to 5 of nume are tried in order. The first row holding the
                            ' prerequisite in that column supplies an alternative tech id from
                            ' column 0, and the first alternative the regime knows with a positive
                            ' value satisfies the prerequisite.
                            weight = Val(game.Data.StringListObj(nume).GetData(iRow, currentTechLevel, 0))
                            If weight > 0 Then
                                highest = Val(game.Data.StringListObj(sliKnownTechBase).GetData2(0, weight, 1, regimeId, 2))
                                If highest > 0 Then
                                    id = highest
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If

                If id > 0 Then
                    ' The base weight is scaled by 100 before any bonus, so a column 6 value of 3
                    ' becomes 300.
                    numb = numb * 100
                    numd = Val(game.Data.StringListObj(sliKnownTechBase).GetData2(0, v1, 1, regimeId, 2))

                    If numd > 0 And numd < 100 Then
                        numd = numd
                    End If
                    ' This separates the three states used below: -1 means the regime has no row
                    ' for the tech, 0 means a row with value 0, and a positive value means the
                    ' tech is known.
                    If (game.Data.StringListObj(sliKnownTechBase).FindRow2(0, v1, 1, regimeId) = -1) Then
                        numd = -1
                    End If

                    ' numb is already multiplied here, so a zero or negative column 6 weight
                    ' always excludes the row, as does a column 3 value of 0.
                    If ((backwards > 0 And numb > 0) AndAlso ((mustBeDiscovered < 1 And numd <= 0 And num = 1) Or
                        (mustBeDiscovered > 0 And numd = 0 And num = 1))) Then

                        'Check whether these requirements apply for the slot result

                        result = 1
                        If logicStringr.Length > 0 Then
                            result = CheckLogicStringStart(game.Data.StringListObj(sliDBase).ID,
                                                           game.Data.StringListObj(sliRegimeBase).ID, logicStringr, 0, Nothing)
                        End If

                        If (v1 = 309) Then
                            v1 = v1
                        End If
                        ' A failed requirement string drops the row only when column 22 flags it.
                        ' For other rows the requirement result does not change the weight.
                        If (result = 0 And numb > 0 And designer > 0) Then
                            numb = 0
                        End If

                        ' A row the regime already holds at value 0 gets four times the weight:
                        ' 300 becomes 1200, while a tech with no row at all stays at 300.
                        If (numd = 0) Then
                            numb = numb * 4
                        End If

                        If (numb > 0) Then
                            simpleList.Add(v1, numb, 0, 0, 0, 0, 0, True, False)
                        End If

                    End If

                End If
            End If

        Next i

        ' The weights are passed through ReverseWeights before the draw;
        ' CheckHardcoded_RandomCityZone draws without this step.
        simpleList.ReverseWeights()
        If simpleList.Counter > -1 Then
            ' Example seed: GameID 500, Round 3 and Turn 2 give 500 + 3 * 3 = 509. The drawn id is
            ' stored in numb and returned.
            numb = simpleList.GetRandomIdbasedOnWeightWithSeed(game.Data.GameID + game.Data.Round * (game.Data.Turn + 1))

            CheckHardcoded_RandomBinaryTech = numb
        Else
            'for now we know nothing, safety

            CheckHardcoded_RandomBinaryTech = 0

        End If

    End Function
    ''' <summary>
    ''' Returns a weighted random tech id for regimeId that the regime has no row for, or 0 when the
    ''' list is empty. A mustBeDiscoverable value of 99 instead returns the number of candidates. A
    ''' positive value requires the column 10 prerequisite to be known and the column 7 requirement
    ''' to pass. Zero or a negative value uses the Designer-gated column 20 test and then the
    ''' requirement check, which only column 22 rows must pass.
    ''' </summary>
    Function CheckHardcoded_RandomDiscoveryTech(ByVal regimeId As Integer, ByVal mustBeDiscoverable As Integer) As Integer

        Dim i As Integer
        Dim v1 As Integer
        Dim eTechInfo As String
        Dim logicStringr As String
        Dim fl As Integer
        Dim sliKnownTechBase As Integer
        Dim sliRegimeBase As Integer
        Dim simpleList As SimpleList
        Dim regimeKnownTech As Integer
        Dim researchTerm As Integer
        Dim result As Integer
        Dim logicString As String
        Dim id1 As Integer
        Dim num As Integer
        Dim backwards As Integer
        Dim requisiteNeeds As Integer
        Dim designer As Integer
        Dim reqSlTechInfo As Integer

        fl = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 190, 0, 0))
        sliKnownTechBase = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 187, 0, 0))
        sliRegimeBase = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 169, 0, 0))
        reqSlTechInfo = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 168, 0, 0))

        simpleList = New SimpleList

        ' The regime list passed to every CheckLogicStringStart call below is updated first with
        ' the requested regime and the current round, so these two writes must stay ahead of the
        ' loop. CheckHardcoded_RandomBinaryTech evaluates its logic strings against the list as it
        ' stands.
        game.Data.StringListObj(sliRegimeBase).SetData(0, "REGIMEID", 1, regimeId, False)
        game.Data.StringListObj(sliRegimeBase).SetData(0, "ROUND", 1, game.Data.Round, False)

        For i = 0 To game.Data.StringListObj(fl).Length
            Dim weight As Integer
            Dim maxLevel As Integer

            v1 = Val(game.Data.StringListObj(fl).Data(i, 0))
            eTechInfo = game.Data.StringListObj(fl).Data(i, 1)
            num = Val(game.Data.StringListObj(fl).Data(i, 2))
            backwards = Val(game.Data.StringListObj(fl).Data(i, 3))
            ' Here the weight comes from column 5, not column 6 as in
            ' CheckHardcoded_RandomBinaryTech.
            weight = Val(game.Data.StringListObj(fl).Data(i, 5))
            designer = 0
            If game.Data.StringListObj(fl).Width >= 22 Then
                'IsEnhancedScience & coding for being a designer's own tech
                designer = Val(game.Data.StringListObj(fl).Data(i, 22))
            End If
            ' Squaring makes the weights spread out quickly: weights 2 and 3 become 4 and 9.
            weight = weight * weight

            'Only do this if regime has NOT discovered it
            regimeKnownTech = Val(game.Data.StringListObj(sliKnownTechBase).GetData2(0, v1, 1, regimeId, 2))
            ' Only techs with no row at all for this regime are candidates. A row valued 0, which
            ' CheckHardcoded_RandomBinaryTech accepts, excludes the tech here.
            If (game.Data.StringListObj(sliKnownTechBase).FindRow2(0, v1, 1, regimeId) = -1) Then regimeKnownTech = -1

            ' A column 3 value of 61 is excluded, in addition to zero and negative values.
            If weight > 0 And backwards > 0 And Not (backwards = 61) AndAlso regimeKnownTech = -1 Then

                ' This branch also handles the count mode 99, so counted candidates must pass the
                ' same prerequisite and requirement tests.
                If mustBeDiscoverable > 0 Then
                    requisiteNeeds = 1
                    logicStringr = game.Data.StringListObj(fl).Data(i, 7)
                    maxLevel = Val(game.Data.StringListObj(fl).Data(i, 10))

                    If logicStringr.Length > 0 Then
                        requisiteNeeds = CheckLogicStringStart(game.Data.StringListObj(reqSlTechInfo).ID, game.Data.StringListObj(sliRegimeBase).ID, logicStringr, 0, Nothing)
                    End If

                    ' The prerequisite must be known with a positive value. Unlike
                    ' CheckHardcoded_RandomBinaryTech, no alternatives from the nume list are
                    ' tried.
                    researchTerm = Val(game.Data.StringListObj(sliKnownTechBase).GetData2(0, maxLevel, 1, regimeId, 2))
                    If researchTerm > 0 Then
                        If requisiteNeeds > 0 Then
                            simpleList.Add(v1, weight, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If

                Else
                    id1 = 1

                    ' Same Designer > 41 gate on column 20 as in CheckHardcoded_RandomBinaryTech.
                    ' A result other than 1 skips the row entirely.
                    If CInt(Val(game.Data.Designer)) > 41 Then
                        logicString = game.Data.StringListObj(fl).Data(i, 20)
                        If (logicString.Length > 1) Then
                            id1 = CheckLogicStringStart(game.Data.StringListObj(reqSlTechInfo).ID, game.Data.StringListObj(sliRegimeBase).ID, logicString, 0, Nothing)
                        End If
                    End If

                    If id1 = 1 Then
                        requisiteNeeds = 1

                        logicString = game.Data.StringListObj(fl).Data(i, 7)

                        If (logicString.Length > 0) Then
                            requisiteNeeds = CheckLogicStringStart(game.Data.StringListObj(reqSlTechInfo).ID, game.Data.StringListObj(sliRegimeBase).ID, logicString, 0, Nothing)
                        End If

                        ' A row without the column 22 flag is added even when its requirement
                        ' string fails.
                        If (requisiteNeeds > 0 Or designer < 1) Then

                            simpleList.Add(v1, weight, 0, 0, 0, 0, 0, True, False)

                        Else
                            designer = designer
                        End If
                    End If

                End If
            End If

        Next i

        simpleList.ReverseWeights()
        ' In count mode no draw is made, so the seed and the ReverseWeights step do not affect the
        ' result. An empty list returns 0.
        If mustBeDiscoverable = 99 Then
            'Returns the total number of random picks available
            CheckHardcoded_RandomDiscoveryTech = simpleList.Counter + 1
        Else

            If simpleList.Counter > -1 Then
                result = simpleList.GetRandomIdbasedOnWeightWithSeed(game.Data.GameID + game.Data.Round * (game.Data.Turn + 1))

                CheckHardcoded_RandomDiscoveryTech = result
            Else
                'for now we know nothing, safety

                CheckHardcoded_RandomDiscoveryTech = 0

            End If
        End If

    End Function

    ''' <summary>
    ''' Returns the zone id of the hex linked to a character through its job, or 0. For jobs 1, 5
    ''' and 8 the character's column 5 value is looked up in list 143 and its column 12 location is
    ''' used. Job 10 takes column 7 directly as the zone. Jobs 3 and 4 treat column 7 as a
    ''' historical unit id and use that unit's hex. Any other job returns 0.
    ''' </summary>
    Function CheckHardcoded_CharZoneId(ByVal charId As Integer) As Integer
        Dim tX As Integer
        Dim tY As Integer
        Dim attach As Integer
        Dim i As Integer
        Dim num As Integer
        Dim jobId As Integer
        Dim row As Integer
        Dim listId As Integer
        Dim locationRef As Integer
        Dim StringListCharDBase As Integer
        Dim StringListLocationBase As Integer

        StringListCharDBase = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        StringListLocationBase = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0))

        Dim libVarNr As Integer = game.Data.FindLibVar("Zones", "SE_Data")

        Dim locationId As Integer
        'Define what type from job
        row = game.Data.StringListObj(StringListCharDBase).FindRow(0, charId)
        If row < 0 Then Return 0

        locationId = 0
        jobId = Val(game.Data.StringListObj(StringListCharDBase).Data(row, 6))
        listId = Val(game.Data.StringListObj(StringListCharDBase).Data(row, 7))
        num = Val(game.Data.StringListObj(StringListCharDBase).Data(row, 5))

        attach = 0

        If jobId = 1 Or jobId = 5 Or jobId = 8 Then

            ' GetData matches column 0 of list 143 against the column 5 value and returns column
            ' 12, which GetLocationByID turns into a location index. -1 leaves attach at 0.
            locationRef = Val(game.Data.StringListObj(StringListLocationBase).GetData(0, num, 12))
            locationId = game.HandyFunctionsObj.GetLocationByID(locationRef)
            If locationId > -1 Then

                tX = game.Data.LocObj(locationId).X
                tY = game.Data.LocObj(locationId).Y
                ' The "Zones" library variable of the hex is the zone id, read from map 0 only.
                i = game.Data.MapObj(0).HexObj(tX, tY).GetHexLibVarValue(libVarNr)
                attach = i

            End If

        ElseIf jobId = 10 Then
            ' For job 10 the column 7 value is returned as is, without checking that such a zone
            ' exists.
            attach = listId
        ElseIf jobId = 3 Or jobId = 4 Then

            Dim unitHisId As Integer
            Dim unitId As Integer
            ' The id is converted first to a historical unit index and then to a live unit. If
            ' either lookup fails, the result stays 0.
            unitHisId = game.HandyFunctionsObj.GetHistoricalUnitByID(listId)
            If unitHisId > -1 Then
                unitId = game.HandyFunctionsObj.GetUnitByHistorical(unitHisId)
                If unitId > -1 Then
                    tX = game.Data.UnitObj(unitId).X
                    tY = game.Data.UnitObj(unitId).Y
                    i = game.Data.MapObj(0).HexObj(tX, tY).GetHexLibVarValue(libVarNr)
                    attach = i
                End If
            End If

        End If

        ' A result of 0 means either no zone or a hex whose zone value is 0; callers cannot tell
        ' these apart.
        CheckHardcoded_CharZoneId = attach

    End Function


    ''' <summary>
    ''' Counts the current turn regime's characters whose job is jobTypeId, or any job from 4 to 6
    ''' when jobTypeId is 999, and who have the feat LeaderFeatId. The feat test is a row in list
    ''' 376 with column 0 = character id and column 1 = feat, so each character adds at most 1.
    ''' </summary>
    Function CheckJobOrCabinetFeatCount(ByVal jobTypeId As Integer, ByVal LeaderFeatId As Integer) As Integer
        Dim p As Integer
        Dim row As Integer
        Dim attach As Integer
        Dim jobId As Integer
        Dim listId As Integer
        Dim StringListCharDBase As Integer
        Dim StringListCharPerks As Integer
        Dim StringListLocationBase As Integer
        Dim libVarNr As Integer
        Dim regimeId As Integer

        StringListCharDBase = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        StringListCharPerks = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 376, 0, 0))
        StringListLocationBase = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0))
        libVarNr = game.Data.FindLibVar("Zones", "SE_Data")

        CheckJobOrCabinetFeatCount = 0

        For row = 0 To game.Data.StringListObj(StringListCharDBase).Length
            listId = Val(game.Data.StringListObj(StringListCharDBase).Data(row, 0))
            jobId = Val(game.Data.StringListObj(StringListCharDBase).Data(row, 6))
            attach = Val(game.Data.StringListObj(StringListCharDBase).Data(row, 7))
            regimeId = Val(game.Data.StringListObj(StringListCharDBase).Data(row, 5))

            ' The regime filter compares the character's column 5 value with the id of the regime
            ' whose turn it is, not with a parameter.
            If regimeId = game.Data.RegimeObj(game.Data.Turn).id AndAlso
                (jobId = jobTypeId Or (jobTypeId = 999 And (jobId >= 4 And jobId <= 6))) Then

                p = Val(game.Data.StringListObj(StringListCharPerks).FindRow2(0, listId, 1, LeaderFeatId))

                If p > -1 Then
                    CheckJobOrCabinetFeatCount = CheckJobOrCabinetFeatCount + 1
                End If

            End If

        Next

    End Function


    ''' <summary>
    ''' Takes a historical unit index, not an id: it goes straight to GetUnitByHistorical, whereas
    ''' CheckHardcoded_UnitSubCount first converts an id with GetHistoricalUnitByID.
    ''' </summary>
    Function CheckHardcoded_HistoricalUnitZoneId(ByVal his As Integer) As Integer
        Dim tX As Integer
        Dim tY As Integer
        Dim i As Integer
        Dim unitId As Integer

        Dim libVarNr As Integer = game.Data.FindLibVar("Zones", "SE_Data")

        If his > -1 Then
            unitId = game.HandyFunctionsObj.GetUnitByHistorical(his)

            If unitId > -1 Then
                tX = game.Data.UnitObj(unitId).X
                tY = game.Data.UnitObj(unitId).Y

                i = game.Data.MapObj(0).HexObj(tX, tY).GetHexLibVarValue(libVarNr)
                Return i
            End If
        End If

        ' A negative index, or a historical unit with no live unit, gives 0, the same value as a
        ' hex in zone 0.
        Return 0

    End Function

    ''' <summary>
    ''' Rolls whether a character takes to a profile: 1 means success, 0 means failure. The
    ''' profile's regime-wide strength must exceed 40. The character must favour either the profile
    ''' itself or its paired stronger profile. The boosted strength must then beat the character's
    ''' column 20 value, and two independent random draws must both fall below thresholds taken from
    ''' columns 45 and 48.
    ''' </summary>
    Function CheckHardcoded_ProfileRelationRoll(ByVal charId As Integer, ByVal profileNumber As Integer, ByVal unused As Integer) As Integer
        ' Returns 0 on fail, 1 on success
        Dim bonus As Integer
        Dim relevantProfile As String
        Dim targetProfileVal As Integer
        Dim relevantProfileVal As Integer
        Dim strongProfile As String
        Dim charStatusCode As Integer
        Dim posnum As Integer
        Dim row As Integer
        Dim appCatStrength As Integer
        Dim charPositiveChoice As Integer
        Dim charPositiveCarrierChoice As Integer
        Dim rollThresholdPositive As Integer
        Dim rollThresholdNegative As Integer

        Dim StringListCharDBase As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        Dim sliAppCatStrength As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 210, 0, 0))
        Dim sliPersonalityChoice As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 197, 0, 0))


        ' Profiles come in three cycles of three: 1-3 political, 4-6 sectoral and 7-9 personal.
        ' Each strongProfile is the relevantProfile of another number in the same cycle, for
        ' example 1 pairs democracy with meritocracy and 3 pairs meritocracy with autocracy.
        If profileNumber = 1 Then
            relevantProfile = "democracy"
            strongProfile = "meritocracy"

        ElseIf profileNumber = 2 Then
            relevantProfile = "autocracy"
            strongProfile = "democracy"

        ElseIf (profileNumber = 3) Then
            relevantProfile = "meritocracy"
            strongProfile = "autocracy"
        ElseIf (profileNumber = 4) Then
            relevantProfile = "enforcement"
            strongProfile = "government"
        ElseIf (profileNumber = 5) Then
            relevantProfile = "commerce"
            strongProfile = "enforcement"
        ElseIf (profileNumber = 6) Then
            relevantProfile = "government"
            strongProfile = "commerce"
        ElseIf (profileNumber = 7) Then
            relevantProfile = "fist"
            strongProfile = "heart"
        ElseIf (profileNumber = 8) Then
            relevantProfile = "mind"
            strongProfile = "fist"
        ElseIf (profileNumber = 9) Then
            relevantProfile = "heart"
            strongProfile = "mind"
        End If

        row = game.Data.StringListObj(StringListCharDBase).FindRow(0, charId)
        If row < 0 Then
            'not available charId
            Return 0
        End If

        ' Characters with column 6 status 1, 6, 8 or 12 always fail the roll.
        charStatusCode = Val(game.Data.StringListObj(StringListCharDBase).Data(row, 6))
        If charStatusCode = 12 Then Return 0
        If charStatusCode = 8 Then Return 0
        If charStatusCode = 1 Then Return 0
        If charStatusCode = 6 Then Return 0


        posnum = Val(game.Data.StringListObj(StringListCharDBase).Data(row, 5))
        ' The profile strength is looked up in list 210 by the character's column 5 value and the
        ' profile name. Only values above 40 continue, and the excess over 40 becomes the bonus.
        targetProfileVal = Val(game.Data.StringListObj(sliAppCatStrength).GetData2(0, posnum, 1, relevantProfile, 2))

        If targetProfileVal <= 40 Then Return 0 'has not reached into the depths of this profile yet


        relevantProfileVal = Val(game.Data.StringListObj(sliPersonalityChoice).GetData2(0, charId, 1, relevantProfile, 2))
        charPositiveCarrierChoice = Val(game.Data.StringListObj(sliPersonalityChoice).GetData2(0, charId, 1, strongProfile, 2))

        charPositiveChoice = 0
        ' Choices 1 to 3 on the profile itself map inversely to 3 to 1, so choice 1 gives the
        ' strongest affinity of 3.
        If relevantProfileVal >= 1 And relevantProfileVal <= 3 Then charPositiveChoice = 4 - relevantProfileVal
        If charPositiveCarrierChoice >= 4 And charPositiveCarrierChoice <= 6 Then
            ' Choices 4 to 6 on the paired profile map to 3 to 5 and replace the first result only
            ' when larger. For example relevant 2 and paired 6 give max(2, 5) = 5.
            If charPositiveCarrierChoice - 1 > charPositiveChoice Then charPositiveChoice = charPositiveCarrierChoice - 1
        End If

        bonus = targetProfileVal - 40

        If charPositiveChoice < 1 Then Return 0
        ' Only affinity 3 doubles and only affinity 1 halves; 2, 4 and 5 leave the bonus as is.
        ' Example: strength 70 gives 30, affinity 3 gives 60, and adding 50 gives 110.
        If charPositiveChoice = 3 Then bonus = bonus * 2
        ' Under Option Strict Off the division gives a Double that is rounded to even on
        ' assignment, so an excess of 15 becomes 8 and an excess of 25 becomes 12.
        If charPositiveChoice = 1 Then bonus = bonus / 2
        bonus = bonus + 50

        appCatStrength = Val(game.Data.StringListObj(StringListCharDBase).Data(row, 20))

        ' Each threshold is (column value + 10) / 2 with round-to-even and a floor of 20. A column
        ' 45 value of 50 gives 60 / 2 = 30, while 0 gives 5, which is raised to 20.
        rollThresholdPositive = Val(game.Data.StringListObj(StringListCharDBase).Data(row, 45)) + 10
        rollThresholdNegative = Val(game.Data.StringListObj(StringListCharDBase).Data(row, 48)) + 10

        rollThresholdNegative = rollThresholdNegative / 2
        rollThresholdPositive = rollThresholdPositive / 2

        If rollThresholdNegative < 20 Then rollThresholdNegative = 20
        If rollThresholdPositive < 20 Then rollThresholdPositive = 20

        If bonus > appCatStrength Then
            ' Next(0, 110) yields 0 to 109. With thresholds 30 and 20 the chance is about 30/110 *
            ' 20/110, roughly 5%. The second draw happens only if the first succeeds.
            If DrawMod.RandyNumber.Next(0, 110) < rollThresholdPositive AndAlso DrawMod.RandyNumber.Next(0, 110) < rollThresholdNegative Then
                Return 1
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns the id of the first character whose column 6 job, column 5 regime and, when jobSpec
    ''' &gt; 0, column 7 specification match, or 0 if none matches. With jobSpec 0 or less, column 7
    ''' is not tested, so any character with that job in the regime can be returned.
    ''' </summary>
    Public Function CheckHardcoded_JobLeader(ByVal jobType As Integer, ByVal jobSpec As Integer, ByVal regId As Integer) As Integer
        Dim charId As Integer
        Dim row As Integer
        Dim sliCharacterBase As Integer

        sliCharacterBase = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        charId = 0

        If jobSpec > 0 Then
            row = game.Data.StringListObj(sliCharacterBase).FindRow3(6, jobType, 7, jobSpec, 5, regId)
            If row < 0 Then
                Return 0
            End If
            charId = Val(game.Data.StringListObj(sliCharacterBase).Data(row, 0))
        Else
            row = game.Data.StringListObj(sliCharacterBase).FindRow2(6, jobType, 5, regId)
            If row < 0 Then
                Return 0
            Else
                charId = Val(game.Data.StringListObj(sliCharacterBase).Data(row, 0))
            End If
        End If

        ' A negative stored id is clamped to 0, so 0 is the single "no leader" result.
        If charId < 0 Then charId = 0

        Return charId

    End Function

    ''' <summary>
    ''' For a character with job 3 or 4 and a positive column 7 unit id, returns the summed
    ''' GetPowerPtsAbsolute of the linked unit and its directly attached non-HQ units. Any other
    ''' case returns 0. The result is an absolute power sum, not a proportion.
    ''' </summary>
    Function Helper_LeaderTroopPromilage(ByVal charId As Integer) As Integer

        Dim totalPower As Integer
        Dim unit As Integer
        Dim unitPower As Integer
        Dim unitId As Integer
        Dim i As Integer
        Dim sliCharacterBase As Integer
        Dim jobId As Integer
        Dim specId As Integer

        'Inputs
        sliCharacterBase = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))

        jobId = Val(game.Data.StringListObj(sliCharacterBase).GetData(0, charId, 6))
        specId = Val(game.Data.StringListObj(sliCharacterBase).GetData(0, charId, 7))

        totalPower = 0

        If (jobId = 3 Or jobId = 4) And specId > 0 Then
            unit = game.HandyFunctionsObj.GetHistoricalUnitByID(specId)
            If unit > -1 Then
                unitId = game.HandyFunctionsObj.GetUnitByHistorical(unit)
                If unitId > -1 Then

                    For i = 0 To game.Data.UnitCounter
                        ' The condition reduces to: the unit itself, or a unit whose HQ is it and
                        ' which is not an HQ itself. Subordinate HQs and the units under them are
                        ' therefore left out of the sum.
                        If (i = unitId Or game.Data.UnitObj(i).HQ = unitId) AndAlso
                            (i = unitId Or Not game.Data.UnitObj(i).IsHQ) Then
                            unitPower = game.HandyFunctionsObj.GetPowerPtsAbsolute(i, False, True)
                            totalPower = totalPower + unitPower
                        End If
                    Next
                End If
            End If

            Return totalPower

        End If
        Return 0

    End Function

    ''' <summary>
    ''' Creates a character for the current turn's regime through Helper_RollCharacter and returns
    ''' the highest column 0 id in the character list, or 0 if that is negative. That id is the new
    ''' character's only if Helper_RollCharacter numbers new rows above every existing id.
    ''' </summary>
    Function CheckHardcoded_3rdPartyCharRecruit(ByVal languageId As Integer, ByVal sex As Integer, ByVal careerId As Integer) As Integer

        Dim highest As Integer
        Dim regimeId As Integer
        Dim sliRegimeBase As Integer
        Dim sliCharacterBase As Integer

        sliRegimeBase = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 143, 0, 0))
        ' The regime passed on is taken from column 2 of list 143 for the current turn regime's
        ' id, not from the regime id itself.
        regimeId = Val(game.Data.StringListObj(sliRegimeBase).GetData(0, game.Data.RegimeObj(game.Data.Turn).id, 2))
        sliCharacterBase = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))

        ' A career of 0 is turned into -1 before it is passed on.
        If (careerId = 0) Then
            careerId = -1
        End If

        ' Careers 1004, 16 and 17 pass False as the tenth argument to Helper_RollCharacter, and
        ' every other career passes True; the two calls are otherwise identical.
        If careerId = 1004 Or careerId = 16 Or careerId = 17 Then
            Helper_RollCharacter(regimeId, game.Data.Turn, "SE_Data", 0, sex, "", -1, -1,
                                  careerId, False, languageId,
                                  -1, False, -1, True)
        Else
            Helper_RollCharacter(regimeId, game.Data.Turn, "SE_Data", 0, sex, "", -1, -1,
                                 careerId, True, languageId,
                                 -1, False, -1, True)
        End If

        highest = game.Data.StringListObj(sliCharacterBase).GetHighestValue(0, False)
        If highest < 0 Then highest = 0
        CheckHardcoded_3rdPartyCharRecruit = highest

    End Function

    ''' <summary>
    ''' Draws one zone owned by regId with the seeded weighted pick, or returns 0. Mode 0 or below
    ''' weights each zone by city value times population and skips zones where either is 0. Mode 1
    ''' gives every zone weight 10. Any mode above 1 adds no zones and so always returns 0.
    ''' </summary>
    Public Function CheckHardcoded_RandomCityZone(ByVal regId As Integer, ByVal mode As Integer, ByVal closestToCurrentTurn As Integer) As Integer
        'Usages
        'mode 0: zone weighted by city * pop
        'mode 1: any zone of the regime

        Dim zoneId As Integer
        Dim candZoneRegId As Integer
        Dim result As SimpleList
        Dim i As Integer
        Dim num As Integer
        Dim zonePop As Integer
        Dim sliZoneUrban As Integer
        Dim sliZoneBase As Integer
        Dim canBeUsed As Boolean
        Dim simpleList As SimpleList
        Dim q As Integer
        Dim candZoneNeighbourRegId As Integer
        Dim randy As Integer

        sliZoneUrban = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 160, 0, 0))
        sliZoneBase = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))

        result = New SimpleList

        For i = 0 To game.Data.StringListObj(sliZoneBase).Length
            ' Column 8 of the zone list holds the owning regime id, compared by id value, not by
            ' index.
            candZoneRegId = Val(game.Data.StringListObj(sliZoneBase).Data(i, 8))
            If candZoneRegId = regId Then

                zoneId = Val(game.Data.StringListObj(sliZoneBase).Data(i, 0))

                canBeUsed = True

                ' With closestToCurrentTurn > 0 a zone qualifies only if at least one neighbour is
                ' owned by the regime whose turn it is. A zone with no neighbours therefore never
                ' qualifies.
                If closestToCurrentTurn > 0 Then
                    'If no neighbour of the current regime, then rule this inactive
                    canBeUsed = False
                    simpleList = helper_GetZoneNeighbourSlots(zoneId)

                    For q = 0 To simpleList.Counter

                        ' The neighbour list entries are used as row indices into the zone list,
                        ' not as zone ids.
                        candZoneNeighbourRegId = Val(game.Data.StringListObj(sliZoneBase).Data(simpleList.Id(q), 8))
                        If candZoneNeighbourRegId = game.Data.RegimeObj(game.Data.Turn).id Then
                            canBeUsed = True
                        End If

                    Next

                End If

                If canBeUsed Then

                    If mode < 1 Then

                        num = Val(game.Data.StringListObj(sliZoneUrban).GetData2(0, zoneId, 1, "city", 2))
                        zonePop = Val(game.Data.StringListObj(sliZoneUrban).GetData2(0, zoneId, 1, "pop", 2))
                        If num > 0 And zonePop > 0 Then

                            ' Example: city 3 and population 2000 give weight 6000, so that zone
                            ' is weighted 6000:1000 against a city 1 zone of the same population.
                            result.Add(zoneId, num * zonePop, 0, 0, 0, 0, 0, True, False)
                        End If
                    ElseIf mode = 1 Then
                        result.Add(zoneId, 10, 0, 0, 0, 0, 0, True, False)
                    End If

                End If
            End If
        Next

        If result.Counter > -1 Then
            ' Uses the same seed as the tech pickers, so within one round and turn the pick
            ' repeats as long as the candidate list is unchanged.
            randy = result.GetRandomIdbasedOnWeightWithSeed(game.Data.GameID + game.Data.Round * (game.Data.Turn + 1))
            CheckHardcoded_RandomCityZone = randy
        Else
            CheckHardcoded_RandomCityZone = 0
        End If

    End Function


    ''' <summary>
    ''' Sums Qty over every subformation of the live unit for a historical unit id; attached units
    ''' are not included. Returns 0 when the unit cannot be found, and SFCount -1 leaves the loop
    ''' empty.
    ''' </summary>
    Function CheckHardcoded_UnitSubCount(ByVal HisUnitId As Integer) As Integer

        Dim total As Integer
        Dim unitId As Integer
        Dim subListId As Integer

        Dim hisUnitNr As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(HisUnitId)
        unitId = game.HandyFunctionsObj.GetUnitByHistorical(hisUnitNr)
        If unitId < 0 Then Return 0

        total = 0


        For subListId = 0 To game.Data.UnitObj(unitId).SFCount

            total = total + game.Data.SFObj(game.Data.UnitObj(unitId).SFList(subListId)).Qty

        Next

        If HisUnitId = 2095 Then
            total = total
        End If

        CheckHardcoded_UnitSubCount = total

    End Function

    ''' <summary>
    ''' Like CheckHardcoded_UnitSubCount, but also adds every unit whose HQ is this unit. Only units
    ''' with PreDef -1 count, including the unit itself, and only one level of attachment is
    ''' followed.
    ''' </summary>
    Function CheckHardcoded_UnitSubCountHQ(ByVal HisUnitId As Integer) As Integer

        Dim total As Integer
        Dim i As Integer
        Dim unitId As Integer
        Dim unitSFListId As Integer

        Dim hisUnitNr As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(HisUnitId)
        unitId = game.HandyFunctionsObj.GetUnitByHistorical(hisUnitNr)
        If unitId < 0 Then Return 0

        total = 0

        For i = 0 To game.Data.UnitCounter

            If (game.Data.UnitObj(i).HQ = unitId Or i = unitId) And game.Data.UnitObj(i).PreDef = -1 Then

                For unitSFListId = 0 To game.Data.UnitObj(i).SFCount

                    total = total + game.Data.SFObj(game.Data.UnitObj(i).SFList(unitSFListId)).Qty
                Next

            End If
        Next

        CheckHardcoded_UnitSubCountHQ = total

    End Function

    ''' <summary>
    ''' Sums the historical unit's feat levels, or one feat's level when specificFeatId is 1 or
    ''' more. When air play is enabled, a unit with no subformations or with an air subformation
    ''' short-circuits to 9999 for script calls and to 0 otherwise.
    ''' </summary>
    Function CheckHardcoded_UnitFeatCount(ByVal HisUnitId As Integer, ByVal specificFeatId As Integer, Optional ByVal calledFromScript As Boolean = False) As Integer

        Dim total As Integer
        Dim p As Integer
        Dim featId As Integer
        Dim perkLevel As Integer

        Dim unitId As Integer
        Dim hisUnitNr As Integer
        Dim perkListId As Integer

        hisUnitNr = game.HandyFunctionsObj.GetHistoricalUnitByID(HisUnitId)
        unitId = game.HandyFunctionsObj.GetUnitByHistorical(hisUnitNr)

        If unitId > -1 Then
            ' The short-circuit applies only when the live unit exists. A missing unit skips it
            ' and the feat sum below still runs.
            If game.EventRelatedObj.Helper_AirEnabled() Then

                If calledFromScript Then

                    If game.Data.UnitObj(unitId).SFCount = -1 Then
                        Return 9999
                    ElseIf game.HandyFunctionsObj.HasUnitAirSF(unitId, False, False, False) Then
                        Return 9999
                    End If
                Else
                    If game.Data.UnitObj(unitId).SFCount = -1 Then
                        Return 0
                    ElseIf game.HandyFunctionsObj.HasUnitAirSF(unitId, False, False, False) Then
                        Return 0
                    End If
                End If
            End If
        End If

        ' Each row of list 402 provides a feat id in column 0; a specificFeatId of 0 or less sums
        ' all of them.
        perkListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 402, 0, 0))

        total = 0

        For p = 0 To game.Data.StringListObj(perkListId).Length
            featId = Val(game.Data.StringListObj(perkListId).Data(p, 0))
            If featId = specificFeatId Or specificFeatId < 1 Then
                ' A feat's level is stored in historical variable featId + 100, so feat 7 reads
                ' variable 107. Zero and negative levels are ignored.
                perkLevel = game.Data.HistoricalUnitObj(hisUnitNr).GiveHisVarValue(featId + 100)
                If perkLevel > 0 Then
                    total = total + perkLevel
                End If
            End If
        Next


        If HisUnitId = 2095 Then
            total = total
        End If

        CheckHardcoded_UnitFeatCount = total

    End Function


    ''' <summary>
    ''' Counts every hex of map 0 whose "Zones" value equals zoneId. Both bounds are inclusive, so
    ''' the cost grows with width times height on each call.
    ''' </summary>
    Function CheckHardcoded_ZoneHexCount(ByVal zoneId As Integer) As Integer
        Dim tX As Integer
        Dim tY As Integer
        Dim total As Integer
        Dim libVarNr As Integer

        libVarNr = game.Data.FindLibVar("Zones", "SE_Data")

        total = 0

        For tX = 0 To game.Data.MapObj(0).MapWidth
            For tY = 0 To game.Data.MapObj(0).MapHeight
                If game.Data.MapObj(0).HexObj(tX, tY).GetHexLibVarValue(libVarNr) = zoneId Then
                    total = total + 1
                End If
            Next
        Next

        CheckHardcoded_ZoneHexCount = total

    End Function

    ''' <summary>
    ''' Counts rows in the zone list whose column 8 owner equals regId; nothing on the map is
    ''' checked.
    ''' </summary>
    Function CheckHardcoded_ZoneCount(ByVal regId As Integer) As Integer
        Dim i As Integer
        Dim candZoneRegId As Integer
        Dim sliZoneBase As Integer
        Dim total As Integer

        sliZoneBase = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 123, 0, 0))

        total = 0

        For i = 0 To game.Data.StringListObj(sliZoneBase).Length
            candZoneRegId = Val(game.Data.StringListObj(sliZoneBase).Data(i, 8))
            If candZoneRegId = regId Then

                total = total + 1
            End If
        Next

        CheckHardcoded_ZoneCount = total

    End Function

    ''' <summary>
    ''' Scans regId's hexes in zoneNr for an undiscovered mining site with ease above 1. The scan
    ''' goes x outer, y inner, and the first hex found decides the result. An unknown regId is
    ''' treated as human.
    ''' </summary>
    Public Function CheckHardcoded_MineExtend(ByVal zoneNr As Integer, ByVal regId As Integer) As Integer
        'return 0 nothing
        '       1 for a human regime
        '       X*1000 + y  coordinates for an AI regime
        Dim i As Integer
        Dim j As Integer
        Dim zId As Integer
        Dim miningEase As Integer
        Dim miningType As Integer
        Dim miningSealed As Integer
        Dim miningReserve As Integer
        Dim miningDiscovery As Integer
        Dim zoneStringListBase As String = "SE_Data"
        Dim isAI As Boolean = False

        Dim slZoneBase As Integer
        Dim slMiningEase As Integer
        Dim slMiningType As Integer
        Dim encodedCoords As Integer
        Dim slMiningReserve As Integer
        Dim regimeId As Integer

        regimeId = game.HandyFunctionsObj.GetRegimeByID(regId)
        If (regimeId > -1) Then
            isAI = game.Data.RegimeObj(regimeId).AI
        End If

        slZoneBase = game.Data.FindLibVar("Zones", zoneStringListBase)
        slMiningEase = game.Data.FindLibVar("MiningEase", zoneStringListBase)
        slMiningType = game.Data.FindLibVar("MiningType", zoneStringListBase)
        slMiningReserve = game.Data.FindLibVar("MiningReserve", zoneStringListBase)
        miningDiscovery = game.Data.FindLibVar("MiningDiscovery", zoneStringListBase)

        Dim solmaid As Integer

        For i = 0 To game.Data.MapObj(0).MapWidth
            For j = 0 To game.Data.MapObj(0).MapHeight
                ' Unowned hexes are skipped. The hex owner is matched by regime id, not by index.
                If game.Data.MapObj(0).HexObj(i, j).Regime > -1 Then
                    If game.Data.RegimeObj(game.Data.MapObj(0).HexObj(i, j).Regime).id = regId Then
                        zId = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(slZoneBase)
                        If (zId = zoneNr) Then
                            miningType = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(slMiningType)
                            ' Only mining types 1 and above are considered; 0 and negatives are
                            ' skipped.
                            If miningType >= 1 Then

                                ' Discovery is not done
                                miningSealed = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(miningDiscovery)
                                ' A discovery value of 1 or more excludes the hex, so only sites
                                ' not yet discovered count.
                                If miningSealed < 1 Then
                                    miningEase = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(slMiningEase)
                                    miningReserve = game.Data.MapObj(0).HexObj(i, j).GetHexLibVarValue(slMiningReserve)

                                    If (miningEase > 1) Then
                                        ' For a human regime the first site found with ease above
                                        ' 1 is enough; the reserve is not checked.
                                        If Not isAI Then
                                            Return 1
                                        ElseIf isAI Then
                                            ' Types 1, 2, 3 and 5 set their own minimum reserve;
                                            ' type 4 and any other type use 100. The AI skips a
                                            ' site unless its reserve is below that value.
                                            solmaid = 100

                                            'solmaid is desired minimum ore reserve to continue
                                            If miningType = 1 Then solmaid = 4000
                                            If miningType = 2 Then solmaid = 6000
                                            If miningType = 3 Then solmaid = 2000
                                            If miningType = 4 Then solmaid = 100
                                            If miningType = 5 Then solmaid = 12000

                                            If miningReserve < solmaid Then
                                                ' Example: hex x 12, y 34 gives 12034, which decodes
                                                ' as x = value \ 1000 and y = value Mod 1000.
                                                encodedCoords = i * 1000 + j
                                                Return encodedCoords
                                            End If
                                        End If
                                    End If

                                End If

                            End If

                        End If
                    End If
                End If
            Next
        Next

        Return 0

    End Function

    ''' <summary>
    ''' Counts hexes of zoneId that carry a positive "perk" value and match the filters. CatId and
    ''' PerkId each act as a wildcard when below 1, and the category comes from column 8 of the
    ''' perk's row in list 381.
    ''' </summary>
    Function CheckHardcoded_ZoneHexPerks(zoneId As Integer, CatId As Integer, PerkId As Integer) As Integer
        Dim libVarNr As Integer
        Dim perkLibVarNr As Integer
        Dim total As Integer
        Dim tX As Integer
        Dim tY As Integer
        Dim hexPerkId As Integer
        Dim perkCatId As Integer
        Dim perkStringlistID As Integer

        libVarNr = game.Data.FindLibVar("Zones", "SE_Data")
        perkLibVarNr = game.Data.FindLibVar("perk", "SE_Data")
        perkStringlistID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 381, 0, 0))
        total = 0
        ' loop for every X
        For tX = 0 To game.Data.MapObj(0).MapWidth
            ' loop for every Y 
            For tY = 0 To game.Data.MapObj(0).MapHeight
                ' check whether the hex belongs to the zoneId 
                If game.Data.MapObj(0).HexObj(tX, tY).GetHexLibVarValue(libVarNr) = zoneId Then
                    hexPerkId = game.Data.MapObj(0).HexObj(tX, tY).GetHexLibVarValue(perkLibVarNr)
                    If hexPerkId > 0 Then
                        ' Check the corresponding perkCatId
                        perkCatId = Val(game.Data.StringListObj(perkStringlistID).GetData(0, hexPerkId, 8))
                        ' Example: CatId 0 and PerkId 5 count every zone hex with perk 5, whatever
                        ' its category. CatId 2 and PerkId 0 count every perk whose row has
                        ' category 2.
                        If (CatId < 1 Or CatId = perkCatId) AndAlso (PerkId < 1 Or PerkId = hexPerkId) Then
                            total = total + 1
                        End If
                    End If
                End If
            Next
        Next

        CheckHardcoded_ZoneHexPerks = total

    End Function


#End Region

End Class
