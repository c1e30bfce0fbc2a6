' Ends a regime's aristocracy, fanatic and syndic-computer states, and computes a weighted support
' percentage and an upkeep cost from the game's string lists. Every method finds its tables the
' same way: CheckStringlistID turns a name and number into a list ID, and GetStringListByID turns
' that into an index into game.Data.StringListObj. The three End/Unplug routines follow one
' pattern. They stamp the current round as the decision round, set a cooldown of Round + 20 plus a
' dice roll, and zero the level, event and decision keys for regId. Each routine then clears its
' own leftovers, such as dynasty links, flags, people rows and library rows.
Partial Public Class RepublicaClass

    ''' <summary>
    ''' Returns the share, in percent, of regId's weighted rows whose political scores pass the
    ''' filter, so the result lies between 0 and 100.
    ''' </summary>
    Public Function Helper_FactionsSyndicSupportPerc(ByVal regId As Integer) As Integer
        Dim dataName As String = "SE_Data"
        Dim politicsName As String = "SE_Politics"
        Dim id2, syndicFound As Integer
        ' Rows of this list belong to the regime whose ID is in column 3. Column 0 is the key into
        ' the politics list below, and column 11 is the row's weight.
        Dim regRow As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataName, 200, 0, 0))
        Dim sysPoliRow As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataName, 202, 0, 0))
        Dim row As Integer
        Dim count As Integer = 0
        Dim totalSq As Integer = 0

        ' The loop runs from 0 through Length inclusive.
        For row = 0 To game.Data.StringListObj(regRow).Length
            syndicFound = Val(game.Data.StringListObj(regRow).Data(row, 3))
            If syndicFound = regId Then
                id2 = Val(game.Data.StringListObj(regRow).Data(row, 0))
                Dim sq As Integer = Val(game.Data.StringListObj(regRow).Data(row, 11))
                ' The four scores are read per row by id2 and key name and converted with Val.
                Dim dem As Integer = Val(game.Data.StringListObj(sysPoliRow).GetData2(0, id2, 1, "democracy", 2))
                Dim aut As Integer = Val(game.Data.StringListObj(sysPoliRow).GetData2(0, id2, 1, "autocracy", 2))
                Dim mer As Integer = Val(game.Data.StringListObj(sysPoliRow).GetData2(0, id2, 1, "meritocracy", 2))
                Dim gov As Integer = Val(game.Data.StringListObj(sysPoliRow).GetData2(0, id2, 1, "government", 2))
                ' A row counts only if autocracy and meritocracy are both below 4, and democracy
                ' and government are each either 0 or at least 4. For example, aut 3, mer 0, dem 5
                ' and gov 0 passes, while dem 2 fails. Since plain And is used here, both of its
                ' sides are always evaluated.
                If aut < 4 And mer < 4 AndAlso (dem = 0 Or dem >= 4) AndAlso (gov = 0 Or gov >= 4) Then
                    count += sq
                End If
                ' Every row of the regime adds its weight to the denominator, whether or not it
                ' passed the filter.
                totalSq += sq
            End If
        Next

        ' The division is floating point, and the Integer assignment rounds half to even. So 1 of
        ' 8 weighted units gives 12.5 and returns 12, and 2 of 3 gives 66.67 and returns 67. When
        ' no row has regId in column 3, or all their weights are 0, the result is 0.
        If totalSq = 0 Then Return 0
        Dim output As Integer = 100 * (count / totalSq)
        Return output
    End Function

    ''' <summary>
    ''' Closes a regime's feudal event state for regId and clears the dynasty assignment of its
    ''' congress rows.
    ''' </summary>
    Public Sub EndAristocracy(ByVal regId As Integer)
        Dim dataName As String = "SE_Data"
        Dim politicsName As String = "SE_Politics"
        Dim factionId As Integer
        Dim cooldown As Integer
        Dim eventType As Integer
        Dim dropLvl As Integer
        Dim i, decision As Integer
        Dim compuId As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataName, 200, 0, 0))
        Dim syndicRow As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataName, 143, 0, 0))
        Dim factionRow As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataName, 210, 0, 0))
        Dim sysPoliRow As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataName, 306, 0, 0))
        Dim syndicName As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(politicsName, 572, 0, 0))
        Dim polIdPoli As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(politicsName, 573, 0, 0))
        Dim economyId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 169, 0, 0))
        Dim syndicId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 168, 0, 0))
        Dim securityId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 372, 0, 0))
        Dim civilId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 255, 0, 0))
        Dim culturalId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 189, 0, 0))
        Dim polId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 184, 0, 0))
        Dim polLibTyp As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 185, 0, 0))
        cooldown = Val(game.Data.StringListObj(factionRow).GetData2(0, regId, 1, "cooldownFeudalLevel", 2))
        eventType = Val(game.Data.StringListObj(factionRow).GetData2(0, regId, 1, "feudalEvent", 2))
        dropLvl = Val(game.Data.StringListObj(factionRow).GetData2(0, regId, 1, "feudalLevel", 2))
        decision = Val(game.Data.StringListObj(factionRow).GetData2(0, regId, 1, "feudalEventDecision", 2))
        Dim vir As Integer = Val(game.Data.StringListObj(factionRow).GetData2(0, regId, 1, "virtus", 2))
        ' The new cooldown ends 20 rounds plus a dice roll after the current round. In round 100
        ' with a roll of 15, the cooldown is 135.
        cooldown = game.Data.Round + 20 + game.EventRelatedObj.Helper_RollDice(20, 2)
        ' The decision round is stamped with the current round before the other keys are reset.
        game.Data.StringListObj(factionRow).SetData2(0, regId, 1, "feudalEventDecisionRound", 2, game.Data.Round, False)
        dropLvl = 0
        eventType = 0
        decision = 0
        ' Only the cooldown gets a nonzero value. The event, level and decision keys are all
        ' written as 0.
        game.Data.StringListObj(factionRow).SetData2(0, regId, 1, "cooldownFeudalLevel", 2, cooldown, True)
        game.Data.StringListObj(factionRow).SetData2(0, regId, 1, "feudalEvent", 2, eventType, True)
        game.Data.StringListObj(factionRow).SetData2(0, regId, 1, "feudalLevel", 2, dropLvl, True)
        game.Data.StringListObj(factionRow).SetData2(0, regId, 1, "feudalEventDecision", 2, decision, True)
        '--Unassign dynasty to its old aristocratic position
        Dim syndicCongress As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 123, 0, 0))
        Dim syndicDynasty As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 160, 0, 0))
        ' Column 8 of the congress list holds the owning faction, and column 0 is the key used in
        ' the dynasty list.
        For i = 0 To game.Data.StringListObj(syndicCongress).Length
            factionId = Val(game.Data.StringListObj(syndicCongress).Data(i, 8))
            If factionId = regId Then
                ' Each congress row owned by regId clears the dynasty entry for its own key, so
                ' several rows can each reset one entry.
                game.Data.StringListObj(syndicDynasty).SetData2(0, Val(game.Data.StringListObj(syndicCongress).Data(i, 0)), 1, "dynasty", 2, 0, False)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Closes a regime's fanatic event state, clears the column 17 value of its rows in list 200,
    ''' and restores a stored backup title as the leader title.
    ''' </summary>
    Public Sub EndFanatic(ByVal regId As Integer)
        Dim dataName As String = "SE_Data"
        Dim politicsName As String = "SE_Politics"
        Dim compuId As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataName, 200, 0, 0))
        Dim cooldown, noActiveNews As Integer
        Dim backupTitle As String
        Dim eventType As Integer
        Dim dropLvl As Integer
        Dim decision As Integer
        Dim id2 As Integer
        Dim row As Integer
        Dim syndicPref As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataName, 143, 0, 0))
        Dim factionRow As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataName, 210, 0, 0))
        Dim sysPoliRow As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataName, 306, 0, 0))
        Dim syndicName As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(politicsName, 572, 0, 0))
        Dim polIdPoli As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(politicsName, 573, 0, 0))
        Dim economyId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 169, 0, 0))
        Dim syndicId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 168, 0, 0))
        Dim securityId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 372, 0, 0))
        Dim civilId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 255, 0, 0))
        Dim culturalId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 189, 0, 0))
        Dim polId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 184, 0, 0))
        Dim polLibTyp As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 185, 0, 0))
        cooldown = Val(game.Data.StringListObj(factionRow).GetData2(0, regId, 1, "cooldownFanaticLevel", 2))
        eventType = Val(game.Data.StringListObj(factionRow).GetData2(0, regId, 1, "fanaticEvent", 2))
        dropLvl = Val(game.Data.StringListObj(factionRow).GetData2(0, regId, 1, "fanaticLevel", 2))
        decision = Val(game.Data.StringListObj(factionRow).GetData2(0, regId, 1, "fanaticEventDecision", 2))
        Dim vir As Integer = Val(game.Data.StringListObj(factionRow).GetData2(0, regId, 1, "virtus", 2))
        ' The cooldown uses the same rule as EndAristocracy: current round + 20 + a roll.
        cooldown = game.Data.Round + 20 + game.EventRelatedObj.Helper_RollDice(20, 2)
        game.Data.StringListObj(factionRow).SetData2(0, regId, 1, "fanaticEventDecisionRound", 2, game.Data.Round, False)
        dropLvl = 0
        eventType = 0
        decision = 0
        ' These writes pass True as the last argument, while the decision-round stamp above passes
        ' False.
        game.Data.StringListObj(factionRow).SetData2(0, regId, 1, "cooldownFanaticLevel", 2, cooldown, True)
        game.Data.StringListObj(factionRow).SetData2(0, regId, 1, "fanaticEvent", 2, eventType, True)
        game.Data.StringListObj(factionRow).SetData2(0, regId, 1, "fanaticLevel", 2, dropLvl, True)
        game.Data.StringListObj(factionRow).SetData2(0, regId, 1, "fanaticEventDecision", 2, decision, True)
        Dim syndicCongress As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 123, 0, 0))
        Dim syndicDynasty As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 160, 0, 0))
        Dim regentName As Integer
        ' This scans list 200 for rows whose column 3 is regId, which is the same ownership column
        ' that Helper_FactionsSyndicSupportPerc uses.
        For row = 0 To game.Data.StringListObj(compuId).Length
            id2 = Val(game.Data.StringListObj(compuId).Data(row, 3))
            If id2 = regId Then
                noActiveNews = Val(game.Data.StringListObj(compuId).Data(row, 17))
                ' Only positive values are rewritten to "0". Zero or negative entries are left as
                ' they are.
                If noActiveNews > 0 Then
                    game.Data.StringListObj(compuId).Data(row, 17) = "0"
                End If
            End If
        Next
        'Assign backup title
        backupTitle = game.Data.StringListObj(factionRow).GetData2(0, regId, 1, "backupTitle", 2)
        ' The title is applied only when the faction row stores a non-empty backup title, so an
        ' empty one leaves the current titles untouched.
        If backupTitle.Length > 0 Then
            ' The backup title goes into column 10 of regId's entry in list 143.
            game.Data.StringListObj(syndicPref).SetData(0, regId, 10, backupTitle, False)
            regentName = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 266, 0, 0))
            ' Both the NATIONLEADER and NATIONALLEADER entries of list 266 get the title in column
            ' 5, so either key resolves to the same text.
            game.Data.StringListObj(regentName).SetData(0, "NATIONLEADER", 5, backupTitle, True)
            game.Data.StringListObj(regentName).SetData(0, "NATIONALLEADER", 5, backupTitle, True)
        End If
    End Sub

    ''' <summary>
    ''' Removes the syndic computer from regId. Setting makeCinematicAndVarChanges also applies the
    ''' virtus gain and posts a cinematic and a report. makeVarChanges alone applies only the virtus
    ''' gain.
    ''' </summary>
    Public Sub CompuUnplugEvent(ByVal regId As Integer, ByVal makeCinematicAndVarChanges As Boolean, Optional ByVal makeVarChanges As Boolean = False)
        Dim dataName As String = "SE_Data"
        Dim compuId As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataName, 200, 0, 0))
        Dim ID As Integer
        Dim id2, i, cooldown, decision As Integer
        Dim politicsName As String = "SE_Politics"
        Dim eventMessage, groupName As String
        Dim isArchComp As Boolean
        Dim eventType, dropLvl, row, gotPowerRound As Integer
        Dim syndicPref As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataName, 143, 0, 0))
        Dim factionRow As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataName, 210, 0, 0))
        Dim sysPoliRow As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataName, 306, 0, 0))
        Dim syndicName As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(politicsName, 572, 0, 0))
        Dim polIdPoli As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(politicsName, 573, 0, 0))
        Dim economyId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 169, 0, 0))
        Dim syndicId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 168, 0, 0))
        Dim securityId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 372, 0, 0))
        Dim civilId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 255, 0, 0))
        Dim pplList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 340, 0, 0))
        Dim planetId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))
        Dim culturalId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 189, 0, 0))
        Dim polId As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 184, 0, 0))
        Dim polLibTyp As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 185, 0, 0))
        ' The syndic faction ID is resolved before any rows change. It is used only to zero its
        ' column 13 further down.
        Dim syndicFactionId As Integer = Helper_GetSyndicFactionID(regId)
        Dim regId2, fancyNewId, turnVal, compuValue, virScale As Integer
        Dim libId, libId2, libType, addPower, addLevel, sumPower, sumLevel As Integer
        ' Each planet row whose column 5 is regId gets its people rows filtered by the planet's ID
        ' from column 0.
        For row = 0 To game.Data.StringListObj(planetId).Length
            regId2 = Val(game.Data.StringListObj(planetId).Data(row, 5))
            ID = Val(game.Data.StringListObj(planetId).Data(row, 0))
            If regId2 = regId Then
                ' The loop runs backward because RemoveRow shifts later rows up, and a forward
                ' loop would skip the row after each one it removed.
                For i = game.Data.StringListObj(pplList).Length To 0 Step -1
                    id2 = Val(game.Data.StringListObj(pplList).Data(i, 0))
                    If id2 = ID Then
                        groupName = game.Data.StringListObj(pplList).Data(i, 1)
                        groupName = groupName.ToLower
                        '--If it is compu or clearance start removing
                        If InStr(groupName, "compu") > 0 Or groupName = "clearancelevel" Then
                            game.Data.StringListObj(pplList).RemoveRow(i)
                        End If
                    End If
                Next
            End If
        Next
        If syndicFactionId > 0 Then
            ' This looks up list 200 again with the same arguments as at the top, so it yields the
            ' same list as before.
            compuId = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataName, 200, 0, 0))
            compuValue = 0
            ' Column 13 of the syndic faction's entry in list 200 is set to 0.
            game.Data.StringListObj(compuId).SetData(0, syndicFactionId, 13, compuValue, False)
        End If

        Dim plidStr As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID(dataName, 388, 0, 0))
        ' The outer step of 10 and the inner 1 to 4 produce 12 IDs: 451–454, 461–464 and 471–474.
        For i = 450 To 470 Step 10
            For row = 1 To 4
                fancyNewId = i + row
                ' For each ID, FindRow2 looks for a row with regId in column 0 and the ID in
                ' column 1. A result above -1 means a row was found, and that one row is removed.
                Dim row2 As Integer = game.Data.StringListObj(plidStr).FindRow2(0, regId, 1, fancyNewId)
                If row2 > -1 Then
                    game.Data.StringListObj(plidStr).RemoveRow(row2)
                End If
            Next
        Next
        ' isArchComp is never set to True in this method, so every test on it below reduces to
        ' libType = 13.
        isArchComp = False
        ' turnVal is the value read from list 184 for the pair 31 and regId. It selects which rows
        ' of list 185 belong to this regime.
        turnVal = Val(game.Data.StringListObj(polId).GetData2(1, 31, 2, regId, 0))
        ' The backward scan makes the highest-index row with ID turnVal and type 13 the one that
        ' gets merged and removed.
        For i = game.Data.StringListObj(polLibTyp).Length To 0 Step -1
            libId = Val(game.Data.StringListObj(polLibTyp).Data(i, 0))
            If turnVal = libId Then
                libType = Val(game.Data.StringListObj(polLibTyp).Data(i, 1))
                If libType = 13 And isArchComp = False Then
                    '-- Found it!
                    addPower = Val(game.Data.StringListObj(polLibTyp).Data(i, 2))
                    addLevel = Val(game.Data.StringListObj(polLibTyp).Data(i, 3))
                    ' The inner scan also runs backward. The first row with the same ID and a type
                    ' other than 13 receives the values, and Exit For stops after that single
                    ' merge.
                    For row = game.Data.StringListObj(polLibTyp).Length To 0 Step -1
                        libId2 = Val(game.Data.StringListObj(polLibTyp).Data(row, 0))
                        If turnVal = libId2 Then
                            libType = Val(game.Data.StringListObj(polLibTyp).Data(row, 1))
                            If libType = 13 And isArchComp = False Then
                                '-- Nothing to do here
                            Else
                                '-- Be greedy
                                sumPower = Val(game.Data.StringListObj(polLibTyp).Data(row, 2))
                                sumLevel = Val(game.Data.StringListObj(polLibTyp).Data(row, 3))
                                ' For example, a type-5 row with power 10 and level 2, merged with
                                ' a type-13 row holding 30 and 1, becomes 40 and 3.
                                sumPower += addPower
                                sumLevel += addLevel
                                game.Data.StringListObj(polLibTyp).Data(row, 2) = sumPower.ToString
                                game.Data.StringListObj(polLibTyp).Data(row, 3) = sumLevel.ToString
                                Exit For
                            End If
                        End If
                    Next
                    '-- Remove this one
                    game.Data.StringListObj(polLibTyp).RemoveRow(i)
                    ' Only one type-13 row is handled per call. Removal happens last, after the
                    ' inner loop has finished using the indices.
                    Exit For
                End If
            End If
        Next
        cooldown = Val(game.Data.StringListObj(factionRow).GetData2(0, regId, 1, "cooldownSyndicLevel", 2))
        eventType = Val(game.Data.StringListObj(factionRow).GetData2(0, regId, 1, "compuEvent", 2))
        dropLvl = Val(game.Data.StringListObj(factionRow).GetData2(0, regId, 1, "compuLevel", 2))
        decision = Val(game.Data.StringListObj(factionRow).GetData2(0, regId, 1, "compuEventDecision", 2))
        Dim vir As Integer = Val(game.Data.StringListObj(factionRow).GetData2(0, regId, 1, "virtus", 2))
        gotPowerRound = Val(game.Data.StringListObj(factionRow).GetData2(0, regId, 1, "compuEventDecisionRound", 2))
        ' The cinematic flag implies the variable changes, so passing it alone is enough for both.
        If makeCinematicAndVarChanges = True Then
            makeVarChanges = True
        End If
        Dim virLvl As Integer
        If makeVarChanges = True Then
            virScale = 60
            ' virScale / 60 is 1 here, so virLvl equals the dice result. Virtus then rises by ten
            ' times that value.
            virLvl = CInt(game.EventRelatedObj.Helper_RollDice(20, 3) * virScale / 60)
            vir += virLvl * 10
            ' Virtus is capped at 1000. From 900 with a roll of 25, the value is 900 + 250 = 1150,
            ' which is capped to 1000.
            If vir > 1000 Then vir = 1000
            game.Data.StringListObj(factionRow).SetData2(0, regId, 1, "virtus", 2, vir, False)
        End If


        ' Same cooldown rule as the other end routines: current round + 20 + a roll.
        cooldown = game.Data.Round + 20 + game.EventRelatedObj.Helper_RollDice(20, 2)
        game.Data.StringListObj(factionRow).SetData2(0, regId, 1, "compuEventDecisionRound", 2, game.Data.Round, False)
        dropLvl = 0
        eventType = 0
        decision = 0
        If makeCinematicAndVarChanges = True Then
            ' The news base list's ID is taken from rule variable 971 and then resolved to a list
            ' index.
            Dim neBaseId As Integer = game.HandyFunctionsObj.GetStringListByID(CInt(game.Data.RuleVar(971)))
            Dim newSource As Integer
            newSource = game.Data.StringListObj(neBaseId).GetHighestValue(0, False)
            ' The highest value in column 0 is divided by 10, and the Integer assignment rounds
            ' half to even. So 47 gives 5 and then 6, and -30 gives -3, which is clamped to 0 and
            ' then becomes 1.
            newSource = newSource / 10
            If newSource < 0 Then newSource = 0
            newSource += 1
            If newSource < 1 Then newSource = 1
            eventMessage = "Syndic Computer has been unplugged! "
            ' A roll of 40 or more adds the enthusiastic line. On this path virScale is always 60,
            ' so every lower roll adds the hopeful line instead.
            If virLvl >= 40 Then
                eventMessage += "The Populace are enthusiastic and hope this will make our <nation> great again. "
            ElseIf virScale >= 20 Then
                eventMessage += "The Populace is hopefull this will make our <nation> great again. "
            End If
            eventMessage += "Virtus +" & virLvl.ToString & ". The computer is dead."
            ' The same message is sent twice, once as a cinematic with newSource and once as a
            ' regime news report for regId.
            game.EventRelatedObj.Helper_AddCinematic(newSource, "Syndic Computer Unplugged", eventMessage, "", "shadow/complex1/compuUnplug.jpg", 3, -1, Nothing, -1, -1, "", "")
            game.EventRelatedObj.Helper_AddDetailedReport(DetailType.RegimeNewsWithoutCinematic, regId, eventMessage, -1)
        End If
        ' These resets are written whether or not the cinematic ran, so every call clears the
        ' compu event state.
        game.Data.StringListObj(factionRow).SetData2(0, regId, 1, "cooldownSyndicLevel", 2, cooldown, True)
        game.Data.StringListObj(factionRow).SetData2(0, regId, 1, "compuEvent", 2, eventType, True)
        game.Data.StringListObj(factionRow).SetData2(0, regId, 1, "compuLevel", 2, dropLvl, True)
        game.Data.StringListObj(factionRow).SetData2(0, regId, 1, "compuEventDecision", 2, decision, True)
    End Sub

    ''' <summary>
    ''' Sums the upkeep cost for charId over every list 376 entry linked to it. Each entry costs
    ''' proz percent of CONST_SSF_UPKEEPCOST.
    ''' </summary>
    Public Function Helper_SSFupkeepCost(ByVal charId As Integer) As Integer
        Dim dataName As String = "SE_Data"
        Dim politicsName As String = "SE_Politics"
        Dim i, id, regId, hostId, syndicEffect As Integer
        Dim backupTitle As String
        Dim regRow As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataName, 200, 0, 0))
        Dim polId As Integer = TGame.HandyFunctionsObj.GetStringListByID(TGame.EventRelatedObj.CheckStringlistID(dataName, 143, 0, 0))
        Dim honod As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 376, 0, 0))
        ' regRuler is the regime whose turn it is. It is not derived from charId.
        Dim regRuler As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim synpprRow As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 377, 0, 0))
        Dim pplList As Integer = game.HandyFunctionsObj.GetStringListByID(game.EventRelatedObj.CheckStringlistID("SE_Data", 196, 0, 0))

        Dim startId As Integer = 0
        Dim honor, layers As Integer
        Dim totalCost As Integer = 0
        ' If several list 196 rows carry charId in column 0, the inner loop runs once for each,
        ' and their costs all add up.
        For i = 0 To game.Data.StringListObj(pplList).Length
            id = Val(game.Data.StringListObj(pplList).Data(i, 0))
            If id = charId Then
                syndicEffect = Val(game.Data.StringListObj(pplList).Data(i, 5))
                hostId = Val(game.Data.StringListObj(pplList).Data(i, 6))
                honor = Val(game.Data.StringListObj(pplList).GetData(0, startId, 40))
                layers = Val(game.Data.StringListObj(pplList).GetData(0, startId, 24))
                ' The preference weights are built for the ruling regime and this character. In
                ' the shown code they affect only ssfpreList, not the returned cost.
                Dim prefWeight As SimpleList = Helper_SSFpreferences(regRuler, id)
                Dim ssfpreList As New SimpleList
                ' regId serves here as a row index into list 376. Column 0 must equal the
                ' character's ID, and column 1 gives the plidId to look up.
                For regId = 0 To game.Data.StringListObj(honod).Length
                    startId = Val(game.Data.StringListObj(honod).Data(regId, 0))
                    If startId = id Then
                        Dim plidId As Integer = Val(game.Data.StringListObj(honod).Data(regId, 1))
                        ' preference, weight, proz and the title are all read from list 377 by
                        ' plidId.
                        Dim preference As Integer = Val(game.Data.StringListObj(synpprRow).GetData(0, plidId, 4))
                        Dim weight As Integer = Val(game.Data.StringListObj(synpprRow).GetData(0, plidId, 11))
                        Dim proz As Integer = Val(game.Data.StringListObj(synpprRow).GetData(0, plidId, 10))
                        backupTitle = game.Data.StringListObj(synpprRow).GetData(0, plidId, 1)

                        Dim amount As Integer = prefWeight.FindWeight(weight, -1, -1, -1, -1, -1)
                        ' The factor is applied as a floating-point fraction and then rounded half
                        ' to even by CInt. With proz 25, each entry adds a quarter of
                        ' CONST_SSF_UPKEEPCOST.
                        Dim upkeepCostPpl As Integer = CInt(CONST_SSF_UPKEEPCOST * (proz / 100))
                        Dim prefWeightPpl As Integer = CInt(amount * proz / 100)
                        ssfpreList.Add(regId, prefWeightPpl, plidId, 0, 0, 0, 0, True, False)
                        totalCost += upkeepCostPpl
                    End If
                Next


            End If
        Next
        ' When no row matches charId, or none of its entries link in list 376, the result is 0.
        Return totalCost
    End Function

End Class
