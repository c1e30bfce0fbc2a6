' Resolves the regime's pending law vote and reports the result. The vote parameters are read from
' the regime's tag row, and the player's CHOICE stance turns them into an intent value, a PP cost
' and shifts to the regime profile values. Each faction's seats then vote by dice, and the outcome
' is written to the law tables. Some leaders' profile scores and each voting faction's theory
' attitudes are nudged. Last, the vote tags are cleared, the story row is removed and a vidcom
' message is shown. The tag reads come first and their clearing comes last, and tempList9x, filled
' in the seat loop, drives the attitude loop.
Option Strict On
Imports WindowsApplication1.DrawMod
Partial Public Class EventRelatedClass
    ''' <summary>
    ''' storyId is matched against column 11 of the SE_Present list at the end, and the matching row
    ''' is removed once the vote has been resolved.
    ''' </summary>
    Public Sub ExecHardcodedDecision_LawVote(ByVal storyId As Integer)
        Dim listName2 As String = "SE_Data"
        Dim listName3 As String = "SE_Politics"
        Dim listID3 As Integer, listID5 As Integer, listID10 As Integer
        Dim i As Integer, int0 As Integer, int1 As Integer, scaleIndex As Integer, seatIndex As Integer
        Dim t0 As Integer, t1 As Integer, t9 As Integer, section As Integer
        Dim temp9 As Integer, temp66 As Integer, temp88 As Integer, defectRoll As Integer, lastScore As Integer
        Dim tempDicScore As Integer
        Dim str As String, txt As String = ""
        Dim managedString As String
        Dim layerDepth As Integer, pollGroupId As Integer

        Dim ioListId As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        ' Each lookup passes a list group name and number to CheckStringlistID and turns the
        ' result into an index into game.Data.StringListObj with GetStringListByID. Every later
        ' read and write of game data goes through these indexes.
        listID10 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listName2, 197, 0, 0)) 'SE_Nation_Overview
        Dim regimeTurn As Integer = game.Data.RegimeObj(game.Data.Turn).id

        listID5 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listName2, 191, 0, 0)) 'SE_Political_Pressure
        Dim hardStringListId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listName2, 196, 0, 0))  'SE_Data_Hard
        Dim decisionTypeStringlistId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listName2, 204, 0, 0))  'SE_Data_DecisionTypes
        listID5 = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listName2, 191, 0, 0)) 'SE_Political_Pressure
        Dim molStringlistId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listName2, 123, 0, 0)) 'SE_data_mindofleaders
        Dim factionStrId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listName2, 148, 0, 0)) 'SE_data_factions
        Dim personStrId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listName2, 144, 0, 0)) 'SE_data_captureimprisoncharacter
        Dim mindofleaderlawsId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listName2, 184, 0, 0)) 'SE_data_MindOfLeadersLaws
        Dim mindofleaderattravectorsId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listName2, 185, 0, 0)) 'SE_data_mindofleadersAttraVectors
        Dim mindofleadersattribute_persInuserefId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listName2, 189, 0, 0)) 'SE_data_MindOfLeadersAttributes_PersonalInuse
        Dim mindofleadersmindreadingteamsId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listName2, 188, 0, 0)) 'SE_data_MindOfLeadersMindReadingTeams
        Dim mindofleadersCharacterStringlistId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listName2, 186, 0, 0)) 'SE_data_MindOfLeadersCharacters
        Dim mindofleadersDefaultAgendaStrId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listName2, 190, 0, 0)) 'SE_data_MindOfLeadersDefaultAgenda
        Dim mindofLeadersSummoningStringlistId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listName2, 187, 0, 0)) 'SE_data_MindOfLeadersSummoning
        Dim minOfLeadersCharacterAttributes_permUserefId As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(listName2, 200, 0, 0)) 'SE_data_MindOfLeadersAttributes_permanentUseful


        Dim hostileGoalsStringlistId As Integer = DrawMod.TGame.HandyFunctionsObj.
            GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listName2, 143, 0, 0)) 'SE_data_faction_hostilegoals
        Dim factionTagSId As Integer = DrawMod.TGame.HandyFunctionsObj.
            GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listName2, 210, 0, 0))  'SE_Data_Tags

        Dim power_LegislationStringlistId As Integer = DrawMod.TGame.HandyFunctionsObj.
            GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listName2, 306, 0, 0)) 'SE_Power_Law
        Dim factionLawEnactStatusStringlistId As Integer = DrawMod.TGame.HandyFunctionsObj.
            GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listName3, 572, 0, 0)) 'SE_Politics_Laws
        Dim factionLawProfileVotesStringlistId As Integer = DrawMod.TGame.HandyFunctionsObj.
            GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listName3, 573, 0, 0))
        Dim factionTheoryAttitudeStringlistId As Integer = DrawMod.TGame.HandyFunctionsObj.
            GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listName3, 574, 0, 0)) 'SE_Politics_faction_TheoryAttitude
        Dim factionLawVotesStringlistId As Integer = DrawMod.TGame.HandyFunctionsObj.
            GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listName3, 576, 0, 0))

        Dim factionIdToVote_Content As SimpleList = New SimpleList
        Dim characterId As Integer

        ' characterId is the speaker for the acknowledgement sound and the vidcom shown at the end
        ' of the method.
        characterId = Helper_GetCharacterId(regimeTurn, 8, 0, 0, -1)
        Dim listen As Boolean = False
        Dim sec As Integer = game.Data.RegimeObj(game.Data.Turn).id
        ' These vote tags live on the regime's row in the tags list and are set back to 0 at the
        ' end of this method, so a vote is only resolved once.
        Dim vote_LawId As Integer = CInt(Val(game.Data.StringListObj(factionTagSId).GetData2(0, sec, 1, "voteLaw", 2)))
        Dim vote_Type As Integer = CInt(Val(game.Data.StringListObj(factionTagSId).GetData2(0, sec, 1, "voteType", 2)))
        Dim vote_OtherLawId As Integer = CInt(Val(game.Data.StringListObj(factionTagSId).GetData2(0, sec, 1, "voteOtherLaw", 2)))
        Dim vote_InitiativeScore As Integer = CInt(Val(game.Data.StringListObj(factionTagSId).GetData2(0, sec, 1, "voteInitiative", 2)))
        Dim vote_Forced As Integer = CInt(Val(game.Data.StringListObj(factionTagSId).GetData2(0, sec, 1, "voteForced", 2)))
        ' word is the regime's Word Score. The value 50 leaves intent unscaled, and an influencing
        ' stance spends part of it further down.
        Dim word As Integer = CInt(Val(game.Data.StringListObj(factionTagSId).GetData2(0, regimeTurn, 1, "word", 2)))
        Dim tempId As Integer
        managedString = ""
        listID3 = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(listName2, 388, 0, 0)) 'SE_Characters_in_Factions
        ' FindRow2 gives -1 when the regime has no matching row, so each body flag depends only on
        ' whether such a row exists.
        Dim layerId As Integer = CInt(Val(game.Data.StringListObj(listID3).FindRow2(1, 11, 0, sec))) 'Parliament
        Dim layerId2 As Integer = CInt(Val(game.Data.StringListObj(listID3).FindRow2(1, 28, 0, sec))) 'Senate
        Dim layerId3 As Integer = CInt(Val(game.Data.StringListObj(listID3).FindRow2(1, 29, 0, sec))) 'Politburo
        Dim hasParliament As Boolean = False
        Dim hasSenate As Boolean = False
        Dim hasPolitburo As Boolean = False
        If layerId > -1 Then hasParliament = True
        If layerId2 > -1 Then hasSenate = True
        If layerId3 > -1 Then hasPolitburo = True
        Dim body1 As String = ""
        ' Later checks overwrite earlier ones, so Politburo takes precedence over Senate and
        ' Senate over Parliament. With none of them, the body name stays empty.
        If hasParliament Then body1 = "Parliament"
        If hasSenate Then body1 = "Senate"
        If hasPolitburo Then body1 = "Politburo"


        ' The law row is keyed by vote_LawId in column 0. Column 7 names the political scale, and
        ' that name is also the tag key read into tempId below.
        Dim lawName As String = game.Data.StringListObj(factionLawEnactStatusStringlistId).GetData(0, vote_LawId, 2) 'name of law or civil action
        Dim profileName As String = game.Data.StringListObj(factionLawEnactStatusStringlistId).GetData(0, vote_LawId, 7) 'name of political scale
        Dim whichFaction As String = ""
        ' vote_InitiativeScore is compared with faction ids in the seat loop, so here it is used
        ' to look up the name of the faction that raised the vote.
        If vote_InitiativeScore > 0 Then
            whichFaction = game.Data.StringListObj(minOfLeadersCharacterAttributes_permUserefId).GetData(0, vote_InitiativeScore, 4)
        End If
        If vote_InitiativeScore < 1 Then
            managedString &= "Secretary is now calling the " & body1 & " to a vote "
        Else
            managedString = managedString & whichFaction & " is now calling the " & body1 & " to a vote "
        End If
        ' vote_Type 1 is an enact vote and every value of 2 or more is a retraction. Types 3 and 4
        ' also carry a forced bonus further down.
        If vote_Type = 1 Then
            managedString &= "whether to enact the '"
        ElseIf vote_Type >= 2 Then
            managedString &= "Wheter to retract the '"
        End If
        managedString &= lawName & "'. "
        ' tempId is the regime's current value on the law's scale. It is shifted by the stance and
        ' written back clamped to 0..100.
        tempId = CInt(Val(game.Data.StringListObj(factionTagSId).GetData2(0, regimeTurn, 1, profileName, 2)))
        Dim last As Integer = 5
        Dim txt3 As String = ""
        ' Stances 1 to 3 push for the law with decreasing force, 4 waits, and 5 to 7 mirror 3 to 1
        ' against it. A missing or non-positive choice falls back to waiting.
        Dim herStance As Integer = CInt(Val(CheckUDSKey("CHOICE", "", 0, 0)))
        If herStance < 1 Then herStance = 4 'waiting is best based on normal decision_choices and events
        ' These three values are the PP costs for strong, medium and light stances before they are
        ' reused as scratch variables. A Senate halves them and a Politburo quarters them. If both
        ' flags are set, they are divided by 8 in total: 20 becomes 10 and then CInt(2.5) = 2 by
        ' banker's rounding.
        Dim vectorScorePerIntent As Integer = 80
        Dim ppCostScorePerIntent As Integer = 40
        Dim attitudeScorePerIntent As Integer = 20
        If hasSenate Then
            vectorScorePerIntent = CInt(vectorScorePerIntent / 2)
            ppCostScorePerIntent = CInt(ppCostScorePerIntent / 2)
            attitudeScorePerIntent = CInt(attitudeScorePerIntent / 2)
        End If
        If hasPolitburo Then
            vectorScorePerIntent = CInt(vectorScorePerIntent / 4)
            ppCostScorePerIntent = CInt(ppCostScorePerIntent / 4)
            attitudeScorePerIntent = CInt(attitudeScorePerIntent / 4)
        End If
        Dim eventIntent As Integer = 0
        Dim influencingIntent As Integer = 0
        Dim ppCostScore As Integer = 0
        Dim layerPPCostScorePerIntent As Integer = 3
        Dim ic3 As Integer = 0
        Dim autocracyScore As Integer = 0
        Dim meritocracyScore As Integer = 0
        Dim temp77 As Integer
        ' Stances 1 and 7 roll 8d20 intent, cost 9% Word Score, shift the scale 20% and lower
        ' democracy 10%. Stances 2 and 6 use 4d20, 6%, 15% and -5%. Stances 3 and 5 use 2d20, 3%,
        ' 10% and 0%. Waiting keeps the defaults of no roll, a 5% shift and +3% democracy.
        If herStance = 1 Or herStance = 7 Then
            eventIntent = Helper_RollDice(20, 8)
            txt3 = "8d20 influencing roll resulted in "
            influencingIntent = 9
            last = 20
            ppCostScore = vectorScorePerIntent
            layerPPCostScorePerIntent = -10
        End If
        If herStance = 2 Or herStance = 6 Then
            eventIntent = Helper_RollDice(20, 4)
            txt3 = "4d20 influencing roll resulted in "
            influencingIntent = 6
            last = 15
            ppCostScore = ppCostScorePerIntent
            layerPPCostScorePerIntent = -5
        End If
        If herStance = 3 Or herStance = 5 Then
            eventIntent = Helper_RollDice(20, 2)
            txt3 = "2d20 influencing roll resulted in "
            influencingIntent = 3
            last = 10
            ppCostScore = attitudeScorePerIntent
            layerPPCostScorePerIntent = 0
        End If
        ' Against-stances flip the rolled intent and turn the shift into a pull that is 5 smaller.
        ' Stance 7 gives -20 + 5 = -15, stance 6 gives -10, and stance 5 gives -5.
        If herStance > 4 Then
            eventIntent = -eventIntent 'negative intent
        End If
        If herStance > 4 Then
            last = -last
            last += 5
        End If
        ' The Word Score cost shrinks in Senates and Politburos but rounds up and never drops
        ' below 1. Stance 1 costs 9, becomes ceil(4.5) = 5 with a Senate, and becomes ceil(2.25) =
        ' 3 with a Politburo.
        If influencingIntent > 0 Then
            If hasSenate Then
                influencingIntent = Math.Max(1, CInt(Math.Ceiling(influencingIntent / 2)))
            End If
            If hasPolitburo Then
                influencingIntent = Math.Max(1, CInt(Math.Ceiling(influencingIntent / 4)))
            End If
            If influencingIntent < 1 Then influencingIntent = 1
        End If
        ' The law's scale adds extra profile drift: "mind" raises the democracy change by 2
        ' points, "fist" and "enforcement" feed autocracy, and "commerce" and "heart" feed
        ' meritocracy. Only one of them can match.
        If profileName = "mind" Then
            layerPPCostScorePerIntent += 2
        End If
        If profileName = "fist" Then
            autocracyScore += 4
        End If
        If profileName = "enforcement" Then
            autocracyScore += 3
        End If
        If profileName = "commerce" Then
            meritocracyScore += 4
        End If
        If profileName = "heart" Then
            meritocracyScore += 3
        End If
        ' Intent is scaled by word / 50 and rounded by CInt. For example, a roll of 60 with a Word
        ' Score of 40 gives 60 * 40 / 50 = +48 intent.
        If eventIntent <> 0 Then
            If eventIntent > 0 Then
                txt3 &= "+"
            End If
            txt3 &= eventIntent.ToString
            txt3 &= " Intent. "
            If word <> 50 Then
                txt3 &= "Word Score (" & word.ToString & ") modifies this to "
                eventIntent = CInt(eventIntent * word / CDbl(50 / 1))
                If eventIntent > 0 Then
                    txt3 &= "+"
                End If
                txt3 &= eventIntent.ToString
                txt3 &= " Intent. "
            End If
        End If

        ' Forced retractions add vote_Forced to the event intent here. The seat loop also adds it
        ' to each faction's own retraction intent.
        If vote_Type = 3 And vote_Forced > 0 Then
            eventIntent += vote_Forced
            txt3 &= "Retract Vote is done to make another more desirable Law pass. This gives +" & vote_Forced.ToString & " Intent. "
        End If
        If vote_Type = 4 And vote_Forced > 0 Then
            eventIntent += vote_Forced
            txt3 &= "Retract Vote is forced because there are too many Laws. This gives +" & vote_Forced.ToString & " Intent. "
        End If
        ' Waiting never spends Word Score, because only a positive influencingIntent reaches the
        ' write below.
        If herStance = 4 Then influencingIntent = 0
        If influencingIntent > 0 Then
            ' The Word Score drops by influencingIntent percent of itself, with a minimum drop of
            ' 1. For example, word 50 at 9% gives CInt(4.5) = 4, leaving 46.
            word = word - Math.Max(1, CInt(word * influencingIntent / CDbl(100 / 1)))
            If word < 0 Then word = 0
            txt3 &= "Your influencing operation resulted in -" & influencingIntent.ToString & " Word Score as you are using up goodwill. "
            game.Data.StringListObj(factionTagSId).SetData2(0, sec, 1, "word", 2, word, False)
        End If
        ' Positive changes go through GetInversePercentage, and negative ones take a ceiling of
        ' value * percent / 100. For example, democracy 60 at -10 gives ceil(-6) = -6, which
        ' leaves 54, clamped to 0..100.
        If layerPPCostScorePerIntent <> 0 Then
            vectorScorePerIntent = CInt(Val(game.Data.StringListObj(factionTagSId).GetData2(0, sec, 1, "democracy", 2)))
            temp77 = 0
            If layerPPCostScorePerIntent > 0 Then
                temp77 = GetInversePercentage(vectorScorePerIntent, layerPPCostScorePerIntent, 100)
            Else
                temp77 = CInt(Math.Ceiling(vectorScorePerIntent * layerPPCostScorePerIntent / CDbl(100 / 1)))
            End If
            If temp77 > 0 Then
                txt3 &= "Democracy Profile +" & temp77.ToString & ". "
            ElseIf temp77 < 0 Then
                txt3 &= "Democracy Profile " & temp77.ToString & ". "
            End If
            vectorScorePerIntent += temp77
            vectorScorePerIntent = Math.Max(0, Math.Min(100, vectorScorePerIntent))
            game.Data.StringListObj(factionTagSId).SetData2(0, sec, 1, "democracy", 2, vectorScorePerIntent, False)
        End If
        ' autocracyScore and meritocracyScore only ever get positive values above, so when these
        ' blocks run they use GetInversePercentage.
        If autocracyScore <> 0 Then
            vectorScorePerIntent = CInt(Val(game.Data.StringListObj(factionTagSId).GetData2(0, sec, 1, "autocracy", 2)))
            temp77 = 0
            If autocracyScore > 0 Then
                temp77 = GetInversePercentage(vectorScorePerIntent, autocracyScore, 100)
            Else
                temp77 = CInt(Math.Ceiling(vectorScorePerIntent * autocracyScore / CDbl(100 / 1)))
            End If
            If temp77 > 0 Then
                txt3 &= "Autocracy Profile +" & temp77.ToString & ". "
            ElseIf temp77 < 0 Then
                txt3 &= "Autocracy Profile " & temp77.ToString & ". "
            End If
            vectorScorePerIntent += temp77
            vectorScorePerIntent = Math.Max(0, Math.Min(100, vectorScorePerIntent))
            game.Data.StringListObj(factionTagSId).SetData2(0, sec, 1, "autocracy", 2, vectorScorePerIntent, False)
        End If
        If meritocracyScore <> 0 Then
            vectorScorePerIntent = CInt(Val(game.Data.StringListObj(factionTagSId).GetData2(0, sec, 1, "meritocracy", 2)))
            temp77 = 0
            If meritocracyScore > 0 Then
                temp77 = GetInversePercentage(vectorScorePerIntent, meritocracyScore, 100)
            Else
                temp77 = CInt(Math.Ceiling(vectorScorePerIntent * meritocracyScore / CDbl(100 / 1)))
            End If
            If temp77 > 0 Then
                txt3 &= "Meritocracy Profile +" & temp77.ToString & ". "
            ElseIf temp77 < 0 Then
                txt3 &= "Meritocracy Profile " & temp77.ToString & ". "
            End If
            vectorScorePerIntent += temp77
            vectorScorePerIntent = Math.Max(0, Math.Min(100, vectorScorePerIntent))
            game.Data.StringListObj(factionTagSId).SetData2(0, sec, 1, "meritocracy", 2, vectorScorePerIntent, False)
        End If
        ' A retraction flips the direction, so pushing for the vote pulls the law's scale down.
        ' For example, stance 1 on a retraction with tempId 70 gives ceil(70 * -20 / 100) = -14,
        ' which leaves 56.
        If vote_Type >= 2 Then last = -last
        If last > 0 Then
            vectorScorePerIntent = GetInversePercentage(tempId, last, 100)
        Else
            vectorScorePerIntent = CInt(Math.Ceiling(tempId * last / CDbl(100 / 1)))
        End If
        tempId = tempId + vectorScorePerIntent 'leaning back
        If tempId < 0 Then tempId = 0
        If tempId > 100 Then tempId = 100
        game.Data.StringListObj(factionTagSId).SetData2(0, sec, 1, profileName, 2, tempId, False)
        Dim decisionMsg As String = "Your decision to "
        Dim fo2 As String = "+"
        ' A zero or negative change is printed with no extra sign, because a negative number
        ' already carries its own "-".
        If vectorScorePerIntent < 1 Then fo2 = ""
        If herStance = 4 Then decisionMsg &= "lean back and see what the vote will be has changed " & profileName & " with " & fo2 & vectorScorePerIntent.ToString & "."
        If herStance = 1 Then decisionMsg &= "command a favorable vote has changed " & profileName & " with " & fo2 & vectorScorePerIntent.ToString & "."
        If herStance = 2 Then decisionMsg &= "apply strong pressure to vote favorably has changed " & profileName & " with " & fo2 & vectorScorePerIntent.ToString & "."
        If herStance = 3 Then decisionMsg &= "apply pressure to vote favorably has changed " & profileName & " with " & fo2 & vectorScorePerIntent.ToString & "."
        If herStance = 5 Then decisionMsg &= "apply pressure to vote against has changed " & profileName & " with " & fo2 & vectorScorePerIntent.ToString & "."
        If herStance = 6 Then decisionMsg &= "apply strong pressure to vote against has changed " & profileName & " with " & fo2 & vectorScorePerIntent.ToString & "."
        If herStance = 7 Then decisionMsg &= "veto a favorable vote has changed " & profileName & " with " & fo2 & vectorScorePerIntent.ToString & "."
        If herStance <> 4 Then decisionMsg &= " Also cost you " & ppCostScore.ToString & " PP."
        ' Waiting leaves ppCostScore at 0, so only active stances reduce the regime's PP, and the
        ' total is floored at 0.
        game.Data.RegimeObj(game.Data.Turn).ResPts -= ppCostScore
        If 0 > game.Data.RegimeObj(game.Data.Turn).ResPts Then game.Data.RegimeObj(game.Data.Turn).ResPts = 0
        ' msg is built here, so the doubling below is not reflected in the intent shown to the
        ' player.
        Dim msg As String = decisionMsg & " " & txt3 & vbCrLf & vbCrLf & managedString & " "
        Dim voteDetails As String = ""
        Dim vote_MajoritySuport As Integer = 0
        Dim vote_MinoritySupport As Integer = 0
        Dim tempList9x As SimpleList = New SimpleList
        ' The event intent is doubled for regimes with hard feat 523.
        If game.EventRelatedObj.CheckHardHasRegimeFeat(sec, 523) > 0 Then
            eventIntent = eventIntent * 2
        End If
        ' Each row whose column 3 matches the regime is a faction: column 0 holds its id, column
        ' 10 its display name and column 11 its seat count. Factions with no seats are skipped.
        For i = 0 To game.Data.StringListObj(minOfLeadersCharacterAttributes_permUserefId).Length
            temp9 = CInt(Val(game.Data.StringListObj(minOfLeadersCharacterAttributes_permUserefId).Data(i, 3)))
            If temp9 = sec Then
                int1 = CInt(Val(game.Data.StringListObj(minOfLeadersCharacterAttributes_permUserefId).Data(i, 11)))
                temp66 = 0
                ' Column 18 holds a percentage bonus that boosts the effect of the event intent.
                ' This vote uses the old value in temp66, and the stored value decays by 15% each
                ' vote: 40 becomes floor(34.0) = 34.
                If game.Data.StringListObj(minOfLeadersCharacterAttributes_permUserefId).Width >= 18 Then
                    temp66 = CInt(Val(game.Data.StringListObj(minOfLeadersCharacterAttributes_permUserefId).Data(i, 18)))
                    temp77 = temp66
                    temp77 = CInt(Math.Floor(temp77 * 0.85)) 'make it a bit less permanent
                    game.Data.StringListObj(minOfLeadersCharacterAttributes_permUserefId).Data(i, 18) = temp77.ToString
                End If
                If int1 > 0 Then
                    lastScore += 1
                    int0 = CInt(Val(game.Data.StringListObj(minOfLeadersCharacterAttributes_permUserefId).Data(i, 0))) 'faction id
                    ' The faction's own stance on the law is inverted for retractions. The faction
                    ' that raised the vote has an intent of at least +5, and the value is capped
                    ' at 999.
                    temp9 = republicaObj.Helper_FactionLawSupportScore(int0, vote_LawId).moddy
                    If vote_Type >= 2 Then temp9 = -temp9
                    If vote_Type >= 2 And vote_Forced > 0 Then
                        temp9 += vote_Forced
                    End If
                    If vote_InitiativeScore = int0 Then
                        temp9 = Math.Max(temp9, 5)
                    End If
                    If temp9 > 999 Then temp9 = 999
                    lastScore = temp9 'used to display original faction's Intent for/against the law
                    temp9 += eventIntent 'added the event Intent 

                    ' The bonus adds (120 - |intent|), floored at 0, times the column 18
                    ' percentage, in the direction of the intent. For example, intent +50 with a
                    ' value of 40 adds 70 * 40 / 100 = 28. An intent of 0 adds nothing.
                    If eventIntent > 0 Then
                        temp9 += CInt(Math.Max(0, 120 - Math.Abs(eventIntent)) * temp66 / CDbl(100 / 1))
                    ElseIf eventIntent < 0 Then
                        temp9 -= CInt(Math.Max(0, 120 - Math.Abs(eventIntent)) * temp66 / CDbl(100 / 1))
                    End If
                    If temp9 > 999 Then temp9 = 999


                    voteDetails &= "• " & game.Data.StringListObj(minOfLeadersCharacterAttributes_permUserefId).Data(i, 10)
                    ' Each seat rolls one die with temp9 + 6 sides and defects on 3 or less, so
                    ' stronger intent makes defection rarer. For example, temp9 = 24 uses a
                    ' 30-sided die. A temp9 of zero or below counts as opposing, using |temp9| +
                    ' 6.
                    If temp9 > 0 Then
                        'if supports the law more than against it
                        temp88 = 0
                        For seatIndex = 1 To int1
                            defectRoll = Helper_RollDice(temp9 + 6, 1)
                            If defectRoll <= 3 Then temp88 += 1
                        Next
                        vote_MinoritySupport += temp88
                        int1 -= temp88
                        vote_MajoritySuport += int1
                        If temp88 > 0 Then
                            voteDetails &= " cast " & int1.ToString & " votes in favor and " & temp88.ToString & " against."
                        Else
                            voteDetails &= " cast " & int1.ToString & " votes in favor "
                        End If
                    Else
                        temp88 = 0
                        For seatIndex = 1 To int1
                            defectRoll = Helper_RollDice(Math.Abs(temp9) + 6, 1)
                            If defectRoll <= 3 Then temp88 += 1
                        Next
                        vote_MajoritySuport += temp88
                        int1 -= temp88
                        vote_MinoritySupport += int1
                        If temp88 > 0 Then
                            voteDetails &= " cast " & int1.ToString & " votes against and " & temp88.ToString & " in favor."
                        Else
                            voteDetails &= " cast " & int1.ToString & " voted against "
                        End If
                    End If
                    voteDetails &= "(orig.intent="
                    If lastScore > 0 Then voteDetails &= "+"
                    voteDetails &= lastScore.ToString & ")"
                    voteDetails &= ", mod.intent="
                    If temp9 > 0 Then voteDetails &= "+"
                    voteDetails &= temp9.ToString & ")"
                    voteDetails &= vbCrLf
                    ' temp66 is reused as the per-mille share of favor votes, summed over this
                    ' faction and every faction counted before it in this loop, not over this
                    ' faction alone.
                    temp66 = CInt(1000 * vote_MajoritySuport / CDbl(vote_MajoritySuport + vote_MinoritySupport))
                    temp77 = 1
                    ' tempList9x records 1 for a faction that leaned for the law and 2 for one
                    ' that leaned against, and the attitude loop below reads this as the faction's
                    ' stance.
                    If temp9 <= 0 Then temp77 = 2
                    tempList9x.Add(int0, temp77, 0, 0, 0, 0, 0, True, False)
                    ' The vote history row holds faction, law, vote type, the faction's side, the
                    ' round and the running per-mille share.
                    game.Data.StringListObj(factionLawVotesStringlistId).AddRowWithData(int0.ToString, vote_LawId.ToString, vote_Type.ToString,
                                                                                        temp77.ToString, game.Data.Round.ToString, temp66.ToString,
                                                                                        "", "", "", "", "", "", "", "", "", "", "", "",
                                                                                        "", "", "", "", "", "", "", "", "", "", "")
                End If
            End If
        Next
        Dim msgGain As String = ""
        Dim msgLost As String = ""
        Dim politicalSpectreStr As String = "Dem"
        Dim politicalAlignmentStr As String = "Democracy"
        ' The political profile is picked with the same precedence as body1, so a Politburo
        ' overrides a Senate.
        If hasSenate Then
            politicalAlignmentStr = "Meritocracy"
            politicalSpectreStr = "Mer"
        End If
        If hasPolitburo Then
            politicalAlignmentStr = "Autocracy"
            politicalSpectreStr = "Aut"
        End If

        ' Only enact votes move leader profiles. Leaders of this regime with column 6 above 0 are
        ' considered only when Next(0, 1000) falls below 150.
        If vote_Type = 1 Then
            For i = 0 To game.Data.StringListObj(hardStringListId).Length 'see if any decision relates to the moves the regime is doing
                t9 = CInt(Val(game.Data.StringListObj(hardStringListId).Data(i, 5)))
                If t9 = sec Then
                    section = CInt(Val(game.Data.StringListObj(hardStringListId).Data(i, 6)))
                    If section > 0 AndAlso DrawMod.RandyNumber.Next(0, 1000) < 150 Then
                        ' t0 = 100 - column 48 is the bar to beat. For example, a column 48 value
                        ' of 70 sets t0 to 30, and t1 is a 0..49 roll plus a roll bounded by the
                        ' leader's attitude, so it must exceed 30.
                        t0 = 100 - CInt(Val(game.Data.StringListObj(hardStringListId).Data(i, 48)))
                        int0 = CInt(Val(game.Data.StringListObj(hardStringListId).Data(i, 0)))
                        managedString = game.Data.StringListObj(hardStringListId).Data(i, 3)
                        txt = game.Data.StringListObj(hardStringListId).Data(i, 4)
                        Dim leadersResponse As SimpleList = game.EventRelatedObj.republicaObj.Helper_GetLeadersLawAttitude(vote_LawId, int0)
                        If leadersResponse.Counter > -1 Then
                            If leadersResponse.Data1(0) > 0 Then
                                t1 = DrawMod.RandyNumber.Next(0, 50) + DrawMod.RandyNumber.Next(0, leadersResponse.Data1(0)) 'randomizer the data from the lawresponses
                                If t1 > t0 Then
                                    ' Profile scores run from 1 ("---") to 6 ("+++"). An unset
                                    ' score starts at 4 on a gain, and scores already at 6 stay
                                    ' there.
                                    tempDicScore = CInt(Val(game.Data.StringListObj(listID10).GetData2(0, int0, 1, politicalAlignmentStr, 2)))
                                    If tempDicScore < 1 Then
                                        tempDicScore = 4
                                    ElseIf tempDicScore < 6 Then
                                        tempDicScore += 1
                                    End If
                                    str = "---"
                                    If tempDicScore = 2 Then str = "--"
                                    If tempDicScore = 3 Then str = "-"
                                    If tempDicScore = 4 Then str = "+"
                                    If tempDicScore = 5 Then str = "++"
                                    If tempDicScore = 6 Then str = "+++"
                                    If msgGain.Length > 1 Then msgGain &= ", "
                                    msgGain &= managedString & "." & txt & " gets " & politicalSpectreStr & str
                                    AddLeaderLog(int0, "Profile '" & politicalAlignmentStr & "' increased to " & str)
                                    game.Data.StringListObj(listID10).SetData2(0, int0, 1, politicalAlignmentStr, 2, tempDicScore, True)
                                End If
                            ElseIf leadersResponse.Data1(0) < 0 Then
                                t1 = DrawMod.RandyNumber.Next(0, 50) + DrawMod.RandyNumber.Next(0, Math.Abs(leadersResponse.Data1(0))) 'randomizer the data from the lawresponses

                                If t1 > t0 Then
                                    tempDicScore = CInt(Val(game.Data.StringListObj(listID10).GetData2(0, int0, 1, politicalAlignmentStr, 2)))
                                    ' On a loss an unset score starts at 3, and a score of 1 stays
                                    ' at 1.
                                    If tempDicScore < 1 Then
                                        tempDicScore = 3
                                    ElseIf tempDicScore > 1 Then
                                        tempDicScore -= 1
                                    End If
                                    str = "---"
                                    If tempDicScore = 2 Then str = "--"
                                    If tempDicScore = 3 Then str = "-"
                                    If tempDicScore = 4 Then str = "+"
                                    If tempDicScore = 5 Then str = "++"
                                    If tempDicScore = 6 Then str = "+++"
                                    If msgLost.Length > 1 Then msgLost &= ", "
                                    msgLost &= managedString & "." & txt & " gets " & politicalSpectreStr & str
                                    AddLeaderLog(int0, "Profile '" & politicalAlignmentStr & "' decreased to " & str)
                                    game.Data.StringListObj(listID10).SetData2(0, int0, 1, politicalAlignmentStr, 2, tempDicScore, True)
                                End If
                            End If
                        End If
                    End If

                End If
            Next
        End If
        txt3 = ""
        If vote_Type = 1 Then
            ' A law needs a strict majority, so a tie rejects an enact vote and leaves the law in
            ' force on a retraction.
            If vote_MajoritySuport > vote_MinoritySupport Then
                txt3 = "The Law was ENACTED with " & vote_MajoritySuport.ToString & " votes in favor and " & vote_MinoritySupport.ToString & " votes against."
                ' The law's row for this regime has column 2 as the enacted flag and column 3 as
                ' the round it passed. Columns 5 and 7 record the initiative faction and the round
                ' of the latest enact vote. A missing row is created instead.
                vectorScorePerIntent = game.Data.StringListObj(factionLawProfileVotesStringlistId).FindRow2(0, vote_LawId, 1, regimeTurn)
                If vectorScorePerIntent > -1 Then
                    game.Data.StringListObj(factionLawProfileVotesStringlistId).Data(vectorScorePerIntent, 2) = "1" 'passed
                    game.Data.StringListObj(factionLawProfileVotesStringlistId).Data(vectorScorePerIntent, 3) = game.Data.Round.ToString 'turn passed
                    game.Data.StringListObj(factionLawProfileVotesStringlistId).Data(vectorScorePerIntent, 5) = vote_InitiativeScore.ToString
                    game.Data.StringListObj(factionLawProfileVotesStringlistId).Data(vectorScorePerIntent, 7) = game.Data.Round.ToString
                Else
                    game.Data.StringListObj(factionLawProfileVotesStringlistId).AddRowWithData(vote_LawId.ToString, regimeTurn.ToString, "1", game.Data.Round.ToString, "", vote_InitiativeScore.ToString, "", game.Data.Round.ToString,
                                                                                               "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If
            Else
                txt3 = "The Law was REJECTED with " & vote_MajoritySuport.ToString & " votes in favor and " & vote_MinoritySupport.ToString & " votes against."
                vectorScorePerIntent = game.Data.StringListObj(factionLawProfileVotesStringlistId).FindRow2(0, vote_LawId, 1, regimeTurn)
                If vectorScorePerIntent > -1 Then
                    game.Data.StringListObj(factionLawProfileVotesStringlistId).Data(vectorScorePerIntent, 2) = "0" 'rejected
                    game.Data.StringListObj(factionLawProfileVotesStringlistId).Data(vectorScorePerIntent, 5) = vote_InitiativeScore.ToString
                    game.Data.StringListObj(factionLawProfileVotesStringlistId).Data(vectorScorePerIntent, 7) = game.Data.Round.ToString
                Else
                    game.Data.StringListObj(factionLawProfileVotesStringlistId).AddRowWithData(vote_LawId.ToString, regimeTurn.ToString, "0", "", "", vote_InitiativeScore.ToString, "", game.Data.Round.ToString,
                                                                                               "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                End If
            End If

        ElseIf vote_Type >= 2 Then
            If vote_MajoritySuport > vote_MinoritySupport Then
                txt3 = "The Law was RETRACTED with " & vote_MajoritySuport.ToString & " votes in favor of retraction and " & vote_MinoritySupport.ToString & " votes against retraction."
                ' Retraction votes write to columns 4, 6 and 8, the retraction counterparts of 3,
                ' 5 and 7. When no row exists, a retraction records nothing.
                vectorScorePerIntent = game.Data.StringListObj(factionLawProfileVotesStringlistId).FindRow2(0, vote_LawId, 1, regimeTurn)
                If vectorScorePerIntent > -1 Then
                    game.Data.StringListObj(factionLawProfileVotesStringlistId).Data(vectorScorePerIntent, 2) = "0" 'retracted
                    game.Data.StringListObj(factionLawProfileVotesStringlistId).Data(vectorScorePerIntent, 4) = game.Data.Round.ToString 'turn retracted
                    game.Data.StringListObj(factionLawProfileVotesStringlistId).Data(vectorScorePerIntent, 6) = vote_InitiativeScore.ToString
                    game.Data.StringListObj(factionLawProfileVotesStringlistId).Data(vectorScorePerIntent, 8) = game.Data.Round.ToString
                End If
            Else
                vectorScorePerIntent = game.Data.StringListObj(factionLawProfileVotesStringlistId).FindRow2(0, vote_LawId, 1, regimeTurn)
                txt3 = "The Law remains ENACTED with " & vote_MajoritySuport.ToString & " votes in favor and " & vote_MinoritySupport.ToString & " votes against retraction."
                If vectorScorePerIntent > -1 Then
                    game.Data.StringListObj(factionLawProfileVotesStringlistId).Data(vectorScorePerIntent, 6) = vote_InitiativeScore.ToString
                    game.Data.StringListObj(factionLawProfileVotesStringlistId).Data(vectorScorePerIntent, 8) = game.Data.Round.ToString
                End If
            End If
        End If
        managedString = ""
        ' Columns 13..20 of the law row give the law's weight on each of the 8 scales, stored in
        ' arrInt(1..8).
        vectorScorePerIntent = game.Data.StringListObj(factionLawEnactStatusStringlistId).FindRow(0, vote_LawId)
        Dim arrInt(9) As Integer
        t0 = 8 'max scale
        For scaleIndex = 1 To t0
            arrInt(scaleIndex) = CInt(Val(game.Data.StringListObj(factionLawEnactStatusStringlistId).Data(vectorScorePerIntent, scaleIndex + 12)))
        Next
        Dim tempScore3 As Integer, playaId As Integer, hasAssumed As Boolean, doUpdate As Boolean
        ' Each voting faction's attitude on every scale moves toward the law's weight for that
        ' scale. The weight keeps its sign when the faction voted for the law and is negated when
        ' it voted against, whichever branch below applies.
        For i = 0 To tempList9x.Counter
            playaId = tempList9x.Id(i)
            lastScore = tempList9x.Weight(i)
            hasAssumed = True
            If lastScore > 1 Then hasAssumed = False
            For scaleIndex = 1 To t0
                vectorScorePerIntent = game.Data.StringListObj(factionTheoryAttitudeStringlistId).FindRow2(0, playaId, 1, scaleIndex)
                tempScore3 = arrInt(scaleIndex)
                If tempScore3 > 0 Then
                    If hasAssumed Then
                        ic3 = tempScore3
                    Else
                        ic3 = -tempScore3
                    End If
                ElseIf tempScore3 < 0 Then
                    If hasAssumed Then
                        ic3 = tempScore3
                    Else
                        ic3 = Math.Abs(tempScore3)
                    End If
                Else
                    ic3 = 0
                End If
                Dim testBool As Boolean = True
                If testBool Then
                    If vectorScorePerIntent > -1 Then
                        'modifying the existing one
                        temp88 = CInt(Val(game.Data.StringListObj(factionTheoryAttitudeStringlistId).Data(vectorScorePerIntent, 2)))
                        int1 = CInt(Val(game.Data.StringListObj(factionTheoryAttitudeStringlistId).Data(vectorScorePerIntent, 3)))
                        doUpdate = True
                        ' When the law has no weight on a scale and the faction already has 5 or
                        ' more updates, the update may be skipped, and the chance of skipping
                        ' grows with the count.
                        If ic3 = 0 And int1 >= 5 Then
                            If DrawMod.RandyNumber.Next(0, 15) < int1 Then
                                doUpdate = False
                            End If
                        End If
                        If doUpdate Then
                            int0 = 0
                            int0 += ic3
                            ' The new value is a weighted average: (ic3 + old * min(14, count)) /
                            ' clamp(count + 1, 5, 15). For example, an old value of 20 with count
                            ' 3 and ic3 of 10 gives (10 + 60) / 5 = 14, with count 4.
                            int0 += temp88 * Math.Min(14, int1)
                            int1 += 1

                            If int1 < 5 Then int0 += ((5 - int1) * 0)

                            int0 = CInt(int0 / CDbl(Math.Max(5, Math.Min(15, int1))))

                            If int0 < -100 Then int0 = -100
                            If int0 > 100 Then int0 = 100

                            game.Data.StringListObj(factionTheoryAttitudeStringlistId).Data(vectorScorePerIntent, 2) = int0.ToString
                            game.Data.StringListObj(factionTheoryAttitudeStringlistId).Data(vectorScorePerIntent, 3) = int1.ToString
                        End If
                    Else
                        'adding new info on the regime subject
                        int0 = 0
                        int0 += 0
                        int0 += ic3
                        int0 = CInt(int0 / CDbl(5))

                        If int0 < -100 Then int0 = -100
                        If int0 > 100 Then int0 = 100
                        int1 = 1
                        game.Data.StringListObj(factionTheoryAttitudeStringlistId).AddRowWithData(playaId.ToString, scaleIndex.ToString, int0.ToString, int1.ToString,
                                                                                                  "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    End If
                End If

            Next
        Next
        ' The vote outcome and the per-faction breakdown follow the stance text, and the leader
        ' profile changes are appended only when any occurred.
        msg &= txt3 & vbCrLf & vbCrLf & "Vote details:" & vbCrLf & voteDetails
        If msgGain.Length > 1 Then
            msg &= vbCrLf & vbCrLf & "Leaders warmed towards " & politicalAlignmentStr & " Profile:" & vbCrLf & msgGain
        End If
        If msgLost.Length > 1 Then
            msg &= vbCrLf & vbCrLf & "Leaders cooled towards " & politicalAlignmentStr & " Profile:" & vbCrLf & msgLost
        End If

        ' The UDS input counter is reset after the CHOICE key read at the start has been used.
        game.EditObj.UDSinputCounter = -1
        ' Clearing the vote tags marks the vote as resolved for this regime.
        game.Data.StringListObj(factionTagSId).SetData2(0, sec, 1, "voteLaw", 2, 0, True)
        game.Data.StringListObj(factionTagSId).SetData2(0, sec, 1, "voteType", 2, 0, True)
        game.Data.StringListObj(factionTagSId).SetData2(0, sec, 1, "voteOtherLaw", 2, 0, True)
        game.Data.StringListObj(factionTagSId).SetData2(0, sec, 1, "voteInitiative", 2, 0, True)
        game.Data.StringListObj(factionTagSId).SetData2(0, sec, 1, "voteForced", 2, 0, True)

        pollGroupId = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))
        ' This removes the story row matched by storyId in column 11, so it is not presented
        ' again.
        layerDepth = game.Data.StringListObj(pollGroupId).FindRow(11, storyId)
        game.Data.StringListObj(pollGroupId).RemoveRow(layerDepth)
        ' The result is shown on a vidcom with the character chosen at the start, and the full msg
        ' is used as its text.
        Call Helper_PlayWav_Acknowledged(characterId, False)
        Helper_Vidcom_Setup(characterId, False)
        Helper_Vidcom_Text(msg, False)
        helper_vidcom_buttons(Nothing, False)
    End Sub
End Class
