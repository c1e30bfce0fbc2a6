' Works out, for the regime whose turn it is, how its characters stand on internal votes and on
' political-system questions, reading string-list tables that each method resolves by library name
' and id through CheckStringlistID and GetStringListByID. Table 196 lists characters with their
' faction in column 5, and table 197 holds named trait scores per character. The attitude helpers
' scan 196 for the current regime's members and score each one from its 197 traits, returning a
' SimpleList of id, a yes flag and a score from -100 to 100. Rows in table 388 for the regime set
' three flags, which steer which system a vote is about and the shady-potential test. The internal
' ranking is cached per character with round and game id, and the system-change check is a seeded
' roll whose odds grow with the rounds since the faction's last change.
Option Strict Off
Option Explicit On

Partial Public Class RepublicaClass

    ''' <summary>
    ''' Returns charId's share of the internal votes taken for the faction leader recorded on
    ''' charId's row, or 0 when no current-regime row has that leader. Within the same round and
    ''' game the cached result is reused; otherwise it is recomputed and written back over the cache
    ''' entry for charId.
    ''' </summary>
    Public Function Helper_GetInternalFactionRanking(charId As Integer) As Integer
        Dim seData As String = "SE_Data"
        Dim seVsPersonalCurrF As Integer
        Dim seVsPersonalCurr As Integer
        Dim procId As Integer
        Dim seVsInternalF As Integer
        Dim seVsInternal As Integer
        Dim sePolitics As String = "SE_Politics"
        Dim seSystemChange As Integer
        ' The regime of the current turn decides which faction rows count below.
        Dim currentRegimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim seChargesF As Integer
        Dim seDevF As Integer
        Dim seDevFF As Integer
        Dim seOldF As Integer
        Dim seOld As Integer
        Dim voterC As Integer
        Dim valX As Integer

        Dim val1 As Integer
        Dim leaderVal As Integer
        Dim nr As Integer

        ' A hit needs charId plus a matching round and game id, so an entry from an earlier round
        ' misses here and is refreshed below.
        If Information.IsNothing(Me.cacheInternalFactionRanking) = False Then
            nr = cacheInternalFactionRanking.FindNr(charId, game.Data.Round, game.Data.GameID, -1, -1, -1)
            If nr > -1 Then
                Return Me.cacheInternalFactionRanking.Weight(nr)
            End If
        End If

        ' Handles are resolved afresh on every call; the same library ids name the same tables in
        ' every method of this file, e.g. 196 for the character and coalition list and 197 for
        ' trait scores.
        seVsPersonalCurrF = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(seData, 200, 0, 0))
        procId = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(seData, 143, 0, 0))
        seVsInternalF = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(seData, 210, 0, 0))
        valX = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(seData, 306, 0, 0))
        seChargesF = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sePolitics, 572, 0, 0))
        seDevF = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sePolitics, 573, 0, 0))
        seVsPersonalCurr = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 169, 0, 0))
        seVsInternal = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 168, 0, 0))
        seSystemChange = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sePolitics, 573, 0, 0))
        seOldF = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        seOld = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 197, 0, 0))
        seDevFF = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(seData, 376, 0, 0))
        voterC = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 196, 0, 0))

        ' Column 13 of charId's row in table 196 is its faction leader's id (see the note in the
        ' loop below), so val1 is the leader whose votes are counted; voterC and seOldF both
        ' resolve id 196 and read the same table.
        val1 = Val(game.Data.StringListObj(voterC).GetData(0, charId, 13))
        leaderVal = Val(game.Data.StringListObj(seVsPersonalCurrF).GetData(0, val1, 6))

        Dim ix As Integer
        Dim a As Integer
        Dim agentId As Integer
        Dim agentL As Integer
        Dim rank As Integer = 0
        Dim reportS As New SimpleList
        Dim sysVoteL As SimpleList

        'Ok, so is there literally a faction that I'm allowed to question, here? Let's check
        Dim agentFact As Integer

        ' Finds the first row of the current regime whose leader is val1; only that first match
        ' gathers votes, and Exit For stops the scan there.
        For ix = 0 To game.Data.StringListObj(seOldF).Length
            agentId = Val(game.Data.StringListObj(seOldF).Data(ix, 0))
            agentFact = Val(game.Data.StringListObj(seOldF).Data(ix, 5))
            agentL = Val(game.Data.StringListObj(seOldF).Data(ix, 13)) 'get faction leader charId

            'we have a match!
            If agentFact = currentRegimeId And agentL = val1 Then

                ' The returned ids and weights are copied entry by entry into reportS, which stays
                ' empty when no row matched.
                sysVoteL = GetInternalVotes(Nothing, val1, -1, False, -1, True)

                For a = 0 To sysVoteL.Counter
                    reportS.Add(sysVoteL.Id(a), sysVoteL.Weight(a), 0, 0, 0, 0, 0, True, False)
                Next

                Exit For
            End If
        Next


        'Then go for it!
        If reportS.Counter > -1 Then
            ' An empty list has Counter -1, so with no match rank stays 0; otherwise rank is the
            ' weight recorded for charId after Percentify has run over all the weights.
            reportS.Percentify()
            rank = reportS.FindWeight(charId, -1, -1, -1, -1, -1)
        End If


        If Information.IsNothing(Me.cacheInternalFactionRanking) Then
            cacheInternalFactionRanking = New SimpleList()
        End If

        ' This lookup keys on charId only, unlike the hit test above, so each character keeps one
        ' entry whose weight, round (Data1) and game id (Data2) are overwritten; Add stores round
        ' and game id in those same two slots.
        nr = cacheInternalFactionRanking.FindNr(charId, -1, -1, -1, -1, -1)
        If nr = -1 Then
            cacheInternalFactionRanking.Add(charId, rank, game.Data.Round, game.Data.GameID, 0, 0, 0, True, False)
        Else
            cacheInternalFactionRanking.Weight(nr) = rank
            cacheInternalFactionRanking.Data1(nr) = game.Data.Round
            cacheInternalFactionRanking.Data2(nr) = game.Data.GameID
        End If


        'end of the line
        Return rank


    End Function


    ''' <summary>
    ''' Classifies charId's leaning from its democracy, meritocracy and autocracy scores in table
    ''' 197: 1, 2 or 3 when exactly that one scores 4 or more while the other two score 3 or less,
    ''' else 0. With returnShadyPotential it instead returns 1 when such a leaning exists and a
    ''' regime flag from table 388 is set whose paired system differs from it, else 0.
    ''' </summary>
    Public Function Helper_GetLeadersPreferredSystem(charId As Integer, returnShadyPotential As Boolean) As Integer

        Dim sys As Integer
        Dim seData As String = "SE_Data"
        Dim charls As Integer
        Dim i As Integer
        Dim sePolitics As String = "SE_Politics"
        Dim currentRegimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id

        Dim m As Integer
        Dim seOldF As Integer
        Dim seOld As Integer
        Dim factF As Integer

        Dim isSenator As Boolean
        Dim inPoliticalCul As Boolean
        Dim isPolitician As Boolean

        Dim p1 As Integer
        Dim p2 As Integer
        Dim p3 As Integer

        seOldF = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        seOld = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 197, 0, 0))

        m = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(seData, 376, 0, 0))
        factF = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 388, 0, 0))

        ' FindRow2 gives a row index or -1; each flag is set when table 388 has a row whose column
        ' 1 is 11, 28 or 29 and whose column 0 is the current regime id. factF here and
        ' seSystemChangeF in the other methods both resolve id 388.
        p1 = Val(game.Data.StringListObj(factF).FindRow2(1, 11, 0, currentRegimeId))
        p2 = Val(game.Data.StringListObj(factF).FindRow2(1, 28, 0, currentRegimeId))
        p3 = Val(game.Data.StringListObj(factF).FindRow2(1, 29, 0, currentRegimeId))

        If p1 > -1 Then
            isSenator = True
        End If

        If p2 > -1 Then
            inPoliticalCul = True
        End If

        If p3 > -1 Then
            isPolitician = True
        End If

        ' With the names as they stand, charls holds the democracy score, sys the autocracy score
        ' and i the meritocracy score, each read from column 2 of the row whose column 0 is charId
        ' and whose column 1 is the system name.
        charls = Val(game.Data.StringListObj(seOld).GetData2(0, charId, 1, "democracy", 2))
        sys = Val(game.Data.StringListObj(seOld).GetData2(0, charId, 1, "autocracy", 2))
        i = Val(game.Data.StringListObj(seOld).GetData2(0, charId, 1, "meritocracy", 2))

        If returnShadyPotential = False Then
            ' Example: democracy 5, autocracy 2 and meritocracy 3 give 1; democracy 5 together
            ' with meritocracy 4 fails every test and gives 0.
            If charls >= 4 And sys <= 3 And i <= 3 Then
                Return 1 'democracy
            End If

            If i >= 4 And charls <= 3 And sys <= 3 Then
                Return 2 'meritocracy
            End If

            If sys >= 4 And charls <= 3 And i <= 3 Then
                Return 3 'autocracy
            End If
            Return 0 'apolitical / whatever
        Else

            Dim lowest As Integer = 0

            ' Same classification as the plain branch, kept in lowest so it can be compared with
            ' the flags.
            If charls >= 4 And sys <= 3 And i <= 3 Then
                lowest = 1
            ElseIf i >= 4 And charls <= 3 And sys <= 3 Then
                lowest = 2
            ElseIf sys >= 4 And charls <= 3 And i <= 3 Then
                lowest = 3
            Else
                lowest = 0
            End If

            If lowest = 0 Then
                Return 0
            End If

            ' Flags pair with leanings as type 11 with 1, type 28 with 2 and type 29 with 3, and
            ' any set flag whose pair differs from lowest yields 1. Example: a regime with a
            ' type-11 row and a meritocracy-leaning character (lowest 2) returns 1 here.
            If isSenator = True And lowest <> 1 Then
                Return 1
            End If
            If inPoliticalCul = True And lowest <> 2 Then
                Return 1
            End If
            If isPolitician = True And lowest <> 3 Then
                Return 1
            End If

            Return 0
        End If

    End Function

    ''' <summary>
    ''' For the vote given by voteGroup and voteValue, picks the system name at stake (vO) and
    ''' scores every current-regime character from table 197: its vO score, less a penalty for a
    ''' high score in the opposing system sub1, scaled to -100..100. Each character is added with
    ''' weight 1 when the score is positive and 0 otherwise, with the score itself in Data1.
    ''' </summary>
    Public Function Helper_GetLeadersPolticalSystemChangeAttitude(voteGroup As Integer, voteValue As Integer) As SimpleList

        Dim seData As String = "SE_Data"
        Dim tList As SimpleList
        Dim b As Integer
        Dim vO As String
        Dim sePolitics As String = "SE_Politics"
        Dim currentRegimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim sysNick As String
        Dim seDevFF As Integer
        Dim valX As Integer
        Dim seSystemChange As Integer
        Dim seVsPersonalCurr As Integer
        Dim seVsInternal As Integer
        Dim seChargesF As Integer
        Dim seOldF As Integer
        Dim seOld As Integer
        Dim seSystemChangeF As Integer
        Dim seVsInternalF As Integer
        Dim seDevF As Integer

        Dim seVsPersonalCurrF As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(seData, 200, 0, 0))
        Dim procId As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(seData, 143, 0, 0))
        seVsInternalF = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(seData, 210, 0, 0))
        valX = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(seData, 306, 0, 0))
        seChargesF = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sePolitics, 572, 0, 0))
        seDevF = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sePolitics, 573, 0, 0))
        seVsPersonalCurr = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 169, 0, 0))
        seVsInternal = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 168, 0, 0))
        seSystemChange = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sePolitics, 573, 0, 0))
        seOldF = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        seOld = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 197, 0, 0))
        seDevFF = game.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(seData, 376, 0, 0))
        seSystemChangeF = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 388, 0, 0))

        Dim isSenator As Boolean
        Dim inPoliticalCul As Boolean
        Dim isPolitician As Boolean
        ' Same table 388 flags as in Helper_GetLeadersPreferredSystem: rows whose column 1 is 11,
        ' 28 or 29 for the current regime.
        Dim r1 As Integer = Val(game.Data.StringListObj(seSystemChangeF).FindRow2(1, 11, 0, currentRegimeId))
        Dim r2 As Integer = Val(game.Data.StringListObj(seSystemChangeF).FindRow2(1, 28, 0, currentRegimeId))
        Dim r3 As Integer = Val(game.Data.StringListObj(seSystemChangeF).FindRow2(1, 29, 0, currentRegimeId))

        If r1 > -1 Then
            isSenator = True
        End If

        If r2 > -1 Then
            inPoliticalCul = True
        End If

        If r3 > -1 Then
            isPolitician = True
        End If


        ' When several flags are set the later assignments win, so Politburo outranks Senate and
        ' Senate outranks Parliament.
        sysNick = ""
        b = 0
        If isSenator = True Then
            b = 0
            sysNick = "Parliament"
        End If

        If inPoliticalCul = True Then
            b = -1
            sysNick = "Senate"
        End If
        If isPolitician = True Then
            b = -2
            sysNick = "Politburo"
        End If

        tList = New SimpleList
        Dim a As Integer
        Dim charNr As Integer
        Dim sub1 As String
        Dim agentA As Integer

        Dim vC As Integer
        Dim vX1 As Integer
        Dim vX2 As Integer
        Dim t1 As Integer
        Dim t2 As Integer
        Dim t3 As Integer
        Dim v2 As Integer
        Dim voteW As Integer
        Dim loveM As Single
        Dim loveM2 As Single
        Dim val999 As Integer

        vO = ""
        Dim min As Integer = 0
        If voteGroup < 99 Then
            min = voteGroup
        End If


        ' Groups 101, 200-209, 300-309 and 400-409 fix the name directly, and any other group
        ' falls through to the flag branches, where group 6 swaps one side. Example: with the
        ' type-11 flag, group 6 with voteValue 0 gives autocracy while group 3 gives meritocracy.
        ' A voteValue other than 0 or 1 leaves vO empty.
        If voteGroup = 101 Then
            If voteValue = 0 Then
                vO = "democracy"
            ElseIf voteValue = 1 Then
                vO = "meritocracy"
            End If

        ElseIf voteGroup >= 200 And voteGroup <= 209 Then
            If voteValue = 0 Then
                vO = "autocracy"
            ElseIf voteValue = 1 Then
                vO = "democracy"
            End If

        ElseIf voteGroup >= 300 And voteGroup <= 309 Then
            If voteValue = 0 Then
                vO = "democracy"
            ElseIf voteValue = 1 Then
                vO = "meritocracy"
            End If

        ElseIf voteGroup >= 400 And voteGroup <= 409 Then
            If voteValue = 0 Then
                vO = "fist"
            ElseIf voteValue = 1 Then
                vO = "autocracy"
            End If

        ElseIf isSenator = True Then
            If voteValue = 0 Then
                If voteGroup = 6 Then
                    vO = "autocracy"
                Else
                    vO = "meritocracy"
                End If

            ElseIf voteValue = 1 Then
                vO = "democracy"
            End If

        ElseIf inPoliticalCul = True Then
            ' Under the type-28 flag the roles flip: voteValue 1 means meritocracy for group 6 and
            ' democracy otherwise, while 0 means autocracy.
            If voteValue = 1 Then
                If voteGroup = 6 Then
                    vO = "meritocracy"
                Else
                    vO = "democracy"
                End If
            ElseIf voteValue = 0 Then
                vO = "autocracy"
            End If

        ElseIf voteValue = 0 Then
            ' With neither the type-11 nor the type-28 flag, the choice falls back to autocracy
            ' for 0 and, for 1, meritocracy in group 6 or democracy otherwise.
            vO = "autocracy"
        ElseIf voteValue = 1 Then
            If voteGroup = 6 Then
                vO = "meritocracy"
            Else
                vO = "democracy"
            End If
        End If


        ' Every row of table 196 whose column 5 is the current regime is scored; rows of other
        ' factions are skipped.
        For a = 0 To game.Data.StringListObj(seOldF).Length
            charNr = Val(game.Data.StringListObj(seOldF).Data(a, 0)) '<-- character id
            agentA = Val(game.Data.StringListObj(seOldF).Data(a, 5)) 'get the coalition

            'we have a match!
            If agentA = currentRegimeId Then

                vX2 = Val(game.Data.StringListObj(seDevFF).FindRow2(0, charNr, 1, 100902))
                vX1 = Val(game.Data.StringListObj(seDevFF).FindRow2(0, charNr, 1, 100938))
                vC = charNr
                ' Column 49 of the character's row scales the group 6 amplification below; vX1 and
                ' vX2 feed the meritocracy bonus.
                val999 = Val(game.Data.StringListObj(seOldF).Data(a, 49))

                v2 = 0
                sub1 = ""

                ' The opposing system follows fixed cycles: autocracy against meritocracy,
                ' democracy against autocracy and meritocracy against democracy, and likewise for
                ' enforcement, commerce and government and for fist, mind and heart. An unlisted
                ' vO leaves sub1 empty.
                If vO = "autocracy" Then
                    sub1 = "meritocracy"
                End If
                If vO = "democracy" Then
                    sub1 = "autocracy"
                End If
                If vO = "meritocracy" Then
                    sub1 = "democracy"
                End If
                If vO = "enforcement" Then
                    sub1 = "commerce"
                End If
                If vO = "government" Then
                    sub1 = "enforcement"
                End If
                If vO = "commerce" Then
                    sub1 = "government"
                End If
                If vO = "fist" Then
                    sub1 = "mind"
                End If
                If vO = "heart" Then
                    sub1 = "fist"
                End If
                If vO = "mind" Then
                    sub1 = "heart"
                End If


                t1 = Val(game.Data.StringListObj(seOld).GetData2(0, vC, 1, vO, 2))
                t2 = Val(game.Data.StringListObj(seOld).GetData2(0, vC, 1, sub1, 2))

                ' Only an opposing score of 4 to 6 counts. It is remapped to 3, 2 or 1 so that the
                ' penalties below come out as -1, -2 or -3, and a score of 3 or less gives no
                ' penalty.
                If t2 = 4 Then
                    t2 = 3
                ElseIf t2 = 5 Then
                    t2 = 2
                ElseIf t2 = 6 Then
                    t2 = 1
                Else
                    t2 = 0
                End If

                t3 = 0


                ' The own score maps 1..6 to -3, -2, -1, +1, +2 and +3, and anything outside 1..6
                ' to 0. With the penalty, t3 spans -6 to +3, and the meritocracy bonus can lift it
                ' to +6.
                If t1 = 1 Then
                    t3 -= 3
                End If
                If t1 = 2 Then
                    t3 -= 2
                End If
                If t1 = 3 Then
                    t3 -= 1
                End If
                If t1 = 4 Then
                    t3 += 1
                End If
                If t1 = 5 Then
                    t3 += 2
                End If
                If t1 = 6 Then
                    t3 += 3
                End If
                If t2 = 1 Then
                    t3 -= 3
                End If
                If t2 = 2 Then
                    t3 -= 2
                End If
                If t2 = 3 Then
                    t3 -= 1
                End If

                ' Meritocracy gains a flat +3 when either seDevFF lookup for this character (keys
                ' 100902 or 100938) finds a row, that is returns 0 or more.
                If vO = "meritocracy" And (vX2 > -1 Or vX1 > -1) Then
                    t3 += 3
                End If


                If t3 <> 0 Then
                    r1 = r1
                End If

                ' Each point of t3 is worth a third of 100: t3 = 2 gives 67, and t3 = -4 gives
                ' -133, which the clamp below cuts to -100.
                v2 = CInt(100 * t3 / 3)


                ' Only in group 6 does val999 amplify a score that is already on the voted side,
                ' by 3 * val999 / 100 of itself. Example: v2 = 33 and val999 = 20 give a factor of
                ' 0.6; 33 * 0.6 = 19.8 rounds to 20, and v2 becomes 53.
                If voteGroup = 6 And voteValue = 1 And v2 > 0 Then

                    loveM = 3
                    loveM = loveM * val999 / 100

                    v2 += CInt(CSng(v2 * loveM))

                End If

                ' The mirror case pushes a negative score further down, so v2 = -33 with val999 =
                ' 20 becomes -53.
                If voteGroup = 6 And voteValue = 0 And v2 < 0 Then

                    loveM2 = 3
                    loveM2 = loveM2 * val999 / 100

                    v2 -= CInt(CSng(Math.Abs(v2) * loveM2))

                End If

                ' Clamping runs after amplification, so a large val999 cannot push a score beyond
                ' ±100.
                If v2 > 100 Then
                    v2 = 100
                End If
                If v2 < -100 Then
                    v2 = -100
                End If

                voteW = v2
                ' r1 no longer holds the table 388 row index; it is reused as the yes flag, and
                ' the flags were already read from it, so reusing it changes nothing above.
                r1 = 0
                If voteW > 0 Then
                    r1 = 1
                End If

                tList.Add(vC, r1, voteW, 0, 0, 0, 0, True, False)

            End If


        Next

        Return tList

    End Function


    ''' <summary>
    ''' Scores each current-regime character on law lawId, or only onlyCharID when that isn't -1,
    ''' using the two system names in columns 7 and 8 of the law's table 572 row. Each name is
    ''' scored as in the system-change helper but without the meritocracy bonus or amplification,
    ''' clamped to ±100, and the two scores are averaged.
    ''' </summary>
    Public Function Helper_GetLeadersLawAttitude(lawId As Integer, Optional onlyCharID As Integer = -1) As SimpleList

        Dim seData As String = "SE_Data"
        Dim tList As SimpleList
        Dim b As Integer
        Dim vO1 As String
        Dim vO2 As String
        Dim sePolitics As String = "SE_Politics"
        Dim currentRegimeId As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim sysNick As String
        Dim valX As Integer
        Dim seSystemChange As Integer
        Dim seVsPersonalCurr As Integer
        Dim seVsInternal As Integer
        Dim seChargesF As Integer
        Dim seOldF As Integer
        Dim seOld As Integer
        Dim seSystemChangeF As Integer
        Dim seVsInternalF As Integer
        Dim seDevF As Integer

        Dim seVsPersonalCurrF As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(seData, 200, 0, 0))
        Dim procId As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(seData, 143, 0, 0))
        seVsInternalF = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(seData, 210, 0, 0))
        valX = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(seData, 306, 0, 0))
        seChargesF = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sePolitics, 572, 0, 0))
        seDevF = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sePolitics, 573, 0, 0))
        seVsPersonalCurr = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 169, 0, 0))
        seVsInternal = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 168, 0, 0))
        seSystemChange = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(sePolitics, 573, 0, 0))
        seOldF = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        seOld = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 197, 0, 0))
        seSystemChangeF = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(seData, 388, 0, 0))

        Dim isSenator As Boolean
        Dim inPoliticalCul As Boolean
        Dim isPolitician As Boolean
        Dim r1 As Integer = Val(game.Data.StringListObj(seSystemChangeF).FindRow2(1, 11, 0, currentRegimeId))
        Dim r2 As Integer = Val(game.Data.StringListObj(seSystemChangeF).FindRow2(1, 28, 0, currentRegimeId))
        Dim r3 As Integer = Val(game.Data.StringListObj(seSystemChangeF).FindRow2(1, 29, 0, currentRegimeId))

        If r1 > -1 Then
            isSenator = True
        End If

        If r2 > -1 Then
            inPoliticalCul = True
        End If

        If r3 > -1 Then
            isPolitician = True
        End If


        sysNick = ""
        b = 0
        If isSenator = True Then
            b = 0
            sysNick = "Parliament"
        End If

        If inPoliticalCul = True Then
            b = -1
            sysNick = "Senate"
        End If
        If isPolitician = True Then
            b = -2
            sysNick = "Politburo"
        End If

        tList = New SimpleList
        Dim ix As Integer
        Dim charNr As Integer
        Dim agentA As Integer

        Dim vC As Integer
        Dim v1 As Integer
        Dim v2 As Integer
        Dim t1 As Integer
        Dim t2 As Integer
        Dim t3 As Integer
        Dim t11 As Integer
        Dim t12 As Integer
        Dim t13 As Integer
        Dim t99 As Integer

        ' Both names are read once, before the loop, because they depend only on lawId.
        vO1 = game.Data.StringListObj(seChargesF).GetData(0, lawId, 7)
        vO2 = game.Data.StringListObj(seChargesF).GetData(0, lawId, 8)

        For ix = 0 To game.Data.StringListObj(seOldF).Length
            charNr = Val(game.Data.StringListObj(seOldF).Data(ix, 0)) '<-- character id
            agentA = Val(game.Data.StringListObj(seOldF).Data(ix, 5)) 'get the coalition

            'we have a match!
            If agentA = currentRegimeId And (onlyCharID = -1 Or onlyCharID = charNr) Then

                vC = charNr
                v1 = 0

                ' Same opposing-system cycles as in the system-change helper; sub2 pairs with vO1
                ' here and sub3 with vO2 below.
                Dim sub2 As String = ""
                If vO1 = "autocracy" Then
                    sub2 = "meritocracy"
                End If
                If vO1 = "democracy" Then
                    sub2 = "autocracy"
                End If
                If vO1 = "meritocracy" Then
                    sub2 = "democracy"
                End If
                If vO1 = "enforcement" Then
                    sub2 = "commerce"
                End If
                If vO1 = "government" Then
                    sub2 = "enforcement"
                End If
                If vO1 = "commerce" Then
                    sub2 = "government"
                End If
                If vO1 = "fist" Then
                    sub2 = "mind"
                End If
                If vO1 = "heart" Then
                    sub2 = "fist"
                End If
                If vO1 = "mind" Then
                    sub2 = "heart"
                End If

                t11 = Val(game.Data.StringListObj(seOld).GetData2(0, vC, 1, vO1, 2))
                t12 = Val(game.Data.StringListObj(seOld).GetData2(0, vC, 1, sub2, 2))


                ' Same remapping as before: only an opposing score of 4 to 6 subtracts, by 1, 2 or
                ' 3.
                If t12 = 4 Then
                    t12 = 3
                ElseIf t12 = 5 Then
                    t12 = 2
                ElseIf t12 = 6 Then
                    t12 = 1
                Else
                    t12 = 0
                End If

                t13 = 0


                If t11 = 1 Then
                    t13 -= 3
                End If
                If t11 = 2 Then
                    t13 -= 2
                End If
                If t11 = 3 Then
                    t13 -= 1
                End If
                If t11 = 4 Then
                    t13 += 1
                End If
                If t11 = 5 Then
                    t13 += 2
                End If
                If t11 = 6 Then
                    t13 += 3
                End If
                If t12 = 1 Then
                    t13 -= 3
                End If
                If t12 = 2 Then
                    t13 -= 2
                End If
                If t12 = 3 Then
                    t13 -= 1
                End If


                ' Example: an own score of 5 and an opposing score of 4 give t13 = 2 - 1 = 1 and
                ' v1 = 33.
                v1 = CInt(100 * t13 / 3)
                If v1 > 100 Then
                    v1 = 100
                End If
                If v1 < -100 Then
                    v1 = -100
                End If

                v2 = 0
                Dim sub3 As String = ""

                If vO2 = "autocracy" Then
                    sub3 = "meritocracy"
                End If
                If vO2 = "democracy" Then
                    sub3 = "autocracy"
                End If
                If vO2 = "meritocracy" Then
                    sub3 = "democracy"
                End If
                If vO2 = "enforcement" Then
                    sub3 = "commerce"
                End If
                If vO2 = "government" Then
                    sub3 = "enforcement"
                End If
                If vO2 = "commerce" Then
                    sub3 = "government"
                End If
                If vO2 = "fist" Then
                    sub3 = "mind"
                End If
                If vO2 = "heart" Then
                    sub3 = "fist"
                End If
                If vO2 = "mind" Then
                    sub3 = "heart"
                End If


                t1 = Val(game.Data.StringListObj(seOld).GetData2(0, vC, 1, vO2, 2))
                t2 = Val(game.Data.StringListObj(seOld).GetData2(0, vC, 1, sub3, 2))


                If t2 = 4 Then
                    t2 = 3
                ElseIf t2 = 5 Then
                    t2 = 2
                ElseIf t2 = 6 Then
                    t2 = 1
                Else
                    t2 = 0
                End If

                t3 = 0


                If t1 = 1 Then
                    t3 -= 3
                End If
                If t1 = 2 Then
                    t3 -= 2
                End If
                If t1 = 3 Then
                    t3 -= 1
                End If
                If t1 = 4 Then
                    t3 += 1
                End If
                If t1 = 5 Then
                    t3 += 2
                End If
                If t1 = 6 Then
                    t3 += 3
                End If
                If t2 = 1 Then
                    t3 -= 3
                End If
                If t2 = 2 Then
                    t3 -= 2
                End If
                If t2 = 3 Then
                    t3 -= 1
                End If

                v2 = CInt(100 * t3 / 3)

                If v2 > 100 Then
                    v2 = 100
                End If
                If v2 < -100 Then
                    v2 = -100
                End If


                'FINAL STEP
                t99 = CInt((v1 + v2) / 2)
                ' The average above uses CInt, which rounds halves to even, so v1 = 100 and v2 =
                ' 33 give 66.5 and t99 = 66. The yes flag is set only for a positive average, so 0
                ' counts as no.
                r1 = 0
                If t99 > 0 Then
                    r1 = 1
                End If


                ' One entry per scored character, in table 196 order, with the yes flag as weight
                ' and the averaged score in Data1.
                tList.Add(vC, r1, t99, 0, 0, 0, 0, True, False)


            End If
        Next
        Return tList
    End Function


    ''' <summary>
    ''' Returns 1 or 0 from a roll of 0..999 against val1, a per-mille chance set by the rounds
    ''' elapsed since the faction's cooldownPolChangeRound value in table 210 and scaled when the
    ''' faction's fightBack value is positive.
    ''' </summary>
    Public Function CheckPoliticalSystemChangeDecisionPossible(voteGroup As Integer, voteValue As Integer) As Integer

        Dim valA As Integer
        Dim thingies As Integer
        Dim seSystemChange As Integer
        Dim b As Boolean
        Dim r As Random
        Dim factionId As Integer
        Dim compareF As Integer
        Dim val1 As Integer

        valA = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Data", 210, 0, 0))
        factionId = game.Data.RegimeObj(game.Data.Turn).id
        thingies = Val(game.Data.StringListObj(valA).GetData2(0, factionId, 1, "cooldownPolChangeRound", 2))
        seSystemChange = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 573, 0, 0))

        b = False

        If b Then thingies = 0

        If voteGroup = 6 And voteValue = 1 Then compareF = compareF

        ' A value below 1 gives 1280, above every possible roll, so the result is 1 unless the
        ' fightBack quartering or halving applies. Otherwise the odds step up with the elapsed
        ' rounds: fewer than 7 give 2 (0.2%), 7 give 10, 15 give 40, 30 give 160, 45 give 320, and
        ' 60 or more give 640.
        If thingies < 1 Then
            val1 = 1280
        Else
            val1 = game.Data.Round - thingies
            If val1 >= 60 Then
                val1 = 640
            ElseIf val1 >= 45 Then
                val1 = 320
            ElseIf val1 >= 30 Then
                val1 = 160
            ElseIf val1 >= 15 Then
                val1 = 40
            ElseIf val1 >= 7 Then
                val1 = 10
            Else
                val1 = 2
            End If
        End If

        ' fightBack is column 2 of the table 573 row whose column 0 is 901 and whose column 1 is
        ' the faction id. When it is positive, groups below 99 quadruple the chance for voteValue
        ' 1 and quarter it for 0, while group 101 doubles or halves it.
        Dim fightBack As Integer = Val(game.Data.StringListObj(seSystemChange).GetData2(0, 901, 1, factionId, 2))
        If fightBack > 0 Then

            If voteGroup < 99 And voteValue = 1 Then
                val1 *= 4

            ElseIf voteGroup < 99 And voteValue = 0 Then
                ' val1 is an Integer under Option Strict Off, so the quotient is rounded back half
                ' to even: 10 / 4 = 2.5 becomes 2, and 2 / 4 = 0.5 becomes 0, which no roll can
                ' beat.
                val1 /= 4

            ElseIf voteGroup = 101 And voteValue = 1 Then
                val1 *= 2

            ElseIf voteGroup = 101 And voteValue = 0 Then
                val1 /= 2

            End If
        End If

        ' The seed depends only on round, faction id and game id, so repeated calls in the same
        ' round for the same faction draw the same number.
        r = New Random(game.Data.Round * factionId + CInt(game.Data.GameID / 10000))

        If r.Next(0, 1000) < val1 Then
            Return 1
        Else
            Return 0
        End If
    End Function

End Class
