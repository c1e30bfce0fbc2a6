' Runs the basic politics rules for one regime each round, unless advanced politics is switched
' on, in which case it hands off to another object. Per-regime voting settings and the regime's
' current assembly type are read from string lists found through CheckStringlistID. When a vote
' falls due, the assembly type is first made to fit who holds the vote, and then
' ExecPoliticalRules_Election runs. Round 2 also takes a copy of the regime's voting rows, and AI
' regimes set a starting story-mode value toward human regimes.
Option Strict Off
Option Explicit On

Imports System.Math
Imports WindowsApplication1.DrawMod

Partial Public Class EventRelatedClass
#Region "Rules"
    ''' <summary>
    ''' useRegNr is an index into game.Data.RegimeObj; the regime's id, not this index, is the key
    ''' used in every string list lookup.
    ''' </summary>
    Public Sub ExecPoliticalRules(ByVal useRegNr As Integer)
        ' When advanced politics is enabled, none of the rules below run for this regime.
        If game.EventRelatedObj.Helper_PolticsEnabled() = True Then
            republicaObj.ExecAdvancedPoliticsRules(useRegNr)
            Exit Sub
        End If
        Dim i As Integer
        Dim stringname As String = "SE_Data"
        Dim stringname2 As String = "SE_Random"
        Dim regID As Integer
        Dim tempStr, myTxt As String
        Dim reactVoteRules, reactVoteDemocracy, votePresent, reactVoteOptions, reactVoteResults, CountryVotes As Integer
        Dim reactVotePop, reactVoteWorker, reactVoteSoldier, reactVoteLeader As Integer
        Dim reactVoteSystem, reactVoteSystemPop, reactVoteSystemWorker, reactVoteSystemSoldier As Integer
        Dim tempIntAdd, tempCountryVotes, textListID As Integer
        Dim votingSystem, votePop, voteWorker, voteSoldier, voteLeader, voteLast, votePeriod, periodBonus As Integer
        Dim parliRow, senatRow, politRow, newSystem As Integer
        Dim hadParli, hadSenat, hadPolit, changeToDemo As Boolean
        Dim govList, relList, eventList As Integer
        Dim longText, headLine As String
        Dim textList, pageThree, video As Integer
        Dim aiPopularity, aiNeutral, aiStoryMode As Integer
        ' Each lookup turns a list name and number into an id with CheckStringlistID, then into an
        ' index into game.Data.StringListObj.
        reactVoteRules = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringname, 143, 0, 0))
        reactVoteDemocracy = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringname, 184, 0, 0))
        reactVoteOptions = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringname, 123, 0, 0))
        reactVoteResults = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringname, 388, 0, 0))
        CountryVotes = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringname, 160, 0, 0))
        reactVotePop = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringname, 169, 0, 0))
        reactVoteWorker = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringname, 168, 0, 0))
        reactVoteSoldier = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringname, 211, 0, 0))
        reactVoteLeader = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringname, 210, 0, 0))
        regID = game.Data.RegimeObj(useRegNr).id
        reactVoteSystem = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 196, 0, 0))
        reactVoteSystemPop = TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringname, 200, 0, 0))
        reactVoteSystemWorker = TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringname, 201, 0, 0))
        reactVoteSystemSoldier = TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringname, 202, 0, 0))
        tempIntAdd = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Random", 86, 0, 0))
        tempCountryVotes = TGame.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringname, 144, 0, 0))
        textListID = CheckStringlistID("SE_IO", 158, 0, 0)
        votePresent = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))
        ' Stops early when the list behind tempCountryVotes has fewer than 28 columns.
        If game.Data.StringListObj(tempCountryVotes).Width < 28 Then Exit Sub
        ' Voting settings are stored as key/value rows in the reactVoteLeader list, matched by
        ' regime id in column 0 and setting name in column 1, with the value in column 2.
        votingSystem = Val(game.Data.StringListObj(reactVoteLeader).GetData2(0, regID, 1, "voteSystem", 2))
        votePop = Val(game.Data.StringListObj(reactVoteLeader).GetData2(0, regID, 1, "votePop", 2))
        voteWorker = Val(game.Data.StringListObj(reactVoteLeader).GetData2(0, regID, 1, "voteWorker", 2))
        voteSoldier = Val(game.Data.StringListObj(reactVoteLeader).GetData2(0, regID, 1, "voteSoldier", 2))
        voteLeader = Val(game.Data.StringListObj(reactVoteLeader).GetData2(0, regID, 1, "voteLeader", 2))
        voteLast = Val(game.Data.StringListObj(reactVoteLeader).GetData2(0, regID, 1, "voteLast", 2))
        votePeriod = Val(game.Data.StringListObj(reactVoteLeader).GetData2(0, regID, 1, "votePeriod", 2))
        ' periodBonus is added to every newly rolled vote period further down.
        periodBonus = Val(game.Data.StringListObj(tempIntAdd).GetData(0, 10, 2))
        ' From round 2 on, a regime with no assembly row gets one seeded from its democracy,
        ' meritocracy and autocracy scores.
        If game.Data.Round > 1 Then
            parliRow = Val(game.Data.StringListObj(reactVoteResults).FindRow2(1, 11, 0, regID))
            senatRow = Val(game.Data.StringListObj(reactVoteResults).FindRow2(1, 28, 0, regID))
            politRow = Val(game.Data.StringListObj(reactVoteResults).FindRow2(1, 29, 0, regID))
            ' Column 1 of the results list holds 11, 28 or 29, which the messages below treat as
            ' Parliament, Senate and Politburo.
            If parliRow = -1 And senatRow = -1 And politRow = -1 Then
                parliRow = Val(game.Data.StringListObj(reactVoteLeader).GetData2(0, regID, 1, "democracy", 2))
                senatRow = Val(game.Data.StringListObj(reactVoteLeader).GetData2(0, regID, 1, "meritocracy", 2))
                politRow = Val(game.Data.StringListObj(reactVoteLeader).GetData2(0, regID, 1, "autocracy", 2))
                newSystem = 11
                ' Only a strictly highest score wins, so ties fall back to 11. For example, scores
                ' of 2, 7 and 7 leave newSystem at 11.
                If senatRow > parliRow And senatRow > politRow Then newSystem = 28
                If politRow > parliRow And politRow > senatRow Then newSystem = 29
                game.Data.StringListObj(reactVoteResults).AddRowWithData(regID.ToString, newSystem.ToString)
            End If
        End If
        ' The rows are read again after any seeding. In round 1 no seeding happens, so all three
        ' flags can still be False here.
        parliRow = Val(game.Data.StringListObj(reactVoteResults).FindRow2(1, 11, 0, regID))
        senatRow = Val(game.Data.StringListObj(reactVoteResults).FindRow2(1, 28, 0, regID))
        politRow = Val(game.Data.StringListObj(reactVoteResults).FindRow2(1, 29, 0, regID))
        If parliRow > -1 Then hadParli = True
        If senatRow > -1 Then hadSenat = True
        If politRow > -1 Then hadPolit = True
        ' A vote is due when none has been held yet or when the period has run out. With voteLast
        ' 10 and votePeriod 8, the next vote is due from round 18.
        If voteLast = 0 Or voteLast + votePeriod <= game.Data.Round Then
            ' The first time through, voting rights default from the current assembly: everyone
            ' under a parliament, leaders only under a senate, and nobody otherwise.
            If voteLast = 0 Then
                If hadParli = True Then
                    votePop = 1
                    voteWorker = 1
                    voteSoldier = 1
                    voteLeader = 1
                ElseIf hadSenat = True Then
                    votePop = 0
                    voteWorker = 0
                    voteSoldier = 0
                    voteLeader = 1
                Else
                    votePop = 0
                    voteWorker = 0
                    voteSoldier = 0
                    voteLeader = 0
                End If
                ' The new period and voteLast are written back, so the next vote waits for this
                ' period to run out.
                votePeriod = RandyNumber.Next(6, 12) + periodBonus
                game.Data.StringListObj(reactVoteLeader).SetData2(0, regID, 1, "votePeriod", 2, votePeriod, True)
                voteLast = game.Data.Round
                game.Data.StringListObj(reactVoteLeader).SetData2(0, regID, 1, "voteLast", 2, voteLast, True)
                game.Data.StringListObj(reactVoteLeader).SetData2(0, regID, 1, "votePop", 2, votePop, True)
                game.Data.StringListObj(reactVoteLeader).SetData2(0, regID, 1, "voteWorker", 2, voteWorker, True)
                game.Data.StringListObj(reactVoteLeader).SetData2(0, regID, 1, "voteSoldier", 2, voteSoldier, True)
                game.Data.StringListObj(reactVoteLeader).SetData2(0, regID, 1, "voteLeader", 2, voteLeader, True)
            End If
            ' Further down, headLine and longText are set only when a change applies. If more than
            ' one block fires, the last one decides the message.
            changeToDemo = False
            If hadParli = True Then
                ' A parliament with no population class allowed to vote turns into a senate if
                ' leaders still vote, or a politburo if they don't.
                If voteWorker + votePop + voteSoldier < 1 Then
                    changeToDemo = True
                    If voteLeader > 0 Then
                        headLine = "Senate replaces Parliament"
                        longText = "Due to the fact that only your Leaders have the right to vote a Senate has taken the place of your Parliament."
                        ' The regime's results row is changed from 11 to the new value, with the
                        ' row matched on column 1 and regime id in column 0.
                        game.Data.StringListObj(reactVoteResults).SetData2(1, 11, 0, regID, 1, 28, False)
                    Else
                        headLine = "Politburo replaces Parliament"
                        longText = "Due to the fact that only your Cabinet has the right to vote a Politburo has taken the place of your Parliament."
                        game.Data.StringListObj(reactVoteResults).SetData2(1, 11, 0, regID, 1, 29, False)
                    End If
                End If
            End If
            If hadSenat = True Then
                ' A senate becomes a politburo when nobody votes and a parliament when any
                ' population class votes. With leader votes only, it stays a senate.
                If voteWorker + votePop + voteSoldier + voteLeader < 1 Then
                    changeToDemo = True
                    headLine = "Politburo replaces Senate"
                    longText = "Due to the fact that only your Cabinet has the right to vote a Politburo has taken the place of your Senate."
                    game.Data.StringListObj(reactVoteResults).SetData2(1, 28, 0, regID, 1, 29, False)
                ElseIf voteWorker + votePop + voteSoldier > 0 Then
                    changeToDemo = True
                    headLine = "Parliament replaces Senate"
                    longText = "Due to the fact that some of the classes of your Populace have the right to vote a Parliament has taken the place of your Senate."
                    game.Data.StringListObj(reactVoteResults).SetData2(1, 28, 0, regID, 1, 11, False)
                End If
            End If
            If hadPolit = True Then
                ' Leader votes are tested first, so a politburo whose leaders and population
                ' classes both vote becomes a senate, not a parliament.
                If voteLeader > 0 Then
                    changeToDemo = True
                    headLine = "Senate replaces Politburo"
                    longText = "Due to the fact that all your Leaders have the right to vote a Senate has taken the place of your Politburo."
                    game.Data.StringListObj(reactVoteResults).SetData2(1, 29, 0, regID, 1, 28, False)
                ElseIf voteWorker + votePop + voteSoldier > 0 Then
                    changeToDemo = True
                    headLine = "Parliament replaces Politburo"
                    longText = "Due to the fact that  some of the classes of your Populace have the right to vote a Parliament has taken the place of your Politburo."
                    game.Data.StringListObj(reactVoteResults).SetData2(1, 29, 0, regID, 1, 11, False)
                End If
            End If
            ' Only human regimes get a message about the change; AI regimes change without one.
            If game.Data.RegimeObj(useRegNr).AI = False And changeToDemo = True Then
                IO_AddClear()
                tempStr = headLine
                ' Helper_TextIntro returns the page index that the body text and the stamp are
                ' placed on.
                pageThree = Helper_TextIntro(tempStr, 0, -1, 0)
                myTxt = "Sir,"
                myTxt += vbNewLine & vbNewLine & longText
                myTxt += vbNewLine
                myTxt += Helper_TextExtro(0, -1)
                IO_AddText(myTxt, 0, pageThree, 500, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                video = 24002
                govList = 1
                relList = 10
                eventList = 20
                IO_AddStamp(1, -35, -35)
                myTxt = CheckKey(textListID, "FINALTEXT", 0, 0)
                ' A 35 by 35 layout element goes in front of the final text before the row is
                ' queued in the votePresent list.
                myTxt = "[element][type]layout[/type][w]35[/w][h]35[/h][/element]" & myTxt
                ' The queued row holds the video number, the relList and eventList values (10 and
                ' 20), the headline and the final text.
                game.Data.StringListObj(votePresent).AddRowWithData(video.ToString, "3", relList.ToString, eventList.ToString, tempStr, "0", "0", "-1", myTxt, "0")
            End If
            ' The election runs whenever a vote is due, whether or not the assembly type changed.
            ExecPoliticalRules_Election(useRegNr, False, False)
        End If
        ' In round 2 the regime's voting rows are copied into a separate list, replacing any
        ' earlier rows it had there.
        If game.Data.Round = 2 Then
            reactVoteDemocracy = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(stringname, 501, 0, 0))
            i = game.Data.StringListObj(reactVoteDemocracy).Length
            ' The walk goes backward from the end, so RemoveRow doesn't shift rows that haven't
            ' been checked yet.
            Do Until i < 0
                If Val(game.Data.StringListObj(reactVoteDemocracy).Data(i, 0)) = regID Then game.Data.StringListObj(reactVoteDemocracy).RemoveRow(i)
                i -= 1
            Loop
            For i = 0 To game.Data.StringListObj(reactVoteLeader).Length
                ' Only columns 0 to 2 (regime id, setting name, value) are copied for each of the
                ' regime's rows.
                If Val(game.Data.StringListObj(reactVoteLeader).Data(i, 0)) = regID Then game.Data.StringListObj(reactVoteDemocracy).AddRowWithData(regID.ToString, game.Data.StringListObj(reactVoteLeader).Data(i, 1), game.Data.StringListObj(reactVoteLeader).Data(i, 2))
            Next
        End If
        ' relList is reused here as a list index, unlike the plain number it held in the message
        ' block.
        If game.Data.RegimeObj(useRegNr).AI = True Then
            relList = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(stringname, 408, 0, 0))
            textList = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(stringname, 275, 0, 0))
            ' The AI's popularity value, taken from column 13 of its reactVoteRules row, is looked
            ' up in relList to get a neutral story-mode value from column 6.
            aiPopularity = Val(game.Data.StringListObj(reactVoteRules).GetData(0, regID, 13))
            aiNeutral = Val(game.Data.StringListObj(relList).GetData(0, aiPopularity, 6))
            For i = 0 To game.Data.RegimeCounter
                ' Story-mode values are keyed by this AI's id and the other regime's id. Only
                ' human regimes whose value is zero or less get aiNeutral, so values already set
                ' are left alone.
                aiStoryMode = Val(game.Data.StringListObj(textList).GetData3(0, regID, 1, game.Data.RegimeObj(i).id, 2, "aiStoryMode", 3))
                If aiStoryMode <= 0 Then
                    If game.Data.RegimeObj(i).AI = False Then game.Data.StringListObj(textList).SetData3(0, regID, 1, game.Data.RegimeObj(i).id, 2, "aiStoryMode", 3, aiNeutral, True)
                End If
            Next
        End If
    End Sub
#End Region
End Class
