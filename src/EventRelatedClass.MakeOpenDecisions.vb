' Automatically resolves the rows queued in the SE_Present string list (79) for the regime whose
' turn it is, then empties that list. Each row is handled by the value in its column 10. A row
' with 801 has its stored dialog auto-accepted through ExecHardcodedDecision_Demand_Make. A row
' with 501 whose event id matches the SE_Present library event 516 gets a story decision: the code
' fills the nesting list with placeholder values, picks a responding character, keeps the
' decisions whose conditions and costs pass, and chooses one by preference or weighted random.
' Each branch clears and refills the UDS input before calling the hardcoded decision routine that
' reads it.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Math


Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Runs once over the whole present queue. Per-row state such as basicCheck, targetCharId and
    ''' the decision list is reset inside the 501 branch before use, so rows do not share those
    ''' results.
    ''' </summary>
    Public Sub Helper_MakeOpenDecisions()

        Dim tempRel As Integer
        Dim sourceHighestBaseTypeAtWar As Integer

        Dim compareValue As Integer

        Dim findS As String = "SE_Data"
        Dim regimeId As Integer
        Dim presentRow As Integer
        Dim evtid As Integer
        Dim relevantNation As Integer
        Dim eventType As Integer

        Dim numValue As Integer
        Dim textValue As String
        Dim targetRegimeSlot As Integer
        Dim targetZone As Integer
        Dim sourceZone As Integer
        Dim targetCharId As Integer

        Dim sourceID As Integer
        Dim tempId As Integer
        Dim hisUnitId As Integer
        Dim leaderId As Integer
        Dim elementNr As Integer

        Dim uds As UDSData
        Dim breakafteraccept As Boolean
        Dim yes As Boolean

        Dim targetBaseType As Integer
        Dim targetCultureID As Integer
        Dim targetCulture As Integer
        Dim targetSubCultureId As Integer
        Dim cultureID As Integer
        Dim culture As Integer
        Dim targetUnit As Integer
        Dim sourceUnit As Integer
        Dim usesPolitics As Boolean
        Dim politicalHead As Integer
        Dim strongestCharId As Integer
        Dim targetMain As Integer
        Dim basicPrerequisite As Boolean
        Dim lastInstanceBasic As Boolean
        Dim decArray As SimpleList
        Dim preferBest As Boolean

        Dim condVal As Boolean
        Dim logicResult As Integer
        Dim choiceId As Integer
        Dim elementString As String
        Dim elementnumb As Integer
        Dim output As String
        Dim cond As String
        Dim en As String
        Dim percMinMod As Integer
        Dim localhm As String
        Dim fs As String
        Dim basicCheck As Boolean
        Dim addre As String
        Dim charName As String
        Dim jobTitle As String
        Dim relId As Integer
        Dim decisionText As String
        Dim elerep As String
        Dim storyId As Integer
        Dim rowStoryId As Integer
        Dim decisionId As Integer
        Dim prereqRow As Integer
        Dim decisionRow As Integer
        Dim nestRow As Integer
        Dim u2 As Integer
        Dim s2 As Integer

        Dim timeP1 As Integer
        Dim timeP2 As Integer

        Dim historicalPerson As Integer

        Dim startSL23 As Integer
        Dim startSL24 As Integer
        Dim startSL26 As Integer
        Dim startSL27 As Integer
        Dim startSL30 As Integer
        Dim startSL46 As Integer
        Dim startSL48 As Integer

        Dim startSL54 As Integer
        Dim startSL57 As Integer
        Dim startSL60 As Integer
        Dim startSL64 As Integer
        Dim startSL65 As Integer
        Dim startSL101 As Integer
        Dim startSL102 As Integer
        Dim startSL106 As Integer
        Dim startSL107 As Integer
        Dim startSL120 As Integer
        Dim startSLRegimes As Integer
        Dim startSLCultures As Integer
        Dim targetState As Integer
        Dim eventNestingString As Integer
        Dim startSLId_SE_Demand As Integer

        ' Each lookup turns a library name and id into a string list slot via CheckStringlistID
        ' and GetStringListByID. The slot is then used as the index into game.Data.StringListObj.
        startSL23 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(findS, 123, 0, 0))
        startSL26 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(findS, 156, 0, 0))
        startSL46 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(findS, 242, 0, 0))
        startSL54 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(findS, 167, 0, 0))
        startSL27 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(findS, 241, 0, 0))
        startSL101 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 211, 0, 0))
        startSL24 = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(findS, 210, 0, 0))
        startSL57 = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(findS, 255, 0, 0))
        startSL60 = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(findS, 257, 0, 0))
        startSL64 = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(findS, 287, 0, 0))
        startSL65 = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(findS, 160, 0, 0))
        startSL102 = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(findS, 284, 0, 0))
        startSL120 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(findS, 157, 0, 0))

        startSL106 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))

        regimeId = game.Data.RegimeObj(game.Data.Turn).id
        regimeId = game.Data.RegimeObj(game.Data.Turn).id

        startSLRegimes = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(findS, 143, 0, 0))

        startSL48 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(findS, 275, 0, 0))

        startSL107 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(findS, 191, 0, 0))
        timeP1 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(findS, 260, 0, 0))
        timeP2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(findS, 261, 0, 0))
        u2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(findS, 262, 0, 0))
        s2 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(findS, 263, 0, 0))
        targetCharId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(findS, 265, 0, 0))
        sourceID = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(findS, 266, 0, 0))
        startSLCultures = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(findS, 306, 0, 0))

        ' Some slots are assigned more than once. The code below reads the value from the last
        ' assignment, so startSL54 is list 184, startSL60 is list 188 and startSL64 is the
        ' SE_Trade list 550.
        startSL24 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(findS, 210, 0, 0))

        startSL30 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(findS, 196, 0, 0))

        startSL23 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(findS, 123, 0, 0))
        startSL54 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(findS, 184, 0, 0))
        startSL60 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(findS, 188, 0, 0))
        ' The nesting list holds key/value rows, with the key in column 0 and the value in column
        ' 1. The values set below are substituted for "<KEY>" in decision texts, and the nesting
        ' list is passed, together with the targetState list, to every logic check and
        ' ExecSetLogic call.
        eventNestingString = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(findS, 169, 0, 0))
        targetState = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(findS, 168, 0, 0))
        startSL64 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Trade", 550, 0, 0))

        ' Holds an event id from the library, not a string list slot. It is compared with each
        ' row's column 6 to select the story branch.
        startSLId_SE_Demand = CheckGetEventByLib("SE_Present", 516, 0, 0)

        ' Rows are not removed inside this loop, so walking from the last row index down to 0 only
        ' sets the order: the newest rows are handled first. Length is the last row index, so an
        ' empty list skips the loop.
        For presentRow = game.Data.StringListObj(startSL106).Length To 0 Step -1

            ' Row layout: column 6 event id, 10 branch marker, 11 story id, 12 the target (its
            ' meaning depends on the event type), 13 the source zone.
            evtid = CInt(VB.Val(game.Data.StringListObj(startSL106).Data(presentRow, 6)))
            relevantNation = CInt(VB.Val(game.Data.StringListObj(startSL106).Data(presentRow, 10)))
            storyId = CInt(VB.Val(game.Data.StringListObj(startSL106).Data(presentRow, 11)))
            targetZone = CInt(VB.Val(game.Data.StringListObj(startSL106).Data(presentRow, 12)))
            sourceZone = CInt(VB.Val(game.Data.StringListObj(startSL106).Data(presentRow, 13)))
            ' The story row's column 24 is read for every row, but it is applied only when the
            ' story id is positive and the text is longer than two characters.
            cond = game.Data.StringListObj(startSL107).GetData(0, storyId, 24)

            If storyId > 0 Then

                If cond.Length > 2 Then
                    ExecSetLogic(game.Data.StringListObj(targetState).ID, game.Data.StringListObj(eventNestingString).ID, cond, 0, "")
                End If

            End If

            ' Demand rows: column 8 holds a serialized UDS dialog. Its hidden fields are copied
            ' into the input, and an ACCEPT answer is synthesized from its buttons.
            If relevantNation = 801 Then

                IO_AddClear()
                game.EditObj.UDSClearInput()

                en = game.Data.StringListObj(startSL106).Data(presentRow, 8)

                ' The dialog is parsed from the stored string, so the input matches what the
                ' player would have been shown.
                uds = New UDSData(en, False)

                yes = False
                breakafteraccept = False

                For elementNr = 0 To uds.elementCounter

                    ' Hidden elements carry the dialog's context values, and the Demand_Make call
                    ' reads them back from the UDS input.
                    If uds.element(elementNr).type = UDSType.Hidden Then
                        game.EditObj.UDSAddInput(uds.element(elementNr).key, uds.element(elementNr).value, False)
                    End If

                    ' Only enabled buttons keyed "accept" (in any case) are considered. A value of
                    ' 0 marks a refusal-style accept, and it takes priority.
                    If uds.element(elementNr).type = UDSType.Button And uds.element(elementNr).grayed = 0 Then

                        If uds.element(elementNr).key.ToLower = "accept" Then

                            If CInt(VB.Val(uds.element(elementNr).value)) = 0 Then
                                breakafteraccept = True
                            End If
                            If CInt(VB.Val(uds.element(elementNr).value)) = 1 Then
                                yes = True
                            End If

                        End If

                    End If

                Next elementNr

                ' Example: if the dialog has enabled accept buttons valued 0 and 1, ACCEPT is 0.
                ' With only a button valued 1, or no accept button at all, ACCEPT is 1.
                If breakafteraccept Then
                    game.EditObj.UDSAddInput("ACCEPT", 0)
                Else
                    game.EditObj.UDSAddInput("ACCEPT", 1)
                End If

                ExecHardcodedDecision_Demand_Make(storyId, True)

            End If


            ' Story rows: every UDS key set from here on is read by
            ' ExecHardcodedDecision_BasicStory at the end of the branch. The nesting values
            ' written here are substituted into the decision texts.
            If relevantNation = 501 And evtid = startSLId_SE_Demand Then

                IO_AddClear()
                game.EditObj.UDSClearInput()

                ' The story's event type (list 191, column 3) decides what the target in column 12
                ' means: a regime id for type 2, a character id for 4, a historical unit id for 5,
                ' and a trade id for 7.
                eventType = CInt(VB.Val(game.Data.StringListObj(startSL107).GetData(0, storyId, 3)))

                game.EditObj.UDSAddInput("STORYID", storyId)
                ' Reset so a character from an earlier row cannot carry over. The type-specific
                ' blocks below choose the character.
                targetCharId = -1

                If eventType = 2 Then

                    compareValue = CInt(VB.Val(game.Data.StringListObj(startSL54).GetData2(1, 30, 2, regimeId, 0)))
                    ' If the target regime id resolves to no slot, none of the TARGET keys are
                    ' written, and a later block sets basicCheck so the decision is not executed.
                    targetRegimeSlot = game.HandyFunctionsObj.GetRegimeByID(targetZone)
                    If targetRegimeSlot > -1 Then

                        game.Data.StringListObj(eventNestingString).SetData(0, "SOURCEREGIMEID", 1, regimeId, True)
                        game.Data.StringListObj(eventNestingString).SetData(0, "TARGETREGIMEID", 1, game.Data.RegimeObj(targetRegimeSlot).id, True)

                        ' TARGETWAR becomes 1 only when the relation value is 0. The exception is
                        ' a target whose regime-list column 1 is 2 and whose dipClear entry for
                        ' this source/target pair is below 1.
                        tempRel = game.Data.RegimeObj(game.Data.Turn).RegimeRel(targetRegimeSlot)
                        sourceHighestBaseTypeAtWar = CInt(VB.Val(game.Data.StringListObj(startSLRegimes).GetData(0, game.Data.RegimeObj(targetRegimeSlot).id, 1)))
                        ' Example: with relation 0, column 1 = 2 and dipClear 0, TARGETWAR is 0.
                        ' With the same values but dipClear 1, TARGETWAR is 1. With relation 1,
                        ' TARGETWAR is always 0.
                        If tempRel = 0 And sourceHighestBaseTypeAtWar = 2 And CInt(VB.Val(game.Data.StringListObj(startSL48).GetData3(0, regimeId, 1, game.Data.RegimeObj(targetRegimeSlot).id, 2, "dipClear", 3))) < 1 Then
                            game.Data.StringListObj(eventNestingString).SetData(0, "TARGETWAR", 1, 0, True)
                        Else

                            If tempRel = 0 Then
                                game.Data.StringListObj(eventNestingString).SetData(0, "TARGETWAR", 1, 1, True)
                            Else
                                game.Data.StringListObj(eventNestingString).SetData(0, "TARGETWAR", 1, 0, True)
                            End If
                        End If

                        targetBaseType = CInt(VB.Val(game.Data.StringListObj(startSLRegimes).GetData(0, game.Data.RegimeObj(targetRegimeSlot).id, 1)))
                        game.Data.StringListObj(eventNestingString).SetData(0, "TARGETMAJOR", 1, targetBaseType, True)
                        targetCultureID = CInt(VB.Val(game.Data.StringListObj(startSLRegimes).GetData(0, game.Data.RegimeObj(targetRegimeSlot).id, 2)))
                        targetCulture = CInt(VB.Val(game.Data.StringListObj(startSLCultures).GetData(0, targetCultureID, 1)))
                        targetSubCultureId = 0
                        ' The sub-culture column (6) is read only when Designer is 199 or higher.
                        ' Otherwise TARGETSUBCULTURE is written as 0.
                        If CInt(VB.Val(game.Data.Designer)) >= 199 Then
                            targetSubCultureId = CInt(VB.Val(game.Data.StringListObj(startSLCultures).GetData(0, targetCultureID, 6)))
                        End If
                        game.Data.StringListObj(eventNestingString).SetData(0, "TARGETSUBCULTURE", 1, targetSubCultureId, True)
                        game.Data.StringListObj(eventNestingString).SetData(0, "TARGETCULTURE", 1, targetCulture, True)
                        game.Data.StringListObj(eventNestingString).SetData(0, "TARGETCULTUREID", 1, targetCultureID, True)

                        ' The source regime's culture is resolved the same way as the target's:
                        ' regime-list column 2 gives the culture id, and culture-list column 1
                        ' gives the culture.
                        cultureID = CInt(VB.Val(game.Data.StringListObj(startSLRegimes).GetData(0, regimeId, 2)))
                        culture = CInt(VB.Val(game.Data.StringListObj(startSLCultures).GetData(0, cultureID, 1)))
                        game.Data.StringListObj(eventNestingString).SetData(0, "CULTURE", 1, culture, True)
                        game.Data.StringListObj(eventNestingString).SetData(0, "CULTUREID", 1, cultureID, True)

                        numValue = targetRegimeSlot

                        game.Data.StringListObj(eventNestingString).SetData(0, "TARGETREGIMESLOT", 1, numValue, True)
                        ' game.Data.Turn is the slot of the regime whose turn it is, so it serves
                        ' as the source slot.
                        numValue = game.Data.Turn

                        game.Data.StringListObj(eventNestingString).SetData(0, "SOURCEREGIMESLOT", 1, numValue, True)

                        numValue = sourceZone
                        game.Data.StringListObj(eventNestingString).SetData(0, "SOURCEZONEID", 1, numValue, True)
                        ' Zone names come from list 123, column 7, keyed by zone id.
                        textValue = game.Data.StringListObj(startSL23).GetData(0, numValue, 7)
                        game.Data.StringListObj(eventNestingString).SetData(0, "SOURCEZONENAME", 1, textValue, True)


                        textValue = game.Data.RegimeObj(game.Data.Turn).Name
                        game.Data.StringListObj(eventNestingString).SetData(0, "SOURCEREGIMENAME", 1, textValue, True)
                        textValue = game.Data.RegimeObj(targetRegimeSlot).Name

                        game.Data.StringListObj(eventNestingString).SetData(0, "TARGETREGIMENAME", 1, textValue, True)
                        game.Data.StringListObj(eventNestingString).SetData(0, "TARGETNATIONNAME", 1, textValue, True)

                        ' The target regime id is passed as both the owner and the instance for
                        ' this leader lookup. A result of 0 or less falls back to the fixed phrase
                        ' below.
                        leaderId = Helper_GetCharacterId(targetZone, 11, targetZone, 0, -1)

                        If leaderId > 0 Then

                            charName = game.Data.StringListObj(startSL30).GetData(0, leaderId, 4)
                            jobTitle = Helper_GetCharacterJobTitle(leaderId, False, False)
                            game.Data.StringListObj(eventNestingString).SetData(0, "TARGETLEADER", 1, jobTitle & " " & charName, True)
                        Else
                            game.Data.StringListObj(eventNestingString).SetData(0, "TARGETLEADER", 1, "an unknown leader", True)
                        End If

                        ' Regime-list columns 8, 9 and 10 supply the target's nation, national and
                        ' national-leader texts.
                        textValue = game.Data.StringListObj(startSLRegimes).GetData(0, game.Data.RegimeObj(targetRegimeSlot).id, 8)
                        game.Data.StringListObj(eventNestingString).SetData(0, "TARGETNATION", 1, textValue, True)
                        textValue = game.Data.StringListObj(startSLRegimes).GetData(0, game.Data.RegimeObj(targetRegimeSlot).id, 9)
                        game.Data.StringListObj(eventNestingString).SetData(0, "TARGETNATIONAL", 1, textValue, True)
                        textValue = game.Data.StringListObj(startSLRegimes).GetData(0, game.Data.RegimeObj(targetRegimeSlot).id, 10)
                        game.Data.StringListObj(eventNestingString).SetData(0, "TARGETNATIONALLEADER", 1, textValue, True)

                    End If
                End If


                If eventType = 1 Then
                    ' For type 1 the target is a row key in list 184. That row's column 1 is the
                    ' key into list 188 for the organisation name.
                    sourceID = CInt(VB.Val(game.Data.StringListObj(startSL54).GetData(0, targetZone, 1)))
                    textValue = game.Data.StringListObj(startSL60).GetData(0, sourceID, 1)
                    game.Data.StringListObj(eventNestingString).SetData(0, "ORGNAME", 1, textValue, True)

                End If

                If eventType = 3 Then

                    textValue = game.Data.StringListObj(startSL23).GetData(0, targetZone, 7)
                    game.Data.StringListObj(eventNestingString).SetData(0, "ZONENAME", 1, textValue, True)

                End If

                ' basicCheck set to True blocks execution of the chosen decision at the end of the
                ' branch. The blocks below set it when the target is missing or invalid.
                basicCheck = False

                If eventType = 4 Then
                    If targetZone > 0 Then

                        jobTitle = game.EventRelatedObj.Helper_GetCharacterJobTitle(targetZone, False, False)
                        charName = game.Data.StringListObj(startSL30).GetData(0, targetZone, 4)
                        game.Data.StringListObj(eventNestingString).SetData(0, "CHARNAME", 1, jobTitle & " " & charName, True)
                        targetCharId = targetZone
                        ' A type-4 character whose column 26 equals the current regime's id sets
                        ' the block flag.
                        tempId = CInt(VB.Val(game.Data.StringListObj(startSL30).GetData(0, targetCharId, 26)))
                        If tempId = game.Data.RegimeObj(game.Data.Turn).id Then
                            basicCheck = True
                        End If

                    End If

                End If

                If eventType = 5 Then
                    game.Data.StringListObj(eventNestingString).SetData(0, "HISID", 1, targetZone, True)
                    ' The historical id is turned into a historical-unit index and then into a
                    ' unit. UNITNAME is written only if a unit exists.
                    hisUnitId = game.HandyFunctionsObj.GetHistoricalUnitByID(targetZone)
                    historicalPerson = game.HandyFunctionsObj.GetUnitByHistorical(hisUnitId)

                    If historicalPerson > -1 Then
                        textValue = game.Data.UnitObj(historicalPerson).Name
                        game.Data.StringListObj(eventNestingString).SetData(0, "UNITNAME", 1, textValue, True)
                    End If

                End If

                If eventType = 7 Then

                    game.Data.StringListObj(eventNestingString).SetData(0, "TRADEID", 1, targetZone, True)

                End If

                textValue = game.Data.RegimeObj(game.Data.Turn).Name
                game.Data.StringListObj(eventNestingString).SetData(0, "REGIMENAME", 1, textValue, True)


                ' NATION is always the literal "nation", so texts containing <NATION> get that
                ' word.
                textValue = "nation"
                game.Data.StringListObj(eventNestingString).SetData(0, "NATION", 1, textValue, True)

                ' Character selection per type. Type 0 or below uses the mode-8 lookup, which is
                ' also the general fallback below.
                If eventType <= 0 Then
                    targetCharId = Helper_GetCharacterId(regimeId, 8, 0, 0, -1)
                End If

                If eventType = 1 Then
                    targetCharId = Helper_GetCharacterId(regimeId, 5, targetZone, 0, -1)
                End If

                If eventType = 2 Then

                    ' Type 2 tries the list-184 value matched on 30 and then on 32 for this
                    ' regime, and uses the first positive one. If neither yields a character above
                    ' 0, it falls back to mode 8.
                    compareValue = CInt(VB.Val(game.Data.StringListObj(startSL54).GetData2(1, 30, 2, regimeId, 0)))
                    If compareValue > 0 Then
                        targetCharId = Helper_GetCharacterId(regimeId, 5, compareValue, -1, -1)
                    Else

                        compareValue = CInt(VB.Val(game.Data.StringListObj(startSL54).GetData2(1, 32, 2, regimeId, 0)))
                        If compareValue > 0 Then
                            targetCharId = Helper_GetCharacterId(regimeId, 5, compareValue, -1, -1)
                        End If

                    End If

                    If targetCharId < 1 Then
                        targetCharId = Helper_GetCharacterId(regimeId, 8, 0, 0, -1)
                    End If

                    ' The type-2 target is re-resolved here. An unknown regime id blocks execution
                    ' even though a character was found.
                    targetRegimeSlot = game.HandyFunctionsObj.GetRegimeByID(targetZone)
                    If targetRegimeSlot <= -1 Then
                        basicCheck = True
                    End If
                End If

                If eventType = 3 Then

                    targetCharId = Helper_GetCharacterId(regimeId, 10, targetZone, 0, -1)
                End If

                If eventType = 4 Then
                    targetCharId = targetZone
                End If

                If eventType = 5 Then
                    ' Type 5 blocks execution when the historical unit or its unit is missing.
                    ' Otherwise it uses the first commander of the target, and mode 8 if that
                    ' returns -1.
                    targetUnit = game.HandyFunctionsObj.GetHistoricalUnitByID(targetZone)
                    If targetUnit > -1 Then

                        sourceUnit = game.HandyFunctionsObj.GetUnitByHistorical(targetUnit)

                        targetCharId = -1

                        If sourceUnit > -1 Then
                            targetCharId = Helper_GetFirstCommander(targetZone)
                            If targetCharId = -1 Then
                                targetCharId = Helper_GetCharacterId(regimeId, 8, 0, 0, -1)
                            End If
                        Else
                            basicCheck = True
                        End If
                    Else
                        basicCheck = True
                    End If
                End If

                usesPolitics = False
                politicalHead = -1

                ' The mode-8 character is kept in targetMain so it can be recognised below and
                ' replaced.
                politicalHead = Helper_GetCharacterId(regimeId, 8, 0, 0, -1)
                targetMain = politicalHead

                If Helper_PolticsEnabled() Then

                    ' With politics enabled, the strongest character found, if any, becomes the
                    ' political head.
                    strongestCharId = republicaObj.Helper_GetCharacterIdForCompu(regimeId)

                    If strongestCharId > -1 Then
                        usesPolitics = True
                        politicalHead = strongestCharId
                    End If

                    ' Only a target that is exactly the default character is swapped. Example:
                    ' default 12 and strongest 40 turn a target of 12 into 40, but a target of 7
                    ' stays 7.
                    If targetCharId = targetMain And politicalHead > 0 And politicalHead <> targetMain Then
                        targetCharId = politicalHead
                    End If

                End If

                ' Only a value of exactly -1 falls back to the political head. Types 0 or below
                ' and 5 can still end here after their own fallbacks.
                If targetCharId = -1 Then
                    targetCharId = politicalHead
                End If

                ' INSTANCEID and INSTANCE2ID pass the raw columns 12 and 13, whatever they mean
                ' for this event type.
                game.EditObj.UDSAddInput("CHARID", targetCharId)
                game.EditObj.UDSAddInput("INSTANCEID", targetZone)
                game.EditObj.UDSAddInput("INSTANCE2ID", sourceZone)


                If eventType = 1 Then
                    game.Data.StringListObj(eventNestingString).SetData(0, "ORGID", 1, targetZone, True)
                End If

                If eventType = 3 Then
                    game.Data.StringListObj(eventNestingString).SetData(0, "ZONEID", 1, targetZone, True)
                End If

                If eventType = 7 Then
                    game.Data.StringListObj(eventNestingString).SetData(0, "TRADEID", 1, targetZone, True)
                End If


                ' REGIMEID and REGID both carry the regime id, so texts and logic can use either
                ' key.
                game.Data.StringListObj(eventNestingString).SetData(0, "CHARID", 1, targetCharId, True)
                game.Data.StringListObj(eventNestingString).SetData(0, "REGIMEID", 1, regimeId, True)
                game.Data.StringListObj(eventNestingString).SetData(0, "REGID", 1, regimeId, True)

                If targetCharId > 0 Then

                    ' charName receives the job title and jobTitle receives the name. The combined
                    ' CHARNAME is still the title followed by the name, and it overwrites any
                    ' value set for type 4.
                    charName = game.EventRelatedObj.Helper_GetCharacterJobTitle(targetCharId, False, False)
                    jobTitle = game.Data.StringListObj(startSL30).GetData(0, targetCharId, 4)

                    charName = charName & " " & jobTitle
                    game.Data.StringListObj(eventNestingString).SetData(0, "CHARNAME", 1, charName, True)


                End If

                ' Prerequisite rows in list 260 are matched by story id in column 0. Column 2 is a
                ' guard condition, column 5 a logic string to run, and column 4 a text checked for
                ' a trade placeholder.
                basicPrerequisite = False

                For prereqRow = 0 To game.Data.StringListObj(timeP1).Length
                    evtid = CInt(VB.Val(game.Data.StringListObj(timeP1).Data(prereqRow, 0)))
                    If evtid = storyId Then

                        addre = game.Data.StringListObj(timeP1).Data(prereqRow, 2)
                        localhm = game.Data.StringListObj(timeP1).Data(prereqRow, 5)
                        fs = game.Data.StringListObj(timeP1).Data(prereqRow, 4)

                        condVal = True
                        ' A guard condition is evaluated only when column 5 has logic to run. A
                        ' result below 1 skips that logic but does not block the story.
                        If localhm.Length > 0 Then

                            If addre.Length > 1 Then
                                logicResult = CheckLogicStringStart(game.Data.StringListObj(targetState).ID, game.Data.StringListObj(eventNestingString).ID, addre, 0, Nothing)
                                If logicResult < 1 Then
                                    condVal = False
                                End If

                            End If

                            If condVal Then
                                ' The logic runs with the nesting values already written above,
                                ' and before the decisions are filtered, so the decision
                                ' conditions are checked after it.
                                ExecSetLogic(game.Data.StringListObj(targetState).ID, game.Data.StringListObj(eventNestingString).ID, localhm, 0, "")
                            End If
                        End If

                        ' A prerequisite text that contains <TRADEID> (in any case) blocks
                        ' execution when the TRADEID nesting value is below 1.
                        If fs Is Nothing = False Then
                            If fs.Length > 0 Then
                                If InStr(fs.ToLower, "<TRADEID>".ToLower) > 0 Then
                                    tempId = CInt(VB.Val(game.Data.StringListObj(eventNestingString).GetData(0, "TRADEID", 1)))
                                    If tempId < 1 Then
                                        basicCheck = True
                                    End If
                                End If
                            End If
                        End If


                    End If
                Next

                ' Collects every affordable decision with a weight. choiceId stays 0 unless an
                ' affordable row has a relation flag of 1 or more; the last such row wins.
                choiceId = 0
                decArray = New SimpleList
                ' Decision rows in list 261 are matched by story id in column 1. Column 0 is the
                ' decision id, 2 the condition, 3 the text, and 4 the relation flag.
                For decisionRow = 0 To game.Data.StringListObj(timeP2).Length
                    rowStoryId = CInt(VB.Val(game.Data.StringListObj(timeP2).Data(decisionRow, 1)))
                    If rowStoryId = storyId Then

                        ' The affordability flag is reset for each decision, so one decision's
                        ' failed cost cannot exclude the next.
                        lastInstanceBasic = True

                        decisionId = CInt(VB.Val(game.Data.StringListObj(timeP2).Data(decisionRow, 0)))

                        addre = game.Data.StringListObj(timeP2).Data(decisionRow, 2)

                        condVal = True
                        If addre.Length > 1 Then
                            logicResult = CheckLogicStringStart(game.Data.StringListObj(targetState).ID, game.Data.StringListObj(eventNestingString).ID, addre, 0, Nothing)
                            If logicResult < 1 Then
                                condVal = False
                            End If

                        End If

                        If condVal Then

                            decisionText = game.Data.StringListObj(timeP2).Data(decisionRow, 3)

                            ' Each nesting key is substituted as <KEY>, for example a row
                            ' TARGETREGIMENAME holding a regime name replaces every
                            ' <TARGETREGIMENAME>.
                            For nestRow = 0 To game.Data.StringListObj(eventNestingString).Length 'sub with replacements

                                elementString = game.Data.StringListObj(eventNestingString).Data(nestRow, 0)
                                elerep = game.Data.StringListObj(eventNestingString).Data(nestRow, 1)

                                If InStr(decisionText, "<" & elementString & ">") > 0 Then
                                    decisionText = decisionText.Replace("<" & elementString & ">", elerep)

                                End If

                            Next nestRow

                            decisionText = Helper_Lookup(decisionText)

                            output = ""
                            lastInstanceBasic = True

                            ' Cost rows in list 262 are matched by decision id in column 0. Column
                            ' 2 names the resource and column 3 gives the amount.
                            For elementnumb = 0 To game.Data.StringListObj(u2).Length

                                If CInt(VB.Val(game.Data.StringListObj(u2).Data(elementnumb, 0))) = decisionId Then

                                    cond = game.Data.StringListObj(u2).Data(elementnumb, 2)

                                    en = game.Data.StringListObj(u2).Data(elementnumb, 3)

                                    ' An amount counts as a plain number only if it survives the
                                    ' Val/ToString round trip. For example, "40" stays 40, while
                                    ' "040" or any expression text is evaluated as a logic string
                                    ' instead.
                                    percMinMod = CInt(VB.Val(en))
                                    If percMinMod.ToString <> en Then
                                        percMinMod = CheckLogicStringStart(game.Data.StringListObj(targetState).ID, game.Data.StringListObj(eventNestingString).ID, en, 0, Nothing)
                                    End If

                                    ' The resource "PP" is compared with the regime's ResPts. Any
                                    ' other non-empty name is looked up for this regime in list
                                    ' 210, column 2. Either shortfall makes the decision
                                    ' unaffordable.
                                    If cond = "PP" Then
                                        If game.Data.RegimeObj(game.Data.Turn).ResPts < percMinMod Then
                                            lastInstanceBasic = False
                                        End If
                                    Else
                                        If cond.Length > 0 Then
                                            If CInt(VB.Val(game.Data.StringListObj(startSL24).GetData2(0, regimeId, 1, cond, 2))) < percMinMod Then
                                                lastInstanceBasic = False
                                            End If
                                        End If
                                    End If

                                    If cond.Length > 0 Then
                                        If output.Length > 1 Then
                                            output = output & ", "
                                        End If

                                        output = output & percMinMod.ToString & " " & cond
                                    End If

                                End If

                            Next elementnumb


                            If lastInstanceBasic Then

                                ' A relation flag of 1 or more selects this decision as the
                                ' default choice, which preferBest can still override.
                                relId = CInt(VB.Val(game.Data.StringListObj(timeP2).Data(decisionRow, 4)))
                                If relId >= 1 Then

                                    choiceId = decisionId


                                End If

                                ' Weight = similarity + 1000 + a small random term, plus 999999
                                ' when the relation flag is 2. For example, similarity 20 gives
                                ' 1020 plus the random term, or 1000019 plus it with flag 2, which
                                ' puts flagged decisions far ahead in any weight ordering.
                                compareValue = Helper_GetSimilarityWithDecision(targetCharId, decisionId)
                                If relId = 2 Then
                                    compareValue = compareValue + 999999
                                End If

                                decArray.Add(decisionId, compareValue + 1000 + RandyNumber.Next(1, 3), 0, 0, 0, 0, 0, True, False)

                            End If

                        End If
                    End If
                Next decisionRow

                ' Character column 48 and column 20 each drive an independent random test. A
                ' higher column-20 value makes the first test rarer, and a higher column-48 value
                ' makes the second more likely.
                preferBest = False

                compareValue = CInt(VB.Val(game.Data.StringListObj(startSL30).GetData(0, targetCharId, 48)))
                sourceID = CInt(VB.Val(game.Data.StringListObj(startSL30).GetData(0, targetCharId, 20)))

                If RandyNumber.Next(0, 100) > sourceID Then
                    preferBest = True
                End If

                If RandyNumber.Next(0, 100) < compareValue Then
                    preferBest = True
                End If


                ' When preferred, the first entry after ReverseSort is taken. This replaces any
                ' relation-flag choice made in the loop. Counter is the last index, so -1 means no
                ' affordable decision.
                If preferBest And decArray.Counter > -1 Then
                    decArray.ReverseSort()
                    choiceId = decArray.Id(0)
                End If

                ' If nothing has been chosen yet, one affordable decision is drawn at random,
                ' weighted by the values added above.
                If choiceId = 0 And decArray.Counter > -1 Then
                    tempId = decArray.GetRandomIdbasedOnWeight()
                    choiceId = tempId
                End If

                ' The decision is executed only when a choice exists and no block flag was raised.
                ' At that point the UDS input holds STORYID, CHARID, INSTANCEID, INSTANCE2ID and
                ' CHOICE.
                If choiceId > 0 And Not basicCheck Then

                    game.EditObj.UDSAddInput("CHOICE", choiceId.ToString, False)
                    ExecHardcodedDecision_BasicStory(storyId, True)

                End If

            End If

        Next

        ' Removes every row from the front until the list is empty, so rows handled in this call
        ' are not processed again on the next call.
        Do Until game.Data.StringListObj(startSL106).Length < 0
            game.Data.StringListObj(startSL106).RemoveRow(0)
        Loop

    End Sub


End Class
