' Builds the policy speech screen for the regime whose turn it is, offering up to three short-term
' goals plus a vague fourth option. Candidate entries come from the story speech list. For each of
' three rounds, Helper_GetViableDemandType picks a goal type and Heler_DemandTextAndTitle turns it
' into a title and text. Each goal is stored as a new row in the story data list, and its id
' travels on its choice button. The heading and wording depend on whether the regime has the
' parliament, senate or politburo effect. The screen is built in order through IO_ calls after
' IO_AddClear, with ct1 as the running vertical position.
Partial Public Class EventRelatedClass

    Sub ExecHardcodedStory_Speech_Make(ByVal storyId As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)
        Dim I As Integer
        Dim nr As Integer
        Dim targetLine As Integer
        Dim RegimeID As Integer
        Dim PresID As Integer
        Dim SoldiersMod As Integer
        Dim PoorPeople As Integer
        Dim DeathLine As Integer
        Dim i2 As Integer
        Dim removeDemandId As Integer
        Dim demandType As Integer
        Dim demandID As Integer
        Dim demandMod As Integer
        Dim text As String
        Dim Heading As String
        Dim Col As Integer
        Dim demandVerb As String
        Dim demandPP As Integer
        Dim punchSt As String
        Dim demandText As String
        Dim demandTitle As String
        Dim demandTopic1 As String
        Dim demandTopic2 As String
        Dim demandTopic3 As String
        Dim PoliticsStringList As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim TextListSt As String = "SE_Data"
        Dim RegimeID2 As Integer
        Dim StrList As Integer
        Dim StrList_CurrentRegimeHexes As Integer
        Dim StrList_LastSpeech As Integer
        Dim StrList_Profiles As Integer
        Dim StrList_CurrentRankingData As Integer
        Dim StrList_CurrentRegimeHexesData As Integer
        Dim StrList_Politics As Integer
        Dim StrList_PolicyOptions As Integer
        Dim StrList_Disasters As Integer
        Dim StrList_PolicyMeasures As Integer
        Dim StrList_PolicyGoals As Integer
        Dim StrList_Characters As Integer
        Dim StrList_Jobs As Integer
        Dim AllDemandResults_List As Integer
        Dim StrList_Countries As Integer
        Dim StrList_CurrentCharDemands As Integer
        Dim StrList_CurrentFactionDemands As Integer
        Dim StrList_PermitFacetPolicies As Integer
        Dim StrList_CharProfiles As Integer
        Dim StrList_Slots As Integer
        Dim StrList_CharProfileReference As Integer
        Dim StrList_Stories As Integer
        Dim StrList_StoryData As Integer
        Dim StrList_StoryData_SpeechList As Integer
        Dim StrList_SpecialSituationsData_List As Integer
        Dim StrList_SpecialSituationsPolicyEffects_List As Integer
        Dim StrList_UniquePolicies As Integer
        Dim StrList_SpeechAllActions As Integer
        Dim StrList_SpeechPolicies_List As Integer
        Dim StrList_StoryStoryEffects_List As Integer
        Dim StrList_StoryAllStoryEffects_List As Integer
        Dim StrList_PresidentData As Integer
        Dim StrList_FeatDemand_List As Integer
        Dim RegimeID3 As Integer
        Dim Results_Possibilities As SimpleList
        Dim Results_List As SimpleList
        Dim Results_List2 As SimpleList
        Dim i3 As Integer
        Dim i4 As Integer
        Dim i5 As Integer
        Dim Results_Demand() As String
        Dim RegimeID4 As Integer
        Dim StoryLine As Integer
        Dim ResNr2 As Integer
        Dim ResNr3 As Integer
        Dim CurrLine As Integer
        Dim tst As Integer
        Dim removeThis As Boolean
        Dim RegimeID5 As Integer
        Dim PresCode As String
        Dim LeaderTitle As String
        Dim analysed As SimpleList
        Dim test As String
        Dim Results_SpeechTitle() As String
        Dim Results_SpeechText() As String
        Dim Results_DemandId() As Integer
        Dim ResultId As Integer
        Dim ResultLine As Integer
        Dim FactionID_Holder() As Integer
        Dim DemandType_Holder() As Integer
        Dim ParInst_Holder() As Integer
        Dim Index_Holder() As Integer
        Dim LineNr_Holder() As Integer
        Dim ResultType() As String
        Dim r3 As Integer
        Dim r4 As Integer
        Dim r5 As Integer
        Dim p_data1 As Integer
        Dim DemandType_Holder2() As Integer
        Dim Index_Holder2() As Integer
        Dim farr_picID As String
        Dim filenameId As Integer
        Dim spriteNr As Integer
        Dim p_pic As Integer
        Dim mustCheckAgain As Boolean
        Dim mustbeDemandType As Integer
        Dim r0 As Integer
        Dim mustbeFactionID As Integer
        Dim mustbeParInst As Integer
        Dim StringHolder_demandType As String
        Dim StringHolder_showNothing As String
        Dim StringHolder_factionParInst As String
        Dim StringHolder_addToWordHolder As String
        Dim SearchFactionParInst As Integer
        Dim StringHolder2_factionParInst As String
        Dim StringHolder2_addToWordHolder As String
        Dim r1 As Integer
        Dim ResultMulti As Integer
        Dim HardCodedStoryID As Integer
        Dim ChoiceEventID As Integer
        Dim b_crown As String
        Dim FactionID As Integer
        Dim leaderTitle2 As String
        Dim charJobTitle As String
        Dim ct1 As Integer
        Dim regimeSpeechParInst As Integer
        Dim ParInst As Integer
        Dim demandText2 As String
        Dim demandText1 As String
        Dim variableDesc As String
        Dim word1 As String
        Dim word2 As String
        Dim word3 As String
        Dim word4 As String
        Dim word5 As String
        Dim widgetId6 As Integer
        Dim demandDefaultTitle As String
        Dim demandDefaultText As String
        Dim slot4Text As String
        Dim soFar As Integer
        Dim slot4Text_Holder() As String
        Dim mustCheck As Boolean
        Dim r2 As Integer
        Dim StringHolder As String
        Dim addToWordHolder As String
        Dim demandSynonym As String
        Dim TestLine As Integer
        Dim TestId As Integer
        Dim checkLine As Integer
        Dim CheckId As Integer
        Dim corrupted As Boolean
        Dim RegimeID6 As Integer
        Dim TempLine As Integer
        Dim PassedDemandID As Integer
        Dim removeDemandFromList As Integer
        Dim goalLine As Integer
        Dim goalKeyName As String
        Dim goalScoreType As Integer
        Dim goalPP As Integer
        Dim IncreaseByNr As Integer
        Dim Score As Integer
        Dim spriteNr234 As Integer
        Dim ParInst5 As Integer
        Dim spriteNr2 As Integer
        Dim StrList_DemandOps As Integer
        Dim response As String
        Dim relation As Integer
        Dim a2 As Integer
        Dim ca As String
        Dim cs As String
        Dim cy As String
        Dim lg As Integer
        Dim a3 As Integer
        Dim yMid As Integer
        Dim spriteNr23 As Integer
        Dim CharID As Integer
        Dim trueName As String
        Dim jobTitle As String
        Dim magicScore As String
        Dim tx As Integer
        Dim aw As Integer
        Dim bw As Integer
        Dim fh As Integer
        Dim ProfileNr As Integer
        Dim question As String
        Dim NamePm As String


        ' Each list handle is resolved from its library id in SE_Data. Later assignments replace
        ' earlier ones, so StrList_StoryData ends up as list 398, not 275.
        StrList_StoryData = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 275, 0, 0))
        StrList_CurrentRegimeHexesData = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 191, 0, 0))
        StrList_Politics = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 196, 0, 0))
        StrList_Countries = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 204, 0, 0))
        StrList_CurrentRegimeHexesData = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 191, 0, 0))
        StrList_Politics = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 196, 0, 0))
        StrList_LastSpeech = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 123, 0, 0))
        StrList_DemandOps = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 160, 0, 0))
        StrList_CurrentFactionDemands = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 289, 0, 0))
        StrList_CurrentRankingData = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 148, 0, 0))
        StrList_PolicyOptions = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 144, 0, 0))
        StrList_Jobs = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 184, 0, 0))
        StrList_Characters = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 143, 0, 0))
        StrList_Disasters = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 188, 0, 0))

        StrList_DemandOps = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(TextListSt, 160, 0, 0))
        StrList_CurrentRegimeHexesData = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 191, 0, 0))
        StrList_Politics = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 196, 0, 0))
        StrList_LastSpeech = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 123, 0, 0))
        StrList_Profiles = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 200, 0, 0))
        StrList_CurrentCharDemands = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 202, 0, 0))
        StrList_Stories = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 387, 0, 0))
        StrList_StoryData_SpeechList = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 397, 0, 0))
        StrList_StoryData = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 398, 0, 0))
        StrList_SpecialSituationsData_List = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 256, 0, 0))
        StrList_SpecialSituationsPolicyEffects_List = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 388, 0, 0))
        StrList_PresidentData = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 210, 0, 0))
        StrList_FeatDemand_List = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(TextListSt, 157, 0, 0))

        text = "demand"
        demandVerb = "demands that"

        Dim FoundSenate As Boolean
        Dim FoundParls As Boolean
        Dim authId As Integer
        Dim FoundPb As Boolean

        Dim r10 As Integer

        ' The regime of the current turn; every lookup and every stored goal row below is keyed by
        ' this id.
        RegimeID = game.Data.RegimeObj(game.Data.Turn).id
        ' The FindRow2 result is converted with Val, and a value above -1 is taken as "this regime
        ' has the effect".
        Dim parlsModule As Integer = CInt(Val(game.Data.StringListObj(StrList_SpecialSituationsPolicyEffects_List).FindRow2(1, 11, 0, RegimeID)))
        Dim senateModule As Integer = CInt(Val(game.Data.StringListObj(StrList_SpecialSituationsPolicyEffects_List).FindRow2(1, 28, 0, RegimeID)))
        Dim CPP As Integer = CInt(Val(game.Data.StringListObj(StrList_SpecialSituationsPolicyEffects_List).FindRow2(1, 29, 0, RegimeID)))
        FoundPb = False
        Heading = "people"
        ' The three checks run in this order, so the last one found wins. For example, a regime
        ' with both parliament and politburo effects gets "request" and the heading "Politburo".
        If parlsModule > -1 Then
            FoundParls = True
            text = "demand"
            Heading = "Parliament"
        End If
        If senateModule > -1 Then
            FoundSenate = True
            text = "motion"
            demandVerb = "has passed a motion that"
            Heading = "Senate"
        End If
        If CPP > -1 Then
            FoundPb = True
            text = "request"
            demandVerb = "requests that"
            Heading = "Politburo"
        End If
        ProfileNr = 0
        demandTitle = ""
        demandText = ""

        authId = 0
        i2 = 0
        ' authId uses the same priority as the heading: politburo 1 over senate 2 over parliament
        ' 3, and 0 when none is found.
        If FoundParls = True Then
            authId = 3
        End If
        If FoundSenate = True Then
            authId = 2
        End If
        If FoundPb = True Then
            authId = 1
        End If
        Col = 0

        Dim lastSpeechData As Integer = CInt(Val(game.Data.StringListObj(StrList_PresidentData).GetData2(0, RegimeID, 1, "lastSpeech", 2)))
        Results_List = New SimpleList
        ' Every speech-list row whose column 0 is positive becomes one candidate entry, built from
        ' column 1, the constant 100, column 0 and the row index i.
        For i = 0 To game.Data.StringListObj(StrList_StoryData_SpeechList).Length

            RegimeID2 = CInt(Val(game.Data.StringListObj(StrList_StoryData_SpeechList).Data(i, 0)))
            PresID = CInt(Val(game.Data.StringListObj(StrList_StoryData_SpeechList).Data(i, 1)))
            If RegimeID2 > 0 Then
                Results_List.Add(PresID, 100, RegimeID2, i, 0, 0, 0, True, False)
            End If
        Next

        ' The clone keeps every candidate for lookups, while Results_List itself shrinks as
        ' choices are taken further down.
        Results_List2 = Results_List.Clone
        ' Slots 1 to 3 hold the three choices. A skipped choice leaves its slot empty, so its
        ' button carries demand id 0 and shows no icon or score.
        ReDim Results_DemandId(4)
        ReDim Results_SpeechTitle(4)
        ReDim Results_SpeechText(4)
        ReDim Results_Demand(4)

        ' Clears the screen before anything is added; all text, buttons and hidden values below go
        ' onto this fresh page.
        IO_AddClear()
        If Results_List.Counter > -1 Then
            ResultLine = 0
            demandText = ""
            Dim variableTest As String = game.Data.StringListObj(StrList_Profiles).GetData(0, ProfileNr, 4)
            ' SoldiersMod only counts the three choice rounds A, B and C.
            For SoldiersMod = 1 To 3
                ' These outputs are reset each round so that no value from the previous choice
                ' leaks into the helper call or into the text built from it.
                parlsModule = 0
                senateModule = 0
                CPP = 0
                i3 = 0
                word1 = ""
                word2 = ""
                word3 = ""
                word4 = ""
                word5 = ""
                mustbeDemandType = 0
                demandMod = 0

                ' The helper receives the shrinking Results_List, so entries removed at the end of
                ' an earlier round cannot be picked again. Its return value is used both as the
                ' demand type and as the lookup key into the clone.
                ResultLine = Helper_GetViableDemandType(2, Results_List, parlsModule, senateModule, CPP, i3, word1, word2, word3, word4, word5, mustbeDemandType, "no profile")

                CurrLine = Results_List2.FindNr(ResultLine, -1, -1, -1, -1, -1)
                ' 0 (no demand could be set) or a type not in the list leaves this choice empty
                If CurrLine = -1 Then Continue For
                ' The entry's Data1 value selects the story row. Column 5 of that row becomes the
                ' key later used for the choice's icon and score.
                ResNr3 = Results_List2.Data1(CurrLine)
                Results_Demand(SoldiersMod) = game.Data.StringListObj(StrList_Stories).GetData(0, ResNr3, 5)

                'move the deadline round on while an open goal of this regime already uses it
                mustCheckAgain = True
                While mustCheckAgain = True
                    mustCheckAgain = False

                    ' For example, if open goals of this regime use rounds 3 and 4 and the helper
                    ' proposed 3, the first pass moves it to 4 and the next pass to 5. A final
                    ' pass with no match ends the loop.
                    For r0 = 0 To game.Data.StringListObj(StrList_StoryData).Length
                        mustbeFactionID = CInt(Val(game.Data.StringListObj(StrList_StoryData).Data(r0, 0)))
                        mustbeParInst = CInt(Val(game.Data.StringListObj(StrList_StoryData).Data(r0, 9)))

                        If mustbeFactionID = RegimeID AndAlso mustbeParInst = 0 Then

                            demandType = CInt(Val(game.Data.StringListObj(StrList_StoryData).Data(r0, 5)))

                            If demandType = mustbeDemandType Then


                                mustCheckAgain = True
                                mustbeDemandType += 1

                            End If

                        End If

                    Next
                End While

                ' Replaces the authority-specific verb set earlier, so every goal text reads like
                ' "The Senate can expect the ...".
                demandVerb = "can expect"

                ' parlsModule and CPP are passed as the current and target values, word4 as the
                ' key name, and word1 to word3 as coordinates and the city flag.
                Heler_DemandTextAndTitle(2, ResultLine, parlsModule, CPP, Heading, demandPP, demandMod, demandTitle, demandText, demandVerb, word4, word5, word1, word2, word3, "no profile")

                ' Only types the text helper handles set demandMod to 100. Any other type leaves
                ' it at 0, so nothing is stored and the choice stays empty.
                If demandMod > 0 Then
                    demandText = demandText & " The deadline to achieve this is set for round " & mustbeDemandType.ToString & "."
                    ' New goal ids continue from the highest id in column 11. For example, a
                    ' highest id of 7 gives 8, and an empty list or values below 1 give 1.
                    DeathLine = game.Data.StringListObj(StrList_StoryData).GetHighestValue(11, False)
                    If DeathLine < 1 Then DeathLine = 0
                    DeathLine += 1
                    ' Keyed by the new id, the hidden value carries the candidate's Data2 from the
                    ' full clone, so the chosen goal can be traced back to its source.
                    IO_AddHidden("FEATDEMANDROW" & DeathLine.ToString, Results_List2.Data2(CurrLine))

                    ' Column layout of a goal row: regime, type, three data words, deadline round,
                    ' text, modifier, -1, 99, 0, id, title. Because column 9 is 99 rather than 0,
                    ' goals added here are not counted by the deadline scan for the later choices
                    ' of this same speech.
                    game.Data.StringListObj(StrList_StoryData).AddRowWithData(RegimeID.ToString, ResultLine.ToString, word1, word2, word3, mustbeDemandType.ToString, demandText, demandMod.ToString, "-1", "99", "0", DeathLine.ToString, demandTitle, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    Results_DemandId(SoldiersMod) = DeathLine
                    Results_SpeechTitle(SoldiersMod) = "Your goal is " & demandTitle
                    Results_SpeechText(SoldiersMod) = demandText

                    'allow a demand only once among the three choices
                    r1 = Results_List.FindData(ResultLine, 1)
                    ' The chosen entry is removed. Any other entry sharing its Data1 value goes
                    ' too, so two choices cannot come from the same source.
                    Results_List.Remove(ResultLine)

                    ' Walks backwards so that removing an entry does not shift the positions still
                    ' to be visited.
                    For p_data1 = Results_List.Counter To 0 Step -1
                        If Results_List.Data1(p_data1) = r1 Then
                            Results_List.RemoveNr(p_data1)
                        End If
                    Next

                End If

            Next

        Else
            ' Reached only when no speech-list row had a positive column 0, so there was nothing
            ' to offer.
            MsgBox("Bug 1133443")
        End If


        ' Stamps the current round as this regime's last speech, even when fewer than three goals
        ' could be stored.
        game.Data.StringListObj(StrList_PresidentData).SetData2(0, RegimeID, 1, "lastSpeech", 2, game.Data.Round, True)


        Dim specialResults As New SimpleList
        ' The speaking character comes from column 6 of profile 0. A value of -1 falls back to the
        ' regime's character found by Helper_GetCharacterId with role 8.
        RegimeID5 = CInt(Val(game.Data.StringListObj(StrList_Profiles).GetData(0, ProfileNr, 6)))

        If RegimeID5 = -1 Then
            RegimeID5 = Helper_GetCharacterId(RegimeID, 8, -1, 0, -1)
        End If

        ' Titles are read from the politics list row of that character. b_crown only holds a title
        ' here and is reused as the button label further down.
        LeaderTitle = game.Data.StringListObj(StrList_Politics).GetData(0, RegimeID5, 2)
        b_crown = game.Data.StringListObj(StrList_Politics).GetData(0, RegimeID5, 3)
        leaderTitle2 = game.Data.StringListObj(StrList_Politics).GetData(0, RegimeID5, 4)
        charJobTitle = Helper_GetCharacterJobTitle(RegimeID5, False, False)
        IO_AddHidden("STORYID", storyId)
        IO_AddHidden("CHARID", RegimeID5)
        ' DeathLine still holds the id of the last goal stored in the loop, or 0 if none was
        ' stored.
        IO_AddHidden("DEMANDID", DeathLine)
        IO_AddHidden("INSTANCE1ID", instance1id)

        question = "Policy Speech"
        ' ct1 is the running y position. Every text and button height is added to it so the next
        ' element starts below.
        ct1 = Helper_TextIntro(question, 4, RegimeID5, 0)
        ct1 += 30
        NamePm = b_crown & " " & leaderTitle2
        question = "Sir," & vbCrLf & vbCrLf
        question = question & "A policy speech is due." & vbCrLf & vbCrLf & "The " & Heading & " and your subjects are eager to hear about your short term priorities. A choice between the following three goals is expected..."
        ct1 += IO_AddTextAndReturnHeight(question, 0, ct1, 800, IO_ColNr.Black, IO_FontNr.Regular)
        ' The same event is attached to every choice button; the buttons differ only by the goal
        ' id they carry.
        HardCodedStoryID = CheckGetEventByLib("SE_Present", 517, 0, 0)
        ' This reward and penalty text is appended to each goal's tooltip, not drawn on the page.
        question = "On succesful delivery of your promised goal you will gain +10% Word Score, while failure will cost you -20% Word Score."
        ct1 += 20

        StrList_PermitFacetPolicies = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(TextListSt, 258, 0, 0))
        For r2 = 1 To 3
            If r2 = 1 Then
                b_crown = "A."
            End If
            If r2 = 2 Then
                b_crown = "B."
            End If
            If r2 = 3 Then
                b_crown = "C."
            End If


            ' The button passes Results_DemandId(r2) as its value, so the event receives the id of
            ' the stored goal row, or 0 for a skipped slot.
            IO_AddButton(b_crown, 0, ct1, 50, "CHOICE", Results_DemandId(r2), 0, Results_SpeechText(r2) & vbCrLf & vbCrLf & question, HardCodedStoryID, 0)
            ct1 += IO_AddTextAndReturnHeight(Results_SpeechTitle(r2), 70, ct1 + 4, 700, IO_ColNr.Black, IO_FontNr.Regular)
            ct1 += 15
            ' relation is the x cursor for the line under the goal title, starting at 70 and
            ' growing by the width of each piece drawn.
            relation = 70

            If Not String.IsNullOrEmpty(Results_Demand(r2)) Then

                relation += 2 + IO_AddTextAndReturnWidth(Results_Demand(r2), relation, ct1 - 6, 340, IO_ColNr.Black, IO_FontNr.Regular)

                ' The facet-policy row keyed by the goal's key gives the sheet name (column 4), a
                ' picture number (column 5) and the sprite row (column 6).
                ca = game.Data.StringListObj(StrList_PermitFacetPolicies).GetData(0, Results_Demand(r2), 4)
                a3 = CInt(Val(game.Data.StringListObj(StrList_PermitFacetPolicies).GetData(0, Results_Demand(r2), 5)))
                yMid = CInt(Val(game.Data.StringListObj(StrList_PermitFacetPolicies).GetData(0, Results_Demand(r2), 6)))
                ' The icon is drawn only when both a sheet name longer than one character and a
                ' positive picture number exist.
                If ca.Length > 1 And a3 > 0 Then
                    spriteNr23 = game.Data.FindEventPic(a3, ca)
                    ' yMid picks the 32-pixel row on the sheet, and the cell is drawn shrunk to 28
                    ' by 28.
                    IO_AddEventPicFromSheet(yMid * 32, 0, 32, 32, relation, ct1 - 8, 28, 28, spriteNr23)
                    relation += 30
                End If

                ' Reads the regime's current score stored under this goal's key in the president
                ' data, keyed by name through GetData2.
                Score = CInt(Val(game.Data.StringListObj(StrList_PresidentData).GetData2(0, RegimeID, 1, Results_Demand(r2), 2)))
                IncreaseByNr = Helper_GetInversePercentage(Score, 10, 100)


                ' charJobTitle is reused here as a plain holder for the figure shown after "+".
                charJobTitle = IncreaseByNr.ToString

                relation += 5 + IO_AddTextAndReturnWidth("+" & charJobTitle, relation, ct1 - 12, 540, IO_ColNr.GreenDarker, IO_FontNr.RegularBiggerBold)

            End If
            ct1 += 15
        Next

        ' The fourth option carries value 0, the same as a skipped slot, and its tooltip states
        ' the immediate cost.
        IO_AddButton("D.", 0, ct1, 50, "CHOICE", 0, 0, "Will cost you an immediate -5% Word Score due to perceived indecisiveness.", HardCodedStoryID, 0)
        ct1 += IO_AddTextAndReturnHeight("Stay vague. Do not commit.", 70, ct1 + 4, 700, IO_ColNr.Black, IO_FontNr.Regular)
        ct1 += 15

        ct1 += 15
        ' The closing text comes from the same character used for the intro, drawn below the last
        ' button.
        question = Helper_TextExtro(4, RegimeID5)
        IO_AddText(question, 0, ct1, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)


    End Sub



    ''' <summary>
    ''' Turns a demand type plus its current value t1 and target t3 into a one-line title and a full
    ''' sentence, and sets demandPP to 0 and demandMod to 100 whenever the type matches one of the
    ''' blocks. Each block is a separate If, and the ranges do not overlap, so at most one block
    ''' runs. A type outside every range leaves all ByRef outputs as the caller passed them; the
    ''' speech maker relies on this by resetting demandMod to 0 first.
    ''' </summary>
    Sub Heler_DemandTextAndTitle(ByVal mode As Integer, ByVal demandType As Integer, ByVal t1 As Integer, ByVal t3 As Integer, ByVal factionName As String, ByRef demandPP As Integer, ByRef demandMod As Integer, ByRef demandTitle As String, ByRef demandText As String, ByRef demandVerb As String, ByVal keyName1 As String, ByVal keyName2 As String, ByVal data1 As String, ByVal data2 As String, ByVal data3 As String, ByVal profile As String)

        If demandType = 1 Then
            demandPP = 0
            demandMod = 100
            ' Titles end in a period and a space because the caller prefixes them with "Your goal
            ' is ".
            demandTitle = "the '" & profile & "' profile reaches at least " & t3.ToString & " points. "
            demandText = "The " & factionName & " " & demandVerb & " the '" & profile & "' profile is to be raised from the current " & t1.ToString & " points to " & t3.ToString & ". "
        End If

        If demandType = 2 Then
            demandPP = 0
            demandMod = 100
            ' data3 equal to "1" marks the target as a city; any other value, including empty,
            ' gives the hex wording. data1 and data2 are printed as coordinates.
            If data3 = "1" Then
                demandTitle = "the City '" & keyName1 & "' is to be conquered. "
                demandText = "The " & factionName & " " & demandVerb & " the city '" & keyName1 & "' (" & data1 & "," & data2 & ") is to be conquered. "
            Else
                demandTitle = "the Hex '" & keyName1 & "' is to be conquered. "
                demandText = "The " & factionName & " " & demandVerb & " the Hex '" & keyName1 & "' (" & data1 & "," & data2 & ") is to be conquered. "
            End If

        End If

        If demandType = 11 Then
            demandPP = 0
            demandMod = 100
            demandTitle = "the % of Soldiers of our subjects reach at least " & t3.ToString & "%. "
            demandText = "The " & factionName & " " & demandVerb & " the % of Soldiers of our subjects is to be raised from the current " & t1.ToString & "% to " & t3.ToString & "%. "
        End If
        If demandType = 12 Then
            demandPP = 0
            demandMod = 100
            demandTitle = "the % of Workers of our subjects reach at least " & t3.ToString & "%. "
            demandText = "The " & factionName & " " & demandVerb & " the % of Workers of our subjects is to be raised from the current " & t1.ToString & "% to " & t3.ToString & "%. "
        End If
        If demandType >= 21 And demandType <= 25 Then
            demandPP = 0
            demandMod = 100
            demandTitle = "the " & keyName1 & " of our Zones reach at least " & t3.ToString & " points. "
            demandText = "The " & factionName & " " & demandVerb & " the " & keyName1 & " of our Zones is to be raised from the current " & t1.ToString & " points to " & t3.ToString & " points. "
        End If

        If (demandType >= 31 And demandType <= 34) Or demandType = 92 Then
            demandPP = 0
            demandMod = 100
            demandTitle = "our " & keyName1 & " assets reach at least " & t3.ToString & " levels. "
            demandText = "The " & factionName & " " & demandVerb & " our " & keyName1 & " assets total levels increase from " & t1.ToString & " to " & t3.ToString & " levels. "
            ' Only type 31 adds the note that all BP producing assets count; types 32 to 34 and 92
            ' share the same wording without it.
            If demandType = 31 Then
                demandText = demandText & "(All BP producing Assets count)"
            End If
        End If
        If demandType >= 41 And demandType <= 43 Then
            demandPP = 0
            demandMod = 100
            demandTitle = "our average " & keyName1 & " to reach at least " & t3.ToString & "%. "
            demandText = "The " & factionName & " " & demandVerb & " our average " & keyName1 & " goes up from " & t1.ToString & "% to " & t3.ToString & "%. "
        End If
        If demandType = 51 Then
            demandPP = 0
            demandMod = 100
            demandTitle = "the number of hexes on which we have recon reaches " & t3.ToString & ". "
            demandText = "The " & factionName & " " & demandVerb & " the number of Hexes we have recon on increases from the current " & t1.ToString & " to " & t3.ToString & " hexes. "
        End If
        If demandType = 52 Then
            demandPP = 0
            demandMod = 100
            ' Victory points are stored in tenths. For example, t3 = 125 is shown as 12.5 and t1 =
            ' 90 as 9.
            demandTitle = "the number of Victory Points reach at least " & System.Math.Round(t3 / 10, 1).ToString.ToString & ". "
            demandText = "The " & factionName & " " & demandVerb & " the number of Victory Points increases from the current " & System.Math.Round(t1 / 10, 1).ToString & " to " & System.Math.Round(t3 / 10, 1).ToString & " points. "
        End If
        If demandType = 53 Then
            demandPP = 0
            demandMod = 100
            demandTitle = "the number of Leaders in our service goes up to " & t3.ToString & ". "
            demandText = "The " & factionName & " " & demandVerb & " the number of Leaders in our service increases from the current " & t1.ToString & " to " & t3.ToString & " Leaders. "
        End If
        If demandType = 54 Then
            demandPP = 0
            demandMod = 100
            demandTitle = "the number of Regimes we are at Peace with goes up to " & t3.ToString & ". "
            demandText = "The " & factionName & " " & demandVerb & " the number of bordering Regimes we are at Peace with increases from the current " & t1.ToString & " to " & t3.ToString & " Regimes. "
        End If
        If demandType = 55 Then
            demandPP = 0
            demandMod = 100
            demandTitle = "our average relation with other regimes reaches " & t3.ToString & ". "
            demandText = "The " & factionName & " " & demandVerb & " the average relation with bordering Regimes increases from the current " & t1.ToString & " to " & t3.ToString & " points. "
        End If
        If demandType = 56 Then
            demandPP = 0
            demandMod = 100
            demandTitle = "the average Zones' long term casualties drops to " & t3.ToString & ". "
            ' Unlike the other types, this goal is reached by going down, so t3 is worded as a
            ' maximum.
            demandText = "The " & factionName & " " & demandVerb & " the average Zone's long term casualties drops from " & t1.ToString & " to maximally " & t3.ToString & " casualties. "
        End If

        If demandType = 71 Then
            demandPP = 0
            demandMod = 100
            demandTitle = "for the BP production to reach " & t3.ToString & ". "
            demandText = "The " & factionName & " " & demandVerb & " the BP production increases from " & t1.ToString & " BP to " & t3.ToString & " BP. "
        End If

        If demandType >= 81 And demandType <= 83 Then
            demandPP = 0
            demandMod = 100
            ' Levels are stored in hundredths. For example, t3 = 250 is shown as 2.5 and t1 = 175
            ' as 1.75.
            demandTitle = "our " & keyName1 & " Level reaches " & System.Math.Round(t3 / 100, 2).ToString & ". "
            demandText = "The " & factionName & " " & demandVerb & " our " & keyName1 & " Level increases from level " & System.Math.Round(t1 / 100, 2).ToString & " to level " & System.Math.Round(t3 / 100, 2).ToString & ". "
        End If

        If demandType = 91 Then
            demandPP = 0
            demandMod = 100
            demandTitle = "we are at War with " & keyName1 & ". "
            ' keyName1 here is the name of the regime to go to war with.
            demandText = "The " & factionName & " " & demandVerb & " that we go to War with " & keyName1 & ". "
        End If

    End Sub


End Class
