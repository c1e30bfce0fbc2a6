' Builds a screen that lists the current regime's open accepted demands and the promises it has
' made, each with its deadline, the rounds left and, for known kinds of goal, the regime's current
' value for that measure. The one method first reads a set of regime statistics from the regime
' data list, then makes two passes over the story rows. The first pass gathers demands, whose
' column 8 is a positive key into the promise data. The second pass gathers the regime's own
' promises, whose column 8 is -1. Each pass's text is drawn as its own block, its returned height
' moves the vertical position down, and Helper_TextExtro closes the screen.
Partial Public Class EventRelatedClass

    Sub ExecHardcodedStory_Demand_Overview(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim stringlistIdIO As Integer
        ' Each list handle is found in two steps: CheckStringlistID takes a group name and a
        ' number, and GetStringListByID turns its result into an index usable with
        ' game.Data.StringListObj; the numbers are used as they stand.
        stringlistIdIO = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim stringlistIdSE As String = "SE_Data"
        Dim TriggerArrayListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistIdSE, 144, 0, 0))
        Dim TriggerDataListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistIdSE, 148, 0, 0))
        Dim TriggerParameterListDataListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistIdSE, 184, 0, 0))
        Dim TriggerParameterListArrayListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistIdSE, 188, 0, 0))
        Dim RegimeStoryArrayListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistIdSE, 160, 0, 0))
        Dim PromiseDataListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistIdSE, 200, 0, 0))
        Dim StoryArrayListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistIdSE, 398, 0, 0))
        Dim RegimeDataListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistIdSE, 210, 0, 0))
        Dim techLevel As Integer
        Dim adminLevel As Integer
        Dim cultureLevel As Integer
        Dim percentageSoldiers As Integer
        Dim percentageWorkers As Integer
        Dim averageSecurity As Integer
        Dim averageHealth As Integer
        Dim averageEntertainment As Integer
        Dim averageEducation As Integer
        Dim averageQOL As Integer
        Dim levelsResearch As Integer
        Dim levelsIndustry As Integer
        Dim levelsMining As Integer
        Dim levelsPrivate As Integer
        Dim levelsGrandMonuments As Integer
        Dim averageMorale As Integer
        Dim averagePopHapiness As Integer
        Dim averageWorkerHapiness As Integer
        Dim countMapHex As Integer
        Dim countVP As Integer
        Dim countBP As Integer
        Dim countLeaders As Integer
        Dim countPeaceRegimes As Integer
        Dim averageDipRelation As Integer
        Dim averageLongtermCasualties As Integer
        Dim turnCounter As Integer
        ' regimeNr is the id of the regime whose turn it is. It is the row key for every read from
        ' RegimeDataListId, and each story row's column 0 is matched against it.
        Dim regimeNr As Integer = game.Data.RegimeObj(game.Data.Turn).id
        ' This resolves the same list as the earlier RegimeStoryArrayListId, with the same
        ' arguments, but through the DrawMod.TGame objects instead of game.
        RegimeStoryArrayListId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(stringlistIdSE, 160, 0, 0))
        Dim MovementDataListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistIdSE, 289, 0, 0))
        Dim DemandJSON As String
        Dim CharacterTraitsListDataListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistIdSE, 191, 0, 0))
        Dim CharacterDataListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistIdSE, 196, 0, 0))
        Dim CharacterTraitsArrayListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistIdSE, 204, 0, 0))
        CharacterTraitsListDataListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistIdSE, 191, 0, 0))
        CharacterDataListId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistIdSE, 196, 0, 0))
        Dim DemandDataListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringlistIdSE, 123, 0, 0))
        ' DemandJSON is read from the demand data list, using instance1id as the row key and 7 as
        ' the column.
        DemandJSON = game.Data.StringListObj(DemandDataListId).GetData(0, instance1id, 7)

        ' The three level values are stored as a whole part and a fraction field, and are combined
        ' as whole*100 + fraction so that two decimals fit in an integer. For example, techLevel
        ' "3" with techLevelFraction "45" gives 345, which the text later shows as 3.45.
        techLevel = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "techLevel", 2)) * 100) + CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "techLevelFraction", 2)))
        adminLevel = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "adminLevel", 2)) * 100) + CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "adminLevelFraction", 2)))
        cultureLevel = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "cultureLevel", 2)) * 100) + CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "cultureLevelFraction", 2)))
        ' The other statistics are read as single fields; Val parses the text to a Double and CInt
        ' rounds it to an Integer, taking ties to the even number.
        percentageSoldiers = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "percentageSoldiers", 2)))
        percentageWorkers = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "percentageWorkers", 2)))
        averageSecurity = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "averageSecurity", 2)))
        averageHealth = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "averageHealth", 2)))
        averageEntertainment = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "averageEntertainment", 2)))
        averageEducation = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "averageEducation", 2)))
        averageQOL = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "averageQOL", 2)))
        levelsResearch = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "levelsResearch", 2)))
        levelsIndustry = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "levelsIndustry", 2)))
        levelsMining = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "levelsMining", 2)))
        levelsPrivate = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "levelsPrivate", 2)))
        levelsGrandMonuments = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "levelsGrandMonuments", 2)))
        averageMorale = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "averageMorale", 2)))
        averagePopHapiness = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "averagePopHapiness", 2)))
        averageWorkerHapiness = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "averageWorkerHapiness", 2)))
        countMapHex = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "countMapHex", 2)))
        countVP = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "countVP", 2)))
        countBP = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "countBP", 2)))
        countLeaders = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "countLeaders", 2)))
        countPeaceRegimes = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "countPeaceRegimes", 2)))
        averageDipRelation = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "averageDipRelation", 2)))
        averageLongtermCasualties = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "averageLongtermCasualties", 2)))
        countBP = CInt(Val(game.Data.StringListObj(RegimeDataListId).GetData2(0, regimeNr, 1, "countBP", 2)))

        Dim result As String
        Dim result2 As Integer
        Dim i As Integer
        Dim j As Integer
        Dim f As Integer
        Dim g As Integer
        Dim h As Integer
        Dim line As Integer
        Dim [type] As Integer
        Dim deadline As Integer
        Dim Ed As Integer
        Dim trs As Integer
        Dim st As Integer
        Dim Sd As String
        Dim Sd2 As String
        Dim command As Integer
        Dim it As Integer
        Dim it2 As Integer
        Dim ia As Integer
        Dim ia2 As Integer
        Dim tl As Integer
        Dim tr As Integer
        Dim filled As Integer
        Dim Ld As Integer
        Dim d As String
        Dim l As SimpleList
        Dim e As String
        Dim u As Integer
        Dim status As Integer
        Dim iv As Integer
        Dim truefalse As Boolean
        Dim m As String
        Dim xi As Integer
        Dim fk As Integer
        Dim buf As Integer
        Dim b_ As String
        Dim bl As Integer


        Dim CharacterId2 As Integer
        Dim CharacterName2 As String
        Dim CharacterGender2 As String
        Dim CharacterSpecies2 As String
        Dim CharacterRaceClass As String
        Dim CharacterRangeInfo As String

        l = New SimpleList()
        Call IO_AddHidden("STORYID", storyId)
        ' The character id found here is the row key for the name, gender and species reads from
        ' columns 2, 3 and 4 of the character data list, and it is also stored hidden as CHARID.
        CharacterId2 = Helper_GetCharacterId(regimeNr, 8, -1, 0, -1)

        Call IO_AddHidden("CHARID", CharacterId2)
        CharacterName2 = game.Data.StringListObj(CharacterDataListId).GetData(0, CharacterId2, 2)
        CharacterGender2 = game.Data.StringListObj(CharacterDataListId).GetData(0, CharacterId2, 3)
        CharacterSpecies2 = game.Data.StringListObj(CharacterDataListId).GetData(0, CharacterId2, 4)
        CharacterRaceClass = Helper_GetCharacterJobTitle(CharacterId2, False, False)

        Call IO_AddHidden("INSTANCE1ID", instance1id)
        result = "Overview of Demands & Promises"
        ' The title goes through Helper_TextIntro, and line starts at 100 as the y position of the
        ' first body block drawn below it.
        Call Helper_TextIntro(result, 0, -1, 0)
        line = 100

        ' result builds up the text of one block at a time. filled becomes 1 when the first pass
        ' finds demands and 2 when it finds none.
        result = "Sir," & vbCrLf
        filled = 0


        ' Pass f = 1 gathers accepted demands and pass f = 2 gathers promises. d is cleared for
        ' each pass so the entries of one pass don't carry into the next.
        For f = 1 To 2
            result = result & vbCrLf
            d = ""
            For i = 0 To game.Data.StringListObj(StoryArrayListId).Length
                ' Column 0 holds the owning regime and column 9 the status. Only rows that belong
                ' to the current regime and have status 0 are listed.
                Ed = Val(game.Data.StringListObj(StoryArrayListId).Data(i, 0))
                status = Val(game.Data.StringListObj(StoryArrayListId).Data(i, 9))
                If Ed = regimeNr And status = 0 Then
                    [type] = Val(game.Data.StringListObj(StoryArrayListId).Data(i, 1))
                    deadline = Val(game.Data.StringListObj(StoryArrayListId).Data(i, 5))
                    ' Ed is reused here for column 8. A positive value marks a demand and is the
                    ' key into the promise data; -1 marks a promise. Rows with 0 or with negative
                    ' values other than -1 appear in neither pass.
                    Ed = Val(game.Data.StringListObj(StoryArrayListId).Data(i, 8))
                    If (Ed > 0 And f = 1) Or (Ed = -1 And f = 2) Then
                        ' These are reset for every row, so a type code that none of the checks
                        ' below matches leaves m empty and the entry gets no progress sentence.
                        result2 = 0
                        m = ""
                        truefalse = False
                        ' Each type code picks one of the statistics read above and a unit suffix.
                        ' For example, type 21 shows averageSecurity followed by " points".
                        If [type] = 11 Then
                            result2 = percentageSoldiers
                            m = "%"
                        End If
                        If [type] = 12 Then
                            result2 = percentageWorkers
                            m = "%"
                        End If
                        If [type] = 21 Then
                            result2 = averageSecurity
                            m = " points"
                        End If
                        If [type] = 22 Then
                            result2 = averageHealth
                            m = " points"
                        End If
                        If [type] = 23 Then
                            result2 = averageEntertainment
                            m = " points"
                        End If
                        If [type] = 24 Then
                            result2 = averageEducation
                            m = " points"
                        End If
                        If [type] = 25 Then
                            result2 = averageQOL
                            m = " points"
                        End If
                        If [type] = 31 Then
                            result2 = levelsResearch
                            m = " levels"
                        End If
                        If [type] = 32 Then
                            result2 = levelsMining
                            m = " levels"
                        End If
                        If [type] = 33 Then
                            result2 = levelsIndustry
                            m = " levels"
                        End If
                        If [type] = 34 Then
                            result2 = levelsPrivate
                            m = " levels"
                        End If
                        If [type] = 41 Then
                            result2 = averageMorale
                            m = "%"
                        End If
                        If [type] = 42 Then
                            result2 = averagePopHapiness
                            m = "%"
                        End If
                        If [type] = 43 Then
                            result2 = averageWorkerHapiness
                            m = "%"
                        End If
                        If [type] = 51 Then
                            result2 = countMapHex
                            m = " hexes"
                        End If
                        If [type] = 52 Then
                            ' countVP is shown divided by 10. The rounded Double is stored in the
                            ' Integer result2, so the tenths are lost: 137 becomes 13.7, which is
                            ' stored as 14.
                            result2 = Math.Round(countVP / 10, 1)
                            m = " points"
                        End If
                        If [type] = 53 Then
                            result2 = countLeaders
                            m = " Leaders"
                        End If
                        If [type] = 54 Then
                            result2 = countPeaceRegimes
                            m = " Regimes at Peace with"
                        End If
                        If [type] = 55 Then
                            result2 = averageDipRelation
                            m = " points"
                        End If
                        If [type] = 56 Then
                            result2 = averageLongtermCasualties
                            m = " average long term casualties"
                        End If
                        If [type] = 71 Then
                            result2 = countBP
                            m = " points"
                        End If
                        If [type] = 81 Then
                            result2 = techLevel
                            m = " level"
                            ' truefalse marks the three level types that were stored times 100, so
                            ' the progress text divides them back down to two decimals.
                            truefalse = True
                        End If
                        If [type] = 82 Then
                            result2 = cultureLevel
                            m = " level"
                            truefalse = True
                        End If
                        If [type] = 83 Then
                            result2 = adminLevel
                            m = " level"
                            truefalse = True
                        End If
                        If [type] = 92 Then
                            result2 = levelsGrandMonuments
                            m = " levels"
                        End If
                        ' Column 12 holds the wording that follows "that" in the sentence. Sd is
                        ' the demander's name, taken from column 4 of the promise data row keyed
                        ' by Ed; in the promise pass, Ed is -1 and Sd is not used.
                        Sd2 = game.Data.StringListObj(StoryArrayListId).Data(i, 12)
                        Sd = game.Data.StringListObj(PromiseDataListId).GetData(0, Ed, 4)
                        ' Every entry starts with two line breaks, so entries are separated by a
                        ' blank line, including from the heading that is put in front of d.
                        d = d & vbCrLf & vbCrLf
                        If f = 2 Then d = d & "• You promised that " & Sd2 & vbCrLf & "Deadline: Round " & deadline.ToString
                        If f = 1 Then
                            ' When the lookup returns the string "-1", the entry names no demander
                            ' and says instead that a now defunct faction made the demand.
                            If Sd <> "-1" Then d = d & "•" & Sd & " demands that " & Sd2 & vbCrLf & "Deadline: Round " & deadline.ToString
                            If Sd = "-1" Then d = d & "• Now defunct Faction demanded that " & Sd2 & vbCrLf & "Deadline: Round " & deadline.ToString
                        End If
                        ' Ld is the number of rounds until the deadline. A deadline of 12 at round
                        ' 9 gives " (3 rounds left)". A deadline of 10 at round 9 gives Ld = 1,
                        ' and so does any deadline already reached or passed, and all of these
                        ' show " (will be resolved next round!)".
                        Ld = deadline - game.Data.Round

                        If Ld <= 1 Then
                            d = d & " (will be resolved next round!)"
                        Else
                            d = d & " (" & Ld.ToString & " rounds left)"
                        End If
                        If m <> "" Then
                            If truefalse = False Then d = d & ". Current (or start of turn) progress: " & result2.ToString & m & "."
                            ' A level stored as 345 is shown as "3.45 level".
                            If truefalse = True Then d = d & ". Current (or start of turn) progress: " & Math.Round(result2 / 100, 2).ToString & m & "."
                        End If
                    End If
                End If
            Next

            ' After the first pass, the block gets either the heading plus the gathered entries or
            ' a sentence saying there are no accepted demands, and filled records which of the two
            ' was used.
            If f = 1 Then
                If d.Length > 0 Then
                    result = result & "Here is an overviews of Demands that we accepted:" & d
                    filled = 1
                Else
                    result = result & "We have not accepted any Demands at this moment."
                    filled = 2
                End If
            Else
                If d.Length > 0 Then
                    result = result & "Here is an overviews of Promises we made:" & d
                Else
                    ' Here result is replaced instead of appended to, so this message loses the
                    ' line break that was added at the start of the pass.
                    result = "We have not made any promises at this moment."
                End If
            End If
            ' Each pass is drawn at x 0 with width 800, and the height it returns moves line down,
            ' so the promises block sits under the demands block. Clearing result afterwards makes
            ' the next pass start empty.
            line = line + IO_AddTextAndReturnHeight(result, 0, line, 800, IO_ColNr.Black, IO_FontNr.Regular)
            result = ""
        Next
        ' The closing text from Helper_TextExtro is placed at the final y position, under both
        ' blocks.
        result = Helper_TextExtro(0, -1)
        Call IO_AddText(result, 0, line, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

    End Sub


End Class
