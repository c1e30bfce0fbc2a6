Option Strict Off
Option Explicit On

Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Runs once per click of the design dialog and rebuilds the whole screen from the posted
    ''' keys. STEP sets the stage: 1 picks a base (new design, an earlier series or a
    ''' blueprint), 2 to 4 pick the core component groups, 5 to 8 pick the air groups, 99 shows
    ''' the aircraft prognosis, and 100 or above records the development order. A stage with
    ''' nothing to offer moves stepNr on, so a later If block in this same call runs instead.
    ''' </summary>
    Public Sub ExecHardcodedDecision_SetModelObjective(ByVal storyId As Integer)
        ' modelId, typeId, checkVal, numA, numB and seriesId are scratch values that many blocks
        ' reuse. Each model-list scan fills them from columns 0, 1, 2, 4, 5 and 6. The choice-list
        ' scans reuse checkVal for the previous model's stat, and numA and numB for group ids.
        ' What each one holds therefore depends on which block wrote it last.
        Dim modelId As Integer
        Dim typeId As Integer
        Dim checkVal As Integer
        Dim numA As Integer
        Dim numB As Integer
        Dim seriesId As Integer
        Dim abortFlag As Integer
        Dim blueprintId As Integer
        Dim characterId As Integer
        Dim charName As String
        Dim modelType As Integer
        ' choice1 to choice7 hold the option value picked for each of the seven component groups,
        ' read from the posted CHOICE1 to CHOICE7 keys. A key that reads as nothing gives 0
        ' through Val. A chosen blueprint overwrites all seven at step 2.
        Dim choice1 As Integer
        Dim choice2 As Integer
        Dim choice3 As Integer
        Dim choice4 As Integer
        Dim choice5 As Integer
        Dim choice6 As Integer
        Dim choice7 As Integer
        ' group1 to group7 hold the group ids taken from the model type's columns 4, 5, 15 and 21
        ' to 24. Every call to Helper_ModelChoiceCost passes them in pairs with choice1 to
        ' choice7.
        Dim group1 As Integer
        Dim group2 As Integer
        Dim group3 As Integer
        Dim group4 As Integer
        Dim group5 As Integer
        Dim group6 As Integer
        Dim group7 As Integer
        ' Most string lists below are looked up in this library. The presentation list and the
        ' button event come from SE_Present instead.
        Dim libName As String = "SE_Data"
        Dim tmp1 As Integer
        Dim tmp2 As Integer
        Dim tmp3 As Integer
        Dim eventId As Integer
        Dim n As Integer
        Dim n2 As Integer
        Dim n3 As Integer
        Dim instanceId As Integer
        Dim maxVersion As Integer
        Dim lastModelId As Integer
        Dim typeDescription As String
        Dim typeName As String
        Dim noChoice As Boolean
        Dim hasOptions As Boolean
        Dim hasPrevious As Boolean
        Dim orgId As Integer
        Dim orgType As Integer
        Dim regimeId As Integer
        Dim s As String
        Dim s1 As String
        Dim s2 As String
        Dim s3 As String
        Dim s4 As String
        Dim effectsText As String
        Dim costText As String
        Dim picName As String
        Dim firstVersionCount As Integer
        Dim leaderId As Integer
        Dim optionList As SimpleList
        Dim ioListId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim list191 As Integer
        Dim characterList As Integer
        Dim list204 As Integer
        Dim list123 As Integer
        Dim list148 As Integer
        Dim list144 As Integer
        Dim orgList As Integer
        Dim list188 As Integer
        Dim presentList As Integer
        Dim orgStatList As Integer
        Dim list189 As Integer
        Dim orgDataList As Integer
        Dim list190 As Integer
        Dim modelTypeList As Integer
        Dim modelStatList As Integer
        Dim choiceList As Integer
        Dim modelList As Integer
        Dim varList As Integer
        Dim logicList As Integer
        Dim blueprintList As Integer
        ' stepNr is the stage drawn on this call. It can move forward several times within one
        ' call, because a stage with nothing to offer sets the next value and the following If
        ' block picks it up.
        Dim stepNr As Integer
        Dim versionNr As Integer
        Dim foundId As Integer
        Dim temp As Integer
        Dim foundSeries As Integer
        Dim blueChoice As Integer
        Dim choiceValue As Integer
        Dim orgType1 As Integer
        Dim orgType2 As Integer
        Dim xPos As Integer
        Dim yPos As Integer
        Dim memoryChoice() As Integer
        Dim bpList1 As SimpleList
        Dim bpList2 As SimpleList
        Dim bpList3 As SimpleList
        Dim groupList As SimpleList
        Dim gfxText As SimpleStringList
        Dim baseCost As SimpleList
        Dim totalCost As SimpleList
        Dim isViable As Boolean
        Dim choiceStrings As SimpleStringList
        Dim choiceKey As String
        Dim groupNr As Integer
        Dim effectsHeight As Integer
        Dim tempModelId As Integer
        Dim tempCost As Integer
        Dim oldVersion As Integer
        Dim list229 As Integer
        Dim list363 As Integer
        Dim list230 As Integer
        Dim list514 As Integer
        Dim takeoffSpeed As Integer
        Dim airSpeed As Integer
        Dim maxRange As Integer
        Dim hexRange As Integer
        Dim groundSpeed As Integer
        Dim designViable As Boolean
        Dim verdictType As Integer
        Dim newModelId As Integer
        Dim newModelCost As Integer

        ' The regime whose turn it is owns the new model. Its id filters model rows and
        ' blueprints, and it is written into the logic variables.
        regimeId = game.Data.RegimeObj(game.Data.Turn).id
        ' CheckStringlistID returns a library list id, and GetStringListByID turns it into an
        ' index into game.Data.StringListObj. Every later read and write goes through these
        ' indexes.
        list191 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 191, 0, 0))
        characterList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 196, 0, 0))
        list204 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 204, 0, 0))
        list191 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 191, 0, 0))
        characterList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 196, 0, 0))
        list123 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 123, 0, 0))
        list148 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 148, 0, 0))
        list144 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 144, 0, 0))
        orgList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 184, 0, 0))
        list188 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 188, 0, 0))
        presentList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))
        orgStatList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 185, 0, 0))
        list189 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 189, 0, 0))
        orgDataList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 186, 0, 0))
        list190 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 190, 0, 0))
        modelTypeList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 225, 0, 0))
        modelStatList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 363, 0, 0))
        choiceList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 232, 0, 0))
        modelList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 228, 0, 0))
        varList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 169, 0, 0))
        logicList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 168, 0, 0))
        ' Blueprint rows are read from these columns: 0 row id, 1 model type, 2 regime, 3 name,
        ' and 15 to 21 the stored choices for the seven groups.
        blueprintList = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(libName, 567, 0, 0))
        ' A fresh entry sets all seven remembered choices to 1. The memory is then active, and
        ' any option whose value is 1 gets the "†" mark.
        If CInt(Val(CheckUDSKey("COMING_IN_FRESH", "", 0, 0))) > 0 Then
            game.Data.StringListObj(varList).SetData(0, "MEMORY_AIR_CHOICE1", 1, 0, True)
            game.Data.StringListObj(varList).SetData(0, "MEMORY_AIR_CHOICE2", 1, 0, True)
            game.Data.StringListObj(varList).SetData(0, "MEMORY_AIR_CHOICE3", 1, 0, True)
            game.Data.StringListObj(varList).SetData(0, "MEMORY_AIR_CHOICE4", 1, 0, True)
            game.Data.StringListObj(varList).SetData(0, "MEMORY_AIR_CHOICE5", 1, 0, True)
            game.Data.StringListObj(varList).SetData(0, "MEMORY_AIR_CHOICE6", 1, 0, True)
            game.Data.StringListObj(varList).SetData(0, "MEMORY_AIR_CHOICE7", 1, 0, True)
        End If
        ' BLUEFLAG is posted by the flags drawn at step 1. It is 0 when "No" was picked and also
        ' before any blueprint question has been shown.
        blueprintId = CInt(Val(CheckUDSKey("BLUEFLAG", "", 0, 0)))
        ' The CHOICE key carries the model type being designed, not a component choice. Every
        ' stage re-posts it as a hidden key, so the type stays the same across the whole dialog.
        modelType = CInt(Val(CheckUDSKey("CHOICE", "", 0, 0)))
        abortFlag = CInt(Val(CheckUDSKey("ABORT", "", 0, 0)))
        stepNr = CInt(Val(CheckUDSKey("STEP", "", 0, 0)))
        ' VERSION is the series id picked at step 1, or 0 for a brand-new series. Later stages
        ' re-post it, so the version scan below finds the same series on every call.
        versionNr = CInt(Val(CheckUDSKey("VERSION", "", 0, 0)))
        choice1 = CInt(Val(CheckUDSKey("CHOICE1", "", 0, 0)))
        choice2 = CInt(Val(CheckUDSKey("CHOICE2", "", 0, 0)))
        choice3 = CInt(Val(CheckUDSKey("CHOICE3", "", 0, 0)))
        choice4 = CInt(Val(CheckUDSKey("CHOICE4", "", 0, 0)))
        choice5 = CInt(Val(CheckUDSKey("CHOICE5", "", 0, 0)))
        choice6 = CInt(Val(CheckUDSKey("CHOICE6", "", 0, 0)))
        choice7 = CInt(Val(CheckUDSKey("CHOICE7", "", 0, 0)))
        ' A STEP that is missing or 0 starts the dialog at the base question.
        If stepNr < 1 Then
            stepNr = 1
        End If
        ' Any value below 1 becomes 0, so a negative series id is treated as a new series.
        If versionNr < 1 Then
            versionNr = 0
        End If
        ' Only the first three choices are clamped at 0. choice4 to choice7 are used exactly as
        ' posted.
        If choice1 < 0 Then
            choice1 = 0
        End If
        If choice2 < 0 Then
            choice2 = 0
        End If
        If choice3 < 0 Then
            choice3 = 0
        End If
        ' INSTANCE1ID is the organisation's row id. It serves as orgId and also as the instance
        ' key of the presentation row that is removed on abort or commit.
        instanceId = CInt(Val(CheckUDSKey("INSTANCE1ID", "", 0, 0)))
        orgId = instanceId
        ' Column 1 of the org row is its type. Step 1 offers only series whose model type names
        ' this org type in column 7 or 8.
        orgType = CInt(Val(game.Data.StringListObj(orgList).GetData(0, orgId, 1)))
        maxVersion = 0
        lastModelId = 0
        firstVersionCount = 0
        ' Length is the last row index, -1 for an empty list, hence To Length. maxVersion ends
        ' as the highest version number (column 4) with column 5 above 0 in the series being
        ' extended. For example, with versions 1, 2 and 3 in series 7, the new row gets
        ' version 4. With versionNr 0, maxVersion stays 0 and the new row gets version 1.
        For n = 0 To game.Data.StringListObj(modelList).Length
            modelId = CInt(Val(game.Data.StringListObj(modelList).Data(n, 0)))
            typeId = CInt(Val(game.Data.StringListObj(modelList).Data(n, 1)))
            checkVal = CInt(Val(game.Data.StringListObj(modelList).Data(n, 2)))
            numA = CInt(Val(game.Data.StringListObj(modelList).Data(n, 4)))
            numB = CInt(Val(game.Data.StringListObj(modelList).Data(n, 5)))
            seriesId = CInt(Val(game.Data.StringListObj(modelList).Data(n, 6)))
            If numA = 1 And typeId = modelType Then
                firstVersionCount += 1
            End If
            ' Without the versionNr > 0 test, a new series (versionNr 0) would match every row
            ' whose column 6 is 0. lastModelId is later used to price the upgrade, to mark the
            ' previous model's choices with "*", and to name the series in the final message.
            If seriesId = versionNr And numA > maxVersion And typeId = modelType And versionNr > 0 And numB > 0 Then
                maxVersion = numA
                lastModelId = modelId
            End If
        Next
        ' The development round is stamped on every call, including when the player aborts.
        game.Data.StringListObj(orgDataList).SetData2(0, orgId, 1, "confirmDevelopment", 2, game.Data.Round, True)
        optionList = New SimpleList()
        ' The regime-wide role-8 character is looked up first, so it can stand in when the org has
        ' no role-5 character of its own.
        leaderId = Helper_GetCharacterId(regimeId, 8, 0, 0, -1)
        characterId = Helper_GetCharacterId(regimeId, 5, orgId, 0, -1)
        noChoice = False
        If modelType = 0 Then
            noChoice = True
        End If
        ' When the org has no character in role 5, the regime's role-8 character speaks
        ' instead.
        If characterId < 1 Then
            characterId = leaderId
        End If
        ' Columns 3 and 4 of the character row are joined into charName. Column 2 and the job
        ' title are read into s1 and s4, which later blocks overwrite.
        s1 = game.Data.StringListObj(characterList).GetData(0, characterId, 2)
        s2 = game.Data.StringListObj(characterList).GetData(0, characterId, 3)
        s3 = game.Data.StringListObj(characterList).GetData(0, characterId, 4)
        s4 = Helper_GetCharacterJobTitle(characterId, False, False)
        charName = s2 & " " & s3
        ' Clears the dialog before any stage draws, so each call builds its screen from nothing.
        IO_AddClear()
        ' Abort removes the pending presentation row, clears the org's stat 5 column 4, and
        ' leaves before anything is drawn. The screen was already cleared above.
        If abortFlag > 0 Then
            game.Data.StringListObj(orgDataList).SetData2(0, orgId, 1, "confirmDevelopment", 2, game.Data.Round, True)
            ' FindRow2 matches column 11 to storyId and column 12 to instanceId, which picks out
            ' the presentation row for this dialog and org.
            temp = game.Data.StringListObj(presentList).FindRow2(11, storyId, 12, instanceId)
            game.Data.StringListObj(presentList).RemoveRow(temp)
            game.EditObj.interfaceCue = 2
            game.Data.StringListObj(orgStatList).SetData2(0, orgId, 1, 5, 4, 0, False)
            Exit Sub
        End If
        ' Column 1 of the model type is its display name and column 17 its description. The name
        ' is used in each stage's heading, and the description only in the step 1 panel.
        typeName = game.Data.StringListObj(modelTypeList).GetData(0, modelType, 1)
        typeDescription = game.Data.StringListObj(modelTypeList).GetData(0, modelType, 17)
        ' This loop only decides whether step 1 is shown at all. It has no column-5 test,
        ' unlike the list built below.
        If stepNr = 1 Then
            hasPrevious = False
            optionList = New SimpleList()
            For n = 0 To game.Data.StringListObj(modelList).Length
                modelId = CInt(Val(game.Data.StringListObj(modelList).Data(n, 0)))
                typeId = CInt(Val(game.Data.StringListObj(modelList).Data(n, 1)))
                checkVal = CInt(Val(game.Data.StringListObj(modelList).Data(n, 2)))
                numA = CInt(Val(game.Data.StringListObj(modelList).Data(n, 4)))
                seriesId = CInt(Val(game.Data.StringListObj(modelList).Data(n, 6)))
                ' Column 2 of a model row is its owning regime, so only the current regime's own
                ' series can count as earlier work.
                If typeId = modelType And checkVal = regimeId And seriesId > 0 Then
                    ' Columns 7 and 8 of the model type name the two org types that may develop
                    ' it.
                    orgType1 = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, typeId, 7)))
                    orgType2 = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, typeId, 8)))
                    If orgType1 = orgType Or orgType2 = orgType Then
                        optionList.AddWeight(seriesId, 1, 0, 0, 0, 0, 0, True, False, False)
                        hasPrevious = True
                    End If
                End If
            Next
            ' Blueprints only count when Designer is at least 175 and the blueprint list has
            ' rows for this model type and regime.
            If CInt(Val(game.Data.Designer)) >= 175 AndAlso game.Data.StringListObj(blueprintList).Length > -1 Then
                bpList1 = New SimpleList()
                For n2 = 0 To game.Data.StringListObj(blueprintList).Length
                    If CInt(Val(game.Data.StringListObj(blueprintList).Data(n2, 1))) = modelType AndAlso CInt(Val(game.Data.StringListObj(blueprintList).Data(n2, 2))) = regimeId Then
                        modelId = CInt(Val(game.Data.StringListObj(blueprintList).Data(n2, 0)))
                        bpList1.Add(modelId, 1, 0, 0, 0, 0, 0, True, False)
                    End If
                Next
                ' Counter is the last index in the list, so -1 means that no blueprint matched
                ' this type and regime.
                If bpList1.Counter > -1 Then
                    hasPrevious = True
                End If
            End If
            ' With no earlier series and no blueprint, the base question is skipped and step 2
            ' runs in this same call.
            If Not hasPrevious Then
                stepNr = 2
            End If
        End If
        ' stepNr is still 1 here only when step 1 will be shown. After the fallthrough above it is
        ' already 2, so the large faded background is drawn instead of the side panel.
        If stepNr <= 1 Then
            ' xPos and yPos are still 0 here, because they are set further down. The picture's
            ' left edge is at 5 + 1120 - 548 = 577.
            IO_AddTemporaryPic(xPos + 5 + 1120 - 548, yPos + 105, 548, 324, "shadow/complex1/model/" & modelType.ToString() & ".png", Color.FromArgb(200, 255, 255, 255), 0)
            IO_AddTemporaryPic(xPos + 5 + 1120 - 548, yPos + 105 + 324, 548, 50, "shadow/random/whiteblock4.png", Color.FromArgb(60, 0, 0, 0), 0)
            IO_AddTemporaryPic(xPos + 5 + 1120 - 548, yPos + 105 + 324 + 50, 548, 120, "shadow/random/whiteblock4.png", Color.FromArgb(20, 0, 0, 0), 0)
            IO_AddTextCenter(typeName, xPos + 5 + 1120 - 548, yPos + 115 + 324, 548, IO_ColNr.Black, IO_FontNr.SmallHeader)
            IO_AddTextCenter(typeDescription, xPos + 5 + 1120 - 548 + 40, yPos + 115 + 324 + 50, 468, IO_ColNr.Black, IO_FontNr.Small)
        Else
            ' 5 + 560 - 521 = 44, so the 1041-wide picture is roughly centred at 560.
            IO_AddTemporaryPic(xPos + 5 + 560 - 521, yPos + 5, 1041, 616, "shadow/complex1/model/" & modelType.ToString() & ".png", Color.FromArgb(40, 255, 255, 255), 0)
        End If
        ' These variables must be written before the choice loops, because the logic strings
        ' in column 4 of the choice list are evaluated against varList.
        game.Data.StringListObj(varList).SetData(0, "REGID", 1, regimeId, False)
        game.Data.StringListObj(varList).SetData(0, "REGIMEID", 1, regimeId, False)
        game.Data.StringListObj(varList).SetData(0, "ROUND", 1, game.Data.Round, False)
        game.Data.StringListObj(varList).SetData(0, "ORGID", 1, orgId, False)
        ' MODELTYPE lets the logic strings in the choice list depend on the type being designed,
        ' as well as on the regime, round and org.
        game.Data.StringListObj(varList).SetData(0, "MODELTYPE", 1, modelType, True)
        ' The array is indexed by stepNr. Slot 2 holds MEMORY_AIR_CHOICE1, and so on up to
        ' slot 8 for MEMORY_AIR_CHOICE7.
        ReDim memoryChoice(19)
        ' Only MEMORY_AIR_CHOICE1 decides whether the memory is used at all. When it is 0, every
        ' slot from 0 to 9 becomes -1, even if the other six keys hold values.
        memoryChoice(2) = CInt(Val(game.Data.StringListObj(varList).GetData(0, "MEMORY_AIR_CHOICE1", 1)))
        If memoryChoice(2) > 0 Then
            memoryChoice(3) = CInt(Val(game.Data.StringListObj(varList).GetData(0, "MEMORY_AIR_CHOICE2", 1)))
            memoryChoice(4) = CInt(Val(game.Data.StringListObj(varList).GetData(0, "MEMORY_AIR_CHOICE3", 1)))
            memoryChoice(5) = CInt(Val(game.Data.StringListObj(varList).GetData(0, "MEMORY_AIR_CHOICE4", 1)))
            memoryChoice(6) = CInt(Val(game.Data.StringListObj(varList).GetData(0, "MEMORY_AIR_CHOICE5", 1)))
            memoryChoice(7) = CInt(Val(game.Data.StringListObj(varList).GetData(0, "MEMORY_AIR_CHOICE6", 1)))
            memoryChoice(8) = CInt(Val(game.Data.StringListObj(varList).GetData(0, "MEMORY_AIR_CHOICE7", 1)))
        Else
            ' With no memory, every slot is -1, which matches no option value. Slots 10 to 19
            ' keep 0.
            For n = 0 To 9
                memoryChoice(n) = -1
            Next
        End If
        ' The Select, Confirm and Negative! buttons pass this event id with their posted key. The
        ' Cancel buttons pass -1 instead.
        eventId = CheckGetEventByLib("SE_Present", 517, 0, 0)
        ' Layout starts at (40, 50). Each stage moves yPos down as it adds text, and moves xPos
        ' across as it adds cards.
        xPos = 40
        yPos = 50
        group1 = 0
        group2 = 0
        group3 = 0
        group4 = 0
        group5 = 0
        group6 = 0
        group7 = 0
        ' With modelType 0, all seven group ids stay 0, and every cost call gets empty group
        ' slots.
        If modelType > 0 Then
            group1 = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, modelType, 4)))
            group2 = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, modelType, 5)))
            group3 = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, modelType, 15)))
            ' Groups 4 to 7 stay 0 unless air is enabled. The cost calls then pass group 0 for
            ' them.
            If game.EventRelatedObj.Helper_AirEnabled() Then
                group4 = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, modelType, 21)))
                group5 = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, modelType, 22)))
                group6 = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, modelType, 23)))
                group7 = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, modelType, 24)))
            End If
        End If
        If stepNr = 1 Then
            hasOptions = False
            ' The list is rebuilt from scratch, this time with the column-5 test. A series whose
            ' rows all have column 5 at 0 can make step 1 appear, yet it is not offered as a base.
            optionList = New SimpleList()
            For n = 0 To game.Data.StringListObj(modelList).Length
                modelId = CInt(Val(game.Data.StringListObj(modelList).Data(n, 0)))
                typeId = CInt(Val(game.Data.StringListObj(modelList).Data(n, 1)))
                checkVal = CInt(Val(game.Data.StringListObj(modelList).Data(n, 2)))
                numA = CInt(Val(game.Data.StringListObj(modelList).Data(n, 4)))
                numB = CInt(Val(game.Data.StringListObj(modelList).Data(n, 5)))
                seriesId = CInt(Val(game.Data.StringListObj(modelList).Data(n, 6)))
                ' Unlike the check above, only rows with column 5 above 0 are offered as a
                ' base.
                If numB > 0 And typeId = modelType And checkVal = regimeId And seriesId > 0 Then
                    orgType1 = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, typeId, 7)))
                    orgType2 = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, typeId, 8)))
                    If orgType1 = orgType Or orgType2 = orgType Then
                        optionList.AddWeight(seriesId, 1, 0, 0, 0, 0, 0, True, False, False)
                        hasOptions = True
                    End If
                End If
            Next
            If CInt(Val(game.Data.Designer)) >= 175 AndAlso game.Data.StringListObj(blueprintList).Length > -1 Then
                bpList2 = New SimpleList()
                For n2 = 0 To game.Data.StringListObj(blueprintList).Length
                    If CInt(Val(game.Data.StringListObj(blueprintList).Data(n2, 1))) = modelType AndAlso CInt(Val(game.Data.StringListObj(blueprintList).Data(n2, 2))) = regimeId Then
                        modelId = CInt(Val(game.Data.StringListObj(blueprintList).Data(n2, 0)))
                        bpList2.Add(modelId, 1, 0, 0, 0, 0, 0, True, False)
                    End If
                Next
                If bpList2.Counter > -1 Then
                    hasOptions = True
                End If
            End If
            If hasOptions Then
                s = "Sir," & vbCrLf & vbCrLf & "Are we going to build upon previous design work?"
                yPos += IO_AddTextAndReturnHeight(s, xPos, yPos, 800, IO_ColNr.Black, IO_FontNr.Regular)
                ' yPos has already moved past the question by its measured height. The extra 20
                ' pixels separate the question from the first option row.
                yPos += 20
                s = "Make a brand new Design"
                ' The brand new design is priced without a base model. Each series below is
                ' priced against its latest version.
                s = s & " (" & Helper_GetModelCost(modelType, False, 0, game.Data.RegimeObj(game.Data.Turn).id).ToString() & " BP)"
                ' Option text starts at x 200, beside the 150-wide Select button at xPos 40. Each
                ' option row takes 40 pixels.
                IO_AddText(s, 200, yPos + 3, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                ' VERSION 0 means a new series. A series id means building on that series.
                IO_AddButton("Select", xPos, yPos, 150, "VERSION", 0, 0, "Click to improve upon this model", eventId, 0)
                yPos += 40
                If optionList.Counter > -1 Then
                    For n2 = 0 To optionList.Counter
                        foundId = 0
                        temp = 0
                        foundSeries = 0
                        ' This inner scan runs once per offered series. Its cost grows with the
                        ' number of series times the number of model rows.
                        For n = 0 To game.Data.StringListObj(modelList).Length
                            modelId = CInt(Val(game.Data.StringListObj(modelList).Data(n, 0)))
                            typeId = CInt(Val(game.Data.StringListObj(modelList).Data(n, 1)))
                            checkVal = CInt(Val(game.Data.StringListObj(modelList).Data(n, 2)))
                            numA = CInt(Val(game.Data.StringListObj(modelList).Data(n, 4)))
                            numB = CInt(Val(game.Data.StringListObj(modelList).Data(n, 5)))
                            seriesId = CInt(Val(game.Data.StringListObj(modelList).Data(n, 6)))
                            ' Per offered series, keeps the row with the highest version
                            ' number whose column 5 is above 0, and offers that as the base to
                            ' improve.
                            If seriesId = optionList.Id(n2) AndAlso (numA > temp And numB > 0) Then
                                temp = numA
                                foundId = modelId
                                foundSeries = seriesId
                            End If
                        Next
                        ' foundId stays 0 when the series' usable rows all have version 0 or less,
                        ' because temp starts at 0. That series then gets no button.
                        If foundId > 0 Then
                            ' Column 3 of a model row is its name, shown in "Build upon" and in
                            ' the final acknowledgement.
                            s1 = game.Data.StringListObj(modelList).GetData(0, foundId, 3)
                            s = "Build upon " & s1
                            ' The upgrade is priced with the True flag and the found row as base,
                            ' unlike the brand-new design above, which passes False and 0.
                            s = s & " (" & Helper_GetModelCost(modelType, True, foundId, game.Data.RegimeObj(game.Data.Turn).id).ToString() & " BP)"
                            IO_AddText(s, 200, yPos + 3, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            ' The button posts the series id, not the model id, as VERSION. On the
                            ' next call the version scan at the top finds this same latest row
                            ' again as lastModelId.
                            IO_AddButton("Select", xPos, yPos, 150, "VERSION", foundSeries, 0, "Click to improve upon this model", eventId, 0)
                            yPos += 40
                        End If
                    Next
                End If
                ' The blueprint search is repeated here so the list can be drawn. The Management
                ' Screen tip shows only when the blueprint library is empty. A library that has
                ' rows, but none for this type and regime, shows neither.
                If CInt(Val(game.Data.Designer)) >= 175 Then
                    If game.Data.StringListObj(blueprintList).Length > -1 Then
                        bpList3 = New SimpleList()
                        For n2 = 0 To game.Data.StringListObj(blueprintList).Length
                            If CInt(Val(game.Data.StringListObj(blueprintList).Data(n2, 1))) = modelType AndAlso CInt(Val(game.Data.StringListObj(blueprintList).Data(n2, 2))) = regimeId Then
                                modelId = CInt(Val(game.Data.StringListObj(blueprintList).Data(n2, 0)))
                                bpList3.Add(modelId, 1, 0, 0, 0, 0, 0, True, False)
                            End If
                        Next
                        If bpList3.Counter > -1 Then
                            yPos += 40
                            s = "Blueprints are available for this Model Type." & vbCrLf & "Do we use a Blue Print?"
                            yPos += IO_AddTextAndReturnHeight(s, xPos, yPos, 800, IO_ColNr.Black, IO_FontNr.RegularBold)
                            yPos += 10
                            ' BLUEFLAG 0 is the "No" choice. Any other value is the blueprint
                            ' row id used at step 2.
                            IO_AddFlag(xPos, yPos, "Without a Blueprint we will walk you through all the design steps.", "BLUEFLAG", 0, 0, 1, 1, 0)
                            IO_AddText("No", xPos + 40, yPos + 4, 700, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                            yPos += 35
                            For n2 = 0 To bpList3.Counter
                                ' Column 3 is the blueprint's name. Column 1 is its model type,
                                ' which decides which of the seven groups are listed beneath it.
                                s2 = game.Data.StringListObj(blueprintList).GetData(0, bpList3.Id(n2), 3)
                                typeId = CInt(Val(game.Data.StringListObj(blueprintList).GetData(0, bpList3.Id(n2), 1)))
                                IO_AddFlag(xPos, yPos, "Selecting a Blueprint will communicate all your preferences to the design teams immediately and send them off to work.", "BLUEFLAG", bpList3.Id(n2), 0, 0, 1, 0)
                                IO_AddText(s2, xPos + 40, yPos + 4, 700, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                                yPos += 23
                                ' groupList pairs each group index 1 to 7 (Id) with its group id
                                ' (Weight) from model-type columns 4, 5, 15 and 21 to 24. Groups
                                ' whose id is 0 are left out. Unlike group4 to group7 above, the
                                ' air columns are read here whether or not air is enabled.
                                groupList = New SimpleList()
                                temp = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, typeId, 4)))
                                If temp > 0 Then
                                    groupList.Add(1, temp, 0, 0, 0, 0, 0, True, False)
                                End If
                                temp = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, typeId, 5)))
                                If temp > 0 Then
                                    groupList.Add(2, temp, 0, 0, 0, 0, 0, True, False)
                                End If
                                temp = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, typeId, 15)))
                                If temp > 0 Then
                                    groupList.Add(3, temp, 0, 0, 0, 0, 0, True, False)
                                End If
                                temp = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, typeId, 21)))
                                If temp > 0 Then
                                    groupList.Add(4, temp, 0, 0, 0, 0, 0, True, False)
                                End If
                                temp = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, typeId, 22)))
                                If temp > 0 Then
                                    groupList.Add(5, temp, 0, 0, 0, 0, 0, True, False)
                                End If
                                temp = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, typeId, 23)))
                                If temp > 0 Then
                                    groupList.Add(6, temp, 0, 0, 0, 0, 0, True, False)
                                End If
                                temp = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, typeId, 24)))
                                If temp > 0 Then
                                    groupList.Add(7, temp, 0, 0, 0, 0, 0, True, False)
                                End If
                                If groupList.Counter > -1 Then
                                    For n3 = 0 To groupList.Counter
                                        temp = groupList.Id(n3)
                                        foundSeries = groupList.Weight(n3)
                                        ' temp runs 1 to 7, so this reads blueprint columns 15
                                        ' to 21, the same ones used when the blueprint is
                                        ' applied.
                                        blueChoice = CInt(Val(game.Data.StringListObj(blueprintList).GetData(0, bpList3.Id(n2), 14 + temp)))
                                        s1 = "None"
                                        If blueChoice > 0 Then
                                            ' The choice row is found by its value in column 6,
                                            ' without the group filter used at steps 2 to 8. Its
                                            ' column 3 is the component name.
                                            s1 = game.Data.StringListObj(choiceList).GetData(6, blueChoice, 3)
                                            ' A name of one character or less is treated as
                                            ' missing. That component then draws no line and adds
                                            ' no height.
                                            If s1.Length > 1 Then
                                                s1 = "•" & s1
                                                IO_AddText(s1, xPos + 60, yPos + 4, 500, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                                                yPos += 13
                                            End If
                                        End If
                                    Next
                                End If
                                ' A blueprint with no component lines still gets 12 pixels of
                                ' spacing. Otherwise the rows are followed by a 4-pixel gap.
                                If groupList.Counter = -1 Then
                                    yPos += 12
                                Else
                                    yPos += 4
                                End If
                            Next
                        End If
                    Else
                        s = "Keep in mind, sir, that is also possible to create" & vbCrLf & "Blue Prints in your Management Screen."
                        yPos += IO_AddTextAndReturnHeight(s, xPos, yPos, 800, IO_ColNr.Black, IO_FontNr.RegularBold)
                    End If
                End If
                ' Cancel uses event -1, so clicking it does not re-run this design event.
                IO_AddButton("Cancel", xPos, yPos, 150, "VERSION", 0, 0, "Click to cancel making a new model.", -1, 0)
                ' These hidden keys go out with every click on this screen, so the next call knows
                ' the model type, the org and the story.
                IO_AddHidden("CHOICE", modelType)
                IO_AddHidden("INSTANCE1ID", instanceId)
                IO_AddHidden("STORYID", storyId)
                ' Hidden keys carry the state into the next call, which reads them back
                ' through CheckUDSKey.
                IO_AddHidden("STEP", 2)
            Else
                ' This is reached when the first scan found earlier work but this stricter scan
                ' found none, for example when a series' rows all have column 5 at 0 and there is
                ' no blueprint. Step 2 then runs in this same call.
                stepNr = 2
            End If
        End If
        ' A chosen blueprint fills all seven choices from its columns 15 to 21 and jumps to
        ' 100. This skips steps 2 to 8, but an aircraft type still gets the prognosis. These
        ' are the same columns as 14 + group index read at step 1.
        If stepNr = 2 And blueprintId > 0 Then
            stepNr = 100
            ' These values replace whatever CHOICE keys were posted. They are also what the commit
            ' block stores on the org.
            choice1 = CInt(Val(game.Data.StringListObj(blueprintList).GetData(0, blueprintId, 15)))
            choice2 = CInt(Val(game.Data.StringListObj(blueprintList).GetData(0, blueprintId, 16)))
            choice3 = CInt(Val(game.Data.StringListObj(blueprintList).GetData(0, blueprintId, 17)))
            choice4 = CInt(Val(game.Data.StringListObj(blueprintList).GetData(0, blueprintId, 18)))
            choice5 = CInt(Val(game.Data.StringListObj(blueprintList).GetData(0, blueprintId, 19)))
            choice6 = CInt(Val(game.Data.StringListObj(blueprintList).GetData(0, blueprintId, 20)))
            choice7 = CInt(Val(game.Data.StringListObj(blueprintList).GetData(0, blueprintId, 21)))
        End If
        If stepNr = 2 Then
            hasOptions = False
            optionList = New SimpleList()
            ' Column 4 of the model type is the group id for this step. Only choice rows whose
            ' column 0 equals it are offered.
            numA = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, modelType, 4)))
            ' numA filters the choice rows and numB is passed to Helper_GetModelChoiceGfxAndText.
            ' At this step both hold the same group id from column 4.
            numB = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, modelType, 4)))
            For n = 0 To game.Data.StringListObj(choiceList).Length
                ' Choice-list columns read in these scans: 0 group id, 1 stat type, 3 option name,
                ' 4 optional logic string, 5 the step's question, and 6 the option value that is
                ' posted and priced.
                foundId = CInt(Val(game.Data.StringListObj(choiceList).Data(n, 0)))
                typeId = CInt(Val(game.Data.StringListObj(choiceList).Data(n, 1)))
                s2 = game.Data.StringListObj(choiceList).Data(n, 3)
                s3 = game.Data.StringListObj(choiceList).Data(n, 4)
                choiceValue = CInt(Val(game.Data.StringListObj(choiceList).Data(n, 6)))
                checkVal = -1
                ' checkVal stays -1 without a previous model, so no option gets the "*" mark.
                If lastModelId > 0 Then
                    ' GetData2 finds the previous model's stat row whose column 1 equals this
                    ' row's stat type and returns its column 2. For example, if the last version
                    ' stored 3 for this stat and this row's value is 3, the option gets the "*"
                    ' mark.
                    checkVal = CInt(Val(game.Data.StringListObj(modelStatList).GetData2(0, lastModelId, 1, typeId, 2)))
                End If
                ' A row with a logic string in column 4 is offered only when that logic
                ' evaluates to 1 or more. A row without one is always offered.
                If foundId = numA Then
                    If s3.Length > 0 Then
                        ' The logic string is evaluated with the logic list and the variables
                        ' written above. A result of 0 or less leaves the row out, although
                        ' hasOptions may still be true from an earlier row.
                        temp = CheckLogicStringStart(game.Data.StringListObj(logicList).ID, game.Data.StringListObj(varList).ID, s3, 0, Nothing)
                        If temp >= 1 Then
                            hasOptions = True
                            ' Id is the choice-list row index and Data1 is the choice value.
                            ' Data2 is 1 when the value equals the previous model's stat for
                            ' this type, shown as "*" and a stronger highlight.
                            If checkVal = choiceValue Then
                                optionList.Add(n, 1, choiceValue, 1, 0, 0, 0, True, False)
                            Else
                                optionList.Add(n, 1, choiceValue, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    Else
                        If checkVal = choiceValue Then
                            optionList.Add(n, 1, choiceValue, 1, 0, 0, 0, True, False)
                        Else
                            optionList.Add(n, 1, choiceValue, 0, 0, 0, 0, True, False)
                        End If
                        hasOptions = True
                    End If
                End If
            Next
            ' hasOptions can be true while nothing was added. The empty list decides, and the
            ' step is skipped.
            If optionList.Counter < 0 Then
                hasOptions = False
            End If
            If hasOptions Then
                ' The step's question text is taken from column 5 of the first offered row.
                s4 = game.Data.StringListObj(choiceList).Data(optionList.Id(0), 5)
                s = "Sir," & vbCrLf & vbCrLf & "For this " & typeName & " Model Type..." & vbCrLf & s4
                IO_AddText(s, xPos, yPos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                ' A fixed 90 pixels are left for the question, because IO_AddText returns no
                ' height, unlike the measured text at step 1.
                yPos += 90
                For n = 0 To optionList.Counter
                    gfxText = New SimpleStringList()
                    gfxText = Helper_GetModelChoiceGfxAndText(numB, optionList.Data1(n))
                    s = game.Data.StringListObj(choiceList).Data(optionList.Id(n), 3)
                    If optionList.Data2(n) > 0 Then
                        s &= "*"
                    End If
                    effectsText = ""
                    costText = ""
                    ' baseCost holds only this option's effect. totalCost includes the earlier
                    ' choices, with the True flag.
                    baseCost = Helper_ModelChoiceCost(regimeId, modelType, group1, optionList.Data1(n), 0, 0, 0, 0, False, 0, 0, 0, 0, 0, 0, 0, 0)
                    totalCost = Helper_ModelChoiceCost(regimeId, modelType, group1, optionList.Data1(n), 0, 0, 0, 0, True, 0, 0, 0, 0, 0, 0, 0, 0)
                    isViable = True
                    If Helper_AirEnabled() Then
                        tmp1 = totalCost.FindWeight(5, -1, -1, -1, -1, -1)
                        tmp2 = totalCost.FindWeight(500, -1, -1, -1, -1, -1)
                        tmp3 = totalCost.FindWeight(501, -1, -1, -1, -1, -1)
                        ' Hides an option when the totals for weights 5 and 500 together
                        ' exceed the total for 501. For example, 30 + 20 > 40 hides it. When
                        ' the 501 total is zero or below, nothing is hidden.
                        If tmp1 + tmp2 > tmp3 And tmp3 > 0 Then
                            isViable = False
                        End If
                    End If
                    ' A non-viable option draws no card and does not move xPos, so the next viable
                    ' option takes its place in the grid.
                    If isViable Then
                        ' The helper returns three strings by position: effects text, cost text
                        ' and the card picture name.
                        choiceStrings = Helper_SetStringsForModelChoice(baseCost, totalCost)
                        effectsText = choiceStrings.Id(0)
                        costText = choiceStrings.Id(1)
                        picName = choiceStrings.Id(2)
                        ' A yellow tint marks the remembered choice. Alpha 170 instead of 100
                        ' marks the previous model's choice.
                        If memoryChoice(stepNr) = optionList.Data1(n) Then
                            s &= "†"
                            If optionList.Data2(n) = 0 Then
                                IO_AddTemporaryPic(xPos, yPos, 460, 105, "shadow/random/whiteblock4.png", Color.FromArgb(100, 255, 255, 128), 0)
                            End If
                            If optionList.Data2(n) = 1 Then
                                IO_AddTemporaryPic(xPos, yPos, 460, 105, "shadow/random/whiteblock4.png", Color.FromArgb(170, 255, 255, 128), 0)
                            End If
                        Else
                            If optionList.Data2(n) = 0 Then
                                IO_AddTemporaryPic(xPos, yPos, 460, 105, "shadow/random/whiteblock4.png", Color.FromArgb(100, 255, 255, 255), 0)
                            End If
                            If optionList.Data2(n) = 1 Then
                                IO_AddTemporaryPic(xPos, yPos, 460, 105, "shadow/random/whiteblock4.png", Color.FromArgb(170, 255, 255, 255), 0)
                            End If
                        End If
                        ' The picture fills the top 70 pixels of the 105-tall card. The option
                        ' name sits just above its top edge at yPos - 5, and the Select button at
                        ' yPos + 70.
                        IO_AddEventPic(xPos, yPos, 460, 70, -1, picName, -1)
                        IO_AddText(s, xPos, yPos - 5, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
                        If effectsText.Length > 1 Then
                            IO_AddText("Effects: " & effectsText, xPos, yPos + 25, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        End If
                        ' With no computed effect or cost and air enabled, the text falls back
                        ' to column 7 of the matching choice row.
                        If effectsText = "" And costText = "" And game.EventRelatedObj.Helper_AirEnabled() Then
                            ' This lookup takes the row whose column 0 is the group id and whose
                            ' column 2 equals the option value, then returns its column 7. It is
                            ' drawn at width 450 so it stays inside the card.
                            effectsText = game.Data.StringListObj(choiceList).GetData2(0, numA, 2, optionList.Data1(n), 7)
                            IO_AddText("Effects: " & effectsText, xPos, yPos + 25, 450, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        End If
                        If costText.Length > 1 Then
                            IO_AddText("Cost Incr: " & costText, xPos, yPos + 45, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        End If
                        ' Select posts the option value under CHOICE1. The hidden STEP 3 below
                        ' sends the next call to the second group.
                        IO_AddButton("Select", xPos, yPos + 70, 172, "CHOICE1", optionList.Data1(n), 0, "Click to choose this option", eventId, 0)
                        ' Cards are 500 apart and wrap at 1000, so two fit per row: at x 40
                        ' and 540, then a new row 110 lower.
                        xPos += 500
                        If xPos >= 1000 Then
                            xPos = 40
                            yPos += 110
                        End If
                    End If
                Next
                ' Cancel is drawn at the current xPos and yPos. After an odd number of cards it
                ' lands in the free right-hand slot of the last row. After an even number it sits
                ' at the left edge of a new row.
                IO_AddButton("Cancel", xPos, yPos, 150, "CHOICE1", 0, 0, "Click to cancel making a new model.", -1, 0)
                IO_AddHidden("CHOICE", modelType)
                IO_AddHidden("INSTANCE1ID", instanceId)
                ' VERSION is carried forward at every stage, so the final record and the upgrade
                ' price keep the series chosen at step 1.
                IO_AddHidden("VERSION", versionNr)
                IO_AddHidden("STORYID", storyId)
                IO_AddHidden("STEP", 3)
            Else
                ' Falls through to step 3 in this same call. choice1 keeps whatever value was
                ' posted.
                stepNr = 3
            End If
        End If
        If stepNr = 3 Then
            hasOptions = False
            optionList = New SimpleList()
            ' The second component group comes from column 5 of the model type.
            numB = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, modelType, 5)))
            ' The scan is the same as at step 2, but rows are matched against numB, the second
            ' group's id.
            For n = 0 To game.Data.StringListObj(choiceList).Length
                foundId = CInt(Val(game.Data.StringListObj(choiceList).Data(n, 0)))
                typeId = CInt(Val(game.Data.StringListObj(choiceList).Data(n, 1)))
                s2 = game.Data.StringListObj(choiceList).Data(n, 3)
                s3 = game.Data.StringListObj(choiceList).Data(n, 4)
                choiceValue = CInt(Val(game.Data.StringListObj(choiceList).Data(n, 6)))
                checkVal = -1
                If lastModelId > 0 Then
                    checkVal = CInt(Val(game.Data.StringListObj(modelStatList).GetData2(0, lastModelId, 1, typeId, 2)))
                End If
                If foundId = numB Then
                    If s3.Length > 0 Then
                        temp = CheckLogicStringStart(game.Data.StringListObj(logicList).ID, game.Data.StringListObj(varList).ID, s3, 0, Nothing)
                        If temp >= 1 Then
                            hasOptions = True
                            If checkVal = choiceValue Then
                                optionList.Add(n, 1, choiceValue, 1, 0, 0, 0, True, False)
                            Else
                                optionList.Add(n, 1, choiceValue, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    Else
                        If checkVal = choiceValue Then
                            optionList.Add(n, 1, choiceValue, 1, 0, 0, 0, True, False)
                        Else
                            optionList.Add(n, 1, choiceValue, 0, 0, 0, 0, True, False)
                        End If
                        hasOptions = True
                    End If
                End If
            Next
            If optionList.Counter < 0 Then
                hasOptions = False
            End If
            If hasOptions Then
                s4 = game.Data.StringListObj(choiceList).Data(optionList.Id(0), 5)
                s = "Sir," & vbCrLf & vbCrLf & "For this " & typeName & " Model Type..." & vbCrLf & s4
                IO_AddText(s, xPos, yPos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                yPos += 90
                For n = 0 To optionList.Counter
                    gfxText = New SimpleStringList()
                    gfxText = Helper_GetModelChoiceGfxAndText(numB, optionList.Data1(n))
                    s = game.Data.StringListObj(choiceList).Data(optionList.Id(n), 3)
                    If optionList.Data2(n) > 0 Then
                        s &= "*"
                    End If
                    effectsText = ""
                    costText = ""
                    ' baseCost prices the second group's option on its own. totalCost also
                    ' includes choice1, which this step receives from the previous click.
                    baseCost = Helper_ModelChoiceCost(regimeId, modelType, 0, 0, group2, optionList.Data1(n), 0, 0, False, 0, 0, 0, 0, 0, 0, 0, 0)
                    totalCost = Helper_ModelChoiceCost(regimeId, modelType, group1, choice1, group2, optionList.Data1(n), 0, 0, True, 0, 0, 0, 0, 0, 0, 0, 0)
                    isViable = True
                    If Helper_AirEnabled() Then
                        ' At this step baseCost is added to totalCost before the test. The
                        ' other steps test totalCost alone.
                        tmp1 = totalCost.FindWeight(5, -1, -1, -1, -1, -1) + baseCost.FindWeight(5, -1, -1, -1, -1, -1)
                        tmp2 = totalCost.FindWeight(500, -1, -1, -1, -1, -1) + baseCost.FindWeight(500, -1, -1, -1, -1, -1)
                        tmp3 = totalCost.FindWeight(501, -1, -1, -1, -1, -1) + baseCost.FindWeight(501, -1, -1, -1, -1, -1)
                        If tmp1 + tmp2 > tmp3 And tmp3 > 0 Then
                            isViable = False
                        End If
                    End If
                    ' A card is drawn only when the summed test above leaves the option viable.
                    If isViable Then
                        choiceStrings = Helper_SetStringsForModelChoice(baseCost, totalCost)
                        effectsText = choiceStrings.Id(0)
                        costText = choiceStrings.Id(1)
                        picName = choiceStrings.Id(2)
                        If memoryChoice(stepNr) = optionList.Data1(n) Then
                            s &= "†"
                            If optionList.Data2(n) = 0 Then
                                IO_AddTemporaryPic(xPos, yPos, 460, 105, "shadow/random/whiteblock4.png", Color.FromArgb(100, 255, 255, 128), 0)
                            End If
                            If optionList.Data2(n) = 1 Then
                                IO_AddTemporaryPic(xPos, yPos, 460, 105, "shadow/random/whiteblock4.png", Color.FromArgb(170, 255, 255, 128), 0)
                            End If
                        Else
                            If optionList.Data2(n) = 0 Then
                                IO_AddTemporaryPic(xPos, yPos, 460, 105, "shadow/random/whiteblock4.png", Color.FromArgb(100, 255, 255, 255), 0)
                            End If
                            If optionList.Data2(n) = 1 Then
                                IO_AddTemporaryPic(xPos, yPos, 460, 105, "shadow/random/whiteblock4.png", Color.FromArgb(170, 255, 255, 255), 0)
                            End If
                        End If
                        IO_AddEventPic(xPos, yPos, 460, 70, -1, picName, -1)
                        IO_AddText(s, xPos, yPos - 5, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
                        If effectsText.Length > 1 Then
                            IO_AddText("Effects: " & effectsText, xPos, yPos + 25, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        End If
                        If costText.Length > 1 Then
                            IO_AddText("Cost Incr: " & costText, xPos, yPos + 45, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        End If
                        ' Select posts CHOICE2. CHOICE1 travels as a hidden key below, so both are
                        ' present on the next call.
                        IO_AddButton("Select", xPos, yPos + 70, 172, "CHOICE2", optionList.Data1(n), 0, "Click to choose this option", eventId, 0)
                        xPos += 500
                        If xPos >= 1000 Then
                            xPos = 40
                            yPos += 110
                        End If
                    End If
                Next
                ' Every stage's Cancel posts CHOICE1 0 with event -1, so it is the same button at
                ' each step.
                IO_AddButton("Cancel", xPos, yPos, 150, "CHOICE1", 0, 0, "Click to cancel making a new model.", -1, 0)
                IO_AddHidden("CHOICE", modelType)
                IO_AddHidden("INSTANCE1ID", instanceId)
                IO_AddHidden("CHOICE1", choice1)
                IO_AddHidden("VERSION", versionNr)
                IO_AddHidden("STORYID", storyId)
                ' STEP 4 sends the next call to the third component group.
                IO_AddHidden("STEP", 4)
            Else
                ' Falls through to step 4 in this same call. choice2 stays as posted.
                stepNr = 4
            End If
        End If
        If stepNr = 4 Then
            hasOptions = False
            optionList = New SimpleList()
            ' The third component group comes from column 15 of the model type.
            numB = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, modelType, 15)))
            ' Matched against the third group's id from column 15, with the same row rules as the
            ' two steps before.
            For n = 0 To game.Data.StringListObj(choiceList).Length
                foundId = CInt(Val(game.Data.StringListObj(choiceList).Data(n, 0)))
                typeId = CInt(Val(game.Data.StringListObj(choiceList).Data(n, 1)))
                s2 = game.Data.StringListObj(choiceList).Data(n, 3)
                s3 = game.Data.StringListObj(choiceList).Data(n, 4)
                choiceValue = CInt(Val(game.Data.StringListObj(choiceList).Data(n, 6)))
                checkVal = -1
                If lastModelId > 0 Then
                    checkVal = CInt(Val(game.Data.StringListObj(modelStatList).GetData2(0, lastModelId, 1, typeId, 2)))
                End If
                If foundId = numB Then
                    If s3.Length > 0 Then
                        temp = CheckLogicStringStart(game.Data.StringListObj(logicList).ID, game.Data.StringListObj(varList).ID, s3, 0, Nothing)
                        If temp >= 1 Then
                            hasOptions = True
                            If checkVal = choiceValue Then
                                optionList.Add(n, 1, choiceValue, 1, 0, 0, 0, True, False)
                            Else
                                optionList.Add(n, 1, choiceValue, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    Else
                        If checkVal = choiceValue Then
                            optionList.Add(n, 1, choiceValue, 1, 0, 0, 0, True, False)
                        Else
                            optionList.Add(n, 1, choiceValue, 0, 0, 0, 0, True, False)
                        End If
                        hasOptions = True
                    End If
                End If
            Next
            If optionList.Counter < 0 Then
                hasOptions = False
            End If
            If hasOptions Then
                s4 = game.Data.StringListObj(choiceList).Data(optionList.Id(0), 5)
                s = "Sir," & vbCrLf & vbCrLf & "For this " & typeName & " Model Type..." & vbCrLf & s4
                IO_AddText(s, xPos, yPos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                yPos += 90
                For n = 0 To optionList.Counter
                    gfxText = New SimpleStringList()
                    gfxText = Helper_GetModelChoiceGfxAndText(numB, optionList.Data1(n))
                    s = game.Data.StringListObj(choiceList).Data(optionList.Id(n), 3)
                    If optionList.Data2(n) > 0 Then
                        s &= "*"
                    End If
                    ' baseCost carries group3 and the option in the third pair slot. totalCost
                    ' also includes the first two picks, so the test prices the design so far.
                    baseCost = Helper_ModelChoiceCost(regimeId, modelType, 0, 0, 0, 0, group3, optionList.Data1(n), False, 0, 0, 0, 0, 0, 0, 0, 0)
                    totalCost = Helper_ModelChoiceCost(regimeId, modelType, group1, choice1, group2, choice2, group3, optionList.Data1(n), True, 0, 0, 0, 0, 0, 0, 0, 0)
                    isViable = True
                    If Helper_AirEnabled() Then
                        tmp1 = totalCost.FindWeight(5, -1, -1, -1, -1, -1)
                        tmp2 = totalCost.FindWeight(500, -1, -1, -1, -1, -1)
                        tmp3 = totalCost.FindWeight(501, -1, -1, -1, -1, -1)
                        If tmp1 + tmp2 > tmp3 And tmp3 > 0 Then
                            isViable = False
                        End If
                    End If
                    If isViable Then
                        choiceStrings = Helper_SetStringsForModelChoice(baseCost, totalCost)
                        effectsText = choiceStrings.Id(0)
                        costText = choiceStrings.Id(1)
                        picName = choiceStrings.Id(2)
                        If memoryChoice(stepNr) = optionList.Data1(n) Then
                            s &= "†"
                            If optionList.Data2(n) = 0 Then
                                IO_AddTemporaryPic(xPos, yPos, 460, 105, "shadow/random/whiteblock4.png", Color.FromArgb(100, 255, 255, 128), 0)
                            End If
                            If optionList.Data2(n) = 1 Then
                                IO_AddTemporaryPic(xPos, yPos, 460, 105, "shadow/random/whiteblock4.png", Color.FromArgb(170, 255, 255, 128), 0)
                            End If
                        Else
                            If optionList.Data2(n) = 0 Then
                                IO_AddTemporaryPic(xPos, yPos, 460, 105, "shadow/random/whiteblock4.png", Color.FromArgb(100, 255, 255, 255), 0)
                            End If
                            If optionList.Data2(n) = 1 Then
                                IO_AddTemporaryPic(xPos, yPos, 460, 105, "shadow/random/whiteblock4.png", Color.FromArgb(170, 255, 255, 255), 0)
                            End If
                        End If
                        IO_AddEventPic(xPos, yPos, 460, 70, -1, picName, -1)
                        IO_AddText(s, xPos, yPos - 5, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
                        If effectsText.Length > 1 Then
                            IO_AddText("Effects: " & effectsText, xPos, yPos + 25, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        End If
                        If costText.Length > 1 Then
                            IO_AddText("Cost Incr: " & costText, xPos, yPos + 45, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        End If
                        ' Select posts CHOICE3. CHOICE1 and CHOICE2 travel as hidden keys.
                        IO_AddButton("Select", xPos, yPos + 70, 172, "CHOICE3", optionList.Data1(n), 0, "Click to choose this option", eventId, 0)
                        xPos += 500
                        If xPos >= 1000 Then
                            xPos = 40
                            yPos += 110
                        End If
                    End If
                Next
                IO_AddButton("Cancel", xPos, yPos, 150, "CHOICE1", 0, 0, "Click to cancel making a new model.", -1, 0)
                ' The third group's screen re-posts everything the commit block needs when air is
                ' off, because its STEP then goes straight to 100.
                IO_AddHidden("CHOICE", modelType)
                IO_AddHidden("INSTANCE1ID", instanceId)
                IO_AddHidden("CHOICE1", choice1)
                IO_AddHidden("CHOICE2", choice2)
                IO_AddHidden("VERSION", versionNr)
                IO_AddHidden("STORYID", storyId)
                ' Without air, the design is complete after three groups and goes straight to
                ' recording.
                If game.EventRelatedObj.Helper_AirEnabled() Then
                    IO_AddHidden("STEP", 5)
                Else
                    IO_AddHidden("STEP", 100)
                End If
            Else
                ' With no third-group options, the air steps are skipped as well and the
                ' design is recorded.
                stepNr = 100
            End If
        End If
        ' Steps 5 to 8 share this code. Each maps to one model-type column (21 to 24), one
        ' posted key (CHOICE4 to CHOICE7) and one group.
        If stepNr >= 5 And stepNr <= 8 Then
            hasOptions = False
            optionList = New SimpleList()
            choiceKey = ""
            If stepNr = 5 Then
                numB = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, modelType, 21)))
                choiceKey = "CHOICE4"
                ' When air is disabled, groupNr is 0 for every air step, because group4 to group7
                ' are filled only then. numB is read from the model type regardless.
                groupNr = group4
            End If
            If stepNr = 6 Then
                numB = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, modelType, 22)))
                choiceKey = "CHOICE5"
                groupNr = group5
            End If
            If stepNr = 7 Then
                numB = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, modelType, 23)))
                choiceKey = "CHOICE6"
                groupNr = group6
            End If
            If stepNr = 8 Then
                numB = CInt(Val(game.Data.StringListObj(modelTypeList).GetData(0, modelType, 24)))
                choiceKey = "CHOICE7"
                groupNr = group7
            End If
            For n = 0 To game.Data.StringListObj(choiceList).Length
                foundId = CInt(Val(game.Data.StringListObj(choiceList).Data(n, 0)))
                typeId = CInt(Val(game.Data.StringListObj(choiceList).Data(n, 1)))
                s2 = game.Data.StringListObj(choiceList).Data(n, 3)
                s3 = game.Data.StringListObj(choiceList).Data(n, 4)
                choiceValue = CInt(Val(game.Data.StringListObj(choiceList).Data(n, 6)))
                checkVal = -1
                If lastModelId > 0 Then
                    checkVal = CInt(Val(game.Data.StringListObj(modelStatList).GetData2(0, lastModelId, 1, typeId, 2)))
                End If
                ' Rows are matched against this step's group id, with the same logic and
                ' previous-model rules as steps 2 to 4.
                If foundId = numB Then
                    If s3.Length > 0 Then
                        temp = CheckLogicStringStart(game.Data.StringListObj(logicList).ID, game.Data.StringListObj(varList).ID, s3, 0, Nothing)
                        If temp >= 1 Then
                            hasOptions = True
                            If checkVal = choiceValue Then
                                optionList.Add(n, 1, choiceValue, 1, 0, 0, 0, True, False)
                            Else
                                optionList.Add(n, 1, choiceValue, 0, 0, 0, 0, True, False)
                            End If
                        End If
                    Else
                        If checkVal = choiceValue Then
                            optionList.Add(n, 1, choiceValue, 1, 0, 0, 0, True, False)
                        Else
                            optionList.Add(n, 1, choiceValue, 0, 0, 0, 0, True, False)
                        End If
                        hasOptions = True
                    End If
                End If
            Next
            If optionList.Counter < 0 Then
                hasOptions = False
            End If
            If hasOptions Then
                s4 = game.Data.StringListObj(choiceList).Data(optionList.Id(0), 5)
                s = "Sir," & vbCrLf & vbCrLf & "For this " & typeName & " Model Type..." & vbCrLf & s4
                IO_AddText(s, xPos, yPos, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                yPos += 90
                For n = 0 To optionList.Counter
                    gfxText = New SimpleStringList()
                    gfxText = Helper_GetModelChoiceGfxAndText(numB, optionList.Data1(n))
                    s = game.Data.StringListObj(choiceList).Data(optionList.Id(n), 3)
                    If optionList.Data2(n) > 0 Then
                        s &= "*"
                    End If
                    ' totalCost always adds every choice made before this step plus the
                    ' current option, so later steps price the whole design so far.
                    If stepNr = 5 Then
                        ' Air groups use the pair slots after the True flag. The base cost leaves
                        ' the first three pairs empty and prices only the current option.
                        baseCost = Helper_ModelChoiceCost(regimeId, modelType, 0, 0, 0, 0, 0, 0, False, groupNr, optionList.Data1(n), 0, 0, 0, 0, 0, 0)
                        totalCost = Helper_ModelChoiceCost(regimeId, modelType, group1, choice1, group2, choice2, group3, choice3, True, groupNr, optionList.Data1(n), 0, 0, 0, 0, 0, 0)
                    ElseIf stepNr = 6 Then
                        baseCost = Helper_ModelChoiceCost(regimeId, modelType, 0, 0, 0, 0, 0, 0, False, groupNr, optionList.Data1(n), 0, 0, 0, 0, 0, 0)
                        ' From step 6 on, the earlier air picks come from the posted keys and fill
                        ' the pair slots before the current one. For example, step 7 passes
                        ' group4/choice4 and group5/choice5, then groupNr with the current option.
                        totalCost = Helper_ModelChoiceCost(regimeId, modelType, group1, choice1, group2, choice2, group3, choice3, True, group4, choice4, groupNr, optionList.Data1(n), 0, 0, 0, 0)
                    ElseIf stepNr = 7 Then
                        baseCost = Helper_ModelChoiceCost(regimeId, modelType, 0, 0, 0, 0, 0, 0, False, groupNr, optionList.Data1(n), 0, 0, 0, 0, 0, 0)
                        totalCost = Helper_ModelChoiceCost(regimeId, modelType, group1, choice1, group2, choice2, group3, choice3, True, group4, choice4, group5, choice5, groupNr, optionList.Data1(n), 0, 0)
                    ElseIf stepNr = 8 Then
                        baseCost = Helper_ModelChoiceCost(regimeId, modelType, 0, 0, 0, 0, 0, 0, False, groupNr, optionList.Data1(n), 0, 0, 0, 0, 0, 0)
                        totalCost = Helper_ModelChoiceCost(regimeId, modelType, group1, choice1, group2, choice2, group3, choice3, True, group4, choice4, group5, choice5, group6, choice6, groupNr, optionList.Data1(n))
                    End If
                    isViable = True
                    If Helper_AirEnabled() Then
                        tmp1 = totalCost.FindWeight(5, -1, -1, -1, -1, -1)
                        tmp2 = totalCost.FindWeight(500, -1, -1, -1, -1, -1)
                        tmp3 = totalCost.FindWeight(501, -1, -1, -1, -1, -1)
                        If tmp1 + tmp2 > tmp3 And tmp3 > 0 Then
                            isViable = False
                        End If
                    End If
                    If isViable Then
                        choiceStrings = Helper_SetStringsForModelChoice(baseCost, totalCost)
                        effectsText = choiceStrings.Id(0)
                        costText = choiceStrings.Id(1)
                        picName = choiceStrings.Id(2)
                        ' Slots 5 to 8 of memoryChoice hold MEMORY_AIR_CHOICE4 to
                        ' MEMORY_AIR_CHOICE7, so each air step compares with its own remembered
                        ' value.
                        If memoryChoice(stepNr) = optionList.Data1(n) Then
                            s &= "†"
                            If optionList.Data2(n) = 0 Then
                                ' Air-step cards are 125 tall, with a 110-tall picture and the
                                ' button at +90. The row step below is 130 rather than 110.
                                IO_AddTemporaryPic(xPos, yPos, 460, 125, "shadow/random/whiteblock4.png", Color.FromArgb(100, 255, 255, 128), 0)
                            End If
                            If optionList.Data2(n) = 1 Then
                                IO_AddTemporaryPic(xPos, yPos, 460, 125, "shadow/random/whiteblock4.png", Color.FromArgb(170, 255, 255, 128), 0)
                            End If
                        Else
                            If optionList.Data2(n) = 0 Then
                                IO_AddTemporaryPic(xPos, yPos, 460, 125, "shadow/random/whiteblock4.png", Color.FromArgb(100, 255, 255, 255), 0)
                            End If
                            If optionList.Data2(n) = 1 Then
                                IO_AddTemporaryPic(xPos, yPos, 460, 125, "shadow/random/whiteblock4.png", Color.FromArgb(170, 255, 255, 255), 0)
                            End If
                        End If
                        IO_AddEventPic(xPos, yPos, 460, 110, -1, picName, -1)
                        IO_AddText(s, xPos, yPos - 5, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold, False, False, False, False)
                        ' effectsHeight stays 0 without effects text, so the cost line moves up to
                        ' yPos + 25.
                        effectsHeight = 0
                        If effectsText.Length > 1 Then
                            ' Effects text here wraps at 460 wide, and the cost line is pushed
                            ' down by its height.
                            effectsHeight = IO_AddTextAndReturnHeight("Effects: " & effectsText, xPos, yPos + 25, 460, IO_ColNr.Black, IO_FontNr.Regular)
                        End If
                        If costText.Length > 1 Then
                            IO_AddText("Cost Incr: " & costText, xPos, yPos + 25 + effectsHeight, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                        End If
                        ' Select sits at yPos + 90, below the taller 110-pixel picture, and posts
                        ' this step's key from choiceKey.
                        IO_AddButton("Select", xPos, yPos + 90, 172, choiceKey, optionList.Data1(n), 0, "Click to choose this option", eventId, 0)
                        xPos += 500
                        If xPos >= 1000 Then
                            xPos = 40
                            yPos += 130
                        End If
                    End If
                Next
                ' CHOICE1 to CHOICE3 are always re-posted on the air steps, because the first
                ' three groups were settled before step 5.
                IO_AddButton("Cancel", xPos, yPos, 150, "CHOICE1", 0, 0, "Click to cancel making a new model.", -1, 0)
                IO_AddHidden("CHOICE", modelType)
                IO_AddHidden("INSTANCE1ID", instanceId)
                IO_AddHidden("CHOICE1", choice1)
                IO_AddHidden("CHOICE2", choice2)
                IO_AddHidden("CHOICE3", choice3)
                ' Only choices already made are re-posted. The current step's key comes from
                ' the Select button.
                If stepNr >= 5 Then
                    IO_AddHidden("CHOICE4", choice4)
                End If
                If stepNr >= 6 Then
                    IO_AddHidden("CHOICE5", choice5)
                End If
                If stepNr >= 7 Then
                    IO_AddHidden("CHOICE6", choice6)
                End If
                IO_AddHidden("VERSION", versionNr)
                IO_AddHidden("STORYID", storyId)
                ' After the last air group, the next call goes to 100 and so to the prognosis.
                If stepNr >= 8 Then
                    IO_AddHidden("STEP", 100)
                Else
                    ' STEP moves on by one, so step 5 leads to 6, 6 to 7, and 7 to 8.
                    IO_AddHidden("STEP", stepNr + 1)
                End If
            Else
                ' An air group with no offered option ends the air steps at once. Later air groups
                ' are not asked, and their choices stay as posted.
                stepNr = 100
            End If
        End If
        ' Only model types 101 to 128 with air enabled get the prognosis. Every other type
        ' records directly at 100.
        If Helper_AirEnabled() AndAlso (modelType >= 101 And modelType < 129) AndAlso stepNr = 100 Then
            ' 99 keeps the commit block below from running on this call. The Confirm button
            ' posts STEP 101, which reaches the commit block but not this block, because this
            ' block needs exactly 100.
            stepNr = 99
            s4 = game.Data.StringListObj(choiceList).Data(optionList.Id(0), 5)
            s = "Sir," & vbCrLf & vbCrLf & "Here is a prognosis for the design specifications of " & typeName & " Model Type..."
            s &= vbCrLf & "Please let us know if you can confirm that we start on this Design in the light of the prognosis given below."
            ' xPos and yPos hold wherever the last drawn stage left them. On a direct STEP 100
            ' call nothing else has moved them from (40, 50).
            yPos += IO_AddTextAndReturnHeight(s, xPos, yPos, 800, IO_ColNr.Black, IO_FontNr.Regular)
            ' The new id is one above the highest id in column 0, so an empty list gives 1.
            tempModelId = game.Data.StringListObj(modelList).GetHighestValue(0, False)
            If tempModelId < 0 Then
                tempModelId = 0
            End If
            ' The upgrade price is used only when a usable earlier version was found in the chosen
            ' series, with lastModelId as its base. This is the same rule the commit block uses.
            tempCost = Helper_GetModelCost(modelType, (maxVersion > 0), lastModelId, game.Data.RegimeObj(game.Data.Turn).id)
            ' This temporary row gets the same id and fields the commit block would give the
            ' real one, so Helper_NewModel sees the design as it would be built.
            tempModelId += 1
            game.Data.StringListObj(modelList).AddRowWithData(tempModelId.ToString(), modelType.ToString(), regimeId.ToString(), "", (maxVersion + 1).ToString(), "0", versionNr.ToString(), "0", tempCost.ToString(), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            oldVersion = CInt(Val(game.Data.StringListObj(orgStatList).GetData2(0, orgId, 1, 5, 4)))
            ' Points the org's stat row at the temporary model while the preview is computed.
            ' The earlier value is kept in oldVersion and written back after the stats are
            ' read.
            game.Data.StringListObj(orgStatList).SetData2(0, orgId, 1, 5, 4, tempModelId, False)
            ' list363 is the same list as modelStatList. These four lists, together with the model
            ' list, are the ones scanned below for rows keyed by the temporary id.
            list229 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 229, 0, 0))
            list363 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 363, 0, 0))
            list230 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(libName, 230, 0, 0))
            list514 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 514, 0, 0))
            ' Helper_NewModel is given the temporary id and all seven choices. The preview reads
            ' its results back from list363 by stat id.
            Helper_NewModel(tempModelId, choice1, choice2, choice3, regimeId, choice4, choice5, choice6, choice7, True, False, -1, 0)
            ' The stats read here are keyed by the temporary model id. They must be read
            ' before the rows are removed below.
            takeoffSpeed = CInt(Val(game.Data.StringListObj(list363).GetData2(0, tempModelId, 1, 517, 2)))
            airSpeed = CInt(Val(game.Data.StringListObj(list363).GetData2(0, tempModelId, 1, 516, 2)))
            maxRange = CInt(Val(game.Data.StringListObj(list363).GetData2(0, tempModelId, 1, 519, 2)))
            hexRange = CInt(Val(game.Data.StringListObj(list363).GetData2(0, tempModelId, 1, 520, 2)))
            groundSpeed = CInt(Val(game.Data.StringListObj(list363).GetData2(0, tempModelId, 1, 536, 2)))
            yPos += 10
            s = "Prognosis:"
            yPos += IO_AddTextAndReturnHeight(s, xPos, yPos, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
            yPos += 8
            ' The prognosis text shows the stats exactly as read. Each stat is 0 if Val found
            ' nothing in its row.
            s = "Minimum Takeoff Speed: " & takeoffSpeed.ToString() & " km/h."
            s = s & vbCrLf & "Maximum Ground Speed: " & groundSpeed.ToString() & " km/h. (on the runway)"
            s = s & vbCrLf & "Maximum Air Speed: " & airSpeed.ToString() & " km/h."
            s = s & vbCrLf & "Maximum Range: " & maxRange.ToString() & " km."
            ' Half the maximum range, rounded by CInt to the nearest even number on a .5. For
            ' example, 1251 becomes 626 and 1253 becomes 626.
            s = s & vbCrLf & "Maximum Operational Range: " & CInt(maxRange / 2).ToString() & " km. (" & hexRange.ToString() & " Hexes)"
            yPos += IO_AddTextAndReturnHeight(s, xPos + 4, yPos, 800, IO_ColNr.Black, IO_FontNr.Small)
            ' Restores the org's stat before the temporary rows go. Otherwise the org would
            ' keep pointing at an id that no longer exists.
            game.Data.StringListObj(orgStatList).SetData2(0, orgId, 1, 5, 4, oldVersion, False)
            ' Walks backwards so RemoveRow does not shift rows the loop has not yet checked.
            ' The loops below remove every row keyed by tempModelId from each list read here.
            For n2 = game.Data.StringListObj(modelList).Length To 0 Step -1
                ' Each list is scanned on column 0, so only rows whose id equals tempModelId are
                ' removed.
                tmp1 = CInt(Val(game.Data.StringListObj(modelList).Data(n2, 0)))
                If tmp1 = tempModelId Then
                    game.Data.StringListObj(modelList).RemoveRow(n2)
                End If
            Next
            For n2 = game.Data.StringListObj(list229).Length To 0 Step -1
                tmp1 = CInt(Val(game.Data.StringListObj(list229).Data(n2, 0)))
                If tmp1 = tempModelId Then
                    game.Data.StringListObj(list229).RemoveRow(n2)
                End If
            Next
            For n2 = game.Data.StringListObj(list363).Length To 0 Step -1
                tmp1 = CInt(Val(game.Data.StringListObj(list363).Data(n2, 0)))
                If tmp1 = tempModelId Then
                    game.Data.StringListObj(list363).RemoveRow(n2)
                End If
            Next
            For n2 = game.Data.StringListObj(list230).Length To 0 Step -1
                tmp1 = CInt(Val(game.Data.StringListObj(list230).Data(n2, 0)))
                If tmp1 = tempModelId Then
                    game.Data.StringListObj(list230).RemoveRow(n2)
                End If
            Next
            For n2 = game.Data.StringListObj(list514).Length To 0 Step -1
                tmp1 = CInt(Val(game.Data.StringListObj(list514).Data(n2, 0)))
                If tmp1 = tempModelId Then
                    game.Data.StringListObj(list514).RemoveRow(n2)
                End If
            Next
            ' Removes the SF type at SFTypeCounter, the highest-numbered one, once the preview
            ' is done.
            tmp1 = game.Data.SFTypeCounter
            game.Data.RemoveSFType(tmp1)
            yPos += 10
            s = "Verdict:"
            ' Every verdict starts as viable. Only the two failure checks below can clear it.
            designViable = True
            verdictType = 1
            yPos += IO_AddTextAndReturnHeight(s, xPos, yPos, 800, IO_ColNr.Black, IO_FontNr.RegularBiggerBold)
            yPos += 8
            ' Below the needed takeoff speed or under 2 hexes the design is not viable. Ranges
            ' of 2, 3 or 4 hexes are viable with a warning (verdict 3).
            If takeoffSpeed > groundSpeed Then
                s = "Aircraft Design is not Viable because it will not be able to reach the speed needed to takeoff."
                designViable = False
                verdictType = 2
            ElseIf hexRange < 2 Then
                s = "Aircraft Design is not Viable because its range is to small."
                designViable = False
                verdictType = 2
            Else
                s = "This is a Viable Aircraft design. "
                verdictType = 1
                If hexRange = 2 Then
                    s &= "However keep in mind its range is extremely limited. "
                    verdictType = 3
                End If
                If hexRange = 3 Then
                    s &= "However keep in mind its range is very limited. "
                    verdictType = 3
                End If
                If hexRange = 4 Then
                    s &= "However keep in mind its range is rather limited. "
                    verdictType = 3
                End If
            End If
            ' The colour follows verdictType: dark green for 1, dark red for 2, dark yellow for 3.
            If verdictType = 1 Then
                yPos += IO_AddTextAndReturnHeight(s, xPos + 4, yPos, 800, IO_ColNr.GreenDark, IO_FontNr.Small)
            End If
            If verdictType = 2 Then
                yPos += IO_AddTextAndReturnHeight(s, xPos + 4, yPos, 800, IO_ColNr.RedDark, IO_FontNr.Small)
            End If
            If verdictType = 3 Then
                yPos += IO_AddTextAndReturnHeight(s, xPos + 4, yPos, 800, IO_ColNr.YellowDark, IO_FontNr.Small)
            End If
            yPos += 10
            ' All seven choices and the series are re-posted, so the commit call builds the same
            ' design that was previewed.
            IO_AddHidden("CHOICE", modelType)
            IO_AddHidden("INSTANCE1ID", instanceId)
            IO_AddHidden("CHOICE1", choice1)
            IO_AddHidden("CHOICE2", choice2)
            IO_AddHidden("CHOICE3", choice3)
            IO_AddHidden("CHOICE4", choice4)
            IO_AddHidden("CHOICE5", choice5)
            IO_AddHidden("CHOICE6", choice6)
            IO_AddHidden("CHOICE7", choice7)
            IO_AddHidden("VERSION", versionNr)
            IO_AddHidden("STORYID", storyId)
            ' BLUEFLAG is re-posted so the commit call can name the blueprint in its message.
            IO_AddHidden("BLUEFLAG", blueprintId)
            If designViable Then
                ' STEP 101 passes the >= 100 test of the commit block, but not the exactly-100
                ' test of the prognosis block.
                IO_AddButton("Confirm", xPos, yPos, 172, "STEP", 101, 0, "Give the green light to start designing!", eventId, 0)
            Else
                ' A non-viable design posts CHOICE1 0 instead of STEP 101, so this button can
                ' never reach the commit block.
                IO_AddButton("Confirm", xPos, yPos, 172, "CHOICE1", 0, 1, "You can not greenlight a Non-Viable design.", eventId, 0)
            End If
            ' Negative! posts CHOICE1 0 with this event. No hidden STEP is added on this screen;
            ' only the viable Confirm posts one.
            IO_AddButton("Negative!", xPos + 200, yPos, 172, "CHOICE1", 0, 0, "Do not allow design to start.", eventId, 0)
            ' These values are written only after a prognosis. The next design dialog reads
            ' them back into memoryChoice to mark the remembered option with "†".
            game.Data.StringListObj(varList).SetData(0, "MEMORY_AIR_CHOICE1", 1, choice1, True)
            game.Data.StringListObj(varList).SetData(0, "MEMORY_AIR_CHOICE2", 1, choice2, True)
            game.Data.StringListObj(varList).SetData(0, "MEMORY_AIR_CHOICE3", 1, choice3, True)
            game.Data.StringListObj(varList).SetData(0, "MEMORY_AIR_CHOICE4", 1, choice4, True)
            game.Data.StringListObj(varList).SetData(0, "MEMORY_AIR_CHOICE5", 1, choice5, True)
            game.Data.StringListObj(varList).SetData(0, "MEMORY_AIR_CHOICE6", 1, choice6, True)
            game.Data.StringListObj(varList).SetData(0, "MEMORY_AIR_CHOICE7", 1, choice7, True)
        End If
        ' This block runs for STEP 100 on types without a prognosis, for 101 from Confirm, and for
        ' 100 reached by fallthrough. That fallthrough includes a blueprint jump on a type outside
        ' 101 to 128.
        If stepNr >= 100 Then
            ' Same id rule as the preview: one above the highest existing id, or 1 for an
            ' empty list.
            newModelId = game.Data.StringListObj(modelList).GetHighestValue(0, False)
            If newModelId < 0 Then
                newModelId = 0
            End If
            ' The cost is computed before the id is incremented. It depends only on the type, the
            ' series and the regime.
            newModelCost = Helper_GetModelCost(modelType, (maxVersion > 0), lastModelId, game.Data.RegimeObj(game.Data.Turn).id)
            newModelId += 1
            ' The columns written are id, model type, regime, version maxVersion + 1, 0,
            ' series versionNr, 0 and cost.
            game.Data.StringListObj(modelList).AddRowWithData(newModelId.ToString(), modelType.ToString(), regimeId.ToString(), "", (maxVersion + 1).ToString(), "0", versionNr.ToString(), "0", newModelCost.ToString(), "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            ' Stat 5 column 4 of the org now points at the model under development. Abort
            ' resets it to 0.
            game.Data.StringListObj(orgStatList).SetData2(0, orgId, 1, 5, 4, newModelId, False)
            ' The round is stamped again here, next to the seven choices, so all org fields are
            ' written in one place.
            game.Data.StringListObj(orgDataList).SetData2(0, orgId, 1, "confirmDevelopment", 2, game.Data.Round, True)
            game.Data.StringListObj(orgDataList).SetData2(0, orgId, 1, "choice1", 2, choice1, True)
            game.Data.StringListObj(orgDataList).SetData2(0, orgId, 1, "choice2", 2, choice2, True)
            game.Data.StringListObj(orgDataList).SetData2(0, orgId, 1, "choice3", 2, choice3, True)
            game.Data.StringListObj(orgDataList).SetData2(0, orgId, 1, "choice4", 2, choice4, True)
            game.Data.StringListObj(orgDataList).SetData2(0, orgId, 1, "choice5", 2, choice5, True)
            game.Data.StringListObj(orgDataList).SetData2(0, orgId, 1, "choice6", 2, choice6, True)
            game.Data.StringListObj(orgDataList).SetData2(0, orgId, 1, "choice7", 2, choice7, True)
            ' The choices and series are kept on the org so its development can later be
            ' completed with these settings.
            game.Data.StringListObj(orgDataList).SetData2(0, orgId, 1, "newVersion", 2, versionNr, True)
            ' The presentation row is removed only on commit or abort. The other stages leave it
            ' in place for the next click.
            temp = game.Data.StringListObj(presentList).FindRow2(11, storyId, 12, instanceId)
            game.Data.StringListObj(presentList).RemoveRow(temp)
            ' lastModelId is the latest usable version of the series found at the start, so
            ' its name is used for the message.
            If versionNr > 0 Then
                s = "Acknowledged sir.  We are focusing on a New Version of " & game.Data.StringListObj(modelList).GetData(0, lastModelId, 3) & "."
            Else
                s = "Yes sir.  We are focusing on developing a New Model of " & game.Data.StringListObj(modelTypeList).GetData(0, modelType, 1) & "."
            End If
            ' BLUEFLAG reaches this call either from the step 2 jump in the same call or as a
            ' hidden key from the prognosis screen.
            If blueprintId > 0 Then
                s2 = game.Data.StringListObj(blueprintList).GetData(0, blueprintId, 3)
                s = s & vbCrLf & vbCrLf & "Design will be based on Blueprint '" & s2 & "'."
            End If
            ' The acknowledgement uses the character picked at the start: the org's role-5
            ' character, or the regime's role-8 character when the org has none. The vidcom then
            ' shows s.
            Helper_PlayWav_Acknowledged(characterId, False)
            Helper_Vidcom_Setup(characterId, False)
            Helper_Vidcom_Text(s, False)
            helper_vidcom_buttons(Nothing, False)
        End If
    End Sub

End Class
