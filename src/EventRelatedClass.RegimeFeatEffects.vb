' Applies a regime feat's effects by running condition/logic string pairs from a data table, then
' turning the values that logic changes into credit rows and zone log messages.
' Helper_ExecuteRegimeFeatEffects selects the table rows for one feat and one sequence step. It
' fills a shared string-variable list with context such as regime, culture and round, plus
' per-target, per-character or per-zone values. It then tests each row's condition with
' CheckLogicStringStart and runs its logic with ExecSetLogicWithReturnList. The change list that
' logic returns goes to Helper_RegimeFeatEffects, which records credit gains and writes zone logs.
' Values set in the variable list stay there for later rows and later targets until they are set
' again.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Runs every row of the regime-feat effect table whose feat column equals featId and whose
    ''' sequence column equals sequenceExecute. The row's logic-sequence column picks the scope: 5
    ''' runs once for the regime, 4 once per other regime, 2 once per character of the regime, 1
    ''' once per zone of the regime, and any other value does nothing. useRegNr is the regime's slot
    ''' in RegimeObj and decides the regime id used throughout.
    ''' </summary>
    Public Sub Helper_ExecuteRegimeFeatEffects(featId As Integer, regimeId As Integer, sequenceExecute As Integer, useRegNr As Integer)
        Dim tmpString As String = "SE_Data"

        ' Each list id below is found by passing a data-set name and a number to
        ' CheckStringlistID, then mapping the result to a StringListObj index with
        ' GetStringListByID.
        Dim tmpStringListID_RegimeStats As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 144, 0, 0)) 'regimestats
        Dim tmpStringListID_DataEvent As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 190, 0, 0)) 'mutual dataevents
        Dim tmpStringListID_EventChainDef As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 225, 0, 0)) 'EventChainDef
        Dim tmpStringListID_EventChainCon As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 328, 0, 0)) 'EventChainCondition
        Dim tmpStringListID_EventChainLookup As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 228, 0, 0)) 'EventChainLookup
        Dim tmpStringListID_EventChainMirror As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 236, 0, 0)) 'eventchainmirror
        Dim tmpStringListID_EmployCharacterDef As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 306, 0, 0)) 'CharArchetypeTypes
        Dim tmpStringListID_EmployCharacterRole As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 308, 0, 0)) 'CharArchetypeRoles
        Dim tmpStringListID_CultureList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 143, 0, 0)) 'Culture
        Dim tmpStringListID_Regime_LeaderPrivilege_DefaultSetting As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 333, 0, 0)) 'pre-set names for regimes
        Dim tmpStringListID_Regime_Advisor As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 342, 0, 0)) 'Regime advisor
        Dim tmpStringListID_Regime_LeaderPrivilege As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 334, 0, 0)) 'names for regimes
        Dim tmpStringListID_Regime_InitativeType_DefaultSetting As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 335, 0, 0)) 'pre-set names for regimes
        Dim tmpStringListID_PolicyRollout As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 291, 0, 0)) 'PlayerPolicyRollout
        Dim tmpStringListID_DiplomacyFramework As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 184, 0, 0)) 'Diplomacy Framework
        Dim tmpStringListID_ZoneLookup As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 123, 0, 0)) 'zonelookup
        Dim tmpStringListID_ZoneLink As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 160, 0, 0)) 'ZoneLink
        Dim tmpStringListID_ZoneTransport As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 157, 0, 0)) 'zonetransport
        Dim tmpStringListID_Character As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 191, 0, 0)) 'Character
        Dim tmpStringListID_EventFramework As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0)) 'EventFramework
        Dim tmpStringListID_Regime_Description As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 188, 0, 0)) 'Regime Descriptions
        Dim tmpStringListID_Regime_StringVar As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 169, 0, 0)) 'String vars
        Dim tmpStringListID_Regime_StringLogics As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 168, 0, 0)) 'Logic executions
        Dim tmpStringListID_UpgradeChain As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 211, 0, 0)) 'upgradechain
        Dim tmpStringListID_EventChainCommunication As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 233, 0, 0)) 'eventchain communication
        Dim tmpStringListID_ArchetypeTypes_Effects As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 210, 0, 0)) 'ArchetypeEffect
        Dim tmpStringListID_LegislationDef As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 275, 0, 0)) 'Legislation
        Dim tmpStringListID_SE_IO As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ' The regimeId argument is replaced by the id of the regime in slot useRegNr, so the value
        ' the caller passes has no effect; every later comparison and variable uses this id.
        regimeId = game.Data.RegimeObj(useRegNr).id
        Dim tmpStringListID_Regime_Actual As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0)) 'CurrentCharacterRegime
        Dim tmpStringListID_Regime_Government As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 341, 0, 0)) 'Regime_Government
        Dim tmpStringListID_Regime_DerivedDefinition As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 359, 0, 0)) 'Regime_DerivedDefinition
        Dim tmpStringListID_DefaultRegimeName As Integer = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971))) 'defaultRegimeName
        Dim tmpStringListID_Random_NameGeneric As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 102, 0, 0))
        Dim tmpStringListID_Random_NameRegime As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 114, 0, 0))
        Dim tmpStringListID_Random_LeaderList As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))
        Dim tmpStringListID_ExecEventsRegimeFeats_sl As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 387, 0, 0))
        Dim tmpStringListID_ExecuteRegimeFeatEffect As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 390, 0, 0))
        Dim tmpStringListID_PolicyDef As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 275, 0, 0))

        Dim tmpRegimeFeat As String
        ' Feat display name, from column 3 of row featId in the feat list; it is used only in the
        ' leader-relation log text of the per-character scope.
        tmpRegimeFeat = game.Data.StringListObj(tmpStringListID_ExecEventsRegimeFeats_sl).GetData(0, featId, 3)

        Dim tmpLogicSequence, tmpZoneID, tmpCulture, i, termsPresent, CulturalID, tmpRegimeSlot, tmpCounter, firstEmployPieceOriginZoneID As Integer
        Dim tmpRegimeID, tmpZoneID2, tmpForceEffectPresentID As Integer
        Dim tmpSourceOriginPieceZoneID As Integer
        Dim tmpZoneID3 As Integer
        Dim tmpRegimeFSLID As Integer
        Dim tmpZoneID4 As Integer
        Dim tmpZoneID5, tmpZoneID6, tmpTransportCounter As Integer

        Dim tmpCont As Boolean

        'set needed data. no worries about current char, say, etc. this is done already
        game.Data.StringListObj(tmpStringListID_Regime_StringVar).SetData(0, "REGID", 1, regimeId, True)
        game.Data.StringListObj(tmpStringListID_Regime_StringVar).SetData(0, "REGIMEID", 1, regimeId, True)
        game.Data.StringListObj(tmpStringListID_Regime_StringVar).SetData(0, "ROUND", 1, game.Data.Round, True)
        ' Culture lookup takes two steps: column 2 of the regime's culture-list row gives a row
        ' number in CharArchetypeTypes. Column 1 of that row is published as CULTURE, and the row
        ' number itself is published as CULTUREID.
        tmpCulture = Val(game.Data.StringListObj(tmpStringListID_CultureList).GetData(0, regimeId, 2))
        CulturalID = Val(game.Data.StringListObj(tmpStringListID_EmployCharacterDef).GetData(0, tmpCulture, 1))
        'get detailed culture and archeType information
        game.Data.StringListObj(tmpStringListID_Regime_StringVar).SetData(0, "CULTURE", 1, CulturalID, True)
        game.Data.StringListObj(tmpStringListID_Regime_StringVar).SetData(0, "CULTUREID", 1, tmpCulture, True)


        ' Table columns read: 0 feat id, 1 logic sequence (scope), 2 sequence step, 3 condition
        ' string, 4 logic string; the loop runs up to Length inclusive.
        For i = 0 To game.Data.StringListObj(tmpStringListID_ExecuteRegimeFeatEffect).Length
            Dim regNr, tmpSequence As Integer
            regNr = Val(game.Data.StringListObj(tmpStringListID_ExecuteRegimeFeatEffect).Data(i, 0))
            tmpLogicSequence = Val(game.Data.StringListObj(tmpStringListID_ExecuteRegimeFeatEffect).Data(i, 1))
            tmpSequence = Val(game.Data.StringListObj(tmpStringListID_ExecuteRegimeFeatEffect).Data(i, 2))

            'if featId matches the one needed
            If regNr = featId And tmpSequence = sequenceExecute Then
                'exec logic
                Dim tmpCond As String = game.Data.StringListObj(tmpStringListID_ExecuteRegimeFeatEffect).Data(i, 3)
                Dim tmpLogic As String = game.Data.StringListObj(tmpStringListID_ExecuteRegimeFeatEffect).Data(i, 4)

                If tmpLogicSequence = 5 Then
                    'Executes REGIMEFEAT cond-based
                    tmpCont = True 'need to pre-set this
                    ' A condition of zero or one character counts as absent, so the logic runs
                    ' unconditionally; otherwise a result below 1 from CheckLogicStringStart
                    ' blocks the row.
                    If tmpCond.Length > 1 Then
                        termsPresent = CheckLogicStringStart(game.Data.StringListObj(tmpStringListID_Regime_StringLogics).ID, game.Data.StringListObj(tmpStringListID_Regime_StringVar).ID, tmpCond, 0, Nothing)
                        If termsPresent < 1 Then tmpCont = False 'no need to check for further conds, since these are AND-conds
                    End If

                    If tmpCont = True Then
                        ' The logic returns a list of the changes it made;
                        ' Helper_RegimeFeatEffects turns that list into credit rows and zone logs.
                        Dim tmpOutList As SimpleStringList = ExecSetLogicWithReturnList(game.Data.StringListObj(tmpStringListID_Regime_StringLogics).ID, game.Data.StringListObj(tmpStringListID_Regime_StringVar).ID, tmpLogic, Nothing)
                        Helper_RegimeFeatEffects(regimeId, regNr, tmpOutList)
                    End If


                ElseIf tmpLogicSequence = 4 Then
                    'Executes for OTHERS cond-based
                    'since this checks for multiple potential targetregimes, the string variables need to be set up and thrown within the loop
                    For tmpRegimeID = 1 To game.Data.RegimeCounter
                        If game.Data.RegimeObj(tmpRegimeID).id <> regimeId Then
                            'need to check logic condition here
                            tmpCont = True
                            firstEmployPieceOriginZoneID = -1
                            game.Data.StringListObj(tmpStringListID_Regime_StringVar).SetData(0, "REGID", 1, regimeId, True) 'current regime
                            game.Data.StringListObj(tmpStringListID_Regime_StringVar).SetData(0, "SOURCEREGIMEID", 1, regimeId, True) 'current regime
                            game.Data.StringListObj(tmpStringListID_Regime_StringVar).SetData(0, "TARGETREGIMEID", 1, game.Data.RegimeObj(tmpRegimeID).id, True)
                            ' tmpZoneID holds the target slot index here, not a zone. It indexes
                            ' the source regime's RegimeRel and RegimeObj, and is overwritten
                            ' inside the transport loop below.
                            tmpZoneID = tmpRegimeID
                            tmpZoneID2 = game.Data.RegimeObj(tmpRegimeID).id
                            tmpForceEffectPresentID = game.Data.RegimeObj(useRegNr).RegimeRel(tmpZoneID) 'get relation between the 2 regimes

                            ' TARGETWAR is 1 only when the relation value is 0 and the exception
                            ' does not hold. The exception is column 1 of the target's culture row
                            ' equal to 2 together with a dipClear value below 1 in the PolicyDef
                            ' list for the source/target pair. Example: relation 0 with column 1
                            ' value 1 gives 1; relation 0, column 1 value 2 and dipClear 0 gives
                            ' 0; any nonzero relation gives 0.
                            tmpZoneID3 = Val(game.Data.StringListObj(tmpStringListID_CultureList).GetData(0, game.Data.RegimeObj(tmpZoneID).id, 1))
                            'if a war is currently ongoing, need to check wheter this is actually beyond truce time and this war is indeed active
                            If tmpForceEffectPresentID = 0 And tmpZoneID3 = 2 And CInt(Val(game.Data.StringListObj(tmpStringListID_PolicyDef).GetData3(0, regimeId, 1, game.Data.RegimeObj(tmpZoneID).id, 2, "dipClear", 3))) < 1 Then
                                game.Data.StringListObj(tmpStringListID_Regime_StringVar).SetData(0, "TARGETWAR", 1, 0, True)
                            ElseIf tmpForceEffectPresentID = 0 Then
                                game.Data.StringListObj(tmpStringListID_Regime_StringVar).SetData(0, "TARGETWAR", 1, 1, True)
                            Else
                                game.Data.StringListObj(tmpStringListID_Regime_StringVar).SetData(0, "TARGETWAR", 1, 0, True)
                            End If
                            tmpZoneID3 = Val(game.Data.StringListObj(tmpStringListID_CultureList).GetData(0, game.Data.RegimeObj(tmpZoneID).id, 1))
                            game.Data.StringListObj(tmpStringListID_Regime_StringVar).SetData(0, "TARGETMAJOR", 1, tmpZoneID3, True) 'target major regime
                            ' Column 13 is only read when the culture list is at least 13 wide;
                            ' otherwise TARGETREGIMEAIID keeps whatever value it already had in
                            ' the variable list.
                            If game.Data.StringListObj(tmpStringListID_CultureList).Width >= 13 Then
                                tmpZoneID3 = Val(game.Data.StringListObj(tmpStringListID_CultureList).GetData(0, game.Data.RegimeObj(tmpZoneID).id, 13))
                                game.Data.StringListObj(tmpStringListID_Regime_StringVar).SetData(0, "TARGETREGIMEAIID", 1, tmpZoneID3, True)
                            End If
                            ' TARGETSUBCULTURE defaults to 0 and is only read from column 6 of the
                            ' target's CharArchetypeTypes row when game.Data.Designer evaluates to
                            ' 199 or more. firstEmployPieceOriginZoneID serves as a temporary here
                            ' and later holds the chosen source zone.
                            firstEmployPieceOriginZoneID = 0
                            tmpZoneID3 = Val(game.Data.StringListObj(tmpStringListID_CultureList).GetData(0, game.Data.RegimeObj(tmpZoneID).id, 2))

                            If CInt(Val(game.Data.Designer)) >= 199 Then
                                firstEmployPieceOriginZoneID = Val(game.Data.StringListObj(tmpStringListID_EmployCharacterDef).GetData(0, tmpZoneID3, 6))
                            End If
                            game.Data.StringListObj(tmpStringListID_Regime_StringVar).SetData(0, "TARGETSUBCULTURE", 1, firstEmployPieceOriginZoneID, True) 'target sub-culture regime

                            ' tmpZoneID3 holds the target's culture row from column 2 of the
                            ' culture list, and it is used as the row in
                            ' CharArchetypeTypes.
                            tmpZoneID5 = Val(game.Data.StringListObj(tmpStringListID_EmployCharacterDef).GetData(0, tmpZoneID3, 1))

                            game.Data.StringListObj(tmpStringListID_Regime_StringVar).SetData(0, "TARGETCULTURE", 1, tmpZoneID5, True)
                            game.Data.StringListObj(tmpStringListID_Regime_StringVar).SetData(0, "TARGETCULTUREID", 1, tmpZoneID3, True)


                            ' Slots are RegimeObj indexes, not regime ids: TARGETREGIMESLOT is the
                            ' loop slot and SOURCEREGIMESLOT is useRegNr.
                            tmpZoneID3 = tmpZoneID 'targetRegimeSlot in regimeObject
                            game.Data.StringListObj(tmpStringListID_Regime_StringVar).SetData(0, "TARGETREGIMESLOT", 1, tmpZoneID3, True)
                            tmpZoneID3 = useRegNr 'my own RegimeSlot in RegimeObj
                            game.Data.StringListObj(tmpStringListID_Regime_StringVar).SetData(0, "SOURCEREGIMESLOT", 1, tmpZoneID3, True) 'source regime
                            'now count the number of matching regime pieces that i have with my neighbors
                            tmpZoneID4 = 0
                            Dim tmpOriginZoneLink_SL As New SimpleList
                            For tmpCounter = 0 To game.Data.StringListObj(tmpStringListID_ZoneLookup).Length
                                tmpZoneID3 = Val(game.Data.StringListObj(tmpStringListID_ZoneLookup).Data(tmpCounter, 0))
                                tmpZoneID5 = Val(game.Data.StringListObj(tmpStringListID_ZoneLookup).Data(tmpCounter, 8))

                                If tmpZoneID5 = tmpZoneID2 Then
                                    For tmpTransportCounter = 0 To game.Data.StringListObj(tmpStringListID_ZoneTransport).Length
                                        tmpZoneID = Val(game.Data.StringListObj(tmpStringListID_ZoneTransport).Data(tmpTransportCounter, 0))
                                        tmpZoneID6 = Val(game.Data.StringListObj(tmpStringListID_ZoneTransport).Data(tmpTransportCounter, 1))

                                        ' Transport rows count in both directions: when column 0
                                        ' is the target zone, column 1 is the other end, and when
                                        ' column 1 is, column 0 is. A row with the same zone at
                                        ' both ends only hits the first branch. CulturalID and
                                        ' tmpRegimeSlot are reused here for the other end's regime
                                        ' id and zone id.
                                        If tmpZoneID3 = tmpZoneID Then
                                            tmpRegimeSlot = Val(game.Data.StringListObj(tmpStringListID_ZoneTransport).Data(tmpTransportCounter, 1))
                                            CulturalID = Val(game.Data.StringListObj(tmpStringListID_ZoneLookup).GetData(0, tmpRegimeSlot, 8))

                                            If CulturalID = regimeId Then
                                                ' A source zone's first link adds it with weight 1,
                                                ' and each later link adds 1. Example: source zone A
                                                ' touching two target zones and B touching one gives
                                                ' weights A=2 and B=1, and TARGETLANDBORDER 3.
                                                If tmpOriginZoneLink_SL.FindNr(tmpRegimeSlot, -1, -1, -1, -1, -1) = -1 Then
                                                    tmpOriginZoneLink_SL.Add(tmpRegimeSlot, 1, tmpZoneID, 0, 0, 0, 0, True, False)
                                                Else
                                                    tmpOriginZoneLink_SL.AddWeight(tmpRegimeSlot, 1, 0, 0, 0, 0, 0, True, False, False)
                                                End If
                                                tmpZoneID4 += 1
                                            End If

                                        ElseIf tmpZoneID3 = tmpZoneID6 Then
                                            tmpRegimeSlot = Val(game.Data.StringListObj(tmpStringListID_ZoneTransport).Data(tmpTransportCounter, 0))
                                            CulturalID = Val(game.Data.StringListObj(tmpStringListID_ZoneLookup).GetData(0, tmpRegimeSlot, 8))

                                            If CulturalID = regimeId Then
                                                If tmpOriginZoneLink_SL.FindNr(tmpRegimeSlot, -1, -1, -1, -1, -1) = -1 Then
                                                    tmpOriginZoneLink_SL.Add(tmpRegimeSlot, 1, tmpZoneID6, 0, 0, 0, 0, True, False)
                                                Else
                                                    tmpOriginZoneLink_SL.AddWeight(tmpRegimeSlot, 1, 0, 0, 0, 0, 0, True, False, False)
                                                End If
                                                tmpZoneID4 += 1
                                            End If
                                        End If
                                    Next

                                End If
                            Next

                            game.Data.StringListObj(tmpStringListID_Regime_StringVar).SetData(0, "TARGETLANDBORDER", 1, tmpZoneID4, True)
                            ' A Counter of -1 means no source zone touches the target, so
                            ' SOURCEZONEID is -1. Otherwise one source zone id is chosen from the
                            ' weighted list by GetRandomIdbasedOnWeight.
                            If tmpOriginZoneLink_SL.Counter > -1 Then
                                tmpZoneID3 = tmpOriginZoneLink_SL.GetRandomIdbasedOnWeight()
                                firstEmployPieceOriginZoneID = tmpZoneID3
                                game.Data.StringListObj(tmpStringListID_Regime_StringVar).SetData(0, "SOURCEZONEID", 1, tmpZoneID3, True)

                            Else
                                tmpZoneID3 = -1
                                firstEmployPieceOriginZoneID = -1
                                game.Data.StringListObj(tmpStringListID_Regime_StringVar).SetData(0, "SOURCEZONEID", 1, tmpZoneID3, True)
                            End If

                            ' Unlike the other scopes, the condition here is tested whatever its
                            ' length, once per target and after all target variables are set.
                            termsPresent = CheckLogicStringStart(game.Data.StringListObj(tmpStringListID_Regime_StringLogics).ID, game.Data.StringListObj(tmpStringListID_Regime_StringVar).ID, tmpCond, 0, Nothing)
                            If termsPresent < 1 Then tmpCont = False 'no need to check for further conds, since these are AND-conds


                            If tmpCont = True Then
                                Dim tmpOutList As SimpleStringList = ExecSetLogicWithReturnList(game.Data.StringListObj(tmpStringListID_Regime_StringLogics).ID, game.Data.StringListObj(tmpStringListID_Regime_StringVar).ID, tmpLogic, Nothing)
                                Helper_RegimeFeatEffects(regimeId, regNr, tmpOutList)
                            End If
                        End If
                    Next

                ElseIf tmpLogicSequence = 2 Then
                    'Executes for each CHAR
                    For tmpCounter = 0 To game.Data.StringListObj(tmpStringListID_Regime_Actual).Length
                        tmpCont = False
                        tmpZoneID = Val(game.Data.StringListObj(tmpStringListID_Regime_Actual).Data(tmpCounter, 0))
                        tmpZoneID2 = Val(game.Data.StringListObj(tmpStringListID_Regime_Actual).Data(tmpCounter, 5))
                        If tmpZoneID > 0 AndAlso regimeId = tmpZoneID2 Then
                            tmpCont = True

                            ' Column 20 is read before and after the logic runs, so the change the
                            ' logic made to it can be logged for the character.
                            tmpRegimeFSLID = Val(game.Data.StringListObj(tmpStringListID_Regime_Actual).Data(tmpCounter, 20))
                            tmpSourceOriginPieceZoneID = tmpRegimeFSLID

                            'need to check logic condition here

                            If tmpCond.Length > 1 Then
                                game.Data.StringListObj(tmpStringListID_Regime_StringVar).SetData(0, "CHARID", 1, tmpZoneID, True) 'current character
                                termsPresent = CheckLogicStringStart(game.Data.StringListObj(tmpStringListID_Regime_StringLogics).ID, game.Data.StringListObj(tmpStringListID_Regime_StringVar).ID, tmpCond, 0, Nothing)
                                If termsPresent < 1 Then tmpCont = False 'no need to check for further conds, since these are AND-conds
                            End If

                            If tmpCont = True Then
                                Dim tmpOutList As SimpleStringList = ExecSetLogicWithReturnList(game.Data.StringListObj(tmpStringListID_Regime_StringLogics).ID, game.Data.StringListObj(tmpStringListID_Regime_StringVar).ID, tmpLogic, Nothing)
                                Helper_RegimeFeatEffects(regimeId, regNr, tmpOutList)
                            End If

                            tmpRegimeFSLID = Val(game.Data.StringListObj(tmpStringListID_Regime_Actual).Data(tmpCounter, 20))
                            ' The logged value is after minus before. Example: 40 before and 45
                            ' after logs "+5 due to Regime Feature 'name'". 40 to 37 logs "-3 ..."
                            ' because the negative number already carries its sign, and no change
                            ' logs nothing.
                            tmpSourceOriginPieceZoneID = tmpRegimeFSLID - tmpSourceOriginPieceZoneID
                            If tmpSourceOriginPieceZoneID > 0 Then
                                Helper_LeaderRelationLog(tmpZoneID, "+" & tmpSourceOriginPieceZoneID.ToString & " due to Regime Feature '" & tmpRegimeFeat & "'")
                            End If
                            If tmpSourceOriginPieceZoneID < 0 Then
                                Helper_LeaderRelationLog(tmpZoneID, "" & tmpSourceOriginPieceZoneID.ToString & " due to Regime Feature '" & tmpRegimeFeat & "'")
                            End If

                        End If
                    Next


                ElseIf tmpLogicSequence = 1 Then
                    ' Zones are ZoneLookup rows with a positive id in column 0, the source regime
                    ' id in column 8, and a column-6 value that GetLocationByID resolves above -1.
                    For tmpCounter = 0 To game.Data.StringListObj(tmpStringListID_ZoneLookup).Length
                        tmpCont = False
                        tmpZoneID = Val(game.Data.StringListObj(tmpStringListID_ZoneLookup).Data(tmpCounter, 0))
                        tmpZoneID2 = Val(game.Data.StringListObj(tmpStringListID_ZoneLookup).Data(tmpCounter, 8))
                        tmpZoneID3 = Val(game.Data.StringListObj(tmpStringListID_ZoneLookup).Data(tmpCounter, 6))
                        tmpZoneID4 = game.HandyFunctionsObj.GetLocationByID(tmpZoneID3) 'locationZoneID)
                        If regimeId = tmpZoneID2 AndAlso tmpZoneID > 0 And tmpZoneID4 > -1 Then
                            tmpCont = True

                            'need to set the zoneId
                            game.Data.StringListObj(tmpStringListID_Regime_StringVar).SetData(0, "ZONEID", 1, tmpZoneID, True)

                            'need to check logic condition here
                            If tmpCond.Length > 1 Then
                                termsPresent = CheckLogicStringStart(game.Data.StringListObj(tmpStringListID_Regime_StringLogics).ID, game.Data.StringListObj(tmpStringListID_Regime_StringVar).ID, tmpCond, 0, Nothing)
                                If termsPresent < 1 Then tmpCont = False 'no need to check for further conds, since these are AND-conds
                            End If
                            ' ZONEID was set just above, so the logic sees the current zone.
                            If tmpCont = True Then
                                Dim tmpOutList As SimpleStringList = ExecSetLogicWithReturnList(game.Data.StringListObj(tmpStringListID_Regime_StringLogics).ID, game.Data.StringListObj(tmpStringListID_Regime_StringVar).ID, tmpLogic, Nothing)
                                Helper_RegimeFeatEffects(regimeId, regNr, tmpOutList)
                            End If

                        End If
                    Next


                End If

            End If


        Next

    End Sub
    ''' <summary>
    ''' Turns the change list from a logic run into effects. Each entry's Id is compared with the
    ''' same numbers used to resolve the lists (210 and 160), and Data1 is the row in that list. The
    ''' gain is Data4 minus Data3, and only positive gains are acted on: "credits" rows of the 210
    ''' list add a CharArchetypes row, and rows of the 160 list write a zone log.
    ''' </summary>
    Public Sub Helper_RegimeFeatEffects(RegimeId As Integer, RegimeFeatId As Integer, ByRef SSL As SimpleStringList)
        ' A Counter below 0 means an empty list. SSL is only read here, although it is passed
        ' ByRef.
        If SSL.Counter < 0 Then Exit Sub
        Dim i, zoneID, tmpAC, tmpLevel As Integer
        Dim tmpRegimePiece As String
        Dim tmpString As String = "SE_Data"
        Dim tmpStringListID_ArchetypeTypes_Effects As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 210, 0, 0)) 'ArchetypeEffect
        Dim tmpStringListID_ArchetypeTypes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 298, 0, 0)) 'CharArchetypes
        ' Resolved with number 160, matching the Id tested below, so Data1 indexes rows of this
        ' same list.
        Dim tmpStringListID_ZoneLookup As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 160, 0, 0))
        Dim tmpStringListID_Regime_Feat As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tmpString, 387, 0, 0)) 'Regime Feats

        For i = 0 To SSL.Counter
            ' The entry must come from the 210 list, and column 1 of its row there must read
            ' "credits".
            If CInt(Val(SSL.Id(i))) = 210 _
            AndAlso game.Data.StringListObj(tmpStringListID_ArchetypeTypes_Effects).Data(SSL.Data1(i), 1) = "credits" Then
                tmpAC = SSL.Data4(i) - SSL.Data3(i)
                If tmpAC > 0 Then
                    ' Example: Data3 100 and Data4 130 add a row of regime id, 6, feat id, 0 and
                    ' 30 to CharArchetypes; a drop or no change adds nothing.
                    game.Data.StringListObj(tmpStringListID_ArchetypeTypes).AddRowWithData(RegimeId.ToString, 6.ToString, RegimeFeatId.ToString, "0", tmpAC.ToString)
                End If
            End If
            If CInt(Val(SSL.Id(i))) = 160 Then
                zoneID = Val(game.Data.StringListObj(tmpStringListID_ZoneLookup).Data(SSL.Data1(i), 0))
                tmpRegimePiece = game.Data.StringListObj(tmpStringListID_ZoneLookup).Data(SSL.Data1(i), 1)
                ' Column 1 names the zone value that changed; names of one character or fewer are
                ' skipped.
                If tmpRegimePiece.Length > 1 Then
                    tmpLevel = SSL.Data4(i) - SSL.Data3(i)
                    If tmpLevel > 0 Then
                        ' The title is the feat name from column 3 of the feat row, the same text
                        ' the per-character scope logs.
                        Dim tmpTitle As String = game.Data.StringListObj(tmpStringListID_Regime_Feat).GetData(0, RegimeFeatId, 3)
                        ' ToLower makes the name match ignore case, and the match only picks the
                        ' LogType; the message keeps the name as stored. For pop and worker, "00"
                        ' is appended to the number, so level 3 shows as "+300 pop".
                        If tmpRegimePiece.ToLower = "pophapiness" Then
                            Helper_ZoneLog(zoneID, tmpTitle + " gives +" & tmpLevel.ToString & " " & tmpRegimePiece & ".", LogType.PopHapinessChange, -1, 0)
                        ElseIf tmpRegimePiece.ToLower = "workerhapiness" Then
                            Helper_ZoneLog(zoneID, tmpTitle + " gives +" & tmpLevel.ToString & " " & tmpRegimePiece & ".", LogType.WorkerHapinessChange, -1, 0)
                        ElseIf tmpRegimePiece.ToLower = "pop" Then
                            Helper_ZoneLog(zoneID, tmpTitle + " gives +" & tmpLevel.ToString & "00 " & tmpRegimePiece & ".", LogType.PopChange, -1, 0)
                        ElseIf tmpRegimePiece.ToLower = "worker" Then
                            Helper_ZoneLog(zoneID, tmpTitle + " gives +" & tmpLevel.ToString & "00 " & tmpRegimePiece & ".", LogType.WorkerChange, -1, 0)
                        Else
                            Helper_ZoneLog(zoneID, tmpTitle + " gives +" & tmpLevel.ToString & " " & tmpRegimePiece & ".", LogType.None, -1, 0)
                        End If
                    End If
                End If
            End If
        Next
    End Sub
End Class
