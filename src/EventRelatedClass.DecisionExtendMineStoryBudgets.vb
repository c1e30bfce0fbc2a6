' Resolves a pending mine-extension decision and builds the input screens for national budget
' priorities, leader salaries and one organisation's budget. ExecHardcodedDecision_SetExtendMine
' reads the player's choice and mine row from UDS keys, rolls prospecting skill against a
' difficulty, writes the new ease and reserve values onto the chosen hex, removes the pending
' report event and shows the outcome in a vidcom. The three story methods each add a hidden
' STORYID, an intro text, sliders keyed "BUDGET" plus an id, two CONFIRM buttons carrying 1 or 0,
' and an extro text. Every method reaches game data the same way: CheckStringlistID resolves a
' library list id, GetStringListByID turns it into the index used with game.Data.StringListObj.
' Budget sliders come from rows of the SE_Turn list whose column 2 holds the current regime,
' labelled and filtered through the SE_ActiveTasks row named in column 1.
Partial Public Class EventRelatedClass
    

    ''' <summary>
    ''' Choice 0 means the player declined, and a positive Choice encodes the target hex as x * 1000
    ''' + y. Whatever the choice, the mine's extendMine flag is written, the matching
    ''' SE_ReportEvents row is removed and a vidcom reply is shown. Only a positive choice changes
    ''' the map.
    ''' </summary>
    Sub ExecHardcodedDecision_SetExtendMine(ByVal storyid As Integer)


        Dim SEListID As Integer


        Dim instance1id As Integer

        Dim Delta As String


        Dim Choice As Integer
        Dim locid As Integer
        Dim chosenId As Integer
        Dim instance2id As Integer
        Dim i As Integer
        Dim k As Integer
        Dim charid As Integer
        Dim govid As Integer
        Dim r As Integer

        Dim tstr As String

        Dim OHQloc As Integer

        Dim rowid As Integer

        Dim Message As String


        Dim Title As String
        Dim Text As String
        Dim Row As Integer
        Dim Column As Integer
        Dim ExtraData As Integer

        Dim Name As String
        Dim SectionName As String
        Dim Traits As String
        Dim Text1 As String
        Dim tribeid As Integer
        Dim Text2 As String
        Dim regimeid As Integer
        Dim TextExtra(,) As String
        Dim Text3 As String
        Dim MilRank As Integer
        Dim RankString As String
        Dim TextName As String

        Dim Dummy As String
        Dim DummyList As SimpleList

        Dim newname As String

        ' Library name that is passed to CheckStringlistID and FindLibVar for every SE_Data lookup
        ' below.
        Dim SE_Data As String = "SE_Data"


        '################################# Begin of standard procedure for Hardcoded START events ########################################
        Dim SEIOLibID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)

        ' The regime whose turn it is. Its ID keys the SE_Turn, SE_MiningReports and character
        ' lookups below.
        regimeid = game.Data.RegimeObj(game.Data.Turn).ID

        'put all called libvar id in place 
        Dim SE_Main As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 191, 0, 0))
        ' Each handle is a StringListObj index, obtained by resolving the library list id first
        ' and then converting it with GetStringListByID.
        Dim SE_MineFlags As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 160, 0, 0))
        Dim SE_Characters As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 196, 0, 0))
        Dim SE_NewsLogs As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 204, 0, 0))

        SE_Main = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 191, 0, 0))
        SE_Characters = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 196, 0, 0))
        Dim SE_Mines As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 123, 0, 0))
        Dim SE_Minerals As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 148, 0, 0))
        Dim SE_PopTypes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 144, 0, 0))
        Dim SE_Turn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 184, 0, 0))
        Dim SE_ActiveTasks As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 188, 0, 0))

        ' This list comes from the SE_Present library, not SE_Data. Its row for this story and
        ' mine is deleted further down once the decision is handled.
        Dim SE_ReportEvents As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID("SE_Present", 79, 0, 0))

        Dim SE_TaskTypes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 185, 0, 0))
        Dim SE_Locations As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 189, 0, 0))
        Dim SE_Tribes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 186, 0, 0))
        Dim SE_Regimes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 190, 0, 0))
        SE_Tribes = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 186, 0, 0))
        Dim SE_DiplomaticRelations As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 190, 0, 0))
        ' Consulted below for the regime's mining report, which lowers the extension difficulty.
        Dim SE_MiningReports As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 187, 0, 0))

        Dim Foundword As Boolean
        Dim Foundletter As Boolean


        'check for a libvar value as necessary
        Choice = CInt(Val(CheckUDSKey("CHOICE", "", 0, 0)))
        ' INSTANCE1ID is the mine row. It also serves as the column 12 key when the report event
        ' row is looked up.
        instance1id = CInt(Val(CheckUDSKey("INSTANCE1ID", "", 0, 0)))

        ' Following the GetData2 pattern used elsewhere here, this takes column 0 of the SE_Turn
        ' row whose column 1 is 1 and whose column 2 is this regime. The result feeds the OHQ
        ' character lookup below.
        govid = CInt(Val(game.Data.StringListObj(SE_Turn).GetData2(1, 1, 2, regimeid, 0)))

        i = instance1id
        'i is mineindex

        OHQloc = CInt(Val(game.Data.StringListObj(SE_Mines).GetData(0, i, 6)))
        ' r stays -1 unless column 6 of the mine row holds a positive location id.
        r = -1
        If OHQloc > 0 Then
            r = game.HandyFunctionsObj.GetLocationByID(OHQloc)
        End If
        ' Column 7 of the mine row is inserted into the message when the governor makes the best
        ' roll.
        tstr = game.Data.StringListObj(SE_Mines).GetData(0, i, 7)


        'initialize some liberal lists
        DummyList = New SimpleList

        '################################################################
        charid = Helper_GetCharacterId(regimeid, 8, 0, 0, -1)

        ' Looked up with code 10 and the mine instance. Its roll competes with the OHQ character's
        ' roll for the best prospecting result.
        Dim govcharid As Integer = Helper_GetCharacterId(regimeid, 10, instance1id, 0, -1)

        ' Looked up with code 5 and govid. The same character later voices the reply, unless the
        ' lookup fails and the code 8 character is used instead.
        Dim ohqcharid As Integer = Helper_GetCharacterId(regimeid, 5, govid, 0, -1)

        Dim BudgetZeroDone As Boolean


        BudgetZeroDone = False
        If Choice = 0 Then
            BudgetZeroDone = True
        End If
        ' The flag is written before Choice is examined, so a declined extension is recorded as
        ' well.
        game.Data.StringListObj(SE_MineFlags).SetData2(0, i, 1, "extendMine", 2, 0, True)


        ' Everything that touches the map happens inside this branch. For Choice 0 or below, only
        ' the flag, the event removal and the reply run.
        If Choice > 0 Then


            Message = ""

            '1. Determine status
            Dim ZoneID As Integer
            Dim MiningEase As Integer
            Dim MiningType As Integer
            Dim MiningReserve As Integer
            Dim MiningDiscovery As Integer
            Dim x As Integer
            Dim y As Integer
            Dim NewMineposYears As Integer
            Dim NewMineposEase As Integer
            Dim NewMineposType As Integer
            Dim NewMineposReserve As Integer
            Dim NewMineposDiscovery As Integer

            ' Integer split of the encoded hex. For example, Choice 12034 gives x = 12 and y = 34.
            ' This only works while y stays below 1000.
            x = Int(Choice / 1000)
            y = Choice - (x * 1000)

            ' FindLibVar resolves the hex library variable ids. The five values are then read from
            ' the target hex on map 0.
            ZoneID = game.Data.FindLibVar("Zones", SE_Data)
            MiningEase = game.Data.FindLibVar("MiningEase", SE_Data)
            MiningType = game.Data.FindLibVar("MiningType", SE_Data)
            MiningReserve = game.Data.FindLibVar("MiningReserve", SE_Data)
            MiningDiscovery = game.Data.FindLibVar("MiningDiscovery", SE_Data)

            NewMineposYears = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(ZoneID)
            NewMineposEase = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(MiningEase)
            NewMineposType = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(MiningType)
            NewMineposReserve = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(MiningReserve)
            NewMineposDiscovery = game.Data.MapObj(0).HexObj(x, y).GetHexLibVarValue(MiningDiscovery)


            '2. determine difficulty 

            Dim skillroll1 As Integer
            Dim skillroll2 As Integer
            skillroll1 = 0
            skillroll2 = 0
            'use prospecting skill
            If ohqcharid > 0 Then
                ' Prospecting is asked for with skill code 26. A zero stays in place when no OHQ
                ' character exists.
                skillroll1 = CheckHardcoded_SkillRoll(ohqcharid, 26, True, 0, True, False, False, False, False, False)
            End If
            ' An AI regime without an OHQ character gets a random roll. Random.Next excludes its
            ' upper bound, so the result lies between 10 + 0 and 79 + 99, that is 10 to 178.
            If DrawMod.TGame.Data.RegimeObj(DrawMod.TGame.Data.Turn).AI = True And ohqcharid = -1 Then
                skillroll1 = DrawMod.RandyNumber.Next(10, 80) + DrawMod.RandyNumber.Next(0, 100)
            End If
            If govcharid > 0 Then
                skillroll2 = CheckHardcoded_SkillRoll(govcharid, 26, True, 0, True, False, False, False, False, False)
            End If

            Dim r2 As Integer
            Dim r3 As Integer
            Dim r4 As Integer
            Dim looptext As String
            Dim teststr As String

            Dim i2 As Integer

            ' Seeding Random with the game id, the hex coordinates and the ease keeps the base
            ' difficulty the same each time this hex is evaluated in this game. Next(50, 150)
            ' gives 50 to 149. The second line adds 5 per ease level below 10. For example, base
            ' 100 at ease 4 gives 100 + 30 = 130.
            r2 = New Random(CInt(game.Data.GameID / 100 * x + y + NewMineposEase * 1000)).Next(50, 150)
            r2 = r2 + ((10 - NewMineposEase) * 5)

            'see if there is a mining report, if so the data is there
            r4 = CInt(Val(game.Data.StringListObj(SE_MiningReports).GetData2(0, 117, 1, regimeid, 2)))

            If r4 > 0 Then
                r2 = r2 - CInt(r4 / 2)
            End If
            ' Difficulty never drops below 50, however large the report value is.
            If r2 < 50 Then r2 = 50


            Message = "Difficulty of extending this Mine at its current stage is " + r2.ToString + "." + vbCrLf
            ' Only the reported roll is chosen here. Ties go to the governor when the governor
            ' rolled above 0. If neither roll is positive, the "Nobody" text is shown.
            If skillroll1 > skillroll2 And skillroll2 > 0 Then
                Message = Message + "I did a better Prospecting Skill Roll than the governor. Result = " + skillroll1.ToString + "."
            ElseIf skillroll1 > skillroll2 And skillroll2 < 1 Then
                Message = Message + "I did a Prospecting Skill Roll. Result = " + skillroll1.ToString + "."
            ElseIf skillroll2 >= skillroll1 And skillroll2 > 0 Then
                Message = Message + "Governor of " + tstr + " did the best Prospecting Skill Roll. Result = " + skillroll2.ToString + "."
            Else
                Message = Message + "Nobody was present to do a Skill Roll. Result = 0."
            End If
            ' From here on skillroll1 holds the best roll, and it alone decides the outcome band.
            skillroll1 = Math.Max(skillroll1, skillroll2)
            Message = Message + vbCrLf

            ' success_level counts ease levels to lose. amountfactor is a percentage later applied
            ' to the base reserve amount.
            Dim success_level As Integer = 0
            Dim amountfactor As Integer = 100
            Dim extraeasereductionchance As Integer
            extraeasereductionchance = 0
            ' Four bands relative to difficulty r2. With r2 = 130: 180 or more is a critical
            ' success, 130 to 179 a success, 80 to 129 a relative failure, and anything lower a
            ' critical failure.
            If skillroll1 >= r2 + 50 Then
                Message = Message + "This resulted in a critical succes."

                ' Critical success: 150 to 249 percent, with a 60 percent chance of a second draw
                ' from the same range. Only ease 6 and higher carry a chance to lose an extra
                ' level.
                amountfactor = DrawMod.RandyNumber.Next(150, 250)
                success_level = 1
                If NewMineposEase >= 9 Then extraeasereductionchance += 45
                If NewMineposEase = 8 Then extraeasereductionchance += 37
                If NewMineposEase = 7 Then extraeasereductionchance += 25
                If NewMineposEase = 6 Then extraeasereductionchance += 12

                If DrawMod.RandyNumber.Next(0, 100) < 60 Then
                    amountfactor = amountfactor + DrawMod.RandyNumber.Next(150, 250)
                    Message = Message + " We found an especially double-layered peripheral area of deposits."
                End If

            ElseIf skillroll1 >= r2 Then
                Message = Message + "This resulted in a succes."
                amountfactor = DrawMod.RandyNumber.Next(100, 175)
                success_level = 1
                ' The extra-loss chance depends on the original ease and is a percentage tested
                ' once after the bands. Ease 5 and below get 0 in this band.
                If NewMineposEase >= 9 Then extraeasereductionchance += 90
                If NewMineposEase = 8 Then extraeasereductionchance += 75
                If NewMineposEase = 7 Then extraeasereductionchance += 50
                If NewMineposEase = 6 Then extraeasereductionchance += 25

                If DrawMod.RandyNumber.Next(0, 100) < 40 Then
                    amountfactor = amountfactor + DrawMod.RandyNumber.Next(100, 175)
                    Message = Message + " We found an especially rich peripheral area."
                End If

                ' There is a 50 percent chance that this success costs two ease levels instead of
                ' one.
                If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                    success_level = 2
                    Message = Message + " During some detonations there were some dirt slides and some existing reserves are now harder to mine."
                End If

            ElseIf skillroll1 >= r2 - 50 Then
                Message = Message + "This resulted in a relative failure."
                amountfactor = DrawMod.RandyNumber.Next(50, 80)
                success_level = 1
                ' A relative failure gives the largest extra-loss chances and is the only band
                ' that also adds a chance at ease 5.
                If NewMineposEase >= 9 Then extraeasereductionchance += 100
                If NewMineposEase = 8 Then extraeasereductionchance += 90
                If NewMineposEase = 7 Then extraeasereductionchance += 75
                If NewMineposEase = 6 Then extraeasereductionchance += 50
                If NewMineposEase = 5 Then extraeasereductionchance += 25
                If DrawMod.RandyNumber.Next(0, 100) < 20 Then
                    amountfactor = amountfactor + DrawMod.RandyNumber.Next(50, 80)
                    Message = Message + " Though by dumb luck we stumbled on another chamber next to our new dig."
                End If
                ' There is a 75 percent chance of losing two levels before the extra-loss test.
                If DrawMod.RandyNumber.Next(0, 100) < 75 Then
                    success_level = 2
                    Message = Message + " Also there were some accidents and some existing reserves are now harder to mine."
                End If

            Else
                ' A critical failure always costs two levels, or three on a 50 percent roll, and
                ' yields only 20 to 39 percent of the base amount.
                Message = Message + "This resulted in a critical failure. Results are dissapointing and some existing reserves have collapsed and are now harder to mine."
                amountfactor = DrawMod.RandyNumber.Next(20, 40)
                success_level = 2
                If NewMineposEase >= 9 Then extraeasereductionchance += 90
                If NewMineposEase = 8 Then extraeasereductionchance += 75
                If NewMineposEase = 7 Then extraeasereductionchance += 50
                If NewMineposEase = 6 Then extraeasereductionchance += 25
                If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                    success_level = 3
                    Message = Message + " One such collapse was especially bad. Ease of mining has much degraded."
                End If
            End If


            Dim minername As String
            Dim tint As Integer
            Dim tint2 As Integer
            Dim extendamount2 As Integer
            Dim extraeasereductionchance2 As Integer
            ' i2 keeps the original ease so the message can report how many levels were lost. tint
            ' keeps the original reserve for the discovery test.
            i2 = NewMineposEase
            tint = NewMineposReserve

            ' Lower ease multiplies the amount more strongly. For example, a factor of 120 at ease
            ' 3 becomes CInt(372) = 372. Ease 1 has no entry and keeps its factor unchanged.
            If NewMineposEase = 2 Then amountfactor = amountfactor * 4
            If NewMineposEase = 3 Then amountfactor = CInt(amountfactor * 3.1)
            If NewMineposEase = 4 Then amountfactor = CInt(amountfactor * 2.5)
            If NewMineposEase = 5 Then amountfactor = amountfactor * 2
            If NewMineposEase = 6 Then amountfactor = CInt(amountfactor * 1.6)
            If NewMineposEase = 7 Then amountfactor = CInt(amountfactor * 1.3)
            If NewMineposEase = 8 Then amountfactor = CInt(amountfactor * 1.1)
            If NewMineposEase >= 9 Then amountfactor = amountfactor * 1

            ' A single percentage roll against the band's chance can add one more lost level.
            If DrawMod.RandyNumber.Next(0, 100) < extraeasereductionchance Then
                success_level = success_level + 1
                Message = Message + " Note that we also lost an extra level of ease of mining, because the original ease level was really high to start with. Was to hard to maintain that with all the new digging."
            End If
            ' Ease is clamped to at least 1. For example, ease 7 with success_level 2 plus the
            ' extra level ends at 4.
            NewMineposEase = NewMineposEase - success_level
            If NewMineposEase < 1 Then NewMineposEase = 1

            ' The mineral type picks the display name and the base amount. A type outside 1 to 5
            ' keeps "Unknown" and a base of 0.
            minername = "Unknown"
            extendamount2 = 0
            If NewMineposType = 1 Then
                minername = "Oil"
                extendamount2 = 5000
            End If
            If NewMineposType = 2 Then
                minername = "Metal"
                extendamount2 = 7000
            End If
            If NewMineposType = 3 Then
                minername = "Rare Metals"
                extendamount2 = 3000
            End If
            If NewMineposType = 4 Then
                minername = "Radioactives"
                extendamount2 = 250
            End If
            If NewMineposType = 5 Then
                minername = "Water"
                extendamount2 = 35000
            End If


            tint2 = 0


            ' This branch applies only when the existing reserve exceeds the base amount. The
            ' chance is (1 - base/reserve) squared. For example, metal with a base of 7000 and a
            ' reserve of 28000 gives 0.75 squared, about 56 percent. A further 50 percent roll
            ' then decides whether a bonus is found.
            If tint > extendamount2 Then
                Dim discoverychance As Single
                discoverychance = 1 - (extendamount2 / tint)
                discoverychance = discoverychance * discoverychance
                If DrawMod.RandyNumber.Next(0, 100) < (discoverychance * 100) Then
                    If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                        Message = Message + " We also found previously unidentified rare extra layers in well accessible existing reserves."
                        ' The bonus ranges from a third of the base up to one less than the base.
                        ' It can be doubled once, and on a further 50 percent roll doubled again,
                        ' up to four times.
                        tint2 = DrawMod.RandyNumber.Next(CInt(extendamount2 / 3), extendamount2)
                        If DrawMod.RandyNumber.Next(0, 100) < 50 Then
                            tint2 = tint2 * 2
                            If DrawMod.RandyNumber.Next(0, 100) < 50 Then tint2 = tint2 * 2
                        End If
                    End If
                End If
            End If

            ' Worked example for metal: 7000 doubled is 14000. With amountfactor 150 that becomes
            ' 21000, with no bonus it stays 21000, and times 0.63 it gives 13230 added reserves.
            extendamount2 = extendamount2 * 2

            'amount factored
            extendamount2 = CInt(extendamount2 * amountfactor / 100)

            extendamount2 = extendamount2 + tint2



            'adjust for size of the extension, so adjust for cost
            extendamount2 = CInt(extendamount2 * 0.63)

            'add the reserves
            NewMineposReserve = NewMineposReserve + extendamount2
            ' The levels lost are the original ease minus the clamped new ease, so the figure
            ' already includes the extra-loss roll.
            Message = Message + vbCrLf + extendamount2.ToString + " extra " + minername + " reserves have been located. However the mine lost " + (i2 - NewMineposEase).ToString + " ease of mining levels."


            ' Only ease and reserve are written back to the hex. The other hex values read above
            ' are left unchanged.
            game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(MiningEase, NewMineposEase)
            game.Data.MapObj(0).HexObj(x, y).SetHexLibVarValue(MiningReserve, NewMineposReserve)
        End If


        ' remove decision leader must pay attention to
        If ohqcharid < 1 Then
            ' Falls back to the code 8 character, so the reply always has a speaker to take the
            ' name, traits and job title from.
            ohqcharid = charid
        End If
        Name = game.Data.StringListObj(SE_Characters).GetData(0, ohqcharid, 2)
        Traits = game.Data.StringListObj(SE_Characters).GetData(0, ohqcharid, 3)
        Text2 = game.Data.StringListObj(SE_Characters).GetData(0, ohqcharid, 4)

        Dim species As String = Helper_GetCharacterJobTitle(ohqcharid, False, False)


        Text1 = Traits + " " + Text2
        'reduce leaders must pay attention
        Row = game.Data.StringListObj(SE_ReportEvents).FindRow2(11, storyid, 12, instance1id)
        ' Removes the SE_ReportEvents row whose column 11 is this story and whose column 12 is
        ' this mine, so the decision is no longer pending.
        game.Data.StringListObj(SE_ReportEvents).RemoveRow(Row)


        ' give result

        If Choice > 0 Then
        Else

            ' Any Choice of 0 or below gets the same acknowledgement. A positive choice keeps the
            ' outcome message built above.
            If Choice = 0 Then
                Message = "Acknowledged sir. We'll not be extending any mines."
            Else
                Message = "Acknowledged sir. We'll not be extending any mines."
            End If
        End If

        '########################################  Text output ######################################
        'first play a sound if required

        Helper_PlayWav_Acknowledged(ohqcharid, False)


        ' The vidcom is set up for the speaker first, then filled with the message, then given its
        ' buttons. The text and button calls depend on that setup.
        Helper_Vidcom_Setup(ohqcharid, False)
        Helper_Vidcom_Text(Message, False)

        helper_vidcom_buttons(Nothing, False)

        '########################################  Text output END ######################################

        '################################# End of standard procedure for Hardcoded START events ########################################

    End Sub

    ''' <summary>
    ''' Builds the national budget form. Its slider values come back under "BUDGET" plus the budget
    ''' row id, together with a CONFIRM value of 1 or 0. instance1id and instance2id are not read
    ''' here.
    ''' </summary>
    Sub ExecHardcodedStory_SetBudget(ByVal storyid As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)

        Dim SEListID As Integer
        Dim SE_Data As String = "SE_Data"


        '################################# Begin of standard procedure for Hardcoded START events ########################################
        Dim SEIOLibID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim turn As Integer
        Dim regimeid As Integer


        Dim locid As Integer
        Dim yy As Integer
        Dim i As Integer
        Dim j As Integer
        Dim locationid As Integer
        Dim tstr As String

        Dim raceid As Integer
        Dim r2 As Integer
        Dim r4 As Integer

        Dim text As String
        Dim CouncilSpeashOutput As Boolean
        Dim moveto As Boolean
        Dim tloc As Integer
        Dim Zoom As Boolean

        Dim opinion As Integer
        Dim rowstring As String
        Dim charid As Integer
        Dim BarTitle As String
        Dim govid As Integer
        Dim travelmax As Integer
        Dim advid As Integer
        Dim r As Integer

        Dim rowid As Integer

        Dim oldtax As Integer
        Dim ohqid As Integer
        Dim c As Integer
        Dim iptsp As Integer
        Dim loopstart As Integer

        Dim loopend As Integer
        Dim tempstring As String
        Dim text2 As String
        Dim tint As Integer
        Dim tint2 As Integer
        Dim tint3 As Integer
        Dim r5 As Integer


        Dim Name As String

        Dim Text3 As String
        Dim StandardImage As String

        Dim LabelText As String
        Dim tribeid As Integer
        Dim TranslationNumber As Integer
        Dim Jobtitle As String
        Dim NewTitle As String
        Dim Adjective As String
        Dim Adjective2 As String
        Dim i2 As Integer
        Dim i4 As Integer
        Dim tstring2 As String

        Dim posx As Integer
        Dim posy As Integer
        Dim tx As Integer
        Dim ty As Integer


        Dim tradeid As Integer
        Dim id1 As Integer
        Dim id2 As Integer
        Dim id3 As Integer
        Dim id4 As Integer


        Dim founddiplo As Boolean
        Dim yes As Integer
        Dim no As Integer
        Dim maybe As Integer

        Dim ohqcount As Integer
        Dim threatenedbyid As Integer
        Dim toughness As Integer
        Dim govcount As Integer
        Dim CheckDone As Boolean


        Dim list_others As SimpleList

        Dim Name1 As String
        Dim TraitSplit() As String
        Dim TraitCount As Integer
        Dim Traits As String

        Dim NewBudgetID As Integer
        Dim alreadymade As Boolean

        regimeid = game.Data.RegimeObj(game.Data.Turn).ID
        regimeid = game.Data.RegimeObj(game.Data.Turn).ID
        'put all called libvar id in place 
        Dim SE_Main As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 191, 0, 0))
        Dim SE_Characters As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 196, 0, 0))
        Dim SE_NewsLogs As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 204, 0, 0))

        SE_Main = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 191, 0, 0))
        SE_Characters = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 196, 0, 0))
        Dim SE_Mines As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 123, 0, 0))
        Dim SE_Minerals As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 148, 0, 0))
        Dim SE_PopTypes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 144, 0, 0))
        Dim SE_Turn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 184, 0, 0))
        Dim SE_TaskTypes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 185, 0, 0))
        Dim SE_Locations As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 189, 0, 0))
        Dim SE_ActiveTasks As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 188, 0, 0))
        ' Per-regime game settings. It is queried below for the freeBudgetChange entry.
        Dim SE_GameData As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 210, 0, 0))


        Dim MaxLength As Integer

        Dim Foundword As Boolean
        Dim Foundletter As Boolean
        Dim barlist As SimpleList


        'initialize some liberal lists
        barlist = New SimpleList
        'only one option possible!
        IO_AddHidden("STORYID", storyid)


        ' Standard heading for this event. The body starts at yy = 100 below it.
        Helper_TextIntro("National Budget Allocations", 0, -1, 0)



        'create a link to the regime with this storyevent and find his budget table
        barlist = New SimpleList
        ' Collects every SE_Turn row that belongs to this regime. Each row is added with its row
        ' index as the id and its task id in the next argument, and the list is sorted before the
        ' slider loop reads Id(i).
        For i2 = 0 To game.Data.StringListObj(SE_Turn).Length
            tempstring = game.Data.StringListObj(SE_Turn).Data(i2, 1)
            tint = Val(tempstring)
            tempstring = game.Data.StringListObj(SE_Turn).Data(i2, 2)
            tint2 = Val(tempstring)
            If tint2 = regimeid Then
                barlist.Add(i2, tint, 0, 0, 0, 0, 0, True, False)
            End If
        Next
        barlist.Sort()


        yy = 100

        Name = "Sir,"
        Name = Name + vbCrLf + vbCrLf
        Name = Name + "Please confirm and or fine-tune the budget for the coming year."
        ' When a free budget change is flagged for this regime, the intro says relations will not
        ' change. Otherwise the Directors line only appears with two rows or more.
        tint2 = Val(game.Data.StringListObj(SE_GameData).GetData2(0, regimeid, 1, "freeBudgetChange", 2))
        If tint2 > 0 Then
            Name = Name + " Note that this change will for one time not cause any relation changes with your Directors."
        ElseIf barlist.Counter > 0 Then
            Name = Name + " Your Council Directors are anxiously eyeballing eachother. Who is going to lose and win budget?"
        End If

        ' yy advances by the measured height of the intro text, so the sliders start below it
        ' however long it wraps.
        yy = yy + IO_AddTextAndReturnHeight(Name, 0, yy, 800, IO_ColNr.Black, IO_FontNr.Regular)

        yy = yy + 20
        yy = yy + 20

        'basic setup done, now output specific stuff
        ' a 0 value for no change
        ' first collect the number of sliders to consider

        'check if the event is already in reportevents, if not added it will ascertain it does not linger from before
        locid = CheckGetEventByLib("SE_Present", 517, 0, 0)

        ' tint counts the sliders added in the loop. It is reset to 0 before the buttons are made.
        tint = 0
        'for each budget item
        '  see if it belongs to the ruler of this regime
        '    sigot give it a slider

        For i = 0 To barlist.Counter
            ' j is an SE_Turn row index taken from the sorted list. The regime test is repeated
            ' here as a guard.
            j = barlist.Id(i)

            tstr = game.Data.StringListObj(SE_Turn).Data(j, 2)
            tint2 = Val(tstr)
            If tint2 = regimeid Then

                'valid BudgetExpensID
                tstr = game.Data.StringListObj(SE_Turn).Data(j, 0)
                NewBudgetID = Val(tstr)
                'task id
                tstr = game.Data.StringListObj(SE_Turn).Data(j, 1)
                tint2 = Val(tstr)
                'current percentage of task
                tstr = game.Data.StringListObj(SE_Turn).Data(j, 3)
                tint3 = Val(tstr)
                ' Column 1 of the task row gives the slider label, and column 2 its type. Only
                ' type 1 tasks are offered here, while the council form takes type 2.
                LabelText = game.Data.StringListObj(SE_ActiveTasks).GetData(0, tint2, 1)

                tstr = game.Data.StringListObj(SE_ActiveTasks).GetData(0, tint2, 2)
                r5 = Val(tstr)
                If r5 = 1 Then
                    Name = LabelText + " current priority = " + tint3.ToString + " %"
                    IO_AddText(Name, 0, yy, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    yy = yy + 22
                    tint = tint + 1
                    i2 = Math.Max(0, tint3 - 20) - tint3
                    i4 = Math.Min(100, tint3 + 20) - tint3

                    Name = LabelText + " new priority = <value> %"
                    ' The key ties each slider to its budget row id, and the slider starts at the
                    ' task's current percentage.
                    IO_AddSlider(Name, "BUDGET" + NewBudgetID.ToString, tint3, 1, 100, 0, yy, 600, IO_ColNr.Black, IO_FontNr.Regular, 1, 100, 0)
                    yy = yy + 60
                End If

            End If
        Next


        Name = "Confirm your priority fine tuning below. "
        IO_AddText(Name, 0, yy, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        yy = yy + 40

        tint = 0
        LabelText = "Keep the task priority percentages as they are."
        ' Both buttons send CONFIRM with locid. Confirm carries 1 to apply the sliders, and No
        ' changes carries 0 to keep the priorities.
        IO_AddButton("Confirm", 0, yy, 200, "CONFIRM", 1, tint, "Change the priorities as set with the sliders", locid, 0)
        IO_AddButton("No changes", 250, yy, 200, "CONFIRM", 0, tint, LabelText, locid, 0)
        yy = yy + 50
        'now add a text at the end
        Name = Helper_TextExtro(0, -1)
        ' The extro text is placed under the buttons. The national form passes 0 and -1, while the
        ' council form passes 1 and its instance.
        IO_AddText(Name, 0, yy, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

    End Sub

    ''' <summary>
    ''' Builds the salary form with eight sliders laid out in two columns. Each value comes from the
    ''' SE_Salaries row for this regime and a position code.
    ''' </summary>
    Sub ExecHardcodedStory_SetSalaries(ByVal storyid As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)

        Dim SEListID As Integer
        Dim SE_Data As String = "SE_Data"


        '################################# Begin of standard procedure for Hardcoded START events ########################################
        Dim SEIOLibID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim turn As Integer
        Dim regimeid As Integer


        Dim locid As Integer
        Dim yy As Integer
        Dim i As Integer
        Dim j As Integer
        Dim locationid As Integer
        Dim tstr As String

        Dim raceid As Integer
        Dim r2 As Integer
        Dim r4 As Integer

        Dim text As String
        Dim CouncilSpeashOutput As Boolean
        Dim moveto As Boolean
        Dim tloc As Integer
        Dim Zoom As Boolean

        Dim opinion As Integer
        Dim rowstring As String
        Dim charid As Integer
        Dim BarTitle As String
        Dim govid As Integer
        Dim travelmax As Integer
        Dim advid As Integer
        Dim r As Integer

        Dim rowid As Integer

        Dim oldtax As Integer
        Dim ohqid As Integer
        Dim c As Integer
        Dim iptsp As Integer
        Dim loopstart As Integer

        Dim loopend As Integer
        Dim tempstring As String
        Dim text2 As String
        Dim tint As Integer
        Dim tint2 As Integer
        Dim tint3 As Integer
        Dim r5 As Integer


        Dim Name As String

        Dim Text3 As String
        Dim StandardImage As String

        Dim LabelText As String
        Dim tribeid As Integer
        Dim TranslationNumber As Integer
        Dim Jobtitle As String
        Dim NewTitle As String
        Dim Adjective As String
        Dim Adjective2 As String
        Dim i2 As Integer
        Dim i4 As Integer
        Dim tstring2 As String

        Dim posx As Integer
        Dim posy As Integer
        Dim tx As Integer
        Dim ty As Integer


        Dim tradeid As Integer
        Dim id1 As Integer
        Dim id2 As Integer
        Dim id3 As Integer
        Dim id4 As Integer


        Dim founddiplo As Boolean
        Dim yes As Integer
        Dim no As Integer
        Dim maybe As Integer

        Dim ohqcount As Integer
        Dim threatenedbyid As Integer
        Dim toughness As Integer
        Dim govcount As Integer
        Dim CheckDone As Boolean


        Dim list_others As SimpleList

        Dim Name1 As String
        Dim TraitSplit() As String
        Dim TraitCount As Integer
        Dim Traits As String

        Dim NewBudgetID As Integer
        Dim alreadymade As Boolean

        regimeid = game.Data.RegimeObj(game.Data.Turn).ID
        regimeid = game.Data.RegimeObj(game.Data.Turn).ID
        'put all called libvar id in place 
        Dim SE_Main As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 191, 0, 0))
        Dim SE_Characters As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 196, 0, 0))
        Dim SE_NewsLogs As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 204, 0, 0))

        SE_Main = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 191, 0, 0))
        SE_Characters = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 196, 0, 0))
        Dim SE_Mines As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 123, 0, 0))
        ' Salary rows are read by regime in column 0 and position code in column 1, and the amount
        ' sits in column 2.
        Dim SE_Salaries As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 364, 0, 0))
        Dim SE_PopTypes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 144, 0, 0))
        Dim SE_Turn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 184, 0, 0))
        Dim SE_TaskTypes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 185, 0, 0))
        Dim SE_Locations As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 189, 0, 0))
        Dim SE_ActiveTasks As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 188, 0, 0))


        Dim MaxLength As Integer

        Dim Foundword As Boolean
        Dim Foundletter As Boolean
        Dim barlist As SimpleList


        'initialize some liberal lists
        barlist = New SimpleList
        'only one option possible!
        IO_AddHidden("STORYID", storyid)


        Helper_TextIntro("Set salaries for your leaders", 0, -1, 0)


        ' The salary form uses fixed offsets instead of measured text height, starting at 60 and
        ' moving to 160 before the sliders.
        yy = 60

        Name = "Sir,"
        Name = Name + vbCrLf + vbCrLf
        Name = Name + "Please confirm and or fine-tune the salaries we pay for different positions."
        IO_AddText(Name, 0, yy, 600, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        yy = yy + 60
        yy = yy + 40

        'basic setup done, now output specific stuff
        ' a 0 value for no change
        ' first collect the number of sliders to consider

        'check if the event is already in reportevents, if not added it will ascertain it does not linger from before
        locid = CheckGetEventByLib("SE_Present", 517, 0, 0)

        ' Maps each display slot to the position code used both for the SE_Salaries lookup and in
        ' the slider's "BUDGET" key.
        For i = 1 To 8
            If i = 1 Then j = 6
            If i = 2 Then j = 4
            If i = 3 Then j = 5
            If i = 4 Then j = 3
            If i = 5 Then j = 10
            If i = 6 Then j = 1
            If i = 7 Then j = 8
            If i = 8 Then j = 101

            tint2 = Val(game.Data.StringListObj(SE_Salaries).GetData2(0, regimeid, 1, j, 2))
            If i = 1 Then
                Name = "Current Advisor salary = " + tint2.ToString + " Cr."
            End If
            If i = 2 Then
                Name = "Current SHQ Commander salary = " + tint2.ToString + " Cr."
            End If
            If i = 3 Then
                Name = "Current Council Director salary = " + tint2.ToString + " Cr."
            End If
            If i = 4 Then
                Name = "Current OHQ Commander salary = " + tint2.ToString + " Cr."
            End If
            If i = 5 Then
                Name = "Current Zone Governor salary = " + tint2.ToString + " Cr."
            End If
            If i = 6 Then
                Name = "Current Reserve Pool salary = " + tint2.ToString + " Cr."
            End If
            If i = 7 Then
                Name = "Current Secretary salary = " + tint2.ToString + " Cr."
            End If
            If i = 8 Then
                ' This salary is stored in thousandths and shown divided by 1000 to three
                ' decimals. For example, 25 is shown as 0.025 Cr.
                Name = "Current Soldier' salary = " + Math.Round(tint2 / 1000, 3).ToString + " Cr."
            End If
            tint = tint + 1

            tint3 = 0
            ' The slider minimum is 0. The maximum is 100 for leader positions and 40 for the last
            ' slot, which is 0.04 Cr in its thousandths scale.
            If i < 8 Then
                r2 = 100
            End If
            If i >= 8 Then
                r2 = 40
            End If

            ' (i + 2) Mod 2 equals i Mod 2. Odd slots go in the left column at x 0, and even slots
            ' go right at x 420 and then move yy down 75. Eight slots therefore fill four rows.
            If (i + 2) Mod 2 = 1 Then
                IO_AddText(Name, 0, yy, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                If i < 8 Then
                    Name = LabelText + " New salary = <value> Cr per round"
                End If
                If i >= 8 Then
                    Name = LabelText + " New salary = <value> * 0.001 Cr per round"
                End If
                IO_AddSlider(Name, "BUDGET" + j.ToString, tint2, tint3, r2, 0, yy + 22, 400, IO_ColNr.Black, IO_FontNr.Regular, 0)
            Else
                IO_AddText(Name, 420, yy, 400, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                If i < 8 Then
                    Name = LabelText + " New salary = <value> Cr per round"
                End If
                If i >= 8 Then
                    Name = LabelText + " New salary = <value> * 0.001 Cr per round"
                End If
                IO_AddSlider(Name, "BUDGET" + j.ToString, tint2, tint3, r2, 420, yy + 22, 400, IO_ColNr.Black, IO_FontNr.Regular, 0)
                yy = yy + 75
            End If


        Next
        ' Leaves room below the last slider row before the confirm prompt.
        yy = yy + 80

        Name = "Confirm your changes to the salaries below. "
        IO_AddText(Name, 0, yy, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        yy = yy + 40

        tint = 0
        LabelText = "Keep the salaries as they are."
        ' Same CONFIRM protocol as the budget form, 1 to apply and 0 to keep. The second button
        ' sits at 210 instead of 250.
        IO_AddButton("Confirm", 0, yy, 200, "CONFIRM", 1, tint, "Change the salaries as set with the sliders", locid, 0)
        IO_AddButton("No changes", 210, yy, 200, "CONFIRM", 0, tint, LabelText, locid, 0)
        yy = yy + 50
        'now add a text at the end
        Name = Helper_TextExtro(0, -1)
        IO_AddText(Name, 0, yy, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

    End Sub

    ''' <summary>
    ''' Builds the budget form for one organisation. instance1id is matched against column 0 of
    ''' SE_Turn, and only type 2 tasks that belong to the resulting id get sliders.
    ''' </summary>
    Sub ExecHardcodedStory_SetBudgetCouncil(ByVal storyid As Integer, ByVal instance1id As Integer, ByVal instance2id As Integer)

        Dim SEListID As Integer
        Dim SE_Data As String = "SE_Data"


        '################################# Begin of standard procedure for Hardcoded START events ########################################
        Dim SEIOLibID As Integer = CheckStringlistID("SE_IO", 158, 0, 0)
        Dim turn As Integer
        Dim regimeid As Integer


        Dim locid As Integer
        Dim yy As Integer
        Dim i As Integer
        Dim j As Integer
        Dim locationid As Integer
        Dim tstr As String

        Dim raceid As Integer
        Dim r2 As Integer
        Dim r4 As Integer

        Dim text As String
        Dim CouncilSpeashOutput As Boolean
        Dim moveto As Boolean
        Dim tloc As Integer
        Dim Zoom As Boolean

        Dim opinion As Integer
        Dim rowstring As String
        Dim charid As Integer
        Dim BarTitle As String
        Dim govid As Integer
        Dim travelmax As Integer
        Dim advid As Integer
        Dim r As Integer

        Dim rowid As Integer

        Dim oldtax As Integer
        Dim ohqid As Integer
        Dim c As Integer
        Dim iptsp As Integer
        Dim loopstart As Integer

        Dim loopend As Integer
        Dim tempstring As String
        Dim ohqIdText As String
        Dim tint As Integer
        Dim tint2 As Integer
        Dim tint3 As Integer
        Dim r5 As Integer


        Dim Name As String

        Dim Text3 As String
        Dim StandardImage As String

        Dim LabelText As String
        Dim tribeid As Integer
        Dim TranslationNumber As Integer
        Dim Jobtitle As String
        Dim NewTitle As String
        Dim Adjective As String
        Dim Adjective2 As String
        Dim i2 As Integer
        Dim i4 As Integer
        Dim tstring2 As String

        Dim posx As Integer
        Dim posy As Integer
        Dim tx As Integer
        Dim ty As Integer


        Dim tradeid As Integer
        Dim id1 As Integer
        Dim id2 As Integer
        Dim id3 As Integer
        Dim id4 As Integer


        Dim founddiplo As Boolean
        Dim yes As Integer
        Dim no As Integer
        Dim maybe As Integer

        Dim ohqcount As Integer
        Dim threatenedbyid As Integer
        Dim toughness As Integer
        Dim govcount As Integer
        Dim CheckDone As Boolean


        Dim list_others As SimpleList

        Dim Name1 As String
        Dim TraitSplit() As String
        Dim TraitCount As Integer
        Dim Traits As String

        Dim NewBudgetID As Integer
        Dim alreadymade As Boolean

        regimeid = game.Data.RegimeObj(game.Data.Turn).ID
        regimeid = game.Data.RegimeObj(game.Data.Turn).ID
        'put all called libvar id in place 
        Dim SE_Main As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 191, 0, 0))
        Dim SE_Characters As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 196, 0, 0))
        Dim SE_NewsLogs As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 204, 0, 0))

        SE_Main = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 191, 0, 0))
        SE_Characters = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 196, 0, 0))
        Dim SE_Mines As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 123, 0, 0))
        Dim SE_Minerals As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 148, 0, 0))
        Dim SE_PopTypes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 144, 0, 0))
        Dim SE_Turn As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 184, 0, 0))
        Dim SE_TaskTypes As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 185, 0, 0))
        Dim SE_Locations As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 189, 0, 0))
        Dim SE_ActiveTasks As Integer = game.HandyFunctionsObj.GetStringListByID(CheckStringlistID(SE_Data, 188, 0, 0))


        Dim MaxLength As Integer

        Dim Foundword As Boolean
        Dim Foundletter As Boolean
        Dim barlist As SimpleList


        'initialize some liberal lists
        barlist = New SimpleList
        'only one option possible!
        IO_AddHidden("STORYID", storyid)
        ' The instance is sent back with the answer, so the response can tell which organisation's
        ' budget was edited.
        IO_AddHidden("INSTANCE1ID", instance1id)
        i = instance1id

        ' Takes column 1 of the SE_Turn row whose column 0 equals instance1id. Type 2 tasks are
        ' later compared against this id.
        ohqIdText = game.Data.StringListObj(SE_Turn).GetData(0, i, 1)
        ohqid = Val(ohqIdText)
        'see if this council should be considered at all, must be over ohqstays layers
        Foundword = False

        ' Looks up the character with code 5 for this instance. Foundword becomes True when none
        ' exists.
        charid = Helper_GetCharacterId(regimeid, 5, i, 0, -1)
        If charid < 1 Then
            Foundword = True
        End If


        ' The intro gets 1 and the instance, the same pair later passed to Helper_TextExtro. yy is
        ' then fixed at 100 for the body.
        yy = Helper_TextIntro("<orgname> budget allocation", 1, i, 0)


        yy = 100

        Name = "Sir,"
        Name = Name + vbCrLf + vbCrLf
        Name = Name + "Please confirm and or fine-tune the budget for this organisation for the coming year."
        IO_AddText(Name, 0, yy, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

        yy = yy + 60
        yy = yy + 20

        'basic setup done, now output specific stuff
        ' a 0 value for no change
        ' first collect the number of sliders to consider

        'check if the event is already in reportevents, if not added it will ascertain it does not linger from before
        locid = CheckGetEventByLib("SE_Present", 517, 0, 0)

        tint = 0
        ' Rows are walked in stored order, without the sorted list the national form uses, so
        ' slider order follows the SE_Turn list.
        For j = 0 To game.Data.StringListObj(SE_Turn).Length

            tstr = game.Data.StringListObj(SE_Turn).Data(j, 2)
            tint2 = Val(tstr)
            If tint2 = regimeid Then

                'valid BudgetExpensID
                tstr = game.Data.StringListObj(SE_Turn).Data(j, 0)
                NewBudgetID = Val(tstr)
                'task id
                tstr = game.Data.StringListObj(SE_Turn).Data(j, 1)
                tint2 = Val(tstr)
                'current percentage of task
                tstr = game.Data.StringListObj(SE_Turn).Data(j, 3)
                tint3 = Val(tstr)

                LabelText = game.Data.StringListObj(SE_ActiveTasks).GetData(0, tint2, 1)

                tstr = game.Data.StringListObj(SE_ActiveTasks).GetData(0, tint2, 2)
                r5 = Val(tstr)
                tstr = game.Data.StringListObj(SE_ActiveTasks).GetData(0, tint2, 3)
                r4 = Val(tstr)

                ' Only tasks of type 2 whose column 3 names this organisation's id get a slider.
                If r5 = 2 And r4 = ohqid Then
                    Name = LabelText + " current priority = " + tint3.ToString + " %"
                    IO_AddText(Name, 0, yy, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
                    yy = yy + 22
                    tint = tint + 1
                    i2 = Math.Max(0, tint3 - 20) - tint3
                    i4 = Math.Min(100, tint3 + 20) - tint3

                    Name = LabelText + " new priority = <value> %"
                    ' Unlike the national form, this slider passes 0 as its lower value.
                    IO_AddSlider(Name, "BUDGET" + NewBudgetID.ToString, tint3, 0, 100, 0, yy, 600, IO_ColNr.Black, IO_FontNr.Regular, 1, 100, 0)
                    yy = yy + 60
                End If

            End If
        Next

        Name = "Confirm your budget fine tuning below. "
        IO_AddText(Name, 0, yy, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)
        yy = yy + 40

        tint = 0
        LabelText = "Keep this council budget as it is."
        ' Both buttons send CONFIRM with locid, 1 to apply the council sliders and 0 to leave the
        ' budget unchanged.
        IO_AddButton("Confirm", 0, yy, 200, "CONFIRM", 1, tint, "Change the council budget as set with the sliders", locid, 0)
        IO_AddButton("No changes", 250, yy, 200, "CONFIRM", 0, tint, LabelText, locid, 0)
        yy = yy + 50
        'now add a text at the end
        Name = Helper_TextExtro(1, i)
        ' The extro text closes the form below the buttons, using the same mode and instance as
        ' the intro.
        IO_AddText(Name, 0, yy, 800, IO_ColNr.Black, IO_FontNr.Regular, False, False, False, False)

    End Sub

End Class
