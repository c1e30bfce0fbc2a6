' Works out how many months it costs a regime to move its political system toward or away from a
' vote value, and rates siblings for dynasty succession. checkHardcodedIF routes code 1 to
' CheckPoliticalSystemChangeCost. That method calls Helper_GetFactionsPolticalSystemChangeAttitude
' twice, once for the requested vote value and once for the opposite one. It sums the factions'
' weighted votes from each call, turns each total into a month band, scales and caps the bands,
' and keeps only the cost of the costlier side. Every method reads the string lists in game.Data
' for the regime whose turn it is and writes no state of its own. Helper_GetInternalDynastyRanking
' is separate: it scores the children of a character's father and returns that character's share.
Partial Public Class RepublicaClass
    ''' <summary>
    ''' Finds the row whose column 0 equals lawId in the SE_Politics 572 list and returns its column
    ''' 2. An empty cell gives "Unknown Law".
    ''' </summary>
    Function Helper_GetLawName(ByVal lawId As Integer) As String
        Dim txt As String
		Dim listId As Integer
		
		listId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 572, 0, 0))
		
		txt = game.Data.StringListObj(listId).GetData(0, lawId, 2)
		If txt.Length < 1 Then txt = "Unknown Law"
        Return txt
    End Function

    ''' <summary>
    ''' Maps a numeric hook code to a query. Code 1 returns the system change cost for (dat1 = vote
    ''' group, dat2 = vote value), code 2 goes to the decision check, and any other code returns -1.
    ''' </summary>
    Function checkHardcodedIF(ByVal hardcodedNr As Integer, ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer) As Integer
		If hardcodedNr = 1 Then Return CheckPoliticalSystemChangeCost(dat1, dat2)
		If hardcodedNr = 2 Then Return CheckPoliticalSystemChangeDecisionPossible(dat1, dat2)
		
        Return -1
    End Function

    Sub ExecHardcodedSET(ByVal hardcodedNr As Integer, ByVal dat1 As Integer, ByVal dat2 As Integer, ByVal dat3 As Integer, ByVal datastring As String)

    End Sub

    ''' <summary>
    ''' Returns the month cost for voteGroup to move toward voteValue. A result of 0 means the
    ''' opposite direction cost more, or the tie-break went against this side. Vote groups 1 to 9
    ''' are voter blocs. 201-209, 301-309 and 401-409 are tiered groups whose last digit is the
    ''' power tier used for scaling and capping.
    ''' </summary>
    Function CheckPoliticalSystemChangeCost(ByVal voteGroup As Integer, ByVal voteValue As Integer) As Integer
        Dim listSE_data As String = "SE_Data"
		Dim change1 As Integer
		
		Dim attitude1 As SimpleList
		Dim attitude2 As SimpleList
		Dim voteValue2 As Integer
		Dim win2ndScore As Integer
		
		Dim totalChange1 As Integer
		Dim totalChange2 As Integer
		Dim modifier As Integer
		Dim i As Integer
		Dim help As Integer
		Dim help2 As Integer
		Dim powerTier As Integer
		
		Dim onlyVotes1 As Boolean
        Dim listSE_Politics As String = "SE_Politics"

        Dim replaceMainLaw As Integer = 572
        Dim replaceOptionLaw As Integer = 573
        ' Every lookup below is keyed to the regime whose turn it is, so the cost is always the
        ' current player's.
        Dim regimeNow As Integer = game.Data.RegimeObj(game.Data.Turn).id
		onlyVotes1 = False
		
        Dim parliamentScore, senateScore As Integer
        Dim win1stPower As String

        Dim factionsSLId As Integer
        Dim lawSLId As Integer
		Dim voterblocksSlId As Integer
		Dim displayNumberId As Integer
		
		Dim facheadLawSLid As Integer
		Dim hasHeadParliament As Boolean
		Dim hasHeadSenate As Boolean
        Dim hasHeadPolitburo As Boolean
		
		factionsSLId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listSE_data, 200, 0, 0))
		lawSLId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listSE_data, 143, 0, 0))
		displayNumberId = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listSE_data, 210, 0, 0))
		facheadLawSLid = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listSE_data, 306, 0, 0))
		
        Dim replaceMainLawSL As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listSE_Politics, replaceMainLaw, 0, 0))
        Dim replaceOptionLawSL As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listSE_Politics, replaceOptionLaw, 0, 0))

        parliamentScore = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(listSE_data, 169, 0, 0))
        senateScore = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(listSE_data, 168, 0, 0))

        voterblocksSlId = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(listSE_data, 388, 0, 0))

        ' A FindRow2 result above -1 counts as a matching row for the regime in the voter block
        ' list, under markers 11, 28 and 29. powerTier holds this raw row result until a tiered
        ' vote group overwrites it in the month loop.
        help = CInt(Val(game.Data.StringListObj(voterblocksSlId).FindRow2(1, 11, 0, regimeNow)))
        help2 = CInt(Val(game.Data.StringListObj(voterblocksSlId).FindRow2(1, 28, 0, regimeNow)))
        powerTier = CInt(Val(game.Data.StringListObj(voterblocksSlId).FindRow2(1, 29, 0, regimeNow)))
        ' More than one of these flags can be true. Later checks test each flag on its own, so the
        ' Politburo flag still compresses the result even if a Parliament row also exists.
        hasHeadParliament = help > -1
        hasHeadSenate = help2 > -1
        hasHeadPolitburo = powerTier > -1
		
		win1stPower = ""
		win2ndScore = 0
		If hasHeadParliament = True Then win2ndScore = 0 : win1stPower = "Parliament"
		If hasHeadSenate = True Then win2ndScore = -1 : win1stPower = "Senate"
		If hasHeadPolitburo = True Then win2ndScore = -2 : win1stPower = "Politburo"
		
		' Attitude toward the requested value becomes the cost side. Attitude toward the opposite
		' value becomes the comparison side.
		attitude1 = Helper_GetFactionsPolticalSystemChangeAttitude(voteGroup, voteValue)
        voteValue2 = 0
        ' The opposite value is 1 only when voteValue is 0. Every other voteValue, including 1,
        ' compares against 0.
        If voteValue = 0 Then voteValue2 = 1
		attitude2 = Helper_GetFactionsPolticalSystemChangeAttitude(voteGroup, voteValue2)
		
		totalChange1 = 0
		totalChange2 = 0
		' Sums Data1, the weighted vote, over every faction entry. An empty list (Counter -1) leaves the
		' total at 0, which lands in the 1350 band.
		For i = 0 To attitude1.Counter
			totalChange1 += attitude1.Data1(i)
		Next i
		
		For i = 0 To attitude2.Counter
			totalChange2 += attitude2.Data1(i)
		Next i
		
		'--- change win1st
		If hasHeadPolitburo = True And voteGroup = 6 Then
			Dim attitude3 As SimpleList
			Dim totalChange3 As Integer
			
            ' Under a Politburo, the leader group (6) may borrow group 1's support when that total
            ' is higher, which lowers its cost band.
            attitude3 = Helper_GetFactionsPolticalSystemChangeAttitude(1, voteValue)

            totalChange3 = 0
			For i = 0 To attitude3.Counter
				totalChange3 += attitude3.Data1(i)
			Next i
			
			If totalChange3 > totalChange1 Then
				totalChange1 = totalChange3
				attitude1 = attitude3
			End If
		End If
		
        '--- get monthCost
        For i = 1 To 2
            ' Higher support gives fewer months. For example, a total of 45 lands in the 41-50
            ' band, which is 50 months, and a total of 10 lands in the 1350 band.
            If i = 1 Then help = totalChange1
            If i = 2 Then help = totalChange2

            help2 = 0
            If help >= 81 Then

                help2 = 1

            ElseIf help >= 71 Then

                help2 = 5

            ElseIf help >= 61 Then

                help2 = 10

            ElseIf help >= 51 Then

                help2 = 15

            ElseIf help >= 41 Then

                help2 = 50

            ElseIf help >= 31 Then

                help2 = 150

            ElseIf help >= 21 Then

                help2 = 450

            Else

                help2 = 1350

            End If
            ' Tiered groups divide their own cost by the tier and multiply the opposing cost by
            ' it. For group 203 with bands 50 and 1350: modifier = CInt(50 / 3) = 17 and change1 =
            ' 1350 * 3 = 4050. CInt rounds halves to even.
            If voteGroup >= 201 And voteGroup <= 209 Then
                powerTier = voteGroup - 200
                If i = 1 Then
                    help2 = CInt(help2 / powerTier)
                Else
                    help2 = help2 * powerTier
                End If
            End If
            If voteGroup >= 301 And voteGroup <= 309 Then
                powerTier = voteGroup - 300
                If i = 1 Then
                    help2 = CInt(help2 / powerTier)
                Else
                    help2 = help2 * powerTier
                End If
            End If
            If voteGroup >= 401 And voteGroup <= 409 Then
                powerTier = voteGroup - 400
                If i = 1 Then
                    help2 = CInt(help2 / powerTier)
                Else
                    help2 = help2 * powerTier
                End If
            End If
            '------------

            If i = 1 Then modifier = help2
            If i = 2 Then change1 = help2
        Next i

        If onlyVotes1 = True And voteGroup >= 201 Then modifier = 1 : change1 = 1
        ' For groups of 201 or more outside the three tier ranges, powerTier is still the row
        ' lookup from the Politburo check, so this block runs only if that value happens to fall
        ' in 1 to 4.
        If voteGroup >= 201 And powerTier >= 1 And powerTier <= 4 Then
            ' The cap grows with the tier: 30, 90, 180, then 360 from tier 4 up. Both sides are
            ' compressed against the same cap.
            help2 = 30 'monthly cap
            If powerTier = 2 Then help2 = 90
            If powerTier = 3 Then help2 = 180
            If powerTier >= 4 Then help2 = 360

            ' Each step keeps the part up to a threshold and shrinks only the excess, with harsher
            ' rates at higher thresholds, until a hard stop at 3x the cap. For cap 30 and modifier
            ' 50: 9 + CInt(41 * 0.75) = 40, then 15 + CInt(25 * 0.5) = 27, then 21 + CInt(6 *
            ' 0.25) = 23. The final value is 23.
            If modifier > help2 * 0.3 Then modifier = CInt(help2 * 0.3) + CInt((modifier - CInt(help2 * 0.3)) * 0.75)
            If modifier > help2 * 0.5 Then modifier = CInt(help2 * 0.5) + CInt((modifier - CInt(help2 * 0.5)) * 0.5)
            If modifier > help2 * 0.7 Then modifier = CInt(help2 * 0.7) + CInt((modifier - CInt(help2 * 0.7)) * 0.25)
            If modifier > help2 * 1.0 Then modifier = CInt(help2 * 1.0) + CInt((modifier - CInt(help2 * 1.0)) * 0.2)
            If modifier > help2 * 1.5 Then modifier = CInt(help2 * 1.5) + CInt((modifier - CInt(help2 * 1.5)) * 0.15)
            If modifier > help2 * 2.0 Then modifier = CInt(help2 * 2.0) + CInt((modifier - CInt(help2 * 2.0)) * 0.1)
            If modifier > help2 * 3.0 Then modifier = CInt(help2 * 3.0)

            If change1 > help2 * 0.3 Then change1 = CInt(help2 * 0.3) + CInt((change1 - CInt(help2 * 0.3)) * 0.75)
            If change1 > help2 * 0.5 Then change1 = CInt(help2 * 0.5) + CInt((change1 - CInt(help2 * 0.5)) * 0.5)
            If change1 > help2 * 0.7 Then change1 = CInt(help2 * 0.7) + CInt((change1 - CInt(help2 * 0.7)) * 0.25)
            If change1 > help2 * 1.0 Then change1 = CInt(help2 * 1.0) + CInt((change1 - CInt(help2 * 1.0)) * 0.2)
            If change1 > help2 * 1.5 Then change1 = CInt(help2 * 1.5) + CInt((change1 - CInt(help2 * 1.5)) * 0.15)
            If change1 > help2 * 2.0 Then change1 = CInt(help2 * 2.0) + CInt((change1 - CInt(help2 * 2.0)) * 0.1)
            If change1 > help2 * 3.0 Then change1 = CInt(help2 * 3.0)
        End If

        '-- prevent zero cost
        If modifier > 0 And change1 > 0 Then
            ' Only one side keeps a cost. The larger one survives and the smaller is zeroed, so
            ' the returned modifier is nonzero only when moving toward voteValue costs more than
            ' moving away.
            If modifier > change1 Then
                change1 = 0
            ElseIf change1 > modifier Then
                modifier = 0
            ElseIf voteGroup <= 9 Then
                ' On a tie for a voter bloc, the regime's current bloc setting decides. If the
                ' setting already equals voteValue, the returned cost becomes 0. Groups other than
                ' 1, 2, 4 and 6 keep bloc at 0, so they count as matching only when voteValue is
                ' 0.
                Dim found As Boolean = False
                Dim bloc As Integer

                If voteGroup = 1 Then
                    bloc = Val(game.Data.StringListObj(displayNumberId).GetData2(0, regimeNow, 1, "votePop", 2))
                End If
                If voteGroup = 2 Then
                    bloc = Val(game.Data.StringListObj(displayNumberId).GetData2(0, regimeNow, 1, "voteWorker", 2))
                End If
                If voteGroup = 4 Then
                    bloc = Val(game.Data.StringListObj(displayNumberId).GetData2(0, regimeNow, 1, "voteSoldier", 2))
                End If
                If voteGroup = 6 Then
                    bloc = Val(game.Data.StringListObj(displayNumberId).GetData2(0, regimeNow, 1, "voteLeader", 2))
                End If

                If bloc = 1 And voteValue = 1 Then found = True
                If bloc = 0 And voteValue = 0 Then found = True
                If found = True Then
                    modifier = 0
                Else
                    change1 = 0
                End If
            Else
                ' Ties for groups above 9 always return 0.
                modifier = 0
            End If
        End If

        ' Under a Politburo, a cost above 1 is cut to a third (never below 1) and softly
        ' compressed with a hard ceiling of 60. For example, 150 becomes 50, then 20 + CInt(30 *
        ' 0.8) = 44, then 30 + CInt(14 * 0.6) = 38.
        If modifier > 1 And hasHeadPolitburo = True Then
            modifier = System.Math.Max(1, CInt(modifier / 3))
            If modifier > 20 Then modifier = 20 + CInt((modifier - 20) * 0.8)
            If modifier > 30 Then modifier = 30 + CInt((modifier - 30) * 0.6)
            If modifier > 40 Then modifier = 40 + CInt((modifier - 40) * 0.4)
            If modifier > 50 Then modifier = 50 + CInt((modifier - 50) * 0.2)
            If modifier > 60 Then modifier = 60
        End If
        ' change1 is used only to decide whether modifier survives. It is never returned.
        Return modifier
    End Function

	''' <summary>
	''' Builds one entry for each faction of the current regime. Factions with size 0 are skipped
	''' unless allow0voteFac is set. Each entry is added with id = faction id, weight 1, then vote
	''' weight, attitude (-100 to 100 plus loyalty) and faction size. An empty result list leaves
	''' callers' totals at 0.
	''' </summary>
	Function Helper_GetFactionsPolticalSystemChangeAttitude(ByVal voteGroup As Integer, ByVal voteValue As Integer, Optional ByVal allow0voteFac As Boolean = false) As SimpleList
		Dim listSE_data As String = "SE_Data"
		Dim loopa As Integer
        Dim listNumber As Integer
        Dim win2ndScore As Integer
        Dim parliamentScore As Integer
        Dim senateScore As Integer
        Dim listSE_Politics As String = "SE_Politics"

        Dim replaceMainLaw As Integer = 572
        Dim replaceOptionLaw As Integer = 573
        Dim regimeNow As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim onlyVotes1 As Boolean

        Dim help2 As Integer
        Dim dataId As Integer
        Dim win1stPower As String
        Dim factionsSLId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listSE_data, 200, 0, 0))
        Dim lawsizesSLId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listSE_data, 202, 0, 0))
        Dim lawSLId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listSE_data, 143, 0, 0))
        Dim displayNumberId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listSE_data, 210, 0, 0))
        Dim decisionSLid As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listSE_data, 306, 0, 0))
        Dim replaceMainLawSL As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listSE_Politics, replaceMainLaw, 0, 0))
        Dim replaceOptionLawSL As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listSE_Politics, replaceOptionLaw, 0, 0))
        Dim parliamentScoreSL As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(listSE_data, 169, 0, 0))
        Dim senateScoreSL As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(listSE_data, 168, 0, 0))

        Dim decree_parliamentlaw As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listSE_Politics, 574, 0, 0))
        Dim voterblocksSlId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(listSE_data, 388, 0, 0))
        ' These three flags use the same row tests as the cost method, so both methods agree on
        ' which head of state exists.
        Dim hasHeadParliament As Boolean = Val(game.Data.StringListObj(voterblocksSlId).FindRow2(1, 11, 0, regimeNow)) > -1
        Dim hasHeadSenate As Boolean = Val(game.Data.StringListObj(voterblocksSlId).FindRow2(1, 28, 0, regimeNow)) > -1
        Dim hasHeadPolitburo As Boolean = Val(game.Data.StringListObj(voterblocksSlId).FindRow2(1, 29, 0, regimeNow)) > -1

        win1stPower = ""
        loopa = 0
        If hasHeadParliament = True Then loopa = 0 : win1stPower = "Parliament"
        If hasHeadSenate = True Then loopa = -1 : win1stPower = "Senate"
        If hasHeadPolitburo = True Then loopa = -2 : win1stPower = "Politburo"

        Dim attitudeData = New SimpleList

        Dim filteredVoteValueName As String = ""
		Dim filteredVoteGroupId As Integer = 0
		' Only voter blocs (below 99) keep their group id for the cohort lookup. For all other
		' groups it stays 0 and the loyalty step is skipped.
		If voteGroup < 99 Then filteredVoteGroupId = voteGroup
		onlyVotes1 = False
        If voteGroup = 101 Then 'raw replacement
            If voteValue = 0 Then filteredVoteValueName = "democracy"
            If voteValue = 1 Then filteredVoteValueName = "meritocracy"
        ElseIf voteGroup >= 200 And voteGroup <= 209 Then 'raw replacement
            If voteValue = 0 Then filteredVoteValueName = "autocracy"
            If voteValue = 1 Then filteredVoteValueName = "democracy"
        ElseIf voteGroup >= 300 And voteGroup <= 309 Then 'raw replacement
            If voteValue = 0 Then filteredVoteValueName = "democracy"
            If voteValue = 1 Then filteredVoteValueName = "meritocracy"
        ElseIf voteGroup >= 400 And voteGroup <= 409 Then 'raw replacement
            If voteValue = 0 Then filteredVoteValueName = "meritocracy"
            If voteValue = 1 Then filteredVoteValueName = "autocracy"
        Else
            ' Outside the fixed ranges, the head type and the vote value choose the system name.
            ' Group 6 gets a different system than the other blocs in the Parliament (value 0),
            ' Senate (value 1) and Politburo-or-none (value 1) cases. A voteValue other than 0 or
            ' 1 leaves the name empty.
            If hasHeadParliament = True Then
                If voteValue = 0 Then
                    If voteGroup = 6 Then
                        filteredVoteValueName = "autocracy"
                    Else
                        filteredVoteValueName = "meritocracy"
                    End If
                    onlyVotes1 = True
                ElseIf voteValue = 1 Then
                    filteredVoteValueName = "democracy"
                End If
            ElseIf hasHeadSenate = True Then
                If voteValue = 1 Then
                    If voteGroup = 6 Then
                        filteredVoteValueName = "meritocracy"
                    Else
                        filteredVoteValueName = "democracy"
                    End If
                ElseIf voteValue = 0 Then
                    filteredVoteValueName = "autocracy"
                End If
            Else
                If voteValue = 0 Then
                    filteredVoteValueName = "autocracy"
                ElseIf voteValue = 1 Then
                    If voteGroup = 6 Then
                        filteredVoteValueName = "meritocracy"
                    Else
                        filteredVoteValueName = "democracy"
                    End If
                End If
            End If
        End If

        ' Tiered groups ignore voteValue. Both calls made by the cost method therefore rate the
        ' same system for them.
        If voteGroup >= 201 And voteGroup <= 209 Then filteredVoteValueName = "democracy" 'not doing it autocracy to get positive bonus
        If voteGroup >= 301 And voteGroup <= 309 Then filteredVoteValueName = "meritocracy"
        If voteGroup >= 401 And voteGroup <= 409 Then filteredVoteValueName = "autocracy"
        ' Faction list columns used: 0 id, 3 regime, 11 size (held in senateScore and used as the
        ' vote share). win2ndScore is reused as scratch for the regime id and later values.
        For a = 0 To game.Data.StringListObj(factionsSLId).Length
            listNumber = Val(game.Data.StringListObj(factionsSLId).Data(a, 0))
            win2ndScore = Val(game.Data.StringListObj(factionsSLId).Data(a, 3))
            parliamentScore = Val(game.Data.StringListObj(factionsSLId).Data(a, 16))
            senateScore = Val(game.Data.StringListObj(factionsSLId).Data(a, 11))
            If win2ndScore = regimeNow And (allow0voteFac = True Or senateScore > 0) Then

                Dim score2 As Integer = 0
                Dim dataTxt2 As String = ""
                Dim aiFilterSecondvoteValueName As String = ""
                ' Each target system gets an opposing system, whose strong support lowers the
                ' score, and sometimes an allied system, whose strong support raises it. Both
                ' depend on which head of state exists.
                If filteredVoteValueName = "autocracy" Then
                    If hasHeadParliament = True Then aiFilterSecondvoteValueName = "democracy" Else aiFilterSecondvoteValueName = "meritocracy"

                    If hasHeadParliament = True Then
                        dataTxt2 = "meritocracy"
                    End If
                End If

                If filteredVoteValueName = "democracy" Then
                    If hasHeadSenate = True Then aiFilterSecondvoteValueName = "meritocracy" Else aiFilterSecondvoteValueName = "autocracy"

                    If hasHeadPolitburo = True Then
                        dataTxt2 = "meritocracy"
                    End If
                End If


                If filteredVoteValueName = "meritocracy" Then
                    If hasHeadPolitburo = True Then aiFilterSecondvoteValueName = "autocracy" Else aiFilterSecondvoteValueName = "democracy"

                    If hasHeadParliament = True Then
                        dataTxt2 = "autocracy"
                    End If
                End If

                ' Tiered groups rate every faction on the fixed system set before the loop and
                ' on a fixed ally.
                If voteGroup >= 201 And voteGroup <= 209 Then
                    dataTxt2 = "government" 'dummy value
                End If

                If voteGroup >= 301 And voteGroup <= 309 Then
                    dataTxt2 = "heart"
                End If

                If voteGroup >= 401 And voteGroup <= 409 Then
                    dataTxt2 = "enforcement"
                End If

                If filteredVoteValueName = "enforcement" Then aiFilterSecondvoteValueName = "commerce"
                If filteredVoteValueName = "government" Then aiFilterSecondvoteValueName = "enforcement"
                If filteredVoteValueName = "commerce" Then aiFilterSecondvoteValueName = "government"

                If filteredVoteValueName = "fist" Then aiFilterSecondvoteValueName = "mind"
                If filteredVoteValueName = "heart" Then aiFilterSecondvoteValueName = "fist"
                If filteredVoteValueName = "mind" Then aiFilterSecondvoteValueName = "heart"


                ' Each value comes from the law sizes list: the row matching this faction's id in
                ' column 0 and the system name in column 1, read from column 2. A missing name
                ' reads as 0 and adds nothing.
                Dim FactionsVoteValue As Integer = Val(game.Data.StringListObj(lawsizesSLId).GetData2(0, listNumber, 1, filteredVoteValueName, 2))
                Dim FactionsAiFilterVoteValue As Integer = Val(game.Data.StringListObj(lawsizesSLId).GetData2(0, listNumber, 1, aiFilterSecondvoteValueName, 2))
                Dim FactionsSecondAiFilterVoteValue As Integer = 0
                ' The allied value is read only when a name was set, so an empty name contributes
                ' 0.
                If dataTxt2.Length > 1 Then FactionsSecondAiFilterVoteValue = Val(game.Data.StringListObj(lawsizesSLId).GetData2(0, listNumber, 1, dataTxt2, 2))

                ' Remaps opposing support so that only 4 to 6 count against the score: 6 becomes
                ' -3, 5 becomes -2, 4 becomes -1, and anything else is 0.
                If FactionsAiFilterVoteValue = 4 Then
                    FactionsAiFilterVoteValue = 3
                ElseIf FactionsAiFilterVoteValue = 5 Then
                    FactionsAiFilterVoteValue = 2
                ElseIf FactionsAiFilterVoteValue = 6 Then
                    FactionsAiFilterVoteValue = 1
                Else
                    FactionsAiFilterVoteValue = 0
                End If


                ' The target support 1..6 maps to -3, -2, -1, +1, +2, +3, and allied support 4..6
                ' adds +1..+3. For example, target 6, opposing 5 and allied 4 give 3 - 2 + 1 = 2.
                help2 = 0
                If FactionsVoteValue = 1 Then help2 -= 3
                If FactionsVoteValue = 2 Then help2 -= 2
                If FactionsVoteValue = 3 Then help2 -= 1
                If FactionsVoteValue = 4 Then help2 += 1
                If FactionsVoteValue = 5 Then help2 += 2
                If FactionsVoteValue = 6 Then help2 += 3
                If FactionsAiFilterVoteValue = 1 Then help2 -= 3
                If FactionsAiFilterVoteValue = 2 Then help2 -= 2
                If FactionsAiFilterVoteValue = 3 Then help2 -= 1
                If FactionsSecondAiFilterVoteValue = 6 Then help2 += 3
                If FactionsSecondAiFilterVoteValue = 5 Then help2 += 2
                If FactionsSecondAiFilterVoteValue = 4 Then help2 += 1

                ' Tiered groups also lose points for the stronger of the two systems they are not
                ' rated on, so a faction keen on a rival system scores lower.
                If voteGroup >= 201 And voteGroup <= 209 Then
                    Dim autocracyValue As Integer = Val(game.Data.StringListObj(lawsizesSLId).GetData2(0, listNumber, 1, "autocracy", 2))
                    Dim meritocracyValue As Integer = Val(game.Data.StringListObj(lawsizesSLId).GetData2(0, listNumber, 1, "meritocracy", 2))
                    Dim highestValue As Integer = System.Math.Max(autocracyValue, meritocracyValue)
                    If highestValue = 4 Then help2 -= 1
                    If highestValue = 5 Then help2 -= 2
                    If highestValue = 6 Then help2 -= 3
                End If
                If voteGroup >= 301 And voteGroup <= 309 Then
                    Dim democracyValue As Integer = Val(game.Data.StringListObj(lawsizesSLId).GetData2(0, listNumber, 1, "democracy", 2))
                    Dim autocracyValue As Integer = Val(game.Data.StringListObj(lawsizesSLId).GetData2(0, listNumber, 1, "autocracy", 2))
                    Dim highestValue As Integer = System.Math.Max(democracyValue, autocracyValue)
                    If highestValue = 4 Then help2 -= 1
                    If highestValue = 5 Then help2 -= 2
                    If highestValue = 6 Then help2 -= 3
                End If
                If voteGroup >= 401 And voteGroup <= 409 Then
                    Dim democracyValue As Integer = Val(game.Data.StringListObj(lawsizesSLId).GetData2(0, listNumber, 1, "democracy", 2))
                    Dim meritocracyValue As Integer = Val(game.Data.StringListObj(lawsizesSLId).GetData2(0, listNumber, 1, "meritocracy", 2))
                    Dim highestValue As Integer = System.Math.Max(democracyValue, meritocracyValue)
                    If highestValue = 4 Then help2 -= 1
                    If highestValue = 5 Then help2 -= 2
                    If highestValue = 6 Then help2 -= 3
                End If

                ' Tiered groups can gather a larger raw sum, so they divide by 6 instead of 3. For
                ' the example sum of 2 on a bloc: CInt(100 * 2 / 3) = 67. The result is then
                ' clamped to -100..100.
                If voteGroup >= 201 And voteGroup <= 209 Or voteGroup >= 301 And voteGroup <= 309 Or voteGroup >= 401 And voteGroup <= 409 Then
                    score2 = CInt((100) * (help2 / 6))
                Else
                    score2 = CInt((100) * (help2 / 3))
                End If
                If score2 > 100 Then score2 = 100
                If score2 < -100 Then score2 = -100

                '--- loyalty / votepres
                Dim secondScore As Integer = 0
                ' Column 15 of the faction row acts as a percent that scales the loyalty bonus
                ' below.
                dataId = Val(game.Data.StringListObj(factionsSLId).GetData(0, listNumber, 15))

                Dim headWeight As Integer

                headWeight = Val(game.Data.StringListObj(factionsSLId).GetData(0, listNumber, 11))
                headWeight = System.Math.Max(5, headWeight)

                ' Builds the faction's stance for cohorts 1 to 8 from the SE_Politics 574 list,
                ' matched on faction id in column 0 and cohort in column 1, taking column 2. A
                ' cohort with no row gets a stance of 0.
                Dim cohortsAttitude = New SimpleList
				Dim maxheir As Integer = 8
                For subLoopA = 1 To maxheir
                    If game.Data.StringListObj(decree_parliamentlaw).FindRow2(0, listNumber, 1, subLoopA) > -1 Then
                        win2ndScore = Val(game.Data.StringListObj(decree_parliamentlaw).GetData2(0, listNumber, 1, subLoopA, 2))

                        cohortsAttitude.Add(subLoopA, win2ndScore, 0, 0, 0, 0, 0, True, False)
                    Else
                        cohortsAttitude.Add(subLoopA, 0, 0, 0, 0, 0, 0, True, False)
                    End If
                Next

                ' Only voter blocs add loyalty. A faction with a nonzero stance toward the bloc
                ' has its magnitude pushed further from zero in proportion to column 15 and the
                ' bloc's size from Helper_VoterblockSize.
                If voteGroup < 99 Then
                    Dim opinionBlock = Helper_VoterblockSize(regimeNow, -1, -1, True, -1, False)
                    win2ndScore = cohortsAttitude.FindWeight(filteredVoteGroupId, -1, -1, -1, -1, -1) 'need an ok cohort to have this working
                    If win2ndScore <> 0 Then
                        secondScore = win2ndScore 'directly voting status
                        Dim help5 = 0

                        If win2ndScore > 0 Then 'block influence increase
                            ' For example, stance 20, column 15 = 50 and bloc weight 400 give
                            ' CInt(20 * 0.5 * 0.4) = 4, so secondScore is 24. A stance of -20
                            ' would give -24.
                            help5 = CInt((Math.Abs(win2ndScore) * (dataId / 100)) * (opinionBlock.FindWeight(filteredVoteGroupId, -1, -1, -1, -1, -1) / 1000))
                            secondScore += help5
                        ElseIf win2ndScore < 0 Then 'block influence decrease
                            help5 = CInt((Math.Abs(win2ndScore) * (dataId / 100)) * (opinionBlock.FindWeight(filteredVoteGroupId, -1, -1, -1, -1, -1) / 1000))
                            secondScore -= help5
                        End If
                    End If
                End If

                ' The sum is not clamped again, so loyalty can push the attitude past ±100.
                Dim newAtt As Integer = score2 + secondScore
                win2ndScore = 1
                ' Attitude is scaled by faction size as a percent. For example, attitude 67 and
                ' size 30 give CInt(20.1) = 20, and this is the Data1 the cost method sums.
                Dim voteWeight As Integer = CInt(newAtt * senateScore / 100)

                attitudeData.Add(listNumber, win2ndScore, voteWeight, newAtt, senateScore, 0, 0, True, False)
            End If
        Next a

        Return attitudeData

	End Function

    ''' <summary>
    ''' Scores every child of charId's father in the current regime (charId included) and returns
    ''' charId's weight after Percentify. It returns -1 when the father column is below 1, and 0
    ''' when no child was scored.
    ''' </summary>
    Public Function Helper_GetInternalDynastyRanking(ByVal charId As Integer) As Integer
        Dim listSE_data As String = "SE_Data"
        Dim listSE_Politics As String = "SE_Politics"
        Dim regimeNow As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim voteGroup As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listSE_data, 200, 0, 0))
        Dim lawSLId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listSE_data, 143, 0, 0))
        Dim displayNumberId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listSE_data, 210, 0, 0))
        Dim decisionSLid As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listSE_data, 306, 0, 0))
        Dim replaceMainLawSL As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listSE_Politics, 572, 0, 0))
        Dim replaceOptionLawSL As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listSE_Politics, 573, 0, 0))
        Dim parliamentScoreSL As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(listSE_data, 169, 0, 0))
        Dim senateScoreSL As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(listSE_data, 168, 0, 0))
        Dim parliament_charId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listSE_Politics, 573, 0, 0))
        Dim characterSlId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        Dim pharaohSlId As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Data", 197, 0, 0))
        Dim dynastyMember_slId As Integer = game.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(listSE_data, 376, 0, 0))
        Dim charListSlid As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(listSE_data, 196, 0, 0))
        ' Column 13 of the character list holds the father id. The same column is matched for
        ' every candidate below.
        Dim premierMale As Integer = Val(game.Data.StringListObj(charListSlid).GetData(0, charId, 13))
        If premierMale < 1 Then Return -1

        ' voteGroup here holds the list id for SE_Data 200, not a vote group. Column 6 of the
        ' father's row names the one child that gets the top base score.
        Dim premierMaleDynasty As Integer = Val(game.Data.StringListObj(voteGroup).GetData(0, premierMale, 6))

        Dim aiProgress As Integer
        Dim aiScore As Integer = 0
        Dim blankList = New SimpleList
        For aiProgress = 0 To game.Data.StringListObj(characterSlId).Length
            Dim relativeID As Integer = Val(game.Data.StringListObj(characterSlId).Data(aiProgress, 0))
            Dim relativeTotalRegime As Integer = Val(game.Data.StringListObj(characterSlId).Data(aiProgress, 5))
            Dim relativesFather As Integer = Val(game.Data.StringListObj(characterSlId).Data(aiProgress, 13))

            ' Candidates must belong to the current regime and share the father. Children of other
            ' regimes are never ranked.
            If relativeTotalRegime = regimeNow AndAlso relativesFather = premierMale Then
                Dim score As Integer = 0

                ' The named child starts at 1000 and every other child starts at 100. For example,
                ' a sibling at 100 with the 100938 marker doubles to 200, and with the 100902
                ' marker as well it drops to 20.
                If relativeID = premierMaleDynasty Then
                    score = 1000
                Else
                    score = 100
                End If

                Dim negList As Integer = Val(game.Data.StringListObj(dynastyMember_slId).FindRow2(0, relativeID, 1, 100902)) 'lifecommander
                Dim specSuccesList As Integer = Val(game.Data.StringListObj(dynastyMember_slId).FindRow2(0, relativeID, 1, 100938)) '100 yrs serv
                If specSuccesList > -1 Then
                    score = score * 2
                End If

                If negList > -1 Then
                    score = CInt(score / 10)
                End If


                ' Both the column-82 factor and age act as multipliers. With score 100, column 82
                ' = 80 and age 30: 100 * 80 / 100 = 80, then CInt(80 * 30 / 45) = 53. Ages 33 to
                ' 66 keep the full score.
                Dim age As Integer = Val(game.Data.StringListObj(characterSlId).Data(aiProgress, 81))
                Dim yr As Integer = Val(game.Data.StringListObj(characterSlId).Data(aiProgress, 82))
                score = CInt(score * yr / 100)
                If age < 33 Then
                    score = CInt(score * (age / 45))
                Else
                    If age > 66 Then
                        ' Above 66 the score shrinks by (100 - age) / 45. For example, age 75
                        ' keeps 25/45 of it.
                        score = CInt(score * ((100 - age) / 45))
                    End If
                End If
                blankList.Add(relativeID, score, 0, 0, 0, 0, 0, True, False)

            End If
        Next

        ' Counter is -1 when no child matched, so the weighting and lookup are skipped and 0 is
        ' returned.
        If blankList.Counter > -1 Then
            blankList.Percentify()
            aiScore = blankList.FindWeight(charId, -1, -1, -1, -1, -1)
        End If
        
        Return aiScore
    End Function
    
End Class
