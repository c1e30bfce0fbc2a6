' Holds event helpers that work on numbered string lists fetched by id from the "SE_Data" family,
' plus one settings list from "SE_Random". The largest helper searches for a workable set of
' component choices for a new model of a given type. It builds a throw-away model from the
' choices, reads its stats, deletes every row the trial wrote, then changes one choice and builds
' again until the stats pass or no move is left. The other helpers mark free OOB types for a
' regime, score a ranked idea list against a faction, and roll a corruption check for a character.
' With Option Strict Off, mixed Integer and Double arithmetic here is rounded implicitly when
' stored back into Integers.
Option Strict Off
Option Explicit On

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Returns a SimpleList whose entries have ids 1 to 7 (the slot numbers), each with that slot's
    ''' final choice as weight, when a passing design is found; otherwise it returns a lone entry
    ''' (1, -1). The choice parameters are working copies that each pass overwrites with the
    ''' adjusted values. minimumRange is the floor for stat 520, and it is halved when stat 526 is
    ''' positive. bestFighterNudge only has an effect for model type 102.
    ''' </summary>
    Function Helper_GetViableNewAirModel(ModelTypeId As Integer, regimeId As Integer, choice1 As Integer, choice2 As Integer, choice3 As Integer, Optional choice4 As Integer = 0, Optional choice5 As Integer = 0, Optional choice6 As Integer = 0, Optional choice7 As Integer = 0, Optional minimumRange As Integer = 8, Optional checkChoiceAllowed As Boolean = False, Optional bestFighterNudge As Boolean = False) As SimpleList
        Dim modelProgress As Integer
        Dim rowModelId As Integer
        Dim rowModelTypeId As Integer
        Dim rowRegimeId As Integer
        Dim rowLevel As Integer
        Dim rowValue6 As Integer
        Dim rowValue7 As Integer
        Dim rowValue8 As Integer
        Dim stringName As String
        Dim tempValue As Integer
        Dim tempNr As Integer
        Dim rangeStart As Integer
        Dim rangeEnd As Integer
        Dim logicResult As Integer
        Dim choiceRow As Integer
        Dim setting17 As Integer
        Dim setting21 As Integer
        Dim nudgeCount As Integer
        Dim levelOneModelId As Integer
        Dim isViable As Boolean
        Dim counter As Integer
        Dim removeRowI As Integer
        Dim keepTrying As Boolean
        Dim highestModelLevel As Integer
        Dim highestLevelModelId As Integer
        Dim newModelId As Integer
        Dim savedTurn As Integer
        Dim thresholdFactor As Integer
        Dim tempList As SimpleList
        Dim regimeNr As Integer
        Dim returnList As New SimpleList
        Dim logicString As String
        Dim levelOneModelCount As Integer
        Dim tempList2 As SimpleList
        Dim logicVariables_Stringlist As Integer
        Dim logicTable_Stringlist As Integer
        Dim modelExtra_Stringlist As Integer
        Dim modelChoices_Stringlist As Integer
        Dim modelTypes_Stringlist As Integer
        Dim dataStringlistNumber As Integer
        Dim random_Stringlist As Integer
        Dim models_Stringlist As Integer
        Dim upgradingModelId As Integer
        Dim slot60 As Integer
        Dim modelCost As Integer
        Dim choices() As Integer
        Dim firstFlag As Boolean
        Dim slot30 As Integer
        Dim stat43 As Integer
        Dim stat502 As Integer
        Dim slot42 As Integer
        Dim stat536 As Integer
        Dim stat510 As Integer
        Dim stat43Special As Boolean
        Dim stat520 As Integer
        Dim stat519 As Integer
        Dim stat516 As Integer
        Dim stat501 As Integer
        Dim modelParts_Stringlist As Integer
        Dim modelStats_Stringlist As Integer
        Dim modelExtra2_Stringlist As Integer
        Dim componentType1 As Integer
        Dim componentType2 As Integer
        Dim componentType3 As Integer
        Dim componentType4 As Integer
        Dim componentType5 As Integer
        Dim componentType6 As Integer
        Dim componentType7 As Integer
        Dim stat517 As Integer
        Dim canRaise30 As Boolean
        Dim canRaise42 As Boolean
        Dim slotTypes As SimpleList
        Dim canRaise40 As Boolean
        Dim extraFlag1 As Boolean
        Dim canLower30 As Boolean
        Dim extraFlag2 As Boolean
        Dim minimumRangeNeeded As Integer
        Dim stat526 As Integer
        Dim stat5 As Integer
        Dim stat511 As Integer
        Dim slot40 As Integer
        Dim componentType As Integer
        Dim choiceValue As Integer
        Dim notAllowed As Boolean
        Dim wasAdjusted As Boolean

        tempList = New SimpleList
        stringName = "SE_Data"
        modelTypes_Stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringName, 225, 0, 0))
        models_Stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringName, 228, 0, 0))
        logicVariables_Stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringName, 169, 0, 0))
        logicTable_Stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringName, 168, 0, 0))
        dataStringlistNumber = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringName, 185, 0, 0))
        modelChoices_Stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringName, 232, 0, 0))
        modelExtra_Stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 514, 0, 0))
        random_Stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))
        ' Settings 17 and 21 are read from column 2 of the SE_Random rows keyed 17 and 21. They
        ' are floored at 10 and 50, so the factor below never divides by zero.
        setting17 = Val(game.Data.StringListObj(random_Stringlist).GetData(0, 17, 2))
        setting21 = Val(game.Data.StringListObj(random_Stringlist).GetData(0, 21, 2))
        If setting21 < 50 Then
            setting21 = 50
        End If
        If setting17 < 10 Then
            setting17 = 10
        End If
        ' thresholdFactor scales the stat 511 thresholds as a percentage. With setting17 = 10 and
        ' setting21 = 50 it is 100 * 0.1 * 20 = 200, so the 500 threshold becomes 1000. With 100
        ' and 1000 it is 100, and the thresholds stay as written.
        thresholdFactor = CInt(100 * (setting17 / 100) * (1000 / setting21))
        nudgeCount = 0
        tempList2 = New SimpleList
        highestModelLevel = -1
        highestLevelModelId = 0
        levelOneModelCount = 0
        upgradingModelId = 0
        levelOneModelId = -1

        ' One pass over this regime's model rows of the requested type. It counts level-1 models,
        ' keeps the id and level of the highest-level model (the trial is built one level above
        ' it), and records a model whose column 7 is below column 8.
        For counter = 0 To game.Data.StringListObj(models_Stringlist).Length
            rowModelId = Val(game.Data.StringListObj(models_Stringlist).Data(counter, 0))
            rowModelTypeId = Val(game.Data.StringListObj(models_Stringlist).Data(counter, 1))
            rowRegimeId = Val(game.Data.StringListObj(models_Stringlist).Data(counter, 2))
            rowLevel = Val(game.Data.StringListObj(models_Stringlist).Data(counter, 4))
            rowValue6 = Val(game.Data.StringListObj(models_Stringlist).Data(counter, 6))
            rowValue7 = Val(game.Data.StringListObj(models_Stringlist).Data(counter, 7))
            rowValue8 = Val(game.Data.StringListObj(models_Stringlist).Data(counter, 8))
            If rowRegimeId = regimeId Then
                If rowLevel = 1 And rowModelTypeId = ModelTypeId Then
                    levelOneModelCount += 1
                End If
                ' The test is strictly greater, so among models sharing the top level the first
                ' row found wins. levelOneModelId is set only while level 1 is the highest level
                ' seen so far.
                If rowLevel > highestModelLevel And rowModelTypeId = ModelTypeId Then
                    If rowLevel = 1 Then
                        levelOneModelId = rowModelId
                    End If
                    highestModelLevel = rowLevel
                    highestLevelModelId = rowModelId
                End If
                If rowValue7 < rowValue8 And rowModelTypeId = ModelTypeId Then
                    upgradingModelId = rowModelId
                End If
            End If
        Next

        newModelId = -1
        keepTrying = True
        isViable = False
        ' Turn is switched to this regime's index, and the logic variables are filled, before any
        ' condition string is evaluated, because the choice checks below run against this state.
        ' Every Exit Do leaves the loop ahead of the line that restores the saved turn, so the
        ' turn is put back on every exit path.
        savedTurn = game.Data.Turn
        regimeNr = game.HandyFunctionsObj.GetRegimeByID(regimeId)
        game.Data.Turn = regimeNr
        game.Data.StringListObj(logicVariables_Stringlist).SetData(0, "REGID", 1, regimeId, False)
        game.Data.StringListObj(logicVariables_Stringlist).SetData(0, "REGIMEID", 1, regimeId, False)
        game.Data.StringListObj(logicVariables_Stringlist).SetData(0, "ROUND", 1, game.Data.Round, False)
        game.Data.StringListObj(logicVariables_Stringlist).SetData(0, "MODELTYPE", 1, ModelTypeId, True)

        ' Each pass builds a trial from the current choices, reads its stats, then does one of
        ' three things: accepts the design, changes exactly one choice and loops, or gives up.
        Do While keepTrying
            ' Optional pre-check of all seven slots before building. A choice with no row in the
            ' choices list fails outright. A choice whose condition evaluates below 1 is stepped
            ' down within fixed bands and checked again. The whole search fails if no step-down
            ' applies.
            If checkChoiceAllowed Then
                For counter = 1 To 7
                    choiceValue = 0
                    componentType = 0
                    If counter = 1 Then choiceValue = choice1
                    If counter = 2 Then choiceValue = choice2
                    If counter = 3 Then choiceValue = choice3
                    If counter = 4 Then choiceValue = choice4
                    If counter = 5 Then choiceValue = choice5
                    If counter = 6 Then choiceValue = choice6
                    If counter = 7 Then choiceValue = choice7
                    ' Slots 1 to 7 take their component type from model type columns 4, 5, 15, 21,
                    ' 22, 23 and 24. A component type of 0 skips the check for that slot.
                    If counter = 1 Then componentType = Val(game.Data.StringListObj(modelTypes_Stringlist).GetData(0, ModelTypeId, 4))
                    If counter = 2 Then componentType = Val(game.Data.StringListObj(modelTypes_Stringlist).GetData(0, ModelTypeId, 5))
                    If counter = 3 Then componentType = Val(game.Data.StringListObj(modelTypes_Stringlist).GetData(0, ModelTypeId, 15))
                    If counter = 4 Then componentType = Val(game.Data.StringListObj(modelTypes_Stringlist).GetData(0, ModelTypeId, 21))
                    If counter = 5 Then componentType = Val(game.Data.StringListObj(modelTypes_Stringlist).GetData(0, ModelTypeId, 22))
                    If counter = 6 Then componentType = Val(game.Data.StringListObj(modelTypes_Stringlist).GetData(0, ModelTypeId, 23))
                    If counter = 7 Then componentType = Val(game.Data.StringListObj(modelTypes_Stringlist).GetData(0, ModelTypeId, 24))
                    notAllowed = True
                    While notAllowed
                        notAllowed = False
                        If componentType > 0 Then
                            ' FindRow2 looks for the row with column 0 equal to the component type
                            ' and column 2 equal to the choice. Column 4 of that row holds its
                            ' condition string, and an empty string means the choice is allowed.
                            tempValue = game.Data.StringListObj(modelChoices_Stringlist).FindRow2(0, componentType, 2, choiceValue)
                            If tempValue > -1 Then
                                logicString = game.Data.StringListObj(modelChoices_Stringlist).Data(tempValue, 4)
                                If logicString.Length > 0 Then
                                    tempNr = CheckLogicStringStart(game.Data.StringListObj(logicTable_Stringlist).ID, game.Data.StringListObj(logicVariables_Stringlist).ID, logicString, 0, Nothing)
                                    If tempNr < 1 Then
                                        notAllowed = True
                                    End If
                                End If
                            Else
                                notAllowed = True
                                Exit While
                            End If
                        End If
                        If notAllowed Then
                            wasAdjusted = False
                            ' Step-down bands are as follows. For type 60, values 632..636,
                            ' 612..616 and 622..625 drop by one, and 621 jumps to 616. For type
                            ' 40, values 403..409 drop by one. For example, a failing 634 is
                            ' retried as 633 and then 632; if 631 also fails, no band applies and
                            ' the search ends.
                            If componentType = 60 AndAlso choiceValue > 631 And choiceValue <= 636 Then
                                choiceValue -= 1
                                wasAdjusted = True
                            End If
                            If componentType = 40 AndAlso choiceValue > 402 And choiceValue <= 409 Then
                                choiceValue -= 1
                                wasAdjusted = True
                            End If
                            If componentType = 60 Then
                                If choiceValue > 611 And choiceValue <= 616 Then
                                    choiceValue -= 1
                                    wasAdjusted = True
                                End If
                                If choiceValue = 621 Then
                                    choiceValue = 616
                                    wasAdjusted = True
                                End If
                                If choiceValue > 621 And choiceValue <= 625 Then
                                    choiceValue -= 1
                                    wasAdjusted = True
                                End If
                            End If
                            If Not wasAdjusted Then
                                notAllowed = True
                                Exit While
                            End If
                            ' The stepped value is written back to its parameter, so both the
                            ' build and later passes use it.
                            If counter = 1 Then choice1 = choiceValue
                            If counter = 2 Then choice2 = choiceValue
                            If counter = 3 Then choice3 = choiceValue
                            If counter = 4 Then choice4 = choiceValue
                            If counter = 5 Then choice5 = choiceValue
                            If counter = 6 Then choice6 = choiceValue
                            If counter = 7 Then choice7 = choiceValue
                        End If
                    End While
                    If notAllowed Then
                        isViable = False
                        keepTrying = False
                        Exit Do
                    End If
                Next
            End If

            ' The trial id is one above the highest value in column 0, or 1 when that lookup
            ' returns a negative number.
            newModelId = game.Data.StringListObj(models_Stringlist).GetHighestValue(0, False)
            If newModelId < 0 Then
                newModelId = 0
            End If
            ' The cost is based on whether a model above level 0 exists and on the id of the
            ' highest-level model.
            modelCost = Helper_GetModelCost(ModelTypeId, (highestModelLevel > 0), highestLevelModelId, game.Data.RegimeObj(regimeNr).id)
            newModelId += 1
            ' The trial row gets level highestModelLevel + 1, which is 0 when the regime has no
            ' model of this type, because the level starts at -1. The cost goes into column 8.
            game.Data.StringListObj(models_Stringlist).AddRowWithData(newModelId, ModelTypeId, regimeId, "", highestModelLevel + 1, 0, modelProgress, 0, modelCost, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            modelParts_Stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringName, 229, 0, 0))
            modelStats_Stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringName, 363, 0, 0))
            modelExtra2_Stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringName, 230, 0, 0))
            ' After the build, the stats are looked up under the trial id in list 363, whose rows
            ' are (model id, stat id, value in column 2).
            Helper_NewModel(newModelId, choice1, choice2, choice3, regimeId, choice4, choice5, choice6, choice7, True, False, -1, 0)
            stat517 = Val(game.Data.StringListObj(modelStats_Stringlist).GetData2(0, newModelId, 1, 517, 2))
            stat516 = Val(game.Data.StringListObj(modelStats_Stringlist).GetData2(0, newModelId, 1, 516, 2))
            stat519 = Val(game.Data.StringListObj(modelStats_Stringlist).GetData2(0, newModelId, 1, 519, 2))
            stat520 = Val(game.Data.StringListObj(modelStats_Stringlist).GetData2(0, newModelId, 1, 520, 2))
            stat536 = Val(game.Data.StringListObj(modelStats_Stringlist).GetData2(0, newModelId, 1, 536, 2))
            stat526 = Val(game.Data.StringListObj(modelStats_Stringlist).GetData2(0, newModelId, 1, 526, 2))
            stat510 = Val(game.Data.StringListObj(modelStats_Stringlist).GetData2(0, newModelId, 1, 510, 2))
            stat511 = Val(game.Data.StringListObj(modelStats_Stringlist).GetData2(0, newModelId, 1, 511, 2))
            stat5 = Val(game.Data.StringListObj(modelStats_Stringlist).GetData2(0, newModelId, 1, 5, 2))
            stat501 = Val(game.Data.StringListObj(modelStats_Stringlist).GetData2(0, newModelId, 1, 501, 2))
            stat502 = Val(game.Data.StringListObj(modelStats_Stringlist).GetData2(0, newModelId, 1, 502, 2))
            stat43 = Val(game.Data.StringListObj(modelStats_Stringlist).GetData2(0, newModelId, 1, 43, 2))
            ' A stat 43 value in 371..379 or 871..879 prevents the type 40 slot from being raised.
            stat43Special = False
            If stat43 >= 371 And stat43 <= 379 Then
                stat43Special = True
            End If
            If stat43 >= 871 And stat43 <= 879 Then
                stat43Special = True
            End If

            ' Teardown of the trial: every row whose column 0 holds the trial id is removed from
            ' the models, parts, stats and both extra lists. Walking from the end downwards keeps
            ' the indexes of rows not yet visited valid while rows are removed.
            For removeRowI = game.Data.StringListObj(models_Stringlist).Length To 0 Step -1
                tempValue = Val(game.Data.StringListObj(models_Stringlist).Data(removeRowI, 0))
                If tempValue = newModelId Then
                    game.Data.StringListObj(models_Stringlist).RemoveRow(removeRowI)
                End If
            Next
            For removeRowI = game.Data.StringListObj(modelParts_Stringlist).Length To 0 Step -1
                tempValue = Val(game.Data.StringListObj(modelParts_Stringlist).Data(removeRowI, 0))
                If tempValue = newModelId Then
                    game.Data.StringListObj(modelParts_Stringlist).RemoveRow(removeRowI)
                End If
            Next
            For removeRowI = game.Data.StringListObj(modelStats_Stringlist).Length To 0 Step -1
                tempValue = Val(game.Data.StringListObj(modelStats_Stringlist).Data(removeRowI, 0))
                If tempValue = newModelId Then
                    game.Data.StringListObj(modelStats_Stringlist).RemoveRow(removeRowI)
                End If
            Next
            For removeRowI = game.Data.StringListObj(modelExtra2_Stringlist).Length To 0 Step -1
                tempValue = Val(game.Data.StringListObj(modelExtra2_Stringlist).Data(removeRowI, 0))
                If tempValue = newModelId Then
                    game.Data.StringListObj(modelExtra2_Stringlist).RemoveRow(removeRowI)
                End If
            Next
            For removeRowI = game.Data.StringListObj(modelExtra_Stringlist).Length To 0 Step -1
                tempValue = Val(game.Data.StringListObj(modelExtra_Stringlist).Data(removeRowI, 0))
                If tempValue = newModelId Then
                    game.Data.StringListObj(modelExtra_Stringlist).RemoveRow(removeRowI)
                End If
            Next
            ' The SF type at index SFTypeCounter is removed as part of the same teardown, before
            ' the next pass builds again.
            tempValue = game.Data.SFTypeCounter
            game.Data.RemoveSFType(tempValue)

            ' choices is indexed by slot number 1 to 7. Indexes 0, 8 and 9 stay 0.
            choices = New Integer(9) {}
            choices(1) = choice1
            choices(2) = choice2
            choices(3) = choice3
            choices(4) = choice4
            choices(5) = choice5
            choices(6) = choice6
            choices(7) = choice7
            componentType1 = Val(game.Data.StringListObj(modelTypes_Stringlist).GetData(0, ModelTypeId, 4))
            componentType2 = Val(game.Data.StringListObj(modelTypes_Stringlist).GetData(0, ModelTypeId, 5))
            componentType3 = Val(game.Data.StringListObj(modelTypes_Stringlist).GetData(0, ModelTypeId, 15))
            componentType4 = Val(game.Data.StringListObj(modelTypes_Stringlist).GetData(0, ModelTypeId, 21))
            componentType5 = Val(game.Data.StringListObj(modelTypes_Stringlist).GetData(0, ModelTypeId, 22))
            componentType6 = Val(game.Data.StringListObj(modelTypes_Stringlist).GetData(0, ModelTypeId, 23))
            componentType7 = Val(game.Data.StringListObj(modelTypes_Stringlist).GetData(0, ModelTypeId, 24))
            ' slotTypes maps component type (id) to slot number (weight), so FindNr(30, ...) tells
            ' which slot holds component type 30. If two slots share a type, only the one FindNr
            ' returns is considered.
            slotTypes = New SimpleList
            slotTypes.Add(componentType1, 1, 0, 0, 0, 0, 0, True, False)
            slotTypes.Add(componentType2, 2, 0, 0, 0, 0, 0, True, False)
            slotTypes.Add(componentType3, 3, 0, 0, 0, 0, 0, True, False)
            slotTypes.Add(componentType4, 4, 0, 0, 0, 0, 0, True, False)
            slotTypes.Add(componentType5, 5, 0, 0, 0, 0, 0, True, False)
            slotTypes.Add(componentType6, 6, 0, 0, 0, 0, 0, True, False)
            slotTypes.Add(componentType7, 7, 0, 0, 0, 0, 0, True, False)
            firstFlag = True
            canRaise30 = False
            canRaise40 = False
            canLower30 = False
            extraFlag1 = False
            extraFlag2 = False
            canRaise42 = False

            slot30 = -1
            tempValue = slotTypes.FindNr(30, -1, -1, -1, -1, -1)
            If tempValue > -1 Then
                tempNr = slotTypes.Weight(tempValue)
                slot30 = tempNr
                ' Type 30 choices move within ten-wide bands running from ...1 to ...9. For
                ' example, 305 gives rangeStart 301 and rangeEnd 309, so it may move down to 304
                ' or up to 306. Each move is allowed only if that row exists and its condition is
                ' empty or evaluates to exactly 1.
                rangeStart = CInt(Math.Floor(choices(tempNr) / 10)) * 10 + 1
                rangeEnd = rangeStart + 8
                If choices(tempNr) > rangeStart Then
                    choiceRow = game.Data.StringListObj(modelChoices_Stringlist).FindRow2(0, slotTypes.Id(tempValue), 2, choices(tempNr) - 1)
                    If choiceRow > -1 Then
                        logicString = game.Data.StringListObj(modelChoices_Stringlist).Data(choiceRow, 4)
                        logicResult = 1
                        If logicString.Length > 0 Then
                            logicResult = CheckLogicStringStart(game.Data.StringListObj(logicTable_Stringlist).ID, game.Data.StringListObj(logicVariables_Stringlist).ID, logicString, 0, Nothing)
                        End If
                        If logicResult = 1 Then
                            canLower30 = True
                        End If
                    End If
                End If
                If choices(tempNr) < rangeEnd Then
                    choiceRow = game.Data.StringListObj(modelChoices_Stringlist).FindRow2(0, slotTypes.Id(tempValue), 2, choices(tempNr) + 1)
                    If choiceRow > -1 Then
                        logicString = game.Data.StringListObj(modelChoices_Stringlist).Data(choiceRow, 4)
                        logicResult = 1
                        If logicString.Length > 0 Then
                            logicResult = CheckLogicStringStart(game.Data.StringListObj(logicTable_Stringlist).ID, game.Data.StringListObj(logicVariables_Stringlist).ID, logicString, 0, Nothing)
                        End If
                        If logicResult = 1 Then
                            canRaise30 = True
                        End If
                    End If
                End If
            End If

            slot40 = -1
            tempValue = slotTypes.FindNr(40, -1, -1, -1, -1, -1)
            ' Type 40 can only be raised, within the same ten-wide band, and not at all when stat
            ' 43 falls in the special ranges.
            If tempValue > -1 And Not stat43Special Then
                tempNr = slotTypes.Weight(tempValue)
                slot40 = tempNr
                rangeStart = CInt(Math.Floor(choices(tempNr) / 10)) * 10 + 1
                rangeEnd = rangeStart + 8
                If choices(tempNr) < rangeEnd Then
                    choiceRow = game.Data.StringListObj(modelChoices_Stringlist).FindRow2(0, slotTypes.Id(tempValue), 2, choices(tempNr) + 1)
                    If choiceRow > -1 Then
                        logicString = game.Data.StringListObj(modelChoices_Stringlist).Data(choiceRow, 4)
                        logicResult = 1
                        If logicString.Length > 0 Then
                            logicResult = CheckLogicStringStart(game.Data.StringListObj(logicTable_Stringlist).ID, game.Data.StringListObj(logicVariables_Stringlist).ID, logicString, 0, Nothing)
                        End If
                        If logicResult = 1 Then
                            canRaise40 = True
                        End If
                    End If
                End If
            End If

            ' For type 60 only the slot number is recorded. Its value is stepped further down by
            ' fixed rules, without any condition check.
            slot60 = -1
            tempValue = slotTypes.FindNr(60, -1, -1, -1, -1, -1)
            If tempValue > -1 Then
                tempNr = slotTypes.Weight(tempValue)
                slot60 = tempNr
            End If

            slot42 = -1
            tempValue = slotTypes.FindNr(42, -1, -1, -1, -1, -1)
            If tempValue > -1 Then
                tempNr = slotTypes.Weight(tempValue)
                slot42 = tempNr
                ' Type 42 uses twenty-wide bands. For example, 425 gives a band of 421 to 439, so
                ' it can be raised until it reaches 439.
                rangeStart = CInt(Math.Floor(choices(tempNr) / 20)) * 20 + 1
                rangeEnd = rangeStart + 18
                If choices(tempNr) < rangeEnd Then
                    choiceRow = game.Data.StringListObj(modelChoices_Stringlist).FindRow2(0, slotTypes.Id(tempValue), 2, choices(tempNr) + 1)
                    If choiceRow > -1 Then
                        logicString = game.Data.StringListObj(modelChoices_Stringlist).Data(choiceRow, 4)
                        logicResult = 1
                        If logicString.Length > 0 Then
                            logicResult = CheckLogicStringStart(game.Data.StringListObj(logicTable_Stringlist).ID, game.Data.StringListObj(logicVariables_Stringlist).ID, logicString, 0, Nothing)
                        End If
                        If logicResult = 1 Then
                            canRaise42 = True
                        End If
                    End If
                End If
            End If

            ' When stat 526 is positive, the range floor is halved and rounded up: 8 gives 4, and
            ' 7 also gives 4.
            minimumRangeNeeded = minimumRange
            If stat526 > 0 Then
                minimumRangeNeeded = CInt(Math.Ceiling(minimumRange / 2))
            End If

            ' When stat 517 exceeds stat 536, the first applicable change in this chain is made,
            ' and only one change is made per pass. The type 30 slot is raised while stat 510 is
            ' under 20, 30 or 40, alternating with raises of the type 40 slot while stat 511 is
            ' above the scaled 500 or 333. The type 60 step-down is the last resort.
            If stat517 > stat536 Then
                If canRaise30 And stat510 < 20 Then
                    choices(slot30) += 1
                ElseIf canRaise40 And stat511 > 500 * thresholdFactor / 100 Then
                    choices(slot40) += 1
                ElseIf canRaise30 And stat510 < 30 Then
                    choices(slot30) += 1
                ElseIf canRaise40 And stat511 > 333 * thresholdFactor / 100 Then
                    choices(slot40) += 1
                ElseIf canRaise30 And stat510 < 40 Then
                    choices(slot30) += 1
                ElseIf slot60 > 0 Then
                    If choices(slot60) = 621 Then
                        choices(slot60) = 616
                    ElseIf choices(slot60) = 611 Then
                        choices(slot60) = 0
                    ElseIf choices(slot60) >= 612 And choices(slot60) <= 629 Then
                        choices(slot60) -= 1
                    ElseIf choices(slot60) = 631 Then
                        choices(slot60) = 0
                    ElseIf choices(slot60) >= 632 And choices(slot60) <= 639 Then
                        choices(slot60) -= 1
                    Else
                        isViable = False
                        keepTrying = False
                        Exit Do
                    End If
                Else
                    isViable = False
                    keepTrying = False
                    Exit Do
                End If
            ElseIf stat520 < minimumRangeNeeded Then
                If canRaise30 And stat510 < 20 Then
                    choices(slot30) += 1
                ElseIf canRaise40 And stat511 > 500 * thresholdFactor / 100 Then
                    choices(slot40) += 1
                ElseIf canRaise42 And stat502 < stat501 * 0.66 Then
                    choices(slot42) += 1
                ElseIf slot60 > 0 Then
                    If choices(slot60) = 621 Then
                        choices(slot60) = 616
                    ElseIf choices(slot60) = 611 Then
                        choices(slot60) = 0
                    ElseIf choices(slot60) >= 612 And choices(slot60) <= 629 Then
                        choices(slot60) -= 1
                    ElseIf choices(slot60) = 631 Then
                        choices(slot60) = 0
                    ElseIf choices(slot60) >= 632 And choices(slot60) <= 639 Then
                        choices(slot60) -= 1
                    Else
                        isViable = False
                        keepTrying = False
                        Exit Do
                    End If
                ElseIf canRaise30 And stat510 < 30 Then
                    choices(slot30) += 1
                ElseIf canRaise30 And stat510 < 40 And ModelTypeId >= 111 And ModelTypeId <= 113 Then
                    choices(slot30) += 1
                ElseIf canRaise40 And stat511 > 333 * thresholdFactor / 100 Then
                    choices(slot40) += 1
                ElseIf canRaise42 And stat502 < stat501 * 0.85 Then
                    choices(slot42) += 1
                ElseIf canRaise30 And stat510 < 40 Then
                    choices(slot30) += 1
                ElseIf canRaise42 And stat502 < stat501 * 1.1 Then
                    choices(slot42) += 1
                Else
                    isViable = False
                    keepTrying = False
                    Exit Do
                End If
            Else
                ' Both stat checks passed at this point. With bestFighterNudge on, model type 102
                ' gets its type 30 slot raised up to two more times, each followed by a full
                ' rebuild and recheck, before the design is accepted.
                If bestFighterNudge And canRaise30 And ModelTypeId = 102 And nudgeCount < 2 Then
                    choices(slot30) += 1
                    nudgeCount += 1
                Else
                    isViable = True
                    keepTrying = False
                    Exit Do
                End If
            End If

            ' The adjusted array is copied back into the parameters, so the next pass builds from
            ' it.
            choice1 = choices(1)
            choice2 = choices(2)
            choice3 = choices(3)
            choice4 = choices(4)
            choice5 = choices(5)
            choice6 = choices(6)
            choice7 = choices(7)
        Loop

        game.Data.Turn = savedTurn
        returnList = New SimpleList
        If isViable Then
            returnList.Add(1, choice1, 0, 0, 0, 0, 0, True, False)
            returnList.Add(2, choice2, 0, 0, 0, 0, 0, True, False)
            returnList.Add(3, choice3, 0, 0, 0, 0, 0, True, False)
            returnList.Add(4, choice4, 0, 0, 0, 0, 0, True, False)
            returnList.Add(5, choice5, 0, 0, 0, 0, 0, True, False)
            returnList.Add(6, choice6, 0, 0, 0, 0, 0, True, False)
            returnList.Add(7, choice7, 0, 0, 0, 0, 0, True, False)
        Else
            returnList.Add(1, -1, 0, 0, 0, 0, 0, True, False)
        End If
        Return returnList
    End Function
    ''' <summary>
    ''' Marks an OOB type as free for a regime in list 238, whose rows start with OOB type and
    ''' regime. It then makes sure that every OOB type sharing this type's column 3 value in list
    ''' 236 also has a row for the regime.
    ''' </summary>
    Sub Helper_AddFreeOob(oobTypeId As Integer, regimeId As Integer)
        Dim FoundRow As Integer
        Dim OobTypeRowI As Integer
        Dim OobTypeDisbandsForModelType As Integer
        Dim stringName As String
        Dim tempString As String
        Dim OOBTypes_Stringlist As Integer
        Dim FreeOOB_Stringlist As Integer
        Dim whichOobType As Integer
        stringName = "SE_Data"
        OOBTypes_Stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringName, 236, 0, 0))
        FreeOOB_Stringlist = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringName, 238, 0, 0))
        FoundRow = game.Data.StringListObj(FreeOOB_Stringlist).FindRow2(0, oobTypeId, 1, regimeId)
        If FoundRow > -1 Then
            ' An existing row gets columns 2 and 4 set to 1 and column 5 reset from column 6. A
            ' new row starts with 1, 0, 1 and 999 in both columns 5 and 6.
            game.Data.StringListObj(FreeOOB_Stringlist).Data(FoundRow, 2) = 1
            game.Data.StringListObj(FreeOOB_Stringlist).Data(FoundRow, 4) = 1
            game.Data.StringListObj(FreeOOB_Stringlist).Data(FoundRow, 5) = game.Data.StringListObj(FreeOOB_Stringlist).Data(FoundRow, 6)
        Else
            game.Data.StringListObj(FreeOOB_Stringlist).AddRowWithData(oobTypeId, regimeId, "1", "0", "1", "999", "999", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
        End If
        OobTypeDisbandsForModelType = Val(game.Data.StringListObj(OOBTypes_Stringlist).GetData(0, oobTypeId, 3))
        tempString = ""
        For OobTypeRowI = 0 To game.Data.StringListObj(OOBTypes_Stringlist).Length
            whichOobType = Val(game.Data.StringListObj(OOBTypes_Stringlist).Data(OobTypeRowI, 0))
            If OobTypeDisbandsForModelType = Val(game.Data.StringListObj(OOBTypes_Stringlist).Data(OobTypeRowI, 3)) Then
                ' A related type gets a row only when FindValue2 returns 0 for that type and
                ' regime. Rows added here have column 5 at 0 and column 6 empty. The given type is
                ' scanned too, since it matches its own column 3 value.
                If game.Data.StringListObj(FreeOOB_Stringlist).FindValue2(0, whichOobType, 1, regimeId) = 0 Then
                    game.Data.StringListObj(FreeOOB_Stringlist).AddRowWithData(whichOobType, regimeId, 1, 0, 1, 0, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If
            End If
        Next OobTypeRowI
    End Sub
    ''' <summary>
    ''' Scores how well a ranked list of idea ids fits a faction, using list 202 rows of the form
    ''' (faction, idea id, score in column 2). It returns 0 when the list is Nothing. The list
    ''' passed in is changed in place: entries with weight 0 or less are removed, the list is
    ''' re-sorted, and its weights are overwritten with rank weights.
    ''' </summary>
    Function Helper_GetSimilarityWithFaction(ProfL As SimpleStringList, factionId As Integer) As Integer
        Dim score As Integer
        Dim stringName As String
        Dim ideaId As String
        Dim pScore As Integer
        Dim newscore As Integer
        Dim weight As Integer
        Dim i As Integer

        stringName = "SE_Data"
        Dim SetupIdeas_Stringlist As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringName, 196, 0, 0))
        Dim PollsModifiers_Stringlist As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringName, 197, 0, 0))
        Dim FactionIdeological_Stringlist As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringName, 200, 0, 0))
        Dim IdeologicalOverTime_Stringlist As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringName, 201, 0, 0))

        Dim similarityScores_Stringlist As Integer
        similarityScores_Stringlist = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringName, 202, 0, 0))

        If IsNothing(ProfL) = True Then
            Return 0
        End If

        ProfL.removeWeight0orLower()
        ProfL.ReverseSort()

        ' Each weight is replaced by its rank weight, 6 - CInt(6i / Counter), floored at 1;
        ' Math.Max stops a Counter of 0 from dividing by zero. With Counter = 3, the four entries
        ' get 6, 4, 2 and 1 (the 0 is raised to 1). CInt rounds halves to even, so with Counter =
        ' 4 entry 1 gives 6 - CInt(1.5) = 4 and entry 3 gives 6 - CInt(4.5) = 2.
        For i = 0 To ProfL.Counter
            ProfL.Weight(i) = 6 - CInt((6 * i) / Math.Max(1, ProfL.Counter))
            If ProfL.Weight(i) < 1 Then ProfL.Weight(i) = 1
        Next


        For i = 0 To ProfL.Counter
            ideaId = ProfL.Id(i)
            weight = ProfL.Weight(i)
            ' An idea whose stored score is 0 or below adds nothing to the total.
            pScore = Val(game.Data.StringListObj(similarityScores_Stringlist).GetData2(0, factionId, 1, ideaId, 2))
            If pScore > 0 And weight > 0 Then
                newscore = 0
                ' Scores 1-3 and 4 up are two sides. High scores with heavy weights add points, low
                ' scores with heavy weights subtract, and light weights reverse the sign. For
                ' example, p = 1 and w = 6 give -(3 * 3) = -9, p = 5 and w = 6 give 2 * 3 = 6, p =
                ' 1 and w = 2 give 3 * 2 = 6, and p = 5 and w = 2 give -(2 * 2) = -4.
                If pScore <= 3 Then
                    If weight <= 3 Then
                        newscore = (4 - pScore) * (4 - weight)
                    ElseIf weight > 3 Then
                        newscore = 0 - ((4 - pScore) * (weight - 3))
                    End If
                ElseIf pScore > 3 Then
                    If weight <= 3 Then
                        newscore = -(pScore - 3) * (4 - weight)
                    ElseIf weight > 3 Then
                        newscore = (pScore - 3) * (weight - 3)
                    End If
                End If
                ' score starts at the Integer default of 0 and sums the signed terms.
                score = score + newscore
            End If
        Next

        Return score
    End Function

    ''' <summary>
    ''' Rolls whether a character acts corruptly. The chance is column 29 of the character row, read
    ''' as a percentage. Next(0, 100) returns 0 to 99, so a value of 0 never passes and 100 or more
    ''' always passes.
    ''' </summary>
    Function Helper_CharCorruptionTest(charId As Integer, possibleGainCrd As Integer, Optional data1 As Integer = 0) As Boolean
        Dim result As Boolean
        Dim stringName As String
        Dim Character_Stringlist As Integer
        Dim EmploymentAssignment_Stringlist As Integer
        Dim corruptionPolitics As Boolean
        Dim OverallCorrupt As Integer
        Dim adjustedHypotheticalGainCrd As Integer
        Dim crdGainAlreadyGiven As Integer

        stringName = "SE_Data"
        Character_Stringlist = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringName, 196, 0, 0))
        EmploymentAssignment_Stringlist = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringName, 200, 0, 0))
        corruptionPolitics = Helper_PolticsEnabled()
        If corruptionPolitics = False Then
            OverallCorrupt = Val(game.Data.StringListObj(Character_Stringlist).GetData(0, charId, 29))
            If DrawMod.RandyNumber.Next(0, 100) < OverallCorrupt Then
                Return True
            Else
                Return False
            End If
        ElseIf corruptionPolitics = True Then
            ' With politics enabled, the roll happens only when half of the corruption-scaled gain
            ' exceeds column 43, the gain already given. Otherwise the result is False.
            OverallCorrupt = Val(game.Data.StringListObj(Character_Stringlist).GetData(0, charId, 29))
            crdGainAlreadyGiven = Val(game.Data.StringListObj(Character_Stringlist).GetData(0, charId, 43))
            adjustedHypotheticalGainCrd = possibleGainCrd
            ' These divisions produce Doubles that are rounded back into the Integer, with halves
            ' going to even. For example, gain 200 with corruption 50 gives 100 and then 50. Gain
            ' 25 with corruption 100 gives 25, then 12.5, which is stored as 12. Corruption above
            ' 100 counts as 100.
            adjustedHypotheticalGainCrd = possibleGainCrd * Math.Min(100, OverallCorrupt) / 100
            adjustedHypotheticalGainCrd = adjustedHypotheticalGainCrd / 2
            If adjustedHypotheticalGainCrd > crdGainAlreadyGiven Then
                If DrawMod.RandyNumber.Next(0, 100) < OverallCorrupt Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End If
        Return result
    End Function

End Class
