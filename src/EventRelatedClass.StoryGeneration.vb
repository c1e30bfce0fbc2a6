Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Exec 328: puts story storyId (story list SE_Data 191: column 2 its title, column 10 its story
    ''' line, the hardcoded function nr) on the desk of the regime whose turn it is, for instance1id
    ''' and instance2id. Unless skipCheck is set, the story line's HardcodedIF check (checkHardcodedIF)
    ''' must not answer 0. The page is written once by ExecHardcodedStory, and its FINALTEXT is kept in
    ''' a new row of the pending list (SE_Present 79) with the layout Helper_MakeOpenDecisions and the
    ''' decisions read: 0 id, 1 card type (mode), 4 title, 6 decision event, 7 -1, 8 the page, 10 story
    ''' line, 11 story id, 12 instance1id, 13 instance2id. A pending row for the same story and
    ''' instance is replaced, so the new row is always the last one. A datastring of two or more
    ''' characters replaces the title. EditObj.se1_ExecReturnValue is 1 when a story was made, else 0.
    ''' </summary>
    Public Sub ExecMakeStoryGeneration(ByVal mode As Integer, ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer, ByVal datastring As String, Optional ByVal skipCheck As Boolean = False)
        Dim storyList, presentList, ioList, storyLine, available, row, newId, decisionEvent As Integer
        Dim title, page As String

        game.EditObj.se1_ExecReturnValue = 0
        storyList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 191, 0, 0))
        presentList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))
        If storyList = -1 Or presentList = -1 Then Exit Sub
        If game.Data.StringListObj(storyList).FindRow(0, storyId) = -1 Then Exit Sub
        storyLine = CInt(Val(game.Data.StringListObj(storyList).GetData(0, storyId, 10)))
        If storyLine < 1 Then Exit Sub

        If Not skipCheck Then
            available = checkHardcodedIF(storyLine, storyId, instance1id, instance2id, -1)
            If available = 0 Then Exit Sub
        End If

        title = game.Data.StringListObj(storyList).GetData(0, storyId, 2)
        If Len(datastring) > 1 Then title = datastring

        ' The page is rendered now, into the IO list, and taken from there.
        ioList = CheckStringlistID("SE_IO", 158, 0, 0)
        IO_AddClear()
        ExecHardcodedStory(storyLine, storyId, instance1id, instance2id, "")
        page = CheckKey(ioList, "FINALTEXT", 0, 0)
        IO_AddClear()
        If IsNothing(page) OrElse Len(page) < 1 OrElse page = "KEY_NOT_FOUND" Then Exit Sub

        row = game.Data.StringListObj(presentList).FindRow2(11, storyId, 12, instance1id)
        If row > -1 Then game.Data.StringListObj(presentList).RemoveRow(row)
        Do While game.Data.StringListObj(presentList).Width < 13
            game.Data.StringListObj(presentList).AddCol(game.Data.StringListObj(presentList).Width, "New Col")
        Loop
        newId = game.Data.StringListObj(presentList).GetHighestValue(0, False)
        If newId < 0 Then newId = 0
        newId += 1
        decisionEvent = CheckGetEventByLib("SE_Present", 516)
        game.Data.StringListObj(presentList).AddRowWithData(newId.ToString, mode.ToString, "10", "20", title, "0", decisionEvent.ToString, "-1", page, "0", storyLine.ToString, storyId.ToString, instance1id.ToString, instance2id.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        game.EditObj.se1_ExecReturnValue = 1
    End Sub

End Class
