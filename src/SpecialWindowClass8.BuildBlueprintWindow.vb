Partial Public Class SpecialWindowClass8

    ''' <summary>
    ''' Builds the window again from the data: the model types (SE_Data list 225) on the left, the
    ''' current regime's blueprints of the chosen type (list 567) beside them with the New, Rename
    ''' and Delete buttons, and on the right two tabs for the chosen blueprint. Choices shows one
    ''' flag per option of each slot of the model type (the list 232 rows of the slot's group whose
    ''' logic passes, as NewBluePrint picks them); the set flag is the value in the blueprint's
    ''' column 14 + slot. Log shows the choices changed since the blueprint was selected (flagList).
    ''' </summary>
    Public Sub DoStuff()
        Dim g As Graphics
        Dim tStringList As String = "SE_Data"
        Dim modeltypeListID As Integer
        Dim tBpListID As Integer
        Dim tReqListID As Integer
        Dim tVarListID As Integer
        Dim tVarList2ID As Integer
        Dim tRegimeID As Integer
        Dim tCounter As Integer
        Dim tCont As Integer
        Dim tSelect As Integer
        Dim tSize As Integer
        Dim tBpRow As Integer
        Dim tTypeOK As Boolean
        Dim transferData(9) As Integer
        Dim maxPoint As Integer
        Dim flagCounter As Integer
        Dim tx As Integer
        Dim ty As Integer
        Dim tValue As Integer
        Dim tCurrent As Integer
        Dim tServiceString As String
        Dim tName As String

        ' Old parts go first, so a rebuild does not stack them. An id of 0 means not present.
        If listId > 0 Then
            RemoveSubPart(listId)
            listId = 0
        End If
        If list2Id > 0 Then
            RemoveSubPart(list2Id)
            list2Id = 0
        End If
        If newId > 0 Then
            RemoveSubPart(newId)
            newId = 0
        End If
        If newIdB > 0 Then
            RemoveSubPart(newIdB)
            newIdB = 0
        End If
        If delId > 0 Then
            RemoveSubPart(delId)
            delId = 0
        End If
        If renameId > 0 Then
            RemoveSubPart(renameId)
            renameId = 0
        End If
        If ChoicesId > 0 Then
            RemoveSubPart(ChoicesId)
            ChoicesId = 0
        End If
        If LogId > 0 Then
            RemoveSubPart(LogId)
            LogId = 0
        End If
        For tCounter = 0 To 399
            If flagId(tCounter) > 0 Then
                RemoveSubPart(flagId(tCounter))
                flagId(tCounter) = 0
            End If
        Next

        tRegimeID = game.Data.RegimeObj(game.Data.Turn).id
        modeltypeListID = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tStringList, 225, 0, 0))
        tBpListID = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tStringList, 567, 0, 0))
        tReqListID = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tStringList, 232, 0, 0))
        tVarListID = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tStringList, 169, 0, 0))
        tVarList2ID = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(tStringList, 168, 0, 0))

        If Not IsNothing(BackBitmap) Then
            BackBitmap.Dispose()
            BackBitmap = Nothing
        End If
        NewBackGroundAndClearAll(useWidth, useHeight, -1)
        g = Graphics.FromImage(OwnBitmap)
        DrawRepeatingBackground(g, game.BACKGROUND3BRADATRO, 0, 0, useWidth, useHeight)
        DrawTextColouredBradatro(g, "BLUEPRINTS", game.BradatroFont3, 20, 12, Color.White, True)

        ' Rows that fit between the headers and the buttons: 16 pixels each.
        tSize = CInt(Int((useHeight - 70 - 150) / 16)) - 1
        If tSize < 3 Then tSize = 3

        'Model types. Id 0 is a model type too.
        DrawTextColouredBradatro(g, "Model Types", game.BradatroFont4, 20, 48, Color.LightGray, True)
        list2Obj = New ListClass
        tSelect = -1
        tTypeOK = False
        For tCounter = 0 To game.Data.StringListObj(modeltypeListID).Length
            tValue = Val(game.Data.StringListObj(modeltypeListID).Data(tCounter, 0))
            list2Obj.add(game.Data.StringListObj(modeltypeListID).Data(tCounter, 1), tValue)
            If tValue = game.EditObj.se1_blueprintModelTypeID Then
                tSelect = list2Obj.ListCount
                tTypeOK = True
            End If
        Next
        list2Id = AddSubPart(New ListSubPartClass(list2Obj, tSize, 260, tSelect, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 20, 70), 20, 70, 260, (tSize + 1) * 16)

        'The regime's blueprints of the chosen model type: id in column 0, name in column 3.
        DrawTextColouredBradatro(g, "Blueprints", game.BradatroFont4, 300, 48, Color.LightGray, True)
        listObj = New ListClass
        tSelect = -1
        For tCounter = 0 To game.Data.StringListObj(tBpListID).Length
            If Val(game.Data.StringListObj(tBpListID).Data(tCounter, 1)) = game.EditObj.se1_blueprintModelTypeID And Val(game.Data.StringListObj(tBpListID).Data(tCounter, 2)) = tRegimeID Then
                tValue = Val(game.Data.StringListObj(tBpListID).Data(tCounter, 0))
                listObj.add(game.Data.StringListObj(tBpListID).Data(tCounter, 3), tValue)
                If tValue = game.EditObj.se1_blueprintID Then tSelect = listObj.ListCount
            End If
        Next
        listId = AddSubPart(New ListSubPartClass(listObj, tSize, 260, tSelect, game, False, "", True, True, 0, False, 50, False, OwnBitmap, 300, 70), 300, 70, 260, (tSize + 1) * 16)

        ' The chosen blueprint counts only when it is one of the listed rows.
        tBpRow = -1
        If tSelect > -1 Then tBpRow = game.Data.StringListObj(tBpListID).FindRow(0, game.EditObj.se1_blueprintID)

        ty = 70 + (tSize + 1) * 16 + 15
        ' Without a model type New is shown dimmed under an id the clicks do not act on.
        If tTypeOK Then
            newId = AddSubPart(New TextButtonPartClass("New", 260, "Make a new blueprint for the chosen model type.", OwnBitmap, 300, ty, False, False, 32, 13, game.BradatroFont4), 300, ty, 260, 32, 1)
        Else
            newIdB = AddSubPart(New TextButtonPartClass("New", 260, "Choose a model type first.", OwnBitmap, 300, ty, True, False, 32, 13, game.BradatroFont4), 300, ty, 260, 32, 0)
        End If
        If tBpRow > -1 Then
            renameId = AddSubPart(New TextButtonPartClass("Rename", 260, "Give the chosen blueprint a new name.", OwnBitmap, 300, ty + 40, False, False, 32, 13, game.BradatroFont4), 300, ty + 40, 260, 32, 1)
            delId = AddSubPart(New TextButtonPartClass("Delete", 260, "Delete the chosen blueprint.", OwnBitmap, 300, ty + 80, False, False, 32, 13, game.BradatroFont4), 300, ty + 80, 260, 32, 1)
        End If

        'Tabs
        ChoicesId = AddSubPart(New TextButtonPartClass("Choices", 120, "The options of every slot of the blueprint.", OwnBitmap, 580, 40, False, TabNr = 1, 32, 13, game.BradatroFont4), 580, 40, 120, 32, 1)
        LogId = AddSubPart(New TextButtonPartClass("Log", 120, "The choices changed since the blueprint was selected.", OwnBitmap, 710, 40, False, TabNr = 2, 32, 13, game.BradatroFont4), 710, 40, 120, 32, 1)

        If tBpRow = -1 Then
            DrawTextColouredBradatro(g, "Choose a blueprint, or make a new one.", game.BradatroFont4, 580, 90, Color.LightGray, True)
        Else
            DrawTextColouredBradatro(g, game.Data.StringListObj(tBpListID).Data(tBpRow, 3), game.BradatroFont3, 580, 84, Color.White, True)

            ' The slots' groups, as NewBluePrint reads them; slots 4 to 7 only with air enabled.
            transferData(1) = Val(game.Data.StringListObj(modeltypeListID).GetData(0, game.EditObj.se1_blueprintModelTypeID, 4))
            transferData(2) = Val(game.Data.StringListObj(modeltypeListID).GetData(0, game.EditObj.se1_blueprintModelTypeID, 5))
            transferData(3) = Val(game.Data.StringListObj(modeltypeListID).GetData(0, game.EditObj.se1_blueprintModelTypeID, 15))
            If game.EventRelatedObj.Helper_AirEnabled = True Then
                transferData(4) = Val(game.Data.StringListObj(modeltypeListID).GetData(0, game.EditObj.se1_blueprintModelTypeID, 21))
                transferData(5) = Val(game.Data.StringListObj(modeltypeListID).GetData(0, game.EditObj.se1_blueprintModelTypeID, 22))
                transferData(6) = Val(game.Data.StringListObj(modeltypeListID).GetData(0, game.EditObj.se1_blueprintModelTypeID, 23))
                transferData(7) = Val(game.Data.StringListObj(modeltypeListID).GetData(0, game.EditObj.se1_blueprintModelTypeID, 24))
            End If
            maxPoint = -1
            For tCont = 1 To 7
                If transferData(tCont) > 0 And tCont > maxPoint Then maxPoint = tCont
            Next

            ty = 120
            If TabNr = 1 Then
                ' The logic strings read these variables.
                game.Data.StringListObj(tVarListID).SetData(0, "MODELTYPEID", 1, game.EditObj.se1_blueprintModelTypeID, True)
                game.Data.StringListObj(tVarListID).SetData(0, "MODELTYPE", 1, game.EditObj.se1_blueprintModelTypeID, True)
                flagCounter = 0
                For tCont = 1 To maxPoint
                    If transferData(tCont) > 0 And ty + 60 < useHeight Then
                        DrawTextColouredBradatro(g, "Choice " + tCont.ToString, game.BradatroFont4, 580, ty, Color.LightGray, True)
                        ty += 22
                        tCurrent = Val(game.Data.StringListObj(tBpListID).Data(tBpRow, 14 + tCont))
                        tx = 580
                        For tCounter = 0 To game.Data.StringListObj(tReqListID).Length
                            If Val(game.Data.StringListObj(tReqListID).Data(tCounter, 0)) = transferData(tCont) Then
                                tServiceString = game.Data.StringListObj(tReqListID).Data(tCounter, 4)
                                ' An empty service string offers the option without a check.
                                If tServiceString.Length = 0 OrElse game.EventRelatedObj.CheckLogicStringStart(game.Data.StringListObj(tVarList2ID).ID, game.Data.StringListObj(tVarListID).ID, tServiceString, 0, Nothing) >= 1 Then
                                    ' The clicks search flag entries 0 to 398 only.
                                    If flagCounter <= 398 And ty + 35 < useHeight Then
                                        tValue = Val(game.Data.StringListObj(tReqListID).Data(tCounter, 6))
                                        tName = game.Data.StringListObj(tReqListID).Data(tCounter, 3)
                                        flagId(flagCounter) = AddSubPart(New BradatroRadioPartClass(0, tValue = tCurrent, tName, OwnBitmap, tx, ty), tx, ty, 35, 35, 1)
                                        flagChoice(flagCounter) = tCont
                                        flagValue(flagCounter) = tValue
                                        flagCounter += 1
                                        DrawTextColouredBradatro(g, tName, game.BradatroFont4, tx + 40, ty + 9, Color.White, True)
                                        tx += 250
                                        If tx + 250 > useWidth - 20 Then
                                            tx = 580
                                            ty += 38
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        If tx > 580 Then ty += 38
                        ty += 8
                    End If
                Next
            Else
                ' One line per choice changed, with the option it now holds.
                If flagList.Counter = -1 Then
                    DrawTextColouredBradatro(g, "No choices changed since this blueprint was selected.", game.BradatroFont4, 580, ty, Color.LightGray, True)
                Else
                    For tCounter = 0 To flagList.Counter
                        If ty + 22 < useHeight Then
                            tCont = flagList.Id(tCounter)
                            tName = ""
                            If tCont >= 1 And tCont <= 7 Then tName = game.Data.StringListObj(tReqListID).GetData2(0, transferData(tCont), 6, flagList.Weight(tCounter), 3)
                            DrawTextColouredBradatro(g, "Choice " + tCont.ToString + " set to " + tName, game.BradatroFont4, 580, ty, Color.White, True)
                            ty += 22
                        End If
                    Next
                End If
            End If
        End If

        g.Dispose()
        ' Taken after the text, before the parts are painted, so a repainted part gets the plain
        ' background back.
        BackBitmap = OwnBitmap.Clone
    End Sub

End Class
