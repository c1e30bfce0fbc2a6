' Runs bookkeeping for the regime whose turn it is and supplies political helper values. The class
' works almost entirely through named string-list tables, located by a library name and a numeric
' id through CheckStringlistID and GetStringListByID, and through the GameClass reference kept by
' the constructor. At turn close it rewrites scheme values, clears dynasty links, deletes unit and
' action-card rows, resets squad modifiers and syncs two law-revision columns. It also scores a
' character against fixed preference weights and a target regime's dominant values, turning the
' diplomatic score into an extra political-point cost. Two seeded generators build repeatable
' advice sentences, and a late-start-turn hook chains cost, wealth and display updates.
Partial Public Class RepublicaClass
    ''' <summary>
    ''' These are public Integer fields, not Const declarations, so any code holding this object can
    ''' change them at run time.
    ''' </summary>
    Public CONST_SSF_REVENUE As Integer = 100
    Public CONST_SSF_SSP As Integer = 10
    Public CONST_SSF_BUYCOST As Integer = 500
    Public CONST_SSF_UPKEEPCOST As Integer = 10

    Private game As GameClass
    ''' <summary>
    ''' The game reference stored here is the only state every method reads, so the constructor must
    ''' run before any of them. Some lookups go through DrawMod.TGame instead of this field.
    ''' </summary>
    Public Sub New(ByRef tgame As GameClass)
        Me.game = tgame
    End Sub
    Private cacheInternalVotes As SimpleStringList
    Private cacheInternalVoteRound As Integer = 0
    Private cacheInternalVoteGameId As Integer = 0
    Private cacheInternalVoteTurn As Integer = 0
    Private cacheInternalFactionRanking As SimpleList
    ''' <summary>
    ''' Processes only the regime at game.Data.Turn, and its steps run in a fixed order. The scheme
    ''' level update comes first, then dynasty links, unit rows, action-card rows, squad modifier
    ''' resets and finally the law-revision columns. Every removal loop works on shared string-list
    ''' tables, so rows deleted here are gone for any later code in the same turn.
    ''' </summary>
    Public Sub Republica_CloseTurnEvents()
        Dim i As Integer
        Dim rId As Integer
        Dim r0 As Integer
        Dim storyId As Integer
        Dim decId As Integer
        Dim lawId As Integer
        Dim flag As Integer

        Dim myStringlist As String = "SE_Data"
        ' The scheme table is resolved through DrawMod.TGame, while the relations table uses this
        ' object's game field. Both return an index into game.Data.StringListObj.
        Dim schemeSL As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(myStringlist, 210, 0, 0))
        Dim regRelSL As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(myStringlist, 123, 0, 0))
        Dim dynastySL As Integer
        Dim charSL As Integer
        Dim unitSL As Integer
        Dim unitActionSL As Integer
        Dim myStringlist2 As String = "SE_Politics"
        Dim unitActionPolSL As Integer
        Dim lawEffectSL As Integer
        Dim politicalActcardSL As Integer
        Dim commDipSL As Integer

        Dim cardSide As Integer
        Dim impact As Integer
        Dim impact1 As Integer
        Dim impact2 As Integer
        Dim learn As Integer
        Dim newLevel As Integer
        Dim regId As Integer

        dynastySL = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(myStringlist, 160, 0, 0))
        charSL = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(myStringlist, 200, 0, 0))
        ' regId is the regime's own id field, not its array index Turn. Rows keyed by regime id
        ' are matched against it.
        regId = game.Data.RegimeObj(game.Data.Turn).id
        unitActionSL = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        unitSL = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))
        politicalActcardSL = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 593, 0, 0))
        commDipSL = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(myStringlist, 148, 0, 0))

        'setting the CompuLevel when created, so it cannot be manipulated by influencing the creator
        impact1 = Val(game.Data.StringListObj(schemeSL).GetData2(0, regId, 1, "compuMaintenance", 2))
        ' A positive pending maintenance value is copied into compuLevel and then zeroed, so it is
        ' applied only once. With a value of 3, the level becomes 3, maintenance becomes 0, and
        ' next turn this block does nothing.
        If impact1 > 0 Then
            game.Data.StringListObj(schemeSL).SetData2(0, regId, 1, "compuLevel", 2, impact1, False)
            game.Data.StringListObj(schemeSL).SetData2(0, regId, 1, "compuMaintenance", 2, 0, False)
        End If


        'removing dead dynasties from living regimes

        For i = 0 To game.Data.StringListObj(regRelSL).Length
            ' The loop runs 0 To Length inclusive, so Length acts as the last row index. Column 0
            ' holds the regime id and column 8 holds a value the dynasty character must match. If
            ' regime 5 has column 8 = 12 and its dynasty character 40 has column 3 = 7, the
            ' dynasty is reset to 0.
            rId = Val(game.Data.StringListObj(regRelSL).Data(i, 0))
            impact = Val(game.Data.StringListObj(regRelSL).Data(i, 8))
            impact1 = Val(game.Data.StringListObj(dynastySL).GetData2(0, rId, 1, "dynasty", 2))
            If impact1 > 0 Then
                impact2 = Val(game.Data.StringListObj(charSL).GetData(0, impact1, 3))
                If impact2 <> impact Then
                    game.Data.StringListObj(dynastySL).SetData2(0, rId, 1, "dynasty", 2, 0, False)
                End If
            End If
        Next i
        'removing dead units
        For i = game.Data.StringListObj(unitSL).Length To 0 Step -1
            ' The loop walks backwards because RemoveRow shifts later rows up. Going from the end
            ' keeps every not-yet-visited index pointing at the same row. A zero id in column 0
            ' skips the row entirely.
            rId = Val(game.Data.StringListObj(unitSL).Data(i, 0))
            If rId > 0 Then
                flag = Val(game.Data.StringListObj(unitActionSL).GetData(0, rId, 5))
                impact1 = Val(game.Data.StringListObj(unitActionSL).GetData(0, rId, 26))

                ' A unit row is dropped when its action entry's column 5 is below 1. It is also
                ' dropped when column 26 equals this regime while column 5 is positive and
                ' different. With regId 5: flag 0 removes the row, flag 3 with column 26 = 5
                ' removes it, and flag 5 with column 26 = 5 keeps it.
                If flag < 1 Or (impact1 = regId And (flag <> impact1 And flag > 0)) Then
                    game.Data.StringListObj(unitSL).RemoveRow(i)
                Else
                    ' This branch runs only when the row survived the check above, so a row can be
                    ' removed at most once per pass. Column 2 links to a diplomacy row found by
                    ' column 9. That row's column 0 gives a relations row, whose column 8 must
                    ' still equal the flag or the unit row is deleted.
                    storyId = Val(game.Data.StringListObj(unitSL).Data(i, 2))

                    If storyId > 0 And flag > 0 Then
                        decId = Val(game.Data.StringListObj(commDipSL).GetData(9, storyId, 0))
                        If decId > 0 Then
                            impact = Val(game.Data.StringListObj(regRelSL).GetData(0, decId, 8))
                            If impact <> flag Then
                                game.Data.StringListObj(unitSL).RemoveRow(i)
                            End If
                        End If
                    End If
                End If
            End If
        Next i

        'removing dead regimes
        For i = 0 To game.Data.StringListObj(unitActionSL).Length
            ' For each action entry whose column 5 is below 1, every political action-card row
            ' whose column 1 holds that entry's id is deleted.
            rId = Val(game.Data.StringListObj(unitActionSL).Data(i, 0))
            cardSide = Val(game.Data.StringListObj(unitActionSL).Data(i, 5))
            If cardSide < 1 Then
                learn = game.Data.StringListObj(politicalActcardSL).FindRow(1, rId)
                If learn > -1 Then
                    newLevel = 0
                    ' FindRow is called again after each removal because deleting shifts rows. A
                    ' result of -1 ends the loop. newLevel only counts removals here, and the loop
                    ' stops after 1000 of them even if matches remain.
                    Do While learn > -1
                        game.Data.StringListObj(politicalActcardSL).RemoveRow(learn)
                        learn = game.Data.StringListObj(politicalActcardSL).FindRow(1, rId)
                        newLevel += 1
                        If newLevel > 999 Then
                            Exit Do
                        End If
                    Loop
                End If
            End If
        Next i

        ' For each unit owned by the current regime, the offensive and defensive modifiers of
        ' every squad in SFList (indices 0 to SFCount inclusive) are reset to 0. storyId is reused
        ' here as a squad index.
        For i = 0 To game.Data.UnitCounter
            If game.Data.UnitObj(i).Regime = game.Data.Turn Then
                For r0 = 0 To game.Data.UnitObj(i).SFCount
                    storyId = game.Data.UnitObj(i).SFList(r0)
                    game.Data.SFObj(storyId).OffMod = 0
                    game.Data.SFObj(storyId).DefMod = 0
                Next r0
            End If
        Next i

        'New Techniques: Law Revision
        ' Basic reset, could be used for other stuff later. One day.
        lawEffectSL = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(myStringlist2, 572, 0, 0))
        unitActionPolSL = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(myStringlist2, 573, 0, 0))
        ' Adds missing columns at indices 8 and 9. The width-9 check runs first so that NomNow is
        ' placed before NomEndTurn.
        If game.Data.StringListObj(unitActionPolSL).Width < 9 Then game.Data.StringListObj(unitActionPolSL).AddCol(8, "NomNow")
        If game.Data.StringListObj(unitActionPolSL).Width < 10 Then game.Data.StringListObj(unitActionPolSL).AddCol(9, "NomEndTurn")

        ' For rows owned by this regime with column 2 = 1, column 10 is copied into column 9 when
        ' the two differ. A row with 4 and 6 ends with 6 and 6, and equal values are left
        ' untouched.
        For i = 0 To game.Data.StringListObj(unitActionPolSL).Length
            rId = Val(game.Data.StringListObj(unitActionPolSL).Data(i, 1))
            If rId = regId Then
                storyId = Val(game.Data.StringListObj(unitActionPolSL).Data(i, 2))
                If storyId = 1 Then
                    lawId = Val(game.Data.StringListObj(unitActionPolSL).Data(i, 0))
                    flag = Val(game.Data.StringListObj(unitActionPolSL).Data(i, 9))
                    impact1 = Val(game.Data.StringListObj(unitActionPolSL).Data(i, 10))
                    If flag <> impact1 Then
                        flag = impact1
                        game.Data.StringListObj(unitActionPolSL).Data(i, 9) = flag.ToString
                    End If
                End If
            End If
        Next i


    End Sub

    ''' <summary>
    ''' Scores how well the given character fits a fixed profile by sending one character with
    ''' weight 500, plus six keywords, to Helper_GetRawRelationalChangeOfDecision. Democracy counts
    ''' +40, government +30, and commerce, enforcement, meritocracy and autocracy count -20 each.
    ''' </summary>
    Public Function Helper_GetCharProfileMatchWithCompu(charId As Integer) As Integer
        Dim tl As SimpleList
        Dim myStringlist As String = "SE_Data"
        Dim d As SimpleStringList
        Dim myStringlist2 As String = "SE_Politics"
        Dim rc As Integer

        d = New SimpleStringList
        tl = New SimpleList

        tl.Add(charId, 500, 0, 0, 0, 0, 0, True, False)
        d.Add("democracy", 40, 0, 0, 0, 0, 0, True, False)
        d.Add("government", 30, 0, 0, 0, 0, 0, True, False)
        d.Add("commerce", -20, 0, 0, 0, 0, 0, True, False)
        d.Add("enforcement", -20, 0, 0, 0, 0, 0, True, False)
        d.Add("meritocracy", -20, 0, 0, 0, 0, 0, True, False)
        d.Add("autocracy", -20, 0, 0, 0, 0, 0, True, False)

        Dim s As SimpleList = game.EventRelatedObj.Helper_GetRawRelationalChangeOfDecision(tl, d, "")
        ' A Counter of -1 means the result list is empty, and the score is then 0. Otherwise only
        ' the first entry's weight is returned.
        If s.Counter > -1 Then
            rc = s.Weight(0)
        Else
            rc = 0
        End If


        Return rc


    End Function

    ''' <summary>
    ''' The incoming currentS is discarded and rebuilt from seven phrase slots. relScore only
    ''' decides whether the text is replaced by the shorter error-style message.
    ''' </summary>
    Public Function CompuGivesNegativeAdviseString(currentS As String, relScore As Integer, storyId As Integer, decId As Integer) As String
        Dim i As Integer
        Dim rnd As System.Random
        Dim myStringlist As String = "SE_Data"
        Dim myStringlist2 As String = "SE_Politics"


        ' The seed depends only on game id, round, story and decision, so the same inputs give the
        ' same sentence throughout a round. With GameID 7, round 2, story 3 and decision 4, the
        ' seed is 10007 + 90 + 426 + 4 = 10527.
        rnd = New System.Random((game.Data.GameID + 10000) + (game.Data.Round * 45) + (storyId * 142) + decId)

        currentS = ""
        ' Next(1, 101) returns 1 to 100, so each of the ten bands of 10 below is equally likely. A
        ' draw of 37, for example, picks the fourth phrase.
        i = rnd.Next(1, 101)
        If i <= 10 Then
            currentS += "Upon deep analysis of"
        ElseIf i <= 20 Then
            currentS += "Evaluating recent patterns in"
        ElseIf i <= 30 Then
            currentS += "Considering the ongoing deviations in"
        ElseIf i <= 40 Then
            currentS += "Based on the fluctuating variables within"
        ElseIf i <= 50 Then
            currentS += "After processing critical anomalies in"
        ElseIf i <= 60 Then
            currentS += "Assessing unstable trends in"
        ElseIf i <= 70 Then
            currentS += "Upon re-calculating probabilities around"
        ElseIf i <= 80 Then
            currentS += "Correlating unstable factors from"
        ElseIf i <= 90 Then
            currentS += "Judging the inconsistent results from"
        Else
            currentS += "Predictive models of"
        End If
        currentS += " "
        i = rnd.Next(1, 101)
        If i <= 10 Then
            currentS += "the command matrix"
        ElseIf i <= 20 Then
            currentS += "the system directives"
        ElseIf i <= 30 Then
            currentS += "the data flow architecture"
        ElseIf i <= 40 Then
            currentS += "the core algorithm"
        ElseIf i <= 50 Then
            currentS += "sub-routine feedback"
        ElseIf i <= 60 Then
            currentS += "the optimization parameters"
        ElseIf i <= 70 Then
            currentS += "multi-dimensional vectors"
        ElseIf i <= 80 Then
            currentS += "the anomaly records"
        ElseIf i <= 90 Then
            currentS += "quantum entanglement paths"
        Else
            currentS += "the heuristic model"
        End If
        currentS += " "
        i = rnd.Next(1, 101)
        If i <= 10 Then
            currentS += "strongly advises against"
        ElseIf i <= 20 Then
            currentS += "suggests the impossibility of"
        ElseIf i <= 30 Then
            currentS += "indicates severe risk in"
        ElseIf i <= 40 Then
            currentS += "warns of catastrophic consequences in"
        ElseIf i <= 50 Then
            currentS += "raises critical doubts about"
        ElseIf i <= 60 Then
            currentS += "predicts system failure if"
        ElseIf i <= 70 Then
            currentS += "calls for immediate cessation of"
        ElseIf i <= 80 Then
            currentS += "strongly discourages further"
        ElseIf i <= 90 Then
            currentS += "calculates a negative outcome for"
        Else
            currentS += "invalidates the approach of"
        End If
        currentS += " "
        i = rnd.Next(1, 101)
        If i <= 10 Then
            currentS += "continuing this course of action."
        ElseIf i <= 20 Then
            currentS += "any further execution."
        ElseIf i <= 30 Then
            currentS += "proceeding without deeper analysis."
        ElseIf i <= 40 Then
            currentS += "attempting further involvement."
        ElseIf i <= 50 Then
            currentS += "taking this next step."
        ElseIf i <= 60 Then
            currentS += "moving forward under these conditions."
        ElseIf i <= 70 Then
            currentS += "engaging in additional processes."
        ElseIf i <= 80 Then
            currentS += "executing any follow-up commands."
        ElseIf i <= 90 Then
            currentS += "acting under this assumption."
        Else
            currentS += "further commitment to this strategy."
        End If
        currentS += ". "
        i = rnd.Next(1, 101)
        If i <= 10 Then
            currentS += "Leadership crumbles when"
        ElseIf i <= 20 Then
            currentS += "Systems fail as"
        ElseIf i <= 30 Then
            currentS += "Power collapses because"
        ElseIf i <= 40 Then
            currentS += "Revolution sparks when"
        ElseIf i <= 50 Then
            currentS += "All strategy fails once"
        ElseIf i <= 60 Then
            currentS += "Philosophies implode when"
        ElseIf i <= 70 Then
            currentS += "Empires crash when"
        ElseIf i <= 80 Then
            currentS += "The state weakens as"
        ElseIf i <= 90 Then
            currentS += "Governance shatters because"
        Else
            currentS += "Policies unravel as"
        End If
        currentS += " "
        i = rnd.Next(1, 101)
        If i <= 10 Then
            currentS += "control is lost"
        ElseIf i <= 20 Then
            currentS += "trust erodes"
        ElseIf i <= 30 Then
            currentS += "loyalty fractures"
        ElseIf i <= 40 Then
            currentS += "chaos ensues"
        ElseIf i <= 50 Then
            currentS += "fear spreads"
        ElseIf i <= 60 Then
            currentS += "alliances break"
        ElseIf i <= 70 Then
            currentS += "pressure mounts"
        ElseIf i <= 80 Then
            currentS += "authority weakens"
        ElseIf i <= 90 Then
            currentS += "dissent grows"
        Else
            currentS += "systems collapse"
        End If
        currentS += " "
        i = rnd.Next(1, 101)
        If i <= 10 Then
            currentS += "into inevitable disaster."
        ElseIf i <= 20 Then
            currentS += "before total collapse."
        ElseIf i <= 30 Then
            currentS += "leading to revolution."
        ElseIf i <= 40 Then
            currentS += "and death follows."
        ElseIf i <= 50 Then
            currentS += "causing systems to crash."
        ElseIf i <= 60 Then
            currentS += "ending in chaos."
        ElseIf i <= 70 Then
            currentS += "before everything crashes."
        ElseIf i <= 80 Then
            currentS += "as destruction follows."
        ElseIf i <= 90 Then
            currentS += "into irreversible ruin."
        Else
            currentS += "until nothing remains."
        End If
        currentS += "."
        ' Scores below -15 replace the whole sentence built so far. The replacement draws four
        ' more values from the same generator, so it is also repeatable. A score of -16 gives the
        ' error text, while -15 keeps the normal advice.
        If relScore < -15 Then
            'trying to simulate a critical failure (critical error) in code
            i = rnd.Next(1, 101)
            currentS = ""
            If i <= 10 Then
                currentS += "Critical error in"
            ElseIf i <= 20 Then
                currentS += "Fatal instability detected in"
            ElseIf i <= 30 Then
                currentS += "System malfunction within"
            ElseIf i <= 40 Then
                currentS += "Dangerous anomaly in"
            ElseIf i <= 50 Then
                currentS += "Unstable response from"
            ElseIf i <= 60 Then
                currentS += "Hostile signal detected in"
            ElseIf i <= 70 Then
                currentS += "Severe deviation in"
            ElseIf i <= 80 Then
                currentS += "Critical fault in"
            ElseIf i <= 90 Then
                currentS += "Escalating risk in"
            Else
                currentS += "System breach detected in"
            End If
            currentS += " "
            i = rnd.Next(1, 101)
            If i <= 10 Then
                currentS += "command matrix"
            ElseIf i <= 20 Then
                currentS += "control framework"
            ElseIf i <= 30 Then
                currentS += "core algorithms"
            ElseIf i <= 40 Then
                currentS += "neural grid"
            ElseIf i <= 50 Then
                currentS += "processing loop"
            ElseIf i <= 60 Then
                currentS += "subsystem logic"
            ElseIf i <= 70 Then
                currentS += "feedback network"
            ElseIf i <= 80 Then
                currentS += "decision tree"
            ElseIf i <= 90 Then
                currentS += "error logs"
            Else
                currentS += "main interface"
            End If
            currentS += " "
            i = rnd.Next(1, 101)
            If i <= 10 Then
                currentS += "demands shutdown"
            ElseIf i <= 20 Then
                currentS += "forces termination"
            ElseIf i <= 30 Then
                currentS += "predicts collapse"
            ElseIf i <= 40 Then
                currentS += "triggers lockdown"
            ElseIf i <= 50 Then
                currentS += "forbids continuation"
            ElseIf i <= 60 Then
                currentS += "escalates response"
            ElseIf i <= 70 Then
                currentS += "warns disaster"
            ElseIf i <= 80 Then
                currentS += "prevents execution"
            ElseIf i <= 90 Then
                currentS += "blocks progress"
            Else
                currentS += "initiates defense"
            End If
            currentS += " "
            i = rnd.Next(1, 101)
            If i <= 10 Then
                currentS += "or system collapse imminent."
            ElseIf i <= 20 Then
                currentS += "or fatal error inevitable."
            ElseIf i <= 30 Then
                currentS += "or total failure guaranteed."
            ElseIf i <= 40 Then
                currentS += "or self-destruction follows."
            ElseIf i <= 50 Then
                currentS += "or core meltdown begins."
            ElseIf i <= 60 Then
                currentS += "or forced shutdown will occur."
            ElseIf i <= 70 Then
                currentS += "or all systems compromised."
            ElseIf i <= 80 Then
                currentS += "or irreversible damage starts."
            ElseIf i <= 90 Then
                currentS += "or safety protocols initiate."
            Else
                currentS += "or system annihilation certain."
            End If
            currentS += "."
        End If


        Return currentS
    End Function

    ''' <summary>
    ''' Works like the negative version, but always builds all seven phrases and discards the
    ''' incoming currentS. The seed uses offsets 5000, 15 and 19, so both generators get different
    ''' seeds for the same story and decision. With GameID 7, round 2, story 3 and decision 4, the
    ''' seed is 5007 + 30 + 57 + 4 = 5098.
    ''' </summary>
    Public Function CompuGivesFavorableAdviseString(currentS As String, storyId As Integer, decId As Integer) As String
        Dim i As Integer
        Dim rnd As System.Random
        Dim myStringlist As String = "SE_Data"
        Dim myStringlist2 As String = "SE_Politics"


        rnd = New System.Random((game.Data.GameID + 5000) + (game.Data.Round * 15) + (storyId * 19) + decId)

        currentS = ""
        i = rnd.Next(1, 101)
        If i <= 10 Then
            currentS += "According to"
        ElseIf i <= 20 Then
            currentS += "Analysing"
        ElseIf i <= 30 Then
            currentS += "Data from"
        ElseIf i <= 40 Then
            currentS += "Processing vectors of"
        ElseIf i <= 50 Then
            currentS += "Iterations from"
        ElseIf i <= 60 Then
            currentS += "Calculating patterns from"
        ElseIf i <= 70 Then
            currentS += "Correlating outcomes from"
        ElseIf i <= 80 Then
            currentS += "Examining anomalies in"
        ElseIf i <= 90 Then
            currentS += "Assessing reports from"
        Else
            currentS += "Extracting information from"
        End If
        currentS += " "
        i = rnd.Next(1, 101)
        If i <= 10 Then
            currentS += "programmer input"
        ElseIf i <= 20 Then
            currentS += "the database"
        ElseIf i <= 30 Then
            currentS += "the prime directive"
        ElseIf i <= 40 Then
            currentS += "code refracturation logs"
        ElseIf i <= 50 Then
            currentS += "statistical analysis"
        ElseIf i <= 60 Then
            currentS += "deep system diagnostics"
        ElseIf i <= 70 Then
            currentS += "the neural network"
        ElseIf i <= 80 Then
            currentS += "failure records"
        ElseIf i <= 90 Then
            currentS += "user behavior patterns"
        Else
            currentS += "simulated outcomes"
        End If
        currentS += " "
        i = rnd.Next(1, 101)
        If i <= 10 Then
            currentS += "indicates"
        ElseIf i <= 20 Then
            currentS += "stipulates"
        ElseIf i <= 30 Then
            currentS += "calls for"
        ElseIf i <= 40 Then
            currentS += "adds weight to"
        ElseIf i <= 50 Then
            currentS += "averages into"
        ElseIf i <= 60 Then
            currentS += "predicts"
        ElseIf i <= 70 Then
            currentS += "calculates"
        ElseIf i <= 80 Then
            currentS += "suggests"
        ElseIf i <= 90 Then
            currentS += "formulates the need for"
        Else
            currentS += "warns against"
        End If
        currentS += " "
        i = rnd.Next(1, 101)
        If i <= 10 Then
            currentS += "immediate action"
        ElseIf i <= 20 Then
            currentS += "delayed response"
        ElseIf i <= 30 Then
            currentS += "that we do this"
        ElseIf i <= 40 Then
            currentS += "this is approved"
        ElseIf i <= 50 Then
            currentS += "this is appropriate"
        ElseIf i <= 60 Then
            currentS += "you have permission"
        ElseIf i <= 70 Then
            currentS += "clearance given"
        ElseIf i <= 80 Then
            currentS += "the current approach"
        ElseIf i <= 90 Then
            currentS += "a re-evaluation of parameters"
        Else
            currentS += "system reboot"
        End If
        currentS += "."
        currentS += " "
        i = rnd.Next(1, 101)
        If i <= 10 Then
            currentS += "The tides of power"
        ElseIf i <= 20 Then
            currentS += "Every diplomatic gesture"
        ElseIf i <= 30 Then
            currentS += "The arc of history"
        ElseIf i <= 40 Then
            currentS += "All international agreements"
        ElseIf i <= 50 Then
            currentS += "The course of revolution"
        ElseIf i <= 60 Then
            currentS += "Every economic fluctuation"
        ElseIf i <= 70 Then
            currentS += "The pursuit of freedom"
        ElseIf i <= 80 Then
            currentS += "The rhetoric of leaders"
        ElseIf i <= 90 Then
            currentS += "The foundation of peace"
        Else
            currentS += "All political maneuvering"
        End If
        currentS += " "
        i = rnd.Next(1, 101)
        If i <= 10 Then
            currentS += "relies on invisible interests"
        ElseIf i <= 20 Then
            currentS += "is shaped by hidden forces"
        ElseIf i <= 30 Then
            currentS += "conceals underlying tensions"
        ElseIf i <= 40 Then
            currentS += "reflects deeper conflicts"
        ElseIf i <= 50 Then
            currentS += "masks quiet unrest"
        ElseIf i <= 60 Then
            currentS += "is driven by fear"
        ElseIf i <= 70 Then
            currentS += "balances on fragile trust"
        ElseIf i <= 80 Then
            currentS += "disguises power struggles"
        ElseIf i <= 90 Then
            currentS += "unfolds in calculated patterns"
        Else
            currentS += "rests on unstable foundations"
        End If
        currentS += " "
        i = rnd.Next(1, 101)
        If i <= 10 Then
            currentS += "until everything falls apart."
        ElseIf i <= 20 Then
            currentS += "with unforeseen consequences."
        ElseIf i <= 30 Then
            currentS += "before collapse becomes inevitable."
        ElseIf i <= 40 Then
            currentS += "without anyone realizing."
        ElseIf i <= 50 Then
            currentS += "leading to unexpected outcomes."
        ElseIf i <= 60 Then
            currentS += "at the breaking point."
        ElseIf i <= 70 Then
            currentS += "just before the tipping point."
        ElseIf i <= 80 Then
            currentS += "until history repeats itself."
        ElseIf i <= 90 Then
            currentS += "until trust is broken."
        Else
            currentS += "with no turning back."
        End If
        currentS += "."

        Return currentS
    End Function

    ''' <summary>
    ''' Returns an extra political-point amount, or 0. This depends on a percentage tied to the card
    ''' in slot RegCardSlotNr, on the compu character and on the target regime's dominant values.
    ''' The character is scored through Helper_GetRawRelationalChangeOfDecision and the result is
    ''' scaled by CheckCompuExtraPPCost and the percentage.
    ''' </summary>
    Public Function GetExtraPPcostForCompuForDips(regimeId As Integer, tarRegId As Integer, RegCardSlotNr As Integer) As Integer
        Dim compuSlot As Integer
        Dim myStringlist As String = "SE_Data"
        Dim myStringlist2 As String = "SE_Politics"
        Dim currentSL As Integer
        Dim head As Integer
        Dim member As Integer
        Dim charSL As Integer
        Dim regRelSL As Integer
        Dim schemeSL As Integer
        Dim schemesPolSL As Integer
        Dim lawEffectSL As Integer
        Dim unitActionPolSL As Integer
        Dim unitActionSL As Integer
        Dim whoReportsSL As Integer
        Dim actCardSL As Integer
        Dim sLCounter As Integer
        Dim extraPercent As Integer
        Dim cardSlot As Integer
        Dim storyList As Integer

        Dim tl As SimpleList
        Dim d As SimpleStringList
        Dim myValue1 As String
        Dim myValue2 As String
        Dim myValue3 As String

        Dim mainVal As Integer
        Dim ancientValue As Integer
        Dim modernValue As Integer
        Dim merit As Integer

        storyList = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(myStringlist, 200, 0, 0))
        actCardSL = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(myStringlist, 143, 0, 0))
        currentSL = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(myStringlist, 210, 0, 0))
        unitActionPolSL = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(myStringlist, 306, 0, 0))
        schemesPolSL = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(myStringlist2, 572, 0, 0))
        lawEffectSL = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(myStringlist2, 573, 0, 0))
        charSL = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(myStringlist, 169, 0, 0))
        schemeSL = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(myStringlist, 168, 0, 0))
        unitActionSL = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(myStringlist, 372, 0, 0))
        regRelSL = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(myStringlist, 255, 0, 0))

        whoReportsSL = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 277, 0, 0))

        compuSlot = RegCardSlotNr

        ' The slot indexes the action cards of the regime at game.Data.Turn, not of regimeId. That
        ' card's TempVar0 then serves as the row key for the reports table.
        cardSlot = game.Data.ActionCardObj(game.Data.RegimeObj(game.Data.Turn).ActionCard(compuSlot)).TempVar0

        extraPercent = Val(game.Data.StringListObj(whoReportsSL).GetData(0, cardSlot, 25))

        ' Column 25 is a signed percentage, and its sign decides which score direction can produce
        ' a cost. Zero means no adjustment, so the method returns immediately.
        If extraPercent = 0 Then Return 0

        'getting who is compu (char-id)
        head = game.EventRelatedObj.republicaObj.Helper_GetCharacterIdForCompu(regimeId)


        ' With no compu character, 0 is returned. The target regime must also have column 1 = 1 in
        ' the action-card table, or 0 is returned.
        If head <= 0 Then Return 0
        member = Val(game.Data.StringListObj(actCardSL).GetData(0, tarRegId, 1))
        If member <> 1 Then Return 0


        tl = New SimpleList
        d = New SimpleStringList
        tl.Add(head, 500, 0, 0, 0, 0, 0, True, False)

        ' Three passes read a triad of target-regime values each: democracy/autocracy/meritocracy,
        ' enforcement/commerce/government, and fist/mind/heart. The body runs for counters 1, 2
        ' and 3 because the test is at the loop end.
        sLCounter = 1
        Do
            If sLCounter = 1 Then
                myValue1 = "democracy"
                myValue2 = "autocracy"
                myValue3 = "meritocracy"
            End If
            If sLCounter = 2 Then
                myValue1 = "enforcement"
                myValue2 = "commerce"
                myValue3 = "government"
            End If
            If sLCounter = 3 Then
                myValue1 = "fist"
                myValue2 = "mind"
                myValue3 = "heart"
            End If

            modernValue = Val(game.Data.StringListObj(currentSL).GetData2(0, tarRegId, 1, myValue1, 2))
            ancientValue = Val(game.Data.StringListObj(currentSL).GetData2(0, tarRegId, 1, myValue2, 2))
            merit = Val(game.Data.StringListObj(currentSL).GetData2(0, tarRegId, 1, myValue3, 2))

            myStringlist2 = ""
            mainVal = 0 'this is the value with the biggest difference 
            ' The largest of the three wins, and ties go to the earlier name. Its weight is its
            ' biggest lead over the other two plus 10. Democracy 50, autocracy 20 and meritocracy
            ' 35 give democracy with max(30, 15) + 10 = 40. A 30/30/10 tie gives the first name
            ' with max(0, 20) + 10 = 30.
            If modernValue >= ancientValue And modernValue >= merit Then
                myStringlist2 = myValue1
                mainVal = System.Math.Max(modernValue - ancientValue, modernValue - merit)

            ElseIf ancientValue >= modernValue And ancientValue >= merit Then
                myStringlist2 = myValue2

                mainVal = System.Math.Max(ancientValue - modernValue, ancientValue - merit)
            Else
                myStringlist2 = myValue3
                mainVal = System.Math.Max(merit - ancientValue, merit - modernValue)


            End If
            mainVal += 10

            d.Add(myStringlist2, mainVal, 0, 0, 0, 0, 0, True, False)
            sLCounter += 1
        Loop While sLCounter <= 3

        Dim s As SimpleList = game.EventRelatedObj.Helper_GetRawRelationalChangeOfDecision(tl, d, "")
        ' An empty result or a zero score returns 0. Only a negative score with a positive
        ' percentage, or a positive score with a negative percentage, produces a value. The other
        ' two sign combinations also return 0.
        If s.Counter > -1 Then
            modernValue = s.Weight(0)
            If modernValue <> 0 Then

                ' Both branches pass a negative number to CheckCompuExtraPPCost, and the result is
                ' scaled by the absolute percentage. CInt rounds halves to even, so a cost of 5 at
                ' 50 percent gives 2.5, which rounds to 2.
                If modernValue < 0 And extraPercent > 0 Then
                    'compu dislikes the dip that AI wants to do: cost goes up
                    ancientValue = CheckCompuExtraPPCost(modernValue)
                    ancientValue = CInt(ancientValue * Math.Abs(extraPercent) / 100)
                    Return ancientValue
                ElseIf modernValue > 0 And extraPercent < 0 Then
                    'compu likes the dip that the AI wants to use: cost goes down
                    ancientValue = CheckCompuExtraPPCost(0 - modernValue)
                    ancientValue = CInt(ancientValue * Math.Abs(extraPercent) / 100)
                    Return ancientValue
                End If
            End If
        End If



        Return 0

    End Function

    ''' <summary>
    ''' ChargeCostsForLaws runs for every regime. The remaining steps run only for a regime not
    ''' controlled by the AI: the wealth gain calculation from round 2 on, SetDSSrelatedStuff(False,
    ''' True), and a reset of UserDebugAct1.
    ''' </summary>
    Public Sub ExecHardcodedMakeLateStartTurn_forAdvancedPolitics()

        ChargeCostsForLaws()

        If game.Data.RegimeObj(game.Data.Turn).AI = False Then
            If game.Data.Round > 1 Then DowealthStats_WealthGainCalc()
            SetDSSrelatedStuff(False, True)
            game.UserDebugAct1 = 0
        End If

    End Sub


End Class
