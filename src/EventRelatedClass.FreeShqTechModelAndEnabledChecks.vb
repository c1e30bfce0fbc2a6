' Provides scenario helpers that read and write the "SE_Data" string lists: creating a numbered
' SHQ, granting or querying per-regime tech points, testing whether the air, navy and politics
' features are on, and granting a finished model design. Each helper resolves its list through
' CheckStringlistID and GetStringListByID, then addresses rows by the key in column 0 and reads or
' writes cells by column index. Helper_AddShq builds three linked records in order: a hidden
' off-map unit, a historical unit pointing at it, and an on-map unit pointing at that historical
' unit. Helper_AddFreeModel reuses the regime's unfinished production row for a model type or
' appends a new one, marks it fully produced, and passes the design choices to Helper_NewModel.
Partial Public Class EventRelatedClass


    ''' <summary>
    ''' Bumps the regime's SHQ counter, turns it into an ordinal name, creates the SHQ records, and
    ''' returns the index of the on-map unit (not the hidden one).
    ''' </summary>
    Public Function Helper_AddShq(ByVal regNr As Integer, ByVal x As Integer, ByVal y As Integer) As Integer

        Dim shqCreateCount As String
        Dim shqCreateCountInt As Integer
        Dim histUnitId As Integer
        Dim unitId As Integer
        Dim SST As String

        SST = "SE_Data"

        Dim stringListID As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(SST, 210, 0, 0)) 'names  


        ' The counter is kept per regime, keyed by the regime's id rather than its index regNr;
        ' Val takes only a leading number, so text without one counts as 0 and gives "1st".
        shqCreateCountInt = CInt(Val(game.Data.StringListObj(stringListID).GetData2(0, game.Data.RegimeObj(regNr).id, 1, "shqCreationCount", 2)))
        shqCreateCountInt = shqCreateCountInt + 1

        ' Str puts a leading space before positive numbers, hence the Trim.
        shqCreateCount = Trim(Str(shqCreateCountInt))
        ' Teens take "th": 21 gives "21st", 11 gives "11th" because 111 Mod 100 = 11, and 112
        ' gives "112th".
        If (shqCreateCountInt + 10) Mod 10 = 1 And ((shqCreateCountInt + 100) Mod 100) <> 11 Then
            shqCreateCount = shqCreateCount & "st"
        ElseIf (shqCreateCountInt + 10) Mod 10 = 2 And ((shqCreateCountInt + 100) Mod 100) <> 12 Then
            shqCreateCount = shqCreateCount & "nd"
        ElseIf (shqCreateCountInt + 10) Mod 10 = 3 And ((shqCreateCountInt + 100) Mod 100) <> 13 Then
            shqCreateCount = shqCreateCount & "rd"
        Else
            shqCreateCount = shqCreateCount & "th"
        End If
        ' The incremented count is saved before any unit exists, so the next call gets the next
        ' number.
        game.Data.StringListObj(stringListID).SetData2(0, game.Data.RegimeObj(regNr).id, 1, "shqCreationCount", 2, shqCreateCountInt, True)


        'create shq hist unit
        'HISTORICAL UNIT
        game.Data.AddUnit(-1, -1, 0)
        ' The new unit is read back at index UnitCounter; this first unit was placed at (-1, -1),
        ' which keeps it off the map.
        unitId = game.Data.UnitCounter
        ' The fresh PreDef number is what the historical unit's SubParts(0) later points to.
        game.Data.UnitObj(unitId).PreDef = game.HandyFunctionsObj.GetNextPreDefNr()
        game.Data.UnitObj(unitId).Regime = regNr
        game.Data.UnitObj(unitId).isHQ = True

        game.Data.AddHistoricalUnit()
        histUnitId = game.Data.HistoricalUnitCounter
        game.Data.HistoricalUnitObj(histUnitId).Name = shqCreateCount & " SHQ"
        game.Data.HistoricalUnitObj(histUnitId).Model = False
        game.Data.HistoricalUnitObj(histUnitId).ModelMaster = -1
        game.Data.HistoricalUnitObj(histUnitId).People = 0
        game.Data.HistoricalUnitObj(histUnitId).TempRegime = regNr
        game.Data.HistoricalUnitObj(histUnitId).SmallGfx = -1
        game.Data.HistoricalUnitObj(histUnitId).Type = tHistUnitType.SHQ
        ' Uses the bare number, so the 3rd SHQ shows "S-3" while its name is "3rd SHQ".
        game.Data.HistoricalUnitObj(histUnitId).CounterString = "S-" & shqCreateCountInt.ToString
        game.Data.HistoricalUnitObj(histUnitId).StartSize = 0
        game.Data.HistoricalUnitObj(histUnitId).SubParts(0) = game.Data.UnitObj(unitId).PreDef


        'AN OOB UNIT (location, means)
        'UNIT
        game.Data.AddUnit(x, y, 0)
        ' UnitCounter now points at the on-map unit at (x, y), which replaces the hidden unit's
        ' index in unitId.
        unitId = game.Data.UnitCounter
        game.Data.UnitObj(unitId).Regime = regNr
        game.Data.UnitObj(unitId).Historical = histUnitId
        game.Data.UnitObj(unitId).SupplyConsume = 100
        game.Data.UnitObj(unitId).Name = shqCreateCount & " SHQ"
        game.Data.UnitObj(unitId).isHQ = True
        ' Nine fixed instruction codes with values are added, giving every SHQ made here the same
        ' starting set.
        game.Data.UnitObj(unitId).lisInstructions.Add(2, 40, 0, 0, 0, 0, 0, True, False)
        game.Data.UnitObj(unitId).lisInstructions.Add(3, 40, 0, 0, 0, 0, 0, True, False)
        game.Data.UnitObj(unitId).lisInstructions.Add(5, 30, 0, 0, 0, 0, 0, True, False)
        game.Data.UnitObj(unitId).lisInstructions.Add(6, 30, 0, 0, 0, 0, 0, True, False)
        game.Data.UnitObj(unitId).lisInstructions.Add(12, 20, 0, 0, 0, 0, 0, True, False)
        game.Data.UnitObj(unitId).lisInstructions.Add(13, 1, 0, 0, 0, 0, 0, True, False)
        game.Data.UnitObj(unitId).lisInstructions.Add(14, 1, 0, 0, 0, 0, 0, True, False)
        game.Data.UnitObj(unitId).lisInstructions.Add(23, 1, 0, 0, 0, 0, 0, True, False)
        game.Data.UnitObj(unitId).lisInstructions.Add(24, 1, 0, 0, 0, 0, 0, True, False)

        Return unitId

    End Function


    ''' <summary>
    ''' Stores pts, 100 unless given, as the regime's value for techId in the realTechs list.
    ''' </summary>
    Public Sub Helper_AddFreeTech(ByVal regimeId As Integer, ByVal techId As Integer, Optional ByVal pts As Integer = 100)

        Dim SST As String
        SST = "SE_Data"

        Dim stringListID As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(SST, 187, 0, 0)) ' realTechs
        ' The row is found by techId in column 0 and by regimeId in column 1; the value goes into
        ' column 2.
        game.Data.StringListObj(stringListID).SetData2(0, techId, 1, regimeId, 2, pts, True)

    End Sub


    ''' <summary>
    ''' Writes 0 into the same cell that Helper_AddFreeTech fills, replacing any points already
    ''' there.
    ''' </summary>
    Public Sub Helper_AddFreeDiscoveryTech(ByVal regimeId As Integer, ByVal techId As Integer)

        Dim SST As String
        SST = "SE_Data"

        Dim stringListID As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(SST, 187, 0, 0)) ' realTechs
        game.Data.StringListObj(stringListID).SetData2(0, techId, 1, regimeId, 2, 0, True)

    End Sub


    Public Function Helper_CheckTech(ByVal regimeId As Integer, ByVal techId As Integer) As Integer

        Dim SST As String
        SST = "SE_Data"

        Dim stringListID As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(SST, 187, 0, 0)) ' realTechs
        ' Returns the value Helper_AddFreeTech or Helper_AddFreeDiscoveryTech stored; text without
        ' a leading number reads as 0.
        Dim tempVar As Integer = CInt(Val(game.Data.StringListObj(stringListID).GetData2(0, techId, 1, regimeId, 2)))

        Return tempVar

    End Function


    ''' <summary>
    ''' True only when the setup list exists, its AirPossible cell is positive, and CheckDLC(1, ...)
    ''' returns at least 1.
    ''' </summary>
    Public Function Helper_AirEnabled() As Boolean

        Dim SST As String = "SE_Data"
        Dim stringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SST, 156, 0, 0)) 'setup

        ' An unresolved setup list means the feature is treated as off.
        If stringListId < 1 Then
            Return False
        End If

        Dim activationCode As Integer = CInt(Val(game.Data.StringListObj(stringListId).GetData(0, 55, 2))) 'AirPossible

        If activationCode > 0 Then
            If Me.CheckDLC(1, 0, 0, 0) < 1 Then
                Return False
            End If
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Same checks as Helper_AirEnabled with the NavyPossible cell and DLC 2, plus a check of the
    ''' SE_Random list.
    ''' </summary>
    Public Function Helper_NavyEnabled() As Boolean

        Dim SST As String = "SE_Data"
        Dim stringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SST, 156, 0, 0)) 'setup

        If stringListId < 1 Then
            Return False
        End If

        Dim activationCode As Integer = CInt(Val(game.Data.StringListObj(stringListId).GetData(0, 61, 2))) 'NavyPossible

        If activationCode > 0 Then
            If Me.CheckDLC(2, 0, 0, 0) < 1 Then
                Return False
            End If

            Dim tempCode As Integer
            Dim stringListIdRandom As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0)) 'totalNewDesign in helper_isnavy
            tempCode = CInt(Val(game.Data.StringListObj(stringListIdRandom).GetData(0, 84, 2)))
            ' A positive value in SE_Random row 84 turns the navy off even when setup and DLC
            ' allow it.
            If tempCode > 0 Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If

    End Function


    Public Function Helper_PolticsEnabled() As Boolean

        Dim SST As String = "SE_Data"

        ' Politics first needs game.CheckDLCpresent(3), then the setup cell and CheckDLC(3, ...)
        ' as for air and navy.
        If game.CheckDLCpresent(3) = False Then
            Return False
        End If

        Dim stringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SST, 156, 0, 0)) 'setup

        If stringListId < 1 Then
            Return False
        End If

        Dim activationCode As Integer = CInt(Val(game.Data.StringListObj(stringListId).GetData(0, 79, 2))) 'politicsPossible

        If activationCode > 0 Then
            If Me.CheckDLC(3, 0, 0, 0) < 1 Then
                Return False
            End If
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Grants a regime a finished model of ModelTypeId; types 101 to 129 replace the given choices
    ''' with ones from Helper_GetViableNewAirModel.
    ''' </summary>
    Public Sub Helper_AddFreeModel(ByVal ModelTypeId As Integer, ByVal regimeId As Integer, ByVal choice1 As Integer, ByVal choice2 As Integer, ByVal choice3 As Integer, Optional ByVal choice4 As Integer = 0, Optional ByVal choice5 As Integer = 0, Optional ByVal choice6 As Integer = 0, Optional ByVal choice7 As Integer = 0, Optional ByVal specialGRAdjustCode As Integer = 0)

        Dim j As Integer
        Dim n As Integer
        Dim modelNr As Integer
        Dim modelTypeTemp As Integer
        Dim regimeTemp As Integer
        Dim totTimeTemp As Integer
        Dim prodNow As Integer
        Dim prodTotal As Integer
        Dim prevModelNr As Integer
        Dim modelCount As Integer
        Dim selRow As Integer
        Dim proRounds As Integer
        Dim modelCostNr As Integer
        Dim neededTime As Integer
        Dim templateId As Integer
        Dim highestTemplateId As Integer
        Dim highestTemplateModelId As Integer
        Dim SST As String = "SE_Data"
        Dim stringListID_Model As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(SST, 225, 0, 0)) 'modelNames
        Dim stringListID_ModelProduction As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(SST, 228, 0, 0)) 'modelProduction
        Dim stringListID_ChoiceStart As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(SST, 169, 0, 0)) ' choice start
        Dim stringListID_ModelType As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(SST, 168, 0, 0)) 'modelTypeList
        Dim viableList As SimpleList

        viableList = New SimpleList()

        ' prodTotal starts at -1, so with no matching rows the new row gets 0 in column 4.
        prodTotal = -1
        prevModelNr = 0
        modelCount = 0
        highestTemplateModelId = 0
        highestTemplateId = -1

        ' The loop runs up to and including Length; model-production columns are 0 model number, 1
        ' type, 2 regime, 4 generation, 5 selected type id, 6 template, 7 progress, 8 needed.
        For j = 0 To game.Data.StringListObj(stringListID_ModelProduction).Length

            modelNr = CInt(Val(game.Data.StringListObj(stringListID_ModelProduction).Data(j, 0)))
            modelTypeTemp = CInt(Val(game.Data.StringListObj(stringListID_ModelProduction).Data(j, 1)))
            regimeTemp = CInt(Val(game.Data.StringListObj(stringListID_ModelProduction).Data(j, 2)))
            totTimeTemp = CInt(Val(game.Data.StringListObj(stringListID_ModelProduction).Data(j, 4)))
            templateId = CInt(Val(game.Data.StringListObj(stringListID_ModelProduction).Data(j, 6)))
            prodNow = CInt(Val(game.Data.StringListObj(stringListID_ModelProduction).Data(j, 7)))
            neededTime = CInt(Val(game.Data.StringListObj(stringListID_ModelProduction).Data(j, 8)))

            If regimeTemp = regimeId Then
                If totTimeTemp = 1 And modelTypeTemp = ModelTypeId Then
                    modelCount += 1
                End If
                ' Keeps the row with the highest column 4 as prevModelNr; highestTemplateId is set
                ' only when a column-4 value of 1 raises the maximum, so a row with 2 seen first
                ' leaves it at -1.
                If totTimeTemp > prodTotal And modelTypeTemp = ModelTypeId Then
                    If totTimeTemp = 1 Then
                        highestTemplateId = modelNr
                    End If
                    prodTotal = totTimeTemp
                    prevModelNr = modelNr
                End If
                ' Any row whose progress is below its needed amount is unfinished; the last such
                ' row in the list becomes the one to complete.
                If prodNow < neededTime And modelTypeTemp = ModelTypeId Then
                    highestTemplateModelId = modelNr
                End If
            End If

        Next j

        n = -1
        If (ModelTypeId >= 101 And ModelTypeId <= 129) Then
            ' likely old choices incompatible, get other choices
            Dim incomingChoices As Integer = 6 'default to 6 for non player.
            Dim regNrTemp As Integer = game.HandyFunctionsObj.GetRegimeByID(regimeId)
            If game.Data.RegimeObj(regNrTemp).AI = False Then
                incomingChoices = 4
            End If

            ' AI regimes pass 6 choices and player regimes pass 4.
            viableList = Me.Helper_GetViableNewAirModel(ModelTypeId, regimeId, choice1, choice2, choice3, choice4, choice5, choice6, choice7, incomingChoices, False, False)
            ' With no viable choices, the sub exits; if no template row exists yet, it first
            ' appends a row with model number 0 and generation 0.
            If viableList.Weight(0) < 1 Then
                If highestTemplateId >= 1 Then
                    Exit Sub
                Else
                    game.Data.StringListObj(stringListID_ModelProduction).AddRowWithData("0", ModelTypeId.ToString, regimeId.ToString, "", "0", 0.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    Exit Sub
                End If
            End If

            ' The viable list's first seven weights become the design choices for Helper_NewModel.
            choice1 = viableList.Weight(0)
            choice2 = viableList.Weight(1)
            choice3 = viableList.Weight(2)
            choice4 = viableList.Weight(3)
            choice5 = viableList.Weight(4)
            choice6 = viableList.Weight(5)
            choice7 = viableList.Weight(6)
        End If

        ' No unfinished row exists, so a new one is appended with the next model number.
        If highestTemplateModelId < 1 Then
            ' The new number is one above the highest in column 0, or 1 for an empty list.
            n = game.Data.StringListObj(stringListID_ModelProduction).GetHighestValue(0, False)
            If n < 0 Then
                n = 0
            End If
            ' The cost goes into column 8, the needed amount that the row is later filled up to.
            modelCostNr = DrawMod.TGame.EventRelatedObj.Helper_GetModelCost(ModelTypeId, (prodTotal > 0), prevModelNr, regimeId)

            n += 1
            proRounds = 1
            If prodTotal > 0 Then
                proRounds = prodTotal + 1
            End If
            If proRounds >= 3 Then
                proRounds = proRounds
            End If

            ' Example: if the regime's highest generation for this type is 2, the new row gets 3
            ' in column 4 and highestTemplateId in column 6.
            game.Data.StringListObj(stringListID_ModelProduction).AddRowWithData(n.ToString, ModelTypeId.ToString, regimeId.ToString, "", (prodTotal + 1).ToString, 0.ToString, highestTemplateId.ToString, 0.ToString, modelCostNr.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            highestTemplateModelId = n
        End If

        ' A newly appended row always passes this test, since its number is at least 1.
        If highestTemplateModelId > 0 Then
            prodNow = CInt(Val(game.Data.StringListObj(stringListID_ModelProduction).GetData(0, highestTemplateModelId, 7)))
            neededTime = CInt(Val(game.Data.StringListObj(stringListID_ModelProduction).GetData(0, highestTemplateModelId, 8)))

            ' Progress is set straight to the needed amount, so the model counts as fully produced
            ' at once.
            prodNow = neededTime
            If prodNow >= neededTime Then
                prodNow = neededTime
            End If
            game.Data.StringListObj(stringListID_ModelProduction).SetData(0, highestTemplateModelId, 7, prodNow, False)

            If prodNow >= neededTime Then

                ' The row number and the choices go to Helper_NewModel along with
                ' specialGRAdjustCode.
                DrawMod.TGame.EventRelatedObj.Helper_NewModel(highestTemplateModelId, choice1, choice2, choice3, regimeId, choice4, choice5, choice6, choice7, False, False, -1, specialGRAdjustCode)

                ' Only for the regime at index 0 with a Designer value of 188 or more: column 5
                ' holds an SFType id, which is mapped to an index before flag 79 is set.
                If (game.HandyFunctionsObj.GetRegimeByID(regimeId) = 0 And CInt(Val(game.Data.Designer)) >= 188) Then
                    selRow = CInt(Val(game.Data.StringListObj(stringListID_ModelProduction).GetData(0, highestTemplateModelId, 5)))
                    If selRow > 0 Then
                        templateId = game.HandyFunctionsObj.GetSFTypeByID(selRow)
                        If templateId > 0 Then
                            game.Data.SFTypeObj(templateId).SFTypeVar(79) = 1 ' not an original, but plug in to have some model the AI can create this way
                        End If
                    End If
                End If
            End If
        End If

    End Sub


End Class
