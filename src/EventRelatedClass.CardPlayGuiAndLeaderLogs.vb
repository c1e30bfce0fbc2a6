' Resolves a played action card into a spoken report and log entries, plus two small helpers that
' format a leader's name and append leader log rows. Hardcoded_Gui_CardPlay reads the card's row
' from an SE_Data table and picks the character who speaks. It writes facts about the source
' regime, any targeted regime and any targeted zone into the shared DynamicStrings variable list.
' Only after that does it test and run the rows of a report table against those variables. The
' matching texts are condensed, placeholders are filled, and the result goes to the video-com
' screen for human players and into the card event log.
Imports System.Web

Partial Public Class EventRelatedClass

    Public Sub Hardcoded_Gui_CardPlay(feedback As Integer)
        '##VERSION##20100

        Dim localStrings As String = "SE_Data"
        ' Each handle below is resolved from a fixed number in the SE_Data library via
        ' CheckStringlistID, then turned into a StringListObj index by GetStringListByID.
        Dim logId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        Dim regid = game.Data.RegimeObj(game.Data.Turn).id
        Dim targetRegId As Integer = -1

        Dim dynamicModStrings As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 191, 0, 0))
        Dim actionCardiCounts As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 260, 0, 0))
        Dim actionCategories As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 261, 0, 0))
        Dim cardEventData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 497, 0, 0))

        Dim cardEvents As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 262, 0, 0))
        Dim eventCharacters As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 263, 0, 0))

        Dim localEvents As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 265, 0, 0))
        Dim terrains As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 266, 0, 0))
        Dim aiCards_cardCategories As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 275, 0, 0))
        Dim aiCards As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 210, 0, 0))
        Dim zoneBorders As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 157, 0, 0))
        Dim regimeRelations As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 204, 0, 0))
        Dim personRelations As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 196, 0, 0))
        Dim zoneData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 123, 0, 0))
        Dim characterJobs As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 148, 0, 0))
        Dim characterCategories As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 144, 0, 0))
        Dim dynamicModStrings_val As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 184, 0, 0))
        Dim dynamicModStrings_val_owner As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 188, 0, 0))
        Dim DynamicStrings As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 169, 0, 0))
        Dim DynamicModifiers As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 168, 0, 0))
        Dim playcardActionsEvents As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 277, 0, 0))
        Dim playcardActionsPersonal As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 278, 0, 0))
        Dim playcardActionsLaw As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 279, 0, 0))
        Dim playcardActionsHubs As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 276, 0, 0))
        Dim culturesData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 306, 0, 0))
        Dim dynVar As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 143, 0, 0))

        ' DoCardSlot picks the card slot the current regime is playing. That card's TempVar0 is
        ' the key used to find its row in the card action table.
        Dim currentCardId As Integer = game.Data.RegimeObj(game.Data.Turn).ActionCard(game.EditObj.DoCardSlot)
        Dim dynVarData As Integer = game.Data.ActionCardObj(currentCardId).TempVar0

        Dim ignorePersonRelToAffect As Boolean() = New Boolean(game.Data.RegimeCounter) {}

        Dim charPark As Integer


        ' Retrieve data
        Dim findRow As Integer = game.Data.StringListObj(playcardActionsEvents).FindRow(0, dynVarData)

        ' cardType comes from column 0, the same column FindRow matched dynVarData on, so it holds
        ' that key again; it is used later to build the log headline.
        Dim cardType As Integer = CInt(Val(game.Data.StringListObj(playcardActionsEvents).Data(findRow, 0)))
        Dim cardLogic As String = game.Data.StringListObj(playcardActionsEvents).Data(findRow, 1)
        Dim cardEventToTriggerId As Integer = CInt(Val(game.Data.StringListObj(playcardActionsEvents).Data(findRow, 2)))
        Dim cardSubType As Integer = CInt(Val(game.Data.StringListObj(playcardActionsEvents).Data(findRow, 3)))
        Dim cardTextHeadline As String = game.Data.StringListObj(playcardActionsEvents).Data(findRow, 4)
        Dim cardInitiator As Integer = CInt(Val(game.Data.StringListObj(playcardActionsEvents).Data(findRow, 5)))
        Dim eventImage As String = game.Data.StringListObj(playcardActionsEvents).Data(findRow, 6)
        Dim cardTextType As Integer = CInt(Val(game.Data.StringListObj(playcardActionsEvents).Data(findRow, 7)))

        Dim cardAIEffect As String = game.Data.StringListObj(playcardActionsEvents).Data(findRow, 8)
        Dim cardAIDamage As String = game.Data.StringListObj(playcardActionsEvents).Data(findRow, 9)
        Dim traitCheck As Integer = CInt(Val(game.Data.StringListObj(playcardActionsEvents).Data(findRow, 10)))
        Dim cardAreaSelectType As Integer = CInt(Val(game.Data.StringListObj(playcardActionsEvents).Data(findRow, 13)))
        Dim cardInitiatorFallback As Integer = CInt(Val(game.Data.StringListObj(playcardActionsEvents).Data(findRow, 14)))

        ' cardTextType is kept under a second name because it also decides which report lists
        ' receive the extra card text: 1 goes to foreign affairs, 2 goes to foreign affairs and
        ' the zone log.
        Dim addToList As Integer = cardTextType

        ' Setup Trigger logs
        game.Data.StringListObj(DynamicStrings).SetData(0, "REGIMEID", 1, regid, True)
        game.Data.StringListObj(DynamicStrings).SetData(0, "REGID", 1, regid, True)

        game.Data.StringListObj(DynamicStrings).SetData(0, "SOURCEREGIMEID", 1, regid, True)

        Dim regimeIsAI As Integer = 0
        If game.Data.RegimeObj(game.Data.Turn).AI = True Then
            regimeIsAI = 1
        End If
        game.Data.StringListObj(DynamicStrings).SetData(0, "SOURCEAI", 1, regimeIsAI, True)

        game.Data.StringListObj(DynamicStrings).SetData(0, "SOURCEREGIMESLOT", 1, game.Data.Turn, True)
        game.Data.StringListObj(DynamicStrings).SetData(0, "ROUND", 1, game.Data.Round, True)


        '### Set Trigger char ###

        Dim cardInitiatorCatId As Integer = CInt(Val(game.Data.StringListObj(dynamicModStrings_val).GetData2(1, cardInitiator, 2, regid, 0)))
        Dim cardInitiatorCategory As Integer = CInt(Val(game.Data.StringListObj(dynamicModStrings_val_owner).GetData(0, cardInitiator, 2)))

        Dim currentSelectedCharParkOwner As Integer = -1

        ' Fall back to the alternative initiator
        If cardInitiatorCatId < 1 Then
            cardInitiatorCatId = CInt(Val(game.Data.StringListObj(dynamicModStrings_val).GetData2(1, cardInitiatorFallback, 2, regid, 0)))
            cardInitiatorCategory = CInt(Val(game.Data.StringListObj(dynamicModStrings_val_owner).GetData(0, cardInitiatorFallback, 2)))
        End If

        charPark = -1

        ' Category type 1 looks the character up with mode 5 and type 2 with mode 9, both by the
        ' category id. Any other type takes mode 8 with 0.
        If cardInitiatorCategory = 1 Then
            charPark = Helper_GetCharacterId(regid, 5, cardInitiatorCatId, -1, -1)
        ElseIf cardInitiatorCategory = 2 Then
            charPark = Helper_GetCharacterId(regid, 9, cardInitiatorCatId, -1, -1)
        Else
            ' Just get a hero in that spot
            charPark = Helper_GetCharacterId(regid, 8, 0, -1, -1)
        End If

        ' For AI regimes the chosen character is replaced by the mode 11 lookup, and its id is
        ' published as CHARID.
        If game.Data.RegimeObj(game.Data.Turn).AI = True Then
            charPark = Helper_GetCharacterId(regid, 11, -1, -1, -1)
            game.Data.StringListObj(DynamicStrings).SetData(0, "CHARID", 1, charPark, True)
        End If
        ' If no character is found, the method returns here without showing a report, writing a
        ' log row or clearing DoCardSlot and AreaSlot.
        If charPark <= -1 Then charPark = Helper_GetCharacterId(regid, 8, 0, -1, -1)

        'fallback
        If charPark = -1 Then Exit Sub


        ' Special Hardcodes PRE trigger
        If cardTextType = 2 Then
            ' Defend against threat
            Dim currentZone As Integer = CInt(Val(game.Data.StringListObj(DynamicStrings).GetData(0, "ZONEID", 1)))
            Dim ZoneOwnerChar As Integer = Helper_GetCharacterId(regid, 10, currentZone, -1, -1)
            If ZoneOwnerChar > 0 And cardInitiator < 1 Then
                charPark = ZoneOwnerChar
            End If
        End If

        ' For type 4 the targeted character comes from TARGETCHARID. That id also turns on the
        ' TARGETCHARNAME lookup below.
        If cardTextType = 4 Then
            currentSelectedCharParkOwner = CInt(Val(game.Data.StringListObj(DynamicStrings).GetData(0, "TARGETCHARID", 1)))
        End If

        ' For type 0 the zone owner takes over as speaker whenever a zone above 0 is set and an
        ' owner above 0 is found.
        If cardTextType = 0 Then
            Dim currentZone As Integer = CInt(Val(game.Data.StringListObj(DynamicStrings).GetData(0, "ZONEID", 1)))

            If currentZone > 0 Then
                Dim ZoneOwnerChar As Integer = Helper_GetCharacterId(regid, 10, currentZone, -1, -1)
                If ZoneOwnerChar > 0 Then
                    charPark = ZoneOwnerChar
                End If
            End If

        End If


        If charPark = -1 Then charPark = Helper_GetCharacterId(regid, 8, 0, -1, -1)


        ' ### Targetting ###

        If currentSelectedCharParkOwner > -1 Then
            Dim CardTargetCharFName As String = game.Data.StringListObj(personRelations).GetData(0, currentSelectedCharParkOwner, 2)
            Dim CardTargetCharLName As String = game.Data.StringListObj(personRelations).GetData(0, currentSelectedCharParkOwner, 3)
            Dim CardTargetCharPark As String = game.Data.StringListObj(personRelations).GetData(0, currentSelectedCharParkOwner, 4)
            Dim CardTargetCharJobTitle As String = Helper_GetCharacterJobTitle(currentSelectedCharParkOwner, False, False)

            ' Display names join column 3 and column 4 of the person table with a space; column 2
            ' is read but not part of the name.
            Dim CardTargetCharName As String = CardTargetCharLName + " " + CardTargetCharPark
            game.Data.StringListObj(DynamicStrings).SetData(0, "TARGETCHARNAME", 1, CardTargetCharName, True)
        End If

        Dim CardCharFName As String = game.Data.StringListObj(personRelations).GetData(0, charPark, 2)
        Dim CardCharLName As String = game.Data.StringListObj(personRelations).GetData(0, charPark, 3)
        Dim CardCharPark As String = game.Data.StringListObj(personRelations).GetData(0, charPark, 4)
        Dim CardCharJobTitle As String = Helper_GetCharacterJobTitle(charPark, False, False)

        Dim CardCharName As String = CardCharLName + " " + CardCharPark

        game.Data.StringListObj(DynamicStrings).SetData(0, "CHARNAME", 1, CardCharName, True)


        ' LocalTempText is cleared so that text left by earlier logic runs does not leak into this
        ' card's report.
        Me.localTempText = ""
        Dim targetRegimeId As Integer = -1
        targetRegId = -1


        '### Track Nation - Targetting
        If cardTextType = 1 Or cardTextType = 2 Then
            If game.SelectX > -1 Then targetRegimeId = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).Regime
            If targetRegimeId > -1 Then
                Dim provTargetRegAIVal As Integer = 0
                If game.Data.RegimeObj(targetRegimeId).AI = True Then
                    provTargetRegAIVal = 1
                End If

                game.Data.StringListObj(DynamicStrings).SetData(0, "TARGETAI", 1, provTargetRegAIVal, True)
                game.Data.StringListObj(DynamicStrings).SetData(0, "TARGETREGIMEID", 1, game.Data.RegimeObj(targetRegimeId).id, True)
                game.Data.StringListObj(DynamicStrings).SetData(0, "TARGETREGIMESLOT", 1, targetRegimeId, True)
                game.Data.StringListObj(DynamicStrings).SetData(0, "TARGETREGIMENAME", 1, game.Data.RegimeObj(targetRegimeId).Name, True)
                game.Data.StringListObj(DynamicStrings).SetData(0, "TARGETNATIONNAME", 1, game.Data.RegimeObj(targetRegimeId).Name, True) ' Note: Legacy linking.
                game.Data.StringListObj(DynamicStrings).SetData(0, "REGIMENAME", 1, game.Data.RegimeObj(game.Data.Turn).Name, True)

                ' The culture id is column 2 of the target's dynVar row, keyed by regime id.
                ' Culture and subculture then come from culturesData, and subculture is read only
                ' when Designer is 199 or more, otherwise 0.
                Dim provTargetRegCultureId As Integer = CInt(Val(game.Data.StringListObj(dynVar).GetData(0, game.Data.RegimeObj(targetRegimeId).id, 2)))
                Dim provTargetRegCulture As Integer = CInt(Val(game.Data.StringListObj(culturesData).GetData(0, provTargetRegCultureId, 1)))
                Dim provTargetRegSubCulture As Integer = 0
                If CInt(Val(game.Data.Designer)) >= 199 Then
                    provTargetRegSubCulture = CInt(Val(game.Data.StringListObj(culturesData).GetData(0, provTargetRegCultureId, 6)))
                End If
                ' Culture
                game.Data.StringListObj(DynamicStrings).SetData(0, "TARGETSUBCULTURE", 1, provTargetRegSubCulture, True)
                game.Data.StringListObj(DynamicStrings).SetData(0, "TARGETCULTURE", 1, provTargetRegCulture, True)
                game.Data.StringListObj(DynamicStrings).SetData(0, "TARGETCULTUREID", 1, provTargetRegCultureId, True)

                ' AI Patron
                provTargetRegCultureId = CInt(Val(game.Data.StringListObj(dynVar).GetData(0, game.Data.RegimeObj(targetRegimeId).id, 13)))
                game.Data.StringListObj(DynamicStrings).SetData(0, "TARGETREGIMEAIID", 1, provTargetRegCultureId, True)

                Dim provTargetRegisWar As Integer = game.Data.RegimeObj(game.Data.Turn).RegimeRel(targetRegimeId)
                Dim ExtAtkNoWarCasus As Integer
                ExtAtkNoWarCasus = CInt(Val(game.Data.StringListObj(dynVar).GetData(0, game.Data.RegimeObj(targetRegimeId).id, 1)))

                ' TARGETWAR
                If provTargetRegisWar = 0 And ExtAtkNoWarCasus = 2 And CInt(Val(game.Data.StringListObj(aiCards_cardCategories).GetData3(0, regid, 1, game.Data.RegimeObj(targetRegimeId).id, 2, "dipClear", 3))) < 1 Then
                    game.Data.StringListObj(DynamicStrings).SetData(0, "TARGETWAR", 1, 0, True)
                ElseIf provTargetRegisWar = 0 Then
                    game.Data.StringListObj(DynamicStrings).SetData(0, "TARGETWAR", 1, 1, True)
                Else
                    game.Data.StringListObj(DynamicStrings).SetData(0, "TARGETWAR", 1, 0, True)
                End If

                targetRegId = game.Data.RegimeObj(targetRegimeId).id


                ' Get Nr of influenced chars
                Dim nrOfInfluencedChars As Integer = 0

                Dim charToAffectValues As New SimpleList()
                For q = 0 To game.Data.StringListObj(zoneData).Length
                    Dim zoneId As Integer = CInt(Val(game.Data.StringListObj(zoneData).Data(q, 0)))
                    Dim currentZoneRegimeId As Integer = CInt(Val(game.Data.StringListObj(zoneData).Data(q, 8)))

                    ' ### TARGET REGION PROCEDURE ###
                    If currentZoneRegimeId = targetRegId Then
                        For t = 0 To game.Data.StringListObj(zoneBorders).Length
                            Dim terrId As Integer = CInt(Val(game.Data.StringListObj(zoneBorders).Data(t, 0)))
                            Dim terr1 As Integer = CInt(Val(game.Data.StringListObj(zoneBorders).Data(t, 1)))
                            If zoneId = terrId Then
                                ' Get owner of this zone
                                Dim charHexParkSlot As Integer = CInt(Val(game.Data.StringListObj(zoneBorders).Data(t, 1)))
                                Dim regimeOwnerSlot As Integer = CInt(Val(game.Data.StringListObj(zoneData).GetData(0, charHexParkSlot, 8)))

                                ' Count bordering zones owned by this regime
                                If regimeOwnerSlot = regid Then
                                    If charToAffectValues.FindNr(charHexParkSlot, -1, -1, -1, -1, -1) = -1 Then
                                        charToAffectValues.Add(charHexParkSlot, 1, terrId, 0, 0, 0, 0, True, False)
                                    Else
                                        charToAffectValues.AddWeight(charHexParkSlot, 1, 0, 0, 0, 0, 0, True, False, False)
                                    End If
                                    nrOfInfluencedChars += 1
                                End If

                            ElseIf zoneId = terr1 Then
                                Dim charHexParkSlot As Integer = CInt(Val(game.Data.StringListObj(zoneBorders).Data(t, 0)))
                                Dim regimeOwnerSlot As Integer = CInt(Val(game.Data.StringListObj(zoneData).GetData(0, charHexParkSlot, 8)))

                                ' Count bordering zones owned by this regime
                                If regimeOwnerSlot = regid Then
                                    If charToAffectValues.FindNr(charHexParkSlot, -1, -1, -1, -1, -1) = -1 Then
                                        charToAffectValues.Add(charHexParkSlot, 1, terr1, 0, 0, 0, 0, True, False)
                                    Else
                                        charToAffectValues.AddWeight(charHexParkSlot, 1, 0, 0, 0, 0, 0, True, False, False)
                                    End If
                                    nrOfInfluencedChars += 1
                                End If
                            End If
                        Next
                    End If

                Next

                game.Data.StringListObj(DynamicStrings).SetData(0, "TARGETLANDBORDER", 1, nrOfInfluencedChars, True)

            End If
        End If


        ' ### Zone Targeting
        Dim zoneTargetChar As Integer = -1
        ' Zone targeting covers every type except 0 and 4. With no hex selected, provZoneId keeps
        ' the Integer default of 0, so ZONEID becomes "0".
        If cardTextType <> 0 And cardTextType <> 4 Then
            Dim provZoneIDSearchCode As Integer = game.Data.FindLibVar("Zones", localStrings)
            Dim provZoneId As Integer
            If game.SelectX > -1 Then
                provZoneId = game.Data.MapObj(0).HexObj(game.SelectX, game.SelectY).GetHexLibVarValue(provZoneIDSearchCode)
            End If

            ' zoneTargetChar holds the zone id, not a character; it is the zone passed to
            ' Helper_ZoneLog for type 2.
            zoneTargetChar = provZoneId
            game.Data.StringListObj(DynamicStrings).SetData(0, "ZONEID", 1, provZoneId.ToString, True)
            game.Data.StringListObj(DynamicStrings).SetData(0, "ZONENAME", 1, game.Data.StringListObj(zoneData).GetData(0, provZoneId, 7), True)

        End If


        ' Reset tooltip thingy
        IO_AddClear()


        Dim CardReportEvents As New SimpleStringList()
        ' ### Select report list
        Dim ReportEventsList As Integer

        ' Cards with an area value use the personal list when the targeted regime is AI. Otherwise
        ' they use the law list when cardAreaSelectType is 1, or else the personal list. Cards
        ' with no area value always use the personal list.
        If game.Data.ActionCardObj(currentCardId).AreaValue > 0 Then
            If targetRegimeId > -1 AndAlso game.Data.RegimeObj(targetRegimeId).AI = True Then
                ReportEventsList = playcardActionsPersonal
            Else
                If cardAreaSelectType = 1 Then
                    ReportEventsList = playcardActionsLaw
                Else
                    ReportEventsList = playcardActionsPersonal
                End If
            End If
        Else
            ReportEventsList = playcardActionsPersonal
        End If

        ' Now do Loop
        Dim logicFilter As String = "[" + dynVarData.ToString + "]"
        Dim additionalCardTextTemp As String = ""

        For q = 0 To game.Data.StringListObj(ReportEventsList).Length
            Dim cMPtsAddCheck As String = game.Data.StringListObj(ReportEventsList).Data(q, 0)

            If InStr(cMPtsAddCheck, logicFilter) > 0 Then
                Dim cMPtsAddLogic As String = game.Data.StringListObj(ReportEventsList).Data(q, 1)
                Dim cMPtsAddLogicAllowed As Boolean = True

                ' A logic string of one character or less counts as no condition, so the row is
                ' allowed. Longer strings must evaluate to at least 1.
                If cMPtsAddLogic.Length > 1 Then
                    If CheckLogicStringStart(game.Data.StringListObj(DynamicModifiers).ID, game.Data.StringListObj(DynamicStrings).ID, cMPtsAddLogic, 0, Nothing) < 1 Then
                        cMPtsAddLogicAllowed = False
                    End If
                End If

                If cMPtsAddLogicAllowed = True Then
                    ' Columns: 2 is logic run for its side effects, 3 the report text, 4 the talk
                    ' code, 5 the grouping value, 7 extra card text and 8 a stop flag.
                    Dim cMPtsAddText As String = game.Data.StringListObj(ReportEventsList).Data(q, 2)
                    Dim cMPtsAddValue As Integer = CInt(Val(game.Data.StringListObj(ReportEventsList).Data(q, 5)))
                    Dim DynamicModifierTextString As Integer = CInt(Val(game.Data.StringListObj(ReportEventsList).Data(q, 4)))
                    Dim dataTextString As String = game.Data.StringListObj(ReportEventsList).Data(q, 3)
                    Dim dynamicModIGEffect As Integer = CInt(Val(game.Data.StringListObj(ReportEventsList).Data(q, 8)))
                    Dim additionalCardText As String = game.Data.StringListObj(ReportEventsList).Data(q, 7)


                    ' ExecSetLogic may leave text in LocalTempText, which then replaces the
                    ' <LOCALTEMPTEXT> marker in this row's report text. It is cleared straight
                    ' after so the next row starts empty.
                    If cMPtsAddText.Length > 1 Then
                        Me.LocalTempText = ""
                        Me.ExecSetLogic(game.Data.StringListObj(DynamicModifiers).ID, game.Data.StringListObj(DynamicStrings).ID, cMPtsAddText, 0, "")
                        If Me.LocalTempText.Length > 0 Then
                            If InStr(dataTextString, "<LOCALTEMPTEXT>") > 0 Then
                                dataTextString = dataTextString.Replace("<LOCALTEMPTEXT>", Me.LocalTempText)
                            End If
                            Me.LocalTempText = ""
                        End If
                    End If

                    ' Only rows with a talk code above 0 enter the report pool. Extra card text in
                    ' column 7 is collected either way.
                    If DynamicModifierTextString > 0 Then
                        CardReportEvents.Add(dataTextString, cMPtsAddValue, DynamicModifierTextString, 0, 0, 0, 0, True, False)
                    End If

                    ' Add additional card text
                    If additionalCardText.Length > 1 Then
                        If additionalCardTextTemp.Length > 0 Then additionalCardTextTemp += vbNewLine
                        additionalCardTextTemp += additionalCardText
                    End If

                    ' Setting q past any list length ends the loop, so no row after this one is
                    ' considered.
                    If dynamicModIGEffect = 1 Then q = 9999999
                End If
            End If
        Next

        ' Fill in Start effect vars
        If additionalCardTextTemp.Length > 1 Then
            For q = 0 To game.Data.StringListObj(DynamicStrings).Length
                Dim PreloadedVarName As String = game.Data.StringListObj(DynamicStrings).Data(q, 0)
                Dim PreloadedVarText As String = game.Data.StringListObj(DynamicStrings).Data(q, 1)
                If InStr(additionalCardTextTemp, "<" + PreloadedVarName + ">") > 0 Then
                    additionalCardTextTemp = additionalCardTextTemp.Replace("<" + PreloadedVarName + ">", PreloadedVarText)
                End If
            Next
            If addToList = 1 Then
                Helper_AddDetailedReport(DetailType.ForeignAffairs, -1, additionalCardTextTemp, targetRegId)
            ElseIf addToList = 2 Then
                Helper_AddDetailedReport(DetailType.ForeignAffairs, -1, additionalCardTextTemp, targetRegId)
                Helper_ZoneLog(zoneTargetChar, additionalCardTextTemp, LogType.EnemyCovertOps, -1, 0)
            End If
        End If


        Dim cardEventResult As Integer = -1

        ' Condense char report effects
        Dim currentEventReportCheck As String = ""
        ' Sorted entries are consumed from the front, and consecutive entries sharing the same
        ' positive value form one group. The character's talk code then picks one text from each
        ' group. For values 5, 5, 3 the two 5s form one group and the 3 its own, giving two
        ' paragraphs. An entry that does not fit is left in place and starts the next group.
        If CardReportEvents.Counter > -1 Then
            CardReportEvents.SortHighSpeed()
            Dim condensedCharReportEvents As New SimpleStringList()
            While CardReportEvents.Counter > -1
                Dim reportAdded As Boolean = False
                If cardEventResult = -1 Or (cardEventResult = CardReportEvents.Weight(0) And CardReportEvents.Weight(0) > 0) Then
                    ' Inside a group the weight is the row's talk code, so FindWeight can map the
                    ' chosen code back to its text. A code of -1 makes the group produce no text.
                    condensedCharReportEvents.Add(CardReportEvents.Id(0), CardReportEvents.Data1(0), 0, 0, 0, 0, 0, True, False)
                    cardEventResult = CardReportEvents.Weight(0)

                    CardReportEvents.RemoveNr(0)
                    reportAdded = True
                End If

                If CardReportEvents.Counter = -1 Or reportAdded = False Then
                    If condensedCharReportEvents.Counter > -1 Then
                        Dim textCode As Integer = Helper_GetCharacterTalkCode(condensedCharReportEvents, charPark)

                        cardEventResult = -1
                        If textCode > -1 Then
                            Dim resultPark As Integer = condensedCharReportEvents.FindWeight(textCode)
                            If currentEventReportCheck.Length > 0 Then currentEventReportCheck = currentEventReportCheck + vbNewLine + vbNewLine
                            currentEventReportCheck = currentEventReportCheck + condensedCharReportEvents.Id(resultPark)
                        End If

                        condensedCharReportEvents = New SimpleStringList()
                    End If
                End If


            End While
        End If

        ' Reset tooltip thingy
        IO_AddClear()

        ' ### Zone owner as character
        If cardTextType = 0 Then
            Dim currentZone As Integer = CInt(Val(game.Data.StringListObj(DynamicStrings).GetData(0, "ZONEID", 1)))
            If currentZone > 0 Then
                charPark = Helper_GetCharacterId(regid, 10, currentZone, -1, -1)
                Dim tempCurrentZoneN As String = game.Data.StringListObj(zoneData).GetData(0, currentZone, 7)
                game.Data.StringListObj(DynamicStrings).SetData(0, "ZONENAME", 1, tempCurrentZoneN, True)
            End If
        End If

        If charPark = -1 Then charPark = Helper_GetCharacterId(regid, 8, 0, -1, -1)

        CardCharFName = game.Data.StringListObj(personRelations).GetData(0, charPark, 2)
        CardCharLName = game.Data.StringListObj(personRelations).GetData(0, charPark, 3)
        CardCharPark = game.Data.StringListObj(personRelations).GetData(0, charPark, 4)
        CardCharJobTitle = Helper_GetCharacterJobTitle(charPark, False, False)

        CardCharName = CardCharLName + " " + CardCharPark

        Dim eventResultValue As Integer = CInt(Val(game.Data.StringListObj(DynamicStrings).GetData(0, "RESULT", 1)))

        ' Any text still in LocalTempText at this point is appended as a separate paragraph.
        If Me.LocalTempText.Length > 0 Then
            currentEventReportCheck += vbNewLine
            currentEventReportCheck += vbNewLine
            currentEventReportCheck += Me.LocalTempText
            currentEventReportCheck += vbNewLine
        End If

        ' Fill in report vars
        For q = 0 To game.Data.StringListObj(DynamicStrings).Length
            Dim ReportVarName As String = game.Data.StringListObj(DynamicStrings).Data(q, 0)
            Dim ReportVarText As String = game.Data.StringListObj(DynamicStrings).Data(q, 1)
            If InStr(currentEventReportCheck, "<" + ReportVarName + ">") > 0 Then
                currentEventReportCheck = currentEventReportCheck.Replace("<" + ReportVarName + ">", ReportVarText)
            End If
        Next


        ' ### Publishing event
        currentEventReportCheck = Helper_Lookup(currentEventReportCheck)


        ' Only human players get the sound, portrait, text and buttons. For AI turns the report is
        ' built but only logged if the conditions below allow.
        If game.Data.RegimeObj(game.Data.Turn).AI = False Then
            Helper_PlayWav_Acknowledged(charPark, False)
            Helper_Vidcom_Setup(charPark, False)
            Helper_Vidcom_Text(currentEventReportCheck, False)
            helper_vidcom_buttons(Nothing, False)

        End If
        ' Clearing both slots ends the card play, so the same card is not resolved again.
        game.EditObj.AreaSlot = -1

        game.EditObj.DoCardSlot = -1


        ' RESULT is reset to 0 so the next card starts without this card's outcome.
        game.Data.StringListObj(DynamicStrings).SetData(0, "RESULT", 1, 0, False)

        ' Log rows are written only for human players and only when the event list resolved to an
        ' index above 0.
        If cardEventData > 0 AndAlso game.Data.RegimeObj(game.Data.Turn).AI = False Then
            Dim provTrigRegId As Integer = regid
            Dim provTrigRegRound As Integer = game.Data.Round
            Dim provTrigRegInitiatorType As Integer = 1
            Dim provTrigRegInitiator As Integer = cardType
            ' Column 1 of the row keyed by cardType gives the text quoted in the headline.
            Dim provTrigRegInformation As String = "Played '" + game.Data.StringListObj(playcardActionsEvents).GetData(0, cardType, 1) + "'"
            Dim provTrigRegLongInfo As String = currentEventReportCheck

            Dim provTriggerType As Integer = -1
            Dim provTriggerSubType As Integer

            ' Trigger type and subtype by cardTextType: 2 gives 3 with the zone, 3 gives 6 with
            ' HISID, 5 gives 5 with HISID, 4 gives 4 with the target character, and 0 gives 0.
            ' Type 1 keeps -1, and the subtype stays 0 when not set.
            If cardTextType = 2 Then
                provTriggerType = 3
                provTriggerSubType = CInt(Val(game.Data.StringListObj(DynamicStrings).GetData(0, "ZONEID", 1)))
            ElseIf cardTextType = 3 Then
                provTriggerType = 6
                provTriggerSubType = CInt(Val(game.Data.StringListObj(DynamicStrings).GetData(0, "HISID", 1)))
            ElseIf cardTextType = 5 Then
                provTriggerType = 5
                provTriggerSubType = CInt(Val(game.Data.StringListObj(DynamicStrings).GetData(0, "HISID", 1)))
            ElseIf cardTextType = 4 Then
                provTriggerType = 4
                provTriggerSubType = CInt(Val(game.Data.StringListObj(DynamicStrings).GetData(0, "TARGETCHARID", 1)))
            ElseIf cardTextType = 0 Then
                provTriggerType = 0
            End If

            ' Only the first eight columns are filled; the rest of the row is padded with empty
            ' strings.
            game.Data.StringListObj(cardEventData).AddRowWithData(provTrigRegId.ToString, provTrigRegRound.ToString, provTrigRegInitiatorType.ToString, provTrigRegInitiator.ToString, provTrigRegInformation, provTrigRegLongInfo, provTriggerType.ToString, provTriggerSubType.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")

        End If

    End Sub

    ''' <summary>
    ''' Builds a leader's display name from columns 3 and 4 of the person table, joined by a space.
    ''' With insertJob the job title is put in front, so columns "A" and "B" with title "T" give "T
    ''' A B".
    ''' </summary>
    Public Function GetLeaderName(charId As Integer, insertJob As Boolean) As String

        Dim cardText As String = ""

        Dim localStrings As String = "SE_Data"
        Dim personRelations As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings, 196, 0, 0))
        Dim cardCharFName As String = game.Data.StringListObj(personRelations).GetData(0, charId, 3)
        Dim cardCharPark As String = game.Data.StringListObj(personRelations).GetData(0, charId, 4)
        Dim cardCharJobTitle As String = Helper_GetCharacterJobTitle(charId, True, False)

        cardText = cardCharFName + " " + cardCharPark
        If insertJob Then cardText = cardCharJobTitle + " " + cardText

        Return cardText
    End Function

    ''' <summary>
    ''' Appends a row to SE_Data list 198 with the character id, the current round, type "2", "0"
    ''' and the text. A final period is added when missing, so "Promoted" becomes "Promoted." and an
    ''' empty text becomes ".".
    ''' </summary>
    Public Sub AddLeaderLog(charId As Integer, logText As String)

        Dim localStrings2 As String = "SE_Data"
        Dim cardEvents As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings2, 198, 0, 0))

        If Right(logText, 1) <> "." Then logText += "."

        game.Data.StringListObj(cardEvents).AddRowWithData(charId.ToString, game.Data.Round.ToString, "2", "0", logText)

    End Sub

    ''' <summary>
    ''' Same as AddLeaderLog, except the row is written with type "3" instead of "2".
    ''' </summary>
    Public Sub AddLeaderTempLog(charId As Integer, logText As String)

        Dim localStrings2 As String = "SE_Data"
        Dim cardEvents As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(localStrings2, 198, 0, 0))

        If Right(logText, 1) <> "." Then logText += "."

        game.Data.StringListObj(cardEvents).AddRowWithData(charId.ToString, game.Data.Round.ToString, "3", "0", logText)

    End Sub

End Class
