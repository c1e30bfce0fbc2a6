' Scores and sets up political factions stored in string-list tables of the game data, each
' located through CheckStringlistID and GetStringListByID under the "SE_Data" key. Two scoring
' functions walk a character's profile rows and compare each row's level with a faction's or a
' decision's level on the same profile, summing a signed product from a shared 1–6 scale. One
' routine recomputes a 0–100 value in column 5 for every faction row of a regime, using the
' faction's agenda rows and its members' hope values. Another routine generates a new faction for
' a regime. It makes a weighted random choice of base profiles, builds a unique name and
' abbreviation, and picks three values far from the existing factions. It then appends the faction
' row and its agenda rows, which the recompute routine later reads.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' Returns a signed agreement score between a character and a faction. Each profile row of the
    ''' character adds one product, so the result is 0 when the character has no rows or no row has
    ''' a level on both sides.
    ''' </summary>
    Function Helper_GetSimilarityWithFaction(charId As Integer, factionId As Integer) As Integer

        Dim tempCharId, tempFactionId, linkType As Integer
        Dim tempFactionProfile As String
        Dim factionListId As String = "SE_Data"
        Dim tempListId As Integer
        Dim tempCounter As Integer
        Dim tempSemObj As Integer
        Dim tempValue As Integer
        Dim tempOutput As Integer
        Dim tempScriptObj As Integer
        Dim genEvSylId As Integer
        Dim factionDiffListId As Integer

        tempSemObj = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(factionListId, 196, 0, 0))
        ' Rows of this table are read as character id (column 0), profile text (column 1) and the
        ' character's level on that profile (column 2).
        genEvSylId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(factionListId, 197, 0, 0))

        factionDiffListId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(factionListId, 200, 0, 0))
        tempScriptObj = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(factionListId, 201, 0, 0))
        tempOutput = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(factionListId, 202, 0, 0))

        ' A character can own several profile rows, and every matching row contributes to the sum.
        For tempCounter = 0 To game.Data.StringListObj(genEvSylId).Length
            tempCharId = Val(game.Data.StringListObj(genEvSylId).Data(tempCounter, 0))
            If tempCharId = charId Then
                tempFactionProfile = game.Data.StringListObj(genEvSylId).Data(tempCounter, 1)
                linkType = Val(game.Data.StringListObj(genEvSylId).Data(tempCounter, 2))

                Dim tempFactionId2 As Integer
                Dim personViewOfFaction As Integer

                ' Fetches the faction's level on this profile from the row whose column 0 is
                ' factionId and column 1 is the profile, returning column 2.
                tempFactionId2 = Val(game.Data.StringListObj(tempOutput).GetData2(0, factionId, 1, tempFactionProfile, 2))
                ' A level of 0 on either side means no stance, so the row adds nothing.
                If tempFactionId2 > 0 And linkType > 0 Then

                    ' Levels 1–3 form one side of the scale, 1 strongest, and 4–6 the other side,
                    ' 6 strongest. Matching sides give a positive product and opposite sides a
                    ' negative one, so each row adds between -9 and 9. For example, faction 1 with
                    ' link 2 gives 3*2=6, faction 1 with link 6 gives -3*3=-9, and faction 5 with
                    ' link 4 gives 2*1=2.
                    personViewOfFaction = 0
                    If tempFactionId2 <= 3 Then
                        If linkType <= 3 Then
                            personViewOfFaction = (4 - tempFactionId2) * (4 - linkType)
                        ElseIf linkType > 3 Then
                            personViewOfFaction = -(4 - tempFactionId2) * (linkType - 3)
                        End If
                    ElseIf tempFactionId2 > 3 Then
                        If linkType <= 3 Then
                            personViewOfFaction = -(tempFactionId2 - 3) * (4 - linkType)
                        ElseIf linkType > 3 Then
                            personViewOfFaction = (tempFactionId2 - 3) * (linkType - 3)
                        End If
                    End If
                    ' The running total starts at the Integer default of 0.
                    tempValue += personViewOfFaction


                End If

            End If
        Next

        Return tempValue
    End Function

    ''' <summary>
    ''' Same scoring as Helper_GetSimilarityWithFaction, but it compares the character's profile
    ''' levels with how a decision was voted on each profile. Each row is weighted by 10.
    ''' </summary>
    Function Helper_GetSimilarityWithDecision(charId As Integer, decId As Integer) As Integer

        Dim tempCharId, tempFactionId, linkType As Integer
        Dim tempFactionProfile As String
        Dim factionListId As String = "SE_Data"
        Dim tempListId As Integer
        Dim tempCounter As Integer
        Dim tempSemObj As Integer
        Dim tempValue As Integer
        Dim tempOutput As Integer
        Dim tempScriptObj As Integer
        Dim genEvSylId As Integer
        Dim factionDiffListId As Integer

        tempSemObj = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(factionListId, 196, 0, 0))
        genEvSylId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(factionListId, 197, 0, 0))

        ' The vote table is keyed by decision id in column 0 and profile in column 1, and holds
        ' votedFor in column 2 and the vote in column 3.
        tempScriptObj = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(factionListId, 263, 0, 0))

        For tempCounter = 0 To game.Data.StringListObj(genEvSylId).Length
            tempCharId = Val(game.Data.StringListObj(genEvSylId).Data(tempCounter, 0))
            If tempCharId = charId Then
                tempFactionProfile = game.Data.StringListObj(genEvSylId).Data(tempCounter, 1)
                linkType = Val(game.Data.StringListObj(genEvSylId).Data(tempCounter, 2))

                Dim votedFor, decType, vote As Integer

                votedFor = Val(game.Data.StringListObj(tempScriptObj).GetData2(0, decId, 1, tempFactionProfile, 2))
                vote = Val(game.Data.StringListObj(tempScriptObj).GetData2(0, decId, 1, tempFactionProfile, 3))

                ' The raw vote is used unchanged as the level unless votedFor is 1 or less and the
                ' vote is nonzero. In that case it is banded onto the 1–6 scale: 15 becomes 5, 25
                ' becomes 6, -5 becomes 3 and -25 becomes 1.
                decType = vote
                If votedFor <= 1 And vote <> 0 Then
                    If vote >= 20 Then
                        decType = 6
                    ElseIf vote >= 10 Then
                        decType = 5
                    ElseIf vote > 0 Then
                        decType = 4
                    ElseIf vote = 0 Then
                        decType = 0
                    ElseIf vote <= -20 Then
                        decType = 1
                    ElseIf vote <= -10 Then
                        decType = 2
                    ElseIf vote < 0 Then
                        decType = 3
                    End If
                End If


                Dim personViewOfFaction As Integer
                ' A level of 0 or below on either side skips the row, including a negative raw
                ' vote that was not banded.
                If decType > 0 And linkType > 0 Then

                    personViewOfFaction = 0
                    If decType <= 3 Then
                        If linkType <= 3 Then
                            personViewOfFaction = (4 - decType) * (4 - linkType)
                        ElseIf linkType > 3 Then
                            personViewOfFaction = -(4 - decType) * (linkType - 3)
                        End If
                    ElseIf decType > 3 Then
                        If linkType <= 3 Then
                            personViewOfFaction = -(decType - 3) * (4 - linkType)
                        ElseIf linkType > 3 Then
                            personViewOfFaction = (decType - 3) * (linkType - 3)
                        End If
                    End If
                    ' Weighting by 10 lets one decision row count like ten faction rows. For
                    ' example, decType 6 with linkType 6 adds 9*10=90.
                    tempValue += personViewOfFaction * 10


                End If

            End If
        Next

        Return tempValue
    End Function

    ''' <summary>
    ''' For each faction row of regimeId in the faction table, averages an agenda-based hope and the
    ''' mean hope of the faction's members. The result, clamped to 0–100, is written into column 5
    ''' of that row.
    ''' </summary>
    Sub Helper_SetInitialFactionHapiness(regimeId As Integer)
        Dim tempValue, charId, linkType As Integer
        Dim tempFactionSylId As String = "SE_Data"
        Dim factionMemberId, tempCounter, tempCounter2 As Integer
        Dim tempFactionProfile As String
        Dim factionBackupId As Integer
        Dim factionPower As Integer
        Dim tempLongInt As Integer
        Dim factionId, factionAttitude As Integer

        Dim personVotePowerId As Integer
        Dim factionListId As Integer

        Dim factionMemberList As Integer
        Dim factionDef, genEvSylId, factionSylId, factionBackupSylId, powerSylId As Integer
        Dim valueListObj As Integer
        Dim factionAttSylId As Integer
        Dim factionDiffListId As Integer
        Dim factionDiffListObj As Integer
        Dim tempHopeValue As Integer
        Dim characterHopeId As Integer
        Dim factionAgendaListId As Integer
        Dim charValueId As Integer
        Dim factionAgendaListObj, factionsSylObj, factionAttSylObj As Integer
        factionListId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempFactionSylId, 143, 0, 0))
        factionSylId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempFactionSylId, 196, 0, 0))
        factionBackupId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempFactionSylId, 306, 0, 0))
        factionBackupSylId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempFactionSylId, 310, 0, 0))
        genEvSylId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempFactionSylId, 197, 0, 0))
        characterHopeId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempFactionSylId, 340, 0, 0))
        charValueId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempFactionSylId, 210, 0, 0))
        factionDiffListId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempFactionSylId, 187, 0, 0))
        valueListObj = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempFactionSylId, 198, 0, 0))

        factionsSylObj = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempFactionSylId, 184, 0, 0))

        factionAttSylId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempFactionSylId, 190, 0, 0))
        factionDiffListObj = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempFactionSylId, 187, 0, 0))
        factionAttSylObj = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempFactionSylId, 186, 0, 0))
        factionDef = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempFactionSylId, 156, 0, 0))
        powerSylId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempFactionSylId, 364, 0, 0))
        ' Faction table: column 0 is the faction id, column 3 its regime, and column 5 receives
        ' the computed value.
        factionMemberList = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempFactionSylId, 200, 0, 0))
        factionListId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempFactionSylId, 201, 0, 0))
        factionAgendaListId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempFactionSylId, 202, 0, 0))


        For tempCounter = 0 To game.Data.StringListObj(factionMemberList).Length
            factionMemberId = Val(game.Data.StringListObj(factionMemberList).Data(tempCounter, 0))
            linkType = Val(game.Data.StringListObj(factionMemberList).Data(tempCounter, 3))
            personVotePowerId = Val(game.Data.StringListObj(factionMemberList).Data(tempCounter, 5))
            factionPower = Val(game.Data.StringListObj(factionMemberList).Data(tempCounter, 6))
            ' Only factions whose column 3 equals regimeId are recomputed, and every other row is
            ' left as it is.
            If linkType = regimeId Then

                Dim currentFactionHopeTotal, currentFactionHopeCount As Integer
                currentFactionHopeTotal = 0
                currentFactionHopeCount = 0
                ' Agenda rows hold faction id (column 0), profile (column 1) and level (column 2).
                For tempLongInt = 0 To game.Data.StringListObj(factionAgendaListId).Length
                    factionId = Val(game.Data.StringListObj(factionAgendaListId).Data(tempLongInt, 0))
                    If factionId = factionMemberId Then
                        tempFactionProfile = game.Data.StringListObj(factionAgendaListId).Data(tempLongInt, 1)
                        factionAttitude = Val(game.Data.StringListObj(factionAgendaListId).Data(tempLongInt, 2))
                        ' Only levels 4–6 count. Subtracting 3 turns them into weights 1–3, so a
                        ' level-6 agenda weighs three times a level-4 one.
                        If factionAttitude >= 4 Then
                            factionAttitude -= 3

                            Dim tempFactionHope, refChange, reference As Integer
                            ' The regime's hope on this agenda profile comes from column 2 of the
                            ' row matching regimeId and the profile.
                            tempFactionHope = Val(game.Data.StringListObj(charValueId).GetData2(0, regimeId, 1, tempFactionProfile, 2))

                            ' In round 0 the hope is forced to the neutral 33, which maps to
                            ' exactly 50 below.
                            If game.Data.Round = 0 Then
                                tempFactionHope = 33
                            End If
                            reference = 50
                            refChange = reference
                            ' Maps hope onto 0–100 around 50, clamped at hope 10 and hope 90. Hope
                            ' 20 gives 50-50*13/23≈21.7, stored as 22 after Integer conversion.
                            ' Hope 60 gives 50+50*27/57≈73.7, stored as 74.
                            If tempFactionHope < 33 Then
                                refChange = reference - reference * (Math.Min(23, 33 - tempFactionHope) / 23)
                            ElseIf tempFactionHope > 33 Then
                                refChange = reference + reference * (Math.Min(57, tempFactionHope - 33) / 57)
                            End If


                            ' Weighted sum. Dividing by the summed weights below gives a weighted
                            ' mean.
                            currentFactionHopeTotal += (refChange * factionAttitude)
                            currentFactionHopeCount += factionAttitude


                        End If

                    End If
                Next

                Dim characterHope, factionRef, characterHopeCount As Integer
                characterHope = 0
                characterHopeCount = 0
                ' Member rows: column 5 is the regime, column 13 the faction and column 20 the
                ' hope value that gets averaged.
                For tempCounter2 = 0 To game.Data.StringListObj(factionSylId).Length
                    charId = Val(game.Data.StringListObj(factionSylId).Data(tempCounter2, 0))
                    factionRef = Val(game.Data.StringListObj(factionSylId).Data(tempCounter2, 5))
                    factionId = Val(game.Data.StringListObj(factionSylId).Data(tempCounter2, 13))
                    tempHopeValue = Val(game.Data.StringListObj(factionSylId).Data(tempCounter2, 20))
                    If factionRef = regimeId And factionId = factionMemberId Then


                        characterHope += tempHopeValue
                        characterHopeCount += 1
                    End If
                Next
                ' A faction without qualifying agenda rows counts as a neutral 50, which also
                ' avoids dividing by zero.
                If currentFactionHopeCount = 0 Then
                    currentFactionHopeTotal += 50
                    currentFactionHopeCount = 1
                End If
                ' The Integer result rounds: a total of 150 over a weight of 4 is 37.5 and is
                ' stored as 38.
                currentFactionHopeTotal = currentFactionHopeTotal / currentFactionHopeCount

                ' A faction with no members of this regime also defaults to 50.
                If characterHopeCount = 0 Then
                    characterHope += 50
                    characterHopeCount = 1
                End If
                characterHope = characterHope / characterHopeCount

                ' Both halves count equally. For example, 74 and 40 give 57.
                Dim hopeValueChange As Integer = (currentFactionHopeTotal + characterHope) / 2

                ' Member hopes are not bounded by this code, so the average is clamped to 0–100
                ' before storing.
                hopeValueChange = Math.Max(0, Math.Min(hopeValueChange, 100))
                ' Written back as text into the same faction row that the outer loop is visiting.
                game.Data.StringListObj(factionMemberList).Data(tempCounter, 5) = hopeValueChange.ToString

            End If
        Next

    End Sub

    ''' <summary>
    ''' Appends a new faction for regimeId. The faction is built from one or two base profiles of
    ''' the base table, chosen by weight from the regime characters' profile levels. fixedProfile
    ''' forces the base row whose column 6 matches it. aiFactionId above 0 limits the choice to base
    ''' rows with that group in column 8, and otherwise only base rows without a group are used.
    ''' </summary>
    Sub Helper_AddFaction(regimeId As Integer, Optional fixedProfile As String = "", Optional aiFactionId As Integer = -1)

        Dim characterId, charId, linkType, factionAttitude, factionId, tempFactionScore As Integer
        Dim tempCounter, tempFactionScore2 As Integer
        Dim tempFactionProfile As String
        Dim attitudeTowardFaction As Integer
        Dim tempFactionSylId As String = "SE_Data"
        Dim factionMemberId, charValue, characterHope, factionSyl2Id, WeightRating, factionAgenda1, factionAgenda2, tempListNum As Integer
        Dim groupNumber, outputValue As Integer

        Dim weightListObj As SimpleStringList


        Dim tmpString, valueText1, valueText2, valueText3 As String
        Dim tempCounter2, factionListId, tempHopeValue, personVotePowerId As Integer
        Dim factionMemberList, factionFullSylId As Integer
        Dim factionSylObj, factionSyl2Obj, factionSyl2ActObj As Integer
        Dim factionDiffListId, factionBelefiObj, factionBelefiVarId, factionSharedValueId, characterHopeId As Integer
        Dim agente1, agente2, agente3, tempVal, tempVal2 As Integer
        Dim deltaObj, scriptListObj, factionAttitudemObj As Integer
        Dim tempScriptObj, factiongenerationObj, factionMemberObj As Integer
        Dim name1, name2, name3, tmpProfile As String
        Dim attitude1, attitude2, attitude3 As Integer
        Dim factionSyl2BackObj, factionAgendaListId, factionAttLink, charValueId, valueListObj, factionAttSylId, factionDiffListObj, factionListObj As Integer
        Dim factionAttSylObj As Integer
        Dim factionMemberList2, factionTotal, factionDef, linksObtained, linkTotal, outputValue2 As Integer
        Dim factionAgendaList, powerSylId, factionHope, factionsSylObj, factionAggrobj, factionDefObj, HopeValue As Integer
        Dim factionAgendaListObj, factionSylObj_temp, factionMemberList2_temp, charVal1, charVal2 As Integer
        Dim factionMemberSylId, factionMemberList_temp, factionsSylObj2, tempListId As Integer
        Dim factiongeneralSylId As Integer
        Dim factionSylId, factionBackupId, factionBackupSylId, genEvSylId, reference, factionGroupInt, tempRegimeId As Integer
        Dim memberCounter, distanceTotal, newFactionId As Integer
        Dim outputString1, outputString2 As String
        Dim strVal, strVal2, count, countValue, tempRoll, num As Integer

        Dim someValue, tempVal46, keepGenerating, keepGenerating3, maxFactionTotalSize As Integer
        Dim keepGoing, keepGenerating2, storedValue, totalValues, totalValues2 As Boolean
        Dim groupNumberTotal, tempList, weightingList As SimpleList
        Dim memberCharObj, friendCharObj, politicalFriendCharObj As CharacterClass
        Dim targetFriendFactionObj As FactionClass = Nothing
        Dim newFactionObj As FactionClass = Nothing
        Dim targetFriendCharObj As CharacterClass = Nothing
        Dim tempHope, tempImportance As Integer
        Dim factionAggro, factionDefence, factionHopeListObj, factionFaith, factionAggression As Integer
        Dim tempInt1, tempInt2 As Integer
        Dim factionSoldier1, factionSoldier2 As String
        Dim tempStr, tempStr2, tempFaction1Agenda1, tempFaction1Agenda2, tempFac2Id1, tempFac2Id2, vote1, vote2 As String
        Dim maxTotal, maxWeGot, totalDis, totalVote, goDeeper As Integer
        Dim tempGroupList As SimpleList

        factionListId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempFactionSylId, 143, 0, 0))
        factionSylId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempFactionSylId, 196, 0, 0))
        factionBackupId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempFactionSylId, 306, 0, 0))
        factionBackupSylId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempFactionSylId, 310, 0, 0))
        genEvSylId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempFactionSylId, 197, 0, 0))
        characterHopeId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempFactionSylId, 340, 0, 0))
        charValueId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempFactionSylId, 210, 0, 0))
        factionDiffListId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempFactionSylId, 187, 0, 0))
        valueListObj = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(tempFactionSylId, 198, 0, 0))


        factionsSylObj = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempFactionSylId, 184, 0, 0))

        factionAttSylId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempFactionSylId, 190, 0, 0))
        factionDiffListObj = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempFactionSylId, 187, 0, 0))
        factionAttSylObj = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempFactionSylId, 186, 0, 0))
        factionDef = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempFactionSylId, 156, 0, 0))
        powerSylId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempFactionSylId, 364, 0, 0))
        factionMemberList = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempFactionSylId, 200, 0, 0))
        factionListId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempFactionSylId, 201, 0, 0))
        factionAgendaListId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempFactionSylId, 202, 0, 0))
        factiongeneralSylId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(tempFactionSylId, 291, 0, 0))


        'get faction profile of faction

        weightListObj = New SimpleStringList

        ' For every character of the regime (column 5 of this table), each profile row's level
        ' becomes a weight recorded per profile: levels 1–3 give -3 to -1 and levels 4–6 give +1
        ' to +3.
        For tempCounter = 0 To game.Data.StringListObj(factionSylId).Length
            tempRegimeId = Val(game.Data.StringListObj(factionSylId).Data(tempCounter, 5))
            If tempRegimeId = regimeId Then
                characterId = Val(game.Data.StringListObj(factionSylId).Data(tempCounter, 0))
                For tempCounter2 = 0 To game.Data.StringListObj(genEvSylId).Length
                    charId = Val(game.Data.StringListObj(genEvSylId).Data(tempCounter2, 0))
                    If characterId = charId Then
                        tempFactionProfile = game.Data.StringListObj(genEvSylId).Data(tempCounter2, 1)
                        attitudeTowardFaction = Val(game.Data.StringListObj(genEvSylId).Data(tempCounter2, 2))
                        If attitudeTowardFaction = 1 Then weightListObj.AddWeight(tempFactionProfile, -3, 0, 0, 0, 0, 0, True, False)
                        If attitudeTowardFaction = 2 Then weightListObj.AddWeight(tempFactionProfile, -2, 0, 0, 0, 0, 0, True, False)
                        If attitudeTowardFaction = 3 Then weightListObj.AddWeight(tempFactionProfile, -1, 0, 0, 0, 0, 0, True, False)
                        If attitudeTowardFaction = 4 Then weightListObj.AddWeight(tempFactionProfile, 1, 0, 0, 0, 0, 0, True, False)
                        If attitudeTowardFaction = 5 Then weightListObj.AddWeight(tempFactionProfile, 2, 0, 0, 0, 0, 0, True, False)
                        If attitudeTowardFaction = 6 Then weightListObj.AddWeight(tempFactionProfile, 3, 0, 0, 0, 0, 0, True, False)
                    End If
                Next

            End If
        Next


        ' Collects the regime's existing factions. Their values in columns 7–9 are passed as the
        ' three data fields read later by the distance check.
        tempList = New SimpleList


        For tempCounter2 = 0 To game.Data.StringListObj(factionMemberList).Length
            charId = Val(game.Data.StringListObj(factionMemberList).Data(tempCounter2, 0))
            linkType = Val(game.Data.StringListObj(factionMemberList).Data(tempCounter2, 3))
            personVotePowerId = Val(game.Data.StringListObj(factionMemberList).Data(tempCounter2, 7))
            strVal = Val(game.Data.StringListObj(factionMemberList).Data(tempCounter2, 8))
            countValue = Val(game.Data.StringListObj(factionMemberList).Data(tempCounter2, 9))


            If linkType = regimeId Then
                tempList.Add(charId, 1, personVotePowerId, strVal, countValue, 0, 0, True, False)
            End If
        Next


        ' count numbers the attempts. Once it passes 25, storedValue lifts the already-used and
        ' fixedProfile filters, so a faction can still be made.
        keepGoing = True
        count = 0
        totalValues2 = False
        storedValue = False

        Do While keepGoing = True

            ' The candidate list is rebuilt on each attempt because the filters depend on count.
            groupNumberTotal = New SimpleList


            totalValues = False

            If count > 25 Then storedValue = True

            For tempCounter = 0 To game.Data.StringListObj(factionListId).Length
                factionId = Val(game.Data.StringListObj(factionListId).Data(tempCounter, 0))
                tempFactionProfile = game.Data.StringListObj(factionListId).Data(tempCounter, 1)
                tempStr2 = game.Data.StringListObj(factionListId).Data(tempCounter, 6)
                tempStr = game.Data.StringListObj(factionListId).Data(tempCounter, 7)

                factionGroupInt = 0
                ' Column 8 is read only when the table is wide enough. Otherwise every base row
                ' counts as ungrouped, group 0.
                If game.Data.StringListObj(factionListId).Width >= 8 Then
                    factionGroupInt = Val(game.Data.StringListObj(factionListId).Data(tempCounter, 8))
                End If

                totalValues = True

                ' For the first 26 attempts, a base row already used as first or second parent
                ' (columns 1 and 2) of any faction of this regime is excluded.
                If storedValue = False Then

                    For tempCounter2 = 0 To game.Data.StringListObj(factionMemberList).Length
                        characterId = Val(game.Data.StringListObj(factionMemberList).Data(tempCounter2, 0))
                        tempFactionScore = Val(game.Data.StringListObj(factionMemberList).Data(tempCounter2, 1))
                        reference = Val(game.Data.StringListObj(factionMemberList).Data(tempCounter2, 2))
                        tempFactionScore2 = Val(game.Data.StringListObj(factionMemberList).Data(tempCounter2, 3))

                        If tempFactionScore2 = regimeId Then
                            If tempFactionScore = factionId Or reference = factionId Then
                                totalValues = False
                            End If
                        End If

                    Next
                End If

                ' With fixedProfile, only the base row whose column 6 matches case-insensitively
                ' stays a candidate, even if it was excluded above as already used.
                If storedValue = False AndAlso (totalValues = True Or fixedProfile.Length > 0) Then

                    If fixedProfile.Length > 0 Then totalValues = False

                    If fixedProfile.Length > 0 AndAlso LCase(tempStr2) = LCase(fixedProfile) Then
                        totalValues = True
                    End If
                End If

                ' AI factions need a positive group equal to aiFactionId. Non-AI factions need
                ' group 0 or below.
                If aiFactionId > 0 Then
                    If factionGroupInt < 1 Then
                        totalValues = False
                    Else
                        If factionGroupInt <> aiFactionId Then totalValues = False
                    End If
                Else
                    If factionGroupInt > 0 Then totalValues = False
                End If

                If totalValues = True Then

                    tmpProfile = game.Data.StringListObj(factionListId).Data(tempCounter, 6)

                    ' Candidate weight comes from the regime characters' stance on the base row's
                    ' column 6 profile.
                    tempVal = weightListObj.FindWeightByID(tmpProfile)

                    Dim groupOutput As Integer = 0


                    groupOutput = tempVal

                    ' A weight w of 0 or more becomes (w+3)*100 and a negative weight becomes
                    ' w+100. So w=2 gives 500, w=0 gives 300 and w=-4 gives 96, and liked profiles
                    ' are drawn far more often than disliked ones.
                    If groupOutput >= 0 Then
                        groupOutput += 3
                        groupNumberTotal.Add(factionId, (groupOutput * 100), 0, 0, 0, 0, 0, True, False)
                    Else
                        groupOutput += 100
                        groupNumberTotal.Add(factionId, (groupOutput * 1), 0, 0, 0, 0, 0, True, False)
                    End If

                End If
            Next

            totalValues = True
            totalValues2 = False

            ' The attempt counts as a success unless a check below sets keepGoing back to True.
            keepGoing = False
            count += 1
            ' Hard limit on attempts. On reaching it a message is shown and nothing is added.
            If count >= 99999 Then
                MsgBox("Faction Creation Error")
                Exit Sub
            End If

            ' Create a faction

            ' choose the two alignments the faction will have

            If (DrawMod.RandyNumber.Next(0, 100) > 50 Or fixedProfile.Length > 0) And aiFactionId < 1 Then
                totalValues2 = True
                If DrawMod.RandyNumber.Next(0, 100) > 50 Then
                    attitude1 = 1
                    attitude2 = 3
                    attitude3 = 0
                Else
                    attitude1 = 2
                    attitude2 = 4
                    attitude3 = 0
                End If
            Else

                ' Pair mode uses two different base rows, giving a three-word name (1,2,3 or
                ' 1,2,4) or a two-word name (1,4 or 2,3).
                totalValues2 = False
                ' pick one
                If DrawMod.RandyNumber.Next(0, 100) > 50 Then
                    If DrawMod.RandyNumber.Next(0, 100) > 50 Then
                        attitude1 = 1
                        attitude2 = 2
                        attitude3 = 3
                    Else
                        attitude1 = 1
                        attitude2 = 2
                        attitude3 = 4
                    End If
                Else
                    If DrawMod.RandyNumber.Next(0, 100) > 50 Then
                        attitude1 = 1
                        attitude2 = 4
                        attitude3 = 0
                    Else
                        attitude1 = 2
                        attitude2 = 3
                        attitude3 = 0
                    End If
                End If
            End If

            ' Two independent weighted draws that may return the same id. A result of -1 is
            ' treated as no pick.
            groupNumber = groupNumberTotal.GetRandomIdbasedOnWeight
            outputValue = groupNumberTotal.GetRandomIdbasedOnWeight
            ' Proceeds in single mode with any pick, or in pair mode only with two distinct picks.
            If (totalValues2 = True And groupNumber > -1) Or groupNumber <> outputValue And groupNumber > -1 And outputValue > -1 Then

                totalValues = False
                ' check the two factions dont have the same attitudes

                If totalValues2 = False Then
                    ' In pair mode, two base rows with the same column 2 value are rejected and
                    ' the attempt is retried.
                    tempInt1 = Val(game.Data.StringListObj(factionListId).GetData(0, groupNumber, 2))
                    tempInt2 = Val(game.Data.StringListObj(factionListId).GetData(0, outputValue, 2))

                    If tempInt1 = tempInt2 Then
                        totalValues = True
                    End If
                End If

                If totalValues = False Then
                    ' get the two factions names

                    tempFaction1Agenda1 = ""
                    tempFaction1Agenda2 = ""
                    tempFac2Id1 = ""
                    outputString1 = ""
                    outputString2 = ""
                    ' In single mode both picks point to the same row, so codes 2 and 4 read that
                    ' row too.
                    If totalValues2 = True Then outputValue = groupNumber

                    If attitude1 = 1 Then tempFaction1Agenda1 = game.Data.StringListObj(factionListId).GetData(0, groupNumber, 3)
                    If attitude1 = 2 Then tempFaction1Agenda1 = game.Data.StringListObj(factionListId).GetData(0, outputValue, 4)

                    If attitude2 = 1 Then tempFaction1Agenda2 = game.Data.StringListObj(factionListId).GetData(0, groupNumber, 3)
                    If attitude2 = 2 Then tempFaction1Agenda2 = game.Data.StringListObj(factionListId).GetData(0, outputValue, 4)
                    If attitude2 = 3 Then tempFaction1Agenda2 = game.Data.StringListObj(factionListId).GetData(0, groupNumber, 5)
                    If attitude2 = 4 Then tempFaction1Agenda2 = game.Data.StringListObj(factionListId).GetData(0, outputValue, 5)

                    If attitude3 = 3 Then tempFac2Id1 = game.Data.StringListObj(factionListId).GetData(0, groupNumber, 5)
                    If attitude3 = 4 Then tempFac2Id1 = game.Data.StringListObj(factionListId).GetData(0, outputValue, 5)

                    ' outputString1 is the abbreviation of the words' uppercased first letters and
                    ' outputString2 the words joined by spaces. For example, words "Free", "Iron"
                    ' and "Guild" give "FIG" and "Free Iron Guild".
                    If tempFaction1Agenda1.Length > 0 Then outputString1 &= Left(tempFaction1Agenda1, 1).ToUpper
                    If tempFaction1Agenda2.Length > 0 Then outputString1 &= Left(tempFaction1Agenda2, 1).ToUpper
                    If tempFac2Id1.Length > 0 Then outputString1 &= Left(tempFac2Id1, 1).ToUpper

                    If tempFaction1Agenda1.Length > 0 Then outputString2 &= tempFaction1Agenda1
                    If tempFaction1Agenda2.Length > 0 Then outputString2 &= " " & tempFaction1Agenda2
                    If tempFac2Id1.Length > 0 Then outputString2 &= " " & tempFac2Id1

                    ' A nonzero result means some faction of any regime already has this
                    ' abbreviation in column 10. That clash forces a retry only during the first 9
                    ' attempts, and the full-name check in column 4 below works the same way.
                    tempVal2 = Val(game.Data.StringListObj(factionMemberList).GetData(10, outputString1, 0))
                    ' With politics enabled, any name word equal to "syndic" forces a retry at
                    ' every attempt count.
                    If game.EventRelatedObj.Helper_PolticsEnabled() = True Then
                        If tempFaction1Agenda1.ToLower = "syndic" Or tempFaction1Agenda2.ToLower = "syndic" Or tempFac2Id1.ToLower = "syndic" Then
                            keepGoing = True
                        End If
                    End If
                    If tempVal2 > 0 And count < 9 Then keepGoing = True

                    tempVal2 = Val(game.Data.StringListObj(factionMemberList).GetData(4, outputString2, 0))
                    If tempVal2 > 0 And count < 9 Then keepGoing = True

                    ' Clashes with factions of the same regime (column 3) force retries for up to
                    ' 999 attempts.
                    tempVal2 = Val(game.Data.StringListObj(factionMemberList).GetData2(3, regimeId, 10, outputString1, 0))
                    If tempVal2 > 0 And count < 999 Then keepGoing = True

                    tempVal2 = Val(game.Data.StringListObj(factionMemberList).GetData2(3, regimeId, 4, outputString2, 0))

                    If tempVal2 > 0 And count < 999 Then keepGoing = True


                    ' Names or abbreviations shorter than two characters after trimming are always
                    ' retried.
                    If Trim(outputString1).Length < 2 Or Trim(outputString2).Length < 2 Then keepGoing = True

                    If keepGoing = True Then
                        If keepGoing = True Then
                            keepGoing = keepGoing
                        End If
                    Else
                        ' Leaving here keeps groupNumber, outputValue, the attitude codes and both
                        ' name strings for the steps below.
                        Exit Do
                    End If
                Else
                    keepGoing = True
                End If
            Else
                keepGoing = True
            End If

            If keepGoing = False Then
                If Trim(outputString1).Length < 2 Or Trim(outputString2).Length < 2 Then
                    outputString1 = outputString1
                End If
            End If
            If count > 99 Then
                count = count
            End If
        Loop

        ' memberCounter holds the best distance found so far. It starts very low so the first
        ' sample is always kept.
        memberCounter = -99999

        count = 0

        ' what set of values doesnt currently have
        Do
            ' Samples three values in 0–229 with rising floors: the second is at least 75 minus
            ' half the first, and the third at least 150 minus the larger of the two. One of the
            ' three is then set to 230, with chances of about one third each.
            someValue = DrawMod.RandyNumber.Next(0, 230)

            keepGenerating = DrawMod.RandyNumber.Next(Math.Max(0, 75 - (someValue / 2)), 230)

            keepGenerating3 = DrawMod.RandyNumber.Next(Math.Max(0, 150 - Math.Max(someValue, keepGenerating)), 230)

            If DrawMod.RandyNumber.Next(0, 100) < 33 Then
                someValue = 230
            ElseIf DrawMod.RandyNumber.Next(0, 100) < 50 Then
                keepGenerating = 230
            Else
                keepGenerating3 = 230
            End If

            ' Distance is the sum of absolute differences to every existing faction's three
            ' values. For example, (230,100,50) against one faction at (200,120,60) gives
            ' 30+20+10=60.
            distanceTotal = 0
            For tempCounter = 0 To tempList.Counter
                distanceTotal += Math.Abs(someValue - tempList.Data1(tempCounter)) _
                + Math.Abs(keepGenerating - tempList.Data2(tempCounter)) _
                + Math.Abs(keepGenerating3 - tempList.Data3(tempCounter))
            Next
            ' Keeps the triple farthest from the existing factions over 41 samples.
            If distanceTotal > memberCounter Then
                charValue = someValue
                characterHope = keepGenerating
                personVotePowerId = keepGenerating3
                memberCounter = distanceTotal
            End If

            count += 1

        Loop While count <= 40


        someValue = charValue
        keepGenerating = characterHope
        keepGenerating3 = personVotePowerId

        ' The new id is the highest value in column 0 of the agenda table plus 1, and a negative
        ' result makes the id 1.
        newFactionId = game.Data.StringListObj(factionAgendaListId).GetHighestValue(0, False)
        If newFactionId < 0 Then newFactionId = 0
        newFactionId += 1
        ' Single-profile factions store 0 as their second parent in column 2.
        If totalValues2 = True Then
            outputValue = 0
        End If

        ' Row layout: id, first parent, second parent, regime, full name (4), initial value 50 (5,
        ' later recomputed by Helper_SetInitialFactionHapiness), 0, the three chosen values (7–9),
        ' abbreviation (10), "0", aiFactionId (12), "0", then empty fields up to 29 columns.
        game.Data.StringListObj(factionMemberList).AddRowWithData(newFactionId.ToString, groupNumber.ToString, _
                                                          outputValue.ToString, regimeId.ToString, _
                                                          outputString2, 50.ToString, 0.ToString, _
                                                          someValue.ToString, keepGenerating.ToString, _
                                                          keepGenerating3.ToString, outputString1, "0", _
                                                          aiFactionId.ToString, "0", "", "", "", "", "", _
                                                          "", "", "", "", "", "", "", "", "", "")

        ' Columns 6 and 7 of the first parent hold the agenda profiles that become the new
        ' faction's agenda rows.
        valueText1 = game.Data.StringListObj(factionListId).GetData(0, groupNumber, 6).ToLower
        valueText2 = game.Data.StringListObj(factionListId).GetData(0, groupNumber, 7).ToLower

        If Helper_PolticsEnabled() = True Then

            ' The base vote power is two draws of 0–19 plus 30, giving 30–68. Each ElseIf draws a
            ' fresh number. With democracy and no meritocracy there is a 35% chance of +50.
            ' Otherwise, without meritocracy, there is a 25% chance of +35. With meritocracy, a
            ' draw above 50 quarters the value, and after that a draw above 75 halves it. For
            ' example, 40 becomes 90, and 45/4 is stored as 11.
            personVotePowerId = DrawMod.RandyNumber.Next(0, 20) + DrawMod.RandyNumber.Next(0, 20) + 30
            keepGenerating2 = False
            keepGoing = False


            If valueText1 = "meritocracy" Or valueText2 = "meritocracy" Then
                keepGenerating2 = True
            End If
            If valueText1 = "democracy" Or valueText2 = "democracy" Then
                keepGoing = True
            End If
            If DrawMod.RandyNumber.Next(0, 100) < 35 And keepGenerating2 = False And keepGoing = True Then
                personVotePowerId += 50
            ElseIf DrawMod.RandyNumber.Next(0, 100) < 25 And keepGenerating2 = False Then
                personVotePowerId += 35
            ElseIf DrawMod.RandyNumber.Next(0, 100) > 50 And keepGenerating2 = True Then
                personVotePowerId /= 4
            ElseIf DrawMod.RandyNumber.Next(0, 100) > 75 Then
                personVotePowerId /= 2
            End If
            ' Only the upper bound needs clamping, because the lowest base value is 30.
            If personVotePowerId > 100 Then personVotePowerId = 100

            ' Written into column 15 at row index Length, which the code treats as the faction row
            ' just appended.
            game.Data.StringListObj(factionMemberList).Data(game.Data.StringListObj(factionMemberList).Length, 15) = personVotePowerId.ToString
        End If


        ' Single mode gives the first profile agenda level 6 and the second level 5, and the
        ' second is left out when fixedProfile is set. Pair mode gives each parent's profiles
        ' levels 5 and 4. In Helper_SetInitialFactionHapiness these levels weigh 3, 2 and 1.
        If totalValues2 = True Then
            game.Data.StringListObj(factionAgendaListId).AddRowWithData(newFactionId.ToString, valueText1, 6.ToString)
            If fixedProfile.Length < 1 And valueText2.Length > 0 Then
                game.Data.StringListObj(factionAgendaListId).AddRowWithData(newFactionId.ToString, valueText2, 5.ToString)
            End If
        Else
            game.Data.StringListObj(factionAgendaListId).AddRowWithData(newFactionId.ToString, valueText1, 5.ToString)
            If valueText2.Length > 0 Then
                game.Data.StringListObj(factionAgendaListId).AddRowWithData(newFactionId.ToString, valueText2, 4.ToString)
            End If
        End If

        ' Only pair mode adds the second parent's profiles. In single mode outputValue is already
        ' 0 and is not used here.
        If totalValues2 = False Then
            valueText1 = game.Data.StringListObj(factionListId).GetData(0, outputValue, 6).ToLower
            valueText2 = game.Data.StringListObj(factionListId).GetData(0, outputValue, 7).ToLower
            game.Data.StringListObj(factionAgendaListId).AddRowWithData(newFactionId.ToString, valueText1, 5.ToString)
            If valueText2.Length > 0 Then
                game.Data.StringListObj(factionAgendaListId).AddRowWithData(newFactionId.ToString, valueText2, 4.ToString)
            End If
        End If
    End Sub

End Class
