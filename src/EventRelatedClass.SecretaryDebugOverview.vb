' Builds the in-game debug dashboard and carries out at most one pending debug order each time it
' runs. A button click stores an order number under the "DEBUGY" key. The next call reads that
' number, resets the key to 0 and applies the matching change to regime, character, stack or law
' data. It then prints the outcome and redraws the full button grid. Stratagem and law test groups
' come from a Random seeded with the player id, so one player gets the same groups on every call.
' Some orders act at once; others only set game-level flags whose captions say they take effect at
' the start of the next turn.
Partial Public Class EventRelatedClass

    ''' <summary>
    ''' The three parameters are not read here. All input comes from the "DEBUGY" key, the current
    ''' regime (game.Data.Turn) and the game-level UserDebugAct fields. Because the key is cleared
    ''' on each call, calling this again without a new click only redraws the dashboard and executes
    ''' nothing.
    ''' </summary>
    Sub ExecHardcodedStory_Secretary_DebugOverview(storyId As Integer, instance1id As Integer, instance2id As Integer)
        Dim myPath As String = "SE_Data"
        Dim i As Integer

        'changeables
        Dim concernedChar As Integer
        ' Each lookup below turns a string list ID in the named data set into an index into
        ' game.Data.StringListObj. Only these indexes are used to reach list data further down.
        Dim armySE_IO As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim concernedRegime As Integer = game.Data.RegimeObj(game.Data.Turn).id
        Dim stacksSE_Data As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Data", 156, 0, 0))
        Dim miscListASE_Data As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(myPath, 191, 0, 0))
        Dim regimeStacksSE_Data As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(myPath, 196, 0, 0))
        Dim miscListBSE_Data As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(myPath, 204, 0, 0))
        Dim charactersSE_Data As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(myPath, 210, 0, 0))
        Dim StratagemsSE_Data As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(myPath, 255, 0, 0))
        Dim regimeSE_Data As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(myPath, 184, 0, 0))
        Dim regimeModSE_Data As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(myPath, 185, 0, 0))
        Dim resourceSE_Data As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(myPath, 189, 0, 0))
        Dim materialSE_Data As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(myPath, 188, 0, 0))
        Dim upgradesSE_Data As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID(myPath, 257, 0, 0))
        Dim facilitySE_Data As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(myPath, 186, 0, 0))
        Dim taskSE_Data As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(myPath, 187, 0, 0))
        Dim dealSE_Data As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(myPath, 190, 0, 0))
        Dim PrisonerPerfSE_Data As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(myPath, 225, 0, 0))
        Dim PrisonerPerfModSE_Data As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(myPath, 228, 0, 0))
        Dim ArmySE_Data As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(myPath, 236, 0, 0))
        Dim ArmyModSE_Data As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(myPath, 238, 0, 0))
        Dim characterExpertisesSE_Data As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(myPath, 372, 0, 0))
        Dim cid1 As Integer
        Dim vall1 As Integer
        Dim vall2 As Integer
        Dim stringList As SimpleList
        Dim forwhat As String

        Dim freeID As Integer
        Dim charPerforms As SimpleList
        Dim rplId As Integer

        Dim caption As String

        ' Looks up a character for the current regime with fixed arguments; the rest of the method
        ' addresses character data by regime id instead.
        concernedChar = Helper_GetCharacterId(concernedRegime, 8, 0, 0, -1)

        charPerforms = New SimpleList

        freeID = 0
        ' Reads the pending order number. Val turns a non-numeric value into 0, and freeID 0 takes
        ' the no-order branch that shows the test groups.
        freeID = CInt(Val(CheckUDSKey("DEBUGY", "", 0, 0)))
        ' Clears the order before running it, so the order runs only once. Without this, every
        ' redraw would repeat it; for example, order 1 would add another 2500 ResPts each time.
        SetUDSKey("DEBUGY", 0)

        IO_AddClear()
        caption = "Debug Dashboard"
        Helper_TextIntro(caption, 0, -1, 1)

        Dim boxStartX As Integer = 0
        Dim boxStartY As Integer = 50

        Dim testGroupStratagems As Integer = 0
        Dim testGroupStratagemHelper As Integer = 0
        Dim testGroupLaws As Integer = 0
        Dim cTestGroup As Integer
        Dim rndSeed As Integer

        ' With no player id, a super-admin still gets a fixed id, so the test groups below can be
        ' derived and shown.
        If game.Steam_playerId < 1 And game.SuperAdminRights = True Then
            game.Steam_playerId = 11161195550715711UL
        End If


        ' A player id of 0 skips this block. All three groups then stay 0, which affects orders 26
        ' and 27 below.
        If game.Steam_playerId > 0 Then
            ' The seed depends only on the player id. The Random sequence is therefore the same on
            ' every call, and so are the derived groups.
            rndSeed = SteamIdToIntSeed(game.Steam_playerId)
            Dim r1 As New Random(rndSeed)
            ' Random.Next excludes its upper bound, so Next(1, 10) gives 1 to 9.
            cTestGroup = r1.Next(1, 10) '1-9
            testGroupStratagems = cTestGroup
            cTestGroup = r1.Next(1, 10) '1-9
            testGroupStratagemHelper = cTestGroup
            ' Redraws until the second stratagem group differs from the first, so the player
            ' always gets two distinct groups.
            While testGroupStratagemHelper = testGroupStratagems
                cTestGroup = r1.Next(1, 10) '1-9
                testGroupStratagemHelper = cTestGroup
            End While
            ' Law groups range from 1 to 3 and choose the law id bands used by order 27.
            cTestGroup = r1.Next(1, 4) '1-3
            testGroupLaws = cTestGroup
            ' rndSeed is reused as a temporary for the swap. For example, groups 7 and 3 become
            ' 3/7, so the smaller group is always shown first.
            If testGroupStratagems > testGroupStratagemHelper Then
                'swap so smallest first
                rndSeed = testGroupStratagems
                testGroupStratagems = testGroupStratagemHelper
                testGroupStratagemHelper = rndSeed
            End If
        End If

        If freeID > 0 Then
            IO_AddText("DEBUG ORDER EXECUTED", -2, boxStartY, 340, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            boxStartY = boxStartY + 20
            IO_AddText("Order #" & freeID.ToString, -2, boxStartY, 340, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            boxStartY = boxStartY + 16

            caption = ""
            ' Orders 1 to 5 and 21 to 27 each have their own branch; 6 to 15 share one range
            ' branch; any other number falls to the unrecognised message.
            If freeID = 1 Then
                'executing: add Extra PP/FP/Credits
                game.Data.RegimeObj(game.Data.Turn).ResPts += 2500
                rplId = CInt(Val(game.Data.StringListObj(charactersSE_Data).GetData2(0, concernedRegime, 1, "fp", 2)))
                rplId = rplId + 10
                game.Data.StringListObj(charactersSE_Data).SetData2(0, concernedRegime, 1, "fp", 2, rplId, False)
                rplId = CInt(Val(game.Data.StringListObj(charactersSE_Data).GetData2(0, concernedRegime, 1, "credits", 2)))
                rplId = rplId + 10000
                game.Data.StringListObj(charactersSE_Data).SetData2(0, concernedRegime, 1, "credits", 2, rplId, False)
                caption = "Given!"
            ElseIf freeID = 2 Then
                'executing: increase vir
                rplId = CInt(Val(game.Data.StringListObj(charactersSE_Data).GetData2(0, concernedRegime, 1, "virtus", 2)))
                ' Caps the value at 1000. For example, 900 becomes 1100 and is then clamped to
                ' 1000.
                rplId = rplId + 200
                If rplId > 1000 Then
                    rplId = 1000
                End If
                game.Data.StringListObj(charactersSE_Data).SetData2(0, concernedRegime, 1, "virtus", 2, rplId, False)
                caption = "Done!"
            ElseIf freeID = 3 Then
                'executing: decrease vir
                rplId = CInt(Val(game.Data.StringListObj(charactersSE_Data).GetData2(0, concernedRegime, 1, "virtus", 2)))
                ' Floors the value at 0. For example, 150 becomes -50 and is then clamped to 0.
                rplId = rplId - 200
                If rplId < 0 Then
                    rplId = 0
                End If
                game.Data.StringListObj(charactersSE_Data).SetData2(0, concernedRegime, 1, "virtus", 2, rplId, False)
                caption = "Done!"
            ElseIf freeID = 4 Then
                'executing: increase app
                rplId = CInt(Val(game.Data.StringListObj(charactersSE_Data).GetData2(0, concernedRegime, 1, "apparatchik", 2)))
                ' Same capped +200 step as virtus, applied to the "apparatchik" entry.
                rplId = rplId + 200
                If rplId > 1000 Then
                    rplId = 1000
                End If
                game.Data.StringListObj(charactersSE_Data).SetData2(0, concernedRegime, 1, "apparatchik", 2, rplId, False)
                caption = "Done!"
            ElseIf freeID = 5 Then
                'executing: decrease app
                rplId = CInt(Val(game.Data.StringListObj(charactersSE_Data).GetData2(0, concernedRegime, 1, "apparatchik", 2)))
                ' Same floored -200 step as virtus, applied to the "apparatchik" entry.
                rplId = rplId - 200
                If rplId < 0 Then
                    rplId = 0
                End If
                game.Data.StringListObj(charactersSE_Data).SetData2(0, concernedRegime, 1, "apparatchik", 2, rplId, False)
                caption = "Done!"
            ElseIf freeID = 21 Then
                'executing: increase system level by 1
                rplId = CInt(Val(game.Data.StringListObj(charactersSE_Data).GetData2(0, concernedRegime, 1, "currentSystemLevel", 2)))
                ' The system level wraps after 6. Levels 0 to 5 step up by one, and level 6
                ' becomes 7 and resets to 0. cid1 keeps the new level for the rounds logic below.
                rplId = rplId + 1
                If rplId < 0 Then
                    rplId = 0
                End If
                If rplId > 6 Then
                    rplId = 0
                End If
                cid1 = rplId 'helper
                game.Data.StringListObj(charactersSE_Data).SetData2(0, concernedRegime, 1, "currentSystemLevel", 2, rplId, False)
                rplId = CInt(Val(game.Data.StringListObj(charactersSE_Data).GetData2(0, concernedRegime, 1, "currentSystemRounds", 2)))
                ' Adds 20 to the system rounds unless the level just wrapped to 0; then rounds
                ' restart at 1. For example, level 2 with 5 rounds becomes level 3 with 25 rounds,
                ' and level 6 becomes level 0 with 1 round.
                rplId = rplId + 20
                If cid1 = 0 Then
                    rplId = 1
                End If
                If rplId < 0 Then
                    rplId = 0
                End If
                game.Data.StringListObj(charactersSE_Data).SetData2(0, concernedRegime, 1, "currentSystemRounds", 2, rplId, False)
                caption = "Done!"
            ElseIf freeID = 22 Then
                'executing: add +2000 to both wealth columns of own stacks
                For i = 0 To game.Data.StringListObj(regimeStacksSE_Data).Length
                    vall1 = CInt(Val(game.Data.StringListObj(regimeStacksSE_Data).Data(i, 5)))
                    vall2 = CInt(Val(game.Data.StringListObj(regimeStacksSE_Data).Data(i, 6)))
                    If vall1 = concernedRegime And vall2 >= 1 And vall2 <= 10 Then
                        cid1 = CInt(Val(game.Data.StringListObj(regimeStacksSE_Data).Data(i, 40)))
                        vall2 = CInt(Val(game.Data.StringListObj(regimeStacksSE_Data).Data(i, 41)))
                        cid1 = cid1 + 2000
                        vall2 = vall2 + 2000
                        game.Data.StringListObj(regimeStacksSE_Data).Data(i, 40) = cid1.ToString
                        game.Data.StringListObj(regimeStacksSE_Data).Data(i, 41) = vall2.ToString
                    End If
                Next
                caption = "Done!"
            ElseIf freeID = 23 Then
                ' Sets "voteLast" to 0, which the caption says brings elections on in the next
                ' round.
                game.Data.StringListObj(charactersSE_Data).SetData2(0, concernedRegime, 1, "voteLast", 2, 0, False)
                caption = "Done! Elections next round!"
            ElseIf freeID = 24 Then
                ' Adds 4 political card points. Here SetData2 gets True as its last argument,
                ' unlike the other writes.
                vall2 = CInt(Val(game.Data.StringListObj(charactersSE_Data).GetData2(0, concernedRegime, 1, "polCardPoints", 2)))
                vall2 = vall2 + 4
                game.Data.StringListObj(charactersSE_Data).SetData2(0, concernedRegime, 1, "polCardPoints", 2, vall2, True)
                caption = "Done, next start turn we'll force this 'event' to happen. "
            ElseIf freeID = 25 Then
                ' Turns off both shroud and fog of war at once. The caption warns that some
                ' systems may take another round to catch up.
                game.Data.ShrowdOn = False
                game.Data.FOWOn = False
                caption = "Done, might take another round to properly reset all systems "
            ElseIf freeID = 26 Then
                'Stratagem Pack Request
                If game.UserDebugAct4 > 0 Then
                    caption = "You already made this request. Press end-turn please to receive your pack early next turn."
                Else
                    ' Next(0, 100) > 50 holds for 51 to 99, which is 49 of 100 values. The first
                    ' group is chosen slightly less often than the helper group. If both groups
                    ' are 0, UserDebugAct4 stays 0 and the request is not marked as pending.
                    If RandyNumber.Next(0, 100) > 50 Then
                        game.UserDebugAct4 = testGroupStratagems
                    Else
                        game.UserDebugAct4 = testGroupStratagemHelper
                    End If
                    ' Also grants 4 political card points, matching order 24.
                    vall2 = CInt(Val(game.Data.StringListObj(charactersSE_Data).GetData2(0, concernedRegime, 1, "polCardPoints", 2)))
                    vall2 = vall2 + 4
                    game.Data.StringListObj(charactersSE_Data).SetData2(0, concernedRegime, 1, "polCardPoints", 2, vall2, True)
                    caption = "Done, you'll get a test Pack start of NEXT Turn. Press end-turn."
                End If
            ElseIf freeID = 27 Then
                'Law Command
                stringList = New SimpleList
                Dim lawextraID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 572, 0, 0))
                Dim lawsID As Integer = DrawMod.TGame.HandyFunctionsObj.GetStringListByID(DrawMod.TGame.EventRelatedObj.CheckStringlistID("SE_Politics", 573, 0, 0))
                Dim checkID As Integer
                For i = 0 To game.Data.StringListObj(lawextraID).Length
                    rplId = CInt(Val(game.Data.StringListObj(lawextraID).Data(i, 0)))
                    If (rplId >= testGroupLaws * 100 And rplId < testGroupLaws * 100 + 50) Or (rplId >= 401 And rplId <= 450) Then
                        stringList.Add(rplId, 1000, 0, 0, 0, 0, 0, True, False)
                    End If
                Next
                ' Removes every candidate the regime already holds with column 2 above 0, so an
                ' active law is not picked again.
                For i = 0 To game.Data.StringListObj(lawsID).Length
                    rplId = CInt(Val(game.Data.StringListObj(lawsID).Data(i, 0)))
                    cid1 = CInt(Val(game.Data.StringListObj(lawsID).Data(i, 1)))
                    If cid1 = concernedRegime And CInt(Val(game.Data.StringListObj(lawsID).Data(i, 2))) > 0 Then
                        stringList.Remove(rplId)
                    End If
                Next
                ' Counter above -1 means at least one candidate remains. Because all weights are
                ' equal, the weighted pick is uniform.
                If stringList.Counter > -1 Then
                    checkID = stringList.GetRandomIdbasedOnWeight()
                    forwhat = game.Data.StringListObj(lawextraID).GetData(0, checkID, 2)
                    caption = "DONE! Your newly added Law is: " & forwhat & ". Wait 1 round till you can add another."
                    ' Setting UserDebugAct5 to 1 shows the law button in its disabled form below.
                    game.UserDebugAct5 = 1
                    ' Reuses an existing row for this law and regime if there is one, setting it
                    ' active with the current round in columns 3 and 7 and 0 in column 5.
                    ' Otherwise it appends a new row with the same values in the same columns.
                    cTestGroup = game.Data.StringListObj(lawsID).FindRow2(0, checkID, 1, concernedRegime)
                    If cTestGroup > -1 Then
                        game.Data.StringListObj(lawsID).Data(cTestGroup, 2) = "1"
                        game.Data.StringListObj(lawsID).Data(cTestGroup, 3) = game.Data.Round.ToString
                        game.Data.StringListObj(lawsID).Data(cTestGroup, 5) = "0"
                        game.Data.StringListObj(lawsID).Data(cTestGroup, 7) = game.Data.Round.ToString
                    Else
                        game.Data.StringListObj(lawsID).AddRowWithData(checkID.ToString, concernedRegime.ToString, "1", game.Data.Round.ToString, "", "0", "", game.Data.Round.ToString, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                    End If
                Else
                    caption = "No Law was added as you already have all possible tests effected."
                End If
            ElseIf freeID >= 6 And freeID <= 15 Then
                game.UserDebugAct1 = freeID - 5
                caption = "Done, next start turn we'll force this 'event' to happen. "
            Else
                caption = "Not done. We did not recognize the debug order."
            End If
            ' Only a non-empty caption is printed and moves the layout cursor down; the wide 840
            ' width fits the longer law messages.
            If caption.Length > 0 Then
                IO_AddText(caption, -2, boxStartY, 840, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
                boxStartY = boxStartY + 16
            End If
        Else
            ' With no order pending, the player's test groups are shown instead. They read 0/0 and
            ' 0 when no player id was available.
            IO_AddText("YOUR TEST GROUP", -2, boxStartY, 340, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
            boxStartY = boxStartY + 20
            IO_AddText("Stratagem Test Group: " & testGroupStratagems.ToString & "/" & testGroupStratagemHelper.ToString & ", Law Test Group: " & testGroupLaws.ToString, -2, boxStartY, 340, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
            boxStartY = boxStartY + 16
            caption = ""
        End If

        ' cTestGroup now holds the value 1. It is placed in udsInsideTabOpenModeList and passed to
        ' every enabled button, while the disabled variants pass -1.
        cTestGroup = 1
        game.EditObj.UdsInsideTabOpenMode = True
        game.EditObj.udsInsideTabOpenModeList = New SimpleList
        game.EditObj.udsInsideTabOpenModeList.Add(cTestGroup, 1, 0, 0, 0, 0, 0, True, False)

        IO_AddText("BASE QUALITY ASSURANCE TESTING OPTIONS", -2, boxStartY, 340, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        boxStartY = boxStartY + 20
        IO_AddText("Please DO help us do some detail testing! Use the big 'Test Random' buttons below:", -2, boxStartY, 740, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        boxStartY = boxStartY + 16
        boxStartY = boxStartY + 16

        ' The pack button is enabled only while no pack request is pending. Its disabled variant
        ' passes 1 instead of 0 and carries a reminder tooltip.
        If game.UserDebugAct4 < 1 Then
            IO_AddButton("Test Random" & vbNewLine & "Stratagem Pack", boxStartX, boxStartY, 300, "DEBUGY", 26, 0, "You will get 4 random Stratagems next turn", cTestGroup, 4)
        Else
            IO_AddButton("Test Random" & vbNewLine & "Stratagem Pack", boxStartX, boxStartY, 300, "DEBUGY", 26, 1, "You already requested a QA test pack. Please press next turn button to go get it.", -1, 4)
        End If
        ' The law button is enabled only while UserDebugAct5 is below 1, which order 27 sets after
        ' a successful pick.
        If game.UserDebugAct5 < 1 Then
            IO_AddButton("Test Random" & vbNewLine & "Law", boxStartX + 320, boxStartY, 300, "DEBUGY", 27, 0, "You will get a new Law immediately.", cTestGroup, 4)
        Else
            IO_AddButton("Test Random" & vbNewLine & "Law", boxStartX + 320, boxStartY, 300, "DEBUGY", 27, 1, "Please wait till next turn for adding another random Law.", -1, 4)
        End If
        ' The large test buttons take 64 px of height. The expert rows below step down by 35 px
        ' each.
        boxStartY = boxStartY + 64

        boxStartY = boxStartY + 16
        IO_AddText("EXPERT DEBUG OPTIONS", -2, boxStartY, 340, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        boxStartY = boxStartY + 20
        IO_AddText("Speed-up getting into a specific system. See Discord System specific channel for more help:", -2, boxStartY, 740, IO_ColNr.Black, IO_FontNr.Small, False, False, False, False)
        boxStartY = boxStartY + 16
        boxStartY = boxStartY + 16
        ' Each expert button posts its own order number under "DEBUGY"; for example, "Sys Level
        ' Incr" posts 21, which runs on the next call.
        IO_AddButton("Extra PP/FP/Crd", boxStartX, boxStartY, 300, "DEBUGY", 1, 0, "Immediate execution", cTestGroup, 0)
        IO_AddButton("Sys Level Incr", boxStartX + 350, boxStartY, 300, "DEBUGY", 21, 0, "Immediate execution -20.0", cTestGroup, 0)
        boxStartY = boxStartY + 35
        IO_AddButton("Increase Virtus", boxStartX, boxStartY, 300, "DEBUGY", 2, 0, "Immediate execution +20.0", cTestGroup, 0)
        IO_AddButton("Decrease Virtus", boxStartX + 350, boxStartY, 300, "DEBUGY", 3, 0, "Immediate execution -20.0", cTestGroup, 0)
        boxStartY = boxStartY + 35
        IO_AddButton("Increase Apparatchik", boxStartX, boxStartY, 300, "DEBUGY", 4, 0, "Immediate execution +20.0", cTestGroup, 0)
        IO_AddButton("Decrease Apparatchik", boxStartX + 350, boxStartY, 300, "DEBUGY", 5, 0, "Immediate execution -20.0", cTestGroup, 0)
        boxStartY = boxStartY + 35
        IO_AddButton("Increase Wealth", boxStartX, boxStartY, 300, "DEBUGY", 22, 0, "Immediate execution +2000 Cr", cTestGroup, 0)
        IO_AddButton("Pol Strat Pack", boxStartX + 350, boxStartY, 300, "DEBUGY", 24, 0, "Extra Political Stratagem Pack next turn start", cTestGroup, 0)
        boxStartY = boxStartY + 35
        IO_AddButton("Elections", boxStartX, boxStartY, 300, "DEBUGY", 23, 0, "Immediate elections next round", cTestGroup, 0)
        IO_AddButton("Show whole Map", boxStartX + 350, boxStartY, 300, "DEBUGY", 25, 0, "Remove shroud & FOW", cTestGroup, 0)
        boxStartY = boxStartY + 35
        ' Each forced-event label compares UserDebugAct1 with the button's order number minus 5,
        ' so the pending event reads True. For example, after order 6 the value is 1 and "Palace
        ' Revolution = True" is shown. Buttons exist for orders 6 to 13 only.
        IO_AddButton("Palace Revolution = " & (game.UserDebugAct1 = 1).ToString, boxStartX, boxStartY, 500, "DEBUGY", 6, 0, "Will be forced start of next turn", cTestGroup, 0)
        boxStartY = boxStartY + 35
        IO_AddButton("Popular Uprising = " & (game.UserDebugAct1 = 2).ToString, boxStartX, boxStartY, 500, "DEBUGY", 7, 0, "Will be forced start of next turn", cTestGroup, 0)
        boxStartY = boxStartY + 35
        IO_AddButton("Military Coup = " & (game.UserDebugAct1 = 3).ToString, boxStartX, boxStartY, 500, "DEBUGY", 8, 0, "Will be forced start of next turn", cTestGroup, 0)
        boxStartY = boxStartY + 35
        IO_AddButton("Dynastic Uprising = " & (game.UserDebugAct1 = 4).ToString, boxStartX, boxStartY, 500, "DEBUGY", 9, 0, "Will be forced start of next turn", cTestGroup, 0)
        boxStartY = boxStartY + 35
        IO_AddButton("Syndic Faction = " & (game.UserDebugAct1 = 5).ToString, boxStartX, boxStartY, 500, "DEBUGY", 10, 0, "Will be forced start of next turn", cTestGroup, 0)
        boxStartY = boxStartY + 35
        IO_AddButton("Compu Level Up = " & (game.UserDebugAct1 = 6).ToString, boxStartX, boxStartY, 500, "DEBUGY", 11, 0, "Will be forced start of next turn", cTestGroup, 0)
        boxStartY = boxStartY + 35
        IO_AddButton("Feudeal Level Up = " & (game.UserDebugAct1 = 7).ToString, boxStartX, boxStartY, 500, "DEBUGY", 12, 0, "Will be forced start of next turn", cTestGroup, 0)
        boxStartY = boxStartY + 35
        IO_AddButton("Fanatical Level Up = " & (game.UserDebugAct1 = 8).ToString, boxStartX, boxStartY, 500, "DEBUGY", 13, 0, "Will be forced start of next turn", cTestGroup, 0)
        boxStartY = boxStartY + 35
    End Sub


End Class
