' Evaluates hardcoded event conditions for the regime whose turn it is, each function returning 1
' when its condition holds and 0 otherwise. Nearly every function reads that regime's id from
' game.Data.RegimeObj(game.Data.Turn) and resolves its tables by handing the "SE_Data" tag and a
' number to CheckStringlistID, then passing the result to GetStringListByID. Most checks scan
' table rows, parse cells with Val and CInt, and compare them with the regime id, with the level
' read for the character row given as instance1id, or with fixed values. Several checks run
' optional logic strings through CheckLogicStringStart, and CheckHardcodedIF_SetModelForOrg writes
' REGIMEID and ROUND into a table first and stores a per-character lastChoiceCount that its next
' full call compares against. CheckHardcodedIF_Faction_Job draws from RandyNumber, so its result
' can differ between calls on the same data.
Partial Public Class EventRelatedClass

#Region "Hardcoded Conditions"

    ''' <summary>
    ''' Returns 1 when Helper_GetNewOrgsPossibleList yields any entry; otherwise it returns success,
    ''' which nothing assigns and so keeps the Integer default of 0.
    ''' </summary>
    Public Function CheckHardcodedIF_NewOrg(ByVal storyID As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer) As Integer
        Dim success As Integer
        Dim tags As String = "SE_Data"

        Dim newOrgAbles As Boolean
        Dim zoneID As Integer

        Dim spreadID As Integer = game.Data.RegimeObj(game.Data.Turn).id

        ' Each table index comes from passing the "SE_Data" tag and a number to CheckStringlistID
        ' and its result to GetStringListByID; every check uses the same number for a same-named
        ' table, e.g. 184 for stringID_VarsAll.
        Dim stringID_RegimeID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 191, 0, 0))
        Dim stringID_CurrentRound As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 196, 0, 0))
        Dim stringID_CharLoc As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 123, 0, 0))
        Dim stringID_CharObjectivesCurrent As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 148, 0, 0))
        Dim stringID_CharActions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 144, 0, 0))
        Dim stringID_VarsAll As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 184, 0, 0))
        Dim stringID_VarsRegime As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 188, 0, 0))

        newOrgAbles = False
        Dim newOrgList = Helper_GetNewOrgsPossibleList()
        ' A Counter of -1 is read as an empty list, so a single possible org (Counter 0) is enough
        ' to return 1.
        If newOrgList.Counter > -1 Then
            Return 1
        End If
        Return success
    End Function


    ''' <summary>
    ''' Counts research rows tied to the character's level that the current regime still holds below
    ''' 100 in its specialist table, and returns 1 if at least one qualifies.
    ''' </summary>
    Public Function CheckHardcodedIF_ResearchObjective(ByVal storyID As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer) As Integer
        Dim success As Integer
        Dim researchID As Integer
        Dim researchLvl As Integer
        Dim facultyAssigned As Integer
        Dim facultyAssigned2 As Integer

        Dim eventStringList As New SimpleList

        Dim researchCount As Integer = 0
        Dim tags As String = "SE_Data"

        ' Id of the regime whose turn it is; the specialist lookup below is keyed by it, so the
        ' same character can pass on one regime's turn and fail on another's.
        Dim spreadID As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim stringID_RegimeID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 191, 0, 0))
        Dim stringID_CurrentRound As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 196, 0, 0))
        Dim stringID_CharLoc As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 123, 0, 0))
        Dim stringID_CharObjectivesCurrent As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 148, 0, 0))
        Dim stringID_CharActions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 144, 0, 0))
        Dim stringID_VarsAll As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 184, 0, 0))
        Dim stringID_VarsRegime As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 188, 0, 0))
        Dim stringID_Specialists As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 187, 0, 0))
        Dim stringID_ResearchCosts As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 190, 0, 0))


        Dim charid As Integer
        Dim charRow As Integer = instance1id
        Dim levelRequired As Integer

        ' The character's level comes from the VarsAll row keyed by charRow (the caller's
        ' instance1id) in column 0, taking column 1; the research rows below are matched against
        ' it.
        levelRequired = CInt(Val(game.Data.StringListObj(stringID_VarsAll).GetData(0, charRow, 1)))
        ' In each research cost row, column 0 is the research id, column 2 its level, and columns
        ' 3 and 4 hold two alternative values compared with the character's level.
        For i As Integer = 0 To game.Data.StringListObj(stringID_ResearchCosts).Length
            researchID = CInt(Val(game.Data.StringListObj(stringID_ResearchCosts).Data(i, 0)))
            researchLvl = CInt(Val(game.Data.StringListObj(stringID_ResearchCosts).Data(i, 2)))
            facultyAssigned = CInt(Val(game.Data.StringListObj(stringID_ResearchCosts).Data(i, 3)))
            facultyAssigned2 = CInt(Val(game.Data.StringListObj(stringID_ResearchCosts).Data(i, 4)))
            ' Either column may match; e.g. with a level of 7, a row holding 3 and 7 in columns 3
            ' and 4 passes.
            If facultyAssigned = levelRequired Or facultyAssigned2 = levelRequired Then
                ' Rows with no Specialists entry for the pair (research id, regime id) are
                ' skipped, so a missing entry never counts.
                If game.Data.StringListObj(stringID_Specialists).FindValue2(0, researchID.ToString, 1, spreadID.ToString) = True Then
                    Dim researchLvlCheck As Integer = CInt(Val(game.Data.StringListObj(stringID_Specialists).GetData2(0, researchID, 1, spreadID, 2)))
                    ' Levels 1 and 2 count the same way, when the stored value is below 100, and a
                    ' row with any other level never counts. For example, level 2 with a stored 40
                    ' counts, while a stored 100 does not.
                    If researchLvl = 1 Then
                        If researchLvlCheck < 100 Then
                            researchCount += 1
                        End If
                    ElseIf researchLvl = 2 Then
                        If researchLvlCheck < 100 Then
                            researchCount += 1
                        End If
                    End If
                End If
            End If
        Next
        ' One qualifying research row is enough to return 1.
        If researchCount > 0 Then
            Return 1
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Counts objective rows linked to the character's level whose logic string passes and whose
    ''' regime entry is active with nothing left, and returns 1 only when two or more qualify.
    ''' </summary>
    Public Function CheckHardcodedIF_OobObjective(ByVal storyID As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer) As Integer
        Dim success As Integer
        Dim oobID As Integer
        Dim objectiveID As Integer
        Dim oobPoints As Integer
        Dim oobLeft As Integer
        Dim eventStringList As New SimpleList


        Dim tags As String = "SE_Data"
        Dim chosenoob As String

        Dim spreadID As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim stringID_RegimeID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 191, 0, 0))
        Dim stringID_CurrentRound As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 196, 0, 0))
        Dim stringID_CharLoc As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 123, 0, 0))
        Dim stringID_CharObjectivesCurrent As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 148, 0, 0))
        Dim stringID_CharActions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 144, 0, 0))
        Dim stringID_VarsAll As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 184, 0, 0))
        Dim stringID_VarsRegime As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 188, 0, 0))
        Dim stringID_VarsTech As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 187, 0, 0))
        Dim stringID_ResearchCosts As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 190, 0, 0))
        Dim stringID_StringLists As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 236, 0, 0))
        Dim stringID_StringListsAvailable As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 238, 0, 0))
        Dim stringID_ColorsLocal As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 169, 0, 0))
        Dim stringID_ColorsRecruitable As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 168, 0, 0))

        Dim charid As Integer
        Dim charRow As Integer = instance1id
        Dim levelRequired As Integer
        Dim newObjective As Integer
        Dim choicesObjectiveID As Integer
        Dim choicesTotal As Integer
        Dim objectivesCounted As Integer
        Dim defaultValue As String


        ' The level is read the same way as in CheckHardcodedIF_ResearchObjective; rows match it
        ' through column 9 or column 10.
        levelRequired = CInt(Val(game.Data.StringListObj(stringID_VarsAll).GetData(0, charRow, 1)))

        ' In each row, column 0 is the objective id, column 5 an optional logic string, and
        ' columns 9 and 10 the two values compared with the level.
        For i As Integer = 0 To game.Data.StringListObj(stringID_StringLists).Length
            choicesObjectiveID = CInt(Val(game.Data.StringListObj(stringID_StringLists).Data(i, 0)))
            defaultValue = game.Data.StringListObj(stringID_StringLists).Data(i, 5)
            choicesTotal = CInt(Val(game.Data.StringListObj(stringID_StringLists).Data(i, 9)))
            oobLeft = CInt(Val(game.Data.StringListObj(stringID_StringLists).Data(i, 10)))
            If choicesTotal = levelRequired Or oobLeft = levelRequired Then
                ' success is reset to 1 on every matching row so that a failed logic string from
                ' an earlier row cannot carry over; an empty string adds no condition.
                success = 1
                If defaultValue.Length > 0 Then
                    ' CheckLogicStringStart evaluates the string with the ColorsRecruitable and
                    ' ColorsLocal tables, passed by ID; any result above 0 counts as passing.
                    success = CheckLogicStringStart(game.Data.StringListObj(stringID_ColorsRecruitable).ID, game.Data.StringListObj(stringID_ColorsLocal).ID, defaultValue, 0, Nothing)
                End If
                If success > 0 Then
                    ' Per-regime state lives in StringListsAvailable under the pair (objective id,
                    ' regime id); an objective without such a row is not counted.
                    If game.Data.StringListObj(stringID_StringListsAvailable).FindValue2(0, choicesObjectiveID.ToString, 1, spreadID.ToString) = True Then
                        Dim choicesStatus As Integer = CInt(Val(game.Data.StringListObj(stringID_StringListsAvailable).GetData2(0, choicesObjectiveID, 1, spreadID, 2)))
                        Dim choicesOOBleft As Integer = CInt(Val(game.Data.StringListObj(stringID_StringListsAvailable).GetData2(0, choicesObjectiveID, 1, spreadID, 4)))

                        ' Column 2 must be exactly 1 and column 4 below 1; e.g. status 1 with 0
                        ' left counts, while status 1 with 2 left does not.
                        If choicesStatus = 1 And choicesOOBleft < 1 Then
                            objectivesCounted += 1
                        End If
                    End If
                End If
            End If
        Next
        ' The threshold is more than one, so a single qualifying objective still returns 0 and two
        ' or more return 1.
        If objectivesCounted > 1 Then
            Return 1
        End If
        Return 0
    End Function


    ''' <summary>
    ''' Returns 1 when the regime has enough custom points for at least one eligible objective, for
    ''' characters at level 14 only; fromCharPopup bypasses the round gate but not the level test.
    ''' </summary>
    Public Function CheckHardcodedIF_CreateCustomOOB(ByVal storyID As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer, ByVal Optional fromCharPopup As Boolean = False) As Integer
        Dim success As Integer
        Dim oobID As Integer
        Dim objectiveID As Integer
        Dim oobPoints As Integer
        Dim oobLeft As Integer
        Dim eventStringList As New SimpleList

        Dim tags As String = "SE_Data"
        Dim chosenoob As String

        Dim spreadID As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim stringID_RegimeID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 191, 0, 0))
        Dim stringID_CurrentRound As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 196, 0, 0))
        Dim stringID_CharLoc As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 123, 0, 0))
        Dim stringID_CharObjectivesCurrent As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 148, 0, 0))
        Dim stringID_CharActions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 144, 0, 0))
        Dim stringID_VarsAll As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 184, 0, 0))
        Dim stringID_VarsRegime As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 188, 0, 0))
        Dim stringID_VarsTech As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 187, 0, 0))
        Dim stringID_ResearchCosts As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 190, 0, 0))
        Dim stringID_StringLists As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 236, 0, 0))
        Dim stringID_StringListsAvailable As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 238, 0, 0))
        Dim stringID_ColorsLocal As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 169, 0, 0))
        Dim stringID_ColorsRecruitable As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 168, 0, 0))
        Dim stringID_SpreadInfo As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 210, 0, 0))

        Dim charid As Integer
        Dim charRow As Integer = instance1id
        Dim levelRequired As Integer
        Dim newObjective As Integer
        Dim choicesObjectiveID As Integer
        Dim choicesTotal As Integer
        Dim oobCustomPoints As Integer
        Dim objectivesCounted As Integer
        Dim defaultValue As String
        Dim requiredLevel As Integer
        Dim nextCustomQuestion As Integer

        levelRequired = CInt(Val(game.Data.StringListObj(stringID_VarsAll).GetData(0, charRow, 1)))
        ' Both regime values come from SpreadInfo rows keyed by the regime id in column 0 and a
        ' name in column 1, with the value in column 2.
        oobCustomPoints = CInt(Val(game.Data.StringListObj(stringID_SpreadInfo).GetData2(0, spreadID, 1, "oobCustomPoints", 2)))
        nextCustomQuestion = CInt(Val(game.Data.StringListObj(stringID_SpreadInfo).GetData2(0, spreadID, 1, "nextCustomQuestion", 2)))

        ' Outside the character popup the check stays closed until game.Data.Round reaches
        ' nextCustomQuestion; e.g. with nextCustomQuestion 12, rounds 10 and 11 return 0 and round
        ' 12 proceeds.
        If fromCharPopup = False AndAlso game.Data.Round < nextCustomQuestion Then
            Return 0
        End If

        ' Only level 14 proceeds; unlike CheckHardcodedIF_OobObjective, the rows are not matched
        ' to the level afterwards but need column 2 equal to 4.
        If levelRequired <> 14 Then
            Return 0
        End If

        ' The column layout differs from CheckHardcodedIF_OobObjective: column 8 is read as the
        ' amount left, column 10 as the objective id, column 11 as the input to the point cost and
        ' column 26 as the oob id.
        For i As Integer = 0 To game.Data.StringListObj(stringID_StringLists).Length
            choicesObjectiveID = CInt(Val(game.Data.StringListObj(stringID_StringLists).Data(i, 0)))
            requiredLevel = CInt(Val(game.Data.StringListObj(stringID_StringLists).Data(i, 2)))
            defaultValue = game.Data.StringListObj(stringID_StringLists).Data(i, 5)
            choicesTotal = CInt(Val(game.Data.StringListObj(stringID_StringLists).Data(i, 9)))
            oobLeft = CInt(Val(game.Data.StringListObj(stringID_StringLists).Data(i, 8)))
            objectiveID = CInt(Val(game.Data.StringListObj(stringID_StringLists).Data(i, 10)))
            newObjective = CInt(Val(game.Data.StringListObj(stringID_StringLists).Data(i, 11)))
            oobID = CInt(Val(game.Data.StringListObj(stringID_StringLists).Data(i, 26)))

            ' Rows with an oob id of 31, and rows whose column 2 is not 4, are never counted.
            If oobID <> 31 Then
                If requiredLevel = 4 Then
                    success = 1
                    If defaultValue.Length > 0 Then
                        success = CheckLogicStringStart(game.Data.StringListObj(stringID_ColorsRecruitable).ID, game.Data.StringListObj(stringID_ColorsLocal).ID, defaultValue, 0, Nothing)
                    End If
                    If success > 0 Then
                        If game.Data.StringListObj(stringID_StringListsAvailable).FindValue2(0, choicesObjectiveID.ToString, 1, spreadID.ToString) = True Then
                            Dim choicesStatus As Integer = CInt(Val(game.Data.StringListObj(stringID_StringListsAvailable).GetData2(0, choicesObjectiveID, 1, spreadID, 2)))
                            Dim choicesOOBleft As Integer = CInt(Val(game.Data.StringListObj(stringID_StringListsAvailable).GetData2(0, choicesObjectiveID, 1, spreadID, 4)))

                            ' This is the reverse of CheckHardcodedIF_OobObjective: the regime
                            ' entry must be active (status 1) and still have something left in
                            ' column 4.
                            If choicesStatus = 1 And choicesOOBleft > 0 Then
                                ' Cost grows linearly with column 11: a value of 0 costs 80 points
                                ' and 10 costs 100, so with 95 custom points the first counts and
                                ' the second does not.
                                Dim pointsRequired As Integer = (newObjective * 2) + 80

                                If oobCustomPoints >= pointsRequired Then
                                    objectivesCounted += 1
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ' Any single affordable objective is enough to return 1.
        If objectivesCounted > 0 Then
            Return 1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Decides whether a character at level 13 has popup choices for the current regime, and
    ''' records how many it found so the next call can tell whether the count grew. With
    ''' onlyMultipleCheck set to 1 it only reports whether any choice exists.
    ''' </summary>
    Public Function CheckHardcodedIF_SetModelForOrg(ByVal storyID As Integer, ByVal instance1id As Integer, ByVal onlyMultipleCheck As Integer) As Integer
        Dim success As Integer
        Dim tags As String = "SE_Data"
        Dim charid As Integer
        Dim charRow As Integer = instance1id
        Dim newOrgAbles As Boolean
        Dim zoneID As Integer
        Dim levelRequired As Integer
        Dim orgTypeID As Integer
        Dim chosenOrgTemplate As String
        Dim count1 As Integer
        Dim count2 As Integer

        Dim spreadID As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim stringID_RegimeID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 191, 0, 0))
        Dim stringID_CurrentRound As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 196, 0, 0))
        Dim stringID_CharLoc As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 123, 0, 0))
        Dim stringID_CharObjectivesCurrent As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 148, 0, 0))
        Dim stringID_CharActions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 144, 0, 0))
        Dim stringID_VarsAll As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 184, 0, 0))
        Dim stringID_VarsRegime As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 188, 0, 0))
        Dim stringID_VarsTech As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 187, 0, 0))
        Dim stringID_ResearchCosts As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 190, 0, 0))
        Dim stringID_VarsPopupbuttons As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 225, 0, 0))
        Dim stringID_DefaultPopupbuttons As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 228, 0, 0))
        Dim stringID_ColorsLocal As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 169, 0, 0))
        Dim stringID_ColorsRecruitable As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 168, 0, 0))
        Dim stringID_CharActionsCurrent As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 186, 0, 0))
        Dim stringID_CharObjectivesAll As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 185, 0, 0))

        ' Any level other than 13 returns 0 before anything is written.
        levelRequired = CInt(Val(game.Data.StringListObj(stringID_VarsAll).GetData(0, charRow, 1)))
        If levelRequired <> 13 Then
            Return 0
        End If
        Dim choice1, choice2 As Integer
        Dim variable As String
        ' This is the count stored by the previous full run for this character, and the decision
        ' at the end compares it with the fresh count.
        Dim cachedChoice As Integer = CInt(Val(game.Data.StringListObj(stringID_CharActionsCurrent).GetData2(0, charRow, 1, "lastChoiceCount", 2)))
        ' REGIMEID and ROUND go into ColorsLocal before the loop, because this table's ID is
        ' handed to CheckLogicStringStart for every choice evaluated below.
        game.Data.StringListObj(stringID_ColorsLocal).SetData(0, "REGIMEID", 1, spreadID, False)
        game.Data.StringListObj(stringID_ColorsLocal).SetData(0, "ROUND", 1, game.Data.Round, False)

        ' Each row links a popup button (column 1) to a regime (column 2), and only buttons for
        ' the current regime are examined.
        For i As Integer = 0 To game.Data.StringListObj(stringID_DefaultPopupbuttons).Length
            choice1 = CInt(Val(game.Data.StringListObj(stringID_DefaultPopupbuttons).Data(i, 1)))
            choice2 = CInt(Val(game.Data.StringListObj(stringID_DefaultPopupbuttons).Data(i, 2)))
            If choice2 = spreadID Then
                ' The button's VarsPopupbuttons row supplies a logic string in column 6 and two
                ' values in columns 7 and 8, either of which must equal the level for the button
                ' to count.
                Dim defaultValue As Integer = CInt(Val(game.Data.StringListObj(stringID_VarsPopupbuttons).GetData(0, choice1, 7)))
                Dim defaultType As Integer = CInt(Val(game.Data.StringListObj(stringID_VarsPopupbuttons).GetData(0, choice1, 8)))
                variable = game.Data.StringListObj(stringID_VarsPopupbuttons).GetData(0, choice1, 6)
                success = 1
                If variable.Length > 0 Then
                    success = CheckLogicStringStart(game.Data.StringListObj(stringID_ColorsRecruitable).ID, game.Data.StringListObj(stringID_ColorsLocal).ID, variable, 0, Nothing)
                End If
                If success > 0 Then
                    If defaultValue = levelRequired Or defaultType = levelRequired Then
                        count1 += 1
                    End If
                End If
            End If
        Next
        ' The quick check returns here, before lastChoiceCount is updated, so it never disturbs
        ' the comparison made by a full run.
        If onlyMultipleCheck = 1 Then
            If count1 > 0 Then
                Return 1
            Else
                Return 0
            End If
        End If

        Dim realValue As Integer = 0
        ' Finds the first objective row for this character with objective id 5 and takes its
        ' column 4; with no such row, realValue stays 0.
        For i As Integer = 0 To game.Data.StringListObj(stringID_CharObjectivesAll).Length
            Dim objCharID As Integer = CInt(Val(game.Data.StringListObj(stringID_CharObjectivesAll).Data(i, 0)))
            If objCharID = charRow Then
                Dim objID As Integer = CInt(Val(game.Data.StringListObj(stringID_CharObjectivesAll).Data(i, 1)))
                If objID = 5 Then
                    Dim desiredTargetID As Integer = CInt(Val(game.Data.StringListObj(stringID_CharObjectivesAll).Data(i, 4)))
                    realValue = desiredTargetID
                    Exit For
                End If
            End If
        Next
        ' Holds the character's confirmDevelopment value from column 2; a value of 0 lets any
        ' available choice through.
        Dim objCount As Integer = CInt(Val(game.Data.StringListObj(stringID_CharActionsCurrent).GetData2(0, charRow, 1, "confirmDevelopment", 2)))
        ' The fresh count is stored before deciding, so the next full run compares against this
        ' call's count whatever the outcome.
        game.Data.StringListObj(stringID_CharActionsCurrent).SetData2(0, charRow, 1, "lastChoiceCount", 2, count1, True)
        ' VB gives And priority over Or, so this reads count1 > 0 and (objCount = 0 or
        ' (cachedChoice < count1 and realValue < 1)). For example, count1 3, objCount 2,
        ' cachedChoice 2 and realValue 0 return 1; the next call, with cachedChoice now 3, returns
        ' 0 unless objCount is 0 or the count rises again.
        If count1 > 0 AndAlso (objCount = 0 Or cachedChoice < count1 And realValue < 1) Then
            Return 1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns 1 when instance1id names a historical unit whose variable 61 is below 1 and whose
    ''' current unit is an HQ.
    ''' </summary>
    Public Function CheckHardcodedIF_AppointCommander(ByVal storyID As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer) As Integer
        Dim success As Integer
        Dim instance1type As Integer
        Dim tags As String = "SE_Data"
        Dim charid As Integer
        Dim charRow As Integer = instance1id
        Dim newOrgAbles As Boolean
        Dim zoneID As Integer
        Dim levelRequired As Integer
        Dim orgTypeID As Integer
        Dim chosenOrgTemplate As String
        Dim eventStringList As New SimpleList

        Dim spreadID As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim stringID_RegimeID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 191, 0, 0))
        Dim stringID_CurrentRound As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 196, 0, 0))
        Dim stringID_CharLoc As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 123, 0, 0))
        Dim stringID_CharObjectivesCurrent As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 148, 0, 0))
        Dim stringID_CharActions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 144, 0, 0))
        Dim stringID_VarsAll As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 184, 0, 0))
        Dim stringID_VarsRegime As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 188, 0, 0))

        ' Here instance1id is treated as a historical unit id rather than a character row, and -1
        ' is taken as not found.
        Dim historicalID As Integer = game.HandyFunctionsObj.GetHistoricalUnitByID(instance1id)
        If historicalID > -1 Then
            ' Variable 61 must be below 1 for the check to continue.
            Dim appointed As Integer = game.Data.HistoricalUnitObj(historicalID).GiveHisVarValue(61)
            If appointed < 1 Then
                ' A historical entry with no unit (-1), or whose unit is not an HQ, falls through
                ' to 0.
                Dim unitid As Integer = game.HandyFunctionsObj.GetUnitByHistorical(historicalID)
                If unitid > -1 AndAlso game.Data.UnitObj(unitid).IsHQ = True Then
                    Return 1
                End If
            End If
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Returns 1 for a character that has no positive entry in the CurrentRound lookup and a
    ''' positive city in CityCharLoc.
    ''' </summary>
    Public Function CheckHardcodedIF_AppointGov(ByVal storyID As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer) As Integer
        Dim success As Integer
        Dim instance1type As Integer
        Dim tags As String = "SE_Data"
        Dim charid As Integer
        Dim charRow As Integer = instance1id
        Dim newOrgAbles As Boolean
        Dim zoneID As Integer
        Dim levelRequired As Integer
        Dim orgTypeID As Integer
        Dim chosenOrgTemplate As String
        Dim eventStringList As New SimpleList

        Dim spreadID As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim stringID_RegimeID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 191, 0, 0))
        Dim stringID_CurrentRound As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 196, 0, 0))
        Dim stringID_CharLoc As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 123, 0, 0))
        Dim stringID_CityCharLoc As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 160, 0, 0))
        Dim stringID_CharObjectivesCurrent As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 148, 0, 0))
        Dim stringID_CharActions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 144, 0, 0))
        Dim stringID_VarsAll As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 184, 0, 0))
        Dim stringID_VarsRegime As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 188, 0, 0))

        ' GetData3 takes three key column/value pairs (column 5 = regime id, column 6 = 10, column
        ' 7 = the character) and returns column 0. CheckHardcodedIF_ZoneOrders makes the same
        ' lookup but needs a value above 0, so the two checks cannot both return 1 for the same
        ' character on the same data.
        Dim checkApp As Integer = CInt(Val(game.Data.StringListObj(stringID_CurrentRound).GetData3(5, spreadID, 6, 10, 7, instance1id, 0)))
        If checkApp < 1 Then
            ' The city comes from the CityCharLoc row keyed by the character and the name "city";
            ' a value of 0 or below means none.
            Dim cityid As Integer = CInt(Val(game.Data.StringListObj(stringID_CityCharLoc).GetData2(0, instance1id, 1, "city", 2)))
            If cityid > 0 Then
                Return 1
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns 1 when the character is located in the current regime's zone, has a positive duty
    ''' and has a positive CurrentRound entry.
    ''' </summary>
    Public Function CheckHardcodedIF_ZoneOrders(ByVal storyID As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer) As Integer

        Dim tags As String = "SE_Data"
        Dim eventStringList As New SimpleList


        Dim spreadID As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim stringID_RegimeID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 191, 0, 0))
        Dim stringID_CurrentRound As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 196, 0, 0))
        Dim stringID_CharLoc As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 123, 0, 0))
        Dim stringID_ZoneOrders As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 289, 0, 0))
        Dim stringID_CharActions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 144, 0, 0))
        Dim stringID_VarsAll As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 184, 0, 0))
        Dim stringID_VarsRegime As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 188, 0, 0))

        ' Column 8 of the character's CharLoc row is later compared with the regime id, and column
        ' 6 must be above 0.
        Dim charZone As Integer = CInt(Val(game.Data.StringListObj(stringID_CharLoc).GetData(0, instance1id, 8)))
        Dim charDuty As Integer = CInt(Val(game.Data.StringListObj(stringID_CharLoc).GetData(0, instance1id, 6)))

        Dim checkZoneOrders As Integer = CInt(Val(game.Data.StringListObj(stringID_CurrentRound).GetData3(5, spreadID, 6, 10, 7, instance1id, 0)))
        ' All three conditions must hold; e.g. a character in another regime's zone returns 0 even
        ' with an entry.
        If charZone = spreadID And charDuty > 0 And checkZoneOrders > 0 Then
            Return 1
        End If
        Return 0

    End Function

    ''' <summary>
    ''' Decides whether a faction event fires for the current regime. Any background row with a
    ''' positive success-rate parameter and a positive dynasty minimum returns 1 at once; otherwise
    ''' factions are weighted by their available leaders and random draws decide.
    ''' </summary>
    Public Function CheckHardcodedIF_Faction_Job(ByVal storyID As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer) As Integer
        Dim joinType As Integer
        Dim setForOrg As Integer
        Dim candidateID As Integer

        Dim eventStringList As New SimpleList

        Dim tags As String = "SE_Data"
        Dim spreadID As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim stringID_RegimeID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 191, 0, 0))
        Dim stringID_CurrentRound As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 196, 0, 0))
        Dim stringID_CharLoc As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 123, 0, 0))
        Dim stringID_ZoneOrders As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 289, 0, 0))
        Dim stringID_CharActions As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 144, 0, 0))
        Dim stringID_VarsAll As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 184, 0, 0))
        Dim stringID_VarsRegime As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 188, 0, 0))

        Dim stringID_Background As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 200, 0, 0))
        Dim stringID_BackgroundJoins As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 202, 0, 0))
        Dim stringID_FactionResistance As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 387, 0, 0))
        Dim stringID_Governments As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 397, 0, 0))
        Dim stringID_BackgroundJoinsAvail As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 398, 0, 0))
        Dim stringID_BackgroundJoinsCurrent As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 388, 0, 0))
        Dim stringID_SpreadInfo As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tags, 210, 0, 0))


        Dim specialSpreadAct As Integer

        Dim potentialFactions As New SimpleList

        Dim parametersSuccessRate As Integer
        Dim variable As String

        Dim joinFactionReq As Integer

        Dim totalLeaders As Integer
        Dim chosenID As Integer
        Dim availMembers As Integer
        Dim CharLocationID As Integer
        Dim locationID As Integer

        Dim currentGovOrgID As Integer
        ' In each background row, column 0 is the faction (join type) and column 3 the regime it
        ' belongs to; rows for other regimes are skipped.
        For i As Integer = 0 To game.Data.StringListObj(stringID_Background).Length
            ' availableLeaders restarts at 0 for each faction, so each entry added below holds
            ' only its own leaders.
            Dim availableLeaders As Integer = 0
            joinType = CInt(Val(game.Data.StringListObj(stringID_Background).Data(i, 0)))

            setForOrg = CInt(Val(game.Data.StringListObj(stringID_Background).Data(i, 3)))
            joinFactionReq = CInt(Val(game.Data.StringListObj(stringID_Background).Data(i, 11)))
            If setForOrg = spreadID Then
                ' totalLeaders is recounted for each faction, but the count does not depend on the
                ' faction, so every pass gives the same total.
                totalLeaders = 0
                ' A CurrentRound row counts as a leader when column 5 is the regime and column 6
                ' is 1, and as one of this faction's leaders when column 13 also equals the join
                ' type.
                For j As Integer = 0 To game.Data.StringListObj(stringID_CurrentRound).Length
                    CharLocationID = CInt(Val(game.Data.StringListObj(stringID_CurrentRound).Data(j, 5)))

                    If CharLocationID = spreadID Then
                        locationID = CInt(Val(game.Data.StringListObj(stringID_CurrentRound).Data(j, 6)))
                        If locationID = 1 Then
                            totalLeaders += 1
                            currentGovOrgID = CInt(Val(game.Data.StringListObj(stringID_CurrentRound).Data(j, 13)))
                            If currentGovOrgID = joinType Then

                                availableLeaders += 1
                            End If
                        End If
                    End If
                Next
                parametersSuccessRate = 0
                ' Column 16 is read only when the table's Width is at least 16; otherwise the
                ' parameter stays 0 and the random path is used.
                If game.Data.StringListObj(stringID_Background).Width >= 16 Then
                    parametersSuccessRate = CInt(Val(game.Data.StringListObj(stringID_Background).Data(i, 16)))
                End If


                If parametersSuccessRate > 0 Then
                    ' With a positive parameter, republicaObj.GetMinimumLeadersForDynasty decides,
                    ' and a positive result returns 1 before later factions are weighed or any
                    ' random draw is made.
                    Dim newvalXreq As Integer = republicaObj.GetMinimumLeadersForDynasty(joinType, True)
                    If newvalXreq > 0 Then
                        Return 1
                    End If
                End If


                ' The faction's weight is its available leaders times a random factor from
                ' RandyNumber.Next(10, 30), so a faction with no available leaders gets weight 0;
                ' the raw count goes in the third argument.
                potentialFactions.Add(joinType, availableLeaders * RandyNumber.Next(10, 30), availableLeaders, 0, 0, 0, 0, True, False)

            End If
        Next
        ' After sorting, only the entry at index 0 is examined, and its Id is the join type used
        ' to read column 5 of its Background row.
        potentialFactions.Sort()
        If potentialFactions.Counter > -1 Then
            Dim newOrgYoN As Integer = CInt(Val(game.Data.StringListObj(stringID_Background).GetData(0, potentialFactions.Id(0), 5)))
            ' The first draw from RandyNumber.Next(0, 125) must reach newOrgYoN, so a larger
            ' column-5 value makes the event rarer.
            If RandyNumber.Next(0, 125) >= newOrgYoN Then
                ' The share threshold is total leaders divided by the number of factions plus one,
                ' rounded down: 100 leaders and 3 factions (Counter 2) give 25, so a weight of 20
                ' passes. Both extra draws must also reach 60 or newOrgYoN, whichever is larger.
                If potentialFactions.Data1(0) < CInt(Math.Floor(totalLeaders / (potentialFactions.Counter + 2))) AndAlso RandyNumber.Next(0, 125) >= Math.Max(60, newOrgYoN) AndAlso RandyNumber.Next(0, 125) >= Math.Max(60, newOrgYoN) Then

                    Return 1
                ElseIf potentialFactions.Data1(0) < 2 AndAlso RandyNumber.Next(0, 125) >= Math.Max(60, newOrgYoN) AndAlso RandyNumber.Next(0, 125) >= Math.Max(60, newOrgYoN) Then

                    ' This is the fallback when the share test fails: a weight of 0 or 1, such as
                    ' a faction with no available leaders, still passes with two fresh draws
                    ' against the same floor. Because AndAlso short-circuits, each draw is made
                    ' only if the conditions before it held.
                    Return 1
                End If
            End If
        End If
        Return 0
    End Function

#End Region

End Class
