' Builds a new unit type for one designed model and records the result in the game's string lists.
' It first gathers category weights from up to seven chosen parts, then evaluates tag-matched rule
' rows to get stat values, with extra rerolls driven by leader skill or AI difficulty. A later
' version of a model can inherit values from the previous version of the same base model, and
' resource rows add costed entries on top. It then clones a base unit type and fills in its
' variables, name, description and sprites. The working (id, weight) values travel between these
' stages in parentlist, and SFTypeList holds the keyed values that every CheckLogicStringStart
' call receives.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Each of choice1id to choice7id selects a base-turret row, and an id of 0 or less is skipped,
    ''' so the optional ones default to unused. LeaderId above 0 turns on leader skill rerolls; 0 or
    ''' below with an AI regime turns on difficulty rerolls instead; neither applies when
    ''' isTemporary is True. specialGRAdjustCode is only passed on to
    ''' Helper_SetSFTypeStatsFromModelStats.
    ''' </summary>
    Sub Helper_NewModel(modelId As Integer, choice1id As Integer, choice2id As Integer, choice3id As Integer, regimeId As Integer, Optional choice4id As Integer = 0, Optional choice5id As Integer = 0, Optional choice6id As Integer = 0, Optional choice7id As Integer = 0, Optional isTemporary As Boolean = False, Optional useDTHaverage As Boolean = False, Optional LeaderId As Integer = -1, Optional specialGRAdjustCode As Integer = 0)
        Dim stringid As String = "SE_Data"
        ' The flag lives on the shared EditObj, so any code run during this call can see it. It is
        ' forced to False first, set to True only for a temporary design that asks for averaging,
        ' and cleared again as the last step.
        game.EditObj.se1_DthAverage = False
        If isTemporary = True And useDTHaverage = True Then
            game.EditObj.se1_DthAverage = True
        End If
        Dim ioStringlistId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ' Report list for per-model rows. It is set to -1 for AI regimes, and every write to it
        ' checks outputid > -1 first.
        Dim outputid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 514, 0, 0))
        Dim hullid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 186, 0, 0))
        Dim SFIconstrings As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 187, 0, 0))
        Dim regimeStringID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 143, 0, 0))
        Dim stringchoiceid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 190, 0, 0))
        Dim baseToRegimeID As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 210, 0, 0))
        Dim stringnewmodelid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 191, 0, 0))
        Dim categorystringsid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 196, 0, 0))
        Dim seasonalstringsid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 204, 0, 0))
        stringnewmodelid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 191, 0, 0))
        categorystringsid = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 196, 0, 0))
        Dim traitautostrings As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 123, 0, 0))
        Dim modelthresholdstring As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 148, 0, 0))
        Dim sfTypevarsNamestringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 144, 0, 0))
        Dim QualityTechlevelstringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 184, 0, 0))
        Dim QualityExceptionstringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 185, 0, 0))
        Dim AdvancedChoiceCostNewHullstringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 189, 0, 0))
        Dim AdvancedChoiceCostRefitstringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 188, 0, 0))
        Dim HullRegimeConstraintsstringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 211, 0, 0))
        Dim GlobalConstraintHullstringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 225, 0, 0))
        Dim ModelDataNewstringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 228, 0, 0))
        Dim SFTypeListstringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 169, 0, 0))
        Dim hullnamingstringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 168, 0, 0))
        Dim TechReduceInvestCoststringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 231, 0, 0))
        Dim ResourceNewstringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 227, 0, 0))
        Dim SFTypeVariablesstringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 349, 0, 0))
        Dim SE_Data_BaseTurretstringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 232, 0, 0))
        Dim SE_Data_Categoriesstringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 229, 0, 0))
        Dim FixedDesignSEPstringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 363, 0, 0))
        Dim SE_Data_Weightsstringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 230, 0, 0))
        Dim DifficultySettingsstringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
        ' Rows added to this list near the end carry five values. These checks add columns at
        ' indexes 2 and 3 when the list is narrower, so data from older lists has room for them.
        If game.Data.StringListObj(SE_Data_Weightsstringid).Width <= 2 Then
            game.Data.StringListObj(SE_Data_Weightsstringid).AddCol(2, "New Col")
        End If
        If game.Data.StringListObj(SE_Data_Weightsstringid).Width <= 3 Then
            game.Data.StringListObj(SE_Data_Weightsstringid).AddCol(3, "New Col")
        End If
        Dim SE_Data_Choices2stringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 226, 0, 0))
        Dim SE_Data_Statsstringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 234, 0, 0))
        Dim ChoiceApplyConAffectStatstringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 235, 0, 0))
        Dim CriticalCombatModelstringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 328, 0, 0))
        Dim AICOSAdvwstringid As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringid, 306, 0, 0))
        ' Every later CheckLogicStringStart call is given this list's ID. The keyed values written
        ' here, and MODELTYPE, SIZE and VALUE later on, are therefore the context those
        ' expressions are evaluated in.
        game.Data.StringListObj(SFTypeListstringid).SetData(0, "REGIMEID", 1, regimeId, False)
        game.Data.StringListObj(SFTypeListstringid).SetData(0, "MODELID", 1, modelId, False)
        game.Data.StringListObj(SFTypeListstringid).SetData(0, "ROUND", 1, game.Data.Round, False)
        Dim parentlist As New SimpleList
        ' The model's row is keyed by modelId. Column 1 holds its type id, column 4 its version
        ' number and column 6 the id of the base model its versions share. The same row gets name,
        ' unit type id, version, base id and round written back at the end.
        Dim typeid As Integer = Val(game.Data.StringListObj(ModelDataNewstringid).GetData(0, modelId, 1))
        Dim varr As Integer = Val(game.Data.StringListObj(ModelDataNewstringid).GetData(0, modelId, 4))
        Dim IBSID As Integer = Val(game.Data.StringListObj(ModelDataNewstringid).GetData(0, modelId, 6))
        ' A model without a base id counts as its own base, so the previous-version search below
        ' looks for rows that point at this model.
        If IBSID <= 0 Then
            IBSID = modelId
        End If
        ' AI designs produce no report rows. All other processing is the same.
        Dim regimeNR As Integer = game.HandyFunctionsObj.GetRegimeByID(regimeId)
        If game.Data.RegimeObj(regimeNR).AI = True Then
            outputid = -1
        End If
        Dim IsAir As Boolean = False
        Dim IsNavy As Boolean = False
        Dim checkstring As String = "[all]"
        ' Column 2 of the hull row for typeid names the base unit type, which is cloned later. Its
        ' Theater picks the tag text used for rule rows: 1 gives navy and 2 gives air.
        Dim BaseTypeid As Integer = Val(game.Data.StringListObj(GlobalConstraintHullstringid).GetData(0, typeid, 2))
        If BaseTypeid > 0 Then
            Dim baseSFtypeNr As Integer = game.HandyFunctionsObj.GetSFTypeByID(BaseTypeid)
            If baseSFtypeNr > 0 Then
                If game.Data.SFTypeObj(baseSFtypeNr).Theater = 1 Then
                    IsNavy = True
                End If
                If game.Data.SFTypeObj(baseSFtypeNr).Theater = 2 Then
                    IsAir = True
                End If
            End If
        End If
        ' The tag replaces "[all]" instead of adding to it. For a naval type 12, a rule row
        ' matches only when column 0 contains "[12]" or "[navy]", so "[all]" rows apply only to
        ' types that are neither air nor navy.
        If IsAir = True Then
            checkstring = "[air]"
        End If
        If IsNavy = True Then
            checkstring = "[navy]"
        End If
        game.Data.StringListObj(SFTypeListstringid).SetData(0, "MODELTYPEID", 1, typeid, True)
        game.Data.StringListObj(SFTypeListstringid).SetData(0, "MODELTYPE", 1, typeid, True)
        Dim catid As Integer
        Dim weight As Integer
        Dim curweight As Integer
        ' Each chosen base-turret row can give up to three category/weight pairs, in columns 1/2,
        ' 9/10 and 11/12, and a pair counts only when its category is above 0. For example, a row
        ' with 5 and 10 in columns 1 and 2 and 0 in columns 9 and 11 adds only category 5 with
        ' weight 10.
        If choice1id > 0 Then
            catid = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice1id, 1))
            weight = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice1id, 2))
            If catid > 0 Then
                parentlist.AddWeight(catid, weight, 0, 0, 0, 0, 0, True, False, False)
            End If
            catid = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice1id, 9))
            weight = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice1id, 10))
            If catid > 0 Then
                parentlist.AddWeight(catid, weight, 0, 0, 0, 0, 0, True, False, False)
            End If
            catid = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice1id, 11))
            weight = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice1id, 12))
            If catid > 0 Then
                parentlist.AddWeight(catid, weight, 0, 0, 0, 0, 0, True, False, False)
            End If
        End If
        If choice2id > 0 Then
            catid = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice2id, 1))
            weight = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice2id, 2))
            If catid > 0 Then
                parentlist.AddWeight(catid, weight, 0, 0, 0, 0, 0, True, False, False)
            End If
            catid = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice2id, 9))
            weight = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice2id, 10))
            If catid > 0 Then
                parentlist.AddWeight(catid, weight, 0, 0, 0, 0, 0, True, False, False)
            End If
            catid = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice2id, 11))
            weight = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice2id, 12))
            If catid > 0 Then
                parentlist.AddWeight(catid, weight, 0, 0, 0, 0, 0, True, False, False)
            End If
        End If
        If choice3id > 0 Then
            catid = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice3id, 1))
            weight = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice3id, 2))
            If catid > 0 Then
                parentlist.AddWeight(catid, weight, 0, 0, 0, 0, 0, True, False, False)
            End If
            catid = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice3id, 9))
            weight = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice3id, 10))
            If catid > 0 Then
                parentlist.AddWeight(catid, weight, 0, 0, 0, 0, 0, True, False, False)
            End If
            catid = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice3id, 11))
            weight = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice3id, 12))
            If catid > 0 Then
                parentlist.AddWeight(catid, weight, 0, 0, 0, 0, 0, True, False, False)
            End If
        End If
        If choice4id > 0 Then
            catid = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice4id, 1))
            weight = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice4id, 2))
            If catid > 0 Then
                parentlist.AddWeight(catid, weight, 0, 0, 0, 0, 0, True, False, False)
            End If
            catid = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice4id, 9))
            weight = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice4id, 10))
            If catid > 0 Then
                parentlist.AddWeight(catid, weight, 0, 0, 0, 0, 0, True, False, False)
            End If
            catid = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice4id, 11))
            weight = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice4id, 12))
            If catid > 0 Then
                parentlist.AddWeight(catid, weight, 0, 0, 0, 0, 0, True, False, False)
            End If
        End If
        If choice5id > 0 Then
            catid = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice5id, 1))
            weight = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice5id, 2))
            If catid > 0 Then
                parentlist.AddWeight(catid, weight, 0, 0, 0, 0, 0, True, False, False)
            End If
            catid = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice5id, 9))
            weight = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice5id, 10))
            If catid > 0 Then
                parentlist.AddWeight(catid, weight, 0, 0, 0, 0, 0, True, False, False)
            End If
            catid = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice5id, 11))
            weight = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice5id, 12))
            If catid > 0 Then
                parentlist.AddWeight(catid, weight, 0, 0, 0, 0, 0, True, False, False)
            End If
        End If
        If choice6id > 0 Then
            catid = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice6id, 1))
            weight = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice6id, 2))
            If catid > 0 Then
                parentlist.AddWeight(catid, weight, 0, 0, 0, 0, 0, True, False, False)
            End If
            catid = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice6id, 9))
            weight = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice6id, 10))
            If catid > 0 Then
                parentlist.AddWeight(catid, weight, 0, 0, 0, 0, 0, True, False, False)
            End If
            catid = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice6id, 11))
            weight = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice6id, 12))
            If catid > 0 Then
                parentlist.AddWeight(catid, weight, 0, 0, 0, 0, 0, True, False, False)
            End If
        End If
        If choice7id > 0 Then
            catid = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice7id, 1))
            weight = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice7id, 2))
            If catid > 0 Then
                parentlist.AddWeight(catid, weight, 0, 0, 0, 0, 0, True, False, False)
            End If
            catid = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice7id, 9))
            weight = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice7id, 10))
            If catid > 0 Then
                parentlist.AddWeight(catid, weight, 0, 0, 0, 0, 0, True, False, False)
            End If
            catid = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice7id, 11))
            weight = Val(game.Data.StringListObj(SE_Data_BaseTurretstringid).GetData(6, choice7id, 12))
            If catid > 0 Then
                parentlist.AddWeight(catid, weight, 0, 0, 0, 0, 0, True, False, False)
            End If
        End If
        Dim logicValue As Boolean
        Dim varv As Integer
        Dim varid As Integer
        Dim choicetype As Integer
        Dim replacenumber As Integer
        Dim curValue As Integer
        Dim curValue2 As Integer
        Dim effecttype As Integer
        Dim logicstring As String
        Dim AmountString As String
        Dim effectArray As String
        Dim conditionstring As String
        Dim Description As String
        Dim Desc As String
        ' Counter is the last index and is -1 when the list is empty, so an empty parentlist
        ' writes nothing here. Each category gets a row of model id, category id and weight.
        For i As Integer = 0 To parentlist.Counter
            game.Data.StringListObj(SE_Data_Categoriesstringid).AddRowWithData(modelId.ToString, parentlist.Id(i).ToString, parentlist.Weight(i).ToString)
        Next
        ' Columns of each rule row: 0 is the tag text, 1 the variable id, 2 the value expression,
        ' 3 the inheritance mode used later, 4 the condition, 6 the report text, and 7 and 8 a
        ' category id with the weight it must have.
        For i As Integer = 0 To game.Data.StringListObj(TechReduceInvestCoststringid).Length
            logicstring = game.Data.StringListObj(TechReduceInvestCoststringid).Data(i, 0)
            If InStr(logicstring, "[" & typeid.ToString & "]") > 0 Or InStr(logicstring, checkstring) > 0 Then
                AmountString = game.Data.StringListObj(TechReduceInvestCoststringid).Data(i, 4)
                effectArray = game.Data.StringListObj(TechReduceInvestCoststringid).Data(i, 6)
                varid = Val(game.Data.StringListObj(TechReduceInvestCoststringid).Data(i, 1))
                effecttype = Val(game.Data.StringListObj(TechReduceInvestCoststringid).Data(i, 7))
                replacenumber = Val(game.Data.StringListObj(TechReduceInvestCoststringid).Data(i, 3))
                choicetype = Val(game.Data.StringListObj(TechReduceInvestCoststringid).Data(i, 8))
                ' A row with a category in column 7 applies only when parentlist's weight for that
                ' category equals column 8. For example, with column 7 = 3 and column 8 = 2,
                ' category 3 at weight 2 resets effecttype to 0 and the row applies, while weight
                ' 1 leaves it positive and the row is skipped.
                If effecttype > 0 Then
                    curweight = parentlist.FindWeight(effecttype, -1, -1, -1, -1, -1)
                    If curweight = choicetype Then
                        effecttype = 0
                    End If
                End If
                ' An empty condition always passes. Otherwise the condition expression must
                ' evaluate to exactly 1.
                If effecttype < 1 Then  'no cancel choice of this type
                    logicValue = False
                    If AmountString.Length < 1 Then
                        logicValue = True
                    Else
                        curValue = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, AmountString, 0, Nothing)
                        If curValue = 1 Then
                            logicValue = True
                        End If
                    End If
                    If logicValue = True Then
                        Description = game.Data.StringListObj(TechReduceInvestCoststringid).Data(i, 2)
                        ' This first evaluation is the value that is kept unless one of the reroll
                        ' branches below replaces it.
                        curValue = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, Description, 0, Nothing)
                        ' Rerolls happen only for a permanent design whose value expression
                        ' contains "dth(" when the game's Designer value is at least 182. The
                        ' extra evaluations of the same expression change the result only if it
                        ' can give a different value on each call.
                        If isTemporary = False And InStr(Description.ToLower, "dth(") > 0 And LeaderId > 0 And CInt(Val(game.Data.Designer)) >= 182 Then 'skill design
                            varv = 0
                            ' Only three variable groups get a skill roll, and each has its own
                            ' varv. Variable 151 uses 30 and only on a first version (varr of 1 or
                            ' less). Variable 7 uses 21 and variables 25 to 27 use 15, both only
                            ' on later versions. Every other variable keeps varv at 0 and gets no
                            ' reroll.
                            If varid = 151 And varr <= 1 Then
                                varv = 30
                            End If
                            If varid = 7 And varr >= 2 Then
                                varv = 21
                            End If
                            If varid >= 25 And varid <= 27 And varr >= 2 Then
                                varv = 15
                            End If
                            If varv > 0 Then
                                ' The regime's shadowDesigner value, looked up by regime id, is
                                ' added to the rolled skill. It is read again for each matching
                                ' row and cleared only after the loop.
                                Dim SkillBonus As Integer = CheckHardcoded_SkillRoll(LeaderId, varv, True, 30, False, False, False, False, False, False)
                                Dim shadowbonus As Integer = Val(game.Data.StringListObj(baseToRegimeID).GetData2(0, regimeId, 1, "shadowDesigner", 2))
                                If shadowbonus > 0 Then
                                    SkillBonus += shadowbonus
                                End If
                                ' The value from before any reroll, kept for the percentage shown
                                ' in the skill log.
                                Dim CurValue1 As Integer = curValue
                                ' Higher bonuses keep the best of more evaluations: 200 or more
                                ' keeps the best of four evaluations in total, 150 to 199 the best
                                ' of three, and 100 to 199 the best of two. Low bonuses keep the
                                ' worst instead, and 50 to 99 leaves the value as it was.
                                If SkillBonus >= 200 Then
                                    curValue2 = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, Description, 0, Nothing)
                                    If curValue2 > curValue Then
                                        curValue = curValue2
                                    End If
                                    curValue2 = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, Description, 0, Nothing)
                                    If curValue2 > curValue Then
                                        curValue = curValue2
                                    End If
                                    curValue2 = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, Description, 0, Nothing)
                                    If curValue2 > curValue Then
                                        curValue = curValue2
                                    End If
                                ElseIf SkillBonus >= 150 Then
                                    curValue2 = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, Description, 0, Nothing)
                                    If curValue2 > curValue Then
                                        curValue = curValue2
                                    End If
                                    curValue2 = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, Description, 0, Nothing)
                                    If curValue2 > curValue Then
                                        curValue = curValue2
                                    End If
                                ElseIf SkillBonus >= 100 Then
                                    curValue2 = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, Description, 0, Nothing)
                                    If curValue2 > curValue Then
                                        curValue = curValue2
                                    End If
                                ElseIf SkillBonus < 25 Then
                                    curValue2 = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, Description, 0, Nothing)
                                    If curValue2 < curValue Then
                                        curValue = curValue2
                                    End If
                                    curValue2 = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, Description, 0, Nothing)
                                    If curValue2 < curValue Then
                                        curValue = curValue2
                                    End If
                                ElseIf SkillBonus < 50 Then
                                    curValue2 = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, Description, 0, Nothing)
                                    If curValue2 < curValue Then
                                        curValue = curValue2
                                    End If
                                End If
                                ' The logged change is a percentage of the pre-reroll value. For
                                ' example, 40 rerolled to 50 logs CInt(1.25 * 100) - 100 = 25, and
                                ' a pre-reroll value of 0 logs 0 to avoid dividing by zero.
                                If varid = 151 Then
                                    SkillLog(LeaderId, varv, SkillBonus, "Model Design : Structural Design", If(CurValue1 = 0, 0, CInt((curValue / CurValue1) * 100) - 100), 3, 5, 0, "%")
                                End If
                                If varid = 7 Then
                                    SkillLog(LeaderId, varv, SkillBonus, "Model Design : Base Design", If(CurValue1 = 0, 0, CInt((curValue / CurValue1) * 100) - 100), 3, 5, 0, "%")
                                End If
                                If varid = 25 Then
                                    SkillLog(LeaderId, varv, SkillBonus, "Model Design : Engine Design", If(CurValue1 = 0, 0, CInt((curValue / CurValue1) * 100) - 100), 3, 5, 0, "%")
                                End If
                                If varid = 26 Then
                                    SkillLog(LeaderId, varv, SkillBonus, "Model Design : Armour Design", If(CurValue1 = 0, 0, CInt((curValue / CurValue1) * 100) - 100), 3, 5, 0, "%")
                                End If
                                If varid = 27 Then
                                    SkillLog(LeaderId, varv, SkillBonus, "Model Design : Weapon Design", If(CurValue1 = 0, 0, CInt((curValue / CurValue1) * 100) - 100), 3, 5, 0, "%")
                                End If
                            End If
                        ElseIf isTemporary = False And InStr(Description.ToLower, "dth(") > 0 And LeaderId < 1 And CInt(Val(game.Data.Designer)) >= 182 Then 'skill design
                            If game.Data.RegimeObj(regimeNR).AI = True Then
                                Dim AIlevel As Integer = Val(game.Data.StringListObj(DifficultySettingsstringid).GetData(0, 42, 2))
                                varv = 0
                                If varid = 151 And varr <= 1 Then
                                    varv = 30
                                End If
                                If varid = 7 And varr >= 2 Then
                                    varv = 21
                                End If
                                If varid >= 25 And varid <= 27 And varr >= 2 Then
                                    varv = 15
                                End If
                                If varv > 0 Then
                                    ' Level 10 keeps the worse of two evaluations, 20 the best of
                                    ' three and 30 or more the best of four. Any other level, such
                                    ' as 0 or 15, keeps the first evaluation.
                                    If AIlevel = 10 Then
                                        curValue2 = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, Description, 0, Nothing)
                                        If curValue2 < curValue Then
                                            curValue = curValue2
                                        End If
                                    ElseIf AIlevel = 20 Then
                                        curValue2 = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, Description, 0, Nothing)
                                        If curValue2 > curValue Then
                                            curValue = curValue2
                                        End If
                                        curValue2 = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, Description, 0, Nothing)
                                        If curValue2 > curValue Then
                                            curValue = curValue2
                                        End If
                                    ElseIf AIlevel >= 30 Then
                                        curValue2 = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, Description, 0, Nothing)
                                        If curValue2 > curValue Then
                                            curValue = curValue2
                                        End If
                                        curValue2 = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, Description, 0, Nothing)
                                        If curValue2 > curValue Then
                                            curValue = curValue2
                                        End If
                                        curValue2 = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, Description, 0, Nothing)
                                        If curValue2 > curValue Then
                                            curValue = curValue2
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' The value is read back from parentlist after the add, so the report,
                        ' SIZE and the category row all use what parentlist holds for varid and
                        ' not curValue directly.
                        parentlist.AddWeight(varid, curValue, 0, 0, 0, 0, 0, True, False, False)
                        curweight = parentlist.FindWeight(varid, -1, -1, -1, -1, -1)
                        Desc = game.Data.StringListObj(SFTypeVariablesstringid).GetData(0, varid, 1)
                        If outputid > -1 Then
                            game.Data.StringListObj(outputid).AddRowWithData(modelId.ToString, "1", effectArray, Desc, curweight.ToString)
                        End If
                        ' Variable 6 is also copied into the context as SIZE, so expressions
                        ' evaluated after this row can use it.
                        If varid = 6 Then
                            game.Data.StringListObj(SFTypeListstringid).SetData(0, "SIZE", 1, curweight, True)
                        End If
                        ' Updates the category row whose column 0 is modelId and whose column 1 is
                        ' varid.
                        game.Data.StringListObj(SE_Data_Categoriesstringid).SetData2(0, modelId, 1, varid.ToString, 2, curweight, True)
                    End If
                End If
            End If
        Next
        ' The shadow designer bonus is cleared once every rule row has been rolled. It raises all
        ' skill rolls of this design and none after it.
        Dim VarValue As Integer = Val(game.Data.StringListObj(baseToRegimeID).GetData2(0, regimeId, 1, "shadowDesigner", 2))
        If VarValue > 0 Then
            game.Data.StringListObj(baseToRegimeID).SetData2(0, regimeId, 1, "shadowDesigner", 2, 0, True)
        End If
        ' previousParent collects the resource amounts by variable id, with the source row index
        ' in Data1. parentChoice keeps capability id, cost, variable id and amount for the weights
        ' list.
        Dim previousParent As New SimpleList
        Dim parentChoice As New SimpleList 'CapID, Cost, CatId, Weight
        ' Resource row columns: 0 is the capability id, 1 the tag text, 2 the variable id, 3 the
        ' amount expression, 4 the expression for the random extra, and 5 the condition. The
        ' report text for the row is read from column 6 later.
        For i As Integer = 0 To game.Data.StringListObj(ResourceNewstringid).Length
            Dim capid As Integer = Val(game.Data.StringListObj(ResourceNewstringid).Data(i, 0))
            Dim capCheckstring As String = game.Data.StringListObj(ResourceNewstringid).Data(i, 1)
            If InStr(capCheckstring, "[" & typeid.ToString & "]") > 0 Or InStr(capCheckstring, checkstring) > 0 Then
                varid = Val(game.Data.StringListObj(ResourceNewstringid).Data(i, 2))
                conditionstring = game.Data.StringListObj(ResourceNewstringid).Data(i, 5)
                AmountString = game.Data.StringListObj(ResourceNewstringid).Data(i, 3)
                effectArray = game.Data.StringListObj(ResourceNewstringid).Data(i, 4)
                logicValue = False
                If conditionstring.Length < 1 Then
                    logicValue = True
                Else
                    curValue = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, conditionstring, 0, Nothing)
                    If curValue = 1 Then
                        logicValue = True
                    End If
                End If
                If logicValue = True Then
                    ' The cost comes from the icon row matching both the capability id and this
                    ' regime. It is exposed as VALUE before the amount and extra expressions are
                    ' evaluated.
                    Dim curCost As Integer = Val(game.Data.StringListObj(SFIconstrings).GetData2(0, capid, 1, regimeId, 2))
                    game.Data.StringListObj(SFTypeListstringid).SetData(0, "VALUE", 1, curCost, True)
                    Dim multipler As Integer
                    curValue = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, AmountString, 0, Nothing)
                    multipler = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, effectArray, 0, Nothing)
                    ' Next(1, m + 1) draws from 1 to m inclusive. For example, an amount of 10
                    ' with an extra of 4 gives 11 to 14, and an extra of 0 or below adds nothing.
                    If multipler > 0 Then
                        curValue += DrawMod.RandyNumber.Next(1, multipler + 1)
                    End If
                    ' For rows with a real capability, the amount is added to the category value
                    ' already stored for varid. The sum is written only when it is positive, so a
                    ' total of 0 or below leaves the stored value as it was.
                    If capid > 0 Then
                        VarValue = Val(game.Data.StringListObj(SE_Data_Categoriesstringid).GetData2(0, modelId, 1, varid, 2))
                        VarValue += curValue
                        If VarValue > 0 Then
                            game.Data.StringListObj(SE_Data_Categoriesstringid).SetData2(0, modelId, 1, varid, 2, VarValue, True)
                        End If
                    End If
                    ' The row index goes into Data1 so the report loop can fetch that row's text
                    ' later.
                    previousParent.AddWeight(varid, curValue, i, 0, 0, 0, 0, False, False, False)
                    parentChoice.AddWeight(capid, curCost, varid, curValue, 0, 0, 0, True, True, True)
                End If
            End If
        Next
        Dim baseParentlist As New SimpleList
        Dim baseParentWeight As Integer = 0
        Dim baseParentID As Integer = 0
        ' Only later versions (varr above 1) look for a predecessor. The one chosen is the model
        ' sharing IBSID with the highest version below varr, excluding this model and any row
        ' whose column 5 unit type id is not positive.
        If varr > 1 Then
            curValue = 0
            For i As Integer = 0 To game.Data.StringListObj(ModelDataNewstringid).Length
                varid = Val(game.Data.StringListObj(ModelDataNewstringid).Data(i, 0))
                catid = Val(game.Data.StringListObj(ModelDataNewstringid).Data(i, 1))
                weight = Val(game.Data.StringListObj(ModelDataNewstringid).Data(i, 2))
                curValue = Val(game.Data.StringListObj(ModelDataNewstringid).Data(i, 5))
                effecttype = Val(game.Data.StringListObj(ModelDataNewstringid).Data(i, 4))
                replacenumber = Val(game.Data.StringListObj(ModelDataNewstringid).Data(i, 6))
                ' For example, with varr = 3 and built versions 1 and 2 of the same base, version
                ' 1 sets baseParentWeight to 1 and version 2 then replaces it with 2. Version 3
                ' fails the < varr test, so version 2's model id becomes baseParentID.
                If replacenumber = IBSID And effecttype > baseParentWeight And effecttype < varr And varid <> modelId And curValue > 0 Then
                    baseParentWeight = effecttype
                    baseParentID = varid
                End If
            Next
            ' Copies every category row of the chosen predecessor into baseParentlist. If no
            ' predecessor was found, baseParentID stays 0 and baseParentWeight stays 0, and the
            ' inheritance passes below are skipped.
            For i As Integer = 0 To game.Data.StringListObj(SE_Data_Categoriesstringid).Length
                varid = Val(game.Data.StringListObj(SE_Data_Categoriesstringid).Data(i, 0))
                If varid = baseParentID Then
                    catid = Val(game.Data.StringListObj(SE_Data_Categoriesstringid).Data(i, 1))
                    weight = Val(game.Data.StringListObj(SE_Data_Categoriesstringid).Data(i, 2))
                    baseParentlist.Add(catid, weight, 0, 0, 0, 0, 0, True, False)
                End If
            Next
        End If

        ' The inheritance is done in two passes. Pass 1 applies modes 0 and 1, copying from the
        ' predecessor. Pass 2 applies modes 3 and 4, making fresh evaluations. Each pass first
        ' writes all current parentlist weights back, so pass 2 starts only after every pass-1
        ' inheritance has been stored.
        If varr > 1 And baseParentWeight > 0 Then
            For n As Integer = 1 To 2
                For i As Integer = 0 To parentlist.Counter
                    game.Data.StringListObj(SE_Data_Categoriesstringid).SetData2(0, modelId, 1, parentlist.Id(i).ToString, 2, parentlist.Weight(i), False)
                Next
                For i As Integer = 0 To game.Data.StringListObj(TechReduceInvestCoststringid).Length
                    logicstring = game.Data.StringListObj(TechReduceInvestCoststringid).Data(i, 0)
                    If InStr(logicstring, "[" & typeid.ToString & "]") > 0 Or InStr(logicstring, checkstring) > 0 Then
                        For y As Integer = 0 To parentlist.Counter
                            curValue = -1
                            ' A rule row applies to the parentlist entry whose id equals its
                            ' column 1. Its column 3 holds the inheritance mode, and an empty cell
                            ' reads as mode 0.
                            If CInt(Val(game.Data.StringListObj(TechReduceInvestCoststringid).Data(i, 1))) = parentlist.Id(y) Then
                                curValue = Val(game.Data.StringListObj(TechReduceInvestCoststringid).Data(i, 3))
                                curweight = baseParentlist.FindWeight(parentlist.Id(y), -1, -1, -1, -1, -1)
                                If curValue > -1 Then
                                    Desc = game.Data.StringListObj(SFTypeVariablesstringid).GetData(0, parentlist.Id(y), 1)
                                    ' Mode 1 always copies the predecessor's value, even when it
                                    ' is lower.
                                    If curValue = 1 And n = 1 Then
                                        If outputid > -1 Then
                                            game.Data.StringListObj(outputid).AddRowWithData(modelId.ToString, "3", "Previous Model Version always overrules", Desc, curweight.ToString)
                                        End If
                                        parentlist.Weight(y) = curweight
                                        game.Data.StringListObj(SE_Data_Categoriesstringid).SetData2(0, modelId, 1, parentlist.Id(y).ToString, 2, parentlist.Weight(y), False)
                                    ElseIf curValue = 0 And n = 1 Then
                                        If curweight > parentlist.Weight(y) Then
                                            If outputid > -1 Then
                                                game.Data.StringListObj(outputid).AddRowWithData(modelId.ToString, "4", "Previous Model Version has higher value", Desc, curweight.ToString)
                                            End If
                                            parentlist.Weight(y) = curweight
                                            game.Data.StringListObj(SE_Data_Categoriesstringid).SetData2(0, modelId, 1, parentlist.Id(y).ToString, 2, parentlist.Weight(y), False)
                                        End If
                                    ElseIf curValue = 2 And n = 1 Then
                                    ElseIf (curValue = 3 Or curValue = 4) And n = 2 Then
                                        ' Modes 3 and 4 evaluate the value expression again
                                        ' without any skill or AI reroll, and mode 4 then keeps
                                        ' the predecessor's value if that is higher. Mode 2 and
                                        ' other values leave the rolled value unchanged.
                                        Description = game.Data.StringListObj(TechReduceInvestCoststringid).Data(i, 2)
                                        curweight = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, Description, 0, Nothing)
                                        If outputid > -1 Then
                                            game.Data.StringListObj(outputid).AddRowWithData(modelId.ToString, "5", "New Value generated", Desc, curweight.ToString)
                                        End If
                                        parentlist.Weight(y) = curweight
                                        game.Data.StringListObj(SE_Data_Categoriesstringid).SetData2(0, modelId, 1, parentlist.Id(y).ToString, 2, parentlist.Weight(y), False)
                                        If curValue = 4 Then
                                            curweight = baseParentlist.FindWeight(parentlist.Id(y), -1, -1, -1, -1, -1)
                                            If curweight > parentlist.Weight(y) Then
                                                If outputid > -1 Then
                                                    game.Data.StringListObj(outputid).AddRowWithData(modelId.ToString, "5", "Previous Model Version has higher value", Desc, curweight.ToString)
                                                End If
                                                parentlist.Weight(y) = curweight
                                                game.Data.StringListObj(SE_Data_Categoriesstringid).SetData2(0, modelId, 1, parentlist.Id(y).ToString, 2, parentlist.Weight(y), False)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        End If
        ' Snapshot of the values after inheritance and before the resource amounts are merged in.
        ' parentlist itself is used again at the very end.
        Dim savedparentlist As SimpleList = parentlist.Clone
        If outputid > -1 Then
            ' Each report row shows a running total for its variable. The total is the snapshot
            ' value plus this entry plus earlier entries with the same id. For example, a snapshot
            ' of 5 for id 9 with resource entries of 3 and then 4 reports 8 and then 12.
            For i As Integer = 0 To previousParent.Counter
                replacenumber = previousParent.Id(i)
                curValue = previousParent.Weight(i)
                varid = previousParent.Data1(i)
                curweight = 0
                If savedparentlist.FindNr(previousParent.Id(i), -1, -1, -1, -1, -1) > -1 Then
                    curweight = savedparentlist.Weight(savedparentlist.FindNr(previousParent.Id(i), -1, -1, -1, -1, -1)) + curValue
                Else
                    curweight += curValue
                End If
                For y As Integer = 0 To i - 1
                    If previousParent.Id(y) = replacenumber Then
                        curweight += previousParent.Weight(y)
                    End If
                Next
                ' Data1 is the resource row index, so column 6 of that row supplies the report
                ' text.
                effectArray = game.Data.StringListObj(ResourceNewstringid).Data(varid, 6)
                Desc = game.Data.StringListObj(SFTypeVariablesstringid).GetData(0, replacenumber, 1)
                game.Data.StringListObj(outputid).AddRowWithData(modelId.ToString, "2", effectArray, Desc, curweight.ToString)
            Next
        End If
        ' The merged values go to both the category list and the fixed-design list. Only the
        ' category list is rewritten at the end.
        savedparentlist.AddWeight(previousParent)
        For i As Integer = 0 To savedparentlist.Counter
            game.Data.StringListObj(SE_Data_Categoriesstringid).SetData2(0, modelId, 1, savedparentlist.Id(i), 2, savedparentlist.Weight(i), True)
            game.Data.StringListObj(FixedDesignSEPstringid).SetData2(0, modelId, 1, savedparentlist.Id(i), 2, savedparentlist.Weight(i), True)
        Next
        ' One weights row per capability: model id, capability id, cost, variable id and amount.
        For i As Integer = 0 To parentChoice.Counter
            game.Data.StringListObj(SE_Data_Weightsstringid).AddRowWithData(modelId.ToString, parentChoice.Id(i).ToString, parentChoice.Weight(i).ToString, parentChoice.Data1(i).ToString, parentChoice.Data2(i).ToString)
        Next

        ' The newly added unit type is taken as the last index. Its Id is kept, the whole object
        ' is replaced by a clone of the base type, and the Id is then put back, so the new entry
        ' has the base type's data under its own id.
        game.Data.AddSFType(isTemporary)
        Dim nr As Integer = game.Data.SFTypeCounter
        Dim replacetypeid As Integer = Val(game.Data.StringListObj(GlobalConstraintHullstringid).GetData(0, typeid, 2))
        Dim replacerein As Integer = Val(game.Data.StringListObj(GlobalConstraintHullstringid).GetData(0, typeid, 9))
        Dim replacerein2 As Integer = Val(game.Data.StringListObj(GlobalConstraintHullstringid).GetData(0, typeid, 11))
        Dim cloneSFtypeNr As Integer = game.HandyFunctionsObj.GetSFTypeByID(replacetypeid)
        Dim tempidx As Integer = game.Data.SFTypeObj(nr).Id
        game.Data.SFTypeObj(nr) = game.Data.SFTypeObj(cloneSFtypeNr).Clone
        ' Columns 9 and 11 of the hull row replace the cloned reinforcement types. Only a negative
        ' value keeps the cloned setting.
        If replacerein >= 0 Then
            game.Data.SFTypeObj(nr).ReinforcementType = replacerein
        End If
        If replacerein2 >= 0 Then
            game.Data.SFTypeObj(nr).ReinforcementType2 = replacerein2
        End If
        game.Data.SFTypeObj(nr).Id = tempidx
        ' Marks which of variables 0 to 99 the stats helper already set to a positive value. Pass
        ' 1 below adds to these instead of overwriting them.
        Dim isVarSet(100) As Boolean
        ' Called while the category rows for modelId still hold the merged totals written above.
        ' It returns the description text used later.
        Dim newDescription As String = Helper_SetSFTypeStatsFromModelStats(nr, modelId, regimeNR, specialGRAdjustCode)
        For i As Integer = 0 To 99
            If game.Data.SFTypeObj(nr).SFTypeVar(i) > 0 Then
                isVarSet(i) = True
            End If
        Next
        ' Pass 1 evaluates each matching row's amount. A variable that is not set yet takes that
        ' amount, and one that is already set gets it added, so several rows for one variable add
        ' up. Pass 2 always overwrites.
        For iPass As Integer = 1 To 2
            For i As Integer = 0 To game.Data.StringListObj(SE_Data_Choices2stringid).Length
                logicstring = game.Data.StringListObj(SE_Data_Choices2stringid).Data(i, 0)
                If InStr(logicstring, "[" & typeid.ToString & "]") > 0 Or InStr(logicstring, checkstring) > 0 Then
                    varid = Val(game.Data.StringListObj(SE_Data_Choices2stringid).Data(i, 1))
                    AmountString = game.Data.StringListObj(SE_Data_Choices2stringid).Data(i, 2)
                    effectArray = game.Data.StringListObj(SE_Data_Choices2stringid).Data(i, 3)
                    If iPass = 1 Then
                        curValue = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, AmountString, 0, Nothing)
                    End If
                    If iPass = 2 Then
                        ' In pass 2 the variable's current value is exposed as VALUE, and a row's
                        ' effect expression (two or more characters) sets the new value. A shorter
                        ' effect text writes the current value back unchanged apart from the clamp
                        ' to 0.
                        curValue = game.Data.SFTypeObj(nr).SFTypeVar(varid)
                        If effectArray.Length > 1 Then
                            game.Data.StringListObj(SFTypeListstringid).SetData(0, "VALUE", 1, curValue, True)
                            curValue = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, effectArray, 0, Nothing)
                        End If
                    End If
                    ' Negative results are stored as 0, so a row can lower a variable to 0 but
                    ' never below it.
                    If curValue < 0 Then
                        curValue = 0
                    End If
                    ' Variable ids outside 0 to 99 are ignored rather than written.
                    If varid >= 0 And varid < 100 Then
                        If isVarSet(varid) = False Or iPass = 2 Then
                            game.Data.SFTypeObj(nr).SFTypeVar(varid) = curValue
                            isVarSet(varid) = True
                        Else
                            game.Data.SFTypeObj(nr).SFTypeVar(varid) += curValue
                        End If
                    End If
                End If
            Next
        Next
        ' Every variable except 71 is floored at 0. Variable 71 is the only one that can keep a
        ' negative value, which the stats helper may have set.
        For i As Integer = 0 To 99
            If i <> 71 Then
                game.Data.SFTypeObj(nr).SFTypeVar(i) = Math.Max(0, game.Data.SFTypeObj(nr).SFTypeVar(i)) 'minimum 0
            End If
        Next
        ' Variable 81 keeps the model id on the unit type.
        game.Data.SFTypeObj(nr).SFTypeVar(81) = modelId
        game.Data.SFTypeObj(nr).DontShowInList = False
        ' Runs the specific event check on the new type only after all its variables are final.
        game.EventRelatedObj.DoCheckSpecificEvent(0, 0, nr, 0, 0, 0, 0, 0, 0, False)
        ' The regime's base id selects the row giving its tech level (for icon rows) and last
        ' season (for name rows).
        Dim baseRegimeId As Integer = Val(game.Data.StringListObj(regimeStringID).GetData(0, regimeId, 2))
        Dim RegimeTechLevel As Integer = Val(game.Data.StringListObj(AICOSAdvwstringid).GetData(0, baseRegimeId, 2))
        Dim RegimeRaceID As Integer = Val(game.Data.StringListObj(AICOSAdvwstringid).GetData(0, baseRegimeId, 1))
        Dim RegimeLastSeason As Integer = Val(game.Data.StringListObj(AICOSAdvwstringid).GetData(0, baseRegimeId, 5))
        ' By default the name is column 1 of the hull row for the type.
        Dim Usescheme As String = game.Data.StringListObj(GlobalConstraintHullstringid).GetData(0, typeid, 1)
        ' Later versions take the base model's stored name plus the text GetRomanNumerical returns
        ' for varr, separated by a space. Name candidates are not consulted for them.
        If varr > 1 Then
            Usescheme = game.Data.StringListObj(ModelDataNewstringid).GetData(0, IBSID, 3)
            Usescheme = Usescheme + " " + game.HandyFunctionsObj.GetRomanNumerical(varr)
        Else
            ' Collects candidate names from the stats list for this type, with a random rank for
            ' each. Pass 1 runs only when pass 0 found nothing.
            Dim choicesPossible As New SimpleList
            For iPass As Integer = 0 To 1
                If iPass = 0 Or choicesPossible.Counter = -1 Then
                    For i As Integer = 0 To game.Data.StringListObj(SE_Data_Statsstringid).Length
                        varid = Val(game.Data.StringListObj(SE_Data_Statsstringid).Data(i, 0))
                        replacenumber = Val(game.Data.StringListObj(SE_Data_Statsstringid).Data(i, 3))
                        ' Pass 0 accepts rows with no season requirement (below 1) or one equal to
                        ' the regime's last season. The fallback pass accepts only rows whose
                        ' requirement is exactly 1.
                        If varid = typeid And (iPass = 0 And (replacenumber < 1 Or replacenumber = RegimeLastSeason) Or iPass = 1 And replacenumber = 1) Then 'Check ReqSeason
                            conditionstring = game.Data.StringListObj(SE_Data_Statsstringid).Data(i, 1)
                            logicValue = False
                            If conditionstring.Length < 1 Then
                                logicValue = True
                            Else
                                curValue = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, conditionstring, 0, Nothing)
                                If curValue = 1 Then
                                    logicValue = True
                                End If
                            End If
                            If logicValue = True Then
                                Description = game.Data.StringListObj(SE_Data_Statsstringid).Data(i, 2)
                                ' Looks up a model row with this type, this regime and this name.
                                ' In pass 0 a name already recorded for a model (value 1 or more)
                                ' is skipped, while the fallback pass allows it.
                                curValue = Val(game.Data.StringListObj(ModelDataNewstringid).GetData3(1, typeid, 2, regimeId, 3, Description, 0))
                                If curValue < 1 Or iPass = 1 Then
                                    curweight = 0
                                    ' Counts existing unit types whose name occurs inside the
                                    ' candidate name, compared without case.
                                    For y As Integer = 0 To game.Data.SFTypeCounter
                                        If InStr(LCase(Description), game.Data.SFTypeObj(y).Name.ToLower) > 0 Then
                                            curweight += 1
                                        End If
                                    Next
                                    ' A name matching no existing type gets a rank of 101 to 999,
                                    ' and one that matches gets 0 to 99. Because the ranges never
                                    ' overlap, every unmatched name outranks every matched one,
                                    ' and the random draw only orders names within a group.
                                    If curweight = 0 Then
                                        choicesPossible.Add(i, DrawMod.RandyNumber.Next(101, 1000), 0, 0, 0, 0, 0, True, False)
                                    Else
                                        choicesPossible.Add(i, DrawMod.RandyNumber.Next(0, 100), 0, 0, 0, 0, 0, True, False)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
                If choicesPossible.Counter > -1 Then
                    Exit For
                End If
            Next
            ' The entry first after ReverseSort supplies the name. Id holds the stats row index.
            If choicesPossible.Counter > -1 Then
                choicesPossible.ReverseSort()
                Usescheme = game.Data.StringListObj(SE_Data_Statsstringid).Data(choicesPossible.Id(0), 2)
            End If
            ' Falls back to the hull row's name when no candidate passed or the chosen name is
            ' empty.
            If Usescheme = "" Or choicesPossible.Counter = -1 Then
                Usescheme = game.Data.StringListObj(GlobalConstraintHullstringid).GetData(0, typeid, 1)
            End If
        End If
        game.Data.SFTypeObj(nr).Name = Usescheme
        Usescheme = ""
        Dim checksfstring As String = ""
        Dim checksfIconOnly As Boolean() = New Boolean(99) {}
        ' Builds extra description lines from condition rows. Usescheme is reused here to gather
        ' the texts, each prefixed with a space.
        For i As Integer = 0 To game.Data.StringListObj(ChoiceApplyConAffectStatstringid).Length
            logicstring = game.Data.StringListObj(ChoiceApplyConAffectStatstringid).Data(i, 0)
            varid = Val(game.Data.StringListObj(ChoiceApplyConAffectStatstringid).Data(i, 2))
            ' Column 2 is a variable id used as a key. Once one row for a variable passes its
            ' condition, later rows for the same variable are skipped.
            If (InStr(logicstring, "[" & typeid.ToString & "]") > 0 Or InStr(logicstring, checkstring) > 0) And checksfIconOnly(varid) = False Then
                conditionstring = game.Data.StringListObj(ChoiceApplyConAffectStatstringid).Data(i, 1)
                logicValue = False
                If conditionstring.Length < 1 Then
                    logicValue = True
                Else
                    curValue = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, conditionstring, 0, Nothing)
                    If curValue = 1 Then
                        logicValue = True
                    End If
                End If
                If logicValue = True Then
                    effectArray = game.Data.StringListObj(ChoiceApplyConAffectStatstringid).Data(i, 3)
                    logicValue = True
                    ' Each "[expr]" is replaced by the expression's evaluated value, one at a
                    ' time. For example, in "Armor [x] mm" the "[" is at position 7 counting from
                    ' 1, the "]" at 8 counting from 0, and the substring "x" is evaluated; if it
                    ' gives 42, the text becomes "Armor 42 mm". The loop stops when no "]" follows
                    ' a "[".
                    While InStr(effectArray, "[") > 0 And logicValue = True
                        curValue = InStr(effectArray, "[")
                        replacenumber = effectArray.IndexOf("]", curValue + 1)
                        If curValue > 0 And replacenumber > curValue Then
                            AmountString = effectArray.Substring(curValue, replacenumber - curValue)
                            curValue2 = CheckLogicStringStart(game.Data.StringListObj(hullnamingstringid).ID, game.Data.StringListObj(SFTypeListstringid).ID, AmountString, 0, Nothing)
                            checksfstring = Left(effectArray, curValue - 1)
                            checksfstring += curValue2.ToString
                            checksfstring += Mid(effectArray, replacenumber + 2)
                            effectArray = checksfstring
                        Else
                            logicValue = False
                        End If
                    End While
                    Usescheme = Usescheme + " " + effectArray
                    checksfIconOnly(varid) = True
                End If
            End If
        Next
        ' The description becomes the helper's text, and any extra lines go after a line break.
        game.Data.SFTypeObj(nr).Description = newDescription
        If Usescheme.Length > 0 Then
            game.Data.SFTypeObj(nr).Description += vbCrLf + Usescheme
        End If
        ' A positive icon value in column 16 of the hull row goes into variable 89, and the sprite
        ' file search below is skipped.
        Dim iconVarValue As Integer = Val(game.Data.StringListObj(GlobalConstraintHullstringid).GetData(0, typeid, 16))
        If iconVarValue > 0 Then
            game.Data.SFTypeObj(nr).SFTypeVar(89) = iconVarValue
        Else
            Dim Filelocation As String = ""
            Dim SFfilename As String = ""
            ' Rows for this type qualify when their tech level matches the regime's or is 0 or
            ' below. The last qualifying row wins, because each match overwrites the two file
            ' names.
            For i As Integer = 0 To game.Data.StringListObj(CriticalCombatModelstringid).Length
                varid = Val(game.Data.StringListObj(CriticalCombatModelstringid).Data(i, 0))
                If varid = typeid Then
                    replacenumber = Val(game.Data.StringListObj(CriticalCombatModelstringid).Data(i, 1))
                    If replacenumber = RegimeTechLevel Or replacenumber <= 0 Then
                        curValue = Val(game.Data.StringListObj(CriticalCombatModelstringid).Data(i, 2))
                        curweight = Val(game.Data.StringListObj(CriticalCombatModelstringid).Data(i, 3))
                        ' A row with a positive column 2 also requires its column 3 to equal the
                        ' first or second choice id. Otherwise it applies to any choice.
                        If curValue <= 0 Or (curValue > 0 And curweight > 0 And choice1id = curweight) Or (curValue > 0 And curweight > 0 And choice2id = curweight) Then
                            Filelocation = game.Data.StringListObj(CriticalCombatModelstringid).Data(i, 4)
                            SFfilename = game.Data.StringListObj(CriticalCombatModelstringid).Data(i, 5)
                        End If
                    End If
                End If
            Next
            ' Both names must be present. For each sprite, an already loaded one (id above 0) is
            ' replaced directly, and an unloaded one only gets its file name set, which
            ' LoadSprites then picks up.
            If Filelocation.Length > 0 And SFfilename.Length > 0 Then
                If game.Data.SFTypeObj(nr).SidewaysSpriteID > 0 Then
                    game.Data.SFTypeObj(nr).ReplaceSidewaysSprite(Filelocation)
                Else
                    game.Data.SFTypeObj(nr).SidewaysFileName = Filelocation
                End If
                If game.Data.SFTypeObj(nr).SymbolSpriteID > 0 Then
                    game.Data.SFTypeObj(nr).ReplaceSymbolSprite(SFfilename)
                Else
                    game.Data.SFTypeObj(nr).SymbolFileName = SFfilename
                End If
                If game.Data.SFTypeObj(nr).SymbolSprite2ID > 0 Then
                    game.Data.SFTypeObj(nr).ReplaceSymbolSprite2(SFfilename)
                Else
                    game.Data.SFTypeObj(nr).SymbolFileName2 = SFfilename
                End If
                If game.Data.SFTypeObj(nr).SymbolColBigSpriteID > 0 Then
                    game.Data.SFTypeObj(nr).ReplaceColBigSymbolSprite(SFfilename)
                Else
                    game.Data.SFTypeObj(nr).SymbolColBigFileName = SFfilename
                End If
            End If
        End If

        game.Data.SFTypeObj(nr).LoadSprites()
        ' Stores the final name, the version number (at least 1), the new unit type's id, the base
        ' id and the round (floored at 0) in the model's row. A later version of this model can
        ' then find it as its predecessor.
        game.Data.StringListObj(ModelDataNewstringid).SetData(0, modelId, 3, game.Data.SFTypeObj(nr).Name, False)
        If varr < 1 Then
            varr = 1
        End If
        game.Data.StringListObj(ModelDataNewstringid).SetData(0, modelId, 4, varr, False)
        game.Data.StringListObj(ModelDataNewstringid).SetData(0, modelId, 5, game.Data.SFTypeObj(nr).Id, False)
        game.Data.StringListObj(ModelDataNewstringid).SetData(0, modelId, 6, IBSID, False)
        game.Data.StringListObj(ModelDataNewstringid).SetData(0, modelId, 10, Math.Max(0, game.Data.Round), False)
        ' Every merged id is zeroed first and then the parentlist ids are rewritten with their own
        ' weights. Entries added only by the resource merge therefore end at 0 in the category
        ' list, while the fixed-design list keeps the merged totals.
        For i As Integer = 0 To savedparentlist.Counter
            game.Data.StringListObj(SE_Data_Categoriesstringid).SetData2(0, modelId, 1, savedparentlist.Id(i).ToString, 2, 0, False)
        Next
        For i As Integer = 0 To parentlist.Counter
            game.Data.StringListObj(SE_Data_Categoriesstringid).SetData2(0, modelId, 1, parentlist.Id(i).ToString, 2, parentlist.Weight(i), False)
        Next
        ' Clears the shared averaging flag so it does not carry over into later evaluations.
        game.EditObj.se1_DthAverage = False
    End Sub

End Class
