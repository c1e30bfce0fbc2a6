' Applies a player's choice of objective for a regime and builds the cost and stat lists for a
' model design, plus the text that shows them. The objective handler reads the choice from UDS
' keys, stores it, scales the objective's requirement by the regime's progress, retires the
' pending vidcom and answers through a character. Helper_ModelChoiceCost fills a temp-variable
' list that the stored formulas read, sums size and length first, then evaluates each matching
' base-stat formula into a SimpleList keyed by stat id. Helper_SetStringsForModelChoice turns two
' such lists into three display strings.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Handles the answer to the objective decision for the story given by storyId, on behalf of
    ''' the regime whose turn it is. A CHOICE of 0 keeps the current objective, and only the reply
    ''' text changes; any other CHOICE is the row id of the new objective and also rewrites its
    ''' hidden-progress data. In every case the confirmation round is stamped, the vidcom row for
    ''' this story and instance is removed, and the character answers.
    ''' </summary>
    Public Sub ExecHardcodedDecision_SetOobObjective(ByVal storyId As Integer)
        Dim txt1 As String
        Dim uds_storyId As Integer
        Dim uds_choice As Integer
        Dim varname As String = "SE_Data"
        Dim uds_instanceId As Integer
        Dim charId As Integer
        Dim costReduction As Boolean
        Dim newOobDescription As String
        Dim i As Integer
        Dim regimeId As Integer
        Dim varname2 As String = "SE_IO"
        Dim __id As Integer = CheckStringlistID(varname2, 158, 0, 0)
        ' The acting regime is the one whose turn it is; every regime-keyed read and write below
        ' uses this id.
        regimeId = Me.game.Data.RegimeObj(Me.game.Data.Turn).id
        Dim roundStart As Integer
        ' Each list handle is found by its stringlist id within the SE_Data (or SE_Present) group
        ' and then turned into an index into StringListObj.
        Dim varHardStorylines As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varname, 191, 0, 0))
        Dim varCharacters As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varname, 196, 0, 0))
        Dim varOobDescription As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varname, 204, 0, 0))
        varHardStorylines = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varname, 191, 0, 0))
        varCharacters = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varname, 196, 0, 0))
        Dim varEvents As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varname, 123, 0, 0))
        Dim varStorylines As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varname, 148, 0, 0))
        Dim varInstances As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varname, 144, 0, 0))
        Dim varStorylineOptions As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varname, 184, 0, 0))
        Dim varDecisionOptions As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varname, 188, 0, 0))
        Dim varVidcom As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))
        Dim varDecisionOptionCosts As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varname, 185, 0, 0))
        Dim varDecisionOptionCosts2 As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varname, 189, 0, 0))
        Dim varConfirmationPoints As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varname, 186, 0, 0))
        Dim varDecisionProgression2 As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varname, 190, 0, 0))
        Dim varOobObjectives As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varname, 236, 0, 0))
        Dim varHiddenProgress As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varname, 238, 0, 0))
        ' CHOICE and INSTANCE1ID come from the UDS keys of the decision being answered; Val turns
        ' a missing or non-numeric key into 0.
        uds_choice = Val(Me.CheckUDSKey("CHOICE", "", 0, 0))
        uds_instanceId = Val(Me.CheckUDSKey("INSTANCE1ID", "", 0, 0))
        roundStart = uds_instanceId
        Dim msg As String
        Dim decisionChoices As New SimpleList
        ' The character with role 8 is the fallback speaker, and the role-5 character tied to this
        ' instance is preferred when one exists.
        Dim npcId As Integer = Me.Helper_GetCharacterId(regimeId, 8, 0, 0, -1)
        charId = Me.Helper_GetCharacterId(regimeId, 5, uds_instanceId, 0, -1)
        costReduction = False
        ' Choice 0 is the "keep going" answer, so it skips storing the choice and rescaling the
        ' objective.
        If uds_choice = 0 Then costReduction = True
        Dim oobObjective As String
        'store the choice
        If costReduction = False Then
            ' Records the chosen option against this decision instance so that the choice is kept
            ' after the event.
            Me.game.Data.StringListObj(varDecisionOptionCosts).SetData2(0, uds_instanceId, 1, 6, 4, uds_choice, False)
            ' Column 11 of the objective row holds its base requirement.
            Dim oobObjectiveRequirement As Integer = Val(Me.game.Data.StringListObj(varOobObjectives).GetData(0, uds_choice, 11))
            ' The tier comes from a count of the regime's rows in the hidden-progress list, taken
            ' ten at a time.
            Dim oobTier As Integer = Me.game.Data.StringListObj(varHiddenProgress).GetData2Count(1, regimeId, 4, 1)
            ' Dividing gives a Double, and assigning it to an Integer rounds to even, so a count
            ' of 25 gives 2 and a count of 15 also gives 2.
            oobTier = oobTier / 10
            ' Fewer than about five matching rows would round to 0, so the floor keeps the
            ' multiplier at least sqrt(1) = 1.
            If oobTier < 1 Then oobTier = 1
            ' The requirement grows with the square root of the tier and is rounded back into an
            ' Integer; for example, a requirement of 100 at tier 4 becomes 200, and at tier 2 it
            ' becomes 141.
            oobObjectiveRequirement = oobObjectiveRequirement * Math.Sqrt(oobTier)
            ' Progress on the chosen objective for this regime starts again at 0, and the scaled
            ' requirement is written next to it as the target.
            Me.game.Data.StringListObj(varHiddenProgress).SetData2(0, uds_choice, 1, regimeId, 5, 0, True)
            Me.game.Data.StringListObj(varHiddenProgress).SetData2(0, uds_choice, 1, regimeId, 6, oobObjectiveRequirement, True)
        End If
        ' Column 1 of the objective row is the name used in the reply; when the choice is 0 this
        ' reads the row with id 0.
        oobObjective = Me.game.Data.StringListObj(varOobObjectives).GetData(0, uds_choice, 1)
        ' Stamps the current round on this instance under "confirmOob", whichever answer was
        ' given.
        Me.game.Data.StringListObj(varConfirmationPoints).SetData2(0, uds_instanceId, 1, "confirmOob", 2, Me.game.Data.Round, True)
        ' Falls back to the role-8 character when no character is tied to this instance, so the
        ' lookups below always use some id.
        If charId < 1 Then charId = npcId
        Dim npcForename As String
        Dim npcTitle As String
        Dim npcSurname As String
        Dim npcjob As String
        npcForename = Me.game.Data.StringListObj(varCharacters).GetData(0, charId, 2)
        npcTitle = Me.game.Data.StringListObj(varCharacters).GetData(0, charId, 3)
        npcSurname = Me.game.Data.StringListObj(varCharacters).GetData(0, charId, 4)
        npcjob = Me.Helper_GetCharacterJobTitle(charId, False, False)
        newOobDescription = npcTitle & " " & npcSurname
        ' Finds the vidcom row whose column 11 is this story and whose column 12 is this instance,
        ' and removes it so that the same prompt is not offered again.
        i = Me.game.Data.StringListObj(varVidcom).FindRow2(11, storyId, 12, uds_instanceId)
        Me.game.Data.StringListObj(varVidcom).RemoveRow(i)
        If costReduction = False Then
            ' The objective's name from column 1 is inserted into the reply so that the player
            ' sees which one was set.
            msg = "Acknowledged sir.  We are operationalising " & oobObjective & "."
        Else
            msg = "Yes sir. Keeping on it."
        End If
        ' The voice line plays first, then the vidcom is set up for the speaker before its text
        ' and buttons are filled, because the text and button helpers run after the setup.
        Me.Helper_PlayWav_Acknowledged(charId, False)
        Me.Helper_Vidcom_Setup(charId, False)
        Me.Helper_Vidcom_Text(msg, False)
        ' Passing Nothing for the buttons leaves the reply with no further options.
        Me.helper_vidcom_buttons(Nothing, False)
    End Sub
    ''' <summary>
    ''' Builds the stat and resource list for one model type and up to seven design choices. Each
    ''' choiceNvar is a choice category and choiceNvalue is the option picked in it, and a category
    ''' of 0 or less turns that choice off. When calcTotals is True the model's base rows are added
    ''' as well. Entries are added with AddWeight under their stat id, so callers read the result by
    ''' id (for example 5 for weight, or 402 to 407 for resources).
    ''' </summary>
    Public Function Helper_ModelChoiceCost(ByVal regId As Integer, ByVal modelTypeId As Integer, ByVal choice1var As Integer, ByVal choice1value As Integer, ByVal choice2var As Integer, ByVal choice2value As Integer, ByVal choice3var As Integer, ByVal choice3value As Integer, ByVal calcTotals As Boolean, Optional ByVal choice4var As Integer = -1, Optional ByVal choice4value As Integer = -1, Optional ByVal choice5var As Integer = -1, Optional ByVal choice5value As Integer = -1, Optional ByVal choice6var As Integer = -1, Optional ByVal choice6value As Integer = -1, Optional ByVal choice7var As Integer = -1, Optional ByVal choice7value As Integer = -1) As SimpleList
        Dim i As Integer
        Dim value As Integer
        Dim cost As Integer
        Dim cost2 As Integer
        Dim doNormalCalc As Boolean
        Dim formula As String
        Dim sflid As Integer
        Dim includeNormalCalc As Boolean
        Dim typeId As Integer
        Dim choice2matchvar As Integer
        Dim choice3matchvar As Integer
        Dim choice4matchvar As Integer
        Dim choice5matchvar As Integer
        Dim choice6matchvar As Integer
        Dim choice7matchvar As Integer
        Dim varname2 As String = "SE_Data"
        Dim varBaseStats As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varname2, 231, 0, 0))
        Dim varBaseStatsMods As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varname2, 232, 0, 0))
        Dim varTempVarsX As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varname2, 169, 0, 0))
        Dim varFormulas As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varname2, 168, 0, 0))
        Dim varSFTypeXModelType As Integer = Me.game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(varname2, 225, 0, 0))

        Helper_ModelChoiceCost = New SimpleList
        ' The formulas read these temp variables, so REGIMEID, ROUND and MODELTYPEID must be set
        ' before any CheckLogicStringStart call below.
        Me.game.Data.StringListObj(varTempVarsX).SetData(0, "REGIMEID", 1, regId, False)
        Me.game.Data.StringListObj(varTempVarsX).SetData(0, "ROUND", 1, Me.game.Data.Round, False)
        Me.game.Data.StringListObj(varTempVarsX).SetData(0, "MODELTYPEID", 1, modelTypeId, True)
        Dim weight As Integer = 0
        Dim lenghty As Integer = 0
        Dim modelTypeIdTag As String
        ' Base-stat rows list the model types they apply to in column 0 as bracketed ids, so model
        ' type 12 matches rows containing "[12]".
        modelTypeIdTag = "[" & modelTypeId.ToString & "]"
        ' With air enabled the flow changes: air models get all their base rows, choices 4 to 7
        ' are used, STAT.505 is replaced, and type-500 entries are folded into weight at the end.
        includeNormalCalc = Me.Helper_AirEnabled()
        value = 0
        cost = 0
        cost2 = 0
        Dim cost2matchvar As Integer = 0
        Dim cost3matchvar As Integer = 0
        Dim cost4matchvar As Integer = 0
        Dim cost5matchvar As Integer = 0
        Dim cost6matchvar As Integer = 0


        Dim isAir As Boolean = False
        Dim isNavy As Boolean = False
        Dim SFTag As String
        SFTag = "[all]"
        Dim sfTypeId As Integer
        ' The model type is mapped to a subformation type through column 2, and that type's
        ' theater (1 or 2) picks the "[navy]" or "[air]" tag; any other theater, or no mapping,
        ' keeps "[all]".
        sfTypeId = Val(Me.game.Data.StringListObj(varSFTypeXModelType).GetData(0, modelTypeId, 2))
        If sfTypeId > 0 Then
            Dim sftId As Integer
            sftId = Me.game.HandyFunctionsObj.GetSFTypeByID(sfTypeId)
            If sftId > 0 Then
                If Me.game.Data.SFTypeObj(sftId).Theater = 1 Then
                    isNavy = True
                End If
                If Me.game.Data.SFTypeObj(sftId).Theater = 2 Then
                    isAir = True
                End If
            End If
        End If
        If isAir Then
            SFTag = "[air]"
        End If
        If isNavy Then
            SFTag = "[navy]"
        End If

        ' The mods list maps each choice category in column 0 to a key in column 1. Each active
        ' choice keeps the key of the last row that matches its category, and that key is later
        ' compared against column 7 of the base stats. A category with no matching row keeps the
        ' key 0.
        For i = 0 To Me.game.Data.StringListObj(varBaseStatsMods).Length
            choice2matchvar = Val(Me.game.Data.StringListObj(varBaseStatsMods).Data(i, 0))
            value = Val(Me.game.Data.StringListObj(varBaseStatsMods).Data(i, 1))
            If choice2matchvar = choice1var And choice1var > 0 Then cost = value
            If choice2matchvar = choice2var And choice2var > 0 Then cost2 = value
            If choice2matchvar = choice3var And choice3var > 0 Then cost3matchvar = value
            If choice2matchvar = choice4var And choice4var > 0 Then cost4matchvar = value
            If choice2matchvar = choice5var And choice5var > 0 Then cost5matchvar = value
            If choice2matchvar = choice6var And choice6var > 0 Then cost6matchvar = value
            If choice2matchvar = choice7var And choice7var > 0 Then choice7matchvar = value
        Next i
        ' The first pass only totals size (type 6) and length (type 505) over every row for this
        ' model or its theater tag, ignoring negative and zero results, so that the second pass
        ' can put these totals into its formulas.
        For i = 0 To Me.game.Data.StringListObj(varBaseStats).Length
            formula = Me.game.Data.StringListObj(varBaseStats).Data(i, 0)
            If (InStr(formula, modelTypeIdTag) > 0 Or InStr(formula, SFTag) > 0) Then
                typeId = Val(Me.game.Data.StringListObj(varBaseStats).Data(i, 1))
                If typeId = 6 Then
                    formula = Me.game.Data.StringListObj(varBaseStats).Data(i, 2)
                    value = Me.CheckLogicStringStart(Me.game.Data.StringListObj(varFormulas).ID, Me.game.Data.StringListObj(varTempVarsX).ID, formula, 0, Nothing)
                    If value > 0 Then
                        weight = weight + value
                    End If
                End If
                If typeId = 505 Then
                    formula = Me.game.Data.StringListObj(varBaseStats).Data(i, 2)
                    value = Me.CheckLogicStringStart(Me.game.Data.StringListObj(varFormulas).ID, Me.game.Data.StringListObj(varTempVarsX).ID, formula, 0, Nothing)
                    If value > 0 Then
                        lenghty = lenghty + value
                    End If
                End If
            End If
        Next
        ' Both totals are kept at 1 or more; formulas may divide by them, and a model with no size
        ' rows still gets a usable value.
        If weight < 1 Then weight = 1
        If lenghty < 1 Then lenghty = 1
        ' SIZE and LENGTHY are also published as temp variables for formulas that read them by
        ' name, and MODELID is set to 0.
        Me.game.Data.StringListObj(varTempVarsX).SetData(0, "SIZE", 1, weight, True)
        Me.game.Data.StringListObj(varTempVarsX).SetData(0, "LENGTHY", 1, lenghty, True)
        Me.game.Data.StringListObj(varTempVarsX).SetData(0, "MODELID", 1, 0, True)


        ' The second pass evaluates each matching row. Column 7 is the choice key the row belongs
        ' to and column 8 is the option value; rows with both at 0 are the model's base rows.
        For i = 0 To Me.game.Data.StringListObj(varBaseStats).Length
            formula = Me.game.Data.StringListObj(varBaseStats).Data(i, 0)
            If (InStr(formula, modelTypeIdTag) > 0 Or InStr(formula, SFTag) > 0) Then
                typeId = Val(Me.game.Data.StringListObj(varBaseStats).Data(i, 1))
                sflid = Val(Me.game.Data.StringListObj(varBaseStats).Data(i, 7))
                choice2matchvar = Val(Me.game.Data.StringListObj(varBaseStats).Data(i, 8))
                ' For non-air models only the base weight rows (type 5) are added, with the token
                ' STAT.6 in the formula replaced by the summed size; for example "STAT.6*2" with a
                ' size of 30 becomes "30*2".
                If isAir = False And typeId = 5 And sflid < 1 And choice2matchvar < 1 And calcTotals = True Then
                    formula = Me.game.Data.StringListObj(varBaseStats).Data(i, 2)
                    formula = formula.Replace("STAT.6", weight.ToString)
                    value = Me.CheckLogicStringStart(Me.game.Data.StringListObj(varFormulas).ID, Me.game.Data.StringListObj(varTempVarsX).ID, formula, 0, Nothing)
                    helper_ModelChoiceCost.AddWeight(typeId, value, 0, 0, 0, 0, 0, True, False, False)
                End If
                ' For air models with air enabled, every base row is evaluated with STAT.6
                ' replaced, not just the weight rows.
                If includeNormalCalc And calcTotals = True And isAir Then
                    If sflid = 0 And choice2matchvar = 0 Then
                        formula = Me.game.Data.StringListObj(varBaseStats).Data(i, 2)
                        formula = formula.Replace("STAT.6", weight.ToString)
                        value = Me.CheckLogicStringStart(Me.game.Data.StringListObj(varFormulas).ID, Me.game.Data.StringListObj(varTempVarsX).ID, formula, 0, Nothing)
                        helper_ModelChoiceCost.AddWeight(typeId, value, 0, 0, 0, 0, 0, True, False, False)
                    ElseIf typeId = 5 And sflid < 1 And choice2matchvar < 1 And calcTotals = True Then
                        formula = Me.game.Data.StringListObj(varBaseStats).Data(i, 2)
                        formula = formula.Replace("STAT.6", weight.ToString)
                    End If
                End If
                ' A row applies to choice 1 when its column 7 equals the key found for choice 1's
                ' category and its column 8 equals the chosen option.
                If sflid = cost And choice2matchvar = choice1value And choice1var > 0 Then
                    formula = Me.game.Data.StringListObj(varBaseStats).Data(i, 2)
                    value = Me.CheckLogicStringStart(Me.game.Data.StringListObj(varFormulas).ID, Me.game.Data.StringListObj(varTempVarsX).ID, formula, 0, Nothing)
                    helper_ModelChoiceCost.AddWeight(typeId, value, 0, 0, 0, 0, 0, True, False, False)
                End If
                If sflid = cost2 And choice2matchvar = choice2value And choice2var > 0 Then
                    formula = Me.game.Data.StringListObj(varBaseStats).Data(i, 2)
                    value = Me.CheckLogicStringStart(Me.game.Data.StringListObj(varFormulas).ID, Me.game.Data.StringListObj(varTempVarsX).ID, formula, 0, Nothing)
                    helper_ModelChoiceCost.AddWeight(typeId, value, 0, 0, 0, 0, 0, True, False, False)
                End If
                ' Without air enabled, only choice 3 is used beyond the first two, and its
                ' formulas may refer to the weight gathered so far.
                If Not includeNormalCalc Then
                    If sflid = cost3matchvar And choice2matchvar = choice3value And choice3var > 0 Then
                        formula = Me.game.Data.StringListObj(varBaseStats).Data(i, 2)
                        ' STAT.5 is replaced with the current type-5 entry of the result, so this
                        ' only takes effect when a weight row came earlier in the loop; otherwise
                        ' the token is left for CheckLogicStringStart.
                        If InStr(formula.ToLower, "stat.5") > 0 Then
                            If helper_ModelChoiceCost.FindNr(5, -1, -1, -1, -1, -1) > -1 Then
                                formula = formula.Replace("STAT.5", helper_ModelChoiceCost.Weight(helper_ModelChoiceCost.FindNr(5, -1, -1, -1, -1, -1)).ToString)
                                formula = formula.Replace("stat.5", helper_ModelChoiceCost.Weight(helper_ModelChoiceCost.FindNr(5, -1, -1, -1, -1, -1)).ToString)
                            End If
                        End If
                        value = Me.CheckLogicStringStart(Me.game.Data.StringListObj(varFormulas).ID, Me.game.Data.StringListObj(varTempVarsX).ID, formula, 0, Nothing)
                        helper_ModelChoiceCost.AddWeight(typeId, value, 0, 0, 0, 0, 0, True, False, False)
                    End If
                Else
                    If sflid = cost3matchvar And choice2matchvar = choice3value And choice3var > 0 Then
                        formula = Me.game.Data.StringListObj(varBaseStats).Data(i, 2)
                        '"STAT.505", lenghty
                        formula = formula.Replace("STAT.505", lenghty.ToString)
                        formula = formula.Replace("STAT.6", weight.ToString)
                        value = Me.CheckLogicStringStart(Me.game.Data.StringListObj(varFormulas).ID, Me.game.Data.StringListObj(varTempVarsX).ID, formula, 0, Nothing)
                        helper_ModelChoiceCost.AddWeight(typeId, value, 0, 0, 0, 0, 0, True, False, False)
                    End If
                    If sflid = cost4matchvar And choice2matchvar = choice4value And choice4var > 0 Then
                        formula = Me.game.Data.StringListObj(varBaseStats).Data(i, 2)
                        value = Me.CheckLogicStringStart(Me.game.Data.StringListObj(varFormulas).ID, Me.game.Data.StringListObj(varTempVarsX).ID, formula, 0, Nothing)
                        helper_ModelChoiceCost.AddWeight(typeId, value, 0, 0, 0, 0, 0, True, False, False)
                    End If
                    If sflid = cost5matchvar And choice2matchvar = choice5value And choice5var > 0 Then
                        formula = Me.game.Data.StringListObj(varBaseStats).Data(i, 2)
                        value = Me.CheckLogicStringStart(Me.game.Data.StringListObj(varFormulas).ID, Me.game.Data.StringListObj(varTempVarsX).ID, formula, 0, Nothing)
                        helper_ModelChoiceCost.AddWeight(typeId, value, 0, 0, 0, 0, 0, True, False, False)
                    End If
                    If sflid = cost6matchvar And choice2matchvar = choice6value And choice6var > 0 Then
                        formula = Me.game.Data.StringListObj(varBaseStats).Data(i, 2)
                        value = Me.CheckLogicStringStart(Me.game.Data.StringListObj(varFormulas).ID, Me.game.Data.StringListObj(varTempVarsX).ID, formula, 0, Nothing)
                        helper_ModelChoiceCost.AddWeight(typeId, value, 0, 0, 0, 0, 0, True, False, False)
                    End If
                    If sflid = choice7matchvar And choice2matchvar = choice7value And choice7var > 0 Then
                        formula = Me.game.Data.StringListObj(varBaseStats).Data(i, 2)
                        value = Me.CheckLogicStringStart(Me.game.Data.StringListObj(varFormulas).ID, Me.game.Data.StringListObj(varTempVarsX).ID, formula, 0, Nothing)
                        helper_ModelChoiceCost.AddWeight(typeId, value, 0, 0, 0, 0, 0, True, False, False)
                    End If
                End If
            End If
        Next
        ' With air enabled, real weight (id 500) is added into the last weight entry (id 5) and
        ' its own entry is removed; for example, 5 = 40 and 500 = 12 become 5 = 52. Nothing is
        ' merged if there is no weight entry.
        If includeNormalCalc Then
            Dim weightNr As Integer = -1
            For i = 0 To helper_ModelChoiceCost.Counter
                If helper_ModelChoiceCost.Id(i) = 5 Then weightNr = i
            Next
            If weightNr > -1 Then
                For i = 0 To helper_ModelChoiceCost.Counter
                    If helper_ModelChoiceCost.Id(i) = 500 Then
                        helper_ModelChoiceCost.Weight(weightNr) = helper_ModelChoiceCost.Weight(weightNr) + helper_ModelChoiceCost.Weight(i)
                        helper_ModelChoiceCost.RemoveNr(i)
                    End If
                Next
            End If
        End If
    End Function
    ''' <summary>
    ''' Renders two cost lists as text, where CCL holds the per-choice stats and costs and CCL2
    ''' holds the totals. The result always has three entries, in order: the stats line, the
    ''' resource-cost line, and the totals block.
    ''' </summary>
    Public Function Helper_SetStringsForModelChoice(ByVal CCL As SimpleList, ByVal CCL2 As SimpleList) As SimpleStringList
        Dim i As Integer
        Dim costExists As Boolean
        Dim costExists2 As Boolean
        Dim ids As String
        Dim ids2 As String
        Dim ids3 As String
        Helper_SetStringsForModelChoice = New SimpleStringList
        ids = ""
        ids2 = ""
        ids3 = ""

        For i = 0 To CCL.Counter
            ' Ids 402 to 407 are resource costs and go into the second string; all other ids of
            ' CCL go into the stats string.
            If CCL.Id(i) = 402 Then ids2 = ids2 & CCL.Weight(i).ToString & " Metal. "
            If CCL.Id(i) = 403 Then ids2 = ids2 + CCL.Weight(i).ToString + " IP. "
            If CCL.Id(i) = 404 Then ids2 = ids2 + CCL.Weight(i).ToString + " Machines. "
            If CCL.Id(i) = 405 Then ids2 = ids2 + CCL.Weight(i).ToString + " Hi-Tech. "
            If CCL.Id(i) = 406 Then ids2 = ids2 + CCL.Weight(i).ToString + " Radioactives. "
            If CCL.Id(i) = 407 Then ids2 = ids2 + CCL.Weight(i).ToString + " Rare Metals. "
            ' Fire power entries (2 and 525) are only shown when positive, while the other stats
            ' are shown even when 0 or negative.
            If CCL.Id(i) = 2 And CCL.Weight(i) > 0 Then ids = ids & CCL.Weight(i).ToString & " Fire Power. "
            If CCL.Id(i) = 525 And CCL.Weight(i) > 0 Then ids = ids & CCL.Weight(i).ToString & " Air Fire Power. "
            If CCL.Id(i) = 3 Then ids = ids & CCL.Weight(i).ToString & " Engine Power. "
            If CCL.Id(i) = 504 Then ids = ids & CCL.Weight(i).ToString & " Eng.Eff. "
            If CCL.Id(i) = 4 Then
                ids = ids & CCL.Weight(i).ToString & " Armour Strength. "
            End If
            If CCL.Id(i) = 5 Then
                ids = ids & CCL.Weight(i).ToString & " Weight. "
            End If
            If CCL.Id(i) = 500 Then ids = ids & CCL.Weight(i).ToString & " Real Weight. "
            If CCL.Id(i) = 501 Then ids = ids & CCL.Weight(i).ToString & " Max Weight. "
            ' Ammo, energy and rad values are kept in tenths, so a stored 125 shows as "12.5
            ' Ammo.".
            If CCL.Id(i) = 201 Then ids = ids & Math.Round(CCL.Weight(i) / 10, 2).ToString & " Ammo. "
            If CCL.Id(i) = 202 Then ids = ids & Math.Round(CCL.Weight(i) / 10, 2).ToString & " Energy. "
            If CCL.Id(i) = 203 Then ids = ids & Math.Round(CCL.Weight(i) / 10, 1).ToString & " Rad. "
            If CCL.Id(i) = 502 Then ids = ids & CCL.Weight(i).ToString & " Fuel Capacity. "
            If CCL.Id(i) = 503 Then ids = ids & CCL.Weight(i).ToString & " Cargo Capacity. "
        Next
        For i = 0 To CCL2.Counter
            ' Fuel, energy and rad from the totals list are added to the stats string, not to the
            ' totals block, again scaled from tenths.
            If CCL2.Id(i) = 101 Then ids = ids & Math.Round(CCL2.Weight(i) / 10, 2).ToString & " Fuel. "
            If CCL2.Id(i) = 102 Then ids = ids + Math.Round(CCL2.Weight(i) / 10, 2).ToString + " Energy. "
            If CCL2.Id(i) = 103 Then ids = ids + Math.Round(CCL2.Weight(i) / 10, 1).ToString + " Rad. "
            ' Total weights come first in the totals block, each on its own line.
            If CCL2.Id(i) = 5 Then
                ids3 = ids3 & CCL2.Weight(i).ToString & " Total Weight" & vbNewLine
            End If
            If CCL2.Id(i) = 500 Then ids3 = ids3 & CCL2.Weight(i).ToString & " Total Real Weight" & vbNewLine
            If CCL2.Id(i) = 501 Then ids3 = ids3 & CCL2.Weight(i).ToString & " Total Max Weight" & vbNewLine
        Next
        ' The separator is only added when at least one weight line was written.
        If Len(ids3) > 1 Then ids3 = ids3 + "---------------------------------------" & vbNewLine
        ' Total resource costs follow the weights, one per line.
        For i = 0 To CCL2.Counter
            If CCL2.Id(i) = 402 Then ids3 = ids3 & CCL2.Weight(i).ToString & " Total Metal. " & vbNewLine
            If CCL2.Id(i) = 403 Then ids3 = ids3 + CCL2.Weight(i).ToString + " Total IP. " & vbNewLine
            If CCL2.Id(i) = 404 Then ids3 = ids3 + CCL2.Weight(i).ToString + " Total Machines. " & vbNewLine
            If CCL2.Id(i) = 405 Then ids3 = ids3 + CCL2.Weight(i).ToString + " Total Hi-Tech. " & vbNewLine
            If CCL2.Id(i) = 406 Then ids3 = ids3 + CCL2.Weight(i).ToString + " Total Radioactives. " & vbNewLine
            If CCL2.Id(i) = 407 Then ids3 = ids3 + CCL2.Weight(i).ToString + " Total Rare Metals. " & vbNewLine
        Next
        ' A non-empty block gets a header and a rule above it; when there are no totals the whole
        ' third string becomes "No total costs.".
        If Len(ids3) > 1 Then ids3 = "TOTAL COSTS/WEIGHT" & vbNewLine & "---------------------------------------" & vbNewLine & ids3 Else ids3 = "No total costs."
        If IsNothing(ids) Then ids = ""
        If IsNothing(ids2) Then ids2 = ""
        If IsNothing(ids3) Then ids3 = ""
        ' The three strings are added in a fixed order, each with weight 1, so callers can read
        ' them by position.
        Helper_SetStringsForModelChoice.Add(ids, 1, 0, 0, 0, 0, 0, False, False)
        Helper_SetStringsForModelChoice.Add(ids2, 1, 0, 0, 0, 0, 0, False, False)
        Helper_SetStringsForModelChoice.Add(ids3, 1, 0, 0, 0, 0, 0, False, False)
    End Function
End Class
