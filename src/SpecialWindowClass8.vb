' A window, derived from WindowClass, for creating, selecting, renaming and deleting the current
' regime's blueprints and for setting each blueprint's per-position choices, all kept as rows of a
' string list found through "SE_Data". Mouse clicks are matched against the drawn sub-parts, and
' the part's ID picks the action. Each action changes the selection fields in game.EditObj or the
' blueprint rows, calls DoStuff to rebuild, and returns a flagged WindowReturnClass with the same
' command. The click handler compares part IDs with the ID fields, so those fields must hold the
' IDs of the parts on screen. NewBluePrint adds a row with a unique name and fills each used
' position's column with the first requirement row that passes its check.
Partial Public Class SpecialWindowClass8
    Inherits WindowClass

    Private useWidth As Integer
    Private useHeight As Integer
    Private listId As Integer
    Private listObj As ListClass
    Private list2Id As Integer
    Private list2Obj As ListClass
    Private newId As Integer
    Private newIdB As Integer
    Private delId As Integer
    Private renameId As Integer
    ''' <summary>
    ''' Parallel arrays: for index i, a click on part flagId(i) writes flagValue(i) into blueprint
    ''' column 14 + flagChoice(i); the click handler scans indexes 0 to 398.
    ''' </summary>
    Private flagId(399) As Integer
    Private flagChoice(399) As Integer
    Private flagValue(399) As Integer
    ''' <summary>
    ''' Holds one entry per choice (Data1 = choice, Data2 = value); it is replaced with an empty
    ''' list when another blueprint is picked from the first list.
    ''' </summary>
    Private flagList As SimpleList

    ''' <summary>
    ''' Tab index, 1 after construction; the ChoicesId and LogId clicks set it to 1 or 2.
    ''' </summary>
    Private TabNr As Integer
    Private ChoicesId As Integer
    Private LogId As Integer

    Private tableId As Integer

    Public Sub New(ByRef tGame As GameClass, tUseWidth As Integer, tUseHeight As Integer)
        MyBase.New(tGame, tUseWidth, tUseHeight, 8, -1, False, 0, True, "", True, Nothing, -1, -1, False)

        useWidth = tUseWidth
        useHeight = tUseHeight
        flagList = New SimpleList
        TabNr = 1
        ' Built at once, so the sub-parts and their IDs exist before the first click is handled.
        DoStuff()
    End Sub

    Public Overrides Sub DoRefresh()
        DoStuff()
    End Sub

    ''' <summary>
    ''' Key presses are ignored; a new, unchanged WindowReturnClass is returned.
    ''' </summary>
    Public Overrides Function HandleKeyPress(ByVal nr As Integer, Optional fromTimer As Boolean = False) As WindowReturnClass
        Dim tReturn As New WindowReturnClass
        Return tReturn
    End Function

    ''' <summary>
    ''' Adds a blueprint row for game.EditObj.se1_blueprintModelTypeID owned by the current turn's
    ''' regime, selects it, and fills its position columns from the requirement list.
    ''' </summary>
    Public Sub NewBluePrint()
        Dim tStringList As String = "SE_Data"
        Dim tRegimeID = game.Data.RegimeObj(game.Data.Turn).id
        ' Each lookup turns a list number in "SE_Data" into an index for game.Data.StringListObj
        ' through CheckStringlistID and then GetStringListByID.
        Dim tWorldListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tStringList, 149, 0, 0))
        Dim tlistID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tStringList, 196, 0, 0))
        Dim tBuildingListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tStringList, 210, 0, 0))
        Dim tProductionListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tStringList, 228, 0, 0))
        Dim modeltypeListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tStringList, 225, 0, 0))
        Dim techReportListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tStringList, 299, 0, 0))
        Dim mapSizeListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tStringList, 232, 0, 0))
        Dim blueprintListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tStringList, 363, 0, 0))
        Dim modeltypeBpListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tStringList, 229, 0, 0))
        Dim modeltypeBpReqListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tStringList, 230, 0, 0))
        Dim modeltypeSubsListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tStringList, 190, 0, 0))
        Dim tBpListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tStringList, 567, 0, 0))
        Dim tReqListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tStringList, 232, 0, 0))
        Dim tVarListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tStringList, 169, 0, 0))
        Dim tVarList2ID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tStringList, 168, 0, 0))
        Dim tExtraListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tStringList, 143, 0, 0))
        Dim tExtra2ListID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 306, 0, 0))
        Dim tProductionListID2 As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tStringList, 228, 0, 0))

        Dim tRegID As Integer = game.Data.Turn

        ' The new ID is the highest column-0 value plus one; for IDs 3 and 7 it is 8. The clamp
        ' makes it at least 1 when the highest value is negative.
        Dim tMax As Integer = game.Data.StringListObj(tBpListID).GetHighestValue(0, False)
        If tMax < 0 Then tMax = 0

        ' Base name is column 1 of the model-type row whose column 0 equals the selected model
        ' type, followed by " Design".
        Dim tString As String = game.Data.StringListObj(modeltypeListID).GetData(0, game.EditObj.se1_blueprintModelTypeID, 1) + " Design"
        Dim tOK As Integer = 0
        Dim tAddID As Integer = 0
        Dim tNewString As String
        Dim tModelTypeID As Integer
        Dim tModelType As Integer
        Dim tLogic As String
        Dim tServiceString As String
        Dim tCurrentTech As Integer
        Dim tPositionAdd As Integer

        ' Tries suffixes #1, #2, … and compares them with every name in column 3, ignoring case.
        ' With "Tank Design #1" and "tank design #2" present, it ends at #3. After #100 is tried,
        ' the loop stops whatever the result.
        Do While tOK = 0
            tOK = 1
            tAddID += 1
            tNewString = tString + " #" + tAddID.ToString

            For tCounter = 0 To game.Data.StringListObj(tBpListID).Length
                If game.Data.StringListObj(tBpListID).Data(tCounter, 3).ToLower = tNewString.ToLower Then tOK = 0
            Next

            If tAddID > 99 Then Exit Do
        Loop
        tString += " #" + tAddID.ToString
        'Ok, now add the BP row
        game.Data.StringListObj(tBpListID).AddRowWithData((tMax + 1).ToString, game.EditObj.se1_blueprintModelTypeID.ToString, tRegimeID.ToString, tString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        game.EditObj.se1_blueprintID = tMax + 1

        'Now, find the modeltypeID
        Dim transferData(9) As Integer, modelnr(9) As Integer
        Dim maxPoint As Integer = -1

        ' Positions 1 to 3 come from columns 4, 5 and 15. Positions 4 to 7 come from columns 21 to
        ' 24 only when air is enabled; otherwise they stay 0.
        transferData(1) = Val(game.Data.StringListObj(modeltypeListID).GetData(0, game.EditObj.se1_blueprintModelTypeID, 4))
        transferData(2) = Val(game.Data.StringListObj(modeltypeListID).GetData(0, game.EditObj.se1_blueprintModelTypeID, 5))
        transferData(3) = Val(game.Data.StringListObj(modeltypeListID).GetData(0, game.EditObj.se1_blueprintModelTypeID, 15))

        If game.EventRelatedObj.Helper_AirEnabled = True Then
            transferData(4) = Val(game.Data.StringListObj(modeltypeListID).GetData(0, game.EditObj.se1_blueprintModelTypeID, 21))
            transferData(5) = Val(game.Data.StringListObj(modeltypeListID).GetData(0, game.EditObj.se1_blueprintModelTypeID, 22))
            transferData(6) = Val(game.Data.StringListObj(modeltypeListID).GetData(0, game.EditObj.se1_blueprintModelTypeID, 23))
            transferData(7) = Val(game.Data.StringListObj(modeltypeListID).GetData(0, game.EditObj.se1_blueprintModelTypeID, 24))
        End If

        ' maxPoint is the highest position with a positive code, for example 2 when only positions
        ' 1 and 2 are set. It stays -1 when none are, so the position loop never runs. Zero
        ' positions below maxPoint are still processed.
        For tCounter = 1 To 7
            If transferData(tCounter) > 0 And tCounter > maxPoint Then maxPoint = tCounter
        Next
        ' The variable list is passed to CheckLogicStringStart below, so the model type is written
        ' under both keys before any check runs.
        game.Data.StringListObj(tVarListID).SetData(0, "MODELTYPEID", 1, game.EditObj.se1_blueprintModelTypeID, True)
        game.Data.StringListObj(tVarListID).SetData(0, "MODELTYPE", 1, game.EditObj.se1_blueprintModelTypeID, True)

        Dim tempList As SimpleList

        For tCont = 1 To maxPoint
            tempList = New SimpleList
            ' For position tCont, every requirement row whose column 0 equals that position's code
            ' is a candidate; column 4 is an optional logic string and column 6 is stored with it.
            For tCounter = 0 To game.Data.StringListObj(tReqListID).Length
                tModelType = Val(game.Data.StringListObj(tReqListID).Data(tCounter, 0))
                tModelTypeID = Val(game.Data.StringListObj(tReqListID).Data(tCounter, 1))
                tLogic = game.Data.StringListObj(tReqListID).Data(tCounter, 3)
                tServiceString = game.Data.StringListObj(tReqListID).Data(tCounter, 4)
                tPositionAdd = Val(game.Data.StringListObj(tReqListID).Data(tCounter, 6))

                'Only add those modeltypes to the list whose logic check passes
                tCurrentTech = -1
                If tModelType = transferData(tCont) Then

                    ' A non-empty logic string must score 1 or more to qualify; an empty one
                    ' always qualifies.
                    If tServiceString.Length > 0 Then
                        Dim tCheck As Integer = game.EventRelatedObj.CheckLogicStringStart(game.Data.StringListObj(tVarList2ID).ID, game.Data.StringListObj(tVarListID).ID, tServiceString, 0, Nothing)
                        If tCheck >= 1 Then tempList.Add(tCounter, 1, tPositionAdd, 0, 0, 0, 0, True, False)
                    Else
                        tempList.Add(tCounter, 1, tPositionAdd, 0, 0, 0, 0, True, False)
                    End If

                End If
            Next
            ' The entry at index 0 of tempList is used, and its requirement row index goes into
            ' column tCont + 14, so positions 1 to 7 fill columns 15 to 21. If nothing qualified,
            ' a message box appears and the column stays empty.
            If tempList.Counter > -1 Then
                modelnr(tCont) = tempList.Data1(0)
                game.Data.StringListObj(tBpListID).SetData(0, game.EditObj.se1_blueprintID, tCont + 14, modelnr(tCont), False)
            Else
                MsgBox("Error: Problem with ModelType")
            End If
        Next
    End Sub

    Public Sub Tabby()

    End Sub


    ''' <summary>
    ''' Hit-tests each sub-part in order, and the first part containing the point handles the click.
    ''' Every handled case returns at once, and a click on no part returns with the flag False.
    ''' </summary>
    Public Overrides Function HandleMouseClick(ByVal x As Integer, ByVal y As Integer, b As Integer) As WindowReturnClass
        Dim tReturn As New WindowReturnClass
        Dim tString As String
        Dim tempDrowning As Integer
        Dim tempString As String

        'Check Parts
        If SubPartCounter > -1 Then
            For tCounter = 0 To SubPartCounter
                ' Strict comparisons, so a click exactly on a part's edge does not hit it.
                If x > SubPartX(tCounter) And x < SubPartX(tCounter) + SubPartW(tCounter) Then
                    If y > SubPartY(tCounter) And y < SubPartY(tCounter) + SubPartH(tCounter) Then

                        Select Case SubPartID(tCounter)
                            Case listId 'List 1
                                ' The list gets part-relative coordinates. A result above 0
                                ' becomes the selected blueprint ID, and the flag choices are
                                ' reset because they belonged to the previous blueprint.
                                tempDrowning = SubPartList(tCounter).Click(x - SubPartX(tCounter), y - SubPartY(tCounter), 1)
                                If tempDrowning > 0 Then
                                    SubPartFlag(tCounter) = True
                                    game.EditObj.se1_blueprintID = tempDrowning

                                    flagList = New SimpleList
                                    DoStuff()
                                    tReturn.SetFlag(True)
                                    tReturn.AddCommand(4, 67)
                                    Return tReturn
                                Else
                                    Return tReturn
                                End If
                            Case tableId
                                ' The table click is forwarded, and the window returns without a
                                ' flag or rebuild.
                                Dim tCoord As Coordinate = SubPartList(tCounter).Click2(x - SubPartX(tCounter), y - SubPartY(tCounter), b)
                                Return tReturn
                            Case list2Id 'List 2
                                tempDrowning = SubPartList(tCounter).Click(x - SubPartX(tCounter), y - SubPartY(tCounter), 1)
                                ' Unlike the first list, this accepts 0 as a valid model type ID.
                                If tempDrowning > -1 Then
                                    SubPartFlag(tCounter) = True
                                    game.EditObj.se1_blueprintModelTypeID = tempDrowning

                                    DoStuff()
                                    tReturn.SetFlag(True)
                                    tReturn.AddCommand(4, 67)
                                    Return tReturn
                                Else
                                    Return tReturn
                                End If
                            Case ChoicesId 'Choices
                                TabNr = 1
                                DoStuff()
                                tReturn.SetFlag(True)
                                tReturn.AddCommand(4, 67)
                                Return tReturn
                            Case LogId
                                TabNr = 2
                                DoStuff()
                                tReturn.SetFlag(True)
                                tReturn.AddCommand(4, 67)
                                Return tReturn
                            Case newId 'New
                                NewBluePrint()
                                DoStuff()
                                tReturn.SetFlag(True)
                                tReturn.AddCommand(4, 67)
                                Return tReturn
                            Case renameId 'Rename

                                Dim tBpListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 567, 0, 0))

                                ' Column 3 holds the name and is used as the default in the
                                ' prompt. A cancelled InputBox gives an empty string, which the
                                ' length test below rejects, so the name is kept.
                                tString = game.Data.StringListObj(tBpListID).GetData(0, game.EditObj.se1_blueprintID, 3)
                                tempString = InputBox("What will be the Blueprint's new name?", "Shadow Empire : Planetary Conquest", tString)

                                ' Names of 32 or more characters become their first 31 characters
                                ' plus ".", so a 40-character entry is stored as 32 characters.
                                If tempString.Length >= 32 Then tempString = Microsoft.VisualBasic.Left(tempString, 31) + "."

                                ' One-character and whitespace-only names are rejected and leave
                                ' the row unchanged.
                                If tempString.Length > 1 And Trim(tempString) <> "" Then
                                    game.Data.StringListObj(tBpListID).SetData(0, game.EditObj.se1_blueprintID, 3, tempString, False)
                                    DoStuff()
                                    tReturn.SetFlag(True)
                                    tReturn.AddCommand(4, 67)
                                    Return tReturn
                                Else
                                    Return tReturn
                                End If
                            Case delId 'Delete
                                Dim tBpListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 567, 0, 0))

                                ' The selection moves before the row is removed. With IDs 2, 5 and
                                ' 9 in rows 0 to 2, deleting 5 selects 2 (the previous row), and
                                ' deleting 2 selects 5 (the next row). With no other row, the
                                ' selection becomes -1.
                                Dim tFindNr As Integer = game.Data.StringListObj(tBpListID).FindRow(0, game.EditObj.se1_blueprintID)

                                If tFindNr > 0 Then
                                    game.EditObj.se1_blueprintID = Val(game.Data.StringListObj(tBpListID).Data(tFindNr - 1, 0))
                                ElseIf game.Data.StringListObj(tBpListID).Length >= 1 Then
                                    game.EditObj.se1_blueprintID = Val(game.Data.StringListObj(tBpListID).Data(tFindNr + 1, 0))
                                Else
                                    game.EditObj.se1_blueprintID = -1
                                End If

                                game.Data.StringListObj(tBpListID).RemoveRow(tFindNr)

                                DoStuff()
                                tReturn.SetFlag(True)
                                tReturn.AddCommand(4, 67)
                                Return tReturn
                            Case Else
                                ' Any other part is looked up among the flag buttons. A match
                                ' replaces that choice's flagList entry by removing it and adding
                                ' it again, so each choice keeps a single value.
                                For tCounter2 = 0 To 398
                                    If SubPartID(tCounter) = flagId(tCounter2) Then
                                        Dim tTempNr As Integer = flagList.FindNr(flagChoice(tCounter2), -1, -1, -1, -1, -1)
                                        If tTempNr = -1 Then
                                            flagList.Add(flagChoice(tCounter2), flagValue(tCounter2), 0, 0, 0, 0, 0, True, False)
                                        Else
                                            flagList.RemoveNr(tTempNr)
                                            flagList.Add(flagChoice(tCounter2), flagValue(tCounter2), 0, 0, 0, 0, 0, True, False)
                                        End If

                                        Dim tBpListID As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 567, 0, 0))
                                        ' For choice c, the column is 14 + c, the same formula
                                        ' NewBluePrint uses for position c. For example, choice 3
                                        ' with value 12 sets column 17 to 12 and overwrites that
                                        ' position's default.
                                        game.Data.StringListObj(tBpListID).SetData(0, game.EditObj.se1_blueprintID, 14 + flagChoice(tCounter2), flagValue(tCounter2), False)

                                        DoStuff()
                                        tReturn.SetFlag(True)
                                        tReturn.AddCommand(4, 67)
                                        Return tReturn
                                    End If
                                Next
                        End Select
                    End If
                End If
            Next
            ' Also reached when the hit part's ID matches no case and no flag button.
            tReturn.SetFlag(False)
            Return tReturn
        Else
            tReturn.SetFlag(False)
            Return tReturn
        End If
    End Function


End Class
