' Builds three story dialogs for the regime whose turn it is, each tied to the character passed as
' instance1id and to that character's town. The dialogs let the player pick a research target,
' pick an OOB operationalisation target, or pick a formation type to customize. Each method
' resolves its SE_Data string lists and scans one list for candidate rows, checking town ids in
' the first two dialogs. It keeps rows that pass the regime's history row and any logic condition,
' and collects them in a SimpleList. It then writes hidden STORYID and INSTANCE1ID values, an
' intro, a message and one button per candidate, all wired to the same SE_Present event, and
' closes with an extro text.
Partial Public Class EventRelatedClass


#Region "Hardcoded_Stories_Section_part3"

#Region "Hardcoded_StorySection"
    ''' <summary>
    ''' Lists research fields linked to the character's town that this regime has a history row for
    ''' with fewer than 100 points. It offers Keep Target, New Target and No Target buttons whose
    ''' CHOICE value is the field id, or -1 for none.
    ''' </summary>
    Public Sub ExecHardcodedStory_SetResearchObjective(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        'set objective. Only 1 objective counts at once in time

        Dim stringListName As String = "SE_Data"
        Dim FF As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        Dim regimeRow As Integer
        ' The id of the regime whose turn it is; it keys every history lookup and character search
        ' below.
        regimeRow = game.Data.RegimeObj(game.Data.Turn).id
        regimeRow = game.Data.RegimeObj(game.Data.Turn).id

        Dim seriesLine As Integer
        ' Each SE_Data entry is turned into an index into game.Data.StringListObj; most of the
        ' same lists are resolved again in the other two methods.
        seriesLine = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 191, 0, 0)) 'SE_DataStringList id, seriesdetails
        Dim entryLineCharacter As Integer
        entryLineCharacter = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 196, 0, 0)) 'SeriesDetail id legend
        Dim seriesLine2 As Integer
        seriesLine2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 204, 0, 0)) 'SE_DataStringList id, seriesdetails
        seriesLine = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 191, 0, 0))
        entryLineCharacter = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 196, 0, 0))
        Dim mainLineTownTypes As Integer
        mainLineTownTypes = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 123, 0, 0)) 'SE_DataStringList id
        Dim mainLineResources As Integer
        mainLineResources = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 148, 0, 0)) 'SE_DataStringList id
        Dim taskDetailsLine As Integer
        taskDetailsLine = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 144, 0, 0)) 'SE_DataStringList id
        Dim mainLineTown As Integer
        mainLineTown = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 184, 0, 0)) 'SE_DataStringList id
        Dim mainLineResearch As Integer
        mainLineResearch = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 185, 0, 0)) 'SE_DataStringList id
        Dim mainLineTechnology As Integer
        mainLineTechnology = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 189, 0, 0)) 'SE_DataStringList id
        Dim mainLineTownNames As Integer
        mainLineTownNames = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 188, 0, 0)) 'SE_DataStringList id
        Dim mainLineHistory As Integer
        mainLineHistory = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 187, 0, 0)) 'SE_DataStringList id
        Dim mainLineKnowledges As Integer
        mainLineKnowledges = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 190, 0, 0)) 'SE_DataStringList id
        mainLineHistory = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 187, 0, 0))
        mainLineKnowledges = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 190, 0, 0))

        Dim villageId As Integer
        Dim villageName As String
        Dim charNr1 As Integer

        Dim characterName As String
        Dim characterSurname As String
        Dim characterFullName As String

        Dim j As Integer

        Dim eventId As Integer
        Dim levelNr As Integer

        Dim questEvent As Boolean
        Dim linkedChar As Integer
        Dim actCaptainId As Integer
        Dim text As String
        Dim text2 As String
        Dim yPos As Integer

        Dim candidateTaskId As Integer
        Dim candidateType As Integer
        Dim candidateLeaderId As Integer
        Dim candidateTownId As Integer
        Dim tmpInt6 As Integer
        Dim candidatePoints As Integer
        Dim tmpStr0 As String

        Dim possibleObjectives As SimpleList

        charNr1 = instance1id

        ' The town row keyed by the character gives the town id, which decides which knowledge
        ' rows count as local.
        villageId = CInt(Val(game.Data.StringListObj(mainLineTown).GetData(0, charNr1, 1)))

        ' The current research target is column 4 of the research row keyed by this character and
        ' the value 4; a value below 1 means no target is set.
        Dim currentTargetId As Integer = CInt(Val(game.Data.StringListObj(mainLineResearch).GetData2(0, charNr1, 1, 4, 4)))

        'find possible Objectives
        Dim defaultTargetId As Integer = 0
        possibleObjectives = New SimpleList
        ' Walks the knowledge list to collect candidate fields; a row qualifies only through the
        ' town match, the regime's history row and the points cap below.
        For j = 0 To game.Data.StringListObj(mainLineKnowledges).Length
            candidateTaskId = CInt(Val(game.Data.StringListObj(mainLineKnowledges).Data(j, 0))) 'tasks id
            candidateType = CInt(Val(game.Data.StringListObj(mainLineKnowledges).Data(j, 2))) 'tasks tasktype
            candidateLeaderId = CInt(Val(game.Data.StringListObj(mainLineKnowledges).Data(j, 3))) 'tasks leaderid linked to char object
            candidateTownId = CInt(Val(game.Data.StringListObj(mainLineKnowledges).Data(j, 4))) 'tasks town


            ' When a task names both a leader and a town, the town list is searched for a row
            ' keyed by this regime and that leader. If column 0 there is positive, the task's town
            ' link is cleared unless the task is the current target, so it can then match only
            ' through its leader id.
            If candidateLeaderId > 0 And candidateTownId > 0 Then
                tmpInt6 = CInt(Val(game.Data.StringListObj(mainLineTown).GetData2(2, regimeRow, 1, candidateLeaderId, 0))) 'if char is not from same regime as the task, dont allow it
                If tmpInt6 > 0 Then
                    If currentTargetId <> candidateTaskId Then
                        candidateTownId = 0
                    End If
                End If
            End If
            ' A task matches when its leader id or its (possibly cleared) town id equals this
            ' character's town.
            If candidateLeaderId = villageId Or candidateTownId = villageId Then
                ' Only fields the regime already has a history row for are offered; column 2 of
                ' that row holds the accumulated points.
                If game.Data.StringListObj(mainLineHistory).FindValue2(0, candidateTaskId.ToString, 1, regimeRow.ToString) = True Then
                    candidatePoints = CInt(Val(game.Data.StringListObj(mainLineHistory).GetData2(0, candidateTaskId, 1, regimeRow, 2)))
                    ' Types 1 and 2 are handled alike and any other type is ignored. A field at
                    ' 100 points or more drops out, so 99 is listed and 100 is not. The points
                    ' become the list weight shown later.
                    If candidateType = 1 Then
                        If candidatePoints < 100 Then
                            possibleObjectives.Add(candidateTaskId, candidatePoints, 0, 0, 0, 0, 0, True, False)
                        End If
                    ElseIf candidateType = 2 Then
                        If candidatePoints < 100 Then
                            possibleObjectives.Add(candidateTaskId, candidatePoints, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If
                End If
            End If
        Next

        ' Fallback speaker, used when the town has no leader of its own.
        actCaptainId = Helper_GetCharacterId(regimeRow, 8, 0, 0, -1) 'leader of all tasks which has no leader

        questEvent = False

        ' When no town leader is found (id below 1), the captain speaks instead and questEvent is
        ' set.
        linkedChar = Helper_GetCharacterId(regimeRow, 5, charNr1, 0, -1) 'villageleader

        villageName = game.Data.StringListObj(mainLineTownNames).GetData(0, villageId, 1)
        If linkedChar < 1 Then 'overtake the leader of HQ
            linkedChar = actCaptainId
            questEvent = True
        End If


        ' Name parts come from the speaker's row in the character list; the full name is first
        ' name, a space, then surname.
        tmpStr0 = game.Data.StringListObj(entryLineCharacter).GetData(0, linkedChar, 2) 'rank
        text2 = game.Data.StringListObj(entryLineCharacter).GetData(0, linkedChar, 3) 'firstname
        characterSurname = game.Data.StringListObj(entryLineCharacter).GetData(0, linkedChar, 4)
        characterName = Helper_GetCharacterJobTitle(linkedChar, False, False)
        characterFullName = text2 & " " & characterSurname

        ' The story and instance ids travel with the dialog as hidden values beside the buttons.
        IO_AddHidden("STORYID", storyId)
        IO_AddHidden("INSTANCE1ID", instance1id)

        ' The intro title is the town name followed by the words research objective.
        text = villageName & " research objective"
        Helper_TextIntro(text, 1, charNr1, 0)
        characterFullName = text2 & " " & characterSurname

        ' Layout starts at a fixed y of 100 here; the other two methods take their start y from
        ' the intro's return value.
        yPos = 100
        text = "Sir," & vbCrLf & vbCrLf
        ' With a target set, its name is read from column 1 of the knowledge list and the message
        ' grows by a line, so later content moves down 20.
        If currentTargetId < 1 Then
            text = text & "We would like you to choose our research target. "
        Else
            tmpStr0 = game.Data.StringListObj(mainLineKnowledges).GetData(0, currentTargetId, 1)
            text = text & "We would like you to confirm or change our current research target, which is '" & tmpStr0 & "'."
            yPos = yPos + 20
        End If

        IO_AddText(text, 0, yPos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        yPos = yPos + 60


        'New Objectives
        yPos = yPos + 40

        ' Every button in this dialog fires the same SE_Present event; only the button value tells
        ' the choices apart.
        eventId = CheckGetEventByLib("SE_Present", 517, 0, 0)
        tmpInt6 = 0
        levelNr = 1

        'levels
        Do
            ' Two passes over the candidates: pass 1 shows only the current target with Keep
            ' Target, and pass 2 shows every other field with New Target. VB gives And priority
            ' over Or, so with current target 7 and candidates 3, 7 and 9, pass 1 lists 7 and pass
            ' 2 lists 3 then 9. If the current target is not a candidate, for example because it
            ' reached 100 points, no Keep button appears.
            For j = 0 To possibleObjectives.Counter
                If levelNr = 1 And currentTargetId = possibleObjectives.Id(j) Or levelNr = 2 And currentTargetId <> possibleObjectives.Id(j) Then
                    tmpStr0 = game.Data.StringListObj(mainLineKnowledges).GetData(0, possibleObjectives.Id(j), 1)
                    ' Column 9 of the field's row becomes the button's description text.
                    text2 = game.Data.StringListObj(mainLineKnowledges).GetData(0, possibleObjectives.Id(j), 9)
                    text = "Research field: " & tmpStr0
                    If currentTargetId = possibleObjectives.Id(j) Then
                        text = text & ", CURRENT RESEARCH TARGET"
                    End If
                    ' Points are printed only when above zero, so a field with a history row of 0
                    ' points shows just its name.
                    If possibleObjectives.Weight(j) > 0 Then text = text & ", Research points: " & possibleObjectives.Weight(j).ToString
                    IO_AddText(text, 0, yPos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    yPos = yPos + 22

                    If levelNr = 1 Then IO_AddButton("Keep Target", 0, yPos, 220, "CHOICE", possibleObjectives.Id(j), tmpInt6, text2, eventId, 0)
                    If levelNr = 2 Then IO_AddButton("New Target", 0, yPos, 220, "CHOICE", possibleObjectives.Id(j), tmpInt6, text2, eventId, 0)
                    yPos = yPos + 50
                End If
            Next
            levelNr = levelNr + 1
        Loop While levelNr <= 2

        'finish
        text = "Or research nothing at all..."

        ' This is the description passed to the No Target button below.
        text2 = "Setting no target means that the BP will be transferred to the discovery task."
        IO_AddText(text, 0, yPos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        yPos = yPos + 22

        ' Value -1 stands for choosing no target, as opposed to a field id.
        IO_AddButton("No Target", 0, yPos, 220, "CHOICE", -1, tmpInt6, text2, eventId, 0)

        yPos = yPos + 50
        ' The extro text closes the dialog below the last button.
        text = Helper_TextExtro(1, charNr1)


        IO_AddText(text, 0, yPos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
    End Sub

    ''' <summary>
    ''' Offers custom OOB entries tied to the character's town whose condition holds and whose
    ''' regime history row has column 2 equal to 1 and column 4 below 1. Each entry is shown with
    ''' its scaled BP value, and the current target comes first.
    ''' </summary>
    Public Sub ExecHardcodedStory_SetOobObjective(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim stringListName As String = "SE_Data"
        Dim FF As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        Dim regimeRow As Integer
        regimeRow = game.Data.RegimeObj(game.Data.Turn).id
        regimeRow = game.Data.RegimeObj(game.Data.Turn).id

        Dim seriesLine As Integer
        seriesLine = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 191, 0, 0)) 'SE_DataStringList id, seriesdetails
        Dim entryLineCharacter As Integer
        entryLineCharacter = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 196, 0, 0)) 'SeriesDetail id legend
        Dim seriesLine2 As Integer
        seriesLine2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 204, 0, 0)) 'SE_DataStringList id, seriesdetails
        seriesLine = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 191, 0, 0))
        entryLineCharacter = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 196, 0, 0))
        Dim mainLineTownTypes As Integer
        mainLineTownTypes = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 123, 0, 0)) 'SE_DataStringList id
        Dim mainLineResources As Integer
        mainLineResources = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 148, 0, 0)) 'SE_DataStringList id
        Dim taskDetailsLine As Integer
        taskDetailsLine = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 144, 0, 0)) 'SE_DataStringList id
        Dim mainLineTown As Integer
        mainLineTown = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 184, 0, 0)) 'SE_DataStringList id
        Dim mainLineResearch As Integer
        mainLineResearch = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 185, 0, 0)) 'SE_DataStringList id
        Dim mainLineTechnology As Integer
        mainLineTechnology = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 189, 0, 0)) 'SE_DataStringList id
        Dim mainLineTownNames As Integer
        mainLineTownNames = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 188, 0, 0)) 'SE_DataStringList id
        Dim mainLineHistory As Integer
        mainLineHistory = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 187, 0, 0)) 'SE_DataStringList id
        Dim mainLineKnowledges As Integer
        mainLineKnowledges = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 190, 0, 0)) 'SE_DataStringList id
        mainLineHistory = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 187, 0, 0))
        mainLineKnowledges = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 190, 0, 0))
        Dim mainLineCustomOOB As Integer
        mainLineCustomOOB = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 236, 0, 0)) 'SE_DataStringList id
        Dim mainLineOobHistory As Integer
        mainLineOobHistory = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 238, 0, 0)) 'SE_DataStringList id
        Dim taskLine As Integer
        taskLine = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 169, 0, 0)) 'SE_DataStringList id
        Dim mainLineChaos As Integer
        mainLineChaos = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 168, 0, 0)) 'SE_DataStringList id

        Dim villageId As Integer
        Dim villageName As String
        Dim charNr1 As Integer

        Dim j As Integer

        Dim eventId As Integer
        Dim levelNr As Integer

        Dim currentTargetId As Integer
        Dim text As String
        Dim text2 As String
        Dim yPos As Integer

        Dim candidateOobId As Integer
        Dim tmpInt2 As Integer
        Dim tmpInt3 As Integer
        Dim tmpInt4 As Integer
        Dim tmpInt5 As Integer
        Dim tmpInt6 As Integer
        Dim tmpInt8 As Integer
        Dim oobCondition As String

        Dim possibleObjectives As SimpleList

        charNr1 = instance1id

        ' The character's town id is matched against columns 9 and 10 of each OOB row.
        villageId = CInt(Val(game.Data.StringListObj(mainLineTown).GetData(0, charNr1, 1)))

        'find possible Objectives
        possibleObjectives = New SimpleList
        ' Candidate OOB rows: column 0 is the id, column 5 an optional condition string, and
        ' columns 9 and 10 two town ids, either of which may match.
        For j = 0 To game.Data.StringListObj(mainLineCustomOOB).Length
            candidateOobId = CInt(Val(game.Data.StringListObj(mainLineCustomOOB).Data(j, 0))) 'id
            oobCondition = game.Data.StringListObj(mainLineCustomOOB).Data(j, 5)
            tmpInt3 = CInt(Val(game.Data.StringListObj(mainLineCustomOOB).Data(j, 9)))
            tmpInt4 = CInt(Val(game.Data.StringListObj(mainLineCustomOOB).Data(j, 10)))
            If tmpInt3 = villageId Or tmpInt4 = villageId Then
                tmpInt5 = 1
                ' An empty condition counts as weight 1; otherwise the logic evaluator's result
                ' decides, and only a positive result keeps the row.
                If oobCondition.Length > 0 Then tmpInt5 = CheckLogicStringStart(game.Data.StringListObj(mainLineChaos).ID, game.Data.StringListObj(taskLine).ID, oobCondition, 0, Nothing) 'returns weight as value for prob selection

                If tmpInt5 > 0 Then
                    ' The regime must have a history row for this OOB, with column 2 equal to 1
                    ' and column 4 below 1, for the entry to be offered.
                    If game.Data.StringListObj(mainLineOobHistory).FindValue2(0, candidateOobId.ToString, 1, regimeRow.ToString) = True Then
                        tmpInt2 = CInt(Val(game.Data.StringListObj(mainLineOobHistory).GetData2(0, candidateOobId, 1, regimeRow, 2)))
                        tmpInt8 = CInt(Val(game.Data.StringListObj(mainLineOobHistory).GetData2(0, candidateOobId, 1, regimeRow, 4)))
                        If tmpInt2 = 1 And tmpInt8 < 1 Then
                            ' From here tmpInt2 holds the OOB's BP value instead of the history
                            ' flag.
                            tmpInt2 = CInt(Val(game.Data.StringListObj(mainLineCustomOOB).Data(j, 11))) 'bp value

                            'level knowledge
                            tmpInt6 = game.Data.StringListObj(mainLineOobHistory).GetData2Count(1, regimeRow, 4, 1)
                            ' tmpInt6 is the regime's count of history rows with column 4 equal to
                            ' 1. It is divided by 10, rounded to Integer by VB's banker's rounding
                            ' and floored at 1, then BP is multiplied by its square root and
                            ' rounded again. For example, BP 50 with 40 rows gives 4, square root
                            ' 2, BP 100. With 25 rows, 2.5 rounds to 2 and 50 x 1.414 gives 71.
                            ' Below 15 rows the factor stays 1.
                            tmpInt6 = tmpInt6 / 10
                            If tmpInt6 < 1 Then tmpInt6 = 1
                            tmpInt2 = tmpInt2 * Math.Sqrt(tmpInt6)

                            possibleObjectives.Add(candidateOobId, tmpInt2, 0, 0, 0, 0, 0, True, False)
                        End If
                    End If
                End If
            End If
        Next

        ' The current operationalisation target is column 4 of the research row keyed by this
        ' character and the value 6; below 1 means none.
        currentTargetId = CInt(Val(game.Data.StringListObj(mainLineResearch).GetData2(0, charNr1, 1, 6, 4)))

        villageName = game.Data.StringListObj(mainLineTownNames).GetData(0, villageId, 1)

        IO_AddHidden("STORYID", storyId)
        IO_AddHidden("INSTANCE1ID", instance1id)

        ' Here the intro's return value sets the start y for the message.
        yPos = Helper_TextIntro("Set OOB operationalisation", 1, charNr1, 0)

        text2 = "Sir," & vbCrLf & vbCrLf
        If currentTargetId < 1 Then
            text2 = text2 & "We would like you to choose our OOB operationalisation objective. "
        Else
            text = game.Data.StringListObj(mainLineCustomOOB).GetData(0, currentTargetId, 1)
            text2 = text2 & "We would like you to confirm or change our current OOB operationalisation target, which is '" & text & "'."
            yPos = yPos + 20
        End If

        IO_AddText(text2, 0, yPos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        yPos = yPos + 60


        'New Objectives
        yPos = yPos + 40

        ' One SE_Present event serves all buttons in this dialog.
        eventId = CheckGetEventByLib("SE_Present", 517, 0, 0)
        tmpInt5 = 0
        levelNr = 1

        'levels
        Do
            ' Same two-pass ordering as the research dialog: the current target first with Keep
            ' Target, then the rest with New Target.
            For j = 0 To possibleObjectives.Counter
                If levelNr = 1 And currentTargetId = possibleObjectives.Id(j) Or levelNr = 2 And currentTargetId <> possibleObjectives.Id(j) Then
                    text = game.Data.StringListObj(mainLineCustomOOB).GetData(0, possibleObjectives.Id(j), 1)
                    text2 = "OOB: " & text
                    If currentTargetId = possibleObjectives.Id(j) Then
                        text2 = text2 & ", CURRENT OPERATIONALISATION TARGET"
                    End If
                    ' The scaled BP from the scan is shown when above zero.
                    If possibleObjectives.Weight(j) > 0 Then text2 = text2 & ", BP: " & possibleObjectives.Weight(j).ToString

                    IO_AddText(text2, 0, yPos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    yPos = yPos + 22

                    ' Keep Target carries 0 as its value while New Target carries the OOB id, so
                    ' the handler receives 0 when the target is left unchanged.
                    If levelNr = 1 Then IO_AddButton("Keep Target", 0, yPos, 220, "CHOICE", 0, tmpInt5, "Change research target to " & text, eventId, 0)
                    If levelNr = 2 Then IO_AddButton("New Target", 0, yPos, 220, "CHOICE", possibleObjectives.Id(j), tmpInt5, "Change research target to " & text, eventId, 0)
                    yPos = yPos + 50
                End If
            Next
            levelNr = levelNr + 1
        Loop While levelNr <= 2

        'finish
        text2 = Helper_TextExtro(1, charNr1)


        ' The extro text closes the dialog; unlike the research dialog, there is no option for
        ' choosing no target.
        IO_AddText(text2, 0, yPos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
    End Sub

    ''' <summary>
    ''' Lists type-4 custom OOB entries the regime holds that have a related type-2 row, each with a
    ''' CP cost. Entries the regime can afford get a CHOICE button, and the rest get a VERSION
    ''' button with no event. Entries are laid out in two columns, followed by a postpone option.
    ''' </summary>
    Public Sub ExecHardcodedStory_CreateCustomOOB(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim stringListName As String = "SE_Data"
        Dim FF As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        Dim regimeRow As Integer
        regimeRow = game.Data.RegimeObj(game.Data.Turn).id
        regimeRow = game.Data.RegimeObj(game.Data.Turn).id

        Dim seriesLine As Integer
        seriesLine = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 191, 0, 0)) 'SE_DataStringList id, seriesdetails
        Dim entryLineCharacter As Integer
        entryLineCharacter = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 196, 0, 0)) 'SeriesDetail id legend
        Dim seriesLine2 As Integer
        seriesLine2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 204, 0, 0)) 'SE_DataStringList id, seriesdetails
        seriesLine = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 191, 0, 0))
        entryLineCharacter = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 196, 0, 0))
        Dim mainLineTownTypes As Integer
        mainLineTownTypes = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 123, 0, 0)) 'SE_DataStringList id
        Dim mainLineResources As Integer
        mainLineResources = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 148, 0, 0)) 'SE_DataStringList id
        Dim taskDetailsLine As Integer
        taskDetailsLine = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 144, 0, 0)) 'SE_DataStringList id
        Dim mainLineTown As Integer
        mainLineTown = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 184, 0, 0)) 'SE_DataStringList id
        Dim mainLineResearch As Integer
        mainLineResearch = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 185, 0, 0)) 'SE_DataStringList id
        Dim mainLineTechnology As Integer
        mainLineTechnology = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 189, 0, 0)) 'SE_DataStringList id
        Dim mainLineTownNames As Integer
        mainLineTownNames = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 188, 0, 0)) 'SE_DataStringList id
        Dim mainLineHistory As Integer
        mainLineHistory = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 187, 0, 0)) 'SE_DataStringList id
        Dim mainLineKnowledges As Integer
        mainLineKnowledges = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 190, 0, 0)) 'SE_DataStringList id
        mainLineHistory = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 187, 0, 0))
        mainLineKnowledges = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 190, 0, 0))
        Dim mainLineCustomOOB As Integer
        mainLineCustomOOB = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 236, 0, 0)) 'SE_DataStringList id
        Dim mainLineOobHistory As Integer
        mainLineOobHistory = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 238, 0, 0)) 'SE_DataStringList id
        Dim taskLine As Integer
        taskLine = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 169, 0, 0)) 'SE_DataStringList id
        Dim mainLineChaos As Integer
        mainLineChaos = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 168, 0, 0)) 'SE_DataStringList id
        Dim mainLineRegimeData As Integer
        mainLineRegimeData = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringListName, 210, 0, 0)) 'SE_DataStringList id

        Dim villageId As Integer
        Dim villageName As String
        Dim charNr1 As Integer

        Dim parentTitle As String
        Dim secondTitle As String

        Dim j As Integer

        Dim eventId As Integer

        Dim currentTargetId As Integer
        Dim pointsValue As Integer
        Dim text As String
        Dim firstTitle As String
        Dim yPos As Integer
        Dim bpValue As Integer
        Dim val2 As Integer
        Dim val3 As Integer
        Dim val4 As Integer
        Dim upgradeLevel As Integer
        Dim levelFactor As Integer
        Dim secondRequirement As Integer
        Dim costValue As Integer
        Dim reqFlag As Integer

        Dim tmpInt0 As Integer
        Dim candidateOobId As Integer
        Dim candidateType As Integer
        Dim tmpInt3 As Integer
        Dim oobCondition As String

        charNr1 = instance1id

        villageId = CInt(Val(game.Data.StringListObj(mainLineTown).GetData(0, charNr1, 1)))

        ' Customization points available to the regime are column 2 of the regime data row keyed
        ' by this regime and "oobCustomPoints".
        pointsValue = CInt(Val(game.Data.StringListObj(mainLineRegimeData).GetData2(0, regimeRow, 1, "oobCustomPoints", 2)))


        'find possible Objectives
        Dim possibleObjectives As SimpleList = New SimpleList
        ' Per row: column 2 is the type, 5 the condition, 11 the BP value and 30 an upgrade level.
        ' Only type 4 rows whose column 26 is not 31 are considered.
        With game.Data.StringListObj(mainLineCustomOOB)

            For j = 0 To .Length
                candidateOobId = CInt(Val(.Data(j, 0)))
                candidateType = CInt(Val(.Data(j, 2)))
                oobCondition = .Data(j, 5)
                val3 = CInt(Val(.Data(j, 9)))
                val4 = CInt(Val(.Data(j, 10)))
                bpValue = CInt(Val(.Data(j, 11)))
                val2 = CInt(Val(.Data(j, 26)))
                upgradeLevel = CInt(Val(.Data(j, 30)))
                If candidateType = 4 And val2 <> 31 Then

                    tmpInt0 = 1
                    ' As in the objective dialog, an empty condition gives weight 1 and only a
                    ' positive evaluator result keeps the row.
                    If oobCondition.Length > 0 Then tmpInt0 = CheckLogicStringStart(game.Data.StringListObj(mainLineChaos).ID, game.Data.StringListObj(taskLine).ID, oobCondition, 0, Nothing) 'returns weight as value for prob selection

                    If tmpInt0 > 0 Then
                        If game.Data.StringListObj(mainLineOobHistory).FindValue2(0, candidateOobId.ToString, 1, regimeRow.ToString) = True Then
                            ' The history row must have column 2 equal to 1 and, unlike the
                            ' objective dialog, column 4 above 0. currentTargetId is reused here
                            ' to hold the scaled BP.
                            currentTargetId = CInt(Val(game.Data.StringListObj(mainLineOobHistory).GetData2(0, candidateOobId, 1, regimeRow, 2)))
                            tmpInt3 = CInt(Val(game.Data.StringListObj(mainLineOobHistory).GetData2(0, candidateOobId, 1, regimeRow, 4)))
                            If currentTargetId = 1 And tmpInt3 > 0 Then
                                currentTargetId = CInt(Val(game.Data.StringListObj(mainLineCustomOOB).Data(j, 11))) 'bp value

                                'level knowledge
                                levelFactor = game.Data.StringListObj(mainLineOobHistory).GetData2Count(1, regimeRow, 4, 1)
                                ' Same square-root scaling as the objective dialog; for example,
                                ' BP 20 with 40 matching rows becomes 40.
                                levelFactor = levelFactor / 10
                                If levelFactor < 1 Then levelFactor = 1
                                currentTargetId = currentTargetId * Math.Sqrt(levelFactor)

                                ' tmpInt0 is reused for the id of the row whose column 3 names
                                ' this OOB and whose column 2 is 2; secondRequirement does the
                                ' same for column 2 equal to 3. These rows supply the titles shown
                                ' later.
                                tmpInt0 = CInt(Val(game.Data.StringListObj(mainLineCustomOOB).GetData2(3, candidateOobId, 2, 2, 0)))
                                secondRequirement = CInt(Val(game.Data.StringListObj(mainLineCustomOOB).GetData2(3, candidateOobId, 2, 3, 0)))
                                ' Cost in CP is four times BP, multiplied by upgrade level plus
                                ' one when that level is positive, and never below 80. For
                                ' example, BP 15 gives 60, which is raised to 80; BP 30 at level 2
                                ' gives 120 x 3 = 360.
                                costValue = bpValue * 4
                                If upgradeLevel > 0 Then costValue = costValue * (upgradeLevel + 1) 'upgradecosts
                                If costValue < 80 Then costValue = 80

                                ' Without a type-2 row the entry is not offered. The list stores
                                ' the scaled BP as weight, the two row ids as Data1 and Data2, and
                                ' the cost as Data3.
                                If tmpInt0 > 0 Then
                                    possibleObjectives.Add(candidateOobId, currentTargetId, tmpInt0, secondRequirement, costValue, 0, 0, True, False)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End With


        villageName = game.Data.StringListObj(mainLineTownNames).GetData(0, villageId, 1)

        IO_AddHidden("STORYID", storyId)
        IO_AddHidden("INSTANCE1ID", instance1id)

        yPos = Helper_TextIntro("Create Custom Formation Type", 1, charNr1, 0)

        text = "Sir," & vbCrLf & vbCrLf
        text = text & "We would like you to choose a Formation Type you want to customize." & vbCrLf & "Keep in mind this will add a new Formation Type." & vbCrLf & "The original used for customization will be kept as it is."

        text = text & vbCrLf & vbCrLf
        text = text & "We have " & pointsValue.ToString & " Customization Points (CP) available."

        yPos = yPos + 20
        ' The height returned for the message moves the layout below it, with 20 of spacing on
        ' each side.
        yPos = yPos + IO_AddTextAndReturnHeight(text, 0, yPos, 800, IO_ColNr.Black, IO_FontNr.Regular)
        yPos = yPos + 20
        eventId = CheckGetEventByLib("SE_Present", 517, 0, 0)
        tmpInt0 = 0

        For j = 0 To possibleObjectives.Counter
            ' Titles come from column 1 of the custom OOB list for the type-2 row, the type-3 row
            ' and the candidate itself.
            firstTitle = game.Data.StringListObj(mainLineCustomOOB).GetData(0, possibleObjectives.Data1(j), 1) 'first entry
            secondTitle = game.Data.StringListObj(mainLineCustomOOB).GetData(0, possibleObjectives.Data2(j), 1) 'second entry
            parentTitle = game.Data.StringListObj(mainLineCustomOOB).GetData(0, possibleObjectives.Id(j), 1) 'the potential known parent

            text = firstTitle

            ' Titles over 35 characters are cut to 35 plus an ellipsis; a 40-character title shows
            ' 38 characters in total.
            If text.Length > 35 Then
                text = Left(text, 35) & "..."
            End If

            text = text & vbCrLf & "Cost: " & possibleObjectives.Data3(j).ToString & " CP"


            'requirements
            reqFlag = 0 'missing requirements
            ' An entry is flagged only when its cost exceeds the available points; an equal cost
            ' is still allowed.
            If pointsValue < possibleObjectives.Data3(j) Then reqFlag = 1

            If reqFlag = 1 Then
                ' (j + 2) Mod 2 equals j Mod 2, so even entries go in the left column at x 0 and
                ' odd ones at x 400. yPos grows by IO_AddText's return after each entry. It grows
                ' by a further 45 after each right-hand entry, or after a last entry that lands on
                ' the left.
                If (j + 2) Mod 2 = 0 Then
                    ' Unaffordable entries get a VERSION button with value 0 and event -1, whose
                    ' text notes the missing points, instead of a CHOICE.
                    IO_AddButton("Cust", 0, yPos, 80, "VERSION", 0, 1, "No enough Cusomization Points available.", -1, 0)
                    yPos = yPos + IO_AddText(text, 84, yPos - 5, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    If j = possibleObjectives.Counter Then yPos = yPos + 45
                Else
                    IO_AddButton("Cust", 400, yPos, 80, "VERSION", 0, 1, "No enough Cusomization Points available.", -1, 0)
                    yPos = yPos + IO_AddText(text, 484, yPos - 5, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    yPos = yPos + 45
                End If

            Else
                If (j + 2) Mod 2 = 0 Then
                    ' Affordable entries send their OOB id through CHOICE to the shared event,
                    ' naming all three related titles in the description.
                    IO_AddButton("Cust", 0, yPos, 80, "CHOICE", possibleObjectives.Id(j), 0, "Start customization process of " & firstTitle & ". But also " & secondTitle & " and " & parentTitle & ".", eventId, 0)

                    yPos = yPos + IO_AddText(text, 84, yPos - 5, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    If j = possibleObjectives.Counter Then yPos = yPos + 45
                Else
                    IO_AddButton("Cust", 400, yPos, 80, "CHOICE", possibleObjectives.Id(j), 0, "Start customization process of " & firstTitle & ". But also " & secondTitle & " and " & parentTitle & ".", eventId, 0)

                    yPos = yPos + IO_AddText(text, 484, yPos - 5, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

                    yPos = yPos + 45
                End If

            End If

        Next

        yPos = yPos + 30

        ' Postpone uses its own LATERPLEASE key with value 1, separate from the CHOICE buttons, on
        ' the same event.
        IO_AddButton("POSTPONE", 0, yPos, 160, "LATERPLEASE", 1, 0, "Remind me later of this please. No interest right now.", eventId, 0)
        yPos = yPos + IO_AddText("Let's postpone this decision for now.", 164, yPos + 3, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        yPos = yPos + 30

        text = Helper_TextExtro(1, charNr1)

        ' The extro text ends the dialog below the postpone line.
        IO_AddText(text, 0, yPos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
    End Sub

#End Region
#End Region

End Class
