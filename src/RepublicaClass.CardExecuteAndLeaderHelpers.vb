Imports WindowsApplication1.DrawMod

Partial Public Class RepublicaClass

    ' Rankings of the turn regime's leaders, rebuilt by DoWealthStats every turn: Id the leader,
    ' Weight the score (percentified and sorted highest first, except allSpecFarm_list which keeps
    ' the raw column 86 values).
    Public allMilSuccess_SimpleList As SimpleList
    Public allCriminality_SimpleList As SimpleList
    Public allspecialreps_list As SimpleList
    Public allPprestige_list As SimpleList
    Public allSpecFarm_list As SimpleList

    ''' <summary>
    ''' Executes stratagem card (SE_Data 277) on targetId for regime slot regNr and returns the
    ''' text of its effect; the same text is left in EventRelatedObj.localTempText for the card's
    ''' result line. Cards 981 to 986 convert between PP, Word Score and Virtus, 991 to 993
    ''' sacrifice Virtus for Fate Points, and a card with a feat (column 37) gives it by its
    ''' category (column 29): 40-59 a Leader Feat to character targetId, 100-119 a Regime Feat to
    ''' regime id targetId, 120-159 a Unit Feat to historical unit id targetId. The cost (column
    ''' 35 type: 1 Credits, 2 Word Score, 3 Prestige Damage; column 36 amount) is paid unless
    ''' skipCost, and a card played on a regime (categories 60-99, 180-199) marks cardPlayed for
    ''' this round. With setupMode or justText nothing changes and only the text is made; skipLog
    ''' leaves out the detailed report.
    ''' </summary>
    Public Function CheckRepublicaCard_Execute(ByVal regNr As Integer, ByVal card As Integer, ByVal targetId As Integer, ByVal setupMode As Boolean, ByVal skipCost As Boolean, ByVal skipLog As Boolean, ByVal justText As Boolean) As String
        Dim deckId, keysId, regRegId, listId, rowNr, category, featId, costType, cost, amount As Integer
        Dim regimeId, targetNr, his, level, have, moved, fate As Integer
        Dim fromKey, toKey, fromName, toName As String
        Dim effectText, featName, featEffect As String
        Dim execute As Boolean

        deckId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 277, 0, 0))
        keysId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 210, 0, 0))
        regRegId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 275, 0, 0))

        ' The same card remapping as the IF checks: a positive column 30 in the card's row replaces the card.
        rowNr = game.Data.StringListObj(deckId).FindRow(0, card)
        If rowNr > -1 Then rowNr = CInt(Val(game.Data.StringListObj(deckId).Data(rowNr, 30)))
        If rowNr > 0 Then card = rowNr
        rowNr = game.Data.StringListObj(deckId).FindRow(0, card)
        If rowNr = -1 Then Return ""

        execute = Not (setupMode Or justText)
        regimeId = -1
        If regNr > -1 And regNr <= game.Data.RegimeCounter Then
            regimeId = game.Data.RegimeObj(regNr).id
        Else
            execute = False
        End If

        category = CInt(Val(game.Data.StringListObj(deckId).Data(rowNr, 29)))
        featId = CInt(Val(game.Data.StringListObj(deckId).Data(rowNr, 37)))
        costType = CInt(Val(game.Data.StringListObj(deckId).Data(rowNr, 35)))
        cost = CInt(Val(game.Data.StringListObj(deckId).Data(rowNr, 36)))
        amount = Math.Max(1, CInt(Val(game.Data.StringListObj(deckId).Data(rowNr, 2))))
        effectText = ""

        If card >= 981 And card <= 986 Then
            ' The six conversions between the three political currencies.
            fromKey = "pp" : toKey = "word"
            If card = 982 Then fromKey = "pp" : toKey = "virtus"
            If card = 983 Then fromKey = "word" : toKey = "pp"
            If card = 984 Then fromKey = "word" : toKey = "virtus"
            If card = 985 Then fromKey = "virtus" : toKey = "pp"
            If card = 986 Then fromKey = "virtus" : toKey = "word"
            fromName = "PP"
            If fromKey = "word" Then fromName = "Word Score"
            If fromKey = "virtus" Then fromName = "Virtus"
            toName = "PP"
            If toKey = "word" Then toName = "Word Score"
            If toKey = "virtus" Then toName = "Virtus"
            effectText = "Converts up to " & amount.ToString & " " & fromName & " into " & toName & "."
            If execute Then
                If fromKey = "pp" Then
                    have = game.Data.RegimeObj(regNr).ResPts
                Else
                    have = CInt(Val(game.Data.StringListObj(keysId).GetData2(0, regimeId, 1, fromKey, 2)))
                End If
                moved = Math.Max(0, Math.Min(have, amount))
                If fromKey = "pp" Then
                    game.Data.RegimeObj(regNr).ResPts -= moved
                Else
                    game.Data.StringListObj(keysId).SetData2(0, regimeId, 1, fromKey, 2, have - moved, True)
                End If
                If toKey = "pp" Then
                    game.Data.RegimeObj(regNr).ResPts += moved
                Else
                    have = CInt(Val(game.Data.StringListObj(keysId).GetData2(0, regimeId, 1, toKey, 2)))
                    game.Data.StringListObj(keysId).SetData2(0, regimeId, 1, toKey, 2, have + moved, True)
                End If
                effectText = "Converted " & moved.ToString & " " & fromName & " into " & moved.ToString & " " & toName & "."
            End If

        ElseIf card >= 991 And card <= 993 Then
            fate = card - 990
            effectText = "Sacrifices " & amount.ToString & " Virtus to gain " & fate.ToString & " Fate Point"
            If fate > 1 Then effectText &= "s"
            effectText &= "."
            If execute Then
                have = CInt(Val(game.Data.StringListObj(keysId).GetData2(0, regimeId, 1, "virtus", 2)))
                game.Data.StringListObj(keysId).SetData2(0, regimeId, 1, "virtus", 2, Math.Max(0, have - amount), True)
                have = CInt(Val(game.Data.StringListObj(keysId).GetData2(0, regimeId, 1, "fateCardPoints", 2)))
                game.Data.StringListObj(keysId).SetData2(0, regimeId, 1, "fateCardPoints", 2, have + fate, True)
                have = CInt(Val(game.Data.StringListObj(keysId).GetData2(0, regimeId, 1, "fp", 2)))
                game.Data.StringListObj(keysId).SetData2(0, regimeId, 1, "fp", 2, have + fate, True)
            End If

        ElseIf featId > 0 Then
            If category >= 40 And category <= 59 Then
                listId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 377, 0, 0))
                featName = game.Data.StringListObj(listId).GetData(0, featId, 1)
                featEffect = game.Data.StringListObj(listId).GetData(0, featId, 2)
                effectText = "The target Leader gains the Leader Feat '" & featName & "'. " & featEffect
                If execute Then game.EventRelatedObj.ExecHardcoded_GiveFeat(targetId, featId)
            ElseIf category >= 100 And category <= 119 Then
                listId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 387, 0, 0))
                featName = game.Data.StringListObj(listId).GetData(0, featId, 3)
                effectText = "Our Regime gains the Regime Feat '" & featName & "'."
                If execute Then
                    targetNr = game.HandyFunctionsObj.GetRegimeByID(targetId)
                    listId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 388, 0, 0))
                    If targetNr > -1 And game.Data.StringListObj(listId).FindRow2(0, targetId, 1, featId) = -1 Then
                        game.Data.StringListObj(listId).AddRowWithData(targetId.ToString, featId.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                        game.EventRelatedObj.Helper_ExecuteRegimeFeatEffects(featId, targetId, 1, targetNr)
                    End If
                End If
            ElseIf category >= 120 And category <= 159 Then
                listId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 402, 0, 0))
                featName = game.Data.StringListObj(listId).GetData(0, featId, 2)
                featEffect = game.Data.StringListObj(listId).GetData(0, featId, 12)
                effectText = "The target Unit gains the Unit Feat '" & featName & "'. " & featEffect
                If execute Then
                    his = game.HandyFunctionsObj.GetHistoricalUnitByID(targetId)
                    If his > -1 Then
                        ' A unit feat's level is kept as historical variable featId + 100.
                        level = game.Data.HistoricalUnitObj(his).GiveHisVarValue(featId + 100)
                        game.Data.HistoricalUnitObj(his).SetHisVarValue(featId + 100, Math.Max(0, level) + 1)
                    End If
                End If
            End If
        End If

        If execute Then
            If skipCost = False And costType > 0 And cost > 0 Then
                If costType = 1 Then
                    have = CInt(Val(game.Data.StringListObj(keysId).GetData2(0, regimeId, 1, "credits", 2)))
                    game.Data.StringListObj(keysId).SetData2(0, regimeId, 1, "credits", 2, have - cost, True)
                    effectText &= " Paid " & cost.ToString & " Credits."
                ElseIf costType = 2 Then
                    have = CInt(Val(game.Data.StringListObj(keysId).GetData2(0, regimeId, 1, "word", 2)))
                    game.Data.StringListObj(keysId).SetData2(0, regimeId, 1, "word", 2, Math.Max(0, have - cost), True)
                    effectText &= " Paid " & cost.ToString & " Word Score."
                ElseIf costType = 3 Then
                    have = CInt(Val(game.Data.StringListObj(keysId).GetData2(0, regimeId, 1, "prestigeDamage", 2)))
                    game.Data.StringListObj(keysId).SetData2(0, regimeId, 1, "prestigeDamage", 2, Math.Min(100, have + cost), True)
                    effectText &= " Suffered " & cost.ToString & " Prestige Damage."
                End If
            End If
            If (category >= 60 And category <= 99) Or (category >= 180 And category <= 199) Then
                game.Data.StringListObj(regRegId).SetData3(0, regimeId, 1, targetId, 2, "cardPlayed", 3, game.Data.Round, True)
            End If
            effectText = Trim(effectText)
            game.EventRelatedObj.localTempText = effectText
            If skipLog = False And effectText.Length > 0 Then
                game.EventRelatedObj.Helper_AddDetailedReport(DetailType.RegimeNewsWithoutCinematic, regimeId, "Stratagem executed: " & effectText, -1)
            End If
        End If

        Return effectText
    End Function

    ''' <summary>
    ''' Leader upkeep after the wealth statistics for the turn regime: a leader who is a member of
    ''' a faction that no longer exists or belongs to another regime leaves it, and a faction of this
    ''' regime whose leader no longer serves the regime or left the faction becomes leaderless (-1),
    ''' so the faction rules pick a new leader.
    ''' </summary>
    Public Sub DoOtherLeaderStuff()
        Dim leaderListId, factionListId, regId, i, row, charId, facId, facRow, leaderId, leaderRow As Integer
        Dim facName As String

        leaderListId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        factionListId = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 200, 0, 0))
        regId = game.Data.RegimeObj(game.Data.Turn).id

        For i = 0 To game.Data.StringListObj(leaderListId).Length
            If CInt(Val(game.Data.StringListObj(leaderListId).Data(i, 5))) = regId Then
                facId = CInt(Val(game.Data.StringListObj(leaderListId).Data(i, 13)))
                If facId > 0 Then
                    facRow = game.Data.StringListObj(factionListId).FindRow(0, facId)
                    If facRow = -1 OrElse CInt(Val(game.Data.StringListObj(factionListId).Data(facRow, 3))) <> regId Then
                        charId = CInt(Val(game.Data.StringListObj(leaderListId).Data(i, 0)))
                        game.Data.StringListObj(leaderListId).Data(i, 13) = "0"
                        If facRow > -1 Then
                            facName = game.Data.StringListObj(factionListId).Data(facRow, 4)
                            game.EventRelatedObj.AddLeaderLog(charId, "Left " & facName & " as it no longer belongs to our Regime")
                        Else
                            game.EventRelatedObj.AddLeaderLog(charId, "Left a Faction that no longer exists")
                        End If
                    End If
                End If
            End If
        Next

        For row = 0 To game.Data.StringListObj(factionListId).Length
            If CInt(Val(game.Data.StringListObj(factionListId).Data(row, 3))) = regId Then
                leaderId = CInt(Val(game.Data.StringListObj(factionListId).Data(row, 6)))
                If leaderId > 0 Then
                    facId = CInt(Val(game.Data.StringListObj(factionListId).Data(row, 0)))
                    leaderRow = game.Data.StringListObj(leaderListId).FindRow(0, leaderId)
                    If leaderRow = -1 OrElse CInt(Val(game.Data.StringListObj(leaderListId).Data(leaderRow, 5))) <> regId OrElse CInt(Val(game.Data.StringListObj(leaderListId).Data(leaderRow, 13))) <> facId Then
                        game.Data.StringListObj(factionListId).Data(row, 6) = "-1"
                        facName = game.Data.StringListObj(factionListId).Data(row, 4)
                        If leaderRow > -1 Then game.EventRelatedObj.AddLeaderLog(leaderId, "Lost the leadership of " & facName)
                        game.EventRelatedObj.Helper_AddDetailedReport(DetailType.Faction, facId, facName & " has lost its leader.", -1)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The quote of leader charId on a vote about law lawId (enact True for enacting, False for
    ''' retracting), from his attitude toward the law's traits (Helper_GetLeadersLawAttitude,
    ''' -100 to 100): the further from 0, the stronger the words.
    ''' </summary>
    Public Function GetLawQuote(ByVal lawId As Integer, ByVal enact As Boolean, ByVal charId As Integer) As String
        Dim attitude, nr, lawListId As Integer
        Dim attList As SimpleList
        Dim lawName, trait As String

        lawName = Helper_GetLawName(lawId)
        lawListId = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 572, 0, 0))
        trait = game.Data.StringListObj(lawListId).GetData(0, lawId, 7)
        If trait.Length < 1 Then trait = "the Regime"

        attitude = 0
        attList = Helper_GetLeadersLawAttitude(lawId, charId)
        nr = attList.FindNr(charId, -1, -1, -1, -1, -1)
        If nr > -1 Then attitude = attList.Data1(nr)
        ' For a retraction the support of the motion is the opposite of the support of the law.
        If enact = False Then attitude = -attitude

        If enact Then
            If attitude >= 50 Then Return "'" & lawName & "' is exactly what " & trait & " demands. My faction will vote in favour without hesitation."
            If attitude > 0 Then Return "'" & lawName & "' has its merits. We will support it."
            If attitude = 0 Then Return "We have no strong feelings about '" & lawName & "'. We will see how the vote goes."
            If attitude > -50 Then Return "'" & lawName & "' does not convince us. We will vote against it."
            Return "'" & lawName & "' goes against everything we stand for. We will fight it with all we have."
        Else
            If attitude >= 50 Then Return "'" & lawName & "' has done nothing but harm. It must be retracted at once."
            If attitude > 0 Then Return "We will not miss '" & lawName & "'. Let it be retracted."
            If attitude = 0 Then Return "Whether '" & lawName & "' stays or goes matters little to us."
            If attitude > -50 Then Return "'" & lawName & "' still serves us. We see no reason to retract it."
            Return "Retracting '" & lawName & "' would betray " & trait & ". We will never allow it."
        End If
    End Function

    ''' <summary>
    ''' How many leaders dynastic faction factionId needs: one for every fief (zone whose "dynasty"
    ''' in SE_Data 160 is the faction), with onlyOwnRegime only the zones of the faction's regime.
    ''' 0 for a faction that is not dynastic (column 16 not above 0) or unknown.
    ''' </summary>
    Public Function GetMinimumLeadersForDynasty(ByVal factionId As Integer, ByVal onlyOwnRegime As Boolean) As Integer
        Dim factionListId, zoneListId, fiefListId, facRow, regId, i, zoneId, count As Integer

        factionListId = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 200, 0, 0))
        zoneListId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 123, 0, 0))
        fiefListId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 160, 0, 0))

        facRow = game.Data.StringListObj(factionListId).FindRow(0, factionId)
        If facRow = -1 Then Return 0
        If CInt(Val(game.Data.StringListObj(factionListId).Data(facRow, 16))) <= 0 Then Return 0
        regId = CInt(Val(game.Data.StringListObj(factionListId).Data(facRow, 3)))

        count = 0
        For i = 0 To game.Data.StringListObj(zoneListId).Length
            If onlyOwnRegime = False OrElse CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 8))) = regId Then
                zoneId = CInt(Val(game.Data.StringListObj(zoneListId).Data(i, 0)))
                If zoneId > 0 AndAlso CInt(Val(game.Data.StringListObj(fiefListId).GetData2(0, zoneId, 1, "dynasty", 2))) = factionId Then
                    count += 1
                End If
            End If
        Next
        Return count
    End Function

End Class
