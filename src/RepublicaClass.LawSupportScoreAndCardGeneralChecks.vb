' Works out how strongly a faction leans for or against a law for the regime whose turn it is, and
' holds two card checks. The law-support function resolves its data lists by id, then builds three
' partial scores in order: the law's two attributes against the faction's and its leaders'
' profiles, the regime's voter blocks weighted by the law's attitudes and the faction's populism,
' and the regime's virtus against the law's virtus limit. For laws 401 to 499, low average
' militancy then scales all three down before they are averaged, and a syndic faction may be
' swayed further. Each step appends to one running explanation string, which is returned with the
' final number.
Partial Public Class RepublicaClass

    ''' <summary>
    ''' Returns the score in moddy and a readable breakdown in texty. facId selects the faction's
    ''' rows in the faction and profile lists, and lawId selects the law's row. Columns 6, 7, 8 and
    ''' 13 to 20 of that row supply the virtus limit, the two attributes and the eight block
    ''' attitudes. All scores are Integer variables, so each division result is rounded on
    ''' assignment with VB's round-half-to-even rule rather than truncated.
    ''' </summary>
    Public Function Helper_FactionLawSupportScore(ByVal facId As Integer, ByVal lawId As Integer) As ModifierPlusText

        Dim goDataFile As String = "SE_Data"
        Dim ruleString As String = "SE_Politics"
        Dim actId As Integer
        Dim charId As Integer
        Dim compustringid As Integer
        Dim CPScoreCHK As Integer
        Dim CPScoreNow As Integer
        Dim CPScoreNow_Versus As Integer
        Dim CPRelChg As Integer
        Dim factionrule As String
        Dim helper_1 As Integer
        Dim helper_2 As Integer
        Dim helper_3 As Integer
        Dim helper_4 As Integer
        Dim l1a As String
        Dim l2a As String
        Dim pLaw1 As Integer
        Dim pLaw2 As Integer
        Dim pLaw3 As Integer
        Dim stringlistX As Integer
        Dim stringlistY As Integer
        Dim stringlistZ As Integer
        Dim s_calc As Integer
        Dim s_pop As Integer
        Dim s_popBlock_base As Integer
        Dim s_popBlock_perceived As Integer
        Dim s_secre As Integer
        Dim s_Score1 As Integer
        Dim s_Score2 As Integer
        Dim s_Score4_calc As Integer
        Dim s_score3_modded As Integer
        Dim s_Score3_virtus As Integer
        Dim s_text As String = ""
        Dim tr1 As String
        Dim tr2 As String
        Dim PlogMod As Integer
        Dim prof_l1a As Integer
        Dim prof_l2a As Integer
        Dim prof_tr1 As Integer
        Dim prof_tr2 As Integer
        Dim pts_total As Integer
        Dim pts_l1a As Integer
        Dim pts_l2a As Integer
        Dim pts_tr1 As Integer
        Dim pts_tr2 As Integer
        Dim pts As Integer
        Dim row As Integer
        Dim rowFaction As Integer
        Dim leaderSlot As Integer
        Dim leaderRegime As Integer
        Dim leaderId As Integer
        Dim leaderCount As Integer
        Dim leaderDisagree As Integer
        Dim leaderApprove As Integer
        Dim profMatch As Integer
        Dim lobbyRule As Integer
        Dim trait_100902 As Integer
        Dim trait_100901 As Integer
        Dim trait_100959 As Integer
        Dim ldr_l1a As Integer
        Dim ldr_l2a As Integer
        Dim ldr_tr1 As Integer
        Dim ldr_tr2 As Integer
        Dim ldrPts_l1a As Integer
        Dim ldrPts_l2a As Integer
        Dim ldrPts_tr1 As Integer
        Dim ldrPts_tr2 As Integer
        Dim blockCount As Integer
        Dim blockNr As Integer
        Dim attitude As Integer
        Dim compuLevel As Integer
        Dim virtusMax As Integer
        Dim virtusCurrent As Integer
        Dim virtusBase As Integer
        Dim hexId As Integer
        Dim occupation As Integer
        Dim hexPop As Integer
        Dim hexWorker As Integer
        Dim hexMilitancy As Integer
        Dim people As Integer
        Dim popSum As Integer
        Dim militancySum As Integer
        Dim militancyFactor As Single
        Dim txtbox As ModifierPlusText


        ' These are raw list ids. Each is passed through CheckStringlistID and GetStringListByID
        ' below to get the index used with StringListObj. pLaw3, the CPScore/CPRelChg variables
        ' and the three stringlist variables are overwritten with that index, so after those lines
        ' they no longer hold the raw id.
        compustringid = 143
        CPScoreCHK = 210
        pLaw1 = 306
        pLaw2 = 200
        pLaw3 = 202

        CPScoreNow = 572
        CPScoreNow_Versus = 573
        CPRelChg = 574

        stringlistX = 376
        stringlistY = 196
        stringlistZ = 197

        ' actId is the id of the regime whose turn it is. Leaders, voter blocks, virtus, computer
        ' level and hexes are all filtered by it, so the score describes that regime's view only.
        actId = game.Data.RegimeObj(game.Data.Turn).id
        helper_1 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(goDataFile, compustringid, 0, 0))
        helper_2 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(goDataFile, CPScoreCHK, 0, 0))
        helper_3 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(goDataFile, pLaw1, 0, 0))
        helper_4 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(goDataFile, pLaw2, 0, 0))
        pLaw3 = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(goDataFile, pLaw3, 0, 0))

        ' These three lists are resolved against the "SE_Politics" data file; the lists above and
        ' below come from "SE_Data".
        CPScoreNow = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(ruleString, CPScoreNow, 0, 0))
        CPScoreNow_Versus = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(ruleString, CPScoreNow_Versus, 0, 0))
        CPRelChg = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(ruleString, CPRelChg, 0, 0))

        stringlistY = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(goDataFile, stringlistY, 0, 0))
        stringlistX = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(goDataFile, stringlistX, 0, 0))
        stringlistZ = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(goDataFile, stringlistZ, 0, 0))
        ' charId is only tested for being above zero before the computer part of score 3. A value
        ' of zero or below skips that part entirely.
        charId = Helper_GetCharacterIdForCompu(actId)

        ' Indexes 1 to 8 match the voter block numbers used in the score 2 loops, so
        ' blockNames(blockNr) can be used directly. Slots 0 and 9 are never reached by those
        ' loops.
        Dim blockNames(10) As String
        blockNames(0) = ""
        blockNames(1) = "Population"
        blockNames(2) = "Worker"
        blockNames(3) = "Apparatchik"
        blockNames(4) = "Soldiers"
        blockNames(5) = "Traders"
        blockNames(6) = "Leaders"
        blockNames(7) = "Cabinet Leaders"
        blockNames(8) = "Militia"
        blockNames(9) = ""

        '----------------------------------------------------------------------------------------------------------
        ' VIRTUS - CHECK CORRECT VIRTUS VALUES
        '----------------------------------------------------------------------------------------------------------
        virtusBase = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(helper_2).GetData2(0, actId, 1, "virtus", 2))))

        ' The stored value is ten times the working scale. The Double quotient is rounded on
        ' assignment: 730 becomes 73, and 445 becomes 44 because halves round to even.
        virtusBase = virtusBase / 10
        '----------------------------------------------------------------------------------------------------------
        '----------------------------------------------------------------------------------------------------------



        '----------------------------------------------------------------------------------------------------------
        ' POPULISM - CHECK CORRECT POPULISM VALUES
        '----------------------------------------------------------------------------------------------------------
        PlogMod = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(helper_4).GetData(0, facId, 15))))

        ' Lowercased so the later InStr test for "syndic" matches however the rule is capitalised.
        factionrule = DrawMod.TGame.Data.StringListObj(helper_4).GetData(0, facId, 4)
        factionrule = factionrule.ToLower

        '----------------------------------------------------------------------------------------------------------
        '----------------------------------------------------------------------------------------------------------


        '----------------------------------------------------------------------------------------------------------
        ' LAW PROFILE
        '----------------------------------------------------------------------------------------------------------
        s_Score1 = 0

        ' Columns 7 and 8 of the law's row hold its two attributes. They are lowercased because
        ' the profile lookups and the rival mapping compare against lowercase names. The untouched
        ' originals are read again for the computer check in score 3.
        l1a = game.Data.StringListObj(CPScoreNow).GetData(0, lawId, 7)
        l1a = l1a.ToLower
        l2a = game.Data.StringListObj(CPScoreNow).GetData(0, lawId, 8)
        l2a = l2a.ToLower
        ' Each attribute belongs to a group of three and maps to one rival in a fixed cycle:
        ' autocracy to meritocracy, democracy to autocracy, meritocracy to democracy; enforcement
        ' to commerce, government to enforcement, commerce to government; fist to mind, heart to
        ' fist, mind to heart. Any other value, including an empty second attribute, leaves the
        ' rival empty.
        tr1 = ""
        If l1a = "autocracy" Then
            tr1 = "meritocracy"
        End If
        If l1a = "democracy" Then
            tr1 = "autocracy"
        End If
        If l1a = "meritocracy" Then
            tr1 = "democracy"
        End If
        If l1a = "enforcement" Then
            tr1 = "commerce"
        End If
        If l1a = "government" Then
            tr1 = "enforcement"
        End If
        If l1a = "commerce" Then
            tr1 = "government"
        End If
        If l1a = "fist" Then
            tr1 = "mind"
        End If
        If l1a = "heart" Then
            tr1 = "fist"
        End If
        If l1a = "mind" Then
            tr1 = "heart"
        End If


        tr2 = ""
        If l2a = "autocracy" Then
            tr2 = "meritocracy"
        End If
        If l2a = "democracy" Then
            tr2 = "autocracy"
        End If
        If l2a = "meritocracy" Then
            tr2 = "democracy"
        End If
        If l2a = "enforcement" Then
            tr2 = "commerce"
        End If
        If l2a = "government" Then
            tr2 = "enforcement"
        End If
        If l2a = "commerce" Then
            tr2 = "government"
        End If
        If l2a = "fist" Then
            tr2 = "mind"
        End If
        If l2a = "heart" Then
            tr2 = "fist"
        End If
        If l2a = "mind" Then
            tr2 = "heart"
        End If

        ' Profile levels are read from the faction's row keyed by the attribute name. The point
        ' scale below uses levels 1 to 6; a missing entry gives Val of an empty string, 0, which
        ' scores nothing.
        prof_l1a = Val(game.Data.StringListObj(pLaw3).GetData2(0, facId, 1, l1a, 2))
        prof_l2a = Val(game.Data.StringListObj(pLaw3).GetData2(0, facId, 1, l2a, 2))
        prof_tr1 = Val(game.Data.StringListObj(pLaw3).GetData2(0, facId, 1, tr1, 2))
        prof_tr2 = Val(game.Data.StringListObj(pLaw3).GetData2(0, facId, 1, tr2, 2))

        ' A rival level is folded so that only liking the rival counts: 4 becomes 3, 5 becomes 2,
        ' 6 becomes 1, and anything else, including 1 to 3, becomes 0. After the point mapping, a
        ' faction rating the rival at 6 loses 3 points, while disliking the rival gains nothing.
        If prof_tr1 = 4 Then
            prof_tr1 = 3
        ElseIf prof_tr1 = 5 Then
            prof_tr1 = 2
        ElseIf prof_tr1 = 6 Then
            prof_tr1 = 1
        Else
            prof_tr1 = 0
        End If

        If prof_tr2 = 4 Then
            prof_tr2 = 3
        ElseIf prof_tr2 = 5 Then
            prof_tr2 = 2
        ElseIf prof_tr2 = 6 Then
            prof_tr2 = 1
        Else
            prof_tr2 = 0
        End If

        pts_total = 0
        pts_l1a = 0
        pts_l2a = 0
        pts_tr1 = 0
        pts_tr2 = 0

        ' Levels 1, 2, 3 map to -3, -2, -1 and levels 4, 5, 6 map to +1, +2, +3. Any other value
        ' leaves 0 points.
        If prof_l1a = 1 Then
            pts_l1a = pts_l1a - 3
        End If
        If prof_l1a = 2 Then
            pts_l1a = pts_l1a - 2
        End If
        If prof_l1a = 3 Then
            pts_l1a = pts_l1a - 1
        End If
        If prof_l1a = 4 Then
            pts_l1a = pts_l1a + 1
        End If
        If prof_l1a = 5 Then
            pts_l1a = pts_l1a + 2
        End If
        If prof_l1a = 6 Then
            pts_l1a = pts_l1a + 3
        End If

        If prof_l2a = 1 Then
            pts_l2a = pts_l2a - 3
        End If
        If prof_l2a = 2 Then
            pts_l2a = pts_l2a - 2
        End If
        If prof_l2a = 3 Then
            pts_l2a = pts_l2a - 1
        End If
        If prof_l2a = 4 Then
            pts_l2a = pts_l2a + 1
        End If
        If prof_l2a = 5 Then
            pts_l2a = pts_l2a + 2
        End If
        If prof_l2a = 6 Then
            pts_l2a = pts_l2a + 3
        End If

        ' Folded rival levels can only be 0 to 3, so rival points are never positive.
        If prof_tr1 = 1 Then
            pts_tr1 = pts_tr1 - 3
        End If
        If prof_tr1 = 2 Then
            pts_tr1 = pts_tr1 - 2
        End If
        If prof_tr1 = 3 Then
            pts_tr1 = pts_tr1 - 1
        End If
        If prof_tr2 = 1 Then
            pts_tr2 = pts_tr2 - 3
        End If
        If prof_tr2 = 2 Then
            pts_tr2 = pts_tr2 - 2
        End If
        If prof_tr2 = 3 Then
            pts_tr2 = pts_tr2 - 1
        End If

        ' Two attributes at -3 to +3 and two rivals at -3 to 0 keep pts_total between -12 and +6.
        pts_total = pts_l1a + pts_l2a + pts_tr1 + pts_tr2

        s_text = s_text & "SCORE 1 : PROFILES" & vbNewLine

        ' Each point is worth a third of 100. For example, 4 gives 133.33, stored as 133, and -2
        ' gives -66.67, stored as -67. Leader terms are added before the result is capped to
        ' -100..100.
        s_Score1 = (100 * pts_total) / 3

        If pts_l1a > 0 Then
            pts = (100 * pts_l1a) / 3
            s_text = s_text & l1a & " causes Faction to have +" & pts.ToString & "." & vbNewLine
        End If
        If pts_l1a < 0 Then
            pts = (100 * pts_l1a) / 3
            s_text = s_text & l1a & " causes Faction to have " & pts.ToString & "." & vbNewLine
        End If
        If pts_l2a > 0 Then
            pts = (100 * pts_l2a) / 3
            s_text = s_text & l2a & " causes Faction to have +" & pts.ToString & "." & vbNewLine
        End If
        If pts_l2a < 0 Then
            pts = (100 * pts_l2a) / 3
            s_text = s_text & l2a & " causes Faction to have " & pts.ToString & "." & vbNewLine
        End If
        If pts_tr1 > 0 Then
            pts = (100 * pts_tr1) / 3
            s_text = s_text & tr1 & " causes Faction to have +" & pts.ToString & "." & vbNewLine
        End If
        If pts_tr1 < 0 Then
            pts = (100 * pts_tr1) / 3
            s_text = s_text & tr1 & " causes Faction to have " & pts.ToString & "." & vbNewLine
        End If
        If pts_tr2 > 0 Then
            pts = (100 * pts_tr2) / 3
            s_text = s_text & tr2 & " causes Faction to have +" & pts.ToString & "." & vbNewLine
        End If
        If pts_tr2 < 0 Then
            pts = (100 * pts_tr2) / 3
            s_text = s_text & tr2 & " causes Faction to have " & pts.ToString & "." & vbNewLine
        End If


        '----------------------------------------------------------------------------------------------------------
        '----------------------------------------------------------------------------------------------------------


        '----------------------------------------------------------------------------------------------------------
        ' LEADERS
        '----------------------------------------------------------------------------------------------------------
        leaderDisagree = 0
        leaderApprove = 0
        profMatch = 0
        leaderCount = 0


        ' Scans every row of the leader list. Column 13 holds the faction, 6 the slot, 5 the
        ' regime and 0 the leader id.
        For row = 0 To game.Data.StringListObj(stringlistY).Length
            rowFaction = Val(game.Data.StringListObj(stringlistY).Data(row, 13))
            If rowFaction = facId Then
                leaderSlot = Val(game.Data.StringListObj(stringlistY).Data(row, 6))
                leaderRegime = Val(game.Data.StringListObj(stringlistY).Data(row, 5))
                leaderId = Val(game.Data.StringListObj(stringlistY).Data(row, 0))
                ' Only leaders in slots 1 to 10 who belong to the acting regime are counted, and
                ' leaderCount becomes the divisor for every leader term below.
                If leaderSlot >= 1 And leaderSlot <= 10 Then
                    If leaderRegime = actId Then
                        leaderCount = leaderCount + 1
                        ' lobbyRule comes from the faction's row, column 17, so it is the same for
                        ' every leader in this loop.
                        lobbyRule = Val(game.Data.StringListObj(helper_4).GetData(0, facId, 17))
                        ' The trait number is matched in column 1, and column 1 is also what is
                        ' returned. A positive value therefore means the leader has a row with
                        ' that trait number.
                        trait_100902 = Val(game.Data.StringListObj(stringlistX).GetData2(0, leaderId, 1, 100902, 1))
                        trait_100901 = Val(game.Data.StringListObj(stringlistX).GetData2(0, leaderId, 1, 100901, 1))
                        trait_100959 = Val(game.Data.StringListObj(stringlistX).GetData2(0, leaderId, 1, 100959, 1))
                        ' Only the first attribute decides trait reactions. For democracy or
                        ' government, a lobbying faction or trait 100902 or 100959 sets
                        ' disagreement. Only when none of those apply does trait 100901 set
                        ' approval.
                        If l1a = "democracy" Or l1a = "government" Then
                            If lobbyRule > 0 Or trait_100902 > 0 Or trait_100959 > 0 Then
                                leaderDisagree = 1
                            ElseIf trait_100901 > 0 Then
                                leaderApprove = 1
                            End If
                        End If
                        ' For fist or enforcement, a lobbying faction approves; traits play no
                        ' part.
                        If l1a = "fist" Or l1a = "enforcement" Then
                            If lobbyRule > 0 Then
                                leaderApprove = 1
                            End If
                        End If

                        ' For commerce or heart, trait 100901 sets disagreement instead of
                        ' approval.
                        If l1a = "commerce" Or l1a = "heart" Then
                            If trait_100901 > 0 Then
                                leaderDisagree = 1
                            End If
                        End If


                        ' Law 901 gets the same disagreement test as democracy and government
                        ' whatever its attributes, so both tests may set the same flag.
                        If lawId = 901 Then
                            If lobbyRule > 0 Or trait_100902 > 0 Or trait_100959 > 0 Then
                                leaderDisagree = 1
                            End If
                        End If

                        ' Each counted leader is scored against the same four attribute names as
                        ' the faction, using the leader's own profile list, the same rival fold
                        ' and the same point scale.
                        ldr_l1a = Val(game.Data.StringListObj(stringlistZ).GetData2(0, leaderId, 1, l1a, 2))
                        ldr_l2a = Val(game.Data.StringListObj(stringlistZ).GetData2(0, leaderId, 1, l2a, 2))
                        ldr_tr1 = Val(game.Data.StringListObj(stringlistZ).GetData2(0, leaderId, 1, tr1, 2))
                        ldr_tr2 = Val(game.Data.StringListObj(stringlistZ).GetData2(0, leaderId, 1, tr2, 2))

                        If ldr_tr1 = 4 Then
                            ldr_tr1 = 3
                        ElseIf ldr_tr1 = 5 Then
                            ldr_tr1 = 2
                        ElseIf ldr_tr1 = 6 Then
                            ldr_tr1 = 1
                        Else
                            ldr_tr1 = 0
                        End If

                        If ldr_tr2 = 4 Then
                            ldr_tr2 = 3
                        ElseIf ldr_tr2 = 5 Then
                            ldr_tr2 = 2
                        ElseIf ldr_tr2 = 6 Then
                            ldr_tr2 = 1
                        Else
                            ldr_tr2 = 0
                        End If


                        ldrPts_l1a = 0
                        ldrPts_l2a = 0
                        ldrPts_tr1 = 0
                        ldrPts_tr2 = 0

                        If ldr_l1a = 1 Then
                            ldrPts_l1a = ldrPts_l1a - 3
                        End If
                        If ldr_l1a = 2 Then
                            ldrPts_l1a = ldrPts_l1a - 2
                        End If
                        If ldr_l1a = 3 Then
                            ldrPts_l1a = ldrPts_l1a - 1
                        End If
                        If ldr_l1a = 4 Then
                            ldrPts_l1a = ldrPts_l1a + 1
                        End If
                        If ldr_l1a = 5 Then
                            ldrPts_l1a = ldrPts_l1a + 2
                        End If
                        If ldr_l1a = 6 Then
                            ldrPts_l1a = ldrPts_l1a + 3
                        End If
                        If ldr_l2a = 1 Then
                            ldrPts_l2a = ldrPts_l2a - 3
                        End If
                        If ldr_l2a = 2 Then
                            ldrPts_l2a = ldrPts_l2a - 2
                        End If
                        If ldr_l2a = 3 Then
                            ldrPts_l2a = ldrPts_l2a - 1
                        End If
                        If ldr_l2a = 4 Then
                            ldrPts_l2a = ldrPts_l2a + 1
                        End If
                        If ldr_l2a = 5 Then
                            ldrPts_l2a = ldrPts_l2a + 2
                        End If
                        If ldr_l2a = 6 Then
                            ldrPts_l2a = ldrPts_l2a + 3
                        End If
                        If ldr_tr1 = 1 Then
                            ldrPts_tr1 = ldrPts_tr1 - 3
                        End If
                        If ldr_tr1 = 2 Then
                            ldrPts_tr1 = ldrPts_tr1 - 2
                        End If
                        If ldr_tr1 = 3 Then
                            ldrPts_tr1 = ldrPts_tr1 - 1
                        End If
                        If ldr_tr2 = 1 Then
                            ldrPts_tr2 = ldrPts_tr2 - 3
                        End If
                        If ldr_tr2 = 2 Then
                            ldrPts_tr2 = ldrPts_tr2 - 2
                        End If
                        If ldr_tr2 = 3 Then
                            ldrPts_tr2 = ldrPts_tr2 - 1
                        End If


                        ' profMatch sums the four point values of every counted leader, so it
                        ' grows with the number of leaders and is averaged per leader below.
                        profMatch = profMatch + ldrPts_l1a + ldrPts_l2a + ldrPts_tr1 + ldrPts_tr2
                    End If
                End If

            End If
        Next

        ' The flags are only set inside the counted branch, so leaderCount is at least 1 whenever
        ' they are positive. Because a flag is at most 1, the penalty is 100 / leaderCount however
        ' many leaders disagree: with three leaders it is 33.33, stored as 33.
        If leaderDisagree > 0 Then
            pts = 100 * (leaderDisagree / leaderCount)
            s_Score1 = s_Score1 - pts

            s_text = s_text & "-" & pts.ToString & " due to strong Leader disagreement." & vbNewLine
        End If

        ' Approval uses the same share, and it can apply together with disagreement when different
        ' leaders trigger each.
        If leaderApprove > 0 Then
            pts = 100 * (leaderApprove / leaderCount)
            s_Score1 = s_Score1 + pts
            s_text = s_text & "+" & pts.ToString & " due to strong Leader approval." & vbNewLine
        End If


        ' The per-leader average is scaled so that 6 points per leader equals 100. Two leaders
        ' with profMatch 4 give 400 / 2 / 6 = 33.33, stored as 33.
        If profMatch <> 0 Then
            pts = ((100 * profMatch) / leaderCount) / 6

            If pts <> 0 Then
                ' Positive results above 1 are halved: 33 becomes 16, because 16.5 rounds to even.
                ' Negative results count in full, and a result of exactly 1 adds nothing.
                If pts > 1 Then
                    pts = pts / 2
                    s_Score1 = s_Score1 + pts
                    s_text = s_text & pts.ToString & " due to compatible Leader Profiles." & vbNewLine
                ElseIf pts < 0 Then
                    s_Score1 = s_Score1 + pts
                    s_text = s_text & pts.ToString & " due to non compatiable Leader Profiles." & vbNewLine
                End If
            End If
        End If

        ' The cap applies to the sum after all leader terms, so the item lines above can add to
        ' more than the reported Score 1.
        If s_Score1 > 100 Then
            s_Score1 = 100
            s_text = s_text & " capped off at 100." & vbNewLine
        End If
        If s_Score1 < -100 Then
            s_Score1 = -100
            s_text = s_text & " capped off at -100." & vbNewLine
        End If


        s_text = s_text & "Score 1 = " & s_Score1.ToString & vbNewLine

        '----------------------------------------------------------------------------------------------------------
        '----------------------------------------------------------------------------------------------------------

        '----------------------------------------------------------------------------------------------------------
        ' SCORE 2 = VOTERBLOCKS
        '----------------------------------------------------------------------------------------------------------
        s_Score2 = 0
        ' Score 2 is never capped; it is the plain sum of the block effects.
        s_text = s_text & vbNewLine & "SCORE 2 : VOTER BLOCKS" & vbNewLine

        Dim popBlocks_faction As SimpleList
        Dim popBlocks_law As SimpleList

        ' Block weights for the acting regime. The text treats them as tenths of a percent,
        ' dividing by 10 for a percentage and by 1000 for a fraction.
        popBlocks_faction = Helper_VoterblockSize(actId, -1, -1, True, -1, False)
        'popBlocks_law: Data1 holds the original weight if we modded it
        popBlocks_law = New SimpleList

        '---------
        blockCount = 8
        ' For blocks 1 to 8, the faction's relational change toward each block is read from
        ' CPRelChg, column 2 of the row keyed by faction and block number. Blocks without a row
        ' get 0. The list starts empty, so entries are added in block order.
        For blockNr = 1 To blockCount
            If game.Data.StringListObj(CPRelChg).FindRow2(0, facId, 1, blockNr) > -1 Then
                attitude = Val(game.Data.StringListObj(CPRelChg).GetData2(0, facId, 1, blockNr, 2))
                popBlocks_law.Add(blockNr, attitude, 0, 0, 0, 0, 0, True, False)
            Else
                popBlocks_law.Add(blockNr, 0, 0, 0, 0, 0, 0, True, False)
            End If

        Next
        '---------

        For blockNr = 0 To popBlocks_law.Counter
            ' The block weight is shifted by the relational change as a percentage. Weight 300
            ' with change +20 becomes 300 + 60 = 360; with change -50 it becomes 300 - 150 = 150.
            s_calc = popBlocks_faction.FindWeight(popBlocks_law.Id(blockNr), -1, -1, -1, -1, -1)
            If popBlocks_law.Weight(blockNr) > 0 Then
                s_calc = s_calc + CInt((s_calc * popBlocks_law.Weight(blockNr)) / 100)
            ElseIf popBlocks_law.Weight(blockNr) < 0 Then
                s_calc = s_calc - CInt((s_calc * Math.Abs(popBlocks_law.Weight(blockNr))) / 100)
            End If


            ' Converted to whole percent, so 360 becomes 36.
            s_calc = s_calc / 10

            ' Floored at zero so that a change below -100 cannot produce a negative block size.
            If s_calc < 0 Then
                s_calc = 0
            End If

            ' Weight now holds the adjusted percentage, which the next loop reads through
            ' FindWeight.
            popBlocks_law.Data1(blockNr) = popBlocks_law.Weight(blockNr)
            popBlocks_law.Weight(blockNr) = s_calc
        Next

        For blockNr = 1 To blockCount
            ' The law's attitude toward block blockNr sits in columns 13 to 20 of its row.
            attitude = Val(game.Data.StringListObj(CPScoreNow).GetData(0, lawId, 12 + blockNr))
            ' s_popBlock_base keeps the size before populism, so the perceived attitude and the
            ' text can compare against it after s_pop changes.
            s_pop = popBlocks_law.FindWeight(blockNr, -1, -1, -1, -1, -1)
            s_popBlock_base = s_pop

            ' Below 50, the size is multiplied by (PlogMod/50)² and halved: with PlogMod 25 and
            ' size 36, 0.25 × 36 × 0.5 = 4.5, stored as 4. Exactly 50 leaves the size unchanged.
            If PlogMod < 50 Then
                s_pop = (PlogMod / 50) * (PlogMod / 50) * s_pop * 0.5
            ElseIf PlogMod > 50 Then

                ' Above 50, the scaling depends on the position FindNr returns for this block in
                ' the faction list. Positions 0 and 1 get (PlogMod/50)², position 2 gets
                ' PlogMod/50, and any other result gets half of PlogMod/50. With PlogMod 75 and
                ' size 36, that gives 81, 54 or 27.
                If popBlocks_faction.FindNr(blockNr, -1, -1, -1, -1, -1) = 0 Then

                    s_pop = (PlogMod / 50) * s_pop * (PlogMod / 50)

                ElseIf popBlocks_faction.FindNr(blockNr, -1, -1, -1, -1, -1) = 1 Then

                    s_pop = (PlogMod / 50) * s_pop * (PlogMod / 50)

                ElseIf popBlocks_faction.FindNr(blockNr, -1, -1, -1, -1, -1) = 2 Then

                    s_pop = (PlogMod / 50) * s_pop

                Else

                    s_pop = (PlogMod / 50) * s_pop * 0.5

                End If

            End If

            ' Example at PlogMod 50, attitude 40, size 36: s_secre = 40 × 36 / 100 = 14.4, stored
            ' as 14. Perceived = 40 × 36 / 36 = 40. Then 14 × 50 / 100 = 7 is added to Score 2.
            s_secre = (attitude * s_pop) / 100
            ' The perceived attitude scales the attitude by how much populism changed the block's
            ' size. It is set to 0 when the block had no size, so no division by zero occurs.
            If s_popBlock_base <> 0 Then s_popBlock_perceived = (attitude * s_pop) / s_popBlock_base Else s_popBlock_perceived = 0
            ' Blocks with zero attitude add nothing and produce no text.
            If attitude <> 0 Then
                s_secre = (s_secre * PlogMod) / 100
                s_text = s_text & blockNames(blockNr) & " Voter Block makes up " & Math.Round(popBlocks_faction.FindWeight(blockNr, -1, -1, -1, -1, -1) / 10, 1).ToString & "% of all the voters." & vbNewLine
                If attitude > 0 Then
                    s_text = s_text & blockNames(blockNr) & " base attitude effect towards this Law/Proposal is: " & "+" & attitude.ToString & "." & vbNewLine
                Else
                    s_text = s_text & blockNames(blockNr) & " base attitude effect towards this Law/Proposal is: " & attitude.ToString & "." & vbNewLine
                End If
                ' The "modified" figure uses the size before populism, so it can differ from the
                ' perceived figure on the next line.
                If CInt((attitude * s_popBlock_base) / 100) > 0 Then
                    s_text = s_text & blockNames(blockNr) & " modified attitude effect towards this Law/Proposal is: " & "+" & CInt((attitude * s_popBlock_base) / 100).ToString & "." & vbNewLine
                Else
                    s_text = s_text & blockNames(blockNr) & " modified attitude effect towards this Law/Proposal is: " & CInt((attitude * s_popBlock_base) / 100).ToString & "." & vbNewLine
                End If
                If s_popBlock_perceived > 0 Then
                    s_text = s_text & "Faction's perception has modified this attitude effect to: " & "+" & s_popBlock_perceived.ToString & "." & vbNewLine
                Else
                    s_text = s_text & "Faction's perception has modified this attitude effect to: " & s_popBlock_perceived.ToString & "." & vbNewLine
                End If

                ' This line is for display only; the amount added to Score 2 is s_secre as
                ' computed above.
                s_text = s_text & "Voters% (" & Math.Round(popBlocks_faction.FindWeight(blockNr, -1, -1, -1, -1, -1) / 1000, 2).ToString & ") * " & "Attitude Effect (" & s_popBlock_perceived.ToString & ") * " & "Populism (" & Math.Round(PlogMod / 100, 2).ToString & ") = " & s_secre.ToString & vbNewLine
                If s_secre > 0 Then
                    s_text = s_text & "Thus... " & blockNames(blockNr) & " push Faction with +" & s_secre.ToString & " in favor. " & vbNewLine
                ElseIf s_secre < 0 Then
                    s_text = s_text & "Thus... " & blockNames(blockNr) & " pulls Faction with " & s_secre.ToString & " against. " & vbNewLine
                Else
                    s_text = s_text & "Thus... " & blockNames(blockNr) & " has no effect on Faction. " & vbNewLine
                End If
                s_text = s_text & vbNewLine

                s_Score2 = s_Score2 + s_secre
            End If
        Next

        s_text = s_text & "Score 2 = " & s_Score2.ToString & vbNewLine

        '----------------------------------------------------------------------------------------------------------
        '----------------------------------------------------------------------------------------------------------

        '----------------------------------------------------------------------------------------------------------
        ' SCORE 3 / VIRTUS-MATCH
        '----------------------------------------------------------------------------------------------------------
        s_Score3_virtus = 0
        s_text = s_text & vbNewLine & "SCORE 3 : VIRTUS MATCH" & vbNewLine

        s_score3_modded = 0
        ' virtusCurrent starts from the base read at the top and may be lowered by the computer
        ' check before it is compared with the law's limit.
        virtusCurrent = virtusBase
        '----
        If charId > 0 Then
            ' compuLevel comes from the regime's row keyed by "compuLevel". It scales both the
            ' virtus reduction and the syndic sway.
            compuLevel = Val(game.Data.StringListObj(helper_2).GetData2(0, actId, 1, "compuLevel", 2))

            Dim CRcheck_policy As SimpleList
            Dim CRcheck_policy_block As Boolean
            Dim CRcheck_policy_cont As Boolean
            Dim CRcheck_policy_CID As SimpleStringList
            Dim CRCheck_Pol1 As String
            Dim CRCheck_Pol2 As String

            ' Re-read without lowercasing, unlike l1a and l2a.
            CRCheck_Pol1 = game.Data.StringListObj(CPScoreNow).GetData(0, lawId, 7)
            CRCheck_Pol2 = game.Data.StringListObj(CPScoreNow).GetData(0, lawId, 8)

            CRcheck_policy_block = False
            CRcheck_policy_cont = False
            CRcheck_policy_CID = New SimpleStringList
            CRcheck_policy = New SimpleList

            ' A one-character list (weight 100) and the law's attributes (each at 6) describe the
            ' decision passed to Helper_GetRawRelationalChangeOfDecision. Only the first returned
            ' weight is used.
            CRcheck_policy.Add(charId, 100, 0, 0, 0, 0, 0, True, False)
            CRcheck_policy_CID.Add(CRCheck_Pol1, 6, 0, 0, 0, 0, 0, True, False)
            ' The second attribute is added only when it is longer than one character, so an empty
            ' column adds nothing.
            If CRCheck_Pol2.Length > 1 Then
                CRcheck_policy_CID.Add(CRCheck_Pol2, 6, 0, 0, 0, 0, 0, True, False)
            End If
            Dim FutureRelationalChange As SimpleList
            FutureRelationalChange = game.EventRelatedObj.Helper_GetRawRelationalChangeOfDecision(CRcheck_policy, CRcheck_policy_CID, "")

            ' Counter above -1 means the result has at least one entry. A first weight of zero
            ' sets neither flag.
            If FutureRelationalChange.Counter > -1 Then
                If FutureRelationalChange.Weight(0) < 0 Then
                    CRcheck_policy_block = True
                ElseIf FutureRelationalChange.Weight(0) > 0 Then
                    CRcheck_policy_cont = True
                End If
            End If


            ' A favourable reaction lowers virtus by 15 per computer level, floored at zero:
            ' virtus 73 at level 2 becomes 43.
            If CRcheck_policy_cont = True Then
                If compuLevel > 0 Then
                    virtusCurrent = virtusCurrent - (15 * compuLevel)
                    If 0 > virtusCurrent Then
                        virtusCurrent = 0
                    End If
                End If
            End If

            ' For syndic factions, the first weight times compuLevel becomes a separate modifier
            ' that is added after the three scores are averaged; weight -3 at level 2 gives -6.
            ' Both branches use the same formula, and with neither flag set the modifier stays 0.
            If InStr(factionrule, "syndic") > 0 Then

                If CRcheck_policy_cont = True Then
                    s_score3_modded = FutureRelationalChange.Weight(0) * compuLevel
                ElseIf CRcheck_policy_block = True Then
                    s_score3_modded = FutureRelationalChange.Weight(0) * compuLevel
                End If
            End If

        End If

        '-----
        virtusMax = Val(game.Data.StringListObj(CPScoreNow).GetData(0, lawId, 6))

        ' Column 6 of the law's row is its virtus limit. A limit of 0 or less leaves Score 3 at 0.
        If virtusMax > 0 Then

            ' At or above the limit, the score starts at -50 and drops 2 per point of excess.
            ' Virtus 73 against limit 60 gives -26 - 50 = -76, and exactly at the limit gives -50,
            ' so the text line always appears in this branch.
            If virtusCurrent >= virtusMax Then
                s_Score3_virtus = (0 - (virtusCurrent - virtusMax)) * 2
                s_Score3_virtus = s_Score3_virtus - 50

                If s_Score3_virtus < 0 Then
                    s_text = s_text & "Current Virtus being too high for this Law gives Faction " & s_Score3_virtus.ToString & "." & vbNewLine
                End If

            Else
                ' Below the limit, each point of headroom is worth 2: limit 60 and virtus 43 give
                ' +34. Score 3 is never capped.
                s_Score3_virtus = (virtusMax - virtusCurrent) * 2
                If s_Score3_virtus > 0 Then
                    s_text = s_text & "Current low Virtus is liked by this Law and gives Faction +" & s_Score3_virtus.ToString & "." & vbNewLine
                End If
            End If

        End If

        s_text = s_text & "Score 3 = " & s_Score3_virtus.ToString & vbNewLine


        '----------------------------------------------------------------------------------------------------------
        ' SCORE 4 / MILITANCY
        '----------------------------------------------------------------------------------------------------------

        If lawId >= 401 And lawId <= 499 Then
            ' stringlistX and stringlistY are reused for the hex lists. This relies on the leader
            ' loop that read the earlier lists having already run.
            stringlistX = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(goDataFile, 123, 0, 0))
            stringlistY = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(goDataFile, 160, 0, 0))

            popSum = 0
            militancySum = 0

            ' Only hexes whose column 8 equals the acting regime are included, and of those only
            ' the ones with occupationMode below 1.
            For row = 0 To game.Data.StringListObj(stringlistX).Length
                If CInt(Val(game.Data.StringListObj(stringlistX).Data(row, 8))) = actId Then
                    hexId = Val(game.Data.StringListObj(stringlistX).Data(row, 0))
                    occupation = Math.Max(0, CInt(game.Data.StringListObj(stringlistY).GetData2(0, hexId, 1, "occupationMode", 2)))
                    If occupation < 1 Then
                        hexPop = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(stringlistY).GetData2(0, hexId, 1, "pop", 2))))
                        hexWorker = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(stringlistY).GetData2(0, hexId, 1, "worker", 2))))
                        hexMilitancy = Math.Max(0, CInt(Val(DrawMod.TGame.Data.StringListObj(stringlistY).GetData2(0, hexId, 1, "militancy", 2))))
                        ' Militancy is weighted by each hex's population plus workers, so large
                        ' hexes dominate the average.
                        people = hexPop + hexWorker
                        popSum = popSum + people
                        militancySum = militancySum + (people * hexMilitancy)
                    End If
                End If
            Next

            If popSum > 0 Then
                ' Average militancy, rounded on assignment: militancySum 5400 over popSum 90 gives
                ' 60.
                militancySum = militancySum / popSum
                ' From 100 upward there is no reduction. With no counted people, popSum is 0 and
                ' this whole block is skipped.
                If militancySum < 100 Then
                    militancyFactor = militancySum / 100
                    ' Every summed term was floored at zero, so once the average is below 100 the
                    ' factor falls within this range.
                    If militancyFactor >= 0 And militancyFactor <= 1 Then
                        ' Each score is scaled by the factor and then lowered by a further 20 × (1
                        ' - factor). At average 60, a Score 1 of 100 becomes 60 - 8 = 52.
                        s_Score1 = s_Score1 * militancyFactor
                        s_Score2 = s_Score2 * militancyFactor
                        s_Score3_virtus = s_Score3_virtus * militancyFactor

                        s_Score1 = s_Score1 - CInt(20 * (1 - militancyFactor))
                        s_Score2 = s_Score2 - CInt(20 * (1 - militancyFactor))
                        s_Score3_virtus = s_Score3_virtus - CInt(20 * (1 - militancyFactor))
                        s_text = s_text & vbNewLine & "The above 3 scores are reduced with -" & (100 - militancySum).ToString & "% and on top of that -" & CInt(20 * (1 - militancyFactor)).ToString & " points due to low Militancy." & vbNewLine
                    End If
                End If
            End If
        End If


        '----------------------------------------------------------------------------------------------------------
        '----------------------------------------------------------------------------------------------------------

        '----------------------------------------------------------------------------------------------------------
        ' FINAL GAME LOOP - CREATE FINAL POINTS
        '----------------------------------------------------------------------------------------------------------
        s_text = s_text & vbNewLine & "FINAL SCORE" & vbNewLine

        ' The intent is the rounded average of the three scores: 52, 7 and -76 give -17 / 3 =
        ' -5.67, stored as -6.
        s_Score4_calc = (s_Score1 + s_Score2 + s_Score3_virtus) / 3

        If s_Score4_calc > 0 Then
            s_text = s_text & "The above scores divided by 3 results in the final: +" & s_Score4_calc.ToString & " Intent." & vbNewLine
        End If
        If s_Score4_calc <= 0 Then
            s_text = s_text & "The above scores divided by 3 results in the final: " & s_Score4_calc.ToString & " Intent." & vbNewLine
        End If

        ' The syndic modifier is added after averaging, so it is not divided by 3.
        If s_score3_modded <> 0 Then

            If s_score3_modded > 0 Then
                s_text = s_text & "Faction is swayed by the Syndic Computer modifying intent with +" & s_score3_modded.ToString & "." & vbNewLine
            End If
            If s_score3_modded < 0 Then
                s_text = s_text & "Faction is swayed by the Syndic Computer modifying intent with " & s_score3_modded.ToString & "." & vbNewLine
            End If

            s_Score4_calc = s_Score4_calc + s_score3_modded
            s_text = s_text & "Final score = " & s_Score4_calc.ToString & vbNewLine

        End If

        ' moddy carries the number and texty the full explanation built up across all sections.
        txtbox.moddy = s_Score4_calc
        txtbox.texty = s_text

        Helper_FactionLawSupportScore = txtbox


    End Function

    ''' <summary>
    ''' Returns 1 when the card, after following its redirect, has a row in the card list resolved
    ''' from id 277, and returns 0 otherwise. regNr does not affect the result.
    ''' </summary>
    Public Function CheckRepublicaCard_GeneralIF(ByVal regNr As Integer, ByVal card As Integer) As Integer
        Dim inputstring As String = "SE_Data"

        Dim s_stringlist_cardrandom As Integer = 0

        Dim s_stringlist_cardcost As Integer
        Dim s_stringlist_cardpreset As Integer

        Dim s_stringlist_cardcost2 As Integer
        Dim s_stringlist_cardcost_row As Integer

        ' Of the three resolved lists, only the one from id 277 is read below.
        s_stringlist_cardrandom = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(inputstring, 277, 0, 0))
        s_stringlist_cardcost = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(inputstring, 345, 0, 0))
        s_stringlist_cardpreset = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(inputstring, 278, 0, 0))

        Dim price As Integer
        Dim seed As Random = New Random(CInt(game.Data.GameID / 1000) * card)


        ' Column 0 holds the card number. If the card has a row and its column 30 is positive,
        ' that value replaces card. A missing row leaves s_stringlist_cardcost_row at its initial
        ' 0, so no redirect happens.
        s_stringlist_cardcost2 = game.Data.StringListObj(s_stringlist_cardrandom).FindRow(0, card)
        If s_stringlist_cardcost2 > -1 Then s_stringlist_cardcost_row = Val(game.Data.StringListObj(s_stringlist_cardrandom).Data(s_stringlist_cardcost2, 30))
        If s_stringlist_cardcost_row > 0 Then
            card = s_stringlist_cardcost_row
        End If

        ' The row is looked up again with the possibly redirected number, so a redirect to a
        ' number without its own row makes the check return 0.
        s_stringlist_cardcost2 = game.Data.StringListObj(s_stringlist_cardrandom).FindRow(0, card)


        If s_stringlist_cardcost2 = -1 Then
            Return 0
        End If

        price = Val(game.Data.StringListObj(s_stringlist_cardrandom).Data(s_stringlist_cardcost2, 0))


        Return 1

    End Function

    ''' <summary>
    ''' Returns 1 for every regNr and card.
    ''' </summary>
    Public Function CheckRepublicaCard_GeneralWEIGHT(ByVal regNr As Integer, ByVal card As Integer) As Integer

        Dim m_value As Integer = 0

        Return 1

    End Function

End Class
