' Picks, promotes, replaces and demotes a regime's Syndic faction, working on rows of the faction
' list (id 200), the regime list (id 210), the per-faction list (id 202) and the list with id 388
' under "SE_Data". Helper_FindFacThatCanBecomeSyndic scores eligible factions of a regime and
' draws one by weight, and Helper_TransformIntoSyndicFaction then renames it, swaps its picture
' and AI flag, and posts a cinematic and report. Helper_SyndicMerger scores the same way, and when
' another faction outweighs the current Syndic it calls Helper_RemoveSyndicFaction before
' Helper_TransformIntoSyndicFaction. Remove undoes Transform's name and picture prefixes and
' restores the AI flag Transform stored in the regime list, so Transform must have run on that
' faction under the same current-turn regime.
Option Strict Off
Option Explicit On


Partial Public Class RepublicaClass
    Inherits System.Object


    ''' <summary>
    ''' Returns the id of a faction of regime regId chosen to become the Syndic faction, or -1 when
    ''' none qualifies or a gate blocks it. Gates, in order: tech level at least 4, no existing
    ''' Syndic faction, then random blocks that grow with the regime's "virtus". Survivors are
    ''' weighted and one is drawn with a seed, so the same game and turn give the same pick for the
    ''' same list.
    ''' </summary>
    Public Function Helper_FindFacThatCanBecomeSyndic(ByVal regId As Integer) As Integer
        Dim facId As Integer, routineName As String = "SE_Data"
        Dim temp1 As Boolean, facWeight As New SimpleList
        Dim techLevel As Integer
        Dim raceId As Integer, popId As Integer, posId As Integer, stringProvId As Integer, planetId As Integer
        Dim regimeId As Integer
        Dim listId As Integer, listPolitics As String = "SE_Politics"
        Dim listprovinceeffect As Integer, listfaction As Integer
        Dim stringFaction As Integer, stringRegime As Integer, listRace As Integer
        Dim stringPop As Integer, stringPos As Integer, listProvId As Integer, listPlanetId As Integer


        ' List 210 holds regime rows keyed by id in column 0, and list 200 holds faction rows.
        stringRegime = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(routineName, 210, 0, 0))
        stringPop = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(routineName, 200, 0, 0))

        Dim regimeTech As Integer

        regimeTech = Val(game.Data.StringListObj(stringRegime).GetData2(0, regId, 1, "techLevel", 2))
        temp1 = False
        ' temp1 is a debug override, on only when UserDebugAct1 is 5 and the current-turn regime
        ' is not AI. It skips the tech and random gates and relaxes the democracy/government
        ' filter below.
        If game.UserDebugAct1 = 5 And (game.Data.RegimeObj(game.Data.Turn).AI = False) Then temp1 = True
        If temp1 = False Then
            If regimeTech < 4 Then
                Return -1
            End If
        End If

        Dim syndicId As Integer
        ' A regime keeps at most one Syndic faction through this path: any positive id already
        ' present stops the search.
        syndicId = Helper_GetSyndicFactionID(regId)
        If syndicId > 0 Then
            Return -1
        End If

        Dim stringPresId As Integer, rulingId As Integer, minRulingRank As Integer
        Dim syndicFacId As Integer, presidentFacId As Integer, govFacId As Integer
        Dim hasSyndic As Boolean, hasPresident As Boolean, hasGovernor As Boolean
        Dim regimeinfluence As Integer

        stringPresId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(routineName, 388, 0, 0))


        minRulingRank = 10
        ' Each FindRow2 result greater than -1 counts as a hit. The later checks overwrite
        ' minRulingRank, so the last hit wins: with hits on 11 and 29 the threshold is 30.
        syndicFacId = Val(game.Data.StringListObj(stringPresId).FindRow2(1, 11, 0, regId))
        presidentFacId = Val(game.Data.StringListObj(stringPresId).FindRow2(1, 28, 0, regId))
        govFacId = Val(game.Data.StringListObj(stringPresId).FindRow2(1, 29, 0, regId))

        If syndicFacId > -1 Then hasSyndic = True : minRulingRank = 10
        If presidentFacId > -1 Then hasPresident = True : minRulingRank = 20
        If govFacId > -1 Then hasGovernor = True : minRulingRank = 30

        ' Negative "virtus" is clamped to 0 before dividing. The Integer assignment rounds half to
        ' even, so 85 gives 8.5 and then 8.
        regimeinfluence = Math.Max(0, CInt(Val(TGame.Data.StringListObj(stringRegime).GetData2(0, regId, 1, "virtus", 2))))
        regimeinfluence = regimeinfluence / 10

        Dim lastSyndicChangeTurn As Integer
        lastSyndicChangeTurn = Val(game.Data.StringListObj(stringRegime).GetData2(0, regId, 1, "currentSystemRounds", 2))
        ' More "currentSystemRounds" lowers the blocking chance. For example 8 - 7/3 = 5.667,
        ' stored as 6, and the value can go negative.
        regimeinfluence = regimeinfluence - lastSyndicChangeTurn / 3


        ' Each present flag gets its own draw, with a narrower range for higher flags. A larger
        ' regimeinfluence makes a draw below it, and so an early -1, likelier.
        If temp1 = False Then
            If hasSyndic = True And RandyNumber.Next(0, 80) < regimeinfluence Then
                Return -1
            End If
            If hasPresident = True And RandyNumber.Next(0, 70) < regimeinfluence Then
                Return -1
            End If
            If hasGovernor = True And RandyNumber.Next(0, 60) < regimeinfluence Then
                Return -1
            End If
        End If


        stringPop = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(routineName, 200, 0, 0))
        stringPos = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(routineName, 202, 0, 0))

        ' Rows are scanned from 0 through Length inclusive. Only rows whose column 3 equals regId
        ' are considered.
        For popId = 0 To game.Data.StringListObj(stringPop).Length
            regimeId = Val(game.Data.StringListObj(stringPop).Data(popId, 3))
            If regimeId = regId Then
                facId = Val(game.Data.StringListObj(stringPop).Data(popId, 0))
                raceId = Val(game.Data.StringListObj(stringPop).Data(popId, 11))
                posId = Val(game.Data.StringListObj(stringPop).Data(popId, 16))
                planetId = Val(game.Data.StringListObj(stringPop).Data(popId, 15))

                ' Column 11 must reach the threshold set above, and column 16 must be below 1. The
                ' base weight is column 11 plus 10.
                If raceId >= minRulingRank And posId < 1 Then
                    Dim facWeightAdder As Integer = raceId + 10

                    ' Column 15 picks a multiplier, and the Integer result is rounded. For example
                    ' column 11 = 30 and column 15 = 25 give 40 * 1.3 = 52.
                    If planetId >= 60 Then
                        facWeightAdder = facWeightAdder * 1.5
                    ElseIf planetId >= 40 Then
                        facWeightAdder = facWeightAdder * 1.4
                    ElseIf planetId >= 20 Then
                        facWeightAdder = facWeightAdder * 1.3
                    ElseIf planetId >= 10 Then
                        facWeightAdder = facWeightAdder * 1.2
                    Else
                        facWeightAdder = facWeightAdder * 1.1
                    End If


                    Dim facRawDemocracy As Integer, facGovernment As Integer
                    facRawDemocracy = Val(game.Data.StringListObj(stringPos).GetData2(0, facId, 1, "democracy", 2))
                    facGovernment = Val(game.Data.StringListObj(stringPos).GetData2(0, facId, 1, "government", 2))

                    ' Each score of 4 or more adds 30 per point above 3. Democracy 5 and
                    ' government 4 turn 52 into 52 + 60 + 30 = 142.
                    If facRawDemocracy >= 4 Then
                        facWeightAdder = facWeightAdder + 30 * (facRawDemocracy - 3)
                    End If
                    If facGovernment >= 4 Then
                        facWeightAdder = facWeightAdder + 30 * (facGovernment - 3)
                    End If


                    ' A name in column 4 containing "syndic" in any letter case doubles the
                    ' weight, for example 142 to 284.
                    If InStr(game.Data.StringListObj(stringPop).Data(popId, 4).ToLower, "syndic") > 0 Then facWeightAdder = facWeightAdder * 2


                    ' Factions with both scores at 4 or more, or any faction under the debug
                    ' override, enter at full weight. A faction with only democracy at 4 or more
                    ' enters at about a tenth of the weight plus one. Every other faction is left
                    ' out.
                    If (facRawDemocracy >= 4 And facGovernment >= 4) Or temp1 = True Then
                        facWeight.Add(facId, facWeightAdder, 0, 0, 0, 0, 0, True, False)
                    ElseIf facRawDemocracy >= 4 Then
                        facWeight.Add(facId, facWeightAdder / 10 + 1, 0, 0, 0, 0, 0, True, False)
                    End If

                End If
            End If
        Next

        If facWeight.Counter > -1 Then
            ' Counter > -1 means at least one entry. Seeding with GameID * Turn repeats the draw
            ' within a turn.
            facId = facWeight.GetRandomIdbasedOnWeightWithSeed(game.Data.GameID * game.Data.Turn)
            Return facId
        End If


        Return -1
    End Function

    ''' <summary>
    ''' Lets a stronger faction take over the Syndic role from the current Syndic faction. It exits
    ''' at once for an AI current-turn regime or when regId has no Syndic faction. Scoring matches
    ''' Helper_FindFacThatCanBecomeSyndic, except that column 16 is not checked and only factions
    ''' with both scores at 4 or more are listed.
    ''' </summary>
    Public Sub Helper_SyndicMerger(ByVal regId As Integer)
        Dim facId As Integer, routineName As String = "SE_Data"
        Dim temp1 As Boolean, facWeight As New SimpleList
        Dim techLevel As Integer
        Dim raceId As Integer, popId As Integer, posId As Integer, stringProvId As Integer, planetId As Integer
        Dim regimeId As Integer
        Dim listId As Integer, listPolitics As String = "SE_Politics"
        Dim listprovinceeffect As Integer, listfaction As Integer
        Dim stringFaction As Integer, stringRegime As Integer, listRace As Integer
        Dim stringPop As Integer, stringPos As Integer, listProvId As Integer, listPlanetId As Integer

        techLevel = Val(game.Data.StringListObj(stringRegime).GetData2(0, regId, 1, "techLevel", 2))
        temp1 = False
        ' Only non-AI current-turn regimes go on; AI regimes return here.
        If game.Data.RegimeObj(game.Data.Turn).AI = False Then
        Else
            Exit Sub
        End If

        Dim syndicId As Integer
        syndicId = Helper_GetSyndicFactionID(regId)
        If syndicId < 1 Then
            Exit Sub
        End If

        Dim stringPresId As Integer, rulingId As Integer, minRulingRank As Integer
        Dim syndicFacId As Integer, presidentFacId As Integer, govFacId As Integer
        Dim hasSyndic As Boolean, hasPresident As Boolean, hasGovernor As Boolean
        Dim regimeinfluence As Integer

        stringPresId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(routineName, 388, 0, 0))


        minRulingRank = 10
        syndicFacId = Val(game.Data.StringListObj(stringPresId).FindRow2(1, 11, 0, regId))
        presidentFacId = Val(game.Data.StringListObj(stringPresId).FindRow2(1, 28, 0, regId))
        govFacId = Val(game.Data.StringListObj(stringPresId).FindRow2(1, 29, 0, regId))

        ' As in the finder, the last FindRow2 hit sets minRulingRank.
        If syndicFacId > -1 Then hasSyndic = True : minRulingRank = 10
        If presidentFacId > -1 Then hasPresident = True : minRulingRank = 20
        If govFacId > -1 Then hasGovernor = True : minRulingRank = 30

        regimeinfluence = Math.Max(0, CInt(Val(TGame.Data.StringListObj(stringRegime).GetData2(0, regId, 1, "virtus", 2))))
        regimeinfluence = regimeinfluence / 10


        stringPop = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(routineName, 200, 0, 0))
        stringPos = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(routineName, 202, 0, 0))

        For popId = 0 To game.Data.StringListObj(stringPop).Length
            regimeId = Val(game.Data.StringListObj(stringPop).Data(popId, 3))
            If regimeId = regId Then
                facId = Val(game.Data.StringListObj(stringPop).Data(popId, 0))
                raceId = Val(game.Data.StringListObj(stringPop).Data(popId, 11))
                planetId = Val(game.Data.StringListObj(stringPop).Data(popId, 15))

                If raceId >= minRulingRank Then
                    Dim facWeightAdder As Integer = raceId + 10

                    If planetId >= 60 Then
                        facWeightAdder = facWeightAdder * 1.5
                    ElseIf planetId >= 40 Then
                        facWeightAdder = facWeightAdder * 1.4
                    ElseIf planetId >= 20 Then
                        facWeightAdder = facWeightAdder * 1.3
                    ElseIf planetId >= 10 Then
                        facWeightAdder = facWeightAdder * 1.2
                    Else
                        facWeightAdder = facWeightAdder * 1.1
                    End If


                    Dim facRawDemocracy As Integer, facGovernment As Integer
                    facRawDemocracy = Val(game.Data.StringListObj(stringPos).GetData2(0, facId, 1, "democracy", 2))
                    facGovernment = Val(game.Data.StringListObj(stringPos).GetData2(0, facId, 1, "government", 2))

                    If facRawDemocracy >= 4 Then
                        facWeightAdder = facWeightAdder + 30 * (facRawDemocracy - 3)
                    End If
                    If facGovernment >= 4 Then
                        facWeightAdder = facWeightAdder + 30 * (facGovernment - 3)
                    End If


                    If InStr(game.Data.StringListObj(stringPop).Data(popId, 4).ToLower, "syndic") > 0 Then facWeightAdder = facWeightAdder * 2


                    ' temp1 is never set True in this method, so both scores must be 4 or more.
                    If (facRawDemocracy >= 4 And facGovernment >= 4) Or temp1 = True Then
                        facWeight.Add(facId, facWeightAdder, 0, 0, 0, 0, 0, True, False)
                    End If

                End If
            End If
        Next

        If facWeight.Counter > -1 Then
            ' After this call, entry 0 is treated as the top candidate.
            facWeight.ReverseSortHighSpeed(False)


            Dim factionFirstWeight As Integer, syndicFacWeight As Integer
            ' factionFirstWeight is the current Syndic faction's own weight in the list, found by
            ' its id.
            factionFirstWeight = facWeight.FindWeight(syndicId, -1, -1, -1, -1, -1)
            syndicFacWeight = 0
            ' syndicFacWeight stays 0 when the current Syndic is already first, so no swap can
            ' happen in that case.
            If facWeight.Id(0) <> syndicId Then syndicFacWeight = facWeight.Weight(0)

            ' A strictly higher rival triggers a swap: with the current Syndic at 120 and the top
            ' rival at 150, the old one is reverted before the rival is promoted. Equal weights
            ' keep the current Syndic.
            If syndicFacWeight > factionFirstWeight Then
                Helper_RemoveSyndicFaction(syndicId)
                Helper_TransformIntoSyndicFaction(facWeight.Id(0), True)
            End If


        End If

    End Sub


    ''' <summary>
    ''' Makes faction facId the Syndic faction. It prefixes "Syndic " to its name in column 4 and
    ''' "S" to its picture in column 10, and sets column 12 to 32. The old column 12 value is saved
    ''' so Helper_RemoveSyndicFaction can restore it. Replacer only picks the wording of the
    ''' announcement.
    ''' </summary>
    Public Sub Helper_TransformIntoSyndicFaction(ByVal facId As Integer, Optional ByVal Replacer As Boolean = False)
        Dim routineName As String = "SE_Data"
        Dim oldName As String, newName As String
        Dim listPolitics As String = "SE_Politics", oldRegId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim stringFaction As Integer, stringRegime As Integer
        Dim listItem As Integer, item As String, desc As String, pic As String
        Dim vLevel As Integer, tCount As Integer, tCount2 As Integer, temp As Integer
        Dim Speaker As String, facPic As String, spId As Integer, pictureSize As Integer

        stringFaction = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(routineName, 200, 0, 0))
        stringRegime = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(routineName, 210, 0, 0))

        newName = game.Data.StringListObj(stringFaction).GetData(0, facId, 4)
        facPic = game.Data.StringListObj(stringFaction).GetData(0, facId, 10)

        ' oldName keeps the unprefixed name for the message text.
        oldName = newName
        newName = "Syndic " & newName

        facPic = "S" & facPic
        game.Data.StringListObj(stringFaction).SetData(0, facId, 4, newName, False)
        game.Data.StringListObj(stringFaction).SetData(0, facId, 10, facPic, False)


        Dim oldAIFacFlag As Integer
        oldAIFacFlag = Val(game.Data.StringListObj(stringFaction).GetData(0, facId, 12))
        ' The previous column 12 value is stored on the current-turn regime's row under
        ' "oldFacAiId" plus the faction id. Each faction therefore has its own saved value.
        game.Data.StringListObj(stringFaction).SetData(0, facId, 12, 32, False)
        game.Data.StringListObj(stringRegime).SetData2(0, oldRegId, 1, "oldFacAiId" + facId.ToString, 2, oldAIFacFlag, True)

        ' The first Helper_AddCinematic argument comes from the highest value in the list named by
        ' RuleVar(971), divided by 10, with a floor of 1 after adding 1. For example 57 gives 5.7,
        ' rounded to 6, then 7.
        listItem = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
        tCount2 = game.Data.StringListObj(listItem).GetHighestValue(0, False)
        tCount2 = tCount2 / 10
        If tCount2 < 0 Then tCount2 = 0
        tCount2 = tCount2 + 1
        If tCount2 < 1 Then tCount2 = 1
        ' Both branches post a cinematic and a faction detailed report with the same text. Only
        ' the title and wording differ.
        If Replacer = True Then
            item = "A New Faction, being more aligned with the Syndic cause, has taken the Syndic revolutionary flame. It has been officially founded. The Faction previously known as " + oldName + " has taken on a new name: The " & newName & "."
            game.EventRelatedObj.Helper_AddCinematic(tCount2, "New Syndic Faction", item, "", "shadow/complex1/syndic1.jpg", 3, -1, Nothing, -1, -1, "", "")
            game.EventRelatedObj.Helper_AddDetailedReport(DetailType.Faction, facId, item, -1)
        Else
            item = "Syndic Faction has been officially founded. Their aim is a power transfer to an all knowing benevolent computer. The Faction previously known as " + oldName + " has taken on a new name: The " & newName & "."
            game.EventRelatedObj.Helper_AddCinematic(tCount2, "Founding of Syndic Faction", item, "", "shadow/complex1/syndic1.jpg", 3, -1, Nothing, -1, -1, "", "")
            game.EventRelatedObj.Helper_AddDetailedReport(DetailType.Faction, facId, item, -1)

        End If
    End Sub

    ''' <summary>
    ''' Reverses Helper_TransformIntoSyndicFaction for faction facId by removing the name and
    ''' picture prefixes and restoring the saved column 12 value.
    ''' </summary>
    Public Sub Helper_RemoveSyndicFaction(ByVal facId As Integer)
        Dim routineName As String = "SE_Data"
        Dim oldName As String, newName As String
        Dim listPolitics As String = "SE_Politics", oldRegId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim stringFaction As Integer, stringRegime As Integer
        Dim listItem As Integer, stringPicId As Integer, item As String, desc As String, pic As String
        Dim vLevel As Integer, tCount As Integer, tCount2 As Integer, temp As Integer
        Dim Speaker As String, facPic As String, spId As Integer, pictureSize As Integer

        stringFaction = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(routineName, 200, 0, 0))
        stringRegime = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(routineName, 210, 0, 0))

        newName = game.Data.StringListObj(stringFaction).GetData(0, facId, 4)
        facPic = game.Data.StringListObj(stringFaction).GetData(0, facId, 10)

        oldName = newName
        ' Mid is 1-based, so starting at 8 drops the 7 characters of "Syndic ". Names without the
        ' prefix stay unchanged.
        If newName.StartsWith("Syndic ", System.StringComparison.Ordinal) Then newName = Mid(newName, 8)

        ' The first picture character is dropped in every case, matching the "S" added by
        ' Transform.
        facPic = Mid(facPic, 2)
        game.Data.StringListObj(stringFaction).SetData(0, facId, 4, newName, False)
        game.Data.StringListObj(stringFaction).SetData(0, facId, 10, facPic, False)


        Dim oldAIFacFlag As Integer
        ' The value is read from the current-turn regime's row. When the stored value is 0 or
        ' less, column 12 is left as Transform set it.
        oldAIFacFlag = Val(game.Data.StringListObj(stringRegime).GetData2(0, oldRegId, 1, "oldFacAiId" + facId.ToString, 2))
        If oldAIFacFlag > 0 Then
            game.Data.StringListObj(stringFaction).SetData(0, facId, 12, oldAIFacFlag, False)
        End If

    End Sub


End Class
