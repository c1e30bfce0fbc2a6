' Applies the outcome of a chosen story-decision option, made by the player or automatically when
' isHidden is set. The choice, story, targets and an optional fixed PP cost are read from UDS
' input keys. The method charges the option's costs, runs its result logic against the flag list,
' and applies weighted relation changes to the characters involved. Snapshots taken before any
' change (a clone of the regime profiles, the presenting character's relation, morality,
' regime-relation and zone-data rows) are compared afterwards to build the result text. That text
' is shown in the vidcom, or filed as a decision-made report when hidden, and may also be added to
' the action log. The method then resets RESULT, clears the UDS input and unlinks characters that
' no longer fit the turn regime's units.
Partial Public Class EventRelatedClass
    ''' <summary>
    ''' The storyId argument does not drive the work, since it is overwritten from the STORYID key.
    ''' With CHOICE at 0 or missing, only the metric and outcome-type setup runs, followed by the
    ''' closing resets and the unit check at the end.
    ''' </summary>
    Public Sub ExecHardcodedDecision_BasicStory(ByVal storyId As Integer, Optional ByVal isHidden As Boolean = False)
        Dim libName As String = "SE_Data"
        Dim ReplyType As DecisionType
        Dim rowId, rowValue, relValue, iValue As Integer
        Dim loopRow, loopFlag, iLoop As Integer
        Dim tempValue, tempValue2, difference As Integer
        Dim cContent, cText, cText2, cTitle As String
        Dim iStringValue As String
        Dim swap1, swap2 As String
        Dim relationBefore As Integer = 0
        Dim IOCounter As Integer = Me.CheckStringlistID("SE_IO", 158, 0, 0)
        ' Id of the regime whose turn it is. Every profile, relation, cost and log lookup below is
        ' keyed on this value.
        Dim oldRegimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        ' Each msg handle is an index into game.Data.StringListObj. It is found by turning a
        ' library name and list number into a list id with CheckStringlistID, then into an index
        ' with GetStringListByID. The column numbers used below refer to these lists.
        Dim msgAction As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 497, 0, 0))
        Dim msgGroups As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 200, 0, 0))
        Dim msgProfiles As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 202, 0, 0))
        Dim msgRegimeRelation As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 275, 0, 0))
        Dim msgResults As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 264, 0, 0))
        Dim msgCharacters As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 196, 0, 0))
        Dim msgProfileLog As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 257, 0, 0))
        Dim msgRegimeProfiles As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 210, 0, 0))
        Dim msgTraits As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 204, 0, 0))
        Dim msgStories As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 191, 0, 0))
        msgCharacters = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 196, 0, 0))
        Dim msgZones As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 123, 0, 0))
        Dim msgDepartmentRelation As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 148, 0, 0))
        Dim msgCouncilRelation As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 144, 0, 0))
        Dim msgCouncilSeats As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 184, 0, 0))
        Dim msgCouncils As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 188, 0, 0))
        Dim msgPresentResults As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID("SE_Present", 79, 0, 0))
        oldRegimeId = game.Data.RegimeObj(game.Data.Turn).id
        Dim msgReportFilters As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 300, 0, 0))
        msgStories = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 191, 0, 0))
        Dim msgDecisions As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 260, 0, 0))
        Dim msgDecisionOptions As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 261, 0, 0))
        Dim msgDecisionCosts As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 262, 0, 0))
        Dim msgDecisionProfiles As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 263, 0, 0))
        Dim msgDecisionEvents As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 265, 0, 0))
        Dim msgDecisionFlags As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 266, 0, 0))
        msgRegimeProfiles = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 210, 0, 0))
        Dim msgZoneData As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 160, 0, 0))
        ' flaggy is the flag list: column 0 holds a key and column 1 its value. It supplies the
        ' <key> placeholder values put into every text, and its ID is passed to the logic
        ' evaluators.
        Dim flaggy As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 169, 0, 0))
        Dim msgLogic As Integer = game.HandyFunctionsObj.GetStringListByID(Me.CheckStringlistID(libName, 168, 0, 0))

        Dim zoneIdBefore As Integer = CInt(Val(game.Data.StringListObj(flaggy).GetData(0, "ZONEID", 1)))
        ' For visible calls only, a cached copy of the flag list, when one is set, replaces the
        ' live one, so all placeholders and logic below see the cached values. Hidden calls keep
        ' the live list.
        If IsNothing(Me.cacheFlaggy) = False And isHidden = False Then
            game.Data.StringListObj(flaggy) = Me.cacheFlaggy
        End If

        Dim zoneid As Integer = CInt(Val(game.Data.StringListObj(flaggy).GetData(0, "ZONEID", 1)))

        ' Cleared so that any text collected in localTempText during this call can be added to the
        ' result text further down.
        localTempText = ""
        Dim DecisionCharacterId As Integer = Me.Helper_GetCharacterId(oldRegimeId, 8, 0, 0, -1)
        ' INSTANCEID is the decision's target, read as a regime, zone, council seat, trade or
        ' character depending on the outcome type. INSTANCE2ID is an optional second target used
        ' for zone-data comparisons. Val turns non-numeric key text into 0.
        Dim instanceId As Integer = CInt(Val(CheckUDSKey("INSTANCEID", "", 0, 0)))
        Dim instance2Id As Integer = CInt(Val(CheckUDSKey("INSTANCE2ID", "", 0, 0)))
        Dim ImpChanges As New SimpleList
        cContent = game.Data.StringListObj(msgCharacters).GetData(0, DecisionCharacterId, 2)
        cText = game.Data.StringListObj(msgCharacters).GetData(0, DecisionCharacterId, 3)
        cText2 = game.Data.StringListObj(msgCharacters).GetData(0, DecisionCharacterId, 4)
        cTitle = Me.Helper_GetCharacterJobTitle(DecisionCharacterId, False, False)
        Dim Cfulltitle As String = cText + " " + cText2
        ' CHOICE is the row id of the chosen option. It selects rows in the option, cost, result,
        ' profile and report-filter lists, and 0 means no option was chosen.
        Dim iChoice As Integer = CInt(Val(CheckUDSKey("CHOICE", "", 0, 0)))
        ' COMPU0REL is compared with iChoice in the relation loop when HardCodedFound is set.
        Dim CompuDecisionTargetCharacterId As Integer = CInt(Val(CheckUDSKey("COMPU0REL", "", 0, 0)))
        ' CHARID is the character who presents the decision. Their column 20 value is stored
        ' before anything changes, so the reconciliation after the relation loop can measure how
        ' far it moved. With no CHARID the baseline stays 0.
        Dim CharCharId As Integer = CInt(Val(CheckUDSKey("CHARID", "", 0, 0)))
        Dim CharCharRelationShip As Integer = 0
        If CharCharId > 0 Then
            CharCharRelationShip = CInt(Val(game.Data.StringListObj(msgCharacters).GetData(0, CharCharId, 20)))
        End If

        ' Morality is stored only when politics is enabled, matching the politics-gated morality
        ' report further down that diffs against it.
        Dim morality As Integer = 0
        If game.EventRelatedObj.Helper_PolticsEnabled() = True Then
            morality = CInt(Val(game.Data.StringListObj(msgRegimeProfiles).GetData2(0, oldRegimeId, 1, "morality", 2)))
        End If
        ' From here the story comes from the UDS input, not from the caller's argument.
        storyId = CInt(Val(CheckUDSKey("STORYID", "", 0, 0)))

        ' HardCodePPCost stays -1 unless the input carries a PPCOST key for this choice, e.g.
        ' PPCOST2 when iChoice is 2. HardCodedFound is set when republicaObj returns a character
        ' id for the regime; it changes relation handling and report wording later.
        Dim HardCodePPCost As Integer = -1
        Dim HardCodedFound As Boolean = False
        If Helper_PolticsEnabled() = True Then
            If "KEY_NOT_FOUND" <> CheckUDSKey("PPCOST" + iChoice.ToString, "", 0, 0) Then
                HardCodePPCost = CInt(Val(CheckUDSKey("PPCOST" + iChoice.ToString, "", 0, 0)))
            End If
            If republicaObj.Helper_GetCharacterIdForCompu(oldRegimeId) > 0 Then
                HardCodedFound = True
            End If
        End If

        ' Column 2 of the story row is the metric text. It runs through ExecMetric together with
        ' the option's column 3 text when the metric has at least two characters and the option
        ' text at least one. The third argument is "1" for hidden calls and "0" for visible ones.
        Dim foundMetric As String = game.Data.StringListObj(msgStories).GetData(0, storyId, 2)
        Dim iSubMetric As String = ""
        If iChoice > 0 Then
            iSubMetric = game.Data.StringListObj(msgDecisionOptions).GetData(0, iChoice, 3)
        End If
        If foundMetric.Length > 1 And iSubMetric.Length > 0 Then
            If isHidden = True Then
                ExecMetric(foundMetric, iSubMetric, "1", "", "")
            Else
                ExecMetric(foundMetric, iSubMetric, "0", "", "")
            End If
        End If
        ' Column 3 of the story row is the outcome type, which decides how INSTANCEID is read. 0
        ' and 2 give a national reply, 3 a zone reply, 1 a council or department reply, 5 a unit
        ' reply, 7 stores the trade id and 4 treats it as a character. Other values leave
        ' ReplyType at its default.
        Dim OutcomeType As Integer = CInt(Val(game.Data.StringListObj(msgStories).GetData(0, storyId, 3)))
        ' From here cText, cText2 and cTitle hold the presenting character's name parts and job
        ' title. They are reused as scratch strings further down.
        cContent = game.Data.StringListObj(msgCharacters).GetData(0, CharCharId, 2)
        cText = game.Data.StringListObj(msgCharacters).GetData(0, CharCharId, 3)
        cText2 = game.Data.StringListObj(msgCharacters).GetData(0, CharCharId, 4)
        cTitle = Me.Helper_GetCharacterJobTitle(CharCharId, False, False)
        Dim DecisionPlayerString As String = cText + " " + cText2
        Dim leaderFirstName As String = cText
        Dim leaderLastName As String = cText2
        Dim leaderJobTitle As String = cTitle
        If OutcomeType = 0 Then
            ReplyType = DecisionType.National
        End If
        If OutcomeType = 2 Then
            ReplyType = DecisionType.National
        End If
        If OutcomeType = 3 Then
            ReplyType = DecisionType.Zone
        End If
        ' For council seats, column 1 of the seat row gives the council id. Column 2 of that
        ' council selects Council for 1 and Department for 2; any other value leaves ReplyType
        ' unchanged.
        If OutcomeType = 1 Then 'Council
            tempValue = CInt(Val(game.Data.StringListObj(msgCouncilSeats).GetData(0, instanceId, 1)))
            tempValue2 = CInt(Val(game.Data.StringListObj(msgCouncils).GetData(0, tempValue, 2)))
            If tempValue2 = 1 Then ReplyType = DecisionType.Council
            If tempValue2 = 2 Then ReplyType = DecisionType.Department
        End If
        If OutcomeType = 7 Then
            game.Data.StringListObj(flaggy).SetData(0, "TRADEID", 1, instanceId.ToString, True)
        End If
        ' For a character outcome, INSTANCEID falls back to CHARID when below 1, and CHARID is
        ' then set to it, so both name the same character. If that character's column 26 equals
        ' the current regime id, the method returns at once. No cost, logic, text, log or closing
        ' reset runs, though ExecMetric has already been called.
        If OutcomeType = 4 Then
            If instanceId < 1 Then instanceId = CharCharId
            CharCharId = instanceId
            tempValue2 = CInt(Val(game.Data.StringListObj(msgCharacters).GetData(0, CharCharId, 26)))
            If tempValue2 = game.Data.RegimeObj(game.Data.Turn).id Then
                Exit Sub
            End If
        End If
        ' Zone outcomes write the target zone into the flag list's ZONEID, so <ZONEID>
        ' placeholders and the logic below refer to it.
        If OutcomeType = 3 Then
            game.Data.StringListObj(flaggy).SetData(0, "ZONEID", 1, instanceId, True)
        End If
        If OutcomeType = 5 Then
            ReplyType = DecisionType.Unit
        End If
        ' CommandSubject and CharsFoundSubject will hold before-values of zone-data and
        ' regime-relation rows. ProfileBeforeList is a clone of the whole regime profile list,
        ' taken before any cost or logic, for the profile diff near the end.
        Dim CommandSubject As New SimpleStringList
        Dim CharsFoundSubject As New SimpleStringList
        Dim ProfileBeforeList As StringListClass = game.Data.StringListObj(msgRegimeProfiles).Clone()
        ' The metric label is looked up, then every <key> from the flag list is replaced by its
        ' value. With a flag row ZONEID/12, a label containing <ZONEID> reads 12. The same
        ' substitution loop recurs for every text below.
        foundMetric = Me.Helper_Lookup(foundMetric)
        Dim resultCount As Integer = 0
        For loopFlag = resultCount To game.Data.StringListObj(flaggy).Length
            swap1 = game.Data.StringListObj(flaggy).Data(loopFlag, 0)
            swap2 = game.Data.StringListObj(flaggy).Data(loopFlag, 1)
            If InStr(foundMetric, "<" + swap1 + ">") > 0 Then
                foundMetric = foundMetric.Replace("<" + swap1 + ">", swap2)
            End If
        Next

        ' Costs, result logic, relation changes, reporting and logging all happen only when an
        ' option was chosen.
        If iChoice > 0 Then
            If OutcomeType = 2 Then
                ' For national outcomes, relationBefore is the "relation" value found with the
                ' current regime in column 0 and the target in column 1. The loop then stores
                ' every row with the target in column 0 and the current regime in column 1, keyed
                ' by the column 2 name, for the per-key comparison after the logic.
                relationBefore = CInt(Val(game.Data.StringListObj(msgRegimeRelation).GetData3(0, oldRegimeId, 1, instanceId, 2, "relation", 3)))
                For loopRow = 0 To game.Data.StringListObj(msgRegimeRelation).Length
                    rowId = CInt(Val(game.Data.StringListObj(msgRegimeRelation).Data(loopRow, 0)))
                    rowValue = CInt(Val(game.Data.StringListObj(msgRegimeRelation).Data(loopRow, 1)))
                    iStringValue = game.Data.StringListObj(msgRegimeRelation).Data(loopRow, 2)
                    iValue = CInt(Val(game.Data.StringListObj(msgRegimeRelation).Data(loopRow, 3)))
                    If rowId = instanceId And rowValue = oldRegimeId Then
                        CharsFoundSubject.Add(iStringValue, iValue, 0, 0, 0, 0, 0, True, False)
                    End If
                Next
                ' When a second instance is given, that zone's data rows are stored the same way:
                ' column 0 id, column 1 key, column 2 value.
                If instance2Id > 0 Then
                    For loopRow = 0 To game.Data.StringListObj(msgZoneData).Length
                        rowId = CInt(Val(game.Data.StringListObj(msgZoneData).Data(loopRow, 0)))
                        iStringValue = game.Data.StringListObj(msgZoneData).Data(loopRow, 1)
                        relValue = CInt(Val(game.Data.StringListObj(msgZoneData).Data(loopRow, 2)))
                        If rowId = instance2Id Then
                            CommandSubject.Add(iStringValue, relValue, 0, 0, 0, 0, 0, True, False)
                        End If
                    Next
                End If
            End If

            ' The pending present-results row matching this story, instance and second instance in
            ' columns 11, 12 and 13 is removed.
            tempValue = game.Data.StringListObj(msgPresentResults).FindRow3(11, storyId, 12, instanceId, 13, instance2Id)
            game.Data.StringListObj(msgPresentResults).RemoveRow(tempValue)
            Dim ResultChanged As Boolean = False
            ' Each cost row of the chosen option gives an active flag (column 1), a target (column
            ' 2, PP or a regime-profile key) and an amount (column 3). The amount is used as a
            ' plain integer only if its text matches Val's result. For example "5" stays 5, while
            ' "05" or an expression is evaluated by CheckLogicStringStart against the flag list.
            For loopRow = 0 To game.Data.StringListObj(msgDecisionCosts).Length
                rowId = CInt(Val(game.Data.StringListObj(msgDecisionCosts).Data(loopRow, 0)))
                If rowId = iChoice Then
                    rowValue = CInt(Val(game.Data.StringListObj(msgDecisionCosts).Data(loopRow, 1)))
                    cContent = game.Data.StringListObj(msgDecisionCosts).Data(loopRow, 2)
                    Dim changedText As String = game.Data.StringListObj(msgDecisionCosts).Data(loopRow, 3)
                    iValue = CInt(Val(changedText))
                    If iValue.ToString <> changedText Then
                        iValue = Me.CheckLogicStringStart(game.Data.StringListObj(msgLogic).ID, game.Data.StringListObj(flaggy).ID, changedText, 0, Nothing)
                    End If

                    ' Only rows with flag 1 apply, and PP rows are skipped when a fixed PP cost
                    ' exists. A PP row lowers ResPts and sets ResultChanged. Any other non-empty
                    ' target lowers that profile key for the current regime, e.g. 20 with amount 5
                    ' becomes 15.
                    If rowValue = 1 And (HardCodePPCost = -1 Or cContent <> "PP") Then
                        If cContent = "PP" Then
                            ResultChanged = True
                            game.Data.RegimeObj(game.Data.Turn).ResPts -= iValue
                        ElseIf cContent.Length > 0 Then
                            tempValue = CInt(Val(game.Data.StringListObj(msgRegimeProfiles).GetData2(0, oldRegimeId, 1, cContent, 2)))
                            tempValue = tempValue - iValue
                            game.Data.StringListObj(msgRegimeProfiles).SetData2(0, oldRegimeId, 1, cContent, 2, tempValue, True)
                        End If
                    End If
                End If
            Next
            ' A visible decision with no PP cost row and no fixed cost still costs 1 ResPts. A
            ' fixed cost of 0 or more is charged instead, hidden or not; PPCOST1 = 3 deducts
            ' exactly 3.
            If ResultChanged = False And isHidden = False And HardCodePPCost = -1 Then
                game.Data.RegimeObj(game.Data.Turn).ResPts -= 1
            End If
            If HardCodePPCost > -1 Then
                game.Data.RegimeObj(game.Data.Turn).ResPts -= HardCodePPCost
            End If
            ' The temporary skill-roll text group is marked in use while results apply; only the
            ' hidden path below clears it again.
            game.EditObj.se1_skillRollTempTextGroupInUse = True
            Dim VidComTextFinal As String = ""
            cText = ""
            ' bestPriority and lastProfileLogic decide which result rows of the choice are
            ' applied. logicChanges collects every list cell the executed logic reports as
            ' changed; it later drives the zone-trait and relation reporting.
            Dim bestPriority As Integer = -1
            Dim lastProfileLogic As String = ""
            Dim logicChanges As New SimpleStringList
            Dim logicPassed As Boolean
            For loopRow = 0 To game.Data.StringListObj(msgResults).Length
                rowId = CInt(Val(game.Data.StringListObj(msgResults).Data(loopRow, 0)))
                If rowId = iChoice Then
                    rowValue = CInt(Val(game.Data.StringListObj(msgResults).Data(loopRow, 1)))
                    ' A row qualifies when no row has passed yet, when its priority (column 1)
                    ' beats the last passing one, or when its priority is below 1. It also
                    ' qualifies when the current result text equals the one before it. With
                    ' passing priorities 1, 3, 2, the first two apply, and the third applies only
                    ' if the first two texts match.
                    If bestPriority = -1 Or bestPriority < rowValue Or rowValue < 1 Or cText = lastProfileLogic Then
                        cContent = game.Data.StringListObj(msgResults).Data(loopRow, 2)
                        logicPassed = True
                        ' A condition in column 2 longer than one character must evaluate to 1 or
                        ' more against the flag list. Shorter conditions always pass.
                        If cContent.Length > 1 Then
                            tempValue = Me.CheckLogicStringStart(game.Data.StringListObj(msgLogic).ID, game.Data.StringListObj(flaggy).ID, cContent, 0, Nothing)
                            If tempValue < 1 Then
                                logicPassed = False
                            End If
                        End If
                        If logicPassed = True Then
                            bestPriority = rowValue
                            lastProfileLogic = cText
                            cText = game.Data.StringListObj(msgResults).Data(loopRow, 3)
                            ' The column 3 logic is lower-cased first, so the <topregkey> test and
                            ' replacement work on lower-case text.
                            cText = cText.ToLower()
                            ' For national outcomes, <topregkey> becomes the first key of the
                            ' target regime's profile list after ReverseSort. If the target regime
                            ' is not found or its list is empty, the fixed key "fist" is used.
                            If InStr(cText, "<topregkey>") > 0 And OutcomeType = 2 Then
                                Dim topValue As Integer = 0
                                Dim topId As String = ""
                                Dim regimId As Integer = game.HandyFunctionsObj.GetRegimeByID(instanceId)
                                If regimId > -1 Then
                                    Dim iWorkList As SimpleStringList = Me.Helper_Regime_Profile(regimId)
                                    iWorkList.ReverseSort()
                                    If iWorkList.Counter > -1 Then
                                        Dim foundToken As String = iWorkList.Id(0)
                                        topId = foundToken
                                        topValue = CInt(Val(game.Data.StringListObj(msgRegimeProfiles).GetData2(0, oldRegimeId, 1, foundToken, 2)))
                                    Else
                                        Dim foundToken As String = "fist"
                                        topId = foundToken
                                        topValue = CInt(Val(game.Data.StringListObj(msgRegimeProfiles).GetData2(0, oldRegimeId, 1, foundToken, 2)))
                                    End If
                                Else
                                    Dim foundToken As String = "fist"
                                    topId = foundToken
                                    topValue = CInt(Val(game.Data.StringListObj(msgRegimeProfiles).GetData2(0, oldRegimeId, 1, foundToken, 2)))
                                End If
                                ' The marker is replaced only when the chosen key has more than
                                ' one character.
                                If topId.Length > 1 Then
                                    cText = cText.Replace("<topregkey>", topId)
                                End If
                            End If
                            ' Logic of two or more characters is executed against the flag list,
                            ' and the cells it changed are appended to logicChanges. Column 4
                            ' holds the text shown for the row; passing rows' texts are joined
                            ' line by line.
                            If cText.Length > 1 Then
                                logicChanges.AddList(Me.ExecSetLogicWithReturnList(game.Data.StringListObj(msgLogic).ID, game.Data.StringListObj(flaggy).ID, cText, Nothing), False)
                            End If
                            cText2 = game.Data.StringListObj(msgResults).Data(loopRow, 4)
                            If cText2.Length > 1 Then
                                If VidComTextFinal.Length > 0 Then VidComTextFinal += vbCrLf
                                VidComTextFinal += cText2
                            End If
                        End If
                    End If
                End If
            Next

            ' The marker is removed together with a line break on either side first, then on its
            ' own, so no empty line is left. For example "Done" & vbCrLf & "<LOCALTEMPTEXT>"
            ' becomes "Done".
            VidComTextFinal = VidComTextFinal.Replace(vbCrLf & "<LOCALTEMPTEXT>", "")
            VidComTextFinal = VidComTextFinal.Replace("<LOCALTEMPTEXT>" & vbCrLf, "")
            VidComTextFinal = VidComTextFinal.Replace("<LOCALTEMPTEXT>", "")

            ' For zone outcomes the changes go to the zone log. They are then scanned for cells in
            ' the zone-data list, where Data1 is the row index. A changed row named freefolk whose
            ' column 0 is the target zone hands that zone to Helper_ZoneKeyToFreeFolk once.
            If logicChanges.Counter > -1 And OutcomeType = 3 Then
                Me.Helper_ZoneLog_RawData(logicChanges, "", foundMetric)

                Dim freeFolkFound As Boolean = False
                Dim zoneTraitListId As Integer = Me.CheckStringlistID("SE_Data", 160, 0, 0)
                For iLoop = 0 To logicChanges.Counter
                    If CInt(Val(logicChanges.Id(iLoop))) = zoneTraitListId Then
                        Dim zoneTraitName As String = LCase(game.Data.StringListObj(msgZoneData).Data(logicChanges.Data1(iLoop), 1))
                        Dim iUser As Integer = CInt(Val(game.Data.StringListObj(msgZoneData).Data(logicChanges.Data1(iLoop), 0)))
                        If zoneTraitName = "freefolk" And iUser = instanceId Then
                            freeFolkFound = True
                        End If
                    End If
                Next
                If freeFolkFound = True Then
                    Me.Helper_ZoneKeyToFreeFolk(instanceId)
                End If
            End If
            ' Non-empty narrative text is wrapped in single quotes before any bullet lines are
            ' added.
            If VidComTextFinal.Length > 0 Then
                VidComTextFinal = "'" & VidComTextFinal & "'"
            End If
            ' Report-filter rows of the choice with column 1 set to 1 have their column 3 text
            ' filled from the flag list. That text is filed as a foreign-affairs detailed report
            ' for the current regime and target.
            For iLoop = 0 To game.Data.StringListObj(msgReportFilters).Length
                If CInt(Val(game.Data.StringListObj(msgReportFilters).Data(iLoop, 0))) = iChoice Then
                    tempValue = CInt(Val(game.Data.StringListObj(msgReportFilters).Data(iLoop, 1)))
                    tempValue2 = CInt(Val(game.Data.StringListObj(msgReportFilters).Data(iLoop, 2)))
                    Dim filtertext As String = game.Data.StringListObj(msgReportFilters).Data(iLoop, 3)

                    If tempValue = 1 Then
                        'apply the filter
                        For loopFlag = 0 To game.Data.StringListObj(flaggy).Length
                            Dim filterSwap1 As String = game.Data.StringListObj(flaggy).Data(loopFlag, 0)
                            Dim filterSwap2 As String = game.Data.StringListObj(flaggy).Data(loopFlag, 1)
                            If InStr(filtertext, "<" + filterSwap1 + ">") > 0 Then
                                filtertext = filtertext.Replace("<" + filterSwap1 + ">", filterSwap2)
                            End If
                        Next
                        If tempValue2 = 30 Then
                            Me.Helper_AddDetailedReport(DetailType.ForeignAffairs, oldRegimeId, filtertext, instanceId)
                        Else
                            Me.Helper_AddDetailedReport(DetailType.ForeignAffairs, oldRegimeId, filtertext, instanceId)
                        End If
                    End If
                End If
            Next
            ' Text collected in localTempText is appended after a blank line. A blank line always
            ' separates the narrative from the bullet lines that follow.
            If Me.localTempText.Length > 0 Then
                VidComTextFinal += vbCrLf
                VidComTextFinal += vbCrLf
                VidComTextFinal += localTempText
            End If
            VidComTextFinal += vbCrLf
            VidComTextFinal += vbCrLf
            ' listGroup1 lists the characters involved for this reply type and target, with a
            ' group id in Data1. profileWeights pairs each profile key (column 1) of the option's
            ' profile rows with its weight (column 3). With the metric, they feed
            ' Helper_GetRawRelationalChangeOfDecision, which returns a weight per character.
            Dim listGroup1 As SimpleList = Me.Helper_GetInvolvedChars(ReplyType, instanceId, True)
            Dim profileWeights As New SimpleStringList
            For iLoop = 0 To game.Data.StringListObj(msgDecisionProfiles).Length
                If CInt(Val(game.Data.StringListObj(msgDecisionProfiles).Data(iLoop, 0))) = iChoice Then
                    Dim showMetric As String = game.Data.StringListObj(msgDecisionProfiles).Data(iLoop, 1)
                    ' A <topregkey> profile row on a national outcome resolves the same way as in
                    ' the result logic: the target regime's first profile key after ReverseSort,
                    ' else "fist".
                    If Trim(showMetric.ToLower) = "<topregkey>" And OutcomeType = 2 Then
                        Dim profileTopValue As Integer = 0
                        Dim profileRegimId As Integer = game.HandyFunctionsObj.GetRegimeByID(instanceId)
                        If profileRegimId > -1 Then
                            Dim profileList As SimpleStringList = Me.Helper_Regime_Profile(profileRegimId)
                            profileList.ReverseSort()
                            If profileList.Counter > -1 Then
                                Dim profileToken As String = profileList.Id(0)
                                showMetric = profileToken
                                profileTopValue = CInt(Val(game.Data.StringListObj(msgRegimeProfiles).GetData2(0, oldRegimeId, 1, profileToken, 2)))
                            Else
                                Dim profileToken As String = "fist"
                                showMetric = profileToken
                                profileTopValue = CInt(Val(game.Data.StringListObj(msgRegimeProfiles).GetData2(0, oldRegimeId, 1, profileToken, 2)))
                            End If
                        Else
                            Dim profileToken As String = "fist"
                            showMetric = profileToken
                            profileTopValue = CInt(Val(game.Data.StringListObj(msgRegimeProfiles).GetData2(0, oldRegimeId, 1, profileToken, 2)))
                        End If
                    End If
                    profileWeights.Add(showMetric, CInt(Val(game.Data.StringListObj(msgDecisionProfiles).Data(iLoop, 3))), 0, 0, 0, 0, 0, True, False)
                End If
            Next
            Dim relationChanges As SimpleList = Me.Helper_GetRawRelationalChangeOfDecision(listGroup1, profileWeights, foundMetric)
            Dim changeCount As Integer = 0
            Dim directChange As Integer = 0
            Dim charRelation, oldCharRelation, charDifference As Integer
            ' Only characters with a non-zero weight are processed. changeCount counts them even
            ' when their weight is zeroed below.
            For loopRow = 0 To relationChanges.Counter
                If relationChanges.Weight(loopRow) <> 0 Then
                    changeCount += 1
                    rowId = relationChanges.Id(loopRow)
                    cContent = game.Data.StringListObj(msgCharacters).GetData(0, rowId, 2)
                    cText = game.Data.StringListObj(msgCharacters).GetData(0, rowId, 3)
                    cText2 = game.Data.StringListObj(msgCharacters).GetData(0, rowId, 4)
                    ' The character's entry in listGroup1 gives its group id. Below 1, the
                    ' character's own column 20 value changes. Otherwise the group's column 5
                    ' standing changes, and the leader's own relation is scaled alongside.
                    Dim involvedIndex As Integer = listGroup1.FindNr(rowId, -1, -1, -1, -1, -1)
                    Dim groupId As Integer = listGroup1.Data1(involvedIndex)
                    ' With HardCodedFound set, a character whose column 8 is 21 gets weight 0 when
                    ' COMPU0REL equals the choice. The weight-0 path scales by 100/100, so the
                    ' value is stored unchanged with a difference of 0 and no bullet.
                    If HardCodedFound = True Then
                        Dim charStatus As Integer = CInt(Val(game.Data.StringListObj(msgCharacters).GetData(0, rowId, 8)))
                        If charStatus = 21 AndAlso CompuDecisionTargetCharacterId = iChoice Then
                            relationChanges.Weight(loopRow) = 0
                        End If
                    End If
                    If groupId < 1 Then
                        cTitle = Me.Helper_GetCharacterJobTitle(rowId, False, False)
                        tempValue = CInt(Val(game.Data.StringListObj(msgCharacters).GetData(0, rowId, 20)))
                        charRelation = 0
                    Else
                        cTitle = game.Data.StringListObj(msgGroups).GetData(0, groupId, 4) + " leader"
                        tempValue = CInt(Val(game.Data.StringListObj(msgGroups).GetData(0, groupId, 5)))
                        charRelation = CInt(Val(game.Data.StringListObj(msgCharacters).GetData(0, rowId, 20)))
                    End If
                    tempValue2 = tempValue
                    ' Positive weights add Helper_GetInversePercentage of the current value,
                    ' capped at 100. Negative weights scale down: 60 with weight -25 becomes
                    ' Floor(60 * 75 / 100) = 45, a difference of -15. A weight of -150 gives -30,
                    ' which is clamped to 0.
                    If relationChanges.Weight(loopRow) > 0 Then
                        tempValue += Me.Helper_GetInversePercentage(tempValue, relationChanges.Weight(loopRow), 100)
                        If tempValue > 100 Then tempValue = 100
                    Else
                        tempValue = CInt(Math.Floor(tempValue * (100 + relationChanges.Weight(loopRow)) / 100))
                        If 0 > tempValue Then tempValue = 0
                    End If
                    If tempValue > 100 Then tempValue = 100
                    difference = tempValue - tempValue2
                    oldCharRelation = charRelation
                    ' The leader's own relation follows the same formula and weight from its
                    ' current column 20 value. For characters without a group, charRelation stays
                    ' 0, so charDifference is 0.
                    If groupId > 0 Then
                        If relationChanges.Weight(loopRow) > 0 Then
                            charRelation += Me.Helper_GetInversePercentage(charRelation, relationChanges.Weight(loopRow), 100)
                            If charRelation > 100 Then charRelation = 100
                        Else
                            charRelation = CInt(Math.Floor(charRelation * (100 + relationChanges.Weight(loopRow)) / 100))
                            If 0 > charRelation Then charRelation = 0
                        End If
                        If charRelation > 100 Then charRelation = 100
                    End If
                    charDifference = charRelation - oldCharRelation
                    ' An individual character gets the new value stored, a signed relation-log
                    ' entry when it moved, and a bullet with name, job title and change.
                    ' directChange records the presenting character's change for the
                    ' reconciliation after the loop.
                    If groupId < 1 Then
                        game.Data.StringListObj(msgCharacters).SetData(0, rowId, 20, tempValue, False)
                        If difference < 0 Then
                            Me.Helper_LeaderRelationLog(rowId, "" + difference.ToString + " due to decision on '" + foundMetric + "'")
                        End If
                        If difference > 0 Then
                            Me.Helper_LeaderRelationLog(rowId, "+" + difference.ToString + " due to decision on '" + foundMetric + "'")
                        End If
                        If CharCharId = rowId Then
                            directChange = difference
                        End If
                        If relationChanges.Weight(loopRow) > 0 And difference > 0 Then
                            VidComTextFinal = VidComTextFinal + Chr(149) + cText + " " + cText2 + " (" + cTitle + ") +" + difference.ToString + " pts." + vbCrLf
                        ElseIf difference <> 0 Then
                            VidComTextFinal = VidComTextFinal + Chr(149) + cText + " " + cText2 + " (" + cTitle + ") " + difference.ToString + " pts." + vbCrLf
                        End If
                    Else
                        ' In the group case the standing and the leader's relation are both
                        ' stored. The log entry and directChange use the leader's change, while
                        ' the bullet shows the group's change beside the group name.
                        game.Data.StringListObj(msgGroups).SetData(0, groupId, 5, tempValue, False)
                        game.Data.StringListObj(msgCharacters).SetData(0, rowId, 20, charRelation, False)
                        If charDifference < 0 Then
                            Me.Helper_LeaderRelationLog(rowId, "" + charDifference.ToString + " due to decision on '" + foundMetric + "'")
                        End If
                        If charDifference > 0 Then
                            Me.Helper_LeaderRelationLog(rowId, "+" + charDifference.ToString + " due to decision on '" + foundMetric + "'")
                        End If
                        If CharCharId = rowId Then
                            directChange = charDifference
                        End If
                        If relationChanges.Weight(loopRow) > 0 And difference > 0 Then
                            VidComTextFinal = VidComTextFinal + Chr(149) + cText + " " + cText2 + " and " + cTitle + " +" + difference.ToString + " pts." + vbCrLf
                        ElseIf difference <> 0 Then
                            VidComTextFinal = VidComTextFinal + Chr(149) + cText + " " + cText2 + " and " + cTitle + " " + difference.ToString + " pts." + vbCrLf
                        End If
                    End If
                End If
            Next
            ' Result logic may also have moved the presenting character's relation. If they were
            ' not in the weighted list, the full change since the stored value is logged and
            ' shown; e.g. 50 before and 57 now reports +7.
            If CharCharId > 0 And relationChanges.FindNr(CharCharId, -1, -1, -1, -1, -1) = -1 Then
                rowId = CharCharId
                charRelation = CInt(Val(game.Data.StringListObj(msgCharacters).GetData(0, rowId, 20)))
                difference = charRelation - CharCharRelationShip
                If difference < 0 Then
                    Me.Helper_LeaderRelationLog(rowId, "" + difference.ToString + " due to decision on '" + foundMetric + "'")
                End If
                If difference > 0 Then
                    Me.Helper_LeaderRelationLog(rowId, "+" + difference.ToString + " due to decision on '" + foundMetric + "'")
                End If
                cContent = game.Data.StringListObj(msgCharacters).GetData(0, rowId, 2)
                cText = game.Data.StringListObj(msgCharacters).GetData(0, rowId, 3)
                cText2 = game.Data.StringListObj(msgCharacters).GetData(0, rowId, 4)
                cTitle = Me.Helper_GetCharacterJobTitle(rowId, False, False)
                If difference > 0 Then
                    VidComTextFinal = VidComTextFinal + Chr(149) + cText + " " + cText2 + " (" + cTitle + ") +" + difference.ToString + " pts." + vbCrLf
                ElseIf difference <> 0 Then
                    VidComTextFinal = VidComTextFinal + Chr(149) + cText + " " + cText2 + " (" + cTitle + ") " + difference.ToString + " pts." + vbCrLf
                End If
            ElseIf CharCharId > 0 And directChange <> 0 Then
                rowId = CharCharId
                charRelation = CInt(Val(game.Data.StringListObj(msgCharacters).GetData(0, rowId, 20)))
                difference = charRelation - CharCharRelationShip
                difference -= directChange
                If difference <> 0 Then
                    If difference < 0 Then
                        Me.Helper_LeaderRelationLog(rowId, "" + difference.ToString + " due to decision on '" + foundMetric + "'")
                    End If
                    If difference > 0 Then
                        Me.Helper_LeaderRelationLog(rowId, "+" + difference.ToString + " due to decision on '" + foundMetric + "'")
                    End If
                    cContent = game.Data.StringListObj(msgCharacters).GetData(0, rowId, 2)
                    cText = game.Data.StringListObj(msgCharacters).GetData(0, rowId, 3)
                    cText2 = game.Data.StringListObj(msgCharacters).GetData(0, rowId, 4)
                    cTitle = Me.Helper_GetCharacterJobTitle(rowId, False, False)
                    If difference > 0 Then
                        VidComTextFinal = VidComTextFinal + Chr(149) + cText + " " + cText2 + " (" + cTitle + ") +" + difference.ToString + " pts." + vbCrLf
                    ElseIf difference <> 0 Then
                        VidComTextFinal = VidComTextFinal + Chr(149) + cText + " " + cText2 + " (" + cTitle + ") " + difference.ToString + " pts." + vbCrLf
                    End If
                End If
            End If
            ' With politics enabled, logic-made changes to other characters' column 20 in the
            ' character list are reported too. Characters in the weighted list, and CHARID, are
            ' skipped. loggedLeaders gives each leader at most one log entry and bullet.
            If Helper_PolticsEnabled() = True Then
                Dim loggedLeaders As New SimpleList
                If logicChanges.Counter > -1 Then
                    Dim relationListId As Integer = Me.CheckStringlistID("SE_Data", 196, 0, 0)
                    For iLoop = 0 To logicChanges.Counter
                        If CInt(Val(logicChanges.Id(iLoop))) = relationListId And logicChanges.Data2(iLoop) = 20 Then
                            Dim relCharRow As Integer = logicChanges.Data1(iLoop)
                            Dim relCharId As Integer = -1
                            If relCharRow > -1 Then relCharId = CInt(Val(game.Data.StringListObj(msgCharacters).Data(relCharRow, 0)))
                            If Not IsNothing(relationChanges) AndAlso relationChanges.FindNr(relCharId, -1, -1, -1, -1, -1) <> -1 Then
                                relCharRow = -1
                            End If
                            If CharCharId <> relCharId And relCharRow > -1 Then
                                Dim lowestValue As Integer = 999
                                Dim highestValue As Integer = -1
                                ' All entries for the same list cell are merged: the smallest
                                ' Data4 minus the largest Data3 is the reported difference.
                                ' Entries with Data3 40 and Data4 35 give -5. The 999 and -1 start
                                ' values mark that no matching entry was found.
                                For loopFlag = 0 To logicChanges.Counter
                                    If logicChanges.Id(iLoop) = logicChanges.Id(loopFlag) And logicChanges.Data1(iLoop) = logicChanges.Data1(loopFlag) And logicChanges.Data2(loopFlag) = 20 Then
                                        If logicChanges.Data4(loopFlag) < lowestValue Then
                                            lowestValue = logicChanges.Data4(loopFlag)
                                        End If
                                        If logicChanges.Data3(loopFlag) > highestValue Then
                                            highestValue = logicChanges.Data3(loopFlag)
                                        End If
                                    End If
                                Next
                                If lowestValue < 999 And highestValue >= 0 Then
                                    difference = lowestValue - highestValue
                                    If difference <> 0 Then
                                        ' relCharRow now holds the character id from column 0 of
                                        ' that row; ids of 0 or less are not reported.
                                        relCharRow = CInt(Val(game.Data.StringListObj(msgCharacters).Data(relCharRow, 0)))
                                        If relCharRow > 0 Then
                                            If difference < 0 And loggedLeaders.FindNr(relCharRow, -1, -1, -1, -1, -1) = -1 Then
                                                loggedLeaders.Add(relCharRow, 0, 0, 0, 0, 0, 0, True, False)
                                                Me.Helper_LeaderRelationLog(relCharRow, "" + difference.ToString + " due to decision on '" + foundMetric + "'")
                                                VidComTextFinal = VidComTextFinal + Chr(149) + "Relation " + GetLeaderName(relCharRow, False) + " " + difference.ToString + " pts." + vbCrLf
                                            End If
                                            If difference > 0 And loggedLeaders.FindNr(relCharRow, -1, -1, -1, -1, -1) = -1 Then
                                                loggedLeaders.Add(relCharRow, 0, 0, 0, 0, 0, 0, True, False)
                                                Me.Helper_LeaderRelationLog(relCharRow, "+" + difference.ToString + " due to decision on '" + foundMetric + "'")
                                                VidComTextFinal = VidComTextFinal + Chr(149) + "Relation " + GetLeaderName(relCharRow, False) + " +" + difference.ToString + " pts." + vbCrLf
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            ' The morality change is the value now minus the one stored at the start, so it
            ' includes both costs and result logic. For example 10 before and 7 now shows -3.
            If game.EventRelatedObj.Helper_PolticsEnabled() = True Then
                Dim moralityNow As Integer = CInt(Val(game.Data.StringListObj(msgRegimeProfiles).GetData2(0, oldRegimeId, 1, "morality", 2)))
                Dim moralityDifference As Integer = moralityNow - morality
                If moralityDifference > 0 Then
                    VidComTextFinal = VidComTextFinal + Chr(149) + "Morality went up with +" + moralityDifference.ToString + " pts." + vbCrLf
                ElseIf moralityDifference < 0 Then
                    VidComTextFinal = VidComTextFinal + Chr(149) + "Morality went down with " + moralityDifference.ToString + " pts." + vbCrLf
                End If
            End If
            ' For national outcomes with a known target regime, the relation found the same way as
            ' relationBefore is compared with it and shown with the regime's name.
            If OutcomeType = 2 AndAlso game.HandyFunctionsObj.GetRegimeByID(instanceId) > -1 Then
                Dim relationAfter As Integer = CInt(Val(game.Data.StringListObj(msgRegimeRelation).GetData3(0, oldRegimeId, 1, instanceId, 2, "relation", 3)))
                cText = game.Data.RegimeObj(game.HandyFunctionsObj.GetRegimeByID(instanceId)).Name
                difference = relationAfter - relationBefore
                If difference > 0 Then
                    VidComTextFinal = VidComTextFinal + Chr(149) + "Relation " + cText + " +" + difference.ToString + " pts." + vbCrLf
                ElseIf difference < 0 Then
                    VidComTextFinal = VidComTextFinal + Chr(149) + "Relation " + cText + " " + difference.ToString + " pts." + vbCrLf
                End If
                ' Current rows for the same target and regime pair as the snapshot are then
                ' compared with it by key, leaving out the relation key and keys containing "ai".
                ' A key missing from the snapshot is shown at its full value, so a new key at 4
                ' shows +4.
                For loopRow = 0 To game.Data.StringListObj(msgRegimeRelation).Length
                    rowId = CInt(Val(game.Data.StringListObj(msgRegimeRelation).Data(loopRow, 0)))
                    iStringValue = game.Data.StringListObj(msgRegimeRelation).Data(loopRow, 2)
                    rowValue = CInt(Val(game.Data.StringListObj(msgRegimeRelation).Data(loopRow, 1)))
                    relValue = CInt(Val(game.Data.StringListObj(msgRegimeRelation).Data(loopRow, 3)))
                    If iStringValue <> "relation" And InStr(iStringValue, "ai") <= 0 AndAlso (rowId = instanceId And rowValue = oldRegimeId) Then
                        iValue = CharsFoundSubject.FindNr(iStringValue, -1, -1, -1, -1, -1)
                        If iValue > -1 Then
                            difference = relValue - CharsFoundSubject.Weight(iValue)
                            If difference <> 0 Then
                                If difference > 0 Then
                                    VidComTextFinal = VidComTextFinal + Chr(149) + iStringValue + " +" + difference.ToString + " pts." + vbCrLf
                                ElseIf difference < 0 Then
                                    VidComTextFinal = VidComTextFinal + Chr(149) + iStringValue + " " + difference.ToString + " pts." + vbCrLf
                                End If
                            End If
                        Else
                            difference = relValue
                            If difference <> 0 Then
                                If difference > 0 Then
                                    VidComTextFinal = VidComTextFinal + Chr(149) + iStringValue + " +" + difference.ToString + " pts." + vbCrLf
                                ElseIf difference < 0 Then
                                    VidComTextFinal = VidComTextFinal + Chr(149) + iStringValue + " " + difference.ToString + " pts." + vbCrLf
                                End If
                            End If
                        End If
                    End If
                Next
                ' Zone-data rows of the second instance are compared only for keys that were in
                ' the snapshot, so new keys are not shown.
                If instance2Id > 0 Then
                    For loopRow = 0 To game.Data.StringListObj(msgZoneData).Length
                        rowId = CInt(Val(game.Data.StringListObj(msgZoneData).Data(loopRow, 0)))
                        iStringValue = game.Data.StringListObj(msgZoneData).Data(loopRow, 1)
                        relValue = CInt(Val(game.Data.StringListObj(msgZoneData).Data(loopRow, 2)))
                        iValue = CInt(Val(game.Data.StringListObj(msgZoneData).GetData2(0, rowId, 1, "pop", 2)))
                        If rowId = instance2Id Then
                            iValue = CommandSubject.FindNr(iStringValue, -1, -1, -1, -1, -1)
                            If iValue > -1 Then
                                difference = relValue - CommandSubject.Weight(iValue)
                                If difference <> 0 Then
                                    If difference > 0 Then
                                        VidComTextFinal = VidComTextFinal + Chr(149) + iStringValue + " +" + difference.ToString + " pts." + vbCrLf
                                    ElseIf difference < 0 Then
                                        VidComTextFinal = VidComTextFinal + Chr(149) + iStringValue + " " + difference.ToString + " pts." + vbCrLf
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            ' Each weighted profile is compared between the live list and the clone taken before
            ' costs. A cost of 5 and a gain of 2 on one key therefore show as -3. Each non-zero
            ' change also adds a profile-log row with regime id, key, amount and a sentence naming
            ' the metric.
            For loopRow = 0 To profileWeights.Counter
                If profileWeights.Weight(loopRow) <> 0 Then
                    Dim profileNow As Integer = CInt(Val(game.Data.StringListObj(msgRegimeProfiles).GetData2(0, oldRegimeId, 1, profileWeights.Id(loopRow), 2)))
                    Dim profileBefore As Integer = CInt(Val(ProfileBeforeList.GetData2(0, oldRegimeId, 1, profileWeights.Id(loopRow), 2)))
                    Dim profileDifference As Integer = profileNow - profileBefore
                    If profileDifference <> 0 Then
                        VidComTextFinal = VidComTextFinal + Chr(149) + "Profile: " + profileWeights.Id(loopRow) + " "
                        If profileDifference < 0 Then
                            VidComTextFinal += profileDifference.ToString
                            game.Data.StringListObj(msgProfileLog).AddRowWithData(oldRegimeId.ToString, profileWeights.Id(loopRow), profileDifference.ToString, "Lost " + profileDifference.ToString + " points due to decision relating to '" + foundMetric + "'.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        ElseIf profileDifference > 0 Then
                            VidComTextFinal = VidComTextFinal + "+" + profileDifference.ToString
                            game.Data.StringListObj(msgProfileLog).AddRowWithData(oldRegimeId.ToString, profileWeights.Id(loopRow), profileDifference.ToString, "Gained +" + profileDifference.ToString + " points due to decision relating to '" + foundMetric + "'.", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        End If
                        VidComTextFinal += " points." + vbCrLf
                    End If
                End If
            Next

            ' Placeholders in the finished text are filled from the flag list as it stands after
            ' the logic ran, then the text goes through Helper_Lookup.
            For loopRow = 0 To game.Data.StringListObj(flaggy).Length
                swap1 = game.Data.StringListObj(flaggy).Data(loopRow, 0)
                swap2 = game.Data.StringListObj(flaggy).Data(loopRow, 1)
                If InStr(VidComTextFinal, "<" + swap1 + ">") > 0 Then
                    VidComTextFinal = VidComTextFinal.Replace("<" + swap1 + ">", swap2)
                End If
            Next
            VidComTextFinal = Me.Helper_Lookup(VidComTextFinal)

            ' Visible calls play the presenting character's acknowledgement, set up the vidcom
            ' with them and show the text with its buttons. Hidden calls clear the temporary
            ' skill-roll text group instead.
            If isHidden = False Then
                Helper_PlayWav_Acknowledged(CharCharId, False)
                Helper_Vidcom_Setup(CharCharId, False)
                Helper_Vidcom_Text(VidComTextFinal, False)
                Me.helper_vidcom_buttons(Nothing, False)
            Else
                game.EditObj.se1_skillRollTempTextGroupInUse = False
                game.EditObj.se1_skillRollTempTextGroup = ""
            End If

            ' Hidden calls file the outcome as a decision-made report for the presenting
            ' character. The story text and the chosen option's column 3 text are each filled from
            ' the flag list and looked up.
            If isHidden = True Then
                cContent = game.Data.StringListObj(msgStories).GetData(0, storyId, 2)
                For loopRow = 0 To game.Data.StringListObj(flaggy).Length
                    swap1 = game.Data.StringListObj(flaggy).Data(loopRow, 0)
                    swap2 = game.Data.StringListObj(flaggy).Data(loopRow, 1)
                    If InStr(cContent, "<" + swap1 + ">") > 0 Then
                        cContent = cContent.Replace("<" + swap1 + ">", swap2)
                    End If
                Next
                cContent = Helper_Lookup(cContent)
                cText = ""
                cText2 = game.Data.StringListObj(msgDecisionOptions).GetData(0, iChoice, 3)
                For loopRow = 0 To game.Data.StringListObj(flaggy).Length
                    swap1 = game.Data.StringListObj(flaggy).Data(loopRow, 0)
                    swap2 = game.Data.StringListObj(flaggy).Data(loopRow, 1)
                    If InStr(cText2, "<" + swap1 + ">") > 0 Then
                        cText2 = cText2.Replace("<" + swap1 + ">", swap2)
                    End If
                Next
                cText2 = Helper_Lookup(cText2)
                ' A location phrase follows by outcome type: "." for 0, " with " and the regime
                ' name for 2, " in " and zone column 7 for 3, " at " and council column 1 for 1.
                ' It stays empty otherwise, or when the national target regime is not found.
                If OutcomeType = 0 Then
                    cText = "."
                End If
                If OutcomeType = 2 Then ' National Relationship
                    tempValue = game.HandyFunctionsObj.GetRegimeByID(instanceId)
                    If tempValue > -1 Then
                        cText = " with " + game.Data.RegimeObj(tempValue).Name + "."
                    End If
                End If
                If OutcomeType = 3 Then ' Zone
                    cText = " in " + game.Data.StringListObj(msgZones).GetData(0, instanceId, 7) + "."
                End If
                If OutcomeType = 1 Then ' Council
                    tempValue = CInt(Val(game.Data.StringListObj(msgCouncilSeats).GetData(0, instanceId, 1)))
                    cText = " at " + game.Data.StringListObj(msgCouncils).GetData(0, tempValue, 1) + "."
                End If
                ' The report wording names the computer as the decider when HardCodedFound is set;
                ' otherwise the presenting character speaks in the first person.
                If HardCodedFound = True Then
                    cTitle = "In absence of instructions and concerning a decision on '" + cContent + "'" + cText + " The Syndic Computer made the following decision: '" + cText2 + "'." + vbCrLf + vbCrLf + "Response was: " + VidComTextFinal
                Else
                    cTitle = "In absence of instructions and concerning a decision on '" + cContent + "'" + cText + " I made the following decision: '" + cText2 + "'." + vbCrLf + vbCrLf + "Response was: " + VidComTextFinal
                End If
                tempValue = CInt(Val(game.Data.StringListObj(flaggy).GetData(0, "RESULT", 1)))

                Helper_AddDetailedReport(DetailType.DecisionMade, CharCharId, cTitle, -1)
            End If
            ' When the action list's index is above 0, one row is appended. It holds the regime
            ' id, the round and the value 2, then the presenting character's id for hidden calls
            ' or 0 for visible ones. It also holds the metric, the option and result text, the
            ' outcome type and the target id.
            If msgAction > 0 Then
                Dim logRegimeId As Integer = oldRegimeId
                tempValue = game.Data.Round
                tempValue2 = 2
                difference = 0
                If isHidden = True Then difference = CharCharId
                cText2 = foundMetric
                ' Story column 14 is added to the metric only when it has two or more characters.
                Dim vidReport As String = game.Data.StringListObj(msgStories).GetData(0, storyId, 14)
                If Not IsNothing(vidReport) AndAlso vidReport.Length > 1 Then
                    cText2 = cText2 + ". " + vidReport + ""
                End If

                Dim lastZoneMessage As String = game.Data.StringListObj(msgDecisionOptions).GetData(0, iChoice, 3)
                For loopRow = 0 To game.Data.StringListObj(flaggy).Length
                    swap1 = game.Data.StringListObj(flaggy).Data(loopRow, 0)
                    swap2 = game.Data.StringListObj(flaggy).Data(loopRow, 1)
                    If InStr(lastZoneMessage, "<" + swap1 + ">") > 0 Then
                        lastZoneMessage = lastZoneMessage.Replace("<" + swap1 + ">", swap2)
                    End If
                Next
                lastZoneMessage = Helper_Lookup(lastZoneMessage)
                cTitle = "Made decision: '" + lastZoneMessage + "'." + vbCrLf + vbCrLf + "Result:" + VidComTextFinal

                Dim logOutcomeType As Integer = OutcomeType
                Dim logInstanceId As Integer = instanceId
                game.Data.StringListObj(msgAction).AddRowWithData(logRegimeId.ToString, tempValue.ToString, tempValue2.ToString, difference.ToString, cText2, cTitle, logOutcomeType.ToString, logInstanceId.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
            End If
        End If
        ' These resets run for every call that gets this far, chosen option or not: RESULT in the
        ' flag list returns to 0 and the UDS input is cleared.
        game.Data.StringListObj(flaggy).SetData(0, "RESULT", 1, 0, False)
        game.EditObj.UDSClearInput()
        ' Each non-predefined unit of the regime whose turn it is has historical variable 61
        ' checked. A linked character (value above 0) is unlinked when their column 5 is not the
        ' current regime, their column 7 is below 1, or their column 6 is neither 3 nor 4. Because
        ' this runs after the logic, characters moved by the decision are detached in the same
        ' call.
        For loopRow = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(loopRow).Regime = game.Data.Turn And game.Data.UnitObj(loopRow).Regime = game.Data.Turn And game.Data.UnitObj(loopRow).PreDef = -1 Then
                Dim historical As Integer = game.Data.UnitObj(loopRow).Historical
                If historical > -1 Then
                    Dim foundCharacter As Integer = game.Data.HistoricalUnitObj(historical).GiveHisVarValue(61)
                    If foundCharacter > 0 Then
                        Dim foundCharacterFrom As Integer = CInt(Val(game.Data.StringListObj(msgCharacters).GetData(0, foundCharacter, 5)))
                        Dim foundCharacterRole As Integer = CInt(Val(game.Data.StringListObj(msgCharacters).GetData(0, foundCharacter, 6)))
                        Dim foundCharacterZone As Integer = CInt(Val(game.Data.StringListObj(msgCharacters).GetData(0, foundCharacter, 7)))
                        If foundCharacterFrom <> oldRegimeId Or foundCharacterZone < 1 Or Not (foundCharacterRole = 3 Or foundCharacterRole = 4) Then
                            game.Data.HistoricalUnitObj(historical).SetHisVarValue(61, 0)
                        End If
                    End If
                End If
            End If
        Next
    End Sub
End Class
